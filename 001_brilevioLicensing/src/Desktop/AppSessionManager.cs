using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.WebServiceClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace brilevio.Licensing.Desktop
{
    /// <summary>
    /// Manages the state and operation of an app session using an object model.
    /// Instances are often wrapped in other classes that do not expose the object model, and instead expose
    /// methods appropriate for their consumers.
    /// </summary>
    internal class AppSessionManager
    {
        private ILicensingWebService _webService;
        private Guid _productId;
        private Version _version;
        private ValidationState _validationState;
        private ValidatedSessionState _sessionState;
        private InstanceIdentity _instanceIdentity;
        private UserIdentity _userIdentity;

        internal AppSessionManager(ILicensingWebService webService, Guid productId, Version version, ValidationState validationState, ValidatedSessionState sessionState, InstanceIdentity instanceIdentity = null, UserIdentity userIdentity = null)
        {
            if (webService == null) { throw new ArgumentNullException(nameof(webService)); }
            _webService = webService;
            _productId = productId;
            _version = version;
            _validationState = validationState;
            _sessionState = sessionState;
            _instanceIdentity = instanceIdentity;
            _userIdentity = userIdentity;
        }

        private static UtcDateTime Now
        {
            get { return TimeProvider.Current.UtcNow; }
        }

        /// <summary>
        /// Begins a new session if permitted by the activation, offline state if needed.
        /// Call once before doing any operation with this object.
        /// </summary>
        /// <param name="requestedSessionDuration">Session duration</param>
        /// <returns>If the instance is valid at this time.</returns>
        public async Task<SessionValidity> BeginSessionAsync(TimeSpan? requestedSessionDuration = null)
        {
            if (_sessionState.SessionState != SessionState.Nonexistent)
            {
                throw new InvalidOperationException("The session has already been started.");
            }

            _validationState.CleanOfflineCheckouts(Now);

            //Look for an offline checkout first.  If we find one, move forward with a session using it and we're done.
            for (int i = _validationState.OfflineCheckouts.Count - 1; i >= 0; i--)
            {
                var offlineCheckout = _validationState.OfflineCheckouts[i];
                if (offlineCheckout.IsActive(Now))
                {
                    ControlManagerHelper.LogServerNotReached(_validationState, Now);
                    //Do tampering check if needed using machine time detection only
                    if (ControlManagerHelper.IsTimeInconsistencyDetected(_validationState, Now))
                    {
                        return SessionValidity.Invalid(InvalidReason.UserTamperingDetected, false);
                    }

                    _sessionState.SessionState = SessionState.ActiveOfflineCheckout;
                    _sessionState.OfflineCheckoutKey = offlineCheckout.CheckoutKey;
                    _validationState.Features.Clear();
                    if (offlineCheckout.Features != null)
                    {
                        _validationState.Features.AddRange(offlineCheckout.Features);
                    }

                    _validationState.FeatureGroups.Clear();
                    if (offlineCheckout.FeatureGroups != null)
                    {
                        _validationState.FeatureGroups.AddRange(offlineCheckout.FeatureGroups);
                    }

                    OfflineSessionInfoHelper.BeginOfflineSession(_validationState, _sessionState, Now, null);

                    return SessionValidity.OfflineCheckout(offlineCheckout.Expiration);
                }
            }

            //Try to validate online
            var webResult = await BeginWebSessionAsync(requestedSessionDuration).ConfigureAwait(false);

            AppSessionManager.ValidationResult result;
            var validity = ProcessWebResultIntoValidity(webResult, out result);
            if (result == AppSessionManager.ValidationResult.OfflineSuccess)
            {
                _sessionState.SessionState = SessionState.ActiveOffline;
                OfflineSessionInfoHelper.BeginOfflineSession(_validationState, _sessionState, Now, null);
            }
            else if (result == AppSessionManager.ValidationResult.OnlineSuccess)
            {
                _sessionState.SessionState = SessionState.Active;
            }

            return validity;

        }

        private async Task<BeginAppSessionResult> BeginWebSessionAsync(TimeSpan? requestedSessionDuration = null)
        {
            var webResult = await _webService.BeginAppSessionAsync(_productId, _validationState.InstanceId, _version, _validationState.UserId, _instanceIdentity, _userIdentity, requestedSessionDuration).ConfigureAwait(false);
            if (webResult.Status == ValidationStatus.Success)
            {
                UpdateCommonSessionState(webResult);
                _sessionState.SessionKey = webResult.SessionKey;
                _validationState.Components.Clear();
                _validationState.Components.AddRange(webResult.Components);
                _validationState.ComponentsLoaded = true;
                _validationState.ComponentEntitlements.Clear();
                _validationState.ComponentEntitlements.AddRange(webResult.ComponentEntitlements);
                _validationState.ComponentEntitlementsLoaded = true;
            }

            return webResult;
        }

        /// <summary>
        /// Updates some state items that are updated by both begin session and extend session.
        /// </summary>
        private void UpdateCommonSessionState(ValidatedSessionResult result)
        {
            _sessionState.AuthToken = result.AuthToken;
            _validationState.GracePeriodForValidationFailures = result.GracePeriodForValidationFailures;
            _validationState.SessionDuration = result.SessionDuration;
            _validationState.Features.Clear();
            _validationState.Features.AddRange(result.Features);
            _validationState.FeatureGroups.Clear();
            _validationState.FeatureGroups.AddRange(result.FeatureGroups);
        }

        /// <summary>
        /// Converts the result from the web service into a validity object.  Also performs updating of known validation time info, and handles user
        /// tampering detection.
        /// </summary>
        private SessionValidity ProcessWebResultIntoValidity(ValidatedSessionResult webResult, out AppSessionManager.ValidationResult result)
        {
            if (webResult.Status == ValidationStatus.ServiceUnreachable || webResult.Status == ValidationStatus.GeneralError)
            {
                ControlManagerHelper.LogServerNotReached(_validationState, Now);
                var offlineResult = ControlManagerHelper.CheckOfflineStatus(_validationState, Now, true);
                if (offlineResult.checkResult == ControlManagerHelper.OfflineGracePeriodStatus.NotPermitted)
                {
                    result = ValidationResult.OfflineFailure;
                    return SessionValidity.Invalid(InvalidReason.ServiceUnreachable, _validationState.HasExpiredOfflineCheckout(Now));
                }
                else if (offlineResult.checkResult == ControlManagerHelper.OfflineGracePeriodStatus.NotExpired)
                {
                    result = ValidationResult.OfflineFailureUserTampering;
                    return SessionValidity.Invalid(InvalidReason.UserTamperingDetected, false);
                }
                else
                {
                    result = ValidationResult.OfflineSuccess;
                    return SessionValidity.ValidationFailureGracePeriod(offlineResult.lastSuccessTimeWithAdded.Value);
                }
            }
            else
            {
                ControlManagerHelper.LogServerReached(_validationState, webResult.ServerTime.Value, webResult.Status);
                if (webResult.Status == ValidationStatus.Success)
                {
                    result = AppSessionManager.ValidationResult.OnlineSuccess;
                    return SessionValidity.Valid(_validationState.SessionDuration);
                }
                else
                {
                    result = AppSessionManager.ValidationResult.OnlineFailure;
                    return SessionValidity.Invalid(ControlManagerHelper.StatusToReason(webResult.Status), false);
                }
            }
        }

        /// <summary>
        /// Renews the license if a session has already been validated, possibly with a different duration.  This allows checking the validity of already-approved
        /// licenses in order to, for instance, renew the license with a new session duration.
        /// If the session cannot be extended, switches to an offline license validation mode, if permitted.
        /// </summary>
        /// <param name="requestedExtensionDuration">Session duration</param>
        /// <returns>If the instance is valid at this time.</returns>
        public async Task<SessionValidity> ExtendSessionAsync(TimeSpan? requestedExtensionDuration = null)
        {
            ValidatedSessionResult webResult;
            AppSessionManager.ValidationResult result;
            if (_sessionState.SessionState == SessionState.ActiveOfflineCheckout)
            {
                var offlineCheckout = _validationState.OfflineCheckout(_sessionState.OfflineCheckoutKey);
                if (offlineCheckout == null)
                {
                    return SessionValidity.Invalid(InvalidReason.OfflineCheckoutExpired, true);
                }
                else
                {
                    if (!offlineCheckout.IsActive(Now))
                    {
                        return SessionValidity.Invalid(InvalidReason.OfflineCheckoutExpired, true);
                    }

                    ControlManagerHelper.LogServerNotReached(_validationState, Now);
                    //Do tampering check if needed using machine time detection only
                    if (ControlManagerHelper.IsTimeInconsistencyDetected(_validationState, Now))
                    {
                        return SessionValidity.Invalid(InvalidReason.UserTamperingDetected, false);
                    }
                    else
                    {
                        return SessionValidity.OfflineCheckout(offlineCheckout.Expiration);
                    }
                }
            }
            else if (_sessionState.SessionState == SessionState.Active || _sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession)
            {
                webResult = await ExtendWebSessionAsync(requestedExtensionDuration).ConfigureAwait(false);
            }
            else if (_sessionState.SessionState == SessionState.ActiveOffline)
            {
                webResult = await BeginWebSessionAsync(requestedExtensionDuration).ConfigureAwait(false);
            }
            else
            {
                throw new InvalidOperationException("There is no active session to extend.");
            }

            var validity = ProcessWebResultIntoValidity(webResult, out result);
            if (result == AppSessionManager.ValidationResult.OnlineSuccess)
            {
                _sessionState.SessionState = SessionState.Active;
            }
            else if (result == AppSessionManager.ValidationResult.OfflineSuccess)
            {
                if (_sessionState.SessionState == SessionState.Active)
                {
                    //update self offline time, cancelling the offline timeout countdown, but still have an offline session
                    OfflineSessionInfoHelper.BeginOfflineSession(_validationState, _sessionState, null, _sessionState.SessionKey);
                }

                if (_sessionState.SessionState == SessionState.Active || _sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession)
                {
                    _sessionState.SessionState = SessionState.ActiveOfflineWithOnlineSession;
                }
                else
                {
                    _sessionState.SessionState = SessionState.ActiveOffline;
                }
            }
            else
            {
                _sessionState.SessionState = SessionState.Ended;
            }

            return validity;
        }

        /// <summary>
        /// Gets information about the active license.  Requires an active session.
        /// </summary>
        public async Task<LicenseInfo> GetLicenseInfo()
        {
            if (_sessionState.SessionState != SessionState.Active)
            {
                return LicenseInfo.NoActiveSession;
            }
            else
            {
                var webResult = await _webService.GetLicenseInfoAsync(_productId, _sessionState.AuthToken).ConfigureAwait(false);
                if (webResult.Status == ValidationStatus.Success)
                {
                    return new LicenseInfo
                    {
                        Success = true,
                        ErrorMessage = string.Empty,
                        OwnerName = webResult.OwnerName,
                        OwnerLogoUrl = webResult.OwnerLogoUrl,
                        Expiry = webResult.Expiry.AsDateTime()
                    };
                }
                else
                {
                    return new LicenseInfo
                    {
                        Success = false,
                        ErrorMessage = webResult.ErrorMessage
                    };
                }

            }
        }

        private async Task<ExtendSessionResult> ExtendWebSessionAsync(TimeSpan? requestedExtensionDuration = null)
        {
            var webResult = await _webService.ExtendSessionAsync(_productId, _sessionState.AuthToken, requestedExtensionDuration).ConfigureAwait(false);
            if (webResult.Status == ValidationStatus.Success)
            {
                UpdateCommonSessionState(webResult);
            }

            return webResult;
        }

        /// <summary>
        /// Checks out a set of components that need enforcement by the license.  Requires successfully beginning a session.
        /// </summary>
        public async Task<ComponentCheckoutResult> CheckOutComponentsAsync(StringOrStringArray components)
        {
            return await CheckOutComponentsCommonAsync(components, () => _webService.CheckOutComponentsAsync(_productId, _sessionState.SessionKey, components));
        }

        /// <summary>
        /// Checks in a set of components that are not needed anymore.  Requires successfully beginning a session.
        /// </summary>
        public async Task<ComponentCheckinResult> CheckInComponentsAsync(StringOrStringArray components)
        {
            Func<Task<CheckInComponentResult>> webResultGetter = () => _webService.CheckInComponentsAsync(_productId, _sessionState.SessionKey, components);
            if (_sessionState.SessionState == SessionState.Nonexistent || _sessionState.SessionState == SessionState.Ended)
            {
                throw new InvalidOperationException("A session is not active.");
            }
            else if (_sessionState.SessionState == SessionState.Active)
            {
                var webResult = await webResultGetter().ConfigureAwait(false);
                if (webResult.Status == ValidationStatus.ServiceUnreachable || webResult.Status == ValidationStatus.GeneralError)
                {
                    return ComponentCheckinResult.GetFailure(webResult.Status == ValidationStatus.ServiceUnreachable ? ComponentCheckinFailureReason.ServiceUnreachable : ComponentCheckinFailureReason.Unknown);
                }
                else
                {
                    return ComponentCheckinResult.GetSuccess(false);
                }
            }
            else
            {
                throw new InvalidOperationException("A session is not active.");
            }
        }

        /// <summary>
        /// Checks out one or more units of a consumable component.  Requires successfully beginning a session.  Unlike other components, this may
        /// work in an offline state.
        /// </summary>
        public async Task<ComponentCheckoutResult> CheckOutConsumableComponentAsync(string component, int? tokenCount = null)
        {
            return await CheckOutComponentsCommonAsync(new StringOrStringArray(component), () => _webService.CheckOutConsumableComponentAsync(_productId, _sessionState.SessionKey, component, tokenCount));
        }

        private async Task<ComponentCheckoutResult> CheckOutComponentsCommonAsync(StringOrStringArray components, Func<Task<CheckOutComponentResult>> webResultGetter)
        {
            if (_sessionState.SessionState == SessionState.Nonexistent || _sessionState.SessionState == SessionState.Ended)
            {
                throw new InvalidOperationException("A session is not active.");
            }

            _validationState.CleanOfflineTokenCheckouts(Now);

            List<SessionOfflineTokenCheckoutInfo> checkoutsCreated;
            if (_validationState.ComponentsLoaded
                && _validationState.ComponentEntitlementsLoaded
                && _validationState.OfflineTokenCheckouts.Count > 0
                && TokenCounting.CanCheckOutComponentsUsingOfflineTokenCheckouts(_validationState.Components, _validationState.ComponentEntitlements, _validationState.OfflineTokenCheckouts, _sessionState.OfflineTokenCheckouts, components, Now, out checkoutsCreated))
            {
                if (ControlLogic.IsTimeInconsistencyDetected(_validationState.LastSuccessfulValidationTime, _validationState.FailedValidationTimesUtc, Now, false))
                {
                    return ComponentCheckoutResult.GetFailure(ComponentCheckoutFailureReason.UserTamperingDetected, true);
                }
                else
                {
                    if (checkoutsCreated != null)
                    {
                        _sessionState.OfflineTokenCheckouts.AddRange(checkoutsCreated);
                        if (_sessionState.SessionState == SessionState.ActiveOffline || _sessionState.SessionState == SessionState.ActiveOfflineCheckout || _sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession)
                        {
                            var offlineSession = _validationState.OfflineSession(_sessionState.OfflineSessionID);
                            foreach (var checkout in checkoutsCreated)
                            {
                                offlineSession.AddComponentCheckout(new OfflineComponentCheckoutInfo(checkout.ComponentName, Now, checkout.TokenCostAtCheckout));
                            }
                        }
                    }
                    //checking out using tokens, this is only permitted for consumed tokens
                    return ComponentCheckoutResult.GetSuccess(true);
                }

            }

            //Normal code path for live check out
            else if (_sessionState.SessionState == SessionState.Active)
            {
                var webResult = await webResultGetter().ConfigureAwait(false);

                if (webResult.Status == ValidationStatus.ServiceUnreachable || webResult.Status == ValidationStatus.GeneralError)
                {
                    var offlineFailureReason = webResult.Status == ValidationStatus.ServiceUnreachable ? ComponentCheckoutFailureReason.ServiceUnreachable : ComponentCheckoutFailureReason.Unknown;

                    //try offline
                    return CheckOutFreeComponentsOffline(components, offlineFailureReason);
                }

                switch (webResult.Status)
                {
                    case ValidationStatus.Success:
                        return ComponentCheckoutResult.GetSuccess(false);

                    case ValidationStatus.NoSeatsAvailable:
                        return ComponentCheckoutResult.GetFailure(ComponentCheckoutFailureReason.InsufficientSessions, false);

                    case ValidationStatus.InsufficientTokens:
                        return ComponentCheckoutResult.GetFailure(ComponentCheckoutFailureReason.InsufficientTokens, false);

                    case ValidationStatus.InvalidComponent:
                        return ComponentCheckoutResult.GetFailure(ComponentCheckoutFailureReason.InvalidComponent, false);

                    case ValidationStatus.ActivationPending:
                    case ValidationStatus.SessionRevoked:
                    default:
                        return ComponentCheckoutResult.GetFailure(ComponentCheckoutFailureReason.Unknown, false);
                }
            }
            //Offline
            else if (_sessionState.SessionState == SessionState.ActiveOffline || _sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession || _sessionState.SessionState == SessionState.ActiveOfflineCheckout)
            {
                return CheckOutFreeComponentsOffline(components, ComponentCheckoutFailureReason.ServiceUnreachable);
            }
            else
            {
                throw new InvalidOperationException("A session is not active.");
            }
        }

        private ComponentCheckoutResult CheckOutFreeComponentsOffline(StringOrStringArray componentName, ComponentCheckoutFailureReason failureReason)
        {
            //we are in offline mode, check for tampering
            if (ControlLogic.IsTimeInconsistencyDetected(_validationState.LastSuccessfulValidationTime, _validationState.FailedValidationTimesUtc, Now, false))
            {
                return ComponentCheckoutResult.GetFailure(ComponentCheckoutFailureReason.UserTamperingDetected, true);
            }

            //Come up with a list of requested components.  We need component info on all of them in order to see which are free
            if (!_validationState.LastSuccessfulValidationTime.HasValue)
            {
                //no log available right now, cannot check offline
                return ComponentCheckoutResult.GetFailure(failureReason, true);
            }

            if (!_validationState.ComponentsLoaded)
            {
                //cannot check offline if have not cached components yet
                return ComponentCheckoutResult.GetFailure(failureReason, true);
            }

            bool nonFreeOrUnknownComponentFound = false;
            foreach (string name in componentName)
            {
                var componentObject = _validationState.Components.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.Ordinal));
                if (componentObject == null)
                {
                    nonFreeOrUnknownComponentFound = true;
                    break;
                }

                bool nonFreeComponent = true;
                if (componentObject.LicenseModel == ComponentLicenseModel.Free)
                {
                    nonFreeComponent = false;
                }
                else if (componentObject.LicenseModel == ComponentLicenseModel.Token && componentObject.TokensRequiredAt(Now) == 0)
                {
                    nonFreeComponent = false;
                }

                if (nonFreeComponent)
                {
                    nonFreeOrUnknownComponentFound = true;
                    break;
                }
            }

            if (nonFreeOrUnknownComponentFound)
            {
                return ComponentCheckoutResult.GetFailure(failureReason, true);
            }
            else
            {
                return ComponentCheckoutResult.GetSuccess(true);
            }
        }

        /// <summary>
        /// Gets the current state of all components associated with the order covering this product (and that are relevant to this machine
        /// by way of the machine qualifier).
        /// </summary>
        public async Task<ComponentsStatus> GetComponentsStatusAsync()
        {
            if (_sessionState.SessionState == SessionState.Nonexistent || _sessionState.SessionState == SessionState.Ended)
            {
                throw new InvalidOperationException("A session is not active.");
            }
            else if (_sessionState.SessionState == SessionState.ActiveOffline || _sessionState.SessionState == SessionState.ActiveOfflineCheckout)
            {
                return new ComponentsStatus
                {
                    Success = false,
                    Components = _validationState.ComponentsIfLoaded().AsReadOnly(),
                    ComponentEntitlements = _validationState.ComponentEntitlementsIfLoaded().AsReadOnly()
                };
            }
            else
            {
                var result = await _webService.GetComponentsStatusAsync(_productId, _sessionState.SessionKey).ConfigureAwait(false);
                if (result.Success)
                {
                    _validationState.Components.Clear();
                    _validationState.Components.AddRange(result.Components);
                    _validationState.ComponentsLoaded = true;
                    _validationState.ComponentEntitlements.Clear();
                    _validationState.ComponentEntitlements.AddRange(result.ComponentEntitlements);
                    _validationState.ComponentEntitlementsLoaded = true;
                    return new ComponentsStatus
                    {
                        Success = true,
                        Components = result.Components.ToList().AsReadOnly(),
                        ComponentEntitlements = result.ComponentEntitlements.ToList().AsReadOnly()
                    };
                }
                else
                {
                    return new ComponentsStatus
                    {
                        Success = false,
                        Components = _validationState.ComponentsIfLoaded().AsReadOnly(),
                        ComponentEntitlements = _validationState.ComponentEntitlementsIfLoaded().AsReadOnly()
                    };
                }
            }
        }

        /// <summary>
        /// Returns true if the session is currently using the given checkout key.
        /// Allows client code from inside an AppSessionManager wrapper class to determine whether the given checkout key
        /// is still in use and alter its behavior appropriately.
        /// </summary>
        internal bool IsUsingLicenseCheckout(string checkoutKey)
        {
            return _sessionState.SessionState == SessionState.ActiveOfflineCheckout && _sessionState.OfflineCheckoutKey == checkoutKey;
        }

        /// <summary>
        /// Returns true if the session is currently using the given token checkout key.
        /// Allows client code from inside an AppSessionManager wrapper class to determine whether the given checkout key
        /// is still in use and alter its behavior appropriately.
        /// </summary>
        internal bool IsUsingComponentTokenCheckout(string checkoutKey)
        {
            return _sessionState.SessionState != SessionState.Ended && _sessionState.OfflineTokenCheckouts.Any(c => c.OfflineTokenCheckoutKey == checkoutKey);
        }

        /// <summary>
        /// Gets the current offline session ID, or null if this is not an offline session.
        /// </summary>
        internal Guid? CurrentOfflineSessionID()
        {
            if (_sessionState.SessionState == SessionState.ActiveOffline || _sessionState.SessionState == SessionState.ActiveOfflineCheckout || _sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession)
            {
                return _sessionState.OfflineSessionID;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Ends the active session if any and releases the license session seat.  An ended object cannot be used to activate
        /// a license again, a new instance must be created.  In that sense it is similar to a Dispose method, it is important
        /// to call this when done.  Otherwise the license session will not become available again until timeout.
        /// </summary>
        /// <returns>True if success.</returns>
        public async Task<bool> EndSessionAsync()
        {
            if (_sessionState.SessionState == SessionState.Nonexistent || _sessionState.SessionState == SessionState.Ended)
            {
                throw new InvalidOperationException("There is no active session to end.");
            }
            else if (_sessionState.SessionState == SessionState.Active || _sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession)
            {
                var result = await _webService.EndSessionAsync(_productId, _sessionState.AuthToken).ConfigureAwait(false);
                if (result.Success)
                {
                    //clean up first, then assume ended on the off chance that cleanup somehow throws errors, then still let
                    //the client code proceed happily thinking it can reactivate again.
                    if (_sessionState.SessionState == SessionState.ActiveOfflineWithOnlineSession)
                    {
                        OfflineSessionInfoHelper.EndOfflineSession(_validationState, _sessionState, null);
                    }
                    _sessionState.SessionState = SessionState.Ended;
                    return true;
                }
                else
                {
                    return false;
                }

            }
            else
            {
                OfflineSessionInfoHelper.EndOfflineSession(_validationState, _sessionState, Now);
                _sessionState.SessionState = SessionState.Ended;
                return true;
            }
        }

        private enum ValidationResult
        {
            OnlineSuccess,
            OnlineFailure,
            OfflineSuccess,
            OfflineFailure,
            OfflineFailureUserTampering
        }
    }
}
