using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace brilevio.Licensing.Server
{
  public class UserControlManager
  {
    private UserState _state;
    private ValidatedSessionState _sessionState;
    private Guid _productId;
    private Version _version;
    private Guid _instanceId;
    private UserSessionManager _sessionManager;
    private ILicensingWebService _webService;
    private DisallowReentrancyMarker _reentrancyMarker;

    /// <summary>
    /// Gets the product that this control manager represents.
    /// </summary>
    public Guid ProductId
    {
      get { return _productId; }
    }

    /// <summary>
    /// Gets the instanceId that this control manager represents.
    /// </summary>
    public Guid InstanceId
    {
      get { return _instanceId; }
    }

    /// <summary>
    /// Gets the user state, which can be saved to preserve state between application runs.
    /// </summary>
    public IUserState UserState
    {
      get { return _state; }
    }

    /// <summary>
    /// Gets the session state, which can be saved to preserve state between application runs.
    /// </summary>
    public IValidatedSessionState SessionState
    {
      get { return _sessionState; }
    }

    /// <summary>
    /// Gets the control strategy used by this control manager
    /// </summary>
    public ControlStrategy Strategy
    {
      get;
    }
    /// <summary>
    /// Gets the public key used to encrypt extmessages. The private key is needed to decrypt the messages.
    /// </summary>
    public PublicKeyFile PublicKeyFile
    {
      get;
    }

    /// <summary>
    /// Initializes a new instance of the ControlManager class
    /// </summary>
    /// <param name="productId">ID of the product in the license server.</param>
    /// <param name="version">Version of the product whose license is being checked.
    /// The same value is supplied each time the application is run.</param>
    /// <param name="instanceId">Instance ID to be used for the license, supplied by the caller.
    /// The same value must be supplied each time the application is run.</param>
    /// <param name="publicKey">Public key used to encrypt extmessages. The private key in licensing server is needed to decrypt the messages./// </param>
    /// <param name="savedState">State preserved from a prior application run.</param>
    /// <param name="sessionState">State preserved from a prior application run.</param>
    public UserControlManager(Guid productId, Version version, Guid instanceId, PublicKeyFile publicKey, ControlStrategy controlStrategy = null, IUserState savedState = null,
      IValidatedSessionState sessionState = null)
      : this(productId, version, instanceId, new LicensingWebService(publicKey), publicKey, controlStrategy, savedState, sessionState) 
    { }

    /// <summary>
    /// Only intended be used for testing, purposes to enable use of a stub web service.
    /// </summary>
    internal UserControlManager(Guid productId, Version version, Guid instanceId, ILicensingWebService webService, PublicKeyFile publicKey, ControlStrategy controlStrategy = null, IUserState savedState = null, IValidatedSessionState sessionState = null)
    {
      // The stub-web-service path still needs a client; every request goes through _webService.
      if (webService == null) { throw new ArgumentNullException("webService"); }
      // A session state only makes sense on top of a user state, so a session without its user is
      // rejected; user state alone is allowed.
      if (savedState == null && sessionState != null)
      {
        throw new ArgumentException("If the sessionState parameter has a value, the savedState parameter must also have a value.");
      }

      PublicKeyFile = publicKey;
      _webService = webService;
      _productId = productId;
      _version = version;
      _instanceId = instanceId;
      // A shared default strategy object is never used; when none is passed, each manager gets its
      // own.
      Strategy = controlStrategy ?? new ControlStrategy();
      // Locked here so the strategy cannot be changed after the manager has been built around it.
      Strategy.Lock();
      // One marker per manager. Every public request that takes it throws if another request on
      // this manager is still running, so calls must be awaited one at a time.
      _reentrancyMarker = new DisallowReentrancyMarker("A licensing request is already in progress.");

      // Both wrappers are always built, even from null saved values, so later code can use _state
      // and _sessionState without null checks.
      _state = new UserState(savedState);
      _sessionState = new ValidatedSessionState(sessionState);
    }

    /// <summary>
    /// First step of system flow; the instance is registered with the license server.
    /// </summary>
    public async Task<RegistrationResult> RegisterAsync(UserInfo userInfo, UserIdentity userIdentity)
    {
      // userInfo is not null-checked here; a null userInfo fails at the Verify call below instead.
      if (userIdentity == null) { throw new ArgumentNullException("userIdentity"); }

      // Runs before the reentrancy guard, so bad input fails without blocking other requests.
      userInfo.Verify();

      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        return await ControlManagerHelper.RegisterAsync(_state, async () => { return await RegisterCore(userInfo, userIdentity); })
          .ConfigureAwait(false);
      }
    }

    private async Task<RegisterResultBase> RegisterCore(UserInfo userInfo, UserIdentity userIdentity)
    {
      return
        await
          _webService.RegisterUserAsync(_productId, _instanceId, userInfo, userIdentity)
            .ConfigureAwait(false);
    }

    /// <summary>
    /// The helper receives the session manager lazily, so the manager is only built when validation
    /// needs it. A new session is begun through BeginSessionAsync, and an existing one is extended
    /// with the same requested duration.
    /// </summary>
    public async Task<SessionValidity> ValidateSessionAsync(UserIdentity userIdentity, TimeSpan? requestedSessionDuration = null)
    {
      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        return await ControlManagerHelper.ValidateSessionAsync(
          Strategy, _state, _sessionState, 
          () => {
            // The session manager is built from the user state as it stands at this call, so
            // registration must come first for the manager to carry the right user ID and
            // features.
            EnsureWebSessionManager();
            return _sessionManager;
          },
          async () => await _sessionManager.BeginSessionAsync(userIdentity, requestedSessionDuration).ConfigureAwait(false),
          () => _sessionManager.ExtendSessionAsync(requestedSessionDuration)
          ).ConfigureAwait(false);
      }
    }

    /// <summary>
    /// This path takes no reentrancy guard, so it may run while another request on this manager is
    /// still in progress.
    /// </summary>
    public async Task<LicenseInfo> GetLicenseInfo()
    {
      // With no manager, or a session that was never started or has ended, nothing is asked of the
      // server.
      if (_sessionManager == null 
        || _sessionState.SessionState == brilevio.Licensing.SessionState.None
        || _sessionState.SessionState == brilevio.Licensing.SessionState.Ended)
      {
        return LicenseInfo.NoActiveSession;
      }

      return await _sessionManager.GetLicenseInfo();
    }

    /// <returns>Result of the component checkout.</returns>
    public async Task<ComponentCheckoutResult> CheckOutComponentsAsync(params string[] componentNames)
    {
      // These checks come before the guard, so misuse throws at once. A session manager exists
      // only after ValidateSessionAsync or EndSessionAsync has run.
      if (!_state.Registered)
      {
        throw new InvalidOperationException("The instance must be registered.");
      }
      if (_sessionManager == null)
      {
        throw new InvalidOperationException("A session is not active.");
      }
      if (componentNames == null) { throw new ArgumentNullException("componentNames"); }
      if (componentNames.Length == 0) { throw new ArgumentException("At least one component must be specified.", "componentNames"); }

      // One name is sent as a single string and several as an array; the server call takes either
      // shape.
      var names = componentNames.Length == 1
        ? new StringOrStringArray(componentNames[0])
        : new StringOrStringArray(componentNames);

      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        return await _sessionManager.CheckOutComponentsAsync(names).ConfigureAwait(false);
      }
    }

    /// <returns>Result of the component checkin.</returns>
    public async Task<ComponentCheckinResult> CheckInComponentsAsync(params string[] componentNames)
    {
      if (!_state.Registered)
      {
        throw new InvalidOperationException("The instance must be registered.");
      }
      if (_sessionManager == null)
      {
        throw new InvalidOperationException("A session is not active.");
      }
      if (componentNames == null) { throw new ArgumentNullException("componentNames"); }
      if (componentNames.Length == 0) { throw new ArgumentException("At least one component must be specified.", "componentNames"); }

      var names = componentNames.Length == 1
        ? new StringOrStringArray(componentNames[0])
        : new StringOrStringArray(componentNames);

      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        return await _sessionManager.CheckInComponentsAsync(names).ConfigureAwait(false);
      }
    }

    public async Task<ComponentCheckoutResult> CheckOutConsumableComponentAsync(string componentName, int? tokenCount = null)
    {
      if (!_state.Registered)
      {
        throw new InvalidOperationException("The instance must be registered.");
      }
      if (_sessionManager == null)
      {
        throw new InvalidOperationException("A session is not active.");
      }
      // A null, empty or whitespace-only name all throw ArgumentNullException. A null tokenCount
      // is passed on unchanged.
      if (string.IsNullOrWhiteSpace(componentName)) { throw new ArgumentNullException("componentName"); }

      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        return await _sessionManager.CheckOutConsumableComponentAsync(componentName, tokenCount).ConfigureAwait(false);
      }
    }

    /// <summary>
    /// Unlike the other session calls, this one takes no reentrancy guard.
    /// </summary>
    public async Task<ComponentsStatus> GetComponentsStatusAsync()
    {
      if (!_state.Registered)
      {
        throw new InvalidOperationException("The instance must be registered.");
      }
      if (_sessionManager == null)
      {
        throw new InvalidOperationException("A session is not active.");
      }

      var result = await _sessionManager.GetComponentsStatusAsync();

      // Lists are copied and wrapped read-only so callers cannot change the result. On failure the
      // lists are empty rather than null.
      if (result.Success)
      {
        return new ComponentsStatus
        {
          Success = true,
          Components = result.Components.ToList().AsReadOnly(),
          ComponentEntitlements = result.ComponentEntitlements.ToList().AsReadOnly()
        };
      }

      return new ComponentsStatus { Success = false, Components = new List<ComponentInfo>().AsReadOnly(), ComponentEntitlements = new List<ComponentEntitlementInfo>().AsReadOnly() };
    }

    /// <summary>
    /// Runs only once; later changes to _state do not reach a manager that already exists.
    /// </summary>
    private void EnsureWebSessionManager()
    {
      if (_sessionManager == null)
      {
        var sessionInfo = WebSessionInfo.CreateFrom(_state.GracePeriodForValidationFailures,
          _state.SessionDuration,
          _state.Features,
          _state.FeatureGroups,
          _sessionState);
        _sessionManager = new UserSessionManager(_webService, _productId, _version, _instanceId, _state.UserId, sessionInfo);
      }
    }

    public async Task EndSessionAsync()
    {
      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        // EndSessionAsync may build a session manager just to end a session restored from saved
        // state.
        await ControlManagerHelper.EndSessionAsync(_state, _sessionState,
          () =>
          {
            EnsureWebSessionManager();
            return _sessionManager;
          },
          () => _sessionManager.EndSessionAsync()
          ).ConfigureAwait(false);
      }
    }

    /// <summary>
    /// Check a license out fully to this computer for use when the computer is offline.
    /// </summary>
    public async Task<OfflineCheckoutValidity> CheckoutFullLicenseAsync(TimeSpan desiredCheckoutDuration, InstanceIdentity instanceIdentity)
    {
      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        // The first null leaves the components unspecified, and the final true asks for the full
        // license document to be returned.
        CheckOutLicenseResult result = await _webService.CheckOutLicenseAsync(
            _productId,
            _instanceId,
            _version,
            null,
            desiredCheckoutDuration,
            instanceIdentity,
            null,
            true)
          .ConfigureAwait(false);

        if (result.Status == CheckOutLicenseResult.CheckOutLicenseStatus.Success)
        {
          // The signed license and checksum are kept in user state, so saving UserState keeps the
          // checkout across runs.
          _state.OfflineCheckouts.Add(new OfflineWebLicenseCheckoutInfo()
          {
            CheckoutKey = result.CheckoutKey,
            Expiration = result.ExpirationTime.AsDateTime(),
            FullLicense = result.FullLicenseJSON,
            FullLicenseChecksum = result.FullLicenseChecksum
          });
          // Expired checkouts are pruned against the current UTC time right after the new one is
          // added.
          _state.CleanOfflineCheckouts(TimeProvider.Current.UtcNow);

          return OfflineCheckoutValidity.Valid(result.ExpirationTime);
        }
        else
        {
          return OfflineCheckoutValidity.Invalid(ControlManagerHelper.StatusToReason(result.Status));
        }
      }
    }

    /// <summary>
    /// Register a computer using already-checked out license
    /// </summary>
    public async Task<RegistrationResult> RegisterOfflineAsync(StreamReader licenseFile,InstanceIdentity instanceIdentity)
    {
      if (licenseFile == null) { throw new ArgumentNullException("licenseFile"); }
      if (instanceIdentity == null) { throw new ArgumentNullException("instanceIdentity"); }

      // This default is returned only when no later branch sets a result.
      RegistrationResult registrationResult = new RegistrationResult(false, "General failure");
     
      using (DisallowReentrancy.Here(_reentrancyMarker))
      {
        // The signature check runs before the JSON is parsed, so an unsigned or changed license
        // file is never deserialized.
        LicenseFile license = LicenseFile.ReadLicenseFile(licenseFile);

        //Validate license

        if (ValidateLicenseFile(license))
        {
          FullLicense fullLicense = JsonConvert.DeserializeObject<FullLicense>(license.FullLicense, WebHelper.JsonSettingsFullLicense);

          // Register instance
          var result = await _webService.RegisterLicenseAsync(
            _productId,
            license,
            PublicKeyFile,
            instanceIdentity);

          if (result.Success)
          {
            // Matches by checksum, so a license checked out earlier through
            // CheckoutFullLicenseAsync is reused instead of added twice.
            var checkout = _state.OfflineCheckouts.Where(oc => oc.FullLicenseChecksum == license.FullLicenseChecksum).FirstOrDefault();
            if (checkout == null)
            {
              checkout = new OfflineWebLicenseCheckoutInfo()
              {
                CheckoutKey = PublicKeyFile.FileText,
                FullLicense = license.FullLicense,
                FullLicenseChecksum = license.FullLicenseChecksum,
                Expiration = fullLicense.ExpirationDateTime
              };
              _state.OfflineCheckouts.Add(checkout);
            }
            // Uses the system clock, not TimeProvider.Current as in CheckoutFullLicenseAsync, so a
            // test clock does not affect this check.
            if (checkout.IsActive(new UtcDateTime(DateTime.UtcNow)))
            {
              registrationResult = new RegistrationResult(true, string.Empty);
            }
            else
            {
              // The server may accept the license and the call still fail here when the stored
              // checkout is no longer active.
              registrationResult = new RegistrationResult(false, "Offline registration has expired");
            }
          }
          else
          {

            registrationResult = new RegistrationResult(false, "Instance is invalid "+result.ErrorMessage);
          }
        }
        else
        {
          registrationResult = new RegistrationResult(false, "License file is not valid.");
        }
      }
      return registrationResult;
    }

    /// <summary>
    /// Returns whether the license file signature can be verified
    /// </summary>
    /// <param name="lf"></param>
    public bool ValidateLicenseFile(LicenseFile lf)
    {
      // Verifies the checksum as a signature over the license text with the configured public key.
      // Throws if lf is null, since its members are read directly.
      return KeyReader.VerifySignature(PublicKeyFile, lf.FullLicense, lf.FullLicenseChecksum);
    }


}
}
