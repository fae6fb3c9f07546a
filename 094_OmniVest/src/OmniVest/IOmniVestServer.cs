using System;
using System.Collections.Generic;
using System.Security.Principal;
using System.ServiceModel;
using System.ServiceModel.Channels;

using Microsoft.Win32;

using TELDAREL;

namespace OmniVest
{
    /// <summary>
    /// Public interface exposed by the OmniVest server
    /// </summary>
    [ServiceContract(SessionMode = SessionMode.Required,
        CallbackContract = typeof(IOmniVestServerCallback))]
[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
public interface IOmniVestServer
{

[OperationContract()]
bool Connect(out string latestAPIVersion, out string requiredAPIVersion);

[OperationContract()]
void ImAlive();

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginLogin(byte[] anSelvaTo, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sReserved, System.AsyncCallback oCallback, object oAsyncState);

LoginResult EndLogin(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginGetOpenOrders(System.AsyncCallback oCallback, object oAsyncState);

OpenOrdersResult EndGetOpenOrders(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
    System.IAsyncResult BeginGetOpenPositions(System.AsyncCallback oCallback, object oAsyncState);

OpenPositionsResult EndGetOpenPositions(System.IAsyncResult oResult);

[OperationContract()]
void OrderPlaced(OrderInfo order, bool notifyClients);

[OperationContract()]
void PositionUpdated(PositionInfo position, bool notifyClients);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginUploadSimulation(int strategyId, List<OrderInfo> orders, List<PositionInfo> positions, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndUploadSimulation(System.IAsyncResult oResult);

[OperationContract()]
void CleanupStrategy(int strategyId, DateTime startDate, bool simulationOnly);

[OperationContract()]
decimal[] GetLastPrice(SymbolInfo[] symbols);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSetClientOpenPositions(List<string> positionIds, System.AsyncCallback oCallback, object oAsyncState);

SetClientOpenPositionsResult EndSetClientOpenPositions(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginAddSymbolsInterest(List<SymbolInfo> symbols, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndAddSymbolsInterest(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginRemoveSymbolsInterest(List<SymbolInfo> symbols, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndRemoveSymbolsInterest(System.IAsyncResult oResult);

[OperationContract()]
bool Disconnect();

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveConnectionSettings(string connectionXml, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndSaveConnectionSettings(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveTradeSettings(string settingsXml, System.AsyncCallback oCallback, object oAsyncState);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveAccountVersion(string settingsXml, System.AsyncCallback oCallback, object oAsyncState);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveLastCloseUnmanaged(string settingsXml, System.AsyncCallback oCallback, object oAsyncState);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveLastReport(string settingsXml, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndSaveTradeSettings(System.IAsyncResult oResult);

LoadAccountResult EndSaveAccountVersion(System.IAsyncResult oResult);

LoadAccountResult EndSaveLastCloseUnmanaged(System.IAsyncResult oResult);

LoadAccountResult EndSaveLastReport(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSavePreferences(string settingsXml, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndSavePreferences(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveBrokerLink(string brokerLinkXml, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndSaveBrokerLink(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveConnectionStatus(string statusXml, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndSaveConnectionStatus(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveTradeStatus(string statusXml, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndSaveTradeStatus(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveTradeHistory(string historyXml, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndSaveTradeHistory(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginSaveClosedTrade(string tradeXml, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndSaveClosedTrade(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginTrackExecutedOrder(string orderXml, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndTrackExecutedOrder(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginTrackClosedTrade(string orderXml, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndTrackClosedTrade(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginDeleteTradeHistory(string historyXml, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndDeleteTradeHistory(System.IAsyncResult oResult);

[OperationContract(AsyncPattern=true)]
[System.ServiceModel.DataContractFormatAttribute()]
System.IAsyncResult BeginDeleteClosedTrade(string historyXml, System.AsyncCallback oCallback, object oAsyncState);

OmniVestResult EndDeleteClosedTrade(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginUpdateBrokerInfo(string brokerInfoXml, System.AsyncCallback oCallback, object oAsyncState);

UpdateBrokerInfoResult EndUpdateBrokerInfo(System.IAsyncResult oResult);

[OperationContract(AsyncPattern=true)]
[System.ServiceModel.DataContractFormatAttribute()]
System.IAsyncResult BeginLoadConnectionSettings(string sUserID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadConnectionSettings(System.IAsyncResult oResult);

[OperationContract(AsyncPattern=true)]
[System.ServiceModel.DataContractFormatAttribute()]
System.IAsyncResult BeginLoadTradeSettings(int nAccountID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadTradeSettings(System.IAsyncResult oResult);

[OperationContract(AsyncPattern=true)]
[System.ServiceModel.DataContractFormatAttribute()]
System.IAsyncResult BeginLoadPreferences(int nAccountID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadPreferences(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginLoadBrokerLink(int nAccountID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadBrokerLink(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginLoadTradeStatus(int nAccountID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadTradeStatus(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginLoadTradeHistory(int nAccountID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadTradeHistory(System.IAsyncResult oResult);

[System.ServiceModel.DataContractFormatAttribute()]
[OperationContract(AsyncPattern=true)]
System.IAsyncResult BeginLoadClosedTrades(int nAccountID, System.AsyncCallback oCallback, object oAsyncState);

LoadAccountResult EndLoadClosedTrades(System.IAsyncResult oResult);
}
}
