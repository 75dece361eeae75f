namespace brilevio.Licensing
{
	/// <summary>
	/// Represents the result of an attempt to check in a licensed component.
	/// </summary>
	public class ComponentCheckinResult
	{
		/// <summary>
		/// Gets an object that represents a successful attempt to check in a component.
		/// </summary>
		/// <param name="processedOffline">Whether the check-in was processed on the local machine without contacting the server.</param>
		/// <returns>An object that represents a successful attempt to check in a component.</returns>
		public static ComponentCheckinResult GetSuccess(bool processedOffline)
		{
			// The processedOffline argument is not stored; this type has no property to hold it.
			return new ComponentCheckinResult(true, ComponentCheckinFailureReason.NoFailure);
		}

		/// <summary>
		/// Gets an object that represents a failed attempt to check in a component.
		/// </summary>
		/// <param name="reason">The reason for the failure.</param>
		/// <returns>An object that represents a failed attempt to check in a component.</returns>
		public static ComponentCheckinResult GetFailure(ComponentCheckinFailureReason reason)
		{
			return new ComponentCheckinResult(false, reason);
		}

		/// <summary>
		/// Success and FailureReason are fixed at construction and are only reachable through the
		/// two factory methods.
		/// </summary>
		private ComponentCheckinResult(bool success, ComponentCheckinFailureReason failureReason)
		{
			Success = success;
			FailureReason = failureReason;
		}

		/// <summary>
		/// Whether the component could be checked in successfully.
		/// </summary>
		public bool Success { get; }

		/// <summary>
		/// The reason the component could not be checked in. Is <see cref="ComponentCheckinFailureReason.NoFailure"/> on success.
		/// </summary>
		public ComponentCheckinFailureReason FailureReason { get; }
	}
}
