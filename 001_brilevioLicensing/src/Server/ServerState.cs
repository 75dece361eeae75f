using brilevio.Licensing.Desktop;
using brilevio.Licensing.WebServiceClient;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace brilevio.Licensing.Server
{
	/// <summary>
	/// A snapshot of the serialized server state, suitable for saving to disk
	/// and used later to initialize the server manager.
	/// </summary>
	class ServerState : ControlState, IServerState
	{
		ReadOnlyCollection<OfflineCheckoutInfo>? _offlineCheckoutsRO;

		// for serialization
		public ServerState()
		{
			UpdateOfflineCheckouts();
		}

		public ServerState(IServerState? other)
			: base(other)
		{
			if (Registered)
				InstanceId = other!.InstanceId;

			if (other == null)
				OfflineCheckouts = new List<OfflineCheckoutInfo>();
			else
				OfflineCheckouts = new List<OfflineCheckoutInfo>(other.OfflineCheckouts);

			UpdateOfflineCheckouts();
		}

		/// <summary>
		/// The instance Id, as returned by the registration web service call.
		/// </summary>
		public Guid InstanceId { get; set; }

		internal override void AdditionalUpdateAfterRegistrationSuccess(RegisterResultBase result)
		{
			base.AdditionalUpdateAfterRegistrationSuccess(result);
			InstanceId = ((RegisterInstanceResult)result).InstanceId;
		}

		public List<OfflineCheckoutInfo> OfflineCheckouts { get; }

		ReadOnlyCollection<OfflineCheckoutInfo> IServerState.OfflineCheckouts => _offlineCheckoutsRO!;

		internal void UpdateOfflineCheckouts()
		{
			_offlineCheckoutsRO = OfflineCheckouts.AsReadOnly();
		}
	}
}
