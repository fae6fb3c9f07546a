' Builds backtest and forward-test trade statistics for one strategy from a DAO results database,
' and presents them as a Crystal performance-detail report, a per-symbol dialog, or nested sorted
' lists. The order of use is: construct with the database, call Initialize, then call
' GenerateReport or GetReportData. Initialize loads the orders through COrders and creates the
' statistics DataSet from its schema. That DataSet holds six tables, backtest and forward-test for
' longs, shorts and both. Each report path clears all six tables, then AddStatsRow appends one row
' to each from the COrders statistics. The tables are shared state, so every fill replaces the
' previous one.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VTReportingEngine110.CCrystalUtils
Imports dao
Imports VelnoMex

''' <summary>
''' Exposes the class to COM under these class and interface GUIDs. Registered COM clients depend on
''' them staying the same.
''' </summary>
<ComClass("4CE45F9A-1D38-40C6-B0C0-1C664567003F", "73614BE7-A67C-48C8-8A8B-A526521C1896")> _
Public Class CPerformanceDetail
    ' constants
    Private Const STATS_DS_SCHEMA_NAME As String = "Performance_Detail.xsd"
    ''' <summary>
    ''' The table names used in SetupStrategyDetails, GetSymbolReport and AddSFData must exist in
    ''' the DataSet built from the schema file.
    ''' </summary>
    Private Const STATS_DS_NAME As String = "Performance_Detail"
    ''' <summary>
    ''' In the strategy report, " (DSS)" is appended to the title parameter when DSS is enabled. The
    ''' viewer title always uses the plain text.
    ''' </summary>
    Private Const REPORT_TITLE As String = "Performance Detail Report"

    ' mnt sub orders
    Private moDBResults As Database
    ''' <summary>
    ''' Only used as the PROFILE_NAME report parameter.
    ''' </summary>
    Private msProfileName As String
    ''' <summary>
    ''' Set to "All Strategies" when empty. That same value is passed to COrders and shown in
    ''' reports.
    ''' </summary>
    Private msStrategyName As String
    ''' <summary>
    ''' Together with mnCompression, this selects which orders LoadOrders and GetSymbols use and
    ''' builds the PERIODICITY text.
    ''' </summary>
    Private mnPeriodicity As ZenveLor.enuPeriodicity
    Private mnCompression As Short
    ''' <summary>
    ''' Only bDSSEnabled is read here. COrders.Initialize is given the caller's ByRef argument
    ''' rather than this copy.
    ''' </summary>
    Private mtSettings As ZenveLor.TypeAnalyzeSettings

    ' mnt a list of each set of orders (for each symbol and order type)
    Private moOrders As COrders

    ''' <summary>
    ''' Stays Nothing until Initialize finds at least one order. GenerateReport uses that to do
    ''' nothing.
    ''' </summary>
    Private moStats As DataSet

    ''' <summary>
    ''' The database must be set before Initialize, because Initialize builds COrders from
    ''' moDBResults.
    ''' </summary>
    Public Sub New(ByVal oDBResults As Database)
        MyBase.New()
        SetResultsDatabase(oDBResults)
    End Sub

    Public Sub SetResultsDatabase(ByVal oDBResults As Database)
        Dim sNativeInfo As String = String.Empty
        Try
            moDBResults = oDBResults
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''****************************************************************
    ''*                  dispose of the orders object
    ''****************************************************************
    Public Sub Dispose()
        Dim sNativeInfo As String = String.Empty
        Try
            ' moOrders is Nothing when Initialize never ran, so the guard avoids a null call.
            If (Not moOrders Is Nothing) Then
                moOrders.Dispose()
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''****************************************************************
    ''*                  init necessary stuff
    ''****************************************************************
    Public Function Initialize(ByVal sProfileName As String, _
                                ByVal sStrategyName As String, _
                                ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByRef tSettings As ZenveLor.TypeAnalyzeSettings) As Boolean

        ' The function stays False when there are no orders or when a filtered exception is
        ' caught.
        Initialize = False
        Dim sNativeInfo As String = String.Empty
        Try
            msProfileName = sProfileName
            msStrategyName = sStrategyName
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
            mtSettings = tSettings

            ' A Nothing or zero-length name becomes "All Strategies" before it reaches COrders.
            If msStrategyName Is Nothing OrElse msStrategyName.Length = 0 Then msStrategyName = "All Strategies"

            '1.Load all of the orders for this strategy.
            moOrders = New COrders(moDBResults)

            ' The third argument is the ActiveList entry from the OmniScans section of the profile
            ' ini, with String.Empty given as the default.
            Call moOrders.Initialize(msStrategyName, tSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
            ' This runs after COrders.Initialize, loading orders for the chosen periodicity and
            ' compression.
            Call moOrders.LoadOrders(mnPeriodicity, mnCompression)

            ' if there are no orders in the backtest or forwardtest.. 
            ' then there is not much point
            If moOrders.NumOrders(ZenveLor.enuTradeTypes.enuBoth) <= 0 Then Exit Function

            ' The DataSet is created only after the order check passes. For example, with zero
            ' orders Initialize returns False and moStats stays Nothing.
            moStats = New DataSet(STATS_DS_NAME)
            CCrystalUtils.SetFromXMLSchema(moStats, STATS_DS_SCHEMA_NAME)

            ' Reached only when the orders loaded, at least one exists, and the schema was
            ' applied.
            Initialize = True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub GenerateReport(ByVal bPrint As Boolean, ByVal nReportType As ZenveLor.enuReportTypes)
        Dim sNativeInfo As String = String.Empty
        Try
            ' These guards make GenerateReport a no-op until Initialize has returned True.
            If moOrders Is Nothing Then Exit Sub
            If moStats Is Nothing Then Exit Sub

            ' Every report type other than strategy detail opens the symbol dialog. On that path
            ' bPrint is not used.
            If nReportType = ZenveLor.enuReportTypes.enuStrategyPerformanceDetail Then
                Call GenerateStrategyDetail(bPrint)
            Else
                Call GenerateSymbolDetail()
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Nothing guards, so it needs Initialize to have returned True. The tables are cleared
    ''' and refilled first.
    ''' </summary>
    Public Sub GetReportData(ByVal oSFData As ZenveLor.CSFData)
        Dim sNativeInfo As String = String.Empty
        Try
            ' set up the details of this strategy.
            ' such as backtest dates, forward test dates, entries/exit descriptions etc.
            Call SetupStrategyDetails()

            ' SetupSFData reads row 0 of each table, so it must follow SetupStrategyDetails.
            Call SetupSFData(oSFData)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the six tables with rows for one symbol and returns the bound report without showing
    ''' it. It has no Try, so errors reach the caller. moStats must not be Nothing.
    ''' </summary>
    Friend Function GetSymbolReport(ByVal sSymbol As String) As CReportPerformanceDetail
        Dim oRpt As CReportPerformanceDetail

        oRpt = New CReportPerformanceDetail

        Dim oTable As DataTable

        ' clear all rows in the dataset.
        For Each oTable In moStats.Tables
            ' AddStatsRow only appends. Without clearing, a table already filled by the strategy
            ' report would hold two rows after this call.
            oTable.Rows.Clear()
        Next

        ' backtested.
        Call AddStatsRow(moStats.Tables("BT_Perf_Detail_Longs"), ZenveLor.enuTradeTypes.enuLongs, True, sSymbol)
        Call AddStatsRow(moStats.Tables("BT_Perf_Detail_Shorts"), ZenveLor.enuTradeTypes.enuShorts, True, sSymbol)
        Call AddStatsRow(moStats.Tables("BT_Perf_Detail_Both"), ZenveLor.enuTradeTypes.enuBoth, True, sSymbol)

        ' forwardtested.
        Call AddStatsRow(moStats.Tables("FT_Perf_Detail_Longs"), ZenveLor.enuTradeTypes.enuLongs, False, sSymbol)
        Call AddStatsRow(moStats.Tables("FT_Perf_Detail_Shorts"), ZenveLor.enuTradeTypes.enuShorts, False, sSymbol)
        Call AddStatsRow(moStats.Tables("FT_Perf_Detail_Both"), ZenveLor.enuTradeTypes.enuBoth, False, sSymbol)

        CCrystalUtils.SetDataSources(oRpt, moStats)
        ' The title parameter is always the plain title here, whatever the DSS setting.
        oRpt.SetParameterValue("REPORT_TITLE", CPerformanceDetail.REPORT_TITLE)
        oRpt.SetParameterValue("PROFILE_NAME", msProfileName)
        ' The periodicity and compression are turned into display text through CProfile.GetPeriod.
        oRpt.SetParameterValue("PERIODICITY", CProfile.GetPeriod(mnPeriodicity, mnCompression).DescriptionNiceCaseTL)
        oRpt.SetParameterValue("STRATEGY_NAME", msStrategyName)
        oRpt.SetParameterValue("SYMBOL", sSymbol)

        Return oRpt
    End Function

    ''' <summary>
    ''' Clears the tables and fills them with all-symbol rows, so each table holds one row.
    ''' </summary>
    Private Sub GenerateStrategyDetail(ByVal bPrint As Boolean)
        Dim oReport As CReportPerformanceDetail

        oReport = New CReportPerformanceDetail()

        ' set up the details of this strategy.
        ' such as backtest dates, forward test dates, entries/exit descriptions etc.
        Call SetupStrategyDetails()

        ' Data sources are bound only after SetupStrategyDetails has refilled the tables.
        CCrystalUtils.SetDataSources(oReport, moStats)

        ' When DSS is enabled, the title parameter becomes "Performance Detail Report (DSS)".
        If mtSettings.bDSSEnabled Then
            oReport.SetParameterValue("REPORT_TITLE", REPORT_TITLE & " (DSS)")
        Else
            oReport.SetParameterValue("REPORT_TITLE", CPerformanceDetail.REPORT_TITLE)
        End If
        oReport.SetParameterValue("PROFILE_NAME", msProfileName)
        oReport.SetParameterValue("PERIODICITY", CProfile.GetPeriod(mnPeriodicity, mnCompression).DescriptionNiceCaseTL)
        oReport.SetParameterValue("STRATEGY_NAME", msStrategyName)
        ' The rows were built with an empty symbol, and this label is what the report shows for
        ' them.
        oReport.SetParameterValue("SYMBOL", "ALL SYMBOLS")

        ' view the report in the Crystal Report Viewer.
        CCrystalUtils.ShowReport(oReport, ZenveLor.enuReportTypes.enuStrategyPerformanceDetail, REPORT_TITLE, Nothing, bPrint, True)
    End Sub

    ''' <summary>
    ''' Adds one row to each of the six tables, backtest then forward-test, for longs, shorts and
    ''' both. Every table is cleared first.
    ''' </summary>
    Private Sub SetupStrategyDetails()
        Dim oTable As DataTable

        For Each oTable In moStats.Tables
            oTable.Rows.Clear()
        Next

        ' Backtest tables pass True as the backtest flag and forward-test tables pass False. Each
        ' table gets the same empty symbol.
        Call AddStatsRow(moStats.Tables("BT_Perf_Detail_Longs"), ZenveLor.enuTradeTypes.enuLongs, True, "")
        Call AddStatsRow(moStats.Tables("BT_Perf_Detail_Shorts"), ZenveLor.enuTradeTypes.enuShorts, True, "")
        Call AddStatsRow(moStats.Tables("BT_Perf_Detail_Both"), ZenveLor.enuTradeTypes.enuBoth, True, "")

        Call AddStatsRow(moStats.Tables("FT_Perf_Detail_Longs"), ZenveLor.enuTradeTypes.enuLongs, False, "")
        Call AddStatsRow(moStats.Tables("FT_Perf_Detail_Shorts"), ZenveLor.enuTradeTypes.enuShorts, False, "")
        Call AddStatsRow(moStats.Tables("FT_Perf_Detail_Both"), ZenveLor.enuTradeTypes.enuBoth, False, "")
    End Sub

    Private Sub GenerateSymbolDetail()
        Dim frmSym As frmSymbolReport
        Dim sSymbols() As String

        frmSym = New frmSymbolReport

        ' The symbols come from COrders for the same periodicity and compression used in
        ' LoadOrders.
        sSymbols = moOrders.GetSymbols(mnPeriodicity, mnCompression)
        Call frmSym.Initialize(Me, sSymbols)
        ' ShowDialog blocks until the form closes, and only then is the form disposed.
        frmSym.ShowDialog()
        frmSym.Dispose()
    End Sub

    ''' <summary>
    ''' Fills one new row by asking COrders for each statistic with the same symbol, backtest flag
    ''' and trade type. Each column name must exist in the schema, and some columns take values from
    ''' differently named methods.
    ''' </summary>
    Private Sub AddStatsRow(ByVal oTable As DataTable, ByVal nOrderType As ZenveLor.enuTradeTypes, ByVal bBackTest As Boolean, ByVal sSymbol As String)

        Dim oRow As DataRow

        oRow = oTable.NewRow()
        With oRow
            .Item("NumberofTrades") = moOrders.NumberofTrades(sSymbol, bBackTest, nOrderType)
            .Item("NumProfitableTrades") = moOrders.ProfitableTrades(sSymbol, bBackTest, nOrderType)
            .Item("AvgHitRate") = moOrders.AverageHitRate(sSymbol, bBackTest, nOrderType)
            .Item("AvgNetProfitSymbol") = moOrders.AverageNetProfitPctSymbol(sSymbol, bBackTest, nOrderType)
            .Item("AvgTradeLength") = moOrders.AverageTradeLength(sSymbol, bBackTest, nOrderType)
            .Item("AvgNetProfitTrade") = moOrders.AverageNetProfitPct(sSymbol, bBackTest, nOrderType)
            .Item("AvgTradeAPR") = moOrders.AverageAPR(sSymbol, bBackTest, nOrderType)
            .Item("LongestTrade") = moOrders.LongestTrade(sSymbol, bBackTest, nOrderType)
            .Item("ShortestTrade") = moOrders.ShortestTrade(sSymbol, bBackTest, nOrderType)
            .Item("TotalTradeLength") = moOrders.TotalTradeLength(sSymbol, bBackTest, nOrderType)
            .Item("PercentInTrade") = moOrders.PercentInTrade(sSymbol, bBackTest, nOrderType)
            .Item("AverageProfit") = moOrders.AverageProfitNotLoss(sSymbol, bBackTest, nOrderType)
            .Item("HighestProfit") = moOrders.HighestProfit(sSymbol, bBackTest, nOrderType)
            .Item("LowestProfit") = moOrders.LowestProfit(sSymbol, bBackTest, nOrderType)
            .Item("ConsecutiveWins") = moOrders.ConsecutiveWins(sSymbol, bBackTest, nOrderType)
            .Item("AverageLoss") = moOrders.AverageLoss(sSymbol, bBackTest, nOrderType)
            .Item("HighestLoss") = moOrders.HighestLoss(sSymbol, bBackTest, nOrderType)
            .Item("LowestLoss") = moOrders.LowestLoss(sSymbol, bBackTest, nOrderType)
            .Item("ConsecutiveLosses") = moOrders.ConsecutiveLosses(sSymbol, bBackTest, nOrderType)
            ' The WorstDrawDown column takes its value from WorstWDD.
            .Item("WorstDrawDown") = moOrders.WorstWDD(sSymbol, bBackTest, nOrderType)
            .Item("LargestUnrealizedGain") = moOrders.LargestUnrealGain(sSymbol, bBackTest, nOrderType)
            .Item("TradingEfficiency") = moOrders.AverageEfficiency(sSymbol, bBackTest, nOrderType)
            .Item("EPR") = moOrders.EPR(sSymbol, bBackTest, nOrderType)
            .Item("LPR") = moOrders.LPR(sSymbol, bBackTest, nOrderType)
            ' The OptimalLeverage column takes its value from OptimalAlpha.
            .Item("OptimalLeverage") = moOrders.OptimalAlpha(sSymbol, bBackTest, nOrderType)
            .Item("EPROptimal") = moOrders.EPROptimal(sSymbol, bBackTest, nOrderType)
            .Item("LPROptimal") = moOrders.LPROptimal(sSymbol, bBackTest, nOrderType)
            ' StandardDeviation and Kurtosis are stored in the table, but AddSFData does not copy
            ' them.
            .Item("StandardDeviation") = moOrders.StandardDeviation(sSymbol, bBackTest, nOrderType)
            .Item("Kurtosis") = moOrders.Kurtosis(sSymbol, bBackTest, nOrderType)

        End With

        ' The row joins the table only after every column is set.
        oTable.Rows.Add(oRow)
    End Sub

    ''' <summary>
    ''' Passes a new, empty case-insensitive list to oSFData, then adds six entries to it. Each
    ''' entry is keyed by a short label such as "BT Longs" and holds a nested list of one table's
    ''' statistics.
    ''' </summary>
    Private Sub SetupSFData(ByVal oSFData As ZenveLor.CSFData)
        Dim colStats As SortedList

        ' Because the comparer is case-insensitive, "bt longs" and "BT Longs" name the same key.
        colStats = New SortedList(New System.Collections.CaseInsensitiveComparer)
        Call oSFData.SetReportData(colStats)

        Call AddSFData(colStats, "BT_Perf_Detail_Longs", "BT Longs")
        Call AddSFData(colStats, "BT_Perf_Detail_Shorts", "BT Short")
        Call AddSFData(colStats, "BT_Perf_Detail_Both", "BT Both")
        Call AddSFData(colStats, "FT_Perf_Detail_Longs", "FT Longs")
        Call AddSFData(colStats, "FT_Perf_Detail_Shorts", "FT Short")
        Call AddSFData(colStats, "FT_Perf_Detail_Both", "FT Both")
    End Sub

    Private Sub AddSFData(ByVal colReport As SortedList, ByVal sTable As String, ByVal sKey As String)
        Dim rRow As DataRow
        Dim tTable As DataTable
        Dim colSFData As SortedList

        colSFData = New SortedList(New System.Collections.CaseInsensitiveComparer)

        ' SortedList.Add throws on a duplicate key. Each label is added once to the new list made
        ' in SetupSFData.
        colReport.Add(sKey, colSFData)

        tTable = moStats.Tables(sTable)
        ' Only row 0 is read, so the table must hold at least one row, and any extra rows are
        ' ignored.
        rRow = tTable.Rows(0)
        With rRow
            ' CInt rounds half to even, for example 2.5 becomes 2. CSng narrows to single
            ' precision, and a DBNull value would throw.
            colSFData.Add("NumberofTrades", CInt(.Item("NumberofTrades")))
            colSFData.Add("NumProfitableTrades", CInt(.Item("NumProfitableTrades")))
            colSFData.Add("AvgHitRate", CSng(.Item("AvgHitRate")))
            colSFData.Add("AvgNetProfitSymbol", CSng(.Item("AvgNetProfitSymbol")))
            colSFData.Add("AvgTradeLength", CSng(.Item("AvgTradeLength")))
            colSFData.Add("AvgNetProfitTrade", CSng(.Item("AvgNetProfitTrade")))
            colSFData.Add("AvgTradeAPR", CSng(.Item("AvgTradeAPR")))
            colSFData.Add("LongestTrade", CInt(.Item("LongestTrade")))
            colSFData.Add("ShortestTrade", CInt(.Item("ShortestTrade")))
            colSFData.Add("TotalTradeLength", CInt(.Item("TotalTradeLength")))
            colSFData.Add("PercentInTrade", CSng(.Item("PercentInTrade")))
            colSFData.Add("AverageProfit", CSng(.Item("AverageProfit")))
            colSFData.Add("HighestProfit", CSng(.Item("HighestProfit")))
            colSFData.Add("LowestProfit", CSng(.Item("LowestProfit")))
            colSFData.Add("ConsecutiveWins", CInt(.Item("ConsecutiveWins")))
            colSFData.Add("AverageLoss", CSng(.Item("AverageLoss")))
            colSFData.Add("HighestLoss", CSng(.Item("HighestLoss")))
            colSFData.Add("LowestLoss", CSng(.Item("LowestLoss")))
            colSFData.Add("ConsecutiveLosses", CInt(.Item("ConsecutiveLosses")))
            colSFData.Add("WorstDrawDown", CSng(.Item("WorstDrawDown")))
            colSFData.Add("LargestUnrealizedGain", CSng(.Item("LargestUnrealizedGain")))
            colSFData.Add("TradingEfficiency", CSng(.Item("TradingEfficiency")))
            colSFData.Add("EPR", CSng(.Item("EPR")))
            colSFData.Add("LPR", CSng(.Item("LPR")))
            colSFData.Add("OptimalLeverage", CSng(.Item("OptimalLeverage")))
            colSFData.Add("EPROptimal", CSng(.Item("EPROptimal")))
            colSFData.Add("LPROptimal", CSng(.Item("LPROptimal")))
        End With
    End Sub

End Class
