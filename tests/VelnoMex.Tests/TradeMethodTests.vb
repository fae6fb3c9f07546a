Imports Xunit
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The formulas of the trade methods (CPrivoTraMethodBase.GetVBAFloat) as a simulation run reads
''' them: on the chart's current timeframe, each series' result kept for the run.
''' </summary>
Public Class TradeMethodTests

    ''' <summary>A trade method on the program's utility and data manager; it only reads formulas.</summary>
    Private Class CMadeMethod
        Inherits CPrivoTraMethodBase

        Public Sub New(ByVal oOTUtility As IOTUtility, ByVal oDataManager As IDataManager)
            moOTUtility = oOTUtility
            moDataManager = oDataManager
        End Sub

        Public Function Value(ByVal sFormula As String, ByVal dDate As Date) As Single
            Dim tSymbol As New tSymbol With {.sSymbol = "MADE", .sCountry = "US", .sExchange = "NYSE", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
            Dim fValue As Single, sError As String = ""
            Assert.True(GetVBAFloat(sFormula, tSymbol, dDate, False, fValue, sError), sError)
            Return fValue
        End Function

        Public Overrides ReadOnly Property Name As String = "Made"
        Public Overrides ReadOnly Property ShortName As String = "Made"
        Public Overrides ReadOnly Property PathName As String = "Made"
        Public Overrides ReadOnly Property UsesSignalsOrPatterns As Boolean = False
        Public Overrides Function CreateUI() As frmThrottleBase
            Return Nothing
        End Function
        Public Overrides Function GetSymbolsToTrade(ByVal nTabID As Integer, ByRef colSymbols As List(Of TypeThrottleTrade), ByRef sDebugMsg As String, ByRef sErrorMsg As String) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>The "Close" indicator: each bar's close.</summary>
    Private Class CCloseIndicator
        Inherits CIndicatorBase

        Public Overrides Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
            afLongIndicator = oDP.ArrClose()
            Return True
        End Function
        Public Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
        End Sub
    End Class

    ''' <summary>
    ''' "Close" on 3 January is 12 on the daily chart; after the chart turns weekly it is the weekly
    ''' bar's 40, not the daily series kept from before.
    ''' </summary>
    <Fact>
    Public Sub SimulationReadsAFormulaOnTheCurrentTimeframe()
        NewProgramFolder()
        goGlobals = New CGlobals With {.Mode = enuMode.SIMULATION_MODE}
        Dim dFirst As New Date(2020, 1, 1)
        Dim oDaily As New CMadeSeries(dFirst, 1440, {10, 10, 10, 10, 0}, {11, 11, 11, 11, 0}, {12, 12, 12, 12, 0})
        Dim oWeekly As New CMadeSeries(dFirst, 1440, {30, 30, 30, 30, 0}, {35, 35, 35, 35, 0}, {40, 40, 40, 40, 0})
        Dim nPeriodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily
        Dim oUtility As IOTUtility = MadeObject(Of IOTUtility).Make("GetCurrentPC", New Func(Of Object(), Object)(
            Function(a)
                a(0) = nPeriodicity
                a(1) = 1S
                Return Nothing
            End Function))
        Dim oDataManager As IDataManager = MadeObject(Of IDataManager).Make("GetDP", New Func(Of Object(), Object)(
            Function(a) If(CType(a(4), enuPeriodicity) = enuPeriodicity.enuPeriodWeekly, oWeekly, oDaily)))
        ZenveLor.modMain.goIVotingEngineLib = MadeObject(Of IVotingEngineLib).Make("CreateIndicatorObjectByName", New Func(Of Object(), Object)(Function(a) New CCloseIndicator))
        Dim oMethod As New CMadeMethod(oUtility, oDataManager)

        Assert.Equal(12.0F, oMethod.Value("Close", dFirst.AddDays(2)))
        nPeriodicity = enuPeriodicity.enuPeriodWeekly
        Assert.Equal(40.0F, oMethod.Value("Close", dFirst.AddDays(2)))
    End Sub
End Class
