/*
 * Data contracts exchanged with the analytics service: a field update pairs a short field id with
 * an untyped value, a per-symbol container collects such updates, and TELDARELResult is the base
 * reply that carries a success flag plus the server's FaultException. Each constructor only
 * assigns fields, and any exception it raises is logged rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Runtime.Serialization;
using ZenveLor;

namespace TELDAREL
{
    [DataContract]
    public class TELDARELDataFieldUpdate
    {
        [DataMember]
        public short Id;
        [DataMember]
        public Object Value;

        public TELDARELDataFieldUpdate(short id, Object value)
        {
            try
            {
                this.Id = id;
                this.Value = value;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }
    }

    [DataContract]
    public class TELDARELSymbolDataFieldUpdates
    {
        [DataMember]
        public String Symbol;
        [DataMember]
        public List<TELDARELDataFieldUpdate> FieldUpdates;

        public TELDARELSymbolDataFieldUpdates(String symbol, int capacity)
        {
            try
            {
                this.Symbol = symbol;
                // The list is only presized to capacity. A negative capacity throws, which is
                // logged and leaves FieldUpdates null.
                this.FieldUpdates = new List<TELDARELDataFieldUpdate>(capacity);
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }
    }

    [DataContract]
    public class TELDARELResult
    {
        [DataMember]
        public Boolean Succeeded;
        /// <summary>
        /// Null on success. Callers such as BuildGroup and GetSymbolInfo read its Message whenever
        /// Succeeded is false.
        /// </summary>
        [DataMember]
        public FaultException Exception;

        public TELDARELResult()
        {
            try
            {
                this.Succeeded = false;
                this.Exception = null;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        public TELDARELResult(Boolean bSucceeded, FaultException oException)
        {
            try
            {
                this.Succeeded = bSucceeded;
                this.Exception = oException;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }
    }
}
