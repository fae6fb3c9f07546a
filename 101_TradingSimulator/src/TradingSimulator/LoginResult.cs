using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace TradingSimulator
{
  /// <summary>Returned by Login() with information about the user and what changes
  /// are needed (if any).</summary>
  [DataContract]
  public class LoginResult : TradingSimulatorResult
  {
    /// <summary>Version number of server (also returned when we ConnectToSimulator).</summary>
    [DataMember]
    public string ServerVersion;

    /// <summary>This user's customer number from Login().</summary>
    [DataMember]
    public int CustNum;

    /// <summary>
    /// Product entitlements for this user as a binary string; same length as the return from Products().
    /// </summary>
    [DataMember]
    public string Entitlements;

    // Any extra information the server wanted to return from the login...
    [DataMember]
    public string Reserved;

    /// <summary>
    /// Serialization needs a parameterless constructor. The base marks the result as succeeded with
    /// no fault.
    /// </summary>
    public LoginResult()
      : base()
    {
    }

    public LoginResult(bool succeeded, FaultException exception)
      : base(succeeded, exception)
    {
    }
  }

  /// <summary>
  /// This type has no members and no Exception base, so it can be carried in a contract but cannot
  /// be thrown.
  /// </summary>
  [DataContract]
  public class NoSessionStartedException
  {
  }
}
