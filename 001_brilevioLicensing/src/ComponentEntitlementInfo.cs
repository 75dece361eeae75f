namespace brilevio.Licensing
{
	/// <summary>
	/// Defines information used for component-based licensing functionality, in the event token-based licensing is enabled.
	/// </summary>
	public class ComponentEntitlementInfo
	{
		/// <summary>
		/// Defines the ID of this entitlement record.
		/// </summary>
		public int ID { get; set; }

		/// <summary>
		/// Defines the codes of components which can be checked out using this entitlement.
		/// </summary>
		public string[] Components { get; set; }

		/// <summary>
		/// Defines the group of token-related values to use for token-based licensing.
		/// </summary>
		public TokenUsage TokenUsage { get; set; }

		/// <summary>
		/// Defines the group of values used for session-based component licensing.
		/// </summary>
		public SessionUsage SessionUsage { get; set; }

		/// <summary>
		/// Defines the group of values used for currency-based component licensing.
		/// </summary>
		public CurrencyUsage CurrencyUsage { get; set; }
	}

	/// <summary>
	/// Defines token-related values used by the license server for component-based licensing.
	/// </summary>
	public struct TokenUsage
	{
		/// <summary>
		/// Defines the total number of tokens entitled by this component entitlement.
		/// </summary>
		public int TokensEntitled { get; set; }

		/// <summary>
		/// Defines the amount of tokens currently in use by components which use this entitlement.
		/// </summary>
		public int TokensInUse { get; set; }

		/// <summary>
		/// Defines the amount of tokens that can be in use by a single session, at any one time.
		/// </summary>
		public int TokensInUseBySession { get; set; }

		/// <summary>
		/// Defines the amount of tokens in use by this client instance (even if none are currently in use by the instance's session).
		/// </summary>
		public int TokensCheckedOutByInstance { get; set; }
	}

	/// <summary>
	/// Defines session-related values used by the license server for component-based licensing.
	/// </summary>
	public struct SessionUsage
	{
		/// <summary>
		/// Defines the total number sessions entitled by this component entitlement
		/// </summary>
		public int SessionsEntitled { get; set; }

		/// <summary>
		/// Defines the amount of sessions currently in use by component checkouts
		/// </summary>
		public int SessionsInUse { get; set; }

		/// <summary>
		/// Defines if any currency is in use by the current instance's session
		/// </summary>
		public bool InUseBySession { get; set; }
	}

	/// <summary>
	/// Defines currency-related values used by the license server for component-based licensing.
	/// </summary>
	public struct CurrencyUsage
	{
		/// <summary>
		/// Defines the total amount of currency entitled by this component entitlement
		/// </summary>
		public int CurrencyEntitled { get; set; }

		/// <summary>
		/// Defines the amount of currency currently used by component checkouts
		/// </summary>
		public int CurrencyUsed { get; set; }
	}
}
