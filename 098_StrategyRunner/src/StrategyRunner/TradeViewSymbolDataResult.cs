using System;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Data;
using TELDAREL;
using StrategyRunner;

namespace StrategyRunner
{
  #region Declarations

  /// <summary>
  /// An encapsulting class to be returned by methods in <see cref="IStrategySystem110"/>
  /// returning symbol data.
  /// </summary>
  [DataContract]
  public class TradeViewSymbolDataResult : TELDARELResult
  {
    #region Declarations

    /// <summary>
    /// The result symbol data for the request.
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
    /// Initializes a <see cref="TradeViewSymbolDataResult"/>.
    /// </summary>
    public TradeViewSymbolDataResult()
      : base()
    {
    }

    /// <summary>
    /// Initializes a <see cref="TradeViewSymbolDataResult"/>.
    /// </summary>
    /// <param name="bSucceeded">A Boolean indicating whether the operation succeeded.</param>
    /// <param name="oException">An Exception encapsulating the contextual information behind a failed operation.</param>
    public TradeViewSymbolDataResult(bool bSucceeded, FaultException oException)
      : base(bSucceeded, oException)
    {
    }
    #endregion
  }
  #endregion

}
