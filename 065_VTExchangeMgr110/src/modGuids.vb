''' <summary>
''' Holds fixed GUID strings for the exchange manager and trade period manager classes and their
''' interfaces, plus one for the trade period notification interface, as constants other code can
''' reference.
''' </summary>
Friend Module modGuids

   'Exchange Mgr class
   Friend Const CExchangeMgrLibClassId As String = "D64EDB2A-9E21-4925-A16C-9FEFBAEC9590"
   Friend Const CExchangeMgrLibInterfaceId As String = "F573F163-05D2-4E61-B133-A1518515627E"

   'TradePeriodMgr class
   Friend Const CTradePeriodMgrClassId As String = "48A08FBB-1960-439B-BD33-0021CB31E42D"
   Friend Const CTradePeriodMgrInterfaceId As String = "FF3E9D7F-96D3-42E1-A779-5C19A0D7E398"

   'ITradePeriodNotify
   Friend Const ITradePeriodNotify_GUID As String = "6E9D40C4-7CE9-469C-BC1A-8BD5182638AC"

End Module
