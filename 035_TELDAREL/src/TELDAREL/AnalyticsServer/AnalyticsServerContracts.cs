using System;
using System.Xml.Serialization;
using System.ServiceModel;
using System.CodeDom.Compiler;
using TELDAREL;
using TELDAREL.AnalyticsServer;
using ZenveLor;

namespace TELDAREL.AnalyticsServer
{
	[ServiceContract(SessionMode = SessionMode.Required, CallbackContract = typeof(IAnalyticsServerCallback))]
	[GeneratedCode("System.ServiceModel", "3.0.0.0")]
	public interface IAnalyticsServer
	{
		[OperationContract(AsyncPattern = true)]
		[DataContractFormat]
		IAsyncResult BeginLogin(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sAPIVersion, string sProtocolVersion, string sOSVersion, string sReserved, AsyncCallback oCallback, object oAsyncState);

		[OperationContract()]
		void Logout();

		AnalyticsServerLoginResult EndLogin(IAsyncResult oResult);

		[OperationContract(AsyncPattern = true)]
		[DataContractFormat]
		IAsyncResult BeginGetSymbolInfo(string symbol, string sReserved, AsyncCallback oCallback, object oAsyncState);

		SymbolInfoResult EndGetSymbolInfo(IAsyncResult oResult);

		[OperationContract(AsyncPattern = true)]
		[DataContractFormat]
		IAsyncResult BeginBuildGroup(string symbol, char method, Int16 fieldId, string fieldName, Int32 topMembers, char sort, string list,
				Int16 periodicity, Int32 compression, string sReserved, AsyncCallback oCallback, object oAsyncState);

		BuildGroupResult EndBuildGroup(IAsyncResult oResult);

		[OperationContract()]
		void ImAlive();
	}

	public interface IAnalyticsServerCallback
	{
		[OperationContract(IsOneWay = true)]
		[DataContractFormat]
		void HeartBeat(DateTime serverLocalTime, DateTime marketTime);
	}
}
