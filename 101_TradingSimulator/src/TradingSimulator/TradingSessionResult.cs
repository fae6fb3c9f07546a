using System;
using System.Runtime.Serialization;
using System.ServiceModel;
using ZenveLor;

namespace TradingSimulator
{
  /// <summary>Common return type for TradingSimulatorService methods</summary>
  [DataContract]
  public class TradingSimulatorResult
  {
    /// <summary>True if the call was successful, false otherwise.</summary>
    [DataMember] public bool Succeeded;

    /// <summary>Describes any error that occurred (or null if there was no error).</summary>
    [DataMember] public FaultException Exception;

    /// <summary>
    /// A new result starts out as a success with no fault, so a caller only has to change it when
    /// something goes wrong.
    /// </summary>
    public TradingSimulatorResult()
    {
      try
      {
        this.Succeeded = true;
        this.Exception = null;
      }
      catch(Exception ex)
      {
        modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
      }
    }

    /// <summary>
    /// Values are stored as they are passed in. A caller may pass false with a null fault, so
    /// clients should check Succeeded rather than Exception.
    /// </summary>
    public TradingSimulatorResult(bool bSucceeded, FaultException oException)
    {
      try
      {
        this.Succeeded = bSucceeded;
        this.Exception = oException;
      }
      catch(Exception ex)
      {
        modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
      }
    }
  }

  /// <summary>Return type for StartTradingSession (and JoinStudentToTradingSession)</summary>
  [DataContract]
  public class TradingSessionResult : TradingSimulatorResult
  {
    /// <summary>The name of the trading session.</summary>
    [DataMember] public string SessionName;
    /// <summary>The unique ID GUID of the trading session, as a string.</summary>
    [DataMember] public string SessionId;
    [DataMember] public string TradingSessionDataURL; //URL to latest version of trading session data file (EX-<sim sessionid>.tssx).
    [DataMember] public string ProfileFile;
    [DataMember] public int Periodicity;
    [DataMember] public int Compression;
    [DataMember] public DateTime TradingStartDate;
    [DataMember] public bool ForceInstructorSettings;

    // Elite Trader System fields.
    [DataMember] public int EliteTraderSystemId;
    [DataMember] public string EliteTraderSystemName;

    // Transform Details fields from MD session.
    [DataMember] public string TransformSettings;

    // Clock Settings From The Trading Session
    [DataMember] public string ClockSettings;

    // ShadowTrader Session Settings from the trading session.
    [DataMember] public string Settings;

    /// <summary>
    /// Serialization and the callers rely on a parameterless constructor. The base sets Succeeded
    /// to true, and every string field stays null until it is assigned.
    /// </summary>
    public TradingSessionResult()
      : base()
    {
    }

    public TradingSessionResult(bool succeeded, FaultException exception)
      : base(succeeded, exception)
    {
    }
  }


  /// <summary>
  /// Both fields are public and static but not readonly, so any code can reassign CurrentVersion at
  /// run time.
  /// </summary>
  public static class ProtocolInfo
  {
    public static Version Version1 = new Version("2014.1.1");
    /// <summary>
    /// CurrentVersion is the same Version object as Version1. Adding a new protocol version means
    /// adding a field and pointing CurrentVersion at it.
    /// </summary>
    public static Version CurrentVersion = Version1;
  }


  /// <summary>
  /// The type is marked DataContract but declares no DataMember, so none of its own state is part
  /// of the contract.
  /// </summary>
  [DataContract]
  public class AnotherInstructorSessionStartedException : Exception
  {
    public AnotherInstructorSessionStartedException(string message) : base(message) 
    {
    }
  }


  /// <summary>
  /// This type has no members and does not derive from Exception, so it cannot be thrown.
  /// </summary>
  [DataContract]
  public class StartTradingSessionException {
  }
}
