/*
 * Serializable containers for market-data field updates grouped by symbol and for symbol-list
 * results. A SymbolDataFieldUpdates holds one SymbolInfo and a list of DataFieldUpdate pairs, each
 * tagging an untyped value with an enuFieldId.
 */
using System.Collections.Generic;

using System.Runtime.Serialization;

using ZenveLor;

namespace TELDAREL
{
    [DataContract]
    public class DataFieldUpdate
    {
        [DataMember]
        public enuFieldId Id;
        /// <summary>
        /// Typed as object, so nothing here ties the runtime type of the value to its Id.
        /// </summary>
        [DataMember]
        public object Value;

        public DataFieldUpdate(enuFieldId id, object value)
        {
            Id = id;
            Value = value;
        }
    }

    [DataContract]
    public class SymbolDataFieldUpdates
    {
        [DataMember]
        public SymbolInfo Symbol;
        [DataMember]
        public List<DataFieldUpdate> FieldUpdates;

        public SymbolDataFieldUpdates(SymbolInfo symbol, int capacity)
        {
            Symbol = symbol;
            // capacity only presizes the list; it does not limit how many updates can be added.
            FieldUpdates = new List<DataFieldUpdate>(capacity);
        }
    }

    [DataContract]
    public class SymbolListsResult : TELDARELResult
    {
        [DataMember]
        public List<SymbolListInfo> SymbolLists;

        [DataMember]
        public string DataXML;

        public SymbolListsResult()
        {
        }

        public SymbolListsResult(bool bSucceeded, System.ServiceModel.FaultException oException)
            : base(bSucceeded, oException)
        {
        }
    }
}
