/*
 * Implements one validity factory interface for both instance and session results by forwarding
 * each call to the matching static constructor on InstanceValidity or SessionValidity. Every
 * member is an explicit interface implementation, so callers reach it through ForInstanceValidity
 * or ForSessionValidity, or by casting Singleton. The interface used decides the result type. The
 * two result kinds differ mainly in duration handling: session results need one and instance
 * results refuse one.
 */
using brilevio.Licensing.TimeHandling;
using System;

namespace brilevio.Licensing
{
    internal class ValidityFactory : IValidityFactory<InstanceValidity>, IValidityFactory<SessionValidity>
    {
        SessionValidity IValidityFactory<SessionValidity>.Invalid(InvalidReason reason)
        {
            // Session results built here always have HasExpiredOfflineCheckout set to false.
            return SessionValidity.Invalid(reason, false);
        }

        InstanceValidity IValidityFactory<InstanceValidity>.Invalid(InvalidReason reason)
        {
            return InstanceValidity.Invalid(reason);
        }

        SessionValidity IValidityFactory<SessionValidity>.UnregisteredGracePeriod(UtcDateTime expiration)
        {
            // Session grace results also get ValidityDuration as the expiration minus
            // TimeProvider's current UTC time.
            return SessionValidity.UnregisteredGracePeriod(expiration);
        }

        InstanceValidity IValidityFactory<InstanceValidity>.UnregisteredGracePeriod(UtcDateTime expiration)
        {
            return InstanceValidity.UnregisteredGracePeriod(expiration);
        }

        SessionValidity IValidityFactory<SessionValidity>.ValidationFailureGracePeriod(UtcDateTime expiration)
        {
            return SessionValidity.ValidationFailureGracePeriod(expiration);
        }

        InstanceValidity IValidityFactory<InstanceValidity>.ValidationFailureGracePeriod(UtcDateTime expiration)
        {
            return InstanceValidity.ValidationFailureGracePeriod(expiration);
        }

        SessionValidity IValidityFactory<SessionValidity>.Valid(TimeSpan? validityDuration)
        {
            // Sessions require a duration, so null throws NotSupportedException; passing 30
            // minutes gives a valid result whose ValidityDuration is 30 minutes.
            if (!validityDuration.HasValue)
            {
                throw new NotSupportedException();
            }
            return SessionValidity.Valid(validityDuration.Value);
        }

        InstanceValidity IValidityFactory<InstanceValidity>.Valid(TimeSpan? validityDuration)
        {
            // Instances carry no duration, so any supplied value throws NotSupportedException.
            if (validityDuration.HasValue)
            {
                throw new NotSupportedException();
            }
            return InstanceValidity.Valid();
        }

        /// <summary>
        /// Gets a singleton instance of <see cref="ValidityFactory"/>.
        /// </summary>
        public static ValidityFactory Singleton { get; } = new ValidityFactory();

        /// <summary>
        /// Gets a singleton instance of the validity factory as an <see cref="IValidityFactory{T}"/> for <see cref="InstanceValidity"/>.
        /// </summary>
        public static IValidityFactory<InstanceValidity> ForInstanceValidity { get; } = Singleton;

        /// <summary>
        /// Gets a singleton instance of the validity factory as an <see cref="IValidityFactory{T}"/> for <see cref="SessionValidity"/>.
        /// </summary>
        public static IValidityFactory<SessionValidity> ForSessionValidity { get; } = Singleton;

        /// <summary>
        /// Static initializers run in textual order, so Singleton exists before the two typed
        /// properties copy it; moving them above it would leave them null.
        /// </summary>
        private ValidityFactory()
        {
        }
    }
}
