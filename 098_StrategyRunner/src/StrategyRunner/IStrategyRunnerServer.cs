using System;
using System.Collections.Generic;
using System.ServiceModel;
using TELDAREL;
using System.Data;

namespace StrategyRunner
{
    // Duplicate definitions of the StrategyRunner types - create these so we don't have
    // a hard dependency on the StrategyRunner project.
    public enum enuLoginInfo { enuDalrizaID, enuPassword, enuBoth };

    /// <summary>
    /// Service Contract
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "3.0.0.0")]
    [ServiceContract(CallbackContract = typeof(IStrategyRunnerServerCallback),
                     SessionMode = SessionMode.Required)]
    public interface IStrategyRunnerServer
    {
        #region ServiceOperations

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginLogin(byte[] anDalrizaID, byte[] anPassword, string sUserName, 
            string sProduct, string sProductVersion, string sAPIVersion, string sProtocolVersion, 
            string sOSVersion, bool fillStrategyData, string sReserved, AsyncCallback oCallback, object oAsyncState);

        [OperationContract()]
        void Logout();

        LoginResult EndLogin(IAsyncResult oResult);

        [OperationContract()]
        void ImAlive();

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginUploadStrategy(string xmlStrategyInfo, string symbols, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndUploadStrategy(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginFinalizeStrategyUpload(int strategyId, string ovStrategyName, string ovPortfolioName, bool cancel, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndFinalizeStrategyUpload(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginGetStrategyData(int strategyId, DateTime lastUpdated, bool subscribeToUpdates, string reserved, AsyncCallback oCallback, object oAsyncState);

        StrategyDataResult EndGetStrategyData(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginSubscribeToStrategyUpdates(int strategyId, string reserved, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndSubscribeToStrategyUpdates(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginUnsubscribeFromStrategyUpdates(int strategyId, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndUnsubscribeFromStrategyUpdates(IAsyncResult oResult);

        [OperationContract()]
        void CleanupSystem(int strategyId, DateTime startDate, bool simulationOnly);

        [OperationContract()]
        decimal[] GetLastPrice(SymbolInfo[] symbols);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginAddSymbolsInterest(List<SymbolInfo> symbols, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndAddSymbolsInterest(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginRemoveSymbolsInterest(List<SymbolInfo> symbols, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndRemoveSymbolsInterest(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginGetSymbolLists(AsyncCallback oCallback, object oAsyncState);

        SymbolListsResult EndGetSymbolLists(IAsyncResult oResult);

        [OperationContract()]
        bool Disconnect();

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginUnsubscribeFromStrategiesUpdates(List<int> strategies, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndUnsubscribeFromStrategiesUpdates(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginSubscribeToStrategiesUpdates(List<int> strategies, string reserved, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndSubscribeToStrategiesUpdates(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginGetVoteLine(int strategyId, SymbolInfo symbol, int periodicity, int compression, string requestInfo, AsyncCallback callback, object asyncState);

        VoteLineResult EndGetVoteLine(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginPublishOrder(PublisherOrder order, bool historical, bool notifyClients, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndPublishOrder(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginPublishPosition(PublisherPosition position, bool historical, bool notifyClients, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndPublishPosition(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginPublishOrderAndPosition(PublisherOrder order, PublisherPosition position, bool historical, bool notifyClients, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndPublishOrderAndPosition(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginPublishSystemStarted(int systemId, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndPublishSystemStarted(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginPublishSystemFinished(int systemId, DateTime startDate, DateTime endDate, List<PublisherOrder> todayOrders,
                                                List<PublisherPosition> todayPositions, string errors, AsyncCallback callback,
                                                object asyncState);
        
        PublishSystemFinishedResult EndPublishSystemFinished(IAsyncResult result);

        [OperationContract()]
        bool SupportsSymbol(string symbol, int symbolType);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginCheckOpenPositions(List<int> systemIds,
                                             List<PublisherPosition> clientOpenPositions,
                                             List<PublisherOrder> clientLiveOrders,
                                             AsyncCallback callback, object asyncState);

        CheckOpenPositionsResult EndCheckOpenPositions(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginClosePositions(List<PublisherPosition> openPositions, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndClosePositions(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginStartTradeViewSession(string eliteAccountName, bool createEliteAccount, AsyncCallback oCallback, object oAsyncState);

        TradeViewSessionResult EndStartTradeViewSession(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginGetTradeViewCommunityData(int custNum, AsyncCallback oCallback, object oAsyncState);

        TradeViewCommunityDataResult EndGetTradeViewCommunityData(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginGetTradeViewSymbolData(SymbolInfo symbol, int direction, AsyncCallback oCallback, object oAsyncState);

        TradeViewSymbolDataResult EndGetTradeViewSymbolData(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginGetTradeViewTraderData(int custNum, AsyncCallback oCallback, object oAsyncState);

        TradeViewTraderDataResult EndGetTradeViewTraderData(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginGetTradeViewActivityData(List<int> listTraders, DateTime sinceDate, AsyncCallback oCallback, object oAsyncState);

        TradeViewActivityResult EndGetTradeViewActivityData(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [DataContractFormat()]
        IAsyncResult BeginSendChatMessage(int nToCustNum, string message, AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndSendChatMessage(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginGetTradeViewTradersData(AsyncCallback oCallback, object oAsyncState);

        TradeViewTradersResult EndGetTradeViewTradersData(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginSaveTradeViewUserSettings(List<int> followingTraders, List<TradeViewTraderAlertSettings> alertTraders,
                                                    AsyncCallback oCallback, object oAsyncState);

        StrategyRunnerResult EndSaveTradeViewUserSettings(IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [FaultContract(typeof(TradeViewException))]
        [DataContractFormat()]
        IAsyncResult BeginSetChatMessagesReadFlag(int trader, bool chatRead, AsyncCallback callback, object asyncState);

        StrategyRunnerResult EndSetChatMessagesReadFlag(IAsyncResult result);

        #endregion
    }

    /// <summary>
    /// Service Contract Callback Definitions
    /// </summary>
    public interface IStrategyRunnerServerCallback
    {
        #region ServiceOperations

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void AdminMessage(string sMessage, string format, int displayMode);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void Disconnected(string sReason, bool bManualReconnect);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void HeartBeat();

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void DataFieldsChanged(List<SymbolDataFieldUpdates> updates);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void AccountUpdated(AccountInfo account);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void StrategyUpdated(StrategyInfo strategy);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void StrategyAdded(StrategyInfo strategy);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void StrategyRemoved(int strategyId);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void StrategyStatusChanged(int strategyId, string status, string details);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void StrategyRunProgress(int strategyId, float progress);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void ChatMessage(DataTable chatMessage);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void TraderDataChanged(DataTable traderData);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat()]
        void SymbolDataChanged(DataTable symbolData);

        #endregion
    }
}
