using System;
using brilevio.Licensing.TimeHandling;

namespace brilevio.Licensing.Server
{
	/// <summary>
	/// Defines the details about an offline web license checkout
	/// </summary>
	public class OfflineWebLicenseCheckoutInfo
	{
		/// <summary>
		/// Time to leave around expired checkouts, just in case the checkout is going to be used.
		/// </summary>
		internal static TimeSpan RemovalGracePeriod = TimeSpan.FromHours(2);

		/// <summary>
		/// The checkout key from a check out request. 
		/// </summary>
		public string CheckoutKey { get; set; }

		/// <summary>
		/// The expiration time of the checkout key as a date time object
		/// </summary>
		/// <remarks>
		/// Date should be converted to Utc when assigning
		/// </remarks>
		public DateTime Expiration { get; set; }

		/// <summary>
		/// The full license in string format received from the server
		/// </summary>
		public string FullLicense { get; set; }

		/// <summary>
		/// The checksum of the full license string from the server
		/// </summary>
		public string FullLicenseChecksum { get; set; }

		internal bool IsActive(UtcDateTime timeNow)
		{
			var date = (UtcDateTime)Expiration;
			return timeNow < date;
		}

		internal bool ShouldBeRemoved(UtcDateTime timeNow)
		{
			var date = (UtcDateTime)(Expiration + RemovalGracePeriod);
			return timeNow > date;
		}
	}
}
