using System;

namespace brilevio.Licensing.Utilities
{
	/// <summary>
	/// Public helper methods for client side licensing.
	/// </summary>
	public static class LicensingUtilities
	{
		/// <summary>
		/// Given a GUID (Product Id) and a license key, return true if the license key seems to
		/// have been generated with that GUID.
		/// </summary>
		/// <param name="productId">The product for which this key might be valid.</param>
		/// <param name="licenseKey">The key to test.</param>
		/// <returns>True if the key appears to have been generated with that GUID.</returns>
		public static bool IsValidLicenseKey(Guid productId, string licenseKey)
		{
			return InternalLicensingUtilities.ValidateLicenseKey(productId, licenseKey);
		}

	}
}
