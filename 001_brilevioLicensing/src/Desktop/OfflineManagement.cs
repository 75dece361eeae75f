using brilevio.Licensing.TimeHandling;
using System;
using System.Collections.Generic;
using System.Linq;

namespace brilevio.Licensing.Desktop
{
	/// <summary>
	/// Information about a license checkout performed while offline
	/// </summary>
	public class OfflineCheckoutInfo
	{
		/// <summary>
		/// Checkouts are kept for two hours after expiring before being removed. For example, a
		/// checkout expiring at 10:00 is still kept at 11:59 and is removed after 12:00.
		/// </summary>
		internal static TimeSpan RemovalGracePeriod = TimeSpan.FromHours(2);

		/// <summary>
		/// The identifier to reference the license checkout with
		/// </summary>
		public string CheckoutKey { get; set; }
		/// <summary>
		/// When the license checkout will expire
		/// </summary>
		public DateTime Expiration { get; set; }
		/// <summary>
		/// The features included in this offline license checkout
		/// </summary>
		public string[] Features { get; set; }
		/// <summary>
		/// The feature groups included in this offline license checkout
		/// </summary>
		public string[] FeatureGroups { get; set; }

		internal bool IsActive(UtcDateTime timeNow)
		{
			// Strict comparison: at the exact expiration instant the checkout is no longer active.
			return timeNow < Expiration;
		}

		internal bool ShouldBeRemoved(UtcDateTime timeNow)
		{
			// Between expiration and expiration plus the grace period, a checkout is inactive but
			// not yet removable.
			return timeNow > (Expiration + RemovalGracePeriod);
		}
	}

	/// <summary>
	/// Information about a session that was performed while offline
	/// </summary>
	public class OfflineSessionInfo
	{
		/// <summary>
		/// An identifier for this offline session recorded within the current process only.
		/// </summary>
		public Guid LocalSessionId { get; set; }
		/// <summary>
		/// The session key, containing encrypted session information that was returned with the session request.
		/// </summary>
		public string SessionKey { get; set; }
		/// <summary>
		/// The start time of this session as it was recorded on the local system
		/// </summary>
		public DateTime? StartTime { get; set; }
		/// <summary>
		/// The end time of this session as it was recorded on the local system
		/// </summary>
		public DateTime? EndTime { get; set; }
		/// <summary>
		/// The components checked out during this session.
		/// </summary>
		public OfflineComponentCheckoutInfo[] ComponentCheckouts { get; set; }
		/// <summary>
		/// The number of attempts that have been made to upload information about this offline session
		/// </summary>
		public int UploadAttempts { get; set; }

		internal UtcDateTime? UtcStartTime
		{
			get
			{
				// Null start time maps to null both ways, so an unset time round-trips unchanged.
				return StartTime == null ? null : new UtcDateTime(StartTime.Value);
			}
			set
			{
				StartTime = (value == null) ? null : value.Value.AsDateTime();
			}
		}

		internal UtcDateTime? UtcEndTime
		{
			get
			{
				return EndTime == null ? null : new UtcDateTime(EndTime.Value);
			}
			set
			{
				EndTime = (value == null) ? null : value.Value.AsDateTime();
			}
		}

		/// <summary>
		/// The array is replaced rather than resized, so references to the old array still see the
		/// earlier contents.
		/// </summary>
		internal void AddComponentCheckout(OfflineComponentCheckoutInfo info)
		{
			if (ComponentCheckouts == null)
			{
				ComponentCheckouts = new[] { info };
			}
			else
			{
				var array = new OfflineComponentCheckoutInfo[ComponentCheckouts.Length + 1];
				for (int i = 0; i < ComponentCheckouts.Length; i++)
				{
					array[i] = ComponentCheckouts[i];
				}
				array[ComponentCheckouts.Length] = info;
				ComponentCheckouts = array;
			}
		}
	}

	/// <summary>
	/// Information about a component checkout that was performed while offline
	/// </summary>
	public struct OfflineComponentCheckoutInfo
	{
		/// <summary>
		/// Initializes a new instance of OfflineComponentCheckoutInfo
		/// </summary>
		/// <param name="component">The name of the component</param>
		/// <param name="checkoutTime">The time the component was checked out</param>
		/// <param name="tokenCount">The token count for the component checkout</param>
		public OfflineComponentCheckoutInfo(string component, DateTime checkoutTime, int tokenCount)
			: this()
		{
			Component = component;
			CheckoutTime = checkoutTime;
			TokenCount = tokenCount;
		}

		internal OfflineComponentCheckoutInfo(string component, UtcDateTime checkoutTime, int tokenCount)
			: this()
		{
			Component = component;
			CheckoutTime = checkoutTime.AsDateTime();
			TokenCount = tokenCount;
		}

		/// <summary>
		/// The name of the component
		/// </summary>
		public string Component { get; set; }
		/// <summary>
		/// The time the component was checked out
		/// </summary>
		public DateTime CheckoutTime { get; set; }
		internal UtcDateTime UtcCheckoutTime
		{
			get
			{
				return new UtcDateTime(this.CheckoutTime);
			}
			set
			{
				this.CheckoutTime = value.AsDateTime();
			}
		}
		/// <summary>
		/// The token count for the component, builds, and component checkout measure
		/// </summary>
		public int TokenCount { get; set; }
	}

	internal static class OfflineSessionInfoHelper
	{
		/// <summary>
		/// Saves a new session to the recorded offline sessions.
		/// </summary>
		/// <param name="state"></param>
		/// <param name="sessionState"></param>
		/// <param name="startTime"></param>
		/// <param name="serverSessionKey"></param>
		internal static Guid BeginOfflineSession(ValidationState state, ValidatedSessionState sessionState, UtcDateTime? startTime, string serverSessionKey)
		{
			// A fresh ID is generated for each offline session; it is also stored in the session
			// state so the matching record can be found when the session ends.
			Guid localSessionID = System.Guid.NewGuid();
			state.OfflineSessions.Add(new OfflineSessionInfo() { LocalSessionId = localSessionID, UtcStartTime = startTime, SessionKey = serverSessionKey });
			sessionState.OfflineSessionID = localSessionID;

			return localSessionID;
		}

		/// <summary>
		/// Updates the recorded information about an offline session when it has been ended, so that the session info can be uploaded
		/// the next time an attempt is made to upload the offline sessions recorded.
		/// </summary>
		/// <param name="state"></param>
		/// <param name="sessionState"></param>
		/// <param name="endTime"></param>
		internal static void EndOfflineSession(ValidationState state, ValidatedSessionState sessionState, UtcDateTime? endTime)
		{
			// The record is looked up by the ID stored in BeginOfflineSession, so this must only
			// be called after a session was begun.
			var sessionInfo = state.OfflineSession(sessionState.OfflineSessionID);
			sessionInfo.UtcEndTime = endTime;
		}
	}

	/// <summary>
	/// Information about a component checkout performed while offline
	/// </summary>
	public class OfflineTokenCheckoutInfo
	{
		/// <summary>
		/// The identifier to reference the component checkout with
		/// </summary>
		public string CheckoutKey { get; set; }
		/// <summary>
		/// When the checkout will expire
		/// </summary>
		public DateTime Expiration { get; set; }
		/// <summary>
		/// The component entitlement associated with the tokens checked out
		/// </summary>
		public int EntitlementID { get; set; }
		/// <summary>
		/// The number of tokens checked out
		/// </summary>
		public int TokenCount { get; set; }

		internal bool IsActive(UtcDateTime timeNow)
		{
			return timeNow < Expiration;
		}

		internal bool ShouldBeRemoved(UtcDateTime timeNow)
		{
			return timeNow > (Expiration + OfflineCheckoutInfo.RemovalGracePeriod);
		}
	}

	internal static class TokenCounting
	{
        /// <summary>
        /// All requested components must succeed, otherwise false is returned. newCheckouts stays
        /// null when no component needs tokens.
        /// </summary>
        internal static bool CanCheckOutComponentsUsingOfflineTokenCheckouts(List<ComponentInfo> components,
            List<ComponentEntitlementInfo> componentEntitlements,
            List<OfflineTokenCheckoutInfo> offlineCheckouts,
            List<SessionOfflineTokenCheckoutInfo> currentSessionCheckouts,
            StringOrStringArray componentsToCheckOut,
            UtcDateTime time,
            out List<SessionOfflineTokenCheckoutInfo> newCheckouts)
		{
			newCheckouts = null;

			foreach (var componentName in componentsToCheckOut)
			{
				SessionOfflineTokenCheckoutInfo? newCheckout;
				// Checkouts accepted earlier in this call are passed in, so two components drawing
				// on the same offline checkout can't both spend the same tokens.
				if (!CanCheckOutComponentUsingOfflineTokenCheckouts(components, componentEntitlements, offlineCheckouts, currentSessionCheckouts, componentName, time, newCheckouts, out newCheckout))
				{
					return false;
				}
				if (newCheckout != null)
				{
					if (newCheckouts == null)
					{
                        newCheckouts = new List<SessionOfflineTokenCheckoutInfo>();
					}
					newCheckouts.Add(newCheckout.Value);
				}
			}

			return true;
		}

		private static bool CanCheckOutComponentUsingOfflineTokenCheckouts(List<ComponentInfo> components,
            List<ComponentEntitlementInfo> componentEntitlements,
            List<OfflineTokenCheckoutInfo> offlineCheckouts,
            List<SessionOfflineTokenCheckoutInfo> currentSessionCheckouts,
            string componentName,
            UtcDateTime time,
            List<SessionOfflineTokenCheckoutInfo> newCheckouts,
            out SessionOfflineTokenCheckoutInfo? newCheckout)
		{
			newCheckout = null;
			// SingleOrDefault throws if two components share the name.
			var component = components.SingleOrDefault(c => c.Name == componentName);
			if (component == null)
			{
				return false;  // shouldn't happen, because the server said this component could be checked out offline
			}

			// Base components need no tokens, so no offline token checkout is consumed.
			if (component.LicenseModel == ComponentLicenseModel.Base)
			{
				return true;  // We always can check out a base component
			}
			if (component.LicenseModel != ComponentLicenseModel.Token)
			{
				return false;  // shouldn't happen
			}

			var tokens = component.TokensRequiredAt(time);
			// A component costing zero tokens at this time needs no offline checkout and adds no
			// entry.
			if (tokens == 0)
			{
				return true;  // We can always check out a component using 0 tokens
			}

			// The first offline checkout whose entitlement lists the component is used; other
			// checkouts for the same component are not considered.
			var checkout = FindOfflineCheckoutForComponent(componentEntitlements, offlineCheckouts, componentName);
			if (checkout == null || !checkout.IsActive(time))
			{
				return false;  // We don't have a checkout for this component, or it is expired
			}
			var availableTokens = checkout.TokenCount;
			int checkedOutTokens =
				currentSessionCheckouts.Where(c => c.OfflineTokenCheckoutKey == checkout.CheckoutKey).Sum(c => c.TokenCostAtCheckout);
			if (newCheckouts != null)
			{
				checkedOutTokens +=
					newCheckouts.Where(c => c.OfflineTokenCheckoutKey == checkout.CheckoutKey).Sum(c => c.TokenCostAtCheckout);
			}

			// For example, a checkout of 10 tokens with 6 already used in the session and 3 by
			// earlier components in this call leaves 1 token, so a component costing 2 is refused.
			var unusedTokens = availableTokens - checkedOutTokens;
			if (unusedTokens < tokens)
			{
				return false; // We can't check out because we don't have enough unused tokens
			}

			// The token cost is recorded at checkout time, so later changes in TokensRequiredAt
			// don't alter what this checkout counts against.
			newCheckout = new SessionOfflineTokenCheckoutInfo() { ComponentName = componentName, TokenCostAtCheckout = tokens, OfflineTokenCheckoutKey = checkout.CheckoutKey };
			return true;
		}

		private static OfflineTokenCheckoutInfo FindOfflineCheckoutForComponent(List<ComponentEntitlementInfo> componentEntitlements, List<OfflineTokenCheckoutInfo> offlineCheckouts, string componentName)
		{
			foreach (var offlineCheckout in offlineCheckouts)
			{
                // Checkouts whose entitlement is not in the list are skipped. SingleOrDefault
                // throws on duplicate entitlement IDs.
                ComponentEntitlementInfo componentEntitlement = componentEntitlements.SingleOrDefault(e => e.ID == offlineCheckout.EntitlementID);
                if (componentEntitlement != null)
				{
					if (componentEntitlement.Components.Contains(componentName))
					{
						return offlineCheckout;
					}
				}

			}

			return null;

		}
	}
}
