using brilevio.Licensing.TimeHandling;
using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// Offline token checkout initialization validity.
    /// </summary>
    public struct OfflineCheckoutValidity
    {
        /// <summary>
        /// Gets whether the initialization was successful.
        /// </summary>
        public bool Success { get; set; }

        /// <summary>
        /// Gets an <see cref="InvalidReason"/> when the initialization is not successful.
        /// </summary>
        public InvalidReason FailureReason { get; set; }

        /// <summary>
        /// The date/time that the token checkout is scheduled to expire.
        /// </summary>
        public DateTime ExpirationTime { get; set; }

        /// <summary>
        /// ExpirationTime is left at DateTime.MinValue on failure.
        /// </summary>
        internal static OfflineCheckoutValidity Invalid(InvalidReason reason)
        {
            return new OfflineCheckoutValidity() { Success = false, FailureReason = reason };
        }

        internal static OfflineCheckoutValidity Valid(UtcDateTime expiration)
        {
            // FailureReason is left at the enum's default. The expiration is converted from
            // UtcDateTime with AsDateTime.
            return new OfflineCheckoutValidity() { Success = true, ExpirationTime = expiration.AsDateTime() };
        }
    }
}
