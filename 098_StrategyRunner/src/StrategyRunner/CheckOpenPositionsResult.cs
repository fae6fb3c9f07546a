/*
 * Packages the result of matching open positions and live orders between two sides as a data
 * contract. It holds five lists, all DataMembers, on top of TELDARELResult's success flag and
 * FaultException. Both constructors start every list empty, so callers can add entries without
 * null checks.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ServiceModel;
using TELDAREL;
using ZenveLor;


#endregion
namespace StrategyRunner
{
    /// <summary>
    /// Summary description for CheckOpenPositionsResult.
    /// </summary>
    [DataContract]
	public class CheckOpenPositionsResult
		: TELDARELResult
	{
		#region Contructors

		public CheckOpenPositionsResult()
		{
			try
			{
				// DataContractSerializer does not run constructors when it deserializes, so on the
				// receiving side these lists hold whatever was sent, and a list is null if its
				// member was missing from the payload.
				OpenOnServerButNotOnClient = new List<PublisherPosition>();
				OpenOnClientButNotOnServer = new List<PublisherPosition>();
				QuantityMismatch = new List<PublisherPosition>();
				LiveOrdersOnServerButNotOnClient = new List<PublisherOrder>();
				LiveOrdersOnClientButNotOnServer = new List<PublisherOrder>();
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
			}

		}

		/// <summary>
		/// Passes succeeded and exception to the base, then fills the same five empty lists as the
		/// parameterless constructor.
		/// </summary>
		public CheckOpenPositionsResult(bool succeeded, FaultException exception)
			: base(succeeded, exception)
		{
			try
			{
				OpenOnServerButNotOnClient = new List<PublisherPosition>();
				OpenOnClientButNotOnServer = new List<PublisherPosition>();
				QuantityMismatch = new List<PublisherPosition>();
				LiveOrdersOnServerButNotOnClient = new List<PublisherOrder>();
				LiveOrdersOnClientButNotOnServer = new List<PublisherOrder>();
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
			}
		}
		#endregion

		#region Public Properties
		[DataMember]
		public List<PublisherPosition> OpenOnServerButNotOnClient { get; set; }
		
		[DataMember]
		public List<PublisherPosition> OpenOnClientButNotOnServer { get; set; }

		[DataMember]
		public List<PublisherPosition> QuantityMismatch { get; set; }

		[DataMember]
		public List<PublisherOrder> LiveOrdersOnServerButNotOnClient { get; set; }
		
		[DataMember]
		public List<PublisherOrder> LiveOrdersOnClientButNotOnServer { get; set; }

		#endregion

    }
}
