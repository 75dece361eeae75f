/*
 * Drives the licensing state shared by registration, instance validation and session validation.
 * Each entry point first seeds FirstLaunchTime, then either applies the unregistered grace rules
 * or calls a caller-supplied server callback. Results update a ControlState in place. An
 * unreachable server or general error logs a failure time and falls back to the offline grace
 * period from CheckOfflineStatus. Any other server answer counts as a contact: it clears the
 * failure times and records the status. Validities are built through an IValidityFactory, so the
 * same checks yield either instance or session validity.
 */
using brilevio.Licensing.Server;
using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.Utilities;
using brilevio.Licensing.WebServiceClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace brilevio.Licensing
{
	internal static class ControlManagerHelper
	{
		#region Registration

		/// <summary>
		/// Already-registered state returns success without calling the callback. On success, the
		/// registration time and grace period come from the result, failed registration times are
		/// cleared, and the derived-state hook runs last, after the base fields are set.
		/// </summary>
		public static async Task<RegistrationResult> RegisterAsync(ControlState state, Func<Task<RegisterResultBase>> registrationCallback)
		{
			InitializeState(state);

			if (state.Registered)
			{
				return RegistrationResult.GetSuccess();
			}

			var regResult = await registrationCallback().ConfigureAwait(false);

			if (regResult.Success)
			{
				state.Registered = true;
				state.RegisteredAt = regResult.FirstRegisteredAt.Value;
				state.GracePeriodForValidationFailures = regResult.GracePeriodForValidationFailures;
				state.FailedRegistrationTimes.Clear();
				state.AdditionalUpdateAfterRegistrationSuccess(regResult);

				return RegistrationResult.GetSuccess();
			}

			// The failed attempt is stamped with the server time when one is reported, otherwise
			// local time, and inserted at index 0, so the list stays newest first;
			// GetUnregisteredValidity later treats these times as a lower bound for the clock.
			state.FailedRegistrationTimes.Insert(0, (regResult.ServerTime ?? GetUTCNow()).AsDateTime());

			return RegistrationResult.GetError(regResult.ErrorMessage);
		}

		/// <summary>
		/// Runs at the start of every entry point so that later tampering and grace checks always
		/// have a first launch time; the default value marks state that was never initialized.
		/// </summary>
		internal static void InitializeState(ControlState state)
		{
			// If this is the first time this product has ever been run, use local time.
			if (state.FirstLaunchTime == default(UtcDateTime))
				state.FirstLaunchTime = GetUTCNow();
		}

		private static UtcDateTime GetUTCNow()
		{
			return TimeProvider.Current.UtcNow;
		}

		#endregion

		#region Validation

		public static async Task<InstanceValidity> ValidateInstanceAsync(ControlStrategy strategy, ServerState state, Func<Task<ValidateInstanceResult>> validateInstanceCallback)
		{
			InitializeState(state);

			// Starts as local time and is replaced only by a server-reported time, so state
			// updates prefer the server clock whenever one is available.
			var validatedTime = GetUTCNow();

			// unregistered products have a grace period
			if (!state.Registered)
			{
				// An unregistered instance never contacts the server; only the local-time grace
				// rules apply.
				return GetUnregisteredValidity(strategy, state, validatedTime, ValidityFactory.ForInstanceValidity);
			}

			var result = await validateInstanceCallback().ConfigureAwait(false);
			if (result.ServerTime.HasValue)
				validatedTime = result.ServerTime.Value; // only update to a trusted time

			// The failure time is logged before the offline check because CheckOfflineStatus takes
			// the grace start from the failure list with Last(), which throws on an empty list.
			if (result.Status == ValidationStatus.ServiceUnreachable || result.Status == ValidationStatus.GeneralError)
			{
				LogServerNotReached(state, validatedTime);
				return GetServerUnreachableValidity(state, validatedTime, ValidityFactory.ForInstanceValidity);
			}

			// Grace period and feature lists are replaced only on success; any other status leaves
			// the previous values in place.
			if (result.Status == ValidationStatus.Success)
			{
				state.GracePeriodForValidationFailures = result.GracePeriodForValidationFailures;
				state.Features.Clear();
				state.Features.AddRange(result.Features);
				state.FeatureGroups.Clear();
				state.FeatureGroups.AddRange(result.FeatureGroups);
			}

			// Rejections also count as reaching the server: failure times are cleared and the
			// status is stored, so a later offline check sees a non-Success status and denies the
			// grace period.
			LogServerReached(state, validatedTime, result.Status);

			if (result.Status == ValidationStatus.Success)
			{
				return InstanceValidity.Valid();
			}

			return InstanceValidity.Invalid(StatusToReason(result.Status));
		}

		/// <summary>
		/// Checks run in order: first launch in the future, then current time earlier than first
		/// launch or any failed registration time, then the unregistered window. Example: first
		/// launch at T with a 30-day grace gives expiration T+30d; at T+10d the grace-period
		/// validity is returned, at T+31d the status becomes RegistrationRequired.
		/// </summary>
		internal static TValidity GetUnregisteredValidity<TValidity>(ControlStrategy strategy, ControlState state, UtcDateTime currentTime, IValidityFactory<TValidity> validityFactory)
		{
			if (ControlLogic.IsFirstLaunchTimeInvalid(state.FirstLaunchTime, currentTime))
			{
				state.LastValidationStatus = ValidationStatus.UserTamperingDetected;
				return validityFactory.Invalid(InvalidReason.UserTamperingDetected);
			}

			if (ControlLogic.IsTimeInconsistencyDetected(state.FirstLaunchTime, state.FailedRegistrationTimesUtc, currentTime, false))
			{
				state.LastValidationStatus = ValidationStatus.UserTamperingDetected;
				return validityFactory.Invalid(InvalidReason.UserTamperingDetected);
			}

			if (ControlLogic.IsInGracePeriodForUnregisteredProduct(strategy, state.FirstLaunchTime, currentTime, out var expiration))
			{
				return validityFactory.UnregisteredGracePeriod(expiration);
			}

			state.LastValidationStatus = ValidationStatus.RegistrationRequired;
			return validityFactory.Invalid(InvalidReason.InstanceNotRegistered);
		}

		#endregion

		#region Session validation (including checkout/checking validation)

		/// <summary>
		/// Follows the same flow as ValidateInstanceAsync, but the session state picks the call: an
		/// uninitialized session is begun, an active one extended, and an ended one throws. On
		/// success the grace period, session duration and features come from the session manager's
		/// SessionInfo, not from the result, and its token, key and state are copied into
		/// sessionState.
		/// </summary>
		public static async Task<SessionValidity> ValidateSessionAsync(ControlStrategy strategy, SessionControlState state, ValidatedSessionState sessionState, Func<ISessionManager> getSessionManager, Func<Task<BeginSessionResult>> beginSessionCallback, Func<Task<ExtendSessionResult>> extendSessionCallback)
		{
			InitializeState(state);

			var validatedTime = GetUTCNow();

			// unregistered products have a grace period
			if (!state.Registered)
			{
				return GetUnregisteredValidity(strategy, state, validatedTime, ValidityFactory.ForSessionValidity);
			}

			var sessionManager = getSessionManager();
			if (sessionManager.SessionInfo.State == SessionState.Ended)
				throw new InvalidOperationException("The current session was already ended.");

			ValidatedSessionResult result = sessionManager.SessionInfo.State == SessionState.Uninitialized
					   ? await beginSessionCallback().ConfigureAwait(false)
					   : await extendSessionCallback().ConfigureAwait(false);

			if (result.ServerTime.HasValue)
				validatedTime = result.ServerTime.Value; // only update to a trusted time

			if (result.Status == ValidationStatus.ServiceUnreachable || result.Status == ValidationStatus.GeneralError)
			{
				LogServerNotReached(state, validatedTime);
				return GetServerUnreachableValidity(state, validatedTime, ValidityFactory.ForSessionValidity);
			}

			if (result.Status == ValidationStatus.Success)
			{
				state.GracePeriodForValidationFailures = sessionManager.SessionInfo.GracePeriodForValidationFailures;
				state.SessionDuration = sessionManager.SessionInfo.SessionDuration;
				state.Features.Clear();
				state.Features.AddRange(sessionManager.SessionInfo.Features);
				state.FeatureGroups.Clear();
				state.FeatureGroups.AddRange(sessionManager.SessionInfo.FeatureGroups);

				UpdateSessionState(sessionState, sessionManager.SessionInfo);
			}

			LogServerReached(state, validatedTime, result.Status);

			if (result.Status == ValidationStatus.Success)
			{
				return SessionValidity.Valid(state.SessionDuration);
			}

			return SessionValidity.Invalid(StatusToReason(result.Status), false);
		}

		#endregion

		#region Build validity

		/// <summary>
		/// Tampering and not-permitted both become invalid validities; in the Available case
		/// CheckOfflineStatus always returns a non-null expiration.
		/// </summary>
		private static TValidity GetServerUnreachableValidity<TValidity>(ControlState state, UtcDateTime localTime, IValidityFactory<TValidity> validityFactory)
		{
			(var result, var expiration) = CheckOfflineStatus(state, localTime);
			switch (result)
			{
				case OfflineGracePeriodStatus.UserTamperingDetected:
					return validityFactory.Invalid(InvalidReason.UserTamperingDetected);
				case OfflineGracePeriodStatus.NotPermitted:
					return validityFactory.Invalid(InvalidReason.ServiceUnreachable);
				default:
					return validityFactory.ValidationFailureGracePeriod(expiration.Value);
			}
		}

		#endregion

		#region State update

		/// <summary>
		/// Called for every server answer, not only success; the time passed here becomes the
		/// reference that later tampering checks compare local time against.
		/// </summary>
		internal static void LogServerReached(ControlState state, UtcDateTime serverTime, ValidationStatus serverStatus)
		{
			// reset grace period calculation
			state.FailedValidationTimes.Clear();

			// update last successful validation time, since it was the most accurate time obtained
			state.LastSuccessfulValidationTime = serverTime;
			state.LastValidationStatus = serverStatus;
		}

		/// <summary>
		/// Inserting at index 0 keeps the newest failure first, so the last element is the oldest
		/// failure since the server was last reached.
		/// </summary>
		internal static void LogServerNotReached(ControlState state, UtcDateTime localTime)
		{
			// server couldn't be reached
			state.FailedValidationTimes.Insert(0, localTime.AsDateTime());
		}

		#endregion

		#region State check

		internal static bool IsTimeInconsistencyDetected(ControlState state, UtcDateTime localTime)
		{
			return ControlLogic.IsTimeInconsistencyDetected(state.LastSuccessfulValidationTime, state.FailedValidationTimesUtc, localTime, false);
		}

		internal enum OfflineGracePeriodStatus
		{
			UserTamperingDetected,
			NotPermitted,
			Available,
		}

		/// <summary>
		/// Offline grace needs a prior server contact whose stored status is Success. Tampering is
		/// flagged if local time is earlier than the last server time or any logged failure. The
		/// window runs from the oldest logged failure: with a 7-day grace and failures at T and
		/// T+2d (list [T+2d, T]), expiration is T+7d. updateLastValidationStatus decides whether
		/// detected tampering is saved to state.
		/// </summary>
		internal static (OfflineGracePeriodStatus result, UtcDateTime? expiration) CheckOfflineStatus(ControlState state, UtcDateTime localTime, bool updateLastValidationStatus = true)
		{
			// can only work offline if the server was reached successfully before
			if (!state.LastSuccessfulValidationTime.HasValue)
			{
				return (OfflineGracePeriodStatus.NotPermitted, null);
			}

			if (state.LastValidationStatus == ValidationStatus.Success)
			{
				if (IsTimeInconsistencyDetected(state, localTime))
				{
					if (updateLastValidationStatus)
						state.LastValidationStatus = ValidationStatus.UserTamperingDetected;
					return (OfflineGracePeriodStatus.UserTamperingDetected, null);
				}

				if (ControlLogic.IsInGracePeriodForValidationFailures(state.GracePeriodForValidationFailures, (UtcDateTime)state.FailedValidationTimes.Last(), localTime, out var expiration))
				{
					return (OfflineGracePeriodStatus.Available, expiration);
				}
			}
			return (OfflineGracePeriodStatus.NotPermitted, null);
		}

		#endregion

		#region Status to reason conversion

		/// <summary>
		/// GeneralError and any unlisted status map to Unknown; RegistrationRequired and
		/// InstanceNotRegistered both map to InstanceNotRegistered.
		/// </summary>
		internal static InvalidReason StatusToReason(ValidationStatus status)
		{
			switch (status)
			{
				case ValidationStatus.RegistrationRequired: return InvalidReason.InstanceNotRegistered;
				case ValidationStatus.UserTamperingDetected: return InvalidReason.UserTamperingDetected;
				case ValidationStatus.SessionRevoked: return InvalidReason.SessionRevoked;
				case ValidationStatus.NoSeatsAvailable: return InvalidReason.NoSeatsAvailable;
				case ValidationStatus.InconsistentRegistration: return InvalidReason.InconsistentRegistration;
				case ValidationStatus.InconsistentUser: return InvalidReason.InconsistentUser;
				case ValidationStatus.InstanceNotRegistered: return InvalidReason.InstanceNotRegistered;
				case ValidationStatus.UserNotRegistered: return InvalidReason.UserNotRegistered;
				case ValidationStatus.InvalidLicenseKey: return InvalidReason.InvalidLicenseKey;
				case ValidationStatus.InvalidProductId: return InvalidReason.InvalidProductId;
				case ValidationStatus.InstanceDisabled: return InvalidReason.InstanceDisabled;
				case ValidationStatus.UserDisabled: return InvalidReason.UserDisabled;
				case ValidationStatus.LicenseExpired: return InvalidReason.LicenseExpired;
				case ValidationStatus.ActivationPending: return InvalidReason.ActivationPending;
				case ValidationStatus.OfflineCheckoutNotSupported: return InvalidReason.OfflineCheckoutNotSupported;
				case ValidationStatus.InsufficientTokens: return InvalidReason.InsufficientTokens;
				case ValidationStatus.FullLicenseAlreadyCheckedOut: return InvalidReason.FullLicenseAlreadyCheckedOut;
				case ValidationStatus.ServiceUnreachable: return InvalidReason.ServiceUnreachable;
				case ValidationStatus.InstanceAlreadyCheckedOut: return InvalidReason.InstanceAlreadyCheckedOut;
				case ValidationStatus.GeneralError: return InvalidReason.Unknown;

				default:
					return InvalidReason.Unknown;
			}
		}

		#endregion

		#region Session State

		internal static void UpdateSessionState(ValidatedSessionState sessionState, WebSessionInfo sessionInfo)
		{
			sessionState.AuthToken = sessionInfo.AuthToken;
			sessionState.SessionKey = sessionInfo.SessionKey;
			sessionState.SessionState = sessionInfo.State;
		}

		#endregion

		/// <summary>
		/// Does nothing for unregistered state or for a session that never began; for an Ended or
		/// Active session it calls the end callback and then copies the session manager's info into
		/// sessionState.
		/// </summary>
		public static async Task EndSessionAsync(ControlState state, ValidatedSessionState sessionState, Func<ISessionManager> getSessionManager, Func<Task<EndSessionResult>> endSessionCallback)
		{
			if (!state.Registered)
				return;

			var sessionManager = getSessionManager();

			if (sessionManager.SessionInfo.State == SessionState.Uninitialized)
				return;

			if (sessionManager.SessionInfo.State == SessionState.Ended)
			{
				await EndSessionCoreAsync(sessionState, sessionManager, endSessionCallback).ConfigureAwait(false);
			}
			else if (sessionManager.SessionInfo.State == SessionState.Active)
			{
				await EndSessionCoreAsync(sessionState, sessionManager, endSessionCallback).ConfigureAwait(false);
			}
		}

		/// <summary>
		/// Session info is read only after the callback completes, so sessionState receives the
		/// info as it stands after the end call.
		/// </summary>
		private static async Task EndSessionCoreAsync(ValidatedSessionState sessionState, ISessionManager sessionManager, Func<Task<EndSessionResult>> endSessionCallback)
		{
			await endSessionCallback().ConfigureAwait(false);

			UpdateSessionState(sessionState, sessionManager.SessionInfo);
		}
	}
}
