using brilevio.Licensing.TimeHandling;
using System;

namespace brilevio.Licensing
{
	/// <summary>
	/// Defines component-related values used by the license server for component-based licensing.
	/// </summary>
	public class ComponentInfo
	{
		/// <summary>
		/// Defines the name of the component.
		/// </summary>
		public string Name { get; set; }

		/// <summary>
		/// Defines the license model used for the component.
		/// </summary>
		public ComponentLicenseModel LicenseModel { get; set; }

		/// <summary>
		/// Defines the number of tokens required by the component during the check-out.
		/// </summary>
		public int TokensRequired { get; set; }

		/// <summary>
		/// Indicates whether the component has an active free trial. If this is <code>true</code>, the component has been granted free trial status for a limited amount of time.
		/// </summary>
		public bool HasFreeTrial { get; set; }

		/// <summary>
		/// Describes the time at which free trial expires. This value is only meaningful if <see cref="HasFreeTrial"/> is <code>true</code>.
		/// </summary>
		public DateTime FreeTrialExpirationTime { get; set; }

		/// <summary>
		/// If the component has free trial status, this property describes the number of tokens that the license originally required. <see cref="TokensRequired"/> will be <code>0</code> during the free trial, then it will equal <see cref="OriginalTokensRequired"/> after this trial expires.
		/// Otherwise, this value will always be equal to <see cref="TokensRequired"/>.
		/// </summary>
		public int OriginalTokensRequired { get; set; }

		/// <summary>
		/// At or after the expiry the original cost applies. For example, with the trial ending at
		/// 12:00 and 0 tokens required during it, 11:59 gives 0 and 12:00 gives
		/// OriginalTokensRequired.
		/// </summary>
		internal int TokensRequiredAt(UtcDateTime time)
		{
			return HasFreeTrial
				? (time < (UtcDateTime)FreeTrialExpirationTime
					? TokensRequired
					: OriginalTokensRequired)
				: TokensRequired;
		}
	}
}
