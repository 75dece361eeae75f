using System;
using System.IO;
using System.Linq;
using brilevio.Licensing.TimeHandling;
using Newtonsoft.Json;

namespace brilevio.Licensing.Server
{
	public class LicenseFile
	{
		public LicenseFile(UserControlManager userControlManager)
		{
			//Get the last checkout that is still active
			var currentActiveLicenseCheckout = userControlManager.UserState.OfflineCheckouts
				.Where(oc => oc.IsActive(new UtcDateTime(DateTime.Now)))
				.LastOrDefault();

			if (currentActiveLicenseCheckout == null)
			{
				throw new ArgumentException("You must first check out a full server license", nameof(userControlManager));
			}

			FullLicense = currentActiveLicenseCheckout.FullLicense;
			FullLicenseChecksum = currentActiveLicenseCheckout.FullLicenseChecksum;
		}

		[JsonConstructor]
		public LicenseFile(string fullLicense, string fullLicenseChecksum)
		{
			FullLicense = fullLicense;
			FullLicenseChecksum = fullLicenseChecksum;
		}

		public string FullLicense { get; }
		public string FullLicenseChecksum { get; }

		/// <summary>
		/// Saves the license file JSON to the StreamWriter
		/// </summary>
		/// <param name="sw">StreamWriter to write json to.</param>
		public void SaveLicenseFile(StreamWriter sw)
		{
			sw.Write(JsonConvert.SerializeObject(this));
		}

		/// <summary>
		/// Reads in the client license file
		/// </summary>
		/// <param name="sr">StreamReader to read the contents of the client license file.</param>
		/// <returns>Instance of the LicenseFile</returns>
		public static LicenseFile ReadLicenseFile(StreamReader sr)
		{
			return JsonConvert.DeserializeObject<LicenseFile>(sr.ReadToEnd());
		}
	}
}
