using System.Collections.ObjectModel;

namespace brilevio.Licensing
{
    /// <summary>
    /// Defines values used by the license server for component-based licensing.
    /// </summary>
    public class ComponentsStatus
    {
        /// <summary>
        /// Indicates whether the component values could be retrieved successfully.
        /// </summary>
        public bool Success { get; set; }

        /// <summary>
        /// Defines the components which comprise the product, if token-based component licensing is used for the product, and <see cref="Success"/> is true. If <see cref="Success"/> is <code>false</code> this data will be <code>null</code>.
        /// </summary>
        public ReadOnlyCollection<ComponentInfo> Components { get; set; }

        /// <summary>
        /// Defines the component entitlement information for the product, if token-based component licensing is used for the product, and <see cref="Success"/> is true. If <see cref="Success"/> is <code>false</code> this data will be <code>null</code>.
        /// </summary>
        public ReadOnlyCollection<ComponentEntitlementInfo> ComponentEntitlements { get; set; }
    }
}
