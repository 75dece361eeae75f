using System;

namespace brilevio.Licensing.TimeHandling
{
	/// <summary>
	/// Supplies the current time. The TimeProvider.Current property can be set to get simulated
	/// time.
	/// </summary>
	abstract class TimeProvider
	{
		protected TimeProvider()
		{

		}

		/// <summary>
		/// Returns the current time in UTC, as a UtcDateTime.
		/// </summary>
		/// <value>The current UTC time.</value>
		public abstract UtcDateTime UtcNow { get; }

		/// <summary>
		/// The default TimeProvider.
		/// </summary>
		public static TimeProvider Default { get; } = SystemTimeProvider.Instance;

		/// <summary>
		/// This can be set to a different time provider, which is useful when unit testing.
		/// </summary>
		public static TimeProvider Current { get; set; } = SystemTimeProvider.Instance;

		class SystemTimeProvider : TimeProvider
		{
			public static readonly SystemTimeProvider Instance = new SystemTimeProvider();

			public override UtcDateTime UtcNow
			{
				get
				{
					return new UtcDateTime(DateTime.UtcNow);
				}
			}
		}
	}
}
