/*
 * Client for a licensing web API. Each public async method packs its arguments into a dictionary
 * and posts it encrypted to one endpoint under "/api/v3.3/auth/" on the configured host. It then
 * maps the JSON reply onto a result object. AddCommonData adds the product GUID and any identity
 * or user data, GetUri builds the address, and GetRSAProvider picks the public key that encrypts
 * the request. That key comes from a local license server when one is configured, fetched at most
 * once a minute and cached; otherwise it is the PublicKeyFile given to the constructor. HTTP
 * failures become "unreachable" or failed results, and any other failure resets the fetch window
 * so the next request asks the local server for its key again.
 */
namespace brilevio.Licensing.WebServiceClient {
using brilevio.Licensing.Client;
using brilevio.Licensing.Server;
using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient.Json;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

/// <summary>
/// An instance holds mutable key-cache state (_localPublicKey and TryPublicKey) that every request
/// method on it reads or resets, so all calls made through one instance share the same cached local
/// key and the same retry window.
/// </summary>
class LicensingWebService : ILicensingWebService {
	/// <summary>
	/// Fallback key from the constructor. GetRSAProvider uses it whenever GetPublicKey returns
	/// null, which happens on every call when no local license server is configured.
	/// </summary>
	private readonly PublicKeyFile _publicKey;
	/// <summary>
	/// Last PEM key fetched from a local license server. Only a later fetch that returns PEM text
	/// replaces it, so a failed fetch leaves the previous value in place.
	/// </summary>
	private string _localPublicKey;
	/// <summary>
	/// Earliest time at which GetPublicKey may contact the local server again. MinValue means
	/// "fetch on the next call", because it is earlier than any DateTime.Now.
	/// </summary>
	private DateTime TryPublicKey = DateTime.MinValue;
	public LicensingWebService(PublicKeyFile publicKey) {
		// The fallback key must exist from the start, because GetRSAProvider reads its FileText
		// whenever no local key is available.
		if (publicKey == null) throw new ArgumentNullException("publicKey");
		_publicKey = publicKey;
	}

	/// <summary>
	/// Registers an install against a license key. Building the data, the URI and the RSA provider
	/// all happen before the try, so a duplicate identity key or an unusable public key throws out
	/// of this method rather than coming back as a failed result.
	/// </summary>
	public async Task<RegisterInstanceResult> RegisterInstanceAsync(Guid productId, string licenseKey, InstanceIdentity instanceIdentity) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, null, null);
		postData.Add(WebServiceConstants.LicenseKey, licenseKey);
		var uri = GetUri("register_instance.json");
		var encryptionKey = await GetRSAProvider();
		try {
			// A reply that is not JSON, or that lacks the success flag, throws here and is
			// reported through the general-error catch below.
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			if (((bool)response[WebServiceConstants.ResultIsSuccess])) {
				var result = new RegisterInstanceResult();
				result.Success = true;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				// Guid.Parse throws on a missing or malformed GUID, so a reply that claims success
				// but carries no usable instance GUID still ends as a general error.
				result.InstanceId = Guid.Parse((string)response[WebServiceConstants.ResultInstanceGuid]);
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				result.FirstRegisteredAt = GetDate((string)response[WebServiceConstants.ResultFirstRegisteredAt]);
				return result;
			}

			// The server answered but refused. Only the time and the message are read, so
			// InstanceId and the other success fields keep their defaults.
			var result2 = new RegisterInstanceResult();
			result2.Success = false;
			result2.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
			result2.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
			return result2;
		} catch (HttpRequestException reqx) {
			var result = new RegisterInstanceResult();
			result.Success = false;
			// The transport's own message is appended to a fixed prefix, so callers see both the
			// category and the cause.
			result.ErrorMessage = string.Format("Error contacting registration service. {0}", reqx.Message);
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				// Resetting to MinValue makes the next GetPublicKey call fetch again instead of
				// reusing _localPublicKey, since the failure may have come from a stale local key.
				TryPublicKey = DateTime.MinValue;
			}

			var result = new RegisterInstanceResult();
			result.Success = false;
			result.ErrorMessage = string.Format("A general error occurred during registration. Please contact the software vendor. ({0})", x.Message);
			return result;
		}
	}

	/// <summary>
	/// Checks an existing instance with the server. A null instanceVersion throws at ToString
	/// before the try and escapes to the caller.
	/// </summary>
	public async Task<ValidateInstanceResult> ValidateInstanceAsync(Guid productId, Guid instanceId, Version instanceVersion, InstanceIdentity instanceIdentity = null) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, null, null);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		postData.Add(WebServiceConstants.Version, instanceVersion.ToString());
		var uri = GetUri("validate_instance.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			// The numeric "status" field is cast straight to ValidationStatus. A missing field
			// makes the cast throw, which ends as GeneralError. A number with no named member
			// passes through unchanged and takes the non-success branch.
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new ValidateInstanceResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				// When the feature or group keys are absent, ParseStringArray gives empty arrays,
				// so Features and FeatureGroups are never null on success.
				result.Features = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatures);
				result.FeatureGroups = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatureGroups);
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				return result;
			} else {
				var result = new ValidateInstanceResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new ValidateInstanceResult();
			// Network failures get ServiceUnreachable, separate from GeneralError, so a caller can
			// tell "could not reach the server" from "got an unusable reply".
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new ValidateInstanceResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Registers a user on an existing instance, named by instanceId. User info and user identity
	/// are sent, but no instance identity.
	/// </summary>
	public async Task<RegisterUserResult> RegisterUserAsync(Guid productId, Guid instanceId, UserInfo userInfo, UserIdentity userIdentity) {
		var postData = new Dictionary<string, object>();
		// The null instance identity keeps "instance_identity" out of the request entirely, rather
		// than sending an empty object.
		AddCommonData(postData, productId, null, userIdentity, userInfo);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		var uri = GetUri("register_user.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			if (((bool)response[WebServiceConstants.ResultIsSuccess])) {
				var result = new RegisterUserResult();
				result.Success = true;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.FirstRegisteredAt = GetDate((string)response[WebServiceConstants.ResultFirstRegisteredAt]);
				result.UserId = Guid.Parse((string)response[WebServiceConstants.ResultUserGuid]);
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				return result;
			}

			var result2 = new RegisterUserResult();
			result2.Success = false;
			result2.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
			result2.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
			return result2;
		} catch (HttpRequestException reqx) {
			var result = new RegisterUserResult();
			result.Success = false;
			result.ErrorMessage = string.Format("Error contacting registration service. {0}", reqx.Message);
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new RegisterUserResult();
			result.Success = false;
			result.ErrorMessage = string.Format("A general error occurred during registration. Please contact the software vendor. ({0})", x.Message);
			return result;
		}
	}

	/// <summary>
	/// Registers instance and user in one request. The success branch reads the instance GUID, user
	/// GUID, grace period and session duration, so a reply missing any of them throws and becomes a
	/// general error.
	/// </summary>
	public async Task<RegisterAppResult> RegisterAppAsync(Guid productId, string licenseKey, UserInfo userInfo, InstanceIdentity instanceIdentity, UserIdentity userIdentity) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, userIdentity, userInfo);
		postData.Add(WebServiceConstants.LicenseKey, licenseKey);
		var uri = GetUri("register_app.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			if (((bool)response[WebServiceConstants.ResultIsSuccess])) {
				var result = new RegisterAppResult();
				result.Success = true;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.InstanceId = Guid.Parse((string)response[WebServiceConstants.ResultInstanceGuid]);
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				// "session_duration" is required in this reply. int.Parse on a missing value
				// throws, unlike the feature arrays, which default to empty.
				result.SessionDuration = ParseSessionDuration(response);
				result.FirstRegisteredAt = GetDate((string)response[WebServiceConstants.ResultFirstRegisteredAt]);
				result.UserId = Guid.Parse((string)response[WebServiceConstants.ResultUserGuid]);
				return result;
			}

			var result2 = new RegisterAppResult();
			result2.Success = false;
			result2.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
			result2.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
			return result2;
		} catch (HttpRequestException reqx) {
			var result = new RegisterAppResult();
			result.Success = false;
			result.ErrorMessage = string.Format("Error contacting registration service. {0}", reqx.Message);
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new RegisterAppResult();
			result.Success = false;
			result.ErrorMessage = string.Format("A general error occurred during registration. Please contact the software vendor. ({0})", x.Message);
			return result;
		}
	}

	/// <summary>
	/// The grace period arrives as whole seconds and is read through a string cast; for example
	/// "3600" gives one hour. A missing key yields a null string, int.Parse throws, and the calling
	/// method reports a general error.
	/// </summary>
	static TimeSpan ParseValidationGracePeriod(JToken json) {
		return TimeSpan.FromSeconds((int.Parse((string)json["validation_grace_period"])));
	}

	/// <summary>
	/// Same rule as the grace period: "900" becomes a 15-minute TimeSpan. A missing or non-integer
	/// value throws into the caller's catch.
	/// </summary>
	static TimeSpan ParseSessionDuration(JToken json) {
		return TimeSpan.FromSeconds((int.Parse((string)json["session_duration"])));
	}

	/// <summary>
	/// Returns the named string array from the reply, or an empty array when the key is absent.
	/// </summary>
	static string[] ParseFeaturesAndGroups(JToken json, string key) {
		return ParseStringArray(key, json);
	}

	/// <summary>
	/// Returns null when the token is JSON null, or when deserialization with
	/// WebHelper.JsonSettingsFullLicense throws. The exception is swallowed, so a bad license body
	/// never fails the checkout that carries it.
	/// </summary>
	static FullLicense TryParseFullLicense(JToken json, string key) {
		FullLicense fullLicense = null;
		try {
			if (json.Type != JTokenType.Null) {
				fullLicense = JsonConvert.DeserializeObject<FullLicense>(json.ToString(), WebHelper.JsonSettingsFullLicense);
			}
		} catch (Exception) {
		}

		return fullLicense;
	}       
	
	static string[] ParseStringArray(string key, JToken json) {
		// An absent key gives an empty array rather than null, so callers can store and iterate
		// the result without checks.
		if (json[key] == null) return new string[0];

		// Each element is converted with an explicit string cast, so numeric entries become their
		// text form.
		return json[key].Select(t => (string)t).ToArray();
	}

	/// <summary>
	/// Starts a user session on an instance. user_guid is always sent here, while the requested
	/// duration is optional.
	/// </summary>
	public async Task<BeginSessionResult> BeginUserSessionAsync(Guid productId, Version version, Guid instanceId, Guid userId, UserIdentity userIdentity = null, TimeSpan? requestedSessionDuration = default(TimeSpan?)) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, userIdentity, null);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		postData.Add(WebServiceConstants.Version, version.ToString());
		postData.Add("user_guid", userId);
		if (requestedSessionDuration != null) {
			// The duration is sent as whole seconds in a string. The int cast drops fractions, so
			// 90.7 seconds sends "90". When the argument is null the field is left out and the
			// server picks the length.
			postData.Add("duration", ((int)requestedSessionDuration.Value.TotalSeconds).ToString());
		}

		var uri = GetUri("begin_user_session.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new BeginSessionResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				// The session key read here is the value the component check-in, check-out and
				// status methods post as "session_key".
				result.SessionKey = (string)response["session_key"];
				result.Features = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatures);
				result.FeatureGroups = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatureGroups);
				result.Components = ParseComponents(response);
				result.ComponentEntitlements = ParseComponentEntitlements(response);
				// The auth token comes from the field named "token", the same name that
				// ExtendSessionAsync, EndSessionAsync and GetLicenseInfoAsync post.
				result.AuthToken = (string)response["token"];
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				result.SessionDuration = ParseSessionDuration(response);
				return result;
			} else {
				var result = new BeginSessionResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new BeginSessionResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new BeginSessionResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Starts an app session. Unlike BeginUserSessionAsync, the user is optional and instance
	/// identity is included. user_guid is added only when userId has a value.
	/// </summary>
	public async Task<BeginAppSessionResult> BeginAppSessionAsync(Guid productId, Guid instanceId, Version instanceVersion, Guid? userId, InstanceIdentity instanceIdentity = null, UserIdentity userIdentity = null, TimeSpan? requestedSessionDuration = default(TimeSpan?)) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, userIdentity, null);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		postData.Add(WebServiceConstants.Version, instanceVersion.ToString());
		if (userId != null) {
			// Only set when a user is given, so the request carries "user_guid" only in that case.
			postData.Add("user_guid", userId);
		}

		if (requestedSessionDuration != null) {
			postData.Add("duration", ((int)requestedSessionDuration.Value.TotalSeconds).ToString());
		}

		var uri = GetUri("begin_app_session.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new BeginAppSessionResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.SessionKey = (string)response["session_key"];
				result.Features = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatures);
				result.FeatureGroups = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatureGroups);
				result.Components = ParseComponents(response);
				result.ComponentEntitlements = ParseComponentEntitlements(response);
				result.AuthToken = (string)response["token"];
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				result.SessionDuration = ParseSessionDuration(response);
				return result;
			} else {
				var result = new BeginAppSessionResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new BeginAppSessionResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new BeginAppSessionResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Each entry under "components" is read as the component JSON type and converted with its
	/// Deserialize. An absent key gives an empty array through the null-conditional and the ??
	/// fallback.
	/// </summary>
	ComponentInfo[] ParseComponents(JToken json) {
		return json["components"]?.Select(t => t.ToObject<component>().Deserialize()).ToArray() ?? new ComponentInfo[] { };
	}

	/// <summary>
	/// Same pattern for "component_entitlements": an absent key gives an empty array, never null.
	/// </summary>
	ComponentEntitlementInfo[] ParseComponentEntitlements(JToken json) {
		return json["component_entitlements"]?.Select(t => t.ToObject<component_entitlement>().Deserialize()).ToArray() ?? new ComponentEntitlementInfo[] { };
	}
	/// <summary>
	/// Extends a session named only by its token. On success the reply's "token" is returned as
	/// AuthToken, together with refreshed features and durations.
	/// </summary>
	public async Task<ExtendSessionResult> ExtendSessionAsync(Guid productId, string token, TimeSpan? requestedExtensionDuration = default(TimeSpan?)) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("token", token);
		if (requestedExtensionDuration != null) {
			// Same whole-second truncation as at session start; omitted when no extension length
			// is requested.
			postData.Add("duration", ((int)requestedExtensionDuration.Value.TotalSeconds).ToString());
		}

		var uri = GetUri("extend_session.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new ExtendSessionResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.AuthToken = (string)response["token"];
				result.Features = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatures);
				result.FeatureGroups = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatureGroups);
				result.GracePeriodForValidationFailures = ParseValidationGracePeriod(response);
				result.SessionDuration = ParseSessionDuration(response);
				return result;
			} else {
				var result = new ExtendSessionResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new ExtendSessionResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new ExtendSessionResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Releases components held in the session named by sessionKey. It posts components.Value as
	/// given and returns the component and entitlement lists from the reply, parsed the same way as
	/// the check-out path.
	/// </summary>
	public async Task<CheckInComponentResult> CheckInComponentsAsync(Guid productId, string sessionKey, StringOrStringArray components) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("session_key", sessionKey);
		postData.Add("components", components.Value);
		var uri = GetUri("check_in_components.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new CheckInComponentResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.Components = ParseComponents(response);
				result.ComponentEntitlements = ParseComponentEntitlements(response);
				return result;
			} else {
				var result = new CheckInComponentResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}	
		} catch (HttpRequestException ex) {
			var result = new CheckInComponentResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new CheckInComponentResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Checks out one or more named components in a session. Only the endpoint and the fields
	/// differ from the consumable variant; the request and reply handling are shared in
	/// CheckOutComponentsCommonAsync.
	/// </summary>
	public async Task<CheckOutComponentResult> CheckOutComponentsAsync(Guid productId, string sessionKey, StringOrStringArray components) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("session_key", sessionKey);
		postData.Add("components", components.Value);
		return await CheckOutComponentsCommonAsync(postData, "check_out_components.json", productId);
	}

	/// <summary>
	/// Checks out a consumable component with an optional token count, through the same shared
	/// request path as CheckOutComponentsAsync.
	/// </summary>
	public async Task<CheckOutComponentResult> CheckOutConsumableComponentAsync(Guid productId, string sessionKey, string component, int? tokenCount = default(int?)) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("session_key", sessionKey);
		postData.Add("component", component);
		// token_count is added even when tokenCount is null, so the key is always present and may
		// carry a null value.
		postData.Add("token_count", tokenCount);
		return await CheckOutComponentsCommonAsync(postData, "check_out_consumable_component.json", productId);
	}

	/// <summary>
	/// Shared by both check-out methods. Building the URI, choosing the key, posting and mapping
	/// errors all happen here, so callers only supply the prepared dictionary and the endpoint
	/// name.
	/// </summary>
	async Task<CheckOutComponentResult> CheckOutComponentsCommonAsync(Dictionary<string, object> postData, string uriPart, Guid productId) {
		var uri = GetUri(uriPart);
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new CheckOutComponentResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.Components = ParseComponents(response);
				result.ComponentEntitlements = ParseComponentEntitlements(response);
				return result;
			} else {
				var result = new CheckOutComponentResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new CheckOutComponentResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new CheckOutComponentResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Ends a session identified by its token. Success is true whenever the post completes and the
	/// reply parses as JSON; only the server time is read from it.
	/// </summary>
	public async Task<EndSessionResult> EndSessionAsync(Guid productId, string token) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("token", token);
		var uri = GetUri("end_session.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var result = new EndSessionResult();
			result.Success = true;
			result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
			return result;
		} catch (HttpRequestException ex) {
			var result = new EndSessionResult();
			result.Success = false;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new EndSessionResult();
			result.Success = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Asks whether a release exists for the given release configuration. It skips AddCommonData,
	/// so only product, instance and configuration are sent, with no identity data.
	/// </summary>
	public async Task<GetCurrentReleaseResult> GetCurrentReleaseAsync(Guid productId, Guid instanceId, string releaseConfiguration) {
		var postData = new Dictionary<string, object>();
		postData.Add(WebServiceConstants.ProductGuid, productId);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		postData.Add("release_configuration", releaseConfiguration);
		var uri = GetUri("current_release.json");
		var encryptionKey = await GetRSAProvider();
		try {
			// Awaited without ConfigureAwait(false), so the continuation returns to the caller's
			// synchronization context if there is one.
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey));
			// "available" is read as a string and passed to bool.Parse, which accepts "true" or
			// "false" in any letter case. A missing value makes bool.Parse throw, and the method
			// returns a failure.
			if (bool.Parse((string)response["available"])) {
				var result = new GetCurrentReleaseResult();
				result.Success = true;
				result.IsAvailable = true;
				result.Tag = (string)response["tag"];
				result.Data = (string)response["data"];
				return result;
			} else {
				// "No release available" still counts as a successful call. Tag and Data stay
				// unset.
				var result = new GetCurrentReleaseResult();
				result.Success = true;
				result.IsAvailable = false;
				return result;
			}
		} catch (HttpRequestException reqx) {
			var result = new GetCurrentReleaseResult();
			result.Success = false;
			result.ErrorMessage = reqx.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new GetCurrentReleaseResult();
			result.Success = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Gets the current component state for a session. The reply is deserialized directly into the
	/// components_status type rather than read through a JObject.
	/// </summary>
	public async Task<ComponentsStatusResult> GetComponentsStatusAsync(Guid productId, string sessionKey) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("session_key", sessionKey);
		var uri = GetUri("components_status.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var result = JsonConvert.DeserializeObject<components_status>(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			// Lists missing from the reply become empty arrays, so both arrays are non-null
			// whenever Success is true.
			return new ComponentsStatusResult {
				Components = result.components?.Select(c => c.Deserialize()).ToArray() ?? new ComponentInfo[] { },
				ComponentEntitlements = result.component_entitlements?.Select(e => e.Deserialize()).ToArray() ?? new ComponentEntitlementInfo[] { },
				Success = true
			};
		} catch (HttpRequestException ex) {
			var result = new ComponentsStatusResult();
			result.Success = false;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new ComponentsStatusResult();
			result.Success = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Checks out the license for a fixed duration and returns a checkout key and expiry time. On
	/// request it also returns the full license body.
	/// </summary>
	public async Task<CheckOutLicenseResult> CheckOutLicenseAsync(Guid productId, Guid instanceId, Version instanceVersion, Guid? userId, TimeSpan checkoutDuration, InstanceIdentity instanceIdentity = null, UserIdentity userIdentity = null, bool fullLicense = false) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, userIdentity, null);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		postData.Add(WebServiceConstants.Version, instanceVersion.ToString());
		// Unlike the session methods, this duration is cast to long before sending, still dropping
		// fractional seconds, so 7.5 days sends "648000".
		postData.Add("duration", ((long)checkoutDuration.TotalSeconds).ToString());
		if (fullLicense) {
			// Sent only when requested. bool.ToString writes the value as "True".
			postData.Add("full_license", fullLicense.ToString());
		}
		
		if (userId != null) {
			postData.Add("user_guid", userId);
		}

		var uri = GetUri("check_out_license.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new CheckOutLicenseResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.CheckoutKey = (string)response["checkout_key"];
				result.ExpirationTime = GetDate((string)response["expiration_time"]);
				result.Features = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatures);
				result.FeatureGroups = ParseFeaturesAndGroups(response, WebServiceConstants.ResultFeatureGroups);
				// Both forms are kept: FullLicense is the parsed object (null if parsing failed),
				// FullLicenseJSON is the raw string, and FullLicenseChecksum is passed through
				// untouched.
				result.FullLicense = TryParseFullLicense(response, WebServiceConstants.FullLicense);
				result.FullLicenseJSON = (string)response[WebServiceConstants.FullLicense];
				result.FullLicenseChecksum = (string)response[WebServiceConstants.FullLicenseChecksum];
				return result;
			} else {
				var result = new CheckOutLicenseResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new CheckOutLicenseResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new CheckOutLicenseResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Returns a license checkout by its key. Like EndSessionAsync, any reply that parses as JSON
	/// counts as success.
	/// </summary>
	public async Task<CheckInLicenseResult> CheckInLicenseAsync(Guid productId, string checkoutKey) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("checkout_key", checkoutKey);
		var uri = GetUri("check_in_license.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var result = new CheckInLicenseResult();
			result.Success = true;
			result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
			return result;
		} catch (HttpRequestException ex) {
			var result = new CheckInLicenseResult();
			result.Success = false;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new CheckInLicenseResult();
			result.Success = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Checks out tokens from one component entitlement for a set duration. The entitlement id,
	/// token count and duration are all sent as strings.
	/// </summary>
	public async Task<CheckOutComponentTokensResult> CheckOutComponentTokensAsync(Guid productId, Guid instanceId, Version instanceVersion, Guid? userId, int entitlementId, int tokenCount, TimeSpan checkoutDuration, InstanceIdentity instanceIdentity = null, UserIdentity userIdentity = null) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, userIdentity, null);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		postData.Add(WebServiceConstants.Version, instanceVersion.ToString());
		postData.Add("duration", ((int)checkoutDuration.TotalSeconds).ToString());
		postData.Add("token_count", tokenCount.ToString());
		postData.Add("component_entitlement_id", entitlementId.ToString());
		if (userId != null) {
			postData.Add("user_guid", userId);
		}

		var uri = GetUri("check_out_component_tokens.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new CheckOutComponentTokensResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				// The checkout key returned here is the value CheckInComponentTokensAsync posts as
				// "checkout_key".
				result.CheckoutKey = (string)response["checkout_key"];
				result.ExpirationTime = GetDate((string)response["expiration_time"]);
				return result;
			} else {
				var result = new CheckOutComponentTokensResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new CheckOutComponentTokensResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new CheckOutComponentTokensResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Returns a component token checkout by its key. Any reply that parses as JSON counts as
	/// success.
	/// </summary>
	public async Task<CheckInComponentTokensResult> CheckInComponentTokensAsync(Guid productId, string checkoutKey) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("checkout_key", checkoutKey);
		var uri = GetUri("check_in_component_tokens.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var result = new CheckInComponentTokensResult();
			result.Success = true;
			result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
			return result;
		} catch (HttpRequestException ex) {
			var result = new CheckInComponentTokensResult();
			result.Success = false;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new CheckInComponentTokensResult();
			result.Success = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Reports a session that ran offline. offlineSession must be non-null, since its Version is
	/// read before the try.
	/// </summary>
	public async Task<RecordOfflineSessionResult> RecordOfflineSessionAsync(Guid productId, Guid instanceId, Guid? userId, OfflineSessionInfo offlineSession, UserIdentity userIdentity = null) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, userIdentity, null);
		postData.Add(WebServiceConstants.InstanceGuid, instanceId);
		if (userId != null) {
			postData.Add("user_guid", userId);
		}

		postData.Add(WebServiceConstants.Version, offlineSession.Version.ToString());
		// Start time, end time and session key are each added only when present, so the request
		// carries only the values the offline session actually recorded.
		if (offlineSession.StartTime != null) {
			postData.Add("start_time", ToDateString(offlineSession.StartTime?.AsDateTime()));
		}

		if (offlineSession.EndTime != null) {
			postData.Add("end_time", ToDateString(offlineSession.EndTime?.AsDateTime()));
		}

		if (offlineSession.SessionKey != null) {
			postData.Add("session_key", offlineSession.SessionKey);
		}

		if (offlineSession.ComponentCheckouts != null) {
			// Each component checkout becomes an anonymous object with name, start_time and
			// token_count. The start time is formatted by ToDateString, so it matches the server's
			// timestamp format.
			postData.Add("component_checkouts", offlineSession.ComponentCheckouts.Select(checkout => new { name = checkout.Name, start_time = ToDateString(checkout.StartTime), token_count = checkout.TokenCount }).ToArray());
		}

		var uri = GetUri("record_offline_session.json");
		var encryptionKey = await GetRSAProvider();
		try {
			// The reply body is not parsed. If the post completes without an exception, the
			// session counts as recorded.
			await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false);
			var result = new RecordOfflineSessionResult();
			result.Success = true;
			result.ServerReached = true;
			return result;
		} catch (HttpRequestException ex) {
			var result = new RecordOfflineSessionResult();
			result.Success = false;
			result.ServerReached = false;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (ServerReachedWithNonSuccessErrorCodeException ex) {
			var result = new RecordOfflineSessionResult();
			result.Success = false;
			result.ServerReached = true;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new RecordOfflineSessionResult();
			result.Success = false;
			result.ServerReached = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Returns the local license server's public key, or null, in which case GetRSAProvider falls
	/// back to the constructor's key. Without a local server it always returns null without any
	/// network call.
	/// </summary>
	public async Task<string> GetPublicKey() {
		string ret = null;
		if (IsLocalWebServer) {
			// Once the one-minute window has passed, the key is fetched again. Inside the window
			// the cached value is returned without contacting the server.
			if (TryPublicKey < DateTime.Now) {
				var uri = GetUri("PublicKey");
				try {
					var key = await WebHelper.GetDataAsync(ConnectionSettings.Client, uri).ConfigureAwait(false);
					// Only text starting with a PEM public-key header is accepted. Anything else
					// leaves ret null for this call and keeps the old cache.
					if (key.StartsWith("-----BEGIN PUBLIC KEY-----")) {
						ret = key;
						_localPublicKey = ret;
					}
				} catch (Exception) {
				}

				// The window is set after every attempt, whether it succeeded or failed, so an
				// unreachable local server is asked at most once a minute.
				TryPublicKey = DateTime.Now + TimeSpan.FromMinutes(1);
			} else {
				// This can be null if no fetch has ever succeeded, which again sends
				// GetRSAProvider to the fallback key.
				ret = _localPublicKey;
			}
		}

		return ret;
	}

	/// <summary>
	/// Gets owner name, logo URL and expiry for the license behind a session token. Missing owner
	/// fields stay null, and a missing expiry gives a default UtcDateTime through GetDate.
	/// </summary>
	public async Task<LicenseInfoResult> GetLicenseInfoAsync(Guid productId, string token) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, null, null, null);
		postData.Add("token", token);
		var uri = GetUri("get_license_info.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JObject.Parse(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false));
			var status = (ValidationStatus)(int)response[WebServiceConstants.ResultStatus];
			if (status == ValidationStatus.Success) {
				var result = new LicenseInfoResult();
				result.Status = status;
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				result.OwnerName = (string)response[WebServiceConstants.OwnerName];
				result.OwnerLogoUrl = (string)response[WebServiceConstants.OwnerLogoUrl];
				result.Expiry = GetDate((string)response[WebServiceConstants.LicenseExpiry]);
				return result;
			} else {
				var result = new LicenseInfoResult();
				result.Status = status;
				result.ErrorMessage = (string)response[WebServiceConstants.ResultErrorMessage];
				result.ServerTime = GetDate((string)response[WebServiceConstants.ResultTime]);
				return result;
			}
		} catch (HttpRequestException ex) {
			var result = new LicenseInfoResult();
			result.Status = ValidationStatus.ServiceUnreachable;
			result.ErrorMessage = ex.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new LicenseInfoResult();
			result.Status = ValidationStatus.GeneralError;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Registers a license file together with the public key it was issued against. The reply is
	/// deserialized straight into RegisterLicenseResult with the full-license JSON settings, so its
	/// Success and message come from the server.
	/// </summary>
	public async Task<RegisterLicenseResult> RegisterLicenseAsync(Guid productId, LicenseFile licenseFile, PublicKeyFile publicKey, InstanceIdentity instanceIdentity) {
		var postData = new Dictionary<string, object>();
		AddCommonData(postData, productId, instanceIdentity, null, null);
		postData.Add(WebServiceConstants.FullLicense, licenseFile);
		// The key's raw file text is sent, not the parsed RSA key.
		postData.Add(WebServiceConstants.PublicKey, publicKey.FileText);
		var uri = GetUri("register_license.json");
		var encryptionKey = await GetRSAProvider();
		try {
			var response = JsonConvert.DeserializeObject<RegisterLicenseResult>(await PostEncryptedAsync(uri, productId, postData, encryptionKey).ConfigureAwait(false), WebHelper.JsonSettingsFullLicense);
			return response;
		} catch (HttpRequestException reqx) {
			var result = new RegisterLicenseResult();
			result.Success = false;
			result.ErrorMessage = reqx.Message;
			return result;
		} catch (Exception x) {
			// clear out stored local_public_key in case tryPublicKey is still valid,
			// in case we had been in local web server mode
			if (ConnectionSettings.IsLocalLicenseServer) {
				TryPublicKey = DateTime.MinValue;
			}

			var result = new RegisterLicenseResult();
			result.Success = false;
			result.ErrorMessage = x.Message;
			return result;
		}
	}

	/// <summary>
	/// Parses the server's timestamp format. A null input gives a default UtcDateTime instead of
	/// throwing, which lets optional reply fields stay empty.
	/// </summary>
	internal static UtcDateTime GetDate(string rfc822Time) {
		if (rfc822Time == null) {
			return default;
		}
		// The zzz specifier needs a colon in the offset, so the regex rewrites the trailing four
		// digits: "+0130" becomes "+01:30". Parsing uses the invariant culture, so English day and
		// month names are required.
		DateTime parsed = DateTime.ParseExact(Regex.Replace(rfc822Time, @"(?<hours>[0-9]{2})(?<minutes>[0-9]{2})$", m => m.Groups["hours"].Value + ":" + m.Groups["minutes"].Value), "ddd, dd MMM yyyy HH:mm:ss zzz", CultureInfo.InvariantCulture);
		return new UtcDateTime(parsed);
	}

	/// <summary>
	/// Passes null through as null, so an unset optional timestamp stays null in the request.
	/// </summary>
	internal static string ToDateString(UtcDateTime? value) {
		if (value == null) {
			return null;
		}

		return ToDateString(value.Value);
	}

	internal static string ToDateString(UtcDateTime value) {
		var dt = value.AsDateTime();
		// The time is converted to local time and formatted with a "+01:00"-style offset, then the
		// colon is removed to give "+0100", the reverse of GetDate. Day and month names come from
		// the current culture.
		return Regex.Replace(dt.ToLocalTime().ToString("ddd, dd MMM yyyy HH:mm:ss zzz"), @"(?<hours>[0-9]{2}):(?<minutes>[0-9]{2})$", m => m.Groups["hours"].Value + m.Groups["minutes"].Value);
	}

	/// <summary>
	/// Builds the endpoint address. For example, a Host ending in "/" with "end_session.json" gives
	/// Host without that slash plus "/api/v3.3/auth/end_session.json", avoiding a double slash.
	/// Only one trailing slash is removed.
	/// </summary>
	Uri GetUri(string subUri) {
		subUri = subUri ?? "";
		var licServerUrl = ConnectionSettings.Host;
		if (licServerUrl.EndsWith("/")) {
			licServerUrl = licServerUrl.Substring(0, licServerUrl.Length - 1);
		}

		return new Uri(licServerUrl + "/api/v3.3/auth/" + subUri);
	}

	/// <summary>
	/// Adds the fields shared by most requests: the product GUID always, then user identity,
	/// instance identity and user info when they are not null. Dictionary.Add throws on duplicate
	/// keys, and every caller runs this before its try block, so that error escapes the public
	/// method.
	/// </summary>
	private static void AddCommonData(Dictionary<string, object> postData, Guid productId, InstanceIdentity instanceIdentity, UserIdentity userIdentity, UserInfo? userInfo) {
		postData.Add(WebServiceConstants.ProductGuid, productId);
		if (userIdentity != null) {
			var userIdentityDictionary = new Dictionary<string, object>();
			foreach (var idItem in userIdentity.Data) {
				userIdentityDictionary.Add(idItem.Key, idItem.Value);
			}

			// Every user identity gets a version marker of 2 under the key named by
			// WebServiceConstants. Identity data that already uses that key throws here.
			userIdentityDictionary.Add(WebServiceConstants.Get("UserIdentityVersion"), 2);
			postData.Add(WebServiceConstants.UserIdentity, userIdentityDictionary);
		}

		if (instanceIdentity != null) {
			var instanceIdentityDictionary = new Dictionary<string, object>();
			// Settings equal to their default of 1 are left out; only values that differ from it
			// are written with an underscore prefix.
			if (instanceIdentity.Version != 1) {
				instanceIdentityDictionary.Add("_version", instanceIdentity.Version);
			}

			if (instanceIdentity.MaximumMismatchCount != 1) {
				instanceIdentityDictionary.Add("_max_mismatch_count", instanceIdentity.MaximumMismatchCount);
			}

			foreach (var idItem in instanceIdentity.Values) {
				var d = new Dictionary<string, object>();
				// Each identity value becomes a nested object holding its value, plus only the
				// attributes that differ from their defaults.
				d.Add("value", idItem.Value.Value);
				if (idItem.Value.Weight != 1) {
					d.Add("_weight", idItem.Value.Weight);
				}

				// Case sensitivity is the default, so the flag is written only when it is false.
				if (!idItem.Value.CaseSensitive) {
					d.Add("_case_sensitive", idItem.Value.CaseSensitive);
				}

				if (idItem.Value.MaxArrayValueDifference != 1) {
					d.Add("_max_array_value_difference", idItem.Value.MaxArrayValueDifference);
				}

				instanceIdentityDictionary.Add(idItem.Key, d);
			}

			postData.Add("instance_identity", instanceIdentityDictionary);
		}

		if (userInfo != null) {
			var userInfoDictionary = new Dictionary<string, object>();
			// UserInfo is a nullable struct, so its fields are read through Value after the null
			// check.
			userInfoDictionary.Add("name", userInfo.Value.Name);
			userInfoDictionary.Add("email", userInfo.Value.Email);
			userInfoDictionary.Add("additional_user_info", userInfo.Value.AdditionalData);
			postData.Add("user_info", userInfoDictionary);
		}
	}

	/// <summary>
	/// Sends every request through the shared client in ConnectionSettings.Client. WebHelper does
	/// the encryption with the given RSA provider and returns the reply body as a string.
	/// </summary>
	private Task<string> PostEncryptedAsync(Uri uri, Guid productId, Dictionary<string, object> data, RSACryptoServiceProvider rsaProvider) {
		return WebHelper.PostEncryptedAsync(ConnectionSettings.Client, uri, productId, data, rsaProvider);
	}

	private async Task<RSACryptoServiceProvider> GetRSAProvider() {
		try {
			// A local key from GetPublicKey takes priority; when it returns null, the key file
			// given to the constructor is used.
			var keyText = await GetPublicKey() ?? _publicKey.FileText;
			return KeyReader.ReadPublicKey(keyText);
		} catch (Exception ex) {
			// Any failure to read the key is wrapped as InvalidOperationException. All callers run
			// this outside their try blocks, so the exception reaches their caller instead of
			// becoming a result.
			throw new InvalidOperationException("Invalid public key", ex);
		}
	}

	/// <summary>
	/// Reads ConnectionSettings on every access, so a change to that setting is seen by the next
	/// GetPublicKey call.
	/// </summary>
	public bool IsLocalWebServer => ConnectionSettings.IsLocalLicenseServer;
}
}
