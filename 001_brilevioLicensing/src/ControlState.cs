/*
 * Holds the mutable licensing state that ControlManagerHelper updates and exposes it through
 * IControlState as plain DateTime, int and read-only collections. The lists are public for
 * in-place edits. Each interface collection is a read-only wrapper created once over the same
 * list, so it reflects later changes. The copy constructor rebuilds state from another
 * IControlState and derives registration from whether RegisteredAt is set.
 */
using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.WebServiceClient;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace brilevio.Licensing
{
	internal class ControlState : IControlState
	{
		public ControlState() : base()
		{
			FailedRegistrationTimes = new List<DateTime>();
			_failedRegistrationTimesRO = FailedRegistrationTimes.AsReadOnly();

			FailedValidationTimes = new List<DateTime>();
			_failedValidationTimesRO = FailedValidationTimes.AsReadOnly();

			Features = new List<string>();
			_featuresRO = Features.AsReadOnly();

			FeatureGroups = new List<string>();
			_featureGroupsRO = FeatureGroups.AsReadOnly();
		}

		/// <summary>
		/// A null source leaves the empty state from the default constructor. Registered and the
		/// validation grace period are taken only when RegisteredAt has a value; otherwise the
		/// grace period is zero. Null collections in the source are skipped, leaving the lists
		/// empty.
		/// </summary>
		public ControlState(IControlState other)
			: this()
		{
			if (other == null) return;

			this.FirstLaunchTime = (UtcDateTime)other.FirstLaunchTime;
			if (other.RegisteredAt == null)
			{
				Registered = false;
				RegisteredAt = null;
				GracePeriodForValidationFailures = default(TimeSpan);
			}
			else
			{
				Registered = true;
				RegisteredAt = (UtcDateTime)other.RegisteredAt.Value;
				GracePeriodForValidationFailures = other.GracePeriodForValidationFailures;
			}
			LastSuccessfulValidationTime = other.LastSuccessfulValidationTime == null ? (UtcDateTime?)null : (UtcDateTime)other.LastSuccessfulValidationTime.Value;
			LastValidationStatus = (ValidationStatus)other.LastValidationStatus;
			if (other.FailedRegistrationTimes != null)
			{
				FailedRegistrationTimes.AddRange(other.FailedRegistrationTimes);
			}
			if (other.FailedValidationTimes != null)
			{
				FailedValidationTimes.AddRange(other.FailedValidationTimes);
			}
			if (other.Features != null)
			{
				Features.AddRange(other.Features);
			}
			if (other.FeatureGroups != null)
			{
				FeatureGroups.AddRange(other.FeatureGroups);
			}
		}

		public List<DateTime> FailedRegistrationTimes { get; }
		ReadOnlyCollection<DateTime> _failedRegistrationTimesRO;
		ReadOnlyCollection<DateTime> IControlState.FailedRegistrationTimes => _failedRegistrationTimesRO;
		/// <summary>
		/// The stored DateTime values are projected again on every enumeration, so the sequence
		/// always matches the list's current contents.
		/// </summary>
		public IEnumerable<UtcDateTime> FailedRegistrationTimesUtc => FailedRegistrationTimes.Select(t => new UtcDateTime(t));
		public List<DateTime> FailedValidationTimes { get; }
		ReadOnlyCollection<DateTime> _failedValidationTimesRO;
		ReadOnlyCollection<DateTime> IControlState.FailedValidationTimes => _failedValidationTimesRO;
		public IEnumerable<UtcDateTime> FailedValidationTimesUtc => FailedValidationTimes.Select(t => new UtcDateTime(t));
		public List<string> Features { get; }
		ReadOnlyCollection<string> _featuresRO;
		ReadOnlyCollection<string> IControlState.Features => _featuresRO;
		public List<string> FeatureGroups { get; }
		ReadOnlyCollection<string> _featureGroupsRO;
		ReadOnlyCollection<string> IControlState.FeatureGroups => _featureGroupsRO;
		public ValidationStatus LastValidationStatus { get; set; }
		int IControlState.LastValidationStatus => (int)LastValidationStatus;
		public UtcDateTime FirstLaunchTime { get; set; }
		DateTime IControlState.FirstLaunchTime => FirstLaunchTime.AsDateTime();
		public TimeSpan GracePeriodForValidationFailures { get; set; }
		public UtcDateTime? LastSuccessfulValidationTime { get; set; }
		DateTime? IControlState.LastSuccessfulValidationTime => LastSuccessfulValidationTime?.AsDateTime();
		public bool Registered { get; set; }
		public UtcDateTime? RegisteredAt { get; set; }
		DateTime? IControlState.RegisteredAt => RegisteredAt?.AsDateTime();

		/// <summary>
		/// RegisterAsync calls this after the base fields are set on a successful registration; it
		/// is virtual so derived state types can read extra values from the result, and here it
		/// does nothing.
		/// </summary>
		internal virtual void AdditionalUpdateAfterRegistrationSuccess(RegisterResultBase result)
		{
			// do nothing
		}
	}
}
