' Keeps two database tables, Simulation_Methods and Simulation_Parameters, in step with the
' simulation methods held in mcolMethods, and builds the equity trades and trade statistics
' reports. LoadSimulationParameters creates or repairs both tables, rewrites them when rows had to
' change, and copies the stored enabled flags and parameter ranges onto each method.
' SaveSimulationParameters expects the parameters DataTable that LoadSimulationParameters handed
' back, writes it, and then re-applies its values to the methods. ViewTradeReport builds the
' combined trade DataSet when none is passed in and hands it to GenerateTradeReport.
' GenerateStatsReport builds its data table through CreateStatTable and FillStatsTable before
' binding it to the report.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Partial Public Class CEquity

#Region "CEquityTradesReport"

#Region "Simulation Parameters Optimization"

    ''' <summary>
    ''' Returns the reconciled parameters table through dtParameters. Stored rows are never patched
    ''' one by one. When anything was added or changed, each table is emptied in the database and
    ''' written again from the in-memory DataTable.
    ''' </summary>
    Private Sub LoadSimulationParameters(ByVal oConn As CADOConnection, ByRef dtParameters As DataTable)
        Dim sSQL As String
        Dim dtMethods As DataTable
        Dim oMethod As CSimulationMethodBase
        Dim nParam As Integer
        Dim oRow As DataRowView
        Dim oView As DataView
        Dim bUpdateDB As Boolean
        Dim bCreateMethods As Boolean

        ' A missing methods table makes both tables start over: any old parameters table is
        ' dropped and recreated with it. bCreateMethods then forces both tables to be written at
        ' the end, even if no row changed.
        If Not oConn.TableExists(SIMULATION_METHODS_TABLE) Then
            Call CreateSimulationMethodsTable(oConn)

            If oConn.TableExists(SIMULATION_PARAMETERS_TABLE) Then
                oConn.ExecuteNonQuery("Drop Table [Simulation_Parameters]")
            End If
            Call CreateParametersTable(oConn)

            bCreateMethods = True
        End If

        Dim bAnyParamOptimized As Boolean

        'Get the Simulation Methods table
        sSQL = "Select * From [Simulation_Methods] ORDER BY [Name] ASC"
        dtMethods = oConn.GetDataTable(sSQL, SIMULATION_METHODS_TABLE)

        ' One view is reused for every method by resetting RowFilter. Name is the table's primary
        ' key, so each filter matches at most one row.
        oView = New DataView(dtMethods, "", "[Name] ASC", DataViewRowState.CurrentRows)

        'Load all methods, see if they exist, if not add them
        For Each oMethod In mcolMethods
            oView.RowFilter = "[Name] = '" & modDBUtils.SQLFixup(oMethod.Name) & "'"   ' re-set the filter
            ' A method with no stored row gets one. Only the method named "% of Equity"
            ' (case-insensitive compare) starts enabled; every other new method starts disabled.
            If oView.Count = 0 Then
                oRow = oView.AddNew
                oRow.BeginEdit()
                oRow("Name") = oMethod.Name
                oRow("Enabled") = CBool(IIf(String.Compare(oMethod.Name, "% of Equity", True) = 0, True, False))
                oRow.EndEdit()
                ' Accepting here leaves no pending Added rows in dtMethods. The database is
                ' updated later in a single delete-and-rewrite pass, guarded by bUpdateDB.
                dtMethods.AcceptChanges()

                bUpdateDB = True       'changes were addes
            End If

            ' After the optional AddNew the filter still matches exactly this method's row, so
            ' oView(0) is either the stored row or the one just added. Its Enabled value becomes
            ' the method's flag.
            oMethod.Enabled = oView(0).Item("Enabled")
        Next oMethod

        oView.Dispose()

        ' The full table is rewritten only when the table was just created or a method row was
        ' added. Otherwise the database is left untouched.
        If bCreateMethods Or bUpdateDB Then
            oConn.ExecuteNonQuery("Delete From [Simulation_Methods]")
            oConn.Update(CADOConnection.CopyAdd(dtMethods), sSQL)
        End If

        'Get the Simulation Parameters table
        sSQL = "SELECT * FROM [Simulation_Parameters] ORDER BY [Name] ASC"
        dtParameters = oConn.GetDataTable(sSQL, SIMULATION_PARAMETERS_TABLE)

        'Load all methods
        oView = New DataView(dtParameters, "", "[Name] ASC, [Parameter] ASC", DataViewRowState.CurrentRows)

        ' bAnyParamOptimized is reset for each method, so one method's flags never carry over into
        ' the next.
        For Each oMethod In mcolMethods
            bAnyParamOptimized = False
            oView.RowFilter = "[Name] = '" & modDBUtils.SQLFixup(oMethod.Name) & "'"   ' re-set the filter

            'This code is to handle cases when method.NumParameters <> parameters saved in database
            If oView.Count <> oMethod.NumParameters Then
                'Remove all previous parameters for this method and re-save new list
                While oView.Count > 0
                    ' Deleting index 0 repeatedly empties the view, because each deleted row drops
                    ' out of it and Count falls until the loop ends. For example, stored rows for
                    ' 2 parameters against a method that now has 3 are all removed. They are
                    ' replaced by 3 rows built from the method's own defaults, so stored ranges
                    ' for that method are lost.
                    oView.Delete(0)
                End While
                For nParam = 0 To oMethod.NumParameters - 1
                    oRow = oView.AddNew
                    oRow.BeginEdit()
                    oRow("Name") = oMethod.Name
                    ' Parameter holds the index, and the view sorts by Name then Parameter. That
                    ' keeps oView(nParam) lined up with parameter nParam in the loop below.
                    oRow("Parameter") = nParam
                    oRow("ParameterName") = oMethod.ParameterName(nParam)
                    oRow("Optimize") = oMethod.ParameterOptimized(nParam)
                    oRow("MinValue") = oMethod.ParameterMinValue(nParam)
                    oRow("MaxValue") = oMethod.ParameterMaxValue(nParam)
                    oRow("Increment") = oMethod.ParameterIncrementValue(nParam)
                    oRow("DefaultValue") = oMethod.ParameterFixedValue(nParam)
                    oRow.EndEdit()
                Next nParam
                ' AcceptChanges also removes the deleted rows from the table for good, so the
                ' later rewrite sees only the new set.
                dtParameters.AcceptChanges()
                bUpdateDB = True       'changes were addes
            End If

            ' After a resync this count equals NumParameters. When no resync was needed it already
            ' matched.
            Dim nParamCountFromDB As Integer = oView.Count
            For nParam = 0 To nParamCountFromDB - 1
                'Handle condition if the IDs of parameters have changed
                If CStr(oView(nParam).Item("ParameterName")) <> oMethod.ParameterName(nParam) Then
                    oView.Item(nParam).BeginEdit()
                    oView.Item(nParam).Item("ParameterName") = oMethod.ParameterName(nParam)
                    oView.Item(nParam).EndEdit()
                    dtParameters.AcceptChanges()
                    bUpdateDB = True       'changes were addes
                End If

                ' Stored values are pushed into the method, so the database, not the method's
                ' built-in defaults, decides the optimization ranges used.
                oMethod.SetParameterOptimized(nParam, oView(nParam).Item("Optimize"))
                oMethod.SetParameterMinValue(nParam, oView(nParam).Item("MinValue"))
                oMethod.SetParameterMaxValue(nParam, oView(nParam).Item("MaxValue"))
                oMethod.SetParameterIncrementValue(nParam, oView(nParam).Item("Increment"))
                oMethod.SetParameterFixedValue(nParam, oView(nParam).Item("DefaultValue"))

                ' OR across all parameters: flags False, True give a method Optimize of True. A
                ' method with zero parameters ends up False.
                bAnyParamOptimized = bAnyParamOptimized Or oMethod.ParameterOptimized(nParam)
            Next nParam
            oMethod.Optimize = bAnyParamOptimized
        Next oMethod

        oView.Dispose()

        If bCreateMethods Or bUpdateDB Then
            ' Every row is deleted before the in-memory table is written back. Stale rows for
            ' methods that no longer exist in mcolMethods are dropped in the same step.
            oConn.ExecuteNonQuery("Delete From [Simulation_Parameters]")
            oConn.Update(CADOConnection.CopyAdd(dtParameters), sSQL)

            ' do this simply to clear out the DATEADDED flags so that the
            ' table is back in a saved state w/ no pending changes. If there
            ' were any pending changes then the caller would be prompted to
            ' save the table if the need arised to re-use the table
            dtParameters = oConn.GetDataTable(sSQL, SIMULATION_PARAMETERS_TABLE)
        End If

    End Sub

    ''' <summary>
    ''' Writes in three steps. Each method's Enabled flag goes out through its own UPDATE. The
    ''' edited parameters table is written through Update. Then the table's values are read back
    ''' onto the methods, so the in-memory settings match what was saved.
    ''' </summary>
    Private Sub SaveSimulationParameters(ByVal oConn As CADOConnection, ByVal dtParameters As DataTable)
        Dim oMethod As CSimulationMethodBase
        Dim nParam As Integer
        Dim oView As DataView
        Dim bAnyParamOptimized As Boolean

        'Save the Simulation Methods table
        For Each oMethod In mcolMethods
            ' CStr on a Boolean yields the text True or False inside the statement. Only existing
            ' rows are updated; a method with no stored row gets none here, since
            ' LoadSimulationParameters is what adds rows.
            oConn.ExecuteNonQuery("Update [Simulation_Methods] Set [Enabled] = " & _
                            CStr(oMethod.Enabled) & " Where [Name] = '" & modDBUtils.SQLFixup(oMethod.Name) & "'")
        Next oMethod

        'Save the Simulation Parameters table
        oConn.Update(dtParameters, "SELECT * FROM [Simulation_Parameters] ORDER BY [Name] ASC")

        'Load all methods
        oView = New DataView(dtParameters, "", "[Name] ASC, [Parameter] ASC", DataViewRowState.CurrentRows)

        For Each oMethod In mcolMethods
            bAnyParamOptimized = False
            oView.RowFilter = "[Name] = '" & modDBUtils.SQLFixup(oMethod.Name) & "'"   ' re-set the filter

            ' Loops over however many rows the filter finds. It relies on the earlier load having
            ' left one row per parameter index, ordered by Parameter.
            For nParam = 0 To oView.Count - 1
                oMethod.SetParameterOptimized(nParam, oView(nParam).Item("Optimize"))
                oMethod.SetParameterMinValue(nParam, oView(nParam).Item("MinValue"))
                oMethod.SetParameterMaxValue(nParam, oView(nParam).Item("MaxValue"))
                oMethod.SetParameterIncrementValue(nParam, oView(nParam).Item("Increment"))
                oMethod.SetParameterFixedValue(nParam, oView(nParam).Item("DefaultValue"))

                bAnyParamOptimized = bAnyParamOptimized Or oMethod.ParameterOptimized(nParam)
            Next nParam
            oMethod.Optimize = bAnyParamOptimized
        Next oMethod

        oView.Dispose()

    End Sub

    ''' <summary>
    ''' Name is the primary key, so each method can have only one row holding its Enabled flag.
    ''' </summary>
    Private Shared Sub CreateSimulationMethodsTable(ByVal oConn As CADOConnection)
        Dim sSQL As String

        sSQL = "CREATE TABLE [Simulation_Methods] " & _
                "([Name]             TEXT(255) NOT NULL, " & _
                "[Enabled]           BIT NOT NULL, " & _
                "Primary Key ([Name]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' The composite key Name plus Parameter allows one row per parameter index of each method. The
    ''' four SINGLE columns hold the range, step and fixed value read back into the methods.
    ''' </summary>
    Private Shared Sub CreateParametersTable(ByVal oConn As CADOConnection)
        Dim sSQL As String

        sSQL = "CREATE TABLE [Simulation_Parameters] " & _
                "([Name]             TEXT(255) NOT NULL, " & _
                "[Parameter]         INT NOT NULL, " & _
                "[ParameterName]     TEXT(255) NOT NULL, " & _
                "[Optimize]          BIT NOT NULL, " & _
                "[MinValue]          SINGLE NOT NULL, " & _
                "[MaxValue]          SINGLE NOT NULL, " & _
                "[Increment]         SINGLE NOT NULL, " & _
                "[DefaultValue]      SINGLE NOT NULL, " & _
                "Primary Key ([Name], [Parameter]))"

        oConn.ExecuteNonQuery(sSQL)

    End Sub

#End Region


    ''' <summary>
    ''' Works through moDBResults rather than a passed connection. It creates a results table keyed
    ''' by Name with two IMAGE columns for binary data, adds an index on Name, and refreshes
    ''' TableDefs so the new table appears in that collection.
    ''' </summary>
    Private Sub CreateSimulationResultsTable()
        Dim sSQL As String

        sSQL = "CREATE TABLE [Simulation_Results] " & _
                 "([Name]         TEXT(255) NOT NULL, " & _
                 " [EquityResult] IMAGE, " & _
                 " [Stats] IMAGE, " & _
                 "Primary Key ([Name]))"
        moDBResults.Execute(sSQL)

        sSQL = "Create Index [Simulation_Results_SEEK] ON [Simulation_Results] ([Name]);"
        moDBResults.Execute(sSQL)
        moDBResults.TableDefs.Refresh()

    End Sub

    ''' <summary>
    ''' dsEquityData is ByRef. When it is Nothing it is built from maoEquityResults by CombineTrades
    ''' and returned to the caller, which can pass it back on later calls to avoid rebuilding it.
    ''' nMethod indexes SimulationMethods, and the method's name is the table name looked up in the
    ''' DataSet.
    ''' </summary>
    Public Sub ViewTradeReport(ByVal nMethod As Integer, ByVal oParameters As CEquityParameters, ByVal bTesting As Boolean, ByRef dsEquityData As DataSet)
        Dim sSource As String = String.Empty
        Dim sTableName As String
        Dim oMethod As CSimulationMethodBase

        Try
            If dsEquityData Is Nothing Then
                dsEquityData = CombineTrades(maoEquityResults)
                If Not dsEquityData Is Nothing Then
                    oMethod = SimulationMethods.Item(nMethod)

                    ' A disabled method produces no report. The message box is suppressed when
                    ' bTesting is set.
                    If oMethod.Enabled Then
                        sTableName = oMethod.Name
                        Call GenerateTradeReport(dsEquityData, sTableName, False, bTesting, oParameters)
                    Else
                        If Not bTesting Then MsgBox(TL("There is equity trades report for this method because it is not enabled."), MsgBoxStyle.Exclamation, TL("Portfolio Simulation"))
                    End If
                Else
                    If Not bTesting Then MsgBox(TL("There is no equity data to export for reports."), MsgBoxStyle.Exclamation, TL("Portfolio Simulation"))
                End If
            Else
                oMethod = SimulationMethods.Item(nMethod)

                If oMethod.Enabled Then
                    sTableName = oMethod.Name
                    Call GenerateTradeReport(dsEquityData, sTableName, False, bTesting, oParameters)
                Else
                    If Not bTesting Then MsgBox(TL("There is no equity trades report for this method because it is not enabled."), MsgBoxStyle.Exclamation, TL("Portfolio Simulation"))
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' dsEquityData must contain a closed-trades table named sTableName and an open-positions table
    ''' named sTableName &amp; OPEN_TABLE. A Nothing or empty sTableName returns without showing
    ''' anything.
    ''' </summary>
    Public Sub GenerateTradeReport(ByVal dsEquityData As DataSet, ByVal sTableName As String, ByVal bPrint As Boolean, ByVal bTesting As Boolean, ByVal oParameters As CEquityParameters)
        Dim sSource As String = String.Empty

        Try
            Dim bOpenPositions As Boolean
            Dim oFields As SortedList
            Dim dsEquityTrade As DataSet
            Dim moForm As frmReport
            Dim moReport As New CReportEquityTrades
            Dim dtEquityTrade As New DataTable
            dsEquityTrade = New DataSet
            Dim dtEquityTradeOpen As New DataTable
            oFields = New SortedList

            If (sTableName Is Nothing) OrElse (sTableName.Length = 0) Then
                Return
            End If

            Dim sTradeSource As String
            Dim sSymbol As String

            ' Symbol and TradeSource follow nTradeSource. enuSymbol gives the chosen symbol with
            ' TradeSource "Symbol". enuPortfolio gives "All Symbols" with the account name. Any
            ' other value gives "All Symbols" with the list name.
            If oParameters.nTradeSource = enuSymbolSource.enuSymbol Then
                sSymbol = oParameters.sSymbol
            Else
                sSymbol = "All Symbols"
            End If

            If oParameters.nTradeSource = enuSymbolSource.enuSymbol Then
                sTradeSource = "Symbol"
            ElseIf oParameters.nTradeSource = enuSymbolSource.enuPortfolio Then
                sTradeSource = oParameters.sAccount
            Else
                sTradeSource = oParameters.sList
            End If

            ' Copies are used because a DataTable can belong to only one DataSet, and renaming the
            ' originals would alter the caller's data. The fixed names Equity_Trades and
            ' Equity_Trades_OpenPositions are what the report is bound to.
            dtEquityTrade = dsEquityData.Tables.Item(sTableName).Copy()
            dtEquityTradeOpen = dsEquityData.Tables.Item(sTableName & OPEN_TABLE).Copy()
            dtEquityTrade.TableName = "Equity_Trades"
            dtEquityTradeOpen.TableName = "Equity_Trades_OpenPositions"

            dsEquityTrade.Tables.Add(dtEquityTrade)
            dsEquityTrade.Tables.Add(dtEquityTradeOpen)

            ' A report is shown when either table has rows. OpenPositions is True only when open
            ' positions exist.
            If (dtEquityTrade.Rows.Count > 0) OrElse (dtEquityTradeOpen.Rows.Count > 0) Then
                If dtEquityTradeOpen.Rows.Count > 0 Then
                    bOpenPositions = True
                Else
                    bOpenPositions = False
                End If
                ' Maps each column name to its display caption. SortedList keeps the entries
                ' ordered by column name, and the map is passed to ShowReport.
                oFields.Add("EntryDate", "Entry Date")
                oFields.Add("EntryPrice", "Entry Price")
                oFields.Add("ExitPrice", "Exit Price")
                oFields.Add("GainLoss", "G\L($)")
                oFields.Add("GainLossPercent", "G\L(%)")
                oFields.Add("Quantity", "Quantity")
                oFields.Add("Symbol", "Symbol")
                CCrystalUtils.SetDataSources(moReport, dsEquityTrade)
                moReport.SetParameterValue("REPORT_TITLE", ACCOUNT_TITLE)
                moReport.SetParameterValue("Strategy_Name", oParameters.sStrategy)
                moReport.SetParameterValue("Profile_Name", oParameters.sProfile)
                moReport.SetParameterValue("Periodicity", CProfile.GetPeriod(oParameters.nPeriodicity, oParameters.nCompression).Description)
                moReport.SetParameterValue("Symbol", sSymbol)
                moReport.SetParameterValue("TradeSource", sTradeSource)
                moReport.SetParameterValue("OpenPositions", bOpenPositions)
                ' In testing mode the report form is shown, maximized, refreshed, then closed and
                ' disposed along with the report. Rendering still runs, but no window is left
                ' open.
                If bTesting Then
                    moForm = CCrystalUtils.ShowReport(moReport, enuReportTypes.enuTradeReport, ACCOUNT_TITLE, oFields, bPrint, False)
                    moForm.WindowState = FormWindowState.Maximized
                    moForm.Refresh()
                    moForm.Close()
                    CType(moForm, System.ComponentModel.Component).Dispose()
                    moReport.Close()
                    CType(moReport, System.ComponentModel.Component).Dispose()
                Else
                    CCrystalUtils.ShowReport(moReport, enuReportTypes.enuTradeReport, ACCOUNT_TITLE, oFields, bPrint, True)
                End If
            Else
                If Not bTesting Then MsgBox(TL("There are no closed or open positions for the " & sTableName & " method."), MsgBoxStyle.Exclamation, TL("Portfolio Simulation"))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Requires a non-Nothing array whose first element has a method name, and reads elements 0
    ''' through 6 unconditionally. Method parameters 1 to 11 match the 11 Method columns built by
    ''' CreateStatTable.
    ''' </summary>
    Public Sub GenerateStatsReport(ByVal aoStats() As CEquityStatistics, ByVal bPrint As Boolean, ByVal bTesting As Boolean, ByVal oParameters As CEquityParameters)
        Dim sSource As String = String.Empty

        Try
            Dim dsStatistics As DataSet
            Dim moForm As frmReport
            Dim moReport As New CReportEquityStatistics
            Dim dtStatistics As New DataTable
            dsStatistics = New DataSet
            Dim sTitle As String
            Dim sSymbol As String
            Dim sTradeSource As String

            If aoStats Is Nothing OrElse aoStats(0).sMethodName Is Nothing Then
                If Not bTesting Then MsgBox("No statistics to display!", MsgBoxStyle.Exclamation, TL("Portfolio Simulation"))
                Return
            Else
                'Equity Trades Statistics Report
                sTitle = "Equity Trades Statistics Report"
                ' Same symbol and trade source rules as the trade report. Periodicity here uses
                ' the DescriptionNiceCaseTL text rather than Description.
                If oParameters.nTradeSource = enuSymbolSource.enuSymbol Then
                    sSymbol = oParameters.sSymbol
                Else
                    sSymbol = "All Symbols"
                End If

                If oParameters.nTradeSource = enuSymbolSource.enuSymbol Then
                    sTradeSource = "Symbol"
                ElseIf oParameters.nTradeSource = enuSymbolSource.enuPortfolio Then
                    sTradeSource = oParameters.sAccount
                Else
                    sTradeSource = oParameters.sList
                End If

                dtStatistics.TableName = "Equity_Statistics"
                CreateStatTable(dtStatistics)
                FillStatsTable(aoStats, dtStatistics)

                dsStatistics.Tables.Add(dtStatistics)

                CCrystalUtils.SetDataSources(moReport, dsStatistics)

                moReport.SetParameterValue("REPORT_TITLE", sTitle)
                moReport.SetParameterValue("Strategy_Name", oParameters.sStrategy)
                moReport.SetParameterValue("Profile_Name", oParameters.sProfile)
                moReport.SetParameterValue("Periodicity", CProfile.GetPeriod(oParameters.nPeriodicity, oParameters.nCompression).DescriptionNiceCaseTL)
                moReport.SetParameterValue("Symbol", sSymbol)
                moReport.SetParameterValue("TradeSource", sTradeSource)
                moReport.SetParameterValue("Method1", (aoStats(0).sMethodName))
                moReport.SetParameterValue("Method2", (aoStats(1).sMethodName))
                moReport.SetParameterValue("Method3", (aoStats(2).sMethodName))
                moReport.SetParameterValue("Method4", (aoStats(3).sMethodName))
                moReport.SetParameterValue("Method5", (aoStats(4).sMethodName))
                moReport.SetParameterValue("Method6", (aoStats(5).sMethodName))
                moReport.SetParameterValue("Method7", (aoStats(6).sMethodName))
                ' Slots 8 to 11 are filled only when the array is long enough. With 9 elements,
                ' Method8 and Method9 get names, and Method10 and Method11 get "None".
                If aoStats.Length > 7 Then moReport.SetParameterValue("Method8", (aoStats(7).sMethodName)) Else moReport.SetParameterValue("Method8", "None")
                If aoStats.Length > 8 Then moReport.SetParameterValue("Method9", (aoStats(8).sMethodName)) Else moReport.SetParameterValue("Method9", "None")
                If aoStats.Length > 9 Then moReport.SetParameterValue("Method10", (aoStats(9).sMethodName)) Else moReport.SetParameterValue("Method10", "None")
                If aoStats.Length > 10 Then moReport.SetParameterValue("Method11", (aoStats(10).sMethodName)) Else moReport.SetParameterValue("Method11", "None")

                If bTesting Then
                    moForm = CCrystalUtils.ShowReport(moReport, enuReportTypes.enuTradesStatsReport, ACCOUNT_TITLE, Nothing, bPrint, False)
                    moForm.WindowState = FormWindowState.Maximized
                    moForm.Refresh()
                    moForm.Close()
                    CType(moForm, System.ComponentModel.Component).Dispose()
                    moReport.Close()
                    CType(moReport, System.ComponentModel.Component).Dispose()
                Else
                    CCrystalUtils.ShowReport(moReport, enuReportTypes.enuTradesStatsReport, ACCOUNT_TITLE, Nothing, bPrint, True)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds Id, StatName, Method1 to Method11 as Double values, then Sign and Type as Int16. Id
    ''' is the primary key, so Rows.Add rejects a second row with the same Id.
    ''' </summary>
    Private Sub CreateStatTable(ByRef oTable As DataTable)
        'create table
        Dim nCol As Integer
        oTable.Columns.Add("Id", GetType(System.Int32))
        oTable.Columns.Add("StatName", GetType(System.String))
        For nCol = 1 To 11
            oTable.Columns.Add("Method" & CStr(nCol), GetType(System.Double))
        Next nCol
        oTable.Columns.Add("Sign", GetType(System.Int16))
        oTable.Columns.Add("Type", GetType(System.Int16))
        oTable.PrimaryKey = New DataColumn() {oTable.Columns("Id")}
    End Sub

    ''' <summary>
    ''' FormList fills aoStatsInfo, the formatted results and nLast. Entries 0 through nLast that
    ''' are Nothing are skipped, so the table can hold fewer rows than nLast + 1. AddToRow fills
    ''' each kept row before it is added.
    ''' </summary>
    Private Sub FillStatsTable(ByVal aoStats() As CEquityStatistics, ByRef oTable As DataTable)
        Dim aoStatsInfo As CStatsInfo()
        Dim oFormattedResults As SortedList() = Nothing
        Dim oStat As DataRow
        Dim iStat As Integer
        Dim nLast As Integer

        aoStatsInfo = Nothing

        Call FormList(aoStats, aoStatsInfo, oFormattedResults, nLast)

        For iStat = 0 To nLast
            If aoStatsInfo(iStat) IsNot Nothing Then
                oStat = oTable.NewRow
                Call AddToRow(oStat, iStat, aoStatsInfo(iStat), oFormattedResults)
                oTable.Rows.Add(oStat)
            End If
        Next iStat
    End Sub

#End Region
End Class
