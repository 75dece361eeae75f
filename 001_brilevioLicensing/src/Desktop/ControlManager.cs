using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace brilevio.Licensing.Desktop
{
	/// <summary>
	/// Enables applications to implement software licensing control.
	/// To use:  Call the <code>RegisterAsync</code> method, then the <code>ValidateSessionAsync</code> method.
	/// Continue to call <code>ValidateSessionAsync</code> at least as often as the LicenseValidationInterval.
	/// </summary>
	public class ControlManager
	{
		// readonly fields
		private readonly brilevio.Licensing.WebServiceClient.ILicensingWebService _webService;
        private readonly DisallowReentrancyMarker _reentrancyMarker;
        private readonly ControlStrategy _strategy;

		// internal readonly fields
		private readonly ValidationState _state;
		private readonly ValidatedSessionState _sessionState;
		private readonly Version _version;
		private readonly UserIdentity _userIdentity;
		private readonly InstanceIdentity _instanceIdentity;

		// mutable fields
		private AppSessionManager _sessionManager;

		/// <summary>
		/// Gets the ID of the product to be licensed
		/// </summary>
		public Guid ProductId { get; }

		/// <summary>
		/// Gets the current validation state
		/// </summary>
		public IValidationState ValidationState { get { return _state; } }

		/// <summary>
		/// Gets the current session state
		/// </summary>
		public IValidatedSessionState SessionState { get { return _sessionState; } }

		/// <summary>
		/// Gets the strategy in use by this instance
		/// </summary>
		public ControlStrategy Strategy { get { return _strategy; } }

		/// <summary>
		/// Instantiate a new ControlManager for the given product and Version, the public key, and
		/// the given instance information.
		/// </summary>
		/// <param name="productId">The ID of the product</param>
		/// <param name="version">The version of this product</param>
		/// <param name="publicKey">The public key of the product to be licensed</param>
		/// <param name="userIdentity">Information about the user executing the process</param>
		/// <param name="instanceIdentity">Information about the machine executing the process</param>
		/// <param name="controlStrategy">Required control guidelines</param>
		/// <param name="savedState">Saved information about previous activity</param>
		/// <param name="sessionState">Saved information about the current session</param>
		public ControlManager(Guid productId, Version version, PublicKeyFile publicKey, UserIdentity userIdentity, InstanceIdentity instanceIdentity, ControlStrategy controlStrategy = null, IValidationState savedState = null, IValidatedSessionState sessionState = null)
			: this(productId, version, new brilevio.Licensing.WebServiceClient.LicensingWebService(publicKey), userIdentity, instanceIdentity, controlStrategy, savedState, sessionState)
		{
		}

		/// <summary>
		/// Instantiate a new ControlManager for the given product and Version, the web service client, and
		/// the given instance information.
		/// </summary>
		/// <param name="productId">The ID of the product</param>
		/// <param name="version">The version of this product</param>
		/// <param name="webService">The web service client used for licensing requests</param>
		/// <param name="userIdentity">Information about the user executing the process</param>
		/// <param name="instanceIdentity">Information about the machine executing the process</param>
		/// <param name="controlStrategy">Required control guidelines</param>
		/// <param name="savedState">Saved information about previous activity</param>
		/// <param name="sessionState">Saved information about the current session</param>
		internal ControlManager(Guid productId, Version version, brilevio.Licensing.WebServiceClient.ILicensingWebService webService, UserIdentity userIdentity, InstanceIdentity instanceIdentity, ControlStrategy controlStrategy = null, IValidationState savedState = null, IValidatedSessionState sessionState = null)
		{
			if (version == null)
			{
				throw new ArgumentNullException("version");
			}
			if (webService == null)
			{
				throw new ArgumentNullException("webService");
			}
			if (userIdentity == null)
			{
				throw new ArgumentNullException("userIdentity");
			}
			if (instanceIdentity == null)
			{
				throw new ArgumentNullException("instanceIdentity");
			}
			// A session state only makes sense alongside the validation state it was saved with,
			// so it may not be restored on its own.
			if (savedState == null && sessionState != null)
			{
				throw new ArgumentException("If the sessionState parameter has a value, the savedState parameter must also have a value.");
			}

			_webService = webService;
			ProductId = productId;
			_version = version;
			_userIdentity = userIdentity;
			_instanceIdentity = instanceIdentity;
			// A null strategy falls back to the default ControlStrategy.
			_strategy = controlStrategy ?? new ControlStrategy();
			// The strategy is locked once it is owned here, including a caller-supplied one.
			_strategy.Lock();
            _reentrancyMarker = new DisallowReentrancyMarker("A licensing request is already in progress.");
            // Both state objects are always created, even from null saved values, so later code
            // never has to null-check _state or _sessionState.
            _state = new ValidationState(savedState);
			_sessionState = new ValidatedSessionState(sessionState);
		}

		/// <summary>
		/// Validates a license key to be used to control the product to be licensed.
		/// This method MUST be called prior to calling ValidateSessionAsync().
		/// </summary>
		/// <param name="licenseKey">A valid license key</param>
		/// <returns></returns>
		public async Task<RegistrationResult> RegisterAsync(string licenseKey, UserInfo userInfo)
		{
			if (licenseKey == null)
			{
				throw new ArgumentNullException("licenseKey");
			}
			// userInfo is dereferenced here without a null check, so a null userInfo throws a
			// NullReferenceException rather than an ArgumentNullException.
			userInfo.Verify();

			// Every licensing request is guarded by the same marker, so starting a second request
			// while one is still awaited throws instead of running both against shared state.
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				return await ControlManagerHelper.RegisterAsync(_state, () => RegisterCore(licenseKey, userInfo)).ConfigureAwait(continueOnCapturedContext: false);
			}
		}

		private async Task<RegisterResultBase> RegisterCore(string licenseKey, UserInfo userInfo)
		{
			return await _webService.RegisterAppAsync(ProductId, licenseKey, userInfo, _instanceIdentity, _userIdentity).ConfigureAwait(continueOnCapturedContext: false);
		}

		/// <summary>
		/// Validates the license
		/// </summary>
		/// <param name="requestedSessionDuration">Session duration desired.  Actual session duration may be shorter per your licensing policies.</param>
		/// <returns></returns>
		public async Task<SessionValidity> ValidateSessionAsync(TimeSpan? requestedSessionDuration = null)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{

				// State is initialized before the Registered check, so a saved state is taken into
				// account before deciding whether the instance is registered.
				ControlManagerHelper.InitializeState(_state);

				if (!_state.Registered)
				{
					// An unregistered instance gets a validity from the strategy and the current
					// time without contacting the server.
					return ControlManagerHelper.GetUnregisteredValidity<SessionValidity>(_strategy, _state, TimeProvider.Current.UtcNow, ValidityFactory.ForSessionValidity);
				}

				EnsureWebSessionManagerCreated();

				// The first call begins a session, later calls extend it, and once ended the
				// session can't be restarted on this instance.
				if (_sessionState.SessionState == global::brilevio.Licensing.SessionState.NotStarted)
				{
					return await _sessionManager.BeginSessionAsync(requestedSessionDuration).ConfigureAwait(continueOnCapturedContext: false);
				}
				else if (_sessionState.SessionState == global::brilevio.Licensing.SessionState.Ended)
				{
					throw new InvalidOperationException("The current session was already ended.");
				}
				return await _sessionManager.ExtendSessionAsync(requestedSessionDuration).ConfigureAwait(continueOnCapturedContext: false);
			}
		}

		private void EnsureWebSessionManagerCreated()
		{
			// The session manager is created lazily, once, and is then reused for the lifetime of
			// this instance.
			if (_sessionManager == null)
			{
				_sessionManager = new AppSessionManager(_webService, ProductId, _version, _state, _sessionState, _instanceIdentity, _userIdentity);
			}
		}

		/// <summary>
		/// Checks out a license for offline use.  This checkout can be useful in situations where a session cannot be validated when the application 
		/// is starting, such as when a fixed floating license is being used in a virtual machine that may not have access to the server.
		/// 
		/// The returned checkout key should be saved so that in the future, the application can install the license and activate the session even
		/// if the server cannot be reached.
		/// </summary>
		/// <param name="desiredCheckoutDuration">The desired offline checkout duration.</param>
		/// <returns>The outcome of the check out request</returns>
		public async Task<OfflineCheckoutValidity> CheckOutLicenseForOfflineUseAsync(TimeSpan desiredCheckoutDuration)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				EnsureRegistered();

				var response = await _webService.CheckOutLicenseAsync(ProductId, _state.InstanceId, _version, _state.UserId, desiredCheckoutDuration, _instanceIdentity, _userIdentity).ConfigureAwait(continueOnCapturedContext: false);
				if (response.Status == CheckOutStatus.Success)
				{
					// Only successful checkouts are stored locally. The expiration is converted
					// from the server's UTC value.
					_state.OfflineCheckouts.Add(new OfflineCheckoutInfo()
					{
						CheckoutKey = response.CheckoutKey,
						Expiration = response.ExpirationTime.AsDateTime(),
						Features = response.Features,
						FeatureGroups = response.FeatureGroups
					});
					// Adding a checkout also prunes entries whose expiration plus the removal
					// grace period has passed.
					_state.CleanOfflineCheckouts(TimeProvider.Current.UtcNow);
					return OfflineCheckoutValidity.Valid(response.ExpirationTime);
				}
				else
				{
					return OfflineCheckoutValidity.Invalid(ControlManagerHelper.StatusToReason(response.Status));
				}
			}
		}

		/// <summary>
		/// Check out component tokens for offline use.
		/// </summary>
		/// <param name="componentEntitlementID"></param>
		/// <param name="tokenCount"></param>
		/// <param name="desiredCheckoutDuration"></param>
		/// <returns></returns>
		public async Task<OfflineCheckoutValidity> CheckOutComponentTokensForOfflineUseAsync(int componentEntitlementID, int tokenCount, TimeSpan desiredCheckoutDuration)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				EnsureRegistered();

				var response = await _webService.CheckOutComponentTokensAsync(ProductId, _state.InstanceId, _version, _state.UserId, componentEntitlementID, tokenCount, desiredCheckoutDuration, _instanceIdentity, _userIdentity).ConfigureAwait(continueOnCapturedContext: false);
				if (response.Status == CheckOutStatus.Success)
				{
					_state.OfflineTokenCheckouts.Add(new OfflineTokenCheckoutInfo()
					{
						CheckoutKey = response.CheckoutKey,
						EntitlementID = componentEntitlementID,
						TokenCount = tokenCount,
                        Expiration = response.ExpirationTime.AsDateTime()
					});
					// Same pruning as for license checkouts, using the shared grace period.
					_state.CleanOfflineTokenCheckouts(TimeProvider.Current.UtcNow);
					return OfflineCheckoutValidity.Valid(response.ExpirationTime);
				}
				else
				{
					return OfflineCheckoutValidity.Invalid(ControlManagerHelper.StatusToReason(response.Status));
				}
			}
		}

		/// <summary>
		/// Check in a previously checked out license that is no longer needed for offline use.
		/// </summary>
		/// <param name="checkoutKey">The key of a previously saved offline license checkout</param>
		/// <returns></returns>
		public async Task<bool> CheckInOfflineLicenseAsync(string checkoutKey)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				// A checkout backing the live session can't be checked in here, because the
				// session would lose its license. Ending the session is the only way shown to
				// release it.
				if (_sessionManager != null && _sessionManager.IsUsingLicenseCheckout(checkoutKey))
				{
					throw new InvalidOperationException("The specified license cannot be checked in because it is in use by the current session.  Use the EndSessionAsync method with optional boolean parameter to check in an offline license while it is use by a session.");
				}
				var response = await _webService.CheckInLicenseAsync(ProductId, checkoutKey);
				if (response.Success)
				{
					// The local record is removed only after the server accepts the check-in. On
					// failure it stays and can be retried.
					_state.OfflineCheckouts.RemoveAll(c => c.CheckoutKey == checkoutKey);
				}
				return response.Success;
			}
		}

		/// <summary>
		/// Check in offline component tokens that are no longer needed.
		/// </summary>
		/// <param name="checkoutKey">The key of a previously saved offline checkout</param>
		/// <returns></returns>
		public async Task<bool> CheckInOfflineComponentTokensAsync(string checkoutKey)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				if (_sessionManager != null && _sessionManager.IsUsingComponentTokenCheckout(checkoutKey))
				{
					throw new InvalidOperationException("The specified checkout cannot be checked in because it is in use by the current session.  Use the EndSessionAsync method with optional boolean parameter to check in an offline license while it is use by a session.");
				}
				var response = await _webService.CheckInComponentTokensAsync(ProductId, checkoutKey).ConfigureAwait(continueOnCapturedContext: false);
				if (response.Success)
				{
					_state.OfflineTokenCheckouts.RemoveAll(c => c.CheckoutKey == checkoutKey);
				}
				return response.Success;
			}
		}

		/// <summary>
		/// Returns information about the license for the current session only.
		/// </summary>
		/// <returns></returns>
		public async Task<LicenseInfo> GetLicenseInfo()
		{
			// Without an active session no request is made and a fixed no-session value is
			// returned.
			if (_sessionManager == null || _sessionState.SessionState == global::brilevio.Licensing.SessionState.NotStarted || _sessionState.SessionState == global::brilevio.Licensing.SessionState.Ended)
			{
				return LicenseInfo.NoActiveSession;
			}
			else
			{
				return await _sessionManager.GetLicenseInfo();
			}
		}

		/// <summary>
		/// Ends the current session, so that any checked out components are checked in, freeing them for other clients to use.
		/// </summary>
		/// <returns>true if the request was successful or false if the request was made but no server was available; if no request was made, it returns true</returns>
		public async Task<bool> EndSessionAsync()
		{
			// Nothing to end, which counts as success without contacting the server.
			if (_sessionManager == null || _sessionState.SessionState == global::brilevio.Licensing.SessionState.NotStarted || _sessionState.SessionState == global::brilevio.Licensing.SessionState.Ended)
			{
				return true;
			}

			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				return await _sessionManager
					.EndSessionAsync()
					.ConfigureAwait(continueOnCapturedContext: false);
			}
		}

		/// <summary>
		/// Gets current release data associated with the specified release configuration.  
		/// </summary>
		/// <param name="releaseConfiguration">The release configuration associated with the current release to retrieve</param>
		/// <returns></returns>
		public async Task<CurrentReleaseResult> GetCurrentReleaseAsync(string releaseConfiguration)
		{
			if (releaseConfiguration == null)
			{
				throw new ArgumentNullException("releaseConfiguration");
			}

			EnsureRegistered();
			var response = await _webService.GetCurrentReleaseAsync(ProductId, _state.InstanceId, releaseConfiguration).ConfigureAwait(continueOnCapturedContext: false);
			if (!response.Success)
			{
				return CurrentReleaseResult.GetError(response.ErrorMessage);
			}

			// A successful response may still have no current release, which is reported as
			// success without data rather than as an error.
			return response.IsAvailable
				? CurrentReleaseResult.GetSuccess(response.Tag, response.Data)
				: CurrentReleaseResult.GetSuccessWithoutCurrentRelease();
		}

		/// <summary>
		/// Checks out components.  Each specified component that was successfully checked out
		/// must be checked back in via 'CheckInComponentsAsync', typically at the end of the session.
		/// 
		/// Note that this method must only be called by an application that has started a floating session using 'ValidateSessionAsync'.
		/// </summary>
		/// <param name="componentNames">The names of the components to check out</param>
		/// <returns></returns>
		public async Task<ComponentCheckoutResult> CheckOutComponentsAsync(params string[] componentNames)
		{
			EnsureRegistered();

			if (_sessionManager == null)
			{
				throw new InvalidOperationException("A session is not active.");
			}

			if (componentNames == null)
			{
				throw new ArgumentNullException("componentNames");
			}
			if (componentNames.Length == 0)
			{
				throw new ArgumentException("At least one component must be specified.", "componentNames");
			}

			// A single name is passed as a plain string, not as a one-element array.
			var componentsToCheckOut = componentNames.Length == 1 ? new StringOrStringArray(componentNames[0]) : new StringOrStringArray(componentNames);

			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				return await _sessionManager.CheckOutComponentsAsync(componentsToCheckOut).ConfigureAwait(continueOnCapturedContext: false);
			}
		}

		/// <summary>
		/// Checks in components that were previously checked out.
		/// </summary>
		/// <param name="componentNames">The components to check in</param>
		/// <returns></returns>
		public async Task<ComponentCheckinResult> CheckInComponentsAsync(params string[] componentNames)
		{
			EnsureRegistered();

			if (_sessionManager == null)
			{
				throw new InvalidOperationException("A session is not active.");
			}

			if (componentNames == null)
			{
				throw new ArgumentNullException("componentNames");
			}
			if (componentNames.Length == 0)
			{
				throw new ArgumentException("At least one component must be specified.", "componentNames");
			}

			var componentsToCheckIn = componentNames.Length == 1 ? new StringOrStringArray(componentNames[0]) : new StringOrStringArray(componentNames);

			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				return await _sessionManager.CheckInComponentsAsync(componentsToCheckIn).ConfigureAwait(continueOnCapturedContext: false);
			}
		}

		/// <summary>
		/// Checks out a consumable component, optionally specifying the requested checkout amount.
		/// </summary>
		/// <param name="componentName">The component to check out</param>
		/// <param name="tokenCount">The amount to check out - see doc</param>
		/// <returns></returns>
		public async Task<ComponentCheckoutResult> CheckOutConsumableComponentAsync(string componentName, int? tokenCount = null)
		{
			EnsureRegistered();

			if (_sessionManager == null)
			{
				throw new InvalidOperationException("A session is not active.");
			}

			// Empty and whitespace-only names are rejected the same way as null.
			if (string.IsNullOrWhiteSpace(componentName))
			{
				throw new ArgumentNullException("componentName");
			}

			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				return await _sessionManager.CheckOutConsumableComponentAsync(componentName, tokenCount).ConfigureAwait(continueOnCapturedContext: false);
			}
		}

		/// <summary>
		/// Returns the component status relative to session component checkouts.
		/// </summary>
		/// <returns></returns>
		public Task<ComponentsStatus> GetComponentsStatusAsync()
		{
			EnsureRegistered();

			if (_sessionManager == null)
			{
				throw new InvalidOperationException("A session is not active.");
			}

			return _sessionManager.GetComponentsStatusAsync();
		}

		/// <summary>
		/// Attempts to upload any sessions recorded while offline.  Note that an application run in an offline environment is responsible for periodically attempting to upload
		/// these sessions; this is not done automatically.
		/// </summary>
		/// <returns>false if the server was reached but rejected an upload, otherwise true</returns>
		public async Task<bool> FlushOfflineSessionsAsync()
		{
			EnsureRegistered();

			// Nothing to upload, so no session manager is created and no request is made.
			if (_state.OfflineSessions.Count == 0)
			{
				return true;
			}

			EnsureWebSessionManagerCreated();
			Guid? currentSessionId = _sessionManager.CurrentOfflineSessionID();

			// Walks the list backwards so that RemoveAt(i) only shifts entries already visited; a
			// forward loop would skip the entry after each removed one.
			for (int i = _state.OfflineSessions.Count - 1; i >= 0; i--)
			{
				var sessionToUpload = _state.OfflineSessions[i];

				// Skip any offline session that is in progress
				if (sessionToUpload.LocalSessionId == currentSessionId)
				{
					continue;
				}

				var sessionInfo = new brilevio.Licensing.WebServiceClient.OfflineSessionInfo()
				{
					StartTime = sessionToUpload.UtcStartTime,
					EndTime = sessionToUpload.UtcEndTime,
					Version = _version,
					SessionKey = sessionToUpload.SessionKey,
					ComponentCheckouts = sessionToUpload.ComponentCheckouts
						?.Select(cc => new brilevio.Licensing.WebServiceClient.OfflineSessionComponentCheckoutInfo()
						{
							Name = cc.Component,
							StartTime = cc.UtcCheckoutTime,
							TokenCount = cc.TokenCount
						})
						.ToArray() ?? new brilevio.Licensing.WebServiceClient.OfflineSessionComponentCheckoutInfo[0]
				};

				var response = await _webService.RecordOfflineSessionAsync(this.ProductId, this._state.InstanceId, this._state.UserId, sessionInfo, this._userIdentity).ConfigureAwait(continueOnCapturedContext: false);
				if (response.Success)
				{
					_state.OfflineSessions.RemoveAt(i);
				}
				else if (response.ServerReached)
				{
					// A rejection from a reachable server stops the whole flush and leaves this
					// entry and all lower-indexed entries in place for a later call.
					return false;
				}
				else // Server was not reached
				{
					sessionToUpload.UploadAttempts++;
					// An entry is dropped after its third attempt where the server was not
					// reached, so a session that never gets through is discarded rather than kept
					// forever. Attempts where the server answered but rejected it are never
					// counted.
					if (sessionToUpload.UploadAttempts == 3)
					{
						_state.OfflineSessions.RemoveAt(i);
					}
				}
			}

			return true;
		}

		/// <summary>
		/// Throws unless the instance was registered, either in this process or through the saved
		/// state.
		/// </summary>
		private void EnsureRegistered()
		{
			if (!_state.Registered)
			{
				throw new InvalidOperationException("The instance must be registered.");
			}
		}
	}
}
