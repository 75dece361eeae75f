using brilevio.Licensing.TimeHandling;
using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// Session validity information.
    /// </summary>
    public struct SessionValidity
    {
        /// <summary>
        /// Gets whether the session is valid. If <see cref="IsOfflineCheckout"/> is <c>true</c>, this is the only valid property.
        /// If not, then you may examine <see cref="IsInValidationFailureGracePeriod"/> and <see cref="IsInUnregisteredGracePeriod"/>,
        /// which indicate more information about the circumstances of a valid state.
        /// </summary>
        public bool IsValid { get; set; }

        /// <summary>
        /// Gets an <see cref="InvalidReason"/> if the session is not valid, or <see cref="InvalidReason.None"/> if the session is valid.
        /// </summary>
        public InvalidReason InvalidReason { get; set; }

        /// <summary>
        /// Gets whether the instance was originally validated locally because the server could not be reached.
        /// </summary>
        public bool IsInValidationFailureGracePeriod { get; set; }

        /// <summary>
        /// Gets whether the instance is valid but not registered and is in a grace period,
        /// after <see cref="IsInValidationFailureGracePeriod"/> is <c>false</c>.
        /// </summary>
        public bool IsInUnregisteredGracePeriod { get; set; }

        /// <summary>
        /// Gets whether the session is running on an offline integration token checkout.
        /// </summary>
        public bool IsOfflineCheckout { get; set; }

        /// <summary>
        /// If <see cref="IsOfflineCheckout"/> is <c>false</c>, gets whether the most recent offline integration token checkout for the licensed component has expired.
        /// </summary>
        public bool HasExpiredOfflineCheckout { get; set; }

        /// <summary>
        /// If <see cref="IsInValidationFailureGracePeriod"/> or <see cref="IsInUnregisteredGracePeriod"/> is <c>true</c>, then this holds the date/time at which the grace period expires.
        /// </summary>
        public DateTime GracePeriodExpiration { get; set; }

        /// <summary>
        /// If <see cref="IsValid"/> is <c>true</c>, then this holds the length of time that the session is valid, to either the date/time it expires, or a grace period expires.
        /// </summary>
        public TimeSpan ValidityDuration { get; set; }

        /// <summary>
        /// ValidityDuration stays zero, so SessionExtensionTimer.Update schedules nothing for an
        /// invalid session.
        /// </summary>
        internal static SessionValidity Invalid(InvalidReason reason, bool hasExpiredOfflineCheckout)
        {
            return
                new SessionValidity()
                {
                    IsValid = false,
                    InvalidReason = reason,
                    HasExpiredOfflineCheckout = hasExpiredOfflineCheckout
                };
        }

        /// <summary>
        /// All grace and offline flags stay false. The duration is taken as given.
        /// </summary>
        internal static SessionValidity Valid(TimeSpan validityDuration)
        {
            return
                new SessionValidity()
                {
                    IsValid = true,
                    ValidityDuration = validityDuration,
                };
        }

        /// <summary>
        /// Measured from TimeProvider.Current.UtcNow. For example, expiry at 10:30 UTC with now at
        /// 10:00 gives 30 minutes. A past expiry gives a negative duration.
        /// </summary>
        internal static SessionValidity UnregisteredGracePeriod(UtcDateTime expiration)
        {
            return
                new SessionValidity()
                {
                    IsValid = true,
                    ValidityDuration = expiration - TimeProvider.Current.UtcNow,
                    IsInUnregisteredGracePeriod = true,
                    GracePeriodExpiration = expiration.AsDateTime()
                };
        }

        /// <summary>
        /// Same arithmetic as the unregistered case. A negative result means the grace period has
        /// already run out.
        /// </summary>
        internal static SessionValidity ValidationFailureGracePeriod(UtcDateTime expiration)
        {
            return
                new SessionValidity()
                {
                    IsValid = true,
                    ValidityDuration = expiration - TimeProvider.Current.UtcNow,
                    IsInValidationFailureGracePeriod = true,
                    GracePeriodExpiration = expiration.AsDateTime()
                };
        }

        /// <summary>
        /// GracePeriodExpiration is not set here. The DateTime is converted through the explicit
        /// UtcDateTime cast before subtracting.
        /// </summary>
        internal static SessionValidity OfflineCheckout(DateTime expiration)
        {
            return
                new SessionValidity()
                {
                    IsValid = true,
                    ValidityDuration = ((UtcDateTime)expiration) - TimeProvider.Current.UtcNow,
                    IsOfflineCheckout = true,
                };
        }
    }
}
