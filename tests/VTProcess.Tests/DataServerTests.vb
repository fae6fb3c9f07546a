Imports VTProcess110

''' <summary>
''' The data server's timeframes and references: the start registers the timeframes to load, and
''' the reporting engine takes a symbol's bars through the DP manager (CEquity.GetDP) while the
''' focus list holds the symbol.
''' </summary>
Public Class DataServerTests

    <Fact>
    Public Sub TimeframeRegisteredAgainKeepsItsBarCount()
        ' As the start loads them (CVTLaunch.LoadTimeframes): the daily timeframe, then the
        ' profile's, among them the daily one again, each without a bar count of its own.
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        modMain.goDataServer.AddPCToLoad(New CPeriod(enuPeriodicity.enuPeriodDaily, 1), False)

        Assert.Equal(350, modMain.goDataServer.Periodicities(New CPeriod(enuPeriodicity.enuPeriodDaily, 1).Key()).MinRecs)
    End Sub

    <Fact>
    Public Sub ReportsDataReferenceLeavesTheFocusListsSymbolLoaded()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make()
        ' The focus list's reference, with its bars.
        Dim oData As CRTData = modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Dim adDate() As Date = {#3/4/2024#, #3/5/2024#, #3/6/2024#}, afPrice() As Single = {100, 101, 102}
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, 3, adDate, afPrice, afPrice, afPrice, afPrice, afPrice, New Single(2) {}, True, False)

        ' The reporting engine copies the bars and frees the reference it was handed, if any.
        Dim oDPMgr As IOTDPMgr = New CDPMgr
        Dim oRTData As IOTRTData = Nothing
        Dim oDP As IOTDP = oDPMgr.GetDataReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing, enuPeriodicity.enuPeriodDaily, 1, False, oRTData)
        Assert.True(oDP IsNot Nothing, ErrorLog())
        Assert.Equal(3, oDP.NumRec)
        If oRTData IsNot Nothing Then oDPMgr.FreeDataReference(oRTData)
        ' The strategies' kept references are let go after a run (enuCallFreeKeepGetReferences).
        modMain.goDataServer.KeepFreeReferences()

        Assert.True(modMain.goDataServer.DataObjectExist("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))
        Assert.Equal(1, oData.ReferenceCount)
    End Sub

End Class
