' A report selection dialog in which the user picks a strategy or symbol report, a strategy, a
' periodicity and compression, and for vote-line reports a symbol, then views or prints it. The
' caller must call Initialize first with the profile path and name, the strategy names, the time
' frames and the analysis settings. Initialize fills the controls, loads symbols from the profile
' database and only then turns on tab handling. The View and Print handlers turn the tab and list
' position into a report id and pass control to one of three Do methods, which read the stored
' fields and hand the work to report objects.
Imports dao
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports ZenveLor.modLocalize


Public Class frmReportSetup
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' The profile database path is appended to this prefix to make the Jet OLE DB connection
    ''' string used in SetupSymbolsList.
    ''' </summary>
    Private Const DB_CONN_STRING As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
    Private Const OT_PROFILE_DB_EXT As String = ".otp"
    Private Const ALL_STRATEGIES_DEF As String = "All Strategies"

    Private Const PRINTER_SETTINGS As Integer = 64  'print font property page Or the printer setup on DlgFont
    'The main reports (non-symbol based) are in the range 20-29
    Private Const REPORT_STRATEGY_BASE As Integer = 20
    ''' <summary>
    ''' Each report id is its tab's base plus the report's position in that tab's list, so these
    ''' offsets must follow the order of the list items.
    ''' </summary>
    Private Const REPORT_STRATEGY_PERFORMANCE_SUMMARY As Integer = REPORT_STRATEGY_BASE + 0
    Private Const REPORT_STRATEGY_PERFORMANCE_DETAILED As Integer = REPORT_STRATEGY_BASE + 1
    'The symbol reports start at 30
    Private Const REPORT_SYMBOL_BASE As Integer = 30
    ''' <summary>
    ''' Symbol ids run 30 to 33: position 0 is the summary, 1 the detail, 2 the short vote line and
    ''' 3 the long vote line.
    ''' </summary>
    Private Const REPORT_SYMBOL_PERFORMANCE_SUMMARY As Integer = REPORT_SYMBOL_BASE + 0
    Private Const REPORT_SYMBOL_PERFORMANCE_DETAILED As Integer = REPORT_SYMBOL_BASE + 1
    Private Const REPORT_SYMBOL_VOTELINE_SHORT As Integer = REPORT_SYMBOL_BASE + 2
    Private Const REPORT_SYMBOL_VOTELINE_LONG As Integer = REPORT_SYMBOL_BASE + 3

    ''' <summary>
    ''' These values are compared directly with tabReportsSelection.SelectedIndex, so they must
    ''' match the order of the tab pages.
    ''' </summary>
    Private Enum enuReportTabs
        enuTabStrategyReport = 0
        enuTabSymbolReport = 1
    End Enum

    Private mcolTimeFrames As SortedList
    ''' <summary>
    ''' Set by Initialize. Until then SetupTabs does nothing, so tab events raised while the form is
    ''' being built are ignored.
    ''' </summary>
    Private mbInitialized As Boolean

    ''' <summary>
    ''' Starts at 0, the first tab, which is where SetupTabs expects to find pnlTimeFrame the first
    ''' time it moves it.
    ''' </summary>
    Private mnPrevTabIndex As Integer   'Store the previous tab index so we can move the TimeFrame frame between tabs
    Private msProfilePath As String
    Private msProfileName As String
    Private masStrategyNames() As String

    Private mtSettings As ZenveLor.TypeAnalyzeSettings

    ''' <summary>
    ''' Closes the dialog. Like every handler here, errors pass through FilterNativeException, which
    ''' fills sMsg with native details before LogError records them.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Const sPROC_NAME As String = "cmdClose_Click"
        Dim sMsg As String = String.Empty

        Try

            'to end current session.
            Call Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the report id from the tab and list positions and runs that report with bPrint True.
    ''' cmdView_Click is the same except that bPrint is False.
    ''' </summary>
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
        Const sPROC_NAME As String = "cmdPrint_Click"
        Dim sMsg As String = String.Empty

        Dim nReportId As Integer
        Dim bPrint As Boolean

        Try

            goMouse.Busy()
            bPrint = True

            ' For example, on the symbol tab with the fourth item selected, the id is 30 + 3 = 33,
            ' the long vote-line report. If no item is selected, SelectedIndex is -1 and the id
            ' becomes 19 or 29, so no case below matches and nothing runs.
            Select Case tabReportsSelection.SelectedIndex
                Case enuReportTabs.enuTabStrategyReport
                    nReportId = REPORT_STRATEGY_BASE + lstProfileReports.SelectedIndex
                Case enuReportTabs.enuTabSymbolReport
                    nReportId = REPORT_SYMBOL_BASE + lstSymbolReports.SelectedIndex
            End Select

            Select Case nReportId
                Case REPORT_STRATEGY_PERFORMANCE_SUMMARY    'Performance Summary report
                    DoPerformanceSummaryReport(bPrint, ZenveLor.enuReportTypes.enuStrategyPerformanceSummary)
                Case REPORT_STRATEGY_PERFORMANCE_DETAILED   'Performance Detail report
                    DoPerformanceDetailedReport(bPrint, ZenveLor.enuReportTypes.enuStrategyPerformanceDetail)
                Case REPORT_SYMBOL_PERFORMANCE_DETAILED
                    DoPerformanceDetailedReport(bPrint, ZenveLor.enuReportTypes.enuSymbolPerformanceDetail)
                Case REPORT_SYMBOL_PERFORMANCE_SUMMARY
                    DoPerformanceSummaryReport(bPrint, ZenveLor.enuReportTypes.enuSymbolPerformanceSummary)
                Case REPORT_SYMBOL_VOTELINE_LONG
                    DoSymbolVoteLineReport(bPrint, ZenveLor.enuReportTypes.enuVoteLineReport)
                Case REPORT_SYMBOL_VOTELINE_SHORT
                    DoSymbolVoteLineReport(bPrint, ZenveLor.enuReportTypes.enuVoteLineSummary)
            End Select
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same dispatch as cmdPrint_Click, but bPrint is False, so each Do method is asked to show the
    ''' report rather than print it.
    ''' </summary>
    Private Sub cmdView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdView.Click
        Const sPROC_NAME As String = "cmdView_Click"
        Dim sMsg As String = String.Empty

        Dim nReportId As Integer
        Dim bPrint As Boolean

        Try

            goMouse.Busy()
            bPrint = False

            Select Case tabReportsSelection.SelectedIndex
                Case enuReportTabs.enuTabStrategyReport
                    nReportId = REPORT_STRATEGY_BASE + lstProfileReports.SelectedIndex
                Case enuReportTabs.enuTabSymbolReport
                    nReportId = REPORT_SYMBOL_BASE + lstSymbolReports.SelectedIndex
            End Select

            Select Case nReportId
                Case REPORT_STRATEGY_PERFORMANCE_SUMMARY    'Performance Summary report
                    DoPerformanceSummaryReport(bPrint, ZenveLor.enuReportTypes.enuStrategyPerformanceSummary)
                Case REPORT_STRATEGY_PERFORMANCE_DETAILED   'Performance Detail report
                    DoPerformanceDetailedReport(bPrint, ZenveLor.enuReportTypes.enuStrategyPerformanceDetail)
                Case REPORT_SYMBOL_PERFORMANCE_DETAILED
                    DoPerformanceDetailedReport(bPrint, ZenveLor.enuReportTypes.enuSymbolPerformanceDetail)
                Case REPORT_SYMBOL_PERFORMANCE_SUMMARY
                    DoPerformanceSummaryReport(bPrint, ZenveLor.enuReportTypes.enuSymbolPerformanceSummary)  'Performance Summary report
                Case REPORT_SYMBOL_VOTELINE_LONG
                    DoSymbolVoteLineReport(bPrint, ZenveLor.enuReportTypes.enuVoteLineReport)
                Case REPORT_SYMBOL_VOTELINE_SHORT
                    DoSymbolVoteLineReport(bPrint, ZenveLor.enuReportTypes.enuVoteLineSummary) 'vote line summary report
            End Select
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the print setup dialog with this form as its owner.
    ''' </summary>
    Private Sub cmdPrintSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintSetup.Click
        Const sPROC_NAME As String = "cmdPrintSetup_Click"
        Dim sMsg As String = String.Empty

        Try

            dlgPrintSetup.ShowDialog(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on every tab change: it selects the first report of the new tab and moves the
    ''' time-frame panel onto it.
    ''' </summary>
    Private Sub tabReportsSelection_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabReportsSelection.SelectedIndexChanged
        Const sPROC_NAME As String = "tabReportsSelection_SelectedIndexChanged"
        Dim sMsg As String = String.Empty

        Try

            SetupTabs()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub
    ''' <summary>
    ''' Any selection on the strategy tab enables both Print and View.
    ''' </summary>
    Private Sub lstProfileReports_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstProfileReports.SelectedIndexChanged
        Const sPROC_NAME As String = "lstProfileReports_SelectedIndexChanged"
        Dim sMsg As String = String.Empty

        Try

            cmdPrint.Enabled = True
            cmdView.Enabled = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub
    ''' <summary>
    ''' Enables both buttons first, then narrows them by report type. The symbol performance reports
    ''' hide the symbol picker and disable Print, so they can only be viewed. The vote-line reports
    ''' show the picker and keep Print enabled.
    ''' </summary>
    Private Sub lstSymbolReports_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSymbolReports.SelectedIndexChanged
        Const sPROC_NAME As String = "lstSymbolReports_SelectedIndexChanged"
        Dim sMsg As String = String.Empty

        Try

            cmdPrint.Enabled = True
            cmdView.Enabled = True

            Select Case REPORT_SYMBOL_BASE + lstSymbolReports.SelectedIndex
                Case REPORT_SYMBOL_PERFORMANCE_DETAILED, REPORT_SYMBOL_PERFORMANCE_SUMMARY
                    lblSymbols.Visible = False
                    lstSymbols.Visible = False
                    cmdPrint.Enabled = False
                Case REPORT_SYMBOL_VOTELINE_LONG, REPORT_SYMBOL_VOTELINE_SHORT
                    lblSymbols.Visible = True
                    lstSymbols.Visible = True
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Must be called before the form is used. asStrategyNames needs at least one entry, because
    ''' the first name is both selected in cmbStrategy and used to load the symbol list.
    ''' </summary>
    Public Sub Initialize(ByVal sProfilePath As String, ByVal sProfileName As String, ByVal asStrategyNames() As String, _
                          ByVal colTimeFrames As SortedList, _
                          ByRef tSettings As TypeAnalyzeSettings)
        Const sPROC_NAME As String = "Initialize"
        Dim sMsg As String = String.Empty

        Try

            goMouse.Busy()

            'Set control properties
            'Populate List boxes
            masStrategyNames = asStrategyNames

            'copy settings
            mtSettings = tSettings

            'Show all periodicities
            ctlCmbPC.ShowAll = True

            'Fill up strategy names
            For vLoopCntr As Integer = 0 To asStrategyNames.Length - 1
                ' Strategies are added in array order, so combo position matches array index, and
                ' the first one is selected below.
                cmbStrategy.Items.Add(asStrategyNames(vLoopCntr))
            Next
            cmbStrategy.SelectedIndex = 0

            msProfilePath = sProfilePath
            msProfileName = sProfileName

            mcolTimeFrames = colTimeFrames

            ' The time frames go to the periodicity control. Init is then given the invalid
            ' periodicity and -1.
            ctlCmbPC.AddALLPCs(colTimeFrames)
            ctlCmbPC.Init(ZenveLor.enuPeriodicity.enuPeriodInvalid, -1)

            ' The symbol list is built once, here, for the first strategy only.
            SetupSymbolsList(masStrategyNames(0))
            ' Set before SetupTabs, whose guard would otherwise make that call do nothing.
            mbInitialized = True
            ' The open tab's first report is selected, as a change of tab selects it.
            SetupTabs()

            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Setting SelectedIndex to 0 raises that list's SelectedIndexChanged handler, which sets the
    ''' buttons. On the symbol tab, position 0 is the symbol summary, so that handler already
    ''' disables Print and hides the symbol picker, and the line below agrees with it.
    ''' </summary>
    Private Sub SetupTabs()

        If mbInitialized Then
            Select Case tabReportsSelection.SelectedIndex
                Case 0
                    lstProfileReports.SelectedIndex = 0
                    cmdPrint.Enabled = True
                Case 1
                    lstSymbolReports.SelectedIndex = 0
                    cmdPrint.Enabled = False
            End Select

            ' pnlTimeFrame can belong to only one tab page at a time. It is removed from the page
            ' recorded in mnPrevTabIndex and added to the page now selected, then the index is
            ' updated so the next move starts from the right page.
            tabReportsSelection.TabPages(mnPrevTabIndex).Controls.Remove(pnlTimeFrame)
            tabReportsSelection.TabPages(tabReportsSelection.SelectedIndex).Controls.Add(pnlTimeFrame)

            mnPrevTabIndex = tabReportsSelection.SelectedIndex
        End If

    End Sub

    ''' <summary>
    ''' Picks the results database, initializes a CPerformanceSummary with the profile, all strategy
    ''' names, the selected strategy, the periodicity and compression, and the stored settings, then
    ''' generates the report. If Initialize returns False, a message box is shown instead.
    ''' </summary>
    Private Sub DoPerformanceSummaryReport(ByVal bPrint As Boolean, ByVal nReportType As ZenveLor.enuReportTypes)
        Dim oPerformanceReports As CPerformanceSummary
        Dim bRetval As Boolean
        Dim sError As String
        Dim Database As Database

        ' IIf is a function, so both goDBResultsDSS() and goDBResults() are called before
        ' FLUsesDSSView chooses which database to use.
        Database = IIf(goProfile.FLUsesDSSView, goDBResultsDSS(), goDBResults())
        oPerformanceReports = New CPerformanceSummary(Database)
        bRetval = oPerformanceReports.Initialize(msProfileName, masStrategyNames, cmbStrategy.Text, ctlCmbPC.Periodicity, ctlCmbPC.Compression, mtSettings)
        If (bRetval) Then
            oPerformanceReports.GenerateReport(bPrint, nReportType)
        Else
            ' The strategy summary covers every enabled strategy, so its message speaks of all of
            ' them. The symbol summary speaks of the selected strategy only.
            If (nReportType = ZenveLor.enuReportTypes.enuStrategyPerformanceSummary) Then
                sError = TL("There are no orders for all enabled strategies, please run the To Do List.")
            Else
                sError = TL("There are no orders for current selected strategy, please run the To Do List.")
            End If

            Call MsgBox(sError, MsgBoxStyle.Information, TL("No Orders Found!"))
        End If
    End Sub

    ''' <summary>
    ''' Works like the summary report, but CPerformanceDetail gets only the selected strategy rather
    ''' than the whole name list. It has a single no-orders message.
    ''' </summary>
    Private Sub DoPerformanceDetailedReport(ByVal bPrint As Boolean, ByVal nReportType As ZenveLor.enuReportTypes)
        Dim oDetailReport As CPerformanceDetail
        Dim bRetval As Boolean
        Dim Database As Database

        Database = IIf(goProfile.FLUsesDSSView, goDBResultsDSS(), goDBResults())
        oDetailReport = New CPerformanceDetail(Database)
        bRetval = oDetailReport.Initialize(msProfileName, cmbStrategy.Text, ctlCmbPC.Periodicity, ctlCmbPC.Compression, mtSettings)
        If (bRetval) Then
            oDetailReport.GenerateReport(bPrint, nReportType)
        Else
            Call MsgBox(TL("There are no orders for current selected strategy, please run the To Do List."), MsgBoxStyle.Information, TL("No Orders Found!"))
        End If

        ' Reached on both the success and no-orders paths, so the detail object is disposed in
        ' either case.
        oDetailReport.Dispose()

    End Sub

    ''' <summary>
    ''' Needs a symbol selected in lstSymbols. Periodicity and compression are read from ctlCmbPC at
    ''' the time of the call.
    ''' </summary>
    Private Sub DoSymbolVoteLineReport(ByVal bPrint As Boolean, ByVal nReportType As ZenveLor.enuReportTypes)
        Dim nCompression As Short
        Dim nPeriodicity As ZenveLor.enuPeriodicity
        Dim oVTLineReport As CVoteline
        Dim sError As String
        Dim sMsgTitle As String
        Dim sSymbol As String

        oVTLineReport = New CVoteline

        ' No selection has two causes. If the list is empty, the strategy's focus-list table was
        ' missing or empty, so the user is told to run the To Do List. If the list has items, the
        ' user just has to pick one. Either way the method returns before any report work.
        If (lstSymbols.SelectedIndex < 0) Then
            If (lstSymbols.Items.Count = 0) Then
                sError = TL("There are no orders for current selected strategy, please run the To Do List.")
                sMsgTitle = TL("No Orders Found!")
            Else
                sError = TL("Please select a symbol to run the report on.")
                sMsgTitle = TL("No symbol selected.")
            End If

            Call MsgBox(sError, MsgBoxStyle.OkOnly, sMsgTitle)
            Exit Sub
        End If

        sSymbol = CStr(lstSymbols.Items.Item(lstSymbols.SelectedIndex))
        nPeriodicity = ctlCmbPC.Periodicity()
        nCompression = ctlCmbPC.Compression()

        ' The reporting engine library is given the symbol, report type, periodicity and
        ' compression before the CVoteline object's GenerateReport runs. GenerateReport receives
        ' only the type and the print flag.
        goReportingEngineLib.GenerateVoteLineReportDB(sSymbol, nReportType, nPeriodicity, nCompression)
        oVTLineReport.GenerateReport(nReportType, bPrint)
    End Sub

    ''' <summary>
    ''' Fills lstSymbols with the distinct symbols from the strategy's focus-list table in the
    ''' profile database, sorted ascending.
    ''' </summary>
    Private Sub SetupSymbolsList(ByVal sStrategyName As String)

        Dim CADOConn As New VelnoMex.CADOConnection
        Dim exec As OleDb.OleDbDataReader
        Dim sStratGroupName As String
        Dim sSelect As String

        ' For example, a strategy named Trend, if SQLFixup leaves it unchanged, gives the table
        ' FocusList_Trend.
        sStratGroupName = "FocusList_" & modDBUtils.SQLFixup(sStrategyName) & ""

        sSelect = "Select Distinct [Symbol] From [" & sStratGroupName & "] Order By [Symbol] Asc;"

        CADOConn.Open(DB_CONN_STRING & msProfilePath)

        ' If the table is missing, no query runs and the list stays empty. The empty list is then
        ' disabled below, which leads DoSymbolVoteLineReport to show its no-orders message.
        If CADOConn.TableExists(sStratGroupName) Then

            exec = CADOConn.GetDataReader(sSelect)

            While exec.Read
                ' Items are appended to whatever is already in the list. The list is not cleared
                ' first.
                Me.lstSymbols.Items.Add(exec.Item("Symbol"))
            End While
        End If

        CADOConn.Close()

        ' The list is enabled only when it has symbols, and the first one is preselected so a
        ' vote-line report can run without the user picking one.
        lstSymbols.Enabled = (lstSymbols.Items.Count > 0)
        If (lstSymbols.Enabled) Then
            lstSymbols.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Sizes the periodicity control from its label, lblctlCmbPC.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        Me.ctlCmbPC.SetControlSize(lblctlCmbPC)
    End Sub

    ''' <summary>
    ''' Every caption and tooltip passes through TL. In the button texts, the character after &amp;
    ''' becomes the access key.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Report Selection")
        cmdPrint.Text = TL("&Print")
        cmdView.Text = TL("&View")
        cmdPrintSetup.Text = TL("Print &Setup")
        cmdClose.Text = TL("&Close")

        ToolTip1.SetToolTip(cmdView, TL("View a report for the current selection."))
        ToolTip1.SetToolTip(cmdPrint, TL("Print a report for the current selection."))
        ToolTip1.SetToolTip(cmdPrintSetup, TL("Modify printer settings."))
        ToolTip1.SetToolTip(cmdClose, TL("Cancel current report selection."))
    End Sub

End Class
