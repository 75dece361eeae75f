using System;

namespace brilevio.Licensing
{
    /// <summary>
    /// Information about a product license.
    /// </summary>
    /// <seealso cref="Product.GetLicenseInfoAsync"/>
    public struct LicenseInfo
    {
        /// <summary>
        /// Gets whether the operation succeeded.
        /// </summary>
        public bool Success { get; internal set; }

        /// <summary>
        /// Gets in case of operation failure information about the error condition.
        /// </summary>
        public string ErrorMessage { get; internal set; }

        /// <summary>
        /// Gets the name of the product owner (a company's name, or a user's name)
        /// </summary>
        /// <seealso cref="Product.ProvideUser"/>
        public string OwnerName { get; internal set; }

        /// <summary>
        /// Gets the URL of the product owner's logo, which is OrganizationId.gif or OrganizationId.jpg (if it exists).
        /// </summary>
        public string OwnerLogoUrl { get; internal set; }

        /// <summary>
        /// Gets the expiration date of the product license.
        /// </summary>
        public DateTime Expiry { get; internal set; }

        /// <summary>
        /// Shared failure value for when no server-validated session exists. OwnerName and
        /// OwnerLogoUrl are null, and Expiry is DateTime.MinValue.
        /// </summary>
        internal static LicenseInfo NoActiveSession = new LicenseInfo()
        {
            Success = false,
            ErrorMessage = "License information can only be obtained with an active server-validated session."
        };
    }
}
