using System;
using System.ServiceModel;
using System.Runtime.Serialization;

using TELDAREL;

namespace StrategyRunner
{
	#region Declarations

    /// <summary>
    /// The result class to be returned by methods in <see cref="IStrategySystem110"/>
    /// returning <see cref="StrategyInfo"/> objects.
    /// </summary>
    [DataContract]
	public class StrategyDataResult : TELDARELResult
	{
        #region Declarations
        /// <summary>
        /// A flag indicating whether the collection of strategies is empty.
        /// </summary>
        [DataMember]
        public bool NoData;

        /// <summary>
        /// The collection of strategies.
        /// </summary>
        [DataMember]
        public StrategyInfo Strategy;

        /// <summary>
        /// The xml returned by <see cref="IStrategySystem110"/>
        /// returning <see cref="StrategyInfo"/> objects.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string DataXML;

        #endregion
        #region Constructors

        /// <summary>
		/// Initializes a <see cref="StrategyDataResult"/>.
		/// </summary>
		public StrategyDataResult()
			: base()
		{
		}

        /// <summary>
        /// Initializes a <see cref="StrategyDataResult"/>.
        /// </summary>
        /// <param name="bSucceeded">A Boolean indicating whether the operation succeeded.</param>
        /// <param name="oException">An Exception encapsulating the contextual information behind a failed operation.</param>
        public StrategyDataResult(bool bSucceeded, FaultException oException)
			: base(bSucceeded, oException)
		{
		}
		#endregion
	}
    #endregion
}
