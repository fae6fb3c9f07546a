/*
 * Defines the calls a WCF service makes back to its client: order, position and account updates,
 * symbol data-field changes, heartbeats and disconnect notices. Every operation is one-way, so the
 * service sends without waiting for the client to reply.
 */
using System.Collections.Generic;
using System.ServiceModel;

namespace OmniVest
{
    public interface IOmniVestServerCallback
    {
        /// <summary>
        /// DataContractFormat makes these messages use the DataContractSerializer.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        [DataContractFormat]
        void OrderPlaced(OrderInfo order);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat]
        void PositionUpdated(PositionInfo position);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat]
        void Disconnected(string sReason, bool bManualReconnect);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat]
        void HeartBeat();

        [OperationContract(IsOneWay = true)]
        [DataContractFormat]
        void DataFieldsChanged(List<TELDAREL.SymbolDataFieldUpdates> updates);

        [OperationContract(IsOneWay = true)]
        [DataContractFormat]
        void AccountUpdated(AccountInfo account);
    }
}
