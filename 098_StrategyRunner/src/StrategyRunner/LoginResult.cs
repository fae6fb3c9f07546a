#region using directives

using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using TELDAREL;

#endregion

namespace StrategyRunner
{
	/// <summary>
	///		The data transfer result object returned to the client.
	///		
	///		Data Transfer Object (DTO) class for performance purposes.
	/// </summary>
	[DataContract]
	public class LoginResult : StrategyRunnerResult
	{
		/// <summary>
		/// Same as the current protocol version
		/// </summary>
		[DataMember]
		public string ServerVersion;
		/// <summary>
		/// Sent on login together with the entitlements and the strategy and account lists for this
		/// customer.
		/// </summary>
		[DataMember]
		public int CustNum;
		[DataMember]
		public string Entitlements;
		[DataMember]
		public List<StrategyInfo> StrategiesSubscribed;
		[DataMember]
		public List<StrategyInfo> StrategiesOwned;
		[DataMember]
		public List<AccountInfo> Accounts;
		/// <summary>
		/// Data used by the client to store content customized to the user and any other purpose
		/// </summary>
		[DataMember]
		public string DataXML;
	}
}
