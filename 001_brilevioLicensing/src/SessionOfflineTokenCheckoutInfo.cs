namespace brilevio.Licensing
{
    /// <summary>
    /// Information for session initialization after offline token checkout.
    /// </summary>
    public struct SessionOfflineTokenCheckoutInfo
    {
        /// <summary>
        /// The name of the component to enable.
        /// </summary>
        /// <seealso cref="Product.OfflineTokenCheckout"/>
        public string ComponentName { get; set; }

        /// <summary>
        /// The offline token checkout item key.
        /// </summary>
        /// <seealso cref="Product.OfflineTokenCheckout"/>
        public string OfflineTokenCheckoutKey { get; set; }

        /// <summary>
        /// The cost of the offline integration token checkout.
        /// </summary>
        /// <seealso cref="Product.OfflineTokenCheckout"/>
        public int TokenCostAtCheckout { get; set; }
    }
}
