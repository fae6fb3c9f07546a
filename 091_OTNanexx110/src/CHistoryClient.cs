    /// <summary>
    /// Callback contracts for data consumers: one is told when a client's DataRequest completes or
    /// fails, the other receives parallel field and value arrays plus a correction flag.
    /// </summary>
    interface IHistorySubscriber
    {
        void NotifyHistory(ZenveLor.IOTRealTimeClient oClient, DataRequest dataRequest);

        void NotifyHistoryError(ZenveLor.IOTRealTimeClient oClient, DataRequest dataRequest);
    }


    interface ILastSaleSubscriber
    {
        void NotifyFields(ZenveLor.IOTRealTimeClient oClient, short nNumFields, ZenveLor.enuField[] anArrFields, object[] aoArrvalues, bool bCorrection);
    }
