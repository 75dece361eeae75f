/*
 * Extends the shared control state with a session duration, which is filled in from a user
 * registration result and carried over when a registered state is copied.
 */
using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient;
using System;
using Newtonsoft.Json;

namespace brilevio.Licensing
{
    internal class SessionControlState : ControlState, ISessionControlState
    {
        public SessionControlState() : base()
        {
        }

        /// <summary>
        /// SessionDuration is copied only if Registered is true once the base constructor has run;
        /// otherwise it stays TimeSpan.Zero.
        /// </summary>
        public SessionControlState(ISessionControlState other) : base(other)
        {
            if (this.Registered)
            {
                this.SessionDuration = other.SessionDuration;
            }
        }

        public TimeSpan SessionDuration { get; set; }


        internal override void AdditionalUpdateAfterRegistrationSuccess(RegisterResultBase result)
        {
            base.AdditionalUpdateAfterRegistrationSuccess(result);
            // The cast throws InvalidCastException unless the result is a RegisterUserResult.
            this.SessionDuration = ((RegisterUserResult)result).SessionDuration;
        }
    }
}
