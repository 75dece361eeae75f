using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient;
using System;
using System.Threading.Tasks;
using brilevio.Licensing.Desktop;
using brilevio.Licensing.TimeHandling;

namespace brilevio.Licensing.Server
{
	public class ServerControlManager
	{
		public ServerControlManager(Guid productId, Version version, PublicKeyFile publicKey, ControlStrategy? controlStrategy = null, IServerState? savedState = null) : this(productId, version, new LicensingWebService(publicKey), publicKey, controlStrategy, savedState)
		{
		}

		internal ServerControlManager(Guid productId, Version version, ILicensingWebService webService, PublicKeyFile publicKey, ControlStrategy? controlStrategy = null, IServerState? savedState = null)
		{
			if (version == null)
				throw new ArgumentNullException(nameof(version));

			if (webService == null)
				throw new ArgumentNullException(nameof(webService));

			_version = version;
			_webService = webService;

			PublicKeyFile = publicKey;

			_productId = productId;

			Strategy = controlStrategy ?? new ControlStrategy();
			Strategy.Lock();

			_reentrancyMarker = new DisallowReentrancyMarker("A licensing request is already in progress.");

			_state = new ServerState(savedState);
		}


		ServerState _state;
		Guid _productId;
		Version _version;
		ILicensingWebService _webService;
		DisallowReentrancyMarker _reentrancyMarker;
		InstanceIdentity? _instanceIdentity;

		/// <summary>
		/// The app-authors product id.
		/// </summary>
		public Guid ProductId => _productId;

		/// <summary>
		/// The server license state
		/// </summary>
		public IServerState ServerState => _state;

		/// <summary>
		/// The control stategy for the server
		/// </summary>
		public ControlStrategy Strategy { get; }

		public PublicKeyFile PublicKeyFile { get; }

		/// <summary>
		/// Registers a license key with the web service.
		/// </summary>
		/// <param name="licenseKey">The license key</param>
		/// <param name="instanceIdentity">Web machine identity</param>
		/// <returns>Registration result</returns>
		public async Task<RegistrationResult> RegisterAsync(
			string licenseKey,
			InstanceIdentity instanceIdentity)
		{
			if (licenseKey == null)
				throw new ArgumentNullException(nameof(licenseKey));

			if (instanceIdentity == null)
				throw new ArgumentNullException(nameof(instanceIdentity));

			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				_instanceIdentity = instanceIdentity;
				return await ControlManagerHelper.RegisterAsync(_state,
					() => RegisterCore(licenseKey, instanceIdentity))
					.ConfigureAwait(false);
			}

		}

		async Task<RegisterResultBase> RegisterCore(string licenseKey, InstanceIdentity instanceIdentity)
		{
			return await _webService.RegisterInstanceAsync(
				_productId,
				licenseKey,
				instanceIdentity);
		}

		/// <summary>
		/// Validates an instance of an application using the web service.
		/// </summary>
		/// <param name="instanceIdentity">Identity of the registered web app instance.</param>
		/// <returns>The validity information</returns>
		public async Task<InstanceValidity> ValidateInstanceAsync(InstanceIdentity instanceIdentity)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				return await ControlManagerHelper.ValidateInstanceAsync(
					Strategy,
					_state,
					async () => await _webService.ValidateInstanceAsync(
						_productId,
						_state.InstanceId,
						_version,
						instanceIdentity).ConfigureAwait(false)
				).ConfigureAwait(false);
			}
		}

		void EnsureRegistered(ControlState _state)
		{
			if (!_state.Registered)
			{
				throw new InvalidOperationException("The instance must be registered.");
			}
		}

		/// <summary>
		/// Checks out the license offline
		/// </summary>
		/// <param name="desiredCheckoutDuration">The requested checkout duration, actual checkout time depends on licensing.</param>
		/// <returns>The validity information</returns>
		public async Task<OfflineCheckoutValidity> CheckOutLicenseForOfflineUseAsync(TimeSpan desiredCheckoutDuration)
		{
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				EnsureRegistered(_state);
				var result = await _webService.CheckOutLicenseAsync(
					_productId,
					_state.InstanceId,
					_version,
					null,
					desiredCheckoutDuration,
					_instanceIdentity!,
					null,
					false).ConfigureAwait(false);

				if (result.Status == ValidationStatus.Valid)
				{
					_state.OfflineCheckouts.Add(new OfflineCheckoutInfo
					{
						CheckoutKey = result.CheckoutKey,
						Expiration = result.ExpirationTime.AsDateTime(),
						Features = result.Features,
						FeatureGroups = result.FeatureGroups,
					});

					_state.UpdateOfflineCheckouts();
					return OfflineCheckoutValidity.Valid(result.ExpirationTime);
				}

				return OfflineCheckoutValidity.Invalid(ControlManagerHelper.StatusToReason(result.Status));
			}
		}

		/// <summary>
		/// Checks in the license that was already checked out offline
		/// </summary>
		/// <param name="checkoutKey">Checkout Key given at the time of the offline checkout.</param>
		/// <returns>True for check in success, otherwise false</returns>
		public async Task<bool> CheckInOfflineLicenseAsync(
			string checkoutKey
		)
		{
			bool success = false;
			using (DisallowReentrancy.Here(_reentrancyMarker))
			{
				var result = await _webService.CheckInLicenseAsync(
					_productId,
					checkoutKey);

				if (result.Success)
				{
					_state.OfflineCheckouts.RemoveAll(c => c.CheckoutKey == checkoutKey);
					_state.UpdateOfflineCheckouts();
				}
				success = result.Success;
			}
			return success;
		}
	}
}
