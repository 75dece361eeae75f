namespace brilevio.Licensing
{
	/// <summary>
	/// Represents the result of an attempt to check out a licensed component.
	/// </summary>
	public class ComponentCheckoutResult
	{
		/// <summary>
		/// Gets an object that represents a successful attempt to check out a component.
		/// </summary>
		/// <param name="processedOffline">Whether the check-out was processed on the local machine without contacting the server.</param>
		/// <returns>An object that represents a successful attempt to check out a component.</returns>
		public static ComponentCheckoutResult GetSuccess(bool processedOffline)
		{
			// The offline flag is kept on success as well as failure, so callers can tell a local
			// check-out from a server one.
			return new ComponentCheckoutResult(true, ComponentCheckoutFailureReason.NoFailure, processedOffline);
		}

		/// <summary>
		/// Gets an object that represents a failed attempt to check out a component.
		/// </summary>
		/// <param name="reason">The reason for the failure.</param>
		/// <param name="processedOffline">Whether the check-out was processed on the local machine without contacting the server.</param>
		/// <returns>An object that represents a failed attempt to check out a component.</returns>
		public static ComponentCheckoutResult GetFailure(ComponentCheckoutFailureReason reason, bool processedOffline)
		{
			return new ComponentCheckoutResult(false, reason, processedOffline);
		}

		private ComponentCheckoutResult(bool success, ComponentCheckoutFailureReason failureReason, bool processedOffline)
		{
			Success = success;
			FailureReason = failureReason;
			ProcessedOffline = processedOffline;
		}

		/// <summary>
		/// Whether the component could be checked out successfully.
		/// </summary>
		public bool Success { get; }

		/// <summary>
		/// Gets or sets whether the check-out was processed on the local machine without contacting the server.
		/// </summary>
		public bool ProcessedOffline { get; set; }

		/// <summary>
		/// The reason the component could not be checked out. Is <see cref="ComponentCheckoutFailureReason.NoFailure"/> on success.
		/// </summary>
		public ComponentCheckoutFailureReason FailureReason { get; }
	}
}
