/*
 * Holds per-user session state: a user id, taken from a successful registration or copied from
 * another registered state, and a list of offline license checkouts pruned by time.
 */
using System;
using System.Collections.Generic;

using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.WebServiceClient;

namespace brilevio.Licensing.Server
{
    class UserState : SessionControlState, IUserState
    {
        public UserState()
        {
            Init();
        }

        public UserState(IUserState other)
            : base(other)
        {
            // Tested after the base constructor has run with other; an unregistered copy keeps the
            // default user id.
            if (this.Registered)
            {
                this.UserId = other.UserId;
            }
            Init();
        }

        void Init()
        {
            this.OfflineCheckouts = new List<OfflineWebLicenseCheckoutInfo>();
        }

        internal void CleanOfflineCheckouts(UtcDateTime timeNow)
        {
            this.OfflineCheckouts.RemoveAll(c => c.ShouldBeRemoved(timeNow));
        }

        public Guid UserId { get; set; }

        public List<OfflineWebLicenseCheckoutInfo> OfflineCheckouts { get; set; }

        internal override void AdditionalUpdateAfterRegistrationSuccess(RegisterResultBase result)
        {
            base.AdditionalUpdateAfterRegistrationSuccess(result);
            // The cast throws InvalidCastException for any other result type.
            this.UserId = ((RegisterUserResult)result).UserId;
        }
    }
}
