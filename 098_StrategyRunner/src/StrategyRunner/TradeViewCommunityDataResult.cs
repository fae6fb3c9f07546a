using System;
using System.Data;
using System.ServiceModel;
using System.Runtime.Serialization;

using TELDAREL;

namespace StrategyRunner
{
	#region Declarations

    /// <summary>
    /// An encapsulting class to be returned by methods in <see cref="ITradeViewCommunity110"/>
    /// returning community data.
    /// </summary>
    [DataContract]
	public class TradeViewCommunityDataResult : TELDARELResult
	{
		#region Declarations

		/// <summary>
		/// The result community data for the request.
		/// </summary>
		/// <remarks>Auto Generated</remarks>
		[DataMember]
		public DataTable Data;

		/// <summary>
		/// The xml sting representing the request data.
		/// </summary>
		/// <remarks>Auto Generated</remarks>
		[DataMember]
		public string DataXML;
		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a <see cref="TradeViewCommunityDataResult"/>.
		/// </summary>
		public TradeViewCommunityDataResult()
			: base()
		{
		}

		/// <summary>
		/// Initializes a <see cref="TradeViewCommunityDataResult"/>.
		/// </summary>
		/// <param name="bSucceeded">A Boolean indicating whether the operation succeeded.</param>
		/// <param name="oException">An Exception encapsulating the contextual information behind a failed operation.</param>
		public TradeViewCommunityDataResult(bool bSucceeded, FaultException oException)
			: base(bSucceeded, oException)
		{
		}
		#endregion
	}
	#endregion
}
