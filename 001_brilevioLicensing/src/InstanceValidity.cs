using brilevio.Licensing.TimeHandling;
using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// Instance validity information.
    /// </summary>
    /// <seealso cref="Product.GetInstanceValidityAsync"/>
    public struct InstanceValidity
    {
        /// <summary>
        /// Gets whether the instance is valid.
        /// </summary>
        public bool IsValid { get; set; }

        /// <summary>
        /// Gets an <see cref="InvalidReason"/> if the instance is not valid, or the special value <c>InvalidReason.None</c> if the instance is valid.
        /// </summary>
        public InvalidReason InvalidReason { get; set; }

        /// <summary>
        /// Gets whether the instance was originally validated locally because the
        /// server could not be reached.
        /// </summary>
        public bool IsInValidationFailureGracePeriod { get; set; }

        /// <summary>
        /// Gets whether the instance is valid but not registered and is in a grace
        /// period, after <see cref="IsInValidationFailureGracePeriod"/> is <c>false</c>.
        /// </summary>
        public bool IsInUnregisteredGracePeriod { get; set; }

        /// <summary>
        /// If <see cref="IsInValidationFailureGracePeriod"/> or <see cref="IsInUnregisteredGracePeriod"/> is <c>true</c>, then this holds the date/time at which the grace period expires.
        /// </summary>
        public DateTime GracePeriodExpiration { get; set; }


        /// <summary>
        /// Grace flags stay false and GracePeriodExpiration stays at DateTime.MinValue.
        /// </summary>
        internal static InstanceValidity Invalid(InvalidReason reason)
        {
            return
                new InstanceValidity()
                {
                    IsValid = false,
                    InvalidReason = reason,
                };
        }

        /// <summary>
        /// InvalidReason is left at the enum's default value, and every grace field stays at its
        /// default.
        /// </summary>
        internal static InstanceValidity Valid()
        {
            return
                new InstanceValidity()
                {
                    IsValid = true,
                };
        }

        /// <summary>
        /// Still valid, but registration is pending. The expiration is converted from UtcDateTime
        /// with AsDateTime.
        /// </summary>
        internal static InstanceValidity UnregisteredGracePeriod(UtcDateTime expiration)
        {
            return
                new InstanceValidity()
                {
                    IsValid = true,
                    IsInUnregisteredGracePeriod = true,
                    GracePeriodExpiration = expiration.AsDateTime()
                };
        }

        /// <summary>
        /// Valid because of a local check made while the server was unreachable. Only this flag and
        /// the expiration are set.
        /// </summary>
        internal static InstanceValidity ValidationFailureGracePeriod(UtcDateTime expiration)
        {
            return
                new InstanceValidity()
                {
                    IsValid = true,
                    IsInValidationFailureGracePeriod = true,
                    GracePeriodExpiration = expiration.AsDateTime()
                };
        }
    }
}
