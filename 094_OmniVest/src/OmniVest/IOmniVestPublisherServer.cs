using System.ServiceModel;
using System;
using System.Collections.Generic;

using TELDAREL;

namespace OmniVest
{
    /// <summary>
    /// Public interface exposed by the Publisher server
    /// </summary>
    [ServiceContract(SessionMode = SessionMode.Required, CallbackContract = typeof(IOmniVestPublisherServerCallback))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public interface IOmniVestPublisherServer
    {
        [OperationContract()]
        bool Connect(out string latestAPIVersion, out string requiredAPIVersion);

        [OperationContract]
        void ImAlive();

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginLogin(byte[] anSelvaTo, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sReserved, System.AsyncCallback oCallback, object oAsyncState);

        LoginResult EndLogin(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginGetOpenOrders(System.AsyncCallback oCallback, object oAsyncState);

        OpenOrdersResult EndGetOpenOrders(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginGetOpenPositions(System.AsyncCallback oCallback, object oAsyncState);

        OpenPositionsResult EndGetOpenPositions(System.IAsyncResult oResult);

        [OperationContract()]
        void OrderPlaced(OrderInfo order, bool notifyClients);

        [OperationContract()]
        void PositionUpdated(PublisherPosition position, bool notifyClients);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginUploadSimulation(int strategyId, List<OrderInfo> orders, List<PositionInfo> positions, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndUploadSimulation(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginUploadSimulationCompleted(int strategyId, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndUploadSimulationCompleted(System.IAsyncResult oResult);

        [OperationContract()]
        void CleanupStrategy(int strategyId, DateTime startDate, bool simulationOnly);

        [OperationContract()]
        decimal[] GetLastPrice(SymbolInfo[] symbols);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginSetClientOpenPositions(List<string> positionIds, System.AsyncCallback oCallback, object oAsyncState);

        SetClientOpenPositionsResult EndSetClientOpenPositions(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginAddSymbolsInterest(List<SymbolInfo> symbols, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndAddSymbolsInterest(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginRemoveSymbolsInterest(List<SymbolInfo> symbols, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndRemoveSymbolsInterest(System.IAsyncResult oResult);

        [OperationContract()]
        bool Disconnect();

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginPublishStrategyStarted(string strategy, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndPublishStrategyStarted(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        System.IAsyncResult BeginPublishStrategyFinished(string strategy, DateTime startDate, DateTime endDate, List<OrderInfo> clientOrders, List<PublisherPosition> clientPositions, string errors, System.AsyncCallback oCallback, object oAsyncState);

        PublishStrategyFinishedResult EndPublishStrategyFinished(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        System.IAsyncResult BeginPublishOrder(OrderInfo order, bool notifyClients, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndPublishOrder(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        System.IAsyncResult BeginPublishPosition(PublisherPosition position, bool notifyClients, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndPublishPosition(System.IAsyncResult oResult);

        [OperationContract(AsyncPattern = true)]
        System.IAsyncResult BeginPublishOrderAndPosition(OrderInfo order, PublisherPosition position, bool notifyClients, System.AsyncCallback oCallback, object oAsyncState);

        OmniVestResult EndPublishOrderAndPosition(System.IAsyncResult oResult);
    }

    /// <summary>
    /// Callback methods implemented by clients
    /// </summary>
    public interface IOmniVestPublisherServerCallback
    {
        [OperationContract(IsOneWay = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        void Disconnected(string sReason, bool bManualReconnect);

        [OperationContract(IsOneWay = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        void HeartBeat();

        [OperationContract(IsOneWay = true)]
        [System.ServiceModel.DataContractFormatAttribute()]
        void DataFieldsChanged(List<SymbolDataFieldUpdates> updates);
    }
}
