/*
 * Result contracts returned by the analytics service for a symbol lookup and for login, both built
 * on TELDARELResult's success flag and fault. The login result brings back the column and
 * timeframe lists that the types in TELDAREL describe.
 */
using System;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.CodeDom.Compiler;
using TELDAREL;
using TELDAREL.AnalyticsServer;
using ZenveLor;
using System.Collections.Generic;
using System.Runtime.Serialization.Json;

namespace TELDAREL.AnalyticsServer
{
	[DataContract]
	public class SymbolInfoResult : TELDARELResult
	{
		[DataMember] public string Symbol;
		[DataMember] public string Name;
		[DataMember] public string Country;
		[DataMember] public string Exchange;
		[DataMember] public char SymbolType;
		[DataMember] public string IndustrySector;
		[DataMember] public string IndustryGroup;
		[DataMember] public string IndustrySubGroup;
		[DataMember] public string Reserved;

		/// <summary>
		/// These defaults apply only to objects built in code. DataContractSerializer does not run
		/// constructors when it deserializes, so received results take their values from the
		/// message.
		/// </summary>
		public SymbolInfoResult()
		{
			try
			{
				Succeeded = false;
				Exception = null;
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}

		public SymbolInfoResult(bool bSucceeded, FaultException oException) : base(bSucceeded, oException)
		{
		}
	}

	[DataContract]
	public class AnalyticsServerLoginResult : TELDARELResult
	{
		[DataMember] public string ServerVersion;
		[DataMember] public DateTime ServerDate;
		[DataMember] public int CustNum;
		[DataMember] public string Entitlements;
		[DataMember] public List<TELDARELDataColumn> DataColumns;
		[DataMember] public List<TimeframeInfo> Timeframes;
		[DataMember] public string Reserved;

		public AnalyticsServerLoginResult()
		{
		}

		public AnalyticsServerLoginResult(bool bSucceeded, FaultException oException) : base(bSucceeded, oException)
		{
		}
	}
}
