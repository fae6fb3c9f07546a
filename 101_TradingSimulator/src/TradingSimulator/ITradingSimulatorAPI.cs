using System;
using System.Runtime.InteropServices;
using ZenveLor;
using System.ServiceModel;
using System.CodeDom.Compiler;

namespace TradingSimulator
{
  [Guid(modGUIDs.TRADINGSIMULATORAPIINTERFACE_GUID)]
	public interface ITradingSimulatorAPI
	{
		bool InSimulationSession { get; }
		bool IsInstructor { get; }
		int EliteTraderSystemId { get; }
		string EliteTraderSystemName { get; }
		void Initialize(string user, string password, string productName, string productVersion, int timeout);
		bool Connect();
		void Terminate();
		bool StartTradingSimulationSession(string sessionName, string profileFile, enuPeriodicity periodicity, short compression, DateTime tradingStartDate, bool showStrategies, bool
      showTransform, bool showIndexes, bool showSymbols, bool showGroups, bool showAccount);
		void StopTradingSession();
		bool SubscribeToTradingSimulationSession(string sessionId, string eliteAccountName, bool createEliteAccount, ref string profileFile, ref string profileName, ref enuPeriodicity simulationPeriodicity, ref
		short simulationCompression, ref DateTime simulationStartDate);
		void SetTradingDate(DateTime tradingDate);
		bool GetGameSettingsInstructor(string defaultSessionName, bool intradaySession, DateTime defaultStartDate, ref string sessionName, ref DateTime sessionStartDate, ref bool showStrategies,
      ref bool showTransform, ref bool showIndexes, ref bool showSymbols, ref bool showGroups, ref bool showAccount);
		bool GetGameSettingsStudent(ref string sessionName, ref bool useInstructorSettings);
	}
	
  [Guid(modGUIDs.TRADINGSIMULATORAPIEVENTS_GUID)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ITradingSimulatorAPIEvents
	{
		void UserConnectedEvent();
		void UserDisconnectedEvent(string reason, bool manualReconnect);
		void ServerAlertEvent(string subject, string body);
		void SetTradingDateEvent(DateTime tradingDate);
    void TradingSessionStoppedEvent(string tradingSessionName);
	}

  [GeneratedCode("System.ServiceModel", "3.0.0.0")]
  [ServiceContract(CallbackContract = typeof(ITradingSimulatorServiceCallback),
    SessionMode = SessionMode.Required)]
  public interface ITradingSimulatorService
  {
    [OperationContract(AsyncPattern = true), DataContractFormat]
    IAsyncResult BeginLogin(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sSettings,
      AsyncCallback oCallback, object oAsyncState);
    LoginResult EndLogin(IAsyncResult oResult);

    [OperationContract(AsyncPattern = true), FaultContract(typeof(StartTradingSessionException)),
      DataContractFormat]
    IAsyncResult BeginStartTradingSession(string sessionName, string sessionDataURL, int periodicity, int compression, DateTime tradingStartDate,
      bool enforceInstructorSettings, string eliteAccountName, bool createEliteAccount, AsyncCallback oCallback, object oAsyncState);
    StartSessionResult EndStartTradingSession(IAsyncResult oResult);

    [OperationContract(AsyncPattern = true), DataContractFormat]
    IAsyncResult BeginStopTradingSession(string sessionName, AsyncCallback oCallback,
      object oAsyncState);
    TradingSimulatorResult EndStopTradingSession(IAsyncResult oResult);

    [OperationContract(AsyncPattern = true), DataContractFormat,
      FaultContract(typeof(NoSessionStartedException))]
    IAsyncResult BeginSubscribeToTradingSession(string sessionId, string eliteAccountName, bool createEliteAccount, AsyncCallback oCallback,
      object oAsyncState);
    TradingSessionResult EndSubscribeToTradingSession(IAsyncResult oResult);

    [OperationContract(AsyncPattern = true), DataContractFormat]
    IAsyncResult BeginSetTradingDate(DateTime tradingDate, AsyncCallback oCallback,
      object oAsyncState);
    TradingSimulatorResult EndSetTradingDate(IAsyncResult oResult);

    [OperationContract()]
    void ImAlive();

    [OperationContract()]
    bool Disconnect();
  }

  public interface ITradingSimulatorServiceCallback
  {
    [OperationContract(IsOneWay = true), DataContractFormat]
    void Disconnected(string sReason, bool bManualReconnect);

    [OperationContract(IsOneWay = true), DataContractFormat]
    void ServerAlert(string subject, string body);

    [OperationContract(IsOneWay = true), DataContractFormat]
    void HeartBeat();

    [OperationContract(IsOneWay = true), DataContractFormat]
    void SetTradingDate(DateTime tradingDate);

    [OperationContract(IsOneWay = true), DataContractFormat]
    void TradingSessionStopped(string sessionName);
  }
}
