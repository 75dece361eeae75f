using brilevio.Licensing.TimeHandling;
using System;
using System.Collections.Generic;
using System.Linq;

namespace brilevio.Licensing
{
	internal static class ControlLogic
	{
		internal static bool IsFirstLaunchTimeInvalid(UtcDateTime firstLaunchTime, UtcDateTime currentTime)
		{
			return // first launch time, also used for calculating unregistered grace period expiration, is in the future, which indicates that time manipulation may have occurred
				currentTime < firstLaunchTime;
		}

		/// <summary>
		/// The check is strict, so a current time equal to a recorded time is still consistent.
		/// Untrusted local time is compared with every recorded failure time as well as the last
		/// trusted time.
		/// </summary>
		internal static bool IsTimeInconsistencyDetected(UtcDateTime? lastTrustedTime, IEnumerable<UtcDateTime> previousTimes, UtcDateTime currentTime, bool currentTimeIsTrusted)
		{
			if (!lastTrustedTime.HasValue)
				return false; // cannot consider inconsistent since time isn't being trusted

			if (currentTimeIsTrusted)
				return false; // server time is beyond the need of trust checks

			return // Time manipulation is suspected if the current time is before the last trusted time or any previously recorded time.
				currentTime < lastTrustedTime.Value || previousTimes.Any(t => currentTime < t);
		}

		internal static bool IsInGracePeriodForUnregisteredProduct(ControlStrategy controlStrategy, UtcDateTime firstLaunchTime, UtcDateTime currentTime, out UtcDateTime expiration)
		{
			// With the first launch at 10:00 and a 7-day grace period, the product runs until just
			// before 10:00 seven days later.
			expiration = firstLaunchTime + controlStrategy.GracePeriodForUnregisteredProduct;
			return
				currentTime < expiration;
		}

		/// <summary>
		/// The expiry is exclusive: at exactly the last successful validation time plus the grace
		/// period, the grace period is over.
		/// </summary>
		internal static bool IsInGracePeriodForValidationFailures(TimeSpan gracePeriodForValidationFailures, UtcDateTime lastSuccessfulValidationTime, UtcDateTime currentTime, out UtcDateTime expiration)
		{
			expiration = lastSuccessfulValidationTime + gracePeriodForValidationFailures;
			return
				currentTime < expiration;
		}
	}
}
