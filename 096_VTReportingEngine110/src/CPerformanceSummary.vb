'****************************************************************************************
'Performance Summary Report Generator
'****************************************************************************************

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource

Imports VTReportingEngine110.CCrystalUtils
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports dao

''' <summary>
''' Exposed to COM with a fixed class and interface identifier, so changing either GUID breaks
''' clients already bound to them. Callers construct it with a results database, call Initialize,
''' and only then call GenerateReport, because the stats dataset is created at the end of a
''' successful Initialize.
''' </summary>
<Microsoft.VisualBasic.ComClass("9A3FE669-B8F4-4146-9DC3-6CC30DB03536", "8FD26636-EA61-4FA6-A94E-3B0AEDD673D7")> _
Public Class CPerformanceSummary

    ''' <summary>
    ''' Schema file loaded into the stats dataset. It must define the Perf_Summ tables and the BT/FT
    ''' columns that SetupSummaryRow writes, or filling the rows fails on a missing table or column.
    ''' </summary>
    Private Const STATS_DS_SCHEMA_NAME As String = "Performance_Summary.xsd"
    Private Const STATS_DS_NAME As String = "Performance_Summary"
    ''' <summary>
    ''' Used as the default title parameter and as the title handed to ShowReport.
    ''' </summary>
    Private Const REPORT_TITLE As String = "Performance Summary Report"

    '==========================================================
    '***DATABASES, DATASETS
    '==========================================================
    Private moDBResults As Database

    '==========================================================
    '***OTHER CLASS LEVEL
    '==========================================================
    Private msProfileName As String
    ''' <summary>
    ''' Holds the caller's array itself, not a copy, so later changes to the caller's elements show
    ''' up in the next report.
    ''' </summary>
    Private masStrategyNames() As String
    ''' <summary>
    ''' Label for the best-strategy rows. Initialize replaces an empty name with "All Strategies",
    ''' and the AVG tables are then built from the same "All Strategies" orders as the first rows.
    ''' </summary>
    Private msBestStrategy As String
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Int16

    ''' <summary>
    ''' Stored by Initialize and passed to every COrders.Initialize call in this class.
    ''' </summary>
    Private mtSettings As TypeAnalyzeSettings

    ''' <summary>
    ''' Stays Nothing until Initialize succeeds. GenerateReport checks for it, while GetSymbolReport
    ''' assumes it is already set.
    ''' </summary>
    Private moStats As DataSet

    Public Sub New(ByVal oDBResults As Database)
        MyBase.New()
        SetResultsDatabase(oDBResults)
    End Sub

    ''' <summary>
    ''' Only swaps the database reference. Orders already loaded are untouched, and the next COrders
    ''' created here uses the new database.
    ''' </summary>
    Public Sub SetResultsDatabase(ByVal oDBResults As Database)
        Const sPROC As String = "SetResultsDatabase"
        Dim sHandlerMsg As String = String.Empty

        Try

            moDBResults = oDBResults

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when strategies were given, at least one has orders, and the dataset
    ''' schema loaded. A False return, or a caught exception that leaves the default False, means no
    ''' new dataset is built, although one from an earlier successful call stays in place.
    ''' </summary>
    Public Function Initialize(ByVal sProfileName As String, _
                                          ByRef asStrategyNames() As String, _
                                          ByVal sBestStrategy As String, _
                                          ByVal nPeriodicity As enuPeriodicity, _
                                          ByVal nCompression As Int16, _
                                          ByRef tSettings As TypeAnalyzeSettings) As Boolean

        Const sPROC As String = "Initialize"
        Dim sHandlerMsg As String = String.Empty

        Try

            'Persist the inputs
            msProfileName = sProfileName
            masStrategyNames = asStrategyNames

            ' sBestStrategy must not be Nothing, since its Length is read directly.
            If sBestStrategy.Length > 0 Then
                msBestStrategy = sBestStrategy
            Else
                msBestStrategy = "All Strategies"
            End If
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression

            ' Settings are stored before the strategy check, so they are kept even when Initialize
            ' returns False.
            mtSettings = tSettings

            'Error out if we do not have any strategies
            If masStrategyNames Is Nothing OrElse masStrategyNames.Length <= 0 Then
                Initialize = False
                Exit Function
            End If

            'Verify that we have data in the strategy summary table
            Dim oTempOrders As COrders = New COrders(moDBResults)
            Dim bOrdersAvailable As Boolean = True
            Dim nPos As Integer

            For nPos = 0 To masStrategyNames.Length - 1
                ' The active list is read from the profile settings again for each strategy.
                oTempOrders.Initialize(masStrategyNames(nPos), mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
                oTempOrders.LoadOrders(mnPeriodicity, mnCompression)
                ' The flag stays True only while every strategy checked has no orders on either
                ' side. With strategy A at 0 orders and strategy B at 5, it ends False and
                ' Initialize continues.
                bOrdersAvailable = bOrdersAvailable And oTempOrders.NumOrders(enuTradeTypes.enuBoth) <= 0
            Next nPos
            oTempOrders.Dispose()

            ' True here means no strategy had a single order, so there is nothing to report.
            If bOrdersAvailable = True Then
                Initialize = False
                Exit Function
            End If

            'Setup the stats dataset
            moStats = New DataSet(STATS_DS_NAME)
            ' Rebuilt on every successful Initialize, discarding any rows from an earlier report.
            SetFromXMLSchema(moStats, STATS_DS_SCHEMA_NAME)

            Initialize = True

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Function

    Public Sub GenerateReport( _
            ByVal bPrint As Boolean, _
            ByVal nReportType As enuReportTypes)

        Const sPROC As String = "GenerateReport"
        Dim sHandlerMsg As String = String.Empty

        Try

            ' Without a successful Initialize there is no dataset to fill, so the call returns
            ' without doing anything.
            If moStats Is Nothing Then Exit Sub
            ' Every report type other than the strategy summary opens the symbol dialog; bPrint is
            ' used only on the strategy path.
            If nReportType = enuReportTypes.enuStrategyPerformanceSummary Then
                Call GenerateStrategySummary(bPrint)
            Else
                Call GenerateSymbolSummary()
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the shared dataset for one symbol and returns the report with its parameters set,
    ''' without showing it. Each call clears whatever the last report build left in the tables.
    ''' </summary>
    Friend Function GetSymbolReport(ByVal sSymbol As String) As CReportPerformanceSummary

        Dim oReport As New CReportPerformanceSummary()
        Dim oTable As DataTable

        'Clear each of the tables
        For Each oTable In moStats.Tables
            ' Clearing first keeps rows from an earlier report out of this one, since the dataset
            ' is reused across calls.
            oTable.Rows.Clear()
        Next oTable

        'Generate the new report data
        Call SetupSymbolSummary(sSymbol)

        'Set the datasource and display the specified report
        Call SetDataSources(oReport, moStats)

        oReport.SetParameterValue("REPORT_TITLE", REPORT_TITLE)
        oReport.SetParameterValue("PROFILE_NAME", msProfileName)
        ' The period text comes from CProfile for the stored periodicity and compression.
        oReport.SetParameterValue("PERIODICITY", CStr( _
            CProfile.GetPeriod(mnPeriodicity, mnCompression).DescriptionNiceCaseTL))
        oReport.SetParameterValue("STRATEGY_NAME", msBestStrategy)
        oReport.SetParameterValue("SYMBOL", sSymbol)
        oReport.SetParameterValue("REPORT_ON", "Symbol-Strategy")

        Return oReport

    End Function

    ''' <summary>
    ''' Fills the tables across all symbols and passes the report and bPrint to ShowReport.
    ''' </summary>
    Private Sub GenerateStrategySummary(ByVal bPrint As Boolean)

        '***Generate this report
        Dim oReport As New CReportPerformanceSummary()
        Dim oTable As DataTable

        'Clear each of the tables
        For Each oTable In moStats.Tables
            oTable.Rows.Clear()
        Next oTable

        '***Generate the report
        Call SetupStrategySummary()

        '***Display the report
        Call SetDataSources(oReport, moStats)

        ' Only the title parameter reflects the DSS setting; the title passed to ShowReport below
        ' is always the plain constant.
        If mtSettings.bDSSEnabled Then
            oReport.SetParameterValue("REPORT_TITLE", "Performance Summary Report (DSS)")
        Else
            oReport.SetParameterValue("REPORT_TITLE", REPORT_TITLE)
        End If

        oReport.SetParameterValue("PROFILE_NAME", msProfileName)
        oReport.SetParameterValue("PERIODICITY", CStr( _
            CProfile.GetPeriod(mnPeriodicity, mnCompression).DescriptionNiceCaseTL))
        oReport.SetParameterValue("STRATEGY_NAME", msBestStrategy)
        oReport.SetParameterValue("SYMBOL", "ALL SYMBOLS")
        oReport.SetParameterValue("REPORT_ON", "Strategy")

        Call ShowReport(oReport, enuReportTypes.enuStrategyPerformanceSummary, REPORT_TITLE, Nothing, bPrint, True)

    End Sub

    Private Sub GenerateSymbolSummary()

        ' The symbol list comes from the "All Strategies" orders for the stored period.
        Dim oSymbolReport As New frmSymbolReport
        Dim oOrders As New COrders(moDBResults)
        oOrders.Initialize("All Strategies", mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
        Dim asSymbols() As String = oOrders.GetSymbols(mnPeriodicity, mnCompression)
        oOrders.Dispose()

        ' The dialog receives this instance along with the symbols. ShowDialog blocks until the
        ' dialog closes, and the dialog is disposed after that.
        oSymbolReport.Initialize(Me, asSymbols)
        oSymbolReport.ShowDialog()
        oSymbolReport.Dispose()

    End Sub

    ''' <summary>
    ''' Row order in each table is fixed: the "All Strategies" row comes first, then one row per
    ''' strategy in array order, and the best strategy goes only to the AVG tables. With two
    ''' strategies, Perf_Summ_Both gets three rows and Perf_Summ_AVG_Both gets one.
    ''' </summary>
    Private Sub SetupStrategySummary()

        'Setup the base strategy orders
        Dim oOrders As COrders = New COrders(moDBResults)
        oOrders.Initialize("All Strategies", mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
        ' Orders must be reloaded after each Initialize, because the figures below read what
        ' LoadOrders left in the object.
        oOrders.LoadOrders(mnPeriodicity, mnCompression)

        'Setup both sides
        Call SetupSummaryData(moStats.Tables("Perf_Summ_Both"), oOrders, enuTradeTypes.enuBoth, "All Strategies")
        Call SetupSummaryData(moStats.Tables("Perf_Summ_Longs"), oOrders, enuTradeTypes.enuLongs, "All Strategies")
        Call SetupSummaryData(moStats.Tables("Perf_Summ_Shorts"), oOrders, enuTradeTypes.enuShorts, "All Strategies")

        'Setup each of the individual strategies 
        Dim nPos As Integer
        Dim sStrategy As String
        For nPos = 0 To masStrategyNames.Length - 1
            sStrategy = masStrategyNames(nPos)
            oOrders.Initialize(sStrategy, mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
            oOrders.LoadOrders(mnPeriodicity, mnCompression)
            Call SetupSummaryData(moStats.Tables("Perf_Summ_Both"), oOrders, enuTradeTypes.enuBoth, sStrategy)
            Call SetupSummaryData(moStats.Tables("Perf_Summ_Longs"), oOrders, enuTradeTypes.enuLongs, sStrategy)
            Call SetupSummaryData(moStats.Tables("Perf_Summ_Shorts"), oOrders, enuTradeTypes.enuShorts, sStrategy)
        Next nPos

        'Setup performance of the best strategy
        oOrders.Initialize(msBestStrategy, mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
        oOrders.LoadOrders(mnPeriodicity, mnCompression)

        'Setup both sides
        Call SetupSummaryData(moStats.Tables("Perf_Summ_AVG_Both"), oOrders, enuTradeTypes.enuBoth, msBestStrategy)
        Call SetupSummaryData(moStats.Tables("Perf_Summ_AVG_Longs"), oOrders, enuTradeTypes.enuLongs, msBestStrategy)
        Call SetupSummaryData(moStats.Tables("Perf_Summ_AVG_Shorts"), oOrders, enuTradeTypes.enuShorts, msBestStrategy)

        ' Disposed once at the end, after every table is filled.
        oOrders.Dispose()

    End Sub

    ''' <summary>
    ''' Same layout as SetupStrategySummary, but every row is limited to sSymbol and labelled with
    ''' it.
    ''' </summary>
    Private Sub SetupSymbolSummary(ByVal sSymbol As String)

        'Setup the base strategy orders
        Dim oOrders As COrders = New COrders(moDBResults)
        oOrders.Initialize("All Strategies", mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
        oOrders.LoadOrders(mnPeriodicity, mnCompression)

        'Setup both sides
        Call SetupSummaryData(moStats.Tables("Perf_Summ_Both"), oOrders, enuTradeTypes.enuBoth, "All Strategies", sSymbol, True)
        Call SetupSummaryData(moStats.Tables("Perf_Summ_Longs"), oOrders, enuTradeTypes.enuLongs, "All Strategies", sSymbol, True)
        Call SetupSummaryData(moStats.Tables("Perf_Summ_Shorts"), oOrders, enuTradeTypes.enuShorts, "All Strategies", sSymbol, True)

        'Setup each of the individual strategies 
        Dim nPos As Integer
        Dim sStrategy As String
        For nPos = 0 To masStrategyNames.Length - 1
            sStrategy = masStrategyNames(nPos)
            oOrders.Initialize(sStrategy, mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
            oOrders.LoadOrders(mnPeriodicity, mnCompression)
            Call SetupSummaryData(moStats.Tables("Perf_Summ_Both"), oOrders, enuTradeTypes.enuBoth, sStrategy, sSymbol, True)
            Call SetupSummaryData(moStats.Tables("Perf_Summ_Longs"), oOrders, enuTradeTypes.enuLongs, sStrategy, sSymbol, True)
            Call SetupSummaryData(moStats.Tables("Perf_Summ_Shorts"), oOrders, enuTradeTypes.enuShorts, sStrategy, sSymbol, True)
        Next nPos

        'Setup performance of the best strategy
        oOrders.Initialize(msBestStrategy, mtSettings, goProfileIni.LoadData("OmniScans", "ActiveList", String.Empty))
        oOrders.LoadOrders(mnPeriodicity, mnCompression)

        'Setup both sides
        Call SetupSummaryData(moStats.Tables("Perf_Summ_AVG_Both"), oOrders, enuTradeTypes.enuBoth, msBestStrategy, sSymbol, True)
        Call SetupSummaryData(moStats.Tables("Perf_Summ_AVG_Longs"), oOrders, enuTradeTypes.enuLongs, msBestStrategy, sSymbol, True)
        Call SetupSummaryData(moStats.Tables("Perf_Summ_AVG_Shorts"), oOrders, enuTradeTypes.enuShorts, msBestStrategy, sSymbol, True)

        oOrders.Dispose()

    End Sub

    ''' <summary>
    ''' Adds exactly one row per call, so the order of the caller's calls becomes the row order in
    ''' the table.
    ''' </summary>
    Private Sub SetupSummaryData( _
                ByVal oTable As DataTable, _
                ByVal oOrders As COrders, _
                ByVal nOrderType As enuTradeTypes, _
                ByVal sStrategy As String, _
                Optional ByVal sSymbol As String = "", _
                Optional ByVal bSymbolBased As Boolean = False)

        Dim oNewRow As DataRow
        Dim sItem As String

        ' With symbol "ABC" and strategy "Trend", the symbol-based label is "ABC-Trend"; otherwise
        ' it is just "Trend".
        If bSymbolBased = True Then

            'Setup a new row for the current item
            sItem = sSymbol & "-" & sStrategy

        Else

            'Setup a new row for the current item
            sItem = sStrategy

        End If

        'Create a new row for the table
        oNewRow = oTable.NewRow()

        oNewRow("Item") = sItem

        ' sSymbol is forwarded even in strategy mode, where it holds the parameter's default
        ' value.
        Call SetupSummaryRow(oNewRow, oOrders, nOrderType, sSymbol)

        'Add the new row to the table
        oTable.Rows.Add(oNewRow)

    End Sub

    ''' <summary>
    ''' Fills twelve columns: the same six measures are computed once for back-test orders (second
    ''' argument True, BT columns) and once for forward-test orders (False, FT columns), all limited
    ''' to nOrderType.
    ''' </summary>
    Private Sub SetupSummaryRow( _
                    ByVal oRow As DataRow, _
                    ByVal oOrders As COrders, _
                    ByVal nOrderType As enuTradeTypes, _
                    ByVal sSymbol As String)

        With oRow
            'Back test trades
            .Item("BTTotalTrades") = oOrders.NumberofTrades(sSymbol, True, nOrderType)
            .Item("BTProfitableTrades") = oOrders.ProfitableTrades(sSymbol, True, nOrderType)
            .Item("BTAvgHitRate") = oOrders.AverageHitRate(sSymbol, True, nOrderType)
            .Item("BTAvgNetProfitSymbol") = oOrders.AverageNetProfitPctSymbol(sSymbol, True, nOrderType)
            .Item("BTAvgNetProfitTrade") = oOrders.AverageNetProfitPct(sSymbol, True, nOrderType)
            .Item("BTAvgTradeLength") = oOrders.AverageTradeLength(sSymbol, True, nOrderType)

            'Forward test
            .Item("FTTotalTrades") = oOrders.NumberofTrades(sSymbol, False, nOrderType)
            .Item("FTProfitableTrades") = oOrders.ProfitableTrades(sSymbol, False, nOrderType)
            .Item("FTAvgHitRate") = oOrders.AverageHitRate(sSymbol, False, nOrderType)
            .Item("FTAvgNetProfitSymbol") = oOrders.AverageNetProfitPctSymbol(sSymbol, False, nOrderType)
            .Item("FTAvgNetProfitTrade") = oOrders.AverageNetProfitPct(sSymbol, False, nOrderType)
            .Item("FTAvgTradeLength") = oOrders.AverageTradeLength(sSymbol, False, nOrderType)
        End With

    End Sub

End Class
