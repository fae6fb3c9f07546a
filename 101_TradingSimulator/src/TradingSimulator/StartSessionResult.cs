/*
 * Result of starting a session, adding a system id, system name and settings string to the base
 * result as serialized data members.
 */
using System.Runtime.Serialization;
using System.ServiceModel;

namespace TradingSimulator
{
	[DataContract]
	public class StartSessionResult : TradingSimulatorResult
	{
		[DataMember]
		public int EliteTraderSystemId;
		[DataMember]
		public string EliteTraderSystemName;
		[DataMember]
		public string Settings;
		public StartSessionResult()
			: base()
		{
		}
		/// <summary>
		/// Passes success and fault to the base; the three added fields stay null or zero.
		/// </summary>
		public StartSessionResult(bool succeeded, FaultException exception)
			: base(succeeded, exception)
		{
		}
	}
}
