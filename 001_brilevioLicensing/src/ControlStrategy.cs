using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient;
using Newtonsoft.Json;
using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// Includes strategies around how licensing state is tracked.
    /// </summary>
    public class ControlStrategy
    {
        private TimeSpan _gracePeriod;

        /// <summary>
        /// Set by Lock once the strategy is in use; from then on every setter must call
        /// EnsureMutable before changing state.
        /// </summary>
        bool _locked;

        /// <summary>
        /// Creates a new <c>ControlStrategy</c> object.
        /// </summary>
        public ControlStrategy()
        {
            // Zero means no grace period; only a positive length enables one.
            _gracePeriod = TimeSpan.Zero;
        }

        internal void Lock()
        {
            _locked = true;
        }

        void EnsureMutable()
        {
            if (_locked)
            {
                throw new InvalidOperationException("The control strategy cannot be changed after it is used.");
            }
        }

        /// <summary>
        /// If set to a positive value, creating a session on an unregistered instance will be allowed within a grace period of the supplied length after registration fails.
        /// Afterwards, subsequent instance checks will fail with <c>InvalidReason.NotRegistered</c>, unless the instance is regisitered.
        /// </summary>
        public TimeSpan GracePeriodForUnregisteredProduct
        {
            get
            {
                return _gracePeriod;
            }
            set
            {
                // Throws InvalidOperationException once Lock has run, so the value stays fixed
                // while licensing state depends on it.
                EnsureMutable();
                _gracePeriod = value;
            }
        }
    }
}
