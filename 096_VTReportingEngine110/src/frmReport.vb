' Shows a Crystal Reports document in a viewer and lets the user re-sort it by choosing a field
' and a direction. Window state and position are saved per report type in an INI table, so each
' kind of report reopens with its own layout. Initialize must run before the form loads, because
' Load builds the INI section name from the report type that Initialize stores. Both list boxes
' call DoSort, which changes the report's first sort field, refreshes the report and assigns it
' back to the viewer.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Friend Class frmReport
    Inherits ZenveLor.frmBase
    Private INI_DB As String = "OT.otd"
    Private INI_TABLE As String = "INI"
    Private INI_ITEM_WINDOW_STATE As String = "WindowState"
    Private SORT_ASCENDING As Integer = 0
    Private SORT_DESCENDING As Integer = 1

    ''' <summary>
    ''' Built when the form is constructed, from the application folder and the INI database file
    ''' name.
    ''' </summary>
    Private msINI_PATH As String = VelnoMex.modAppUtils.AppPath & "\" & INI_DB
    ''' <summary>
    ''' Set only by Initialize. Load, Closing and DoSort read it, so it must be assigned before the
    ''' form is shown.
    ''' </summary>
    Private mnReportType As ZenveLor.enuReportTypes
    ''' <summary>
    ''' Maps the field names the report uses (keys) to the text shown in lstSortFields (values). The
    ''' list index equals the key index because both follow the SortedList's key order.
    ''' </summary>
    Private mcolSortFields As SortedList

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

#Region " Control Event Handlers "
    ''' <summary>
    ''' Restores the layout saved for this report type. Maximized is the default when nothing has
    ''' been stored yet.
    ''' </summary>
    Private Sub frmReport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oIni As VelnoMex.CIni
        Dim nWindowState As FormWindowState
        Dim sWindowStateSection As String
        Dim sErrorDescription As String = String.Empty

        Try
            oIni = New VelnoMex.CIni(msINI_PATH, INI_TABLE)

            ' For example, a form named frmReport showing enuGARuleSummary uses the section
            ' "frmReport_GARuleSummary".
            sWindowStateSection = Me.Name & "_" & TranslateReportType(mnReportType)

            nWindowState = oIni.LoadData(sWindowStateSection, "WindowState", FormWindowState.Maximized)

            ' Only a Normal state restores the saved bounds. Any other stored value opens the form
            ' maximized.
            If nWindowState = FormWindowState.Normal Then
                oIni.RestoreFormPosition(Me, sWindowStateSection, Me.Location, Me.Size)
                oIni.Dispose()
                Me.WindowState = nWindowState
            Else
                Me.WindowState = FormWindowState.Maximized
            End If

            ' Dispose ini
            oIni.Dispose()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError( _
               ex, _
               Err.Number, _
               Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
               sErrorDescription, _
               True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves this report type's window state and bounds for the next Load.
    ''' </summary>
    Private Sub frmReport_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim oIni As VelnoMex.CIni
        Dim sErrorDescription As String = String.Empty
        Dim sWindowStateSection As String

        Try
            oIni = New VelnoMex.CIni(msINI_PATH, INI_TABLE)

            sWindowStateSection = Me.Name & "_" & TranslateReportType(mnReportType)

            ' Skipping a minimized window keeps minimized bounds from being stored and restored
            ' later.
            If Me.WindowState <> FormWindowState.Minimized Then
                oIni.SaveData(sWindowStateSection, INI_ITEM_WINDOW_STATE, CInt(Me.WindowState))
                oIni.SaveFormPosition(Me, sWindowStateSection)
            End If

            oIni.Dispose()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError( _
               ex, _
               Err.Number, _
               Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
               sErrorDescription, _
               True)
        End Try
    End Sub

    ''' <summary>
    ''' Attached by Initialize only after the starting selections are set, so filling the lists does
    ''' not trigger a sort.
    ''' </summary>
    Private Sub lstSortFields_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sErrorDescription As String = String.Empty

        Try
            DoSort()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError( _
               ex, _
               Err.Number, _
               Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
               sErrorDescription, _
               True)
        End Try

    End Sub

    Private Sub lstDirection_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sErrorDescription As String = String.Empty

        Try
            DoSort()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError( _
               ex, _
               Err.Number, _
               Err.Description, _
               ex.StackTrace & vbCrLf & vbCrLf & _
               "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
               sErrorDescription, _
               True)
        End Try

    End Sub

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Fills the sort list from colSortFields, attaches the report and stores its type. Call it
    ''' before Show so Load reads the right INI section.
    ''' </summary>
    Public Sub Initialize(ByVal nReportType As ZenveLor.enuReportTypes, _
                           ByVal oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, _
                           ByVal sReportTitle As String, _
                            ByVal colSortFields As SortedList)
        Dim sSortField As String

        Me.Text = ZenveLor.modLocalize.TL("Viewing ") & sReportTitle

        mcolSortFields = colSortFields

        ' When no sort fields are given (Nothing or empty), no handlers are attached and the
        ' viewer is docked to fill the form.
        If Not (mcolSortFields Is Nothing) AndAlso mcolSortFields.Count > 0 Then
            For Each sSortField In mcolSortFields.Values
                lstSortFields.Items.Add(sSortField)
            Next
            ' Starts on the first field and direction index 0, which DoSort treats as ascending.
            lstSortFields.SelectedIndex = 0
            lstDirection.SelectedIndex = 0

            AddHandler lstSortFields.SelectedIndexChanged, AddressOf lstSortFields_SelectedIndexChanged

            AddHandler lstDirection.SelectedIndexChanged, AddressOf lstDirection_SelectedIndexChanged
        Else
            crvReport.Dock = DockStyle.Fill
        End If

        mnReportType = nReportType
        Me.crvReport.ReportSource = oReport
        ' Drill-down is turned off only for the strategy performance summary and the strategy
        ' portfolio simulation reports.
        Me.crvReport.EnableDrillDown = ((mnReportType <> ZenveLor.enuReportTypes.enuStrategyPerformanceSummary) And (mnReportType <> ZenveLor.enuReportTypes.enuStrategyPortfolioSimulation))
    End Sub
#End Region

#Region " Private "
    ''' <summary>
    ''' Turns a report type into the text used in INI section names. Unlisted types fall back to
    ''' "UnknownReport".
    ''' </summary>
    Private Shared Function TranslateReportType(ByVal nReportType As ZenveLor.enuReportTypes) As String
        Select Case nReportType
            Case ZenveLor.enuReportTypes.enuGARuleSummary
                Return "GARuleSummary"
            Case ZenveLor.enuReportTypes.enuStrategyPerformanceSummary
                Return "StrategyPerformanceSummary"
            Case ZenveLor.enuReportTypes.enuStrategyPerformanceDetail
                Return "StrategyPerformanceDetail"
            Case ZenveLor.enuReportTypes.enuStrategyPortfolioSimulation
                Return "StrategyPortfolioSimulation"
            Case ZenveLor.enuReportTypes.enuSymbolPerformanceSummary
                Return "SymbolPerformanceSummary"
            Case ZenveLor.enuReportTypes.enuSymbolPerformanceDetail
                Return "SymbolPerformanceDetail"
            Case ZenveLor.enuReportTypes.enuSymbolPortfolioSimulation
                Return "SymbolPortfolioSimulation"
            Case ZenveLor.enuReportTypes.enuSystemsPerformance
                Return "SystemsPerformance"
            Case ZenveLor.enuReportTypes.enuSystemsSummary
                Return "SystemsSummary"
            Case ZenveLor.enuReportTypes.enuVoteLineReport
                Return "VoteLineReport"
            Case ZenveLor.enuReportTypes.enuVoteLineSummary
                Return "VoteLineSummary"
            Case ZenveLor.enuReportTypes.enuPortfolioAccountSummary
                Return "PortfolioAccountSummary"
            Case ZenveLor.enuReportTypes.enuPortfolioOrdersPending
                Return "PortfolioOrdersPending"
            Case ZenveLor.enuReportTypes.enuPortfolioOpenPositions
                Return "PortfolioOpenPositions"
            Case ZenveLor.enuReportTypes.enuPortfolioClosedPositions
                Return "PortfolioClosedPositions"
            Case ZenveLor.enuReportTypes.enuPortfolioTransactionHistory
                Return "PortfolioClosedPositions"
            Case ZenveLor.enuReportTypes.enuPortfolioScheduleD
                Return "PortfolioScheduleD"
            Case ZenveLor.enuReportTypes.enuTradeReport
                Return "Equity Trade Report"
            Case ZenveLor.enuReportTypes.enuTradesStatsReport
                Return "Equity Trades Statistics Report"
            Case ZenveLor.enuReportTypes.enuConsensusReport
                Return "Consensus Report"
            Case ZenveLor.enuReportTypes.enuPatternReport
                Return "Pattern Report"
            Case Else
                Return "UnknownReport"
        End Select
    End Function

    ''' <summary>
    ''' Re-sorts the shown report by the selected field and direction. Nothing happens when no field
    ''' is selected.
    ''' </summary>
    Private Sub DoSort()
        Dim pfs As CrystalDecisions.Shared.ParameterFields
        Dim nDirection As Integer
        Dim oParamField As CrystalDecisions.Shared.ParameterField
        Dim oReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim sSortField As String

        If lstSortFields.SelectedIndex >= 0 Then

            ' Looks up the key by the list index. For example, keys "EntryDate" and "Symbol" put
            ' "Symbol" at index 1.
            sSortField = mcolSortFields.GetKey(lstSortFields.SelectedIndex)
            nDirection = lstDirection.SelectedIndex

            oReport = CType(crvReport.ReportSource, CrystalDecisions.CrystalReports.Engine.ReportDocument)
            'Equity trades are sorted by TradeID when EntryDate is selected in the sort list
            If mnReportType = ZenveLor.enuReportTypes.enuTradeReport AndAlso sSortField = "EntryDate" Then
                sSortField = "TradeID"
            End If
            ' Only the report's first sort field is changed. The name must match a field in the
            ' report's first table.
            oReport.DataDefinition.SortFields(0).Field = oReport.Database.Tables(0).Fields(sSortField)

            ' Index 0 means ascending. Any other index means descending.
            If nDirection = SORT_ASCENDING Then
                oReport.DataDefinition.SortFields(0).SortDirection = CrystalDecisions.[Shared].SortDirection.AscendingOrder
            Else
                oReport.DataDefinition.SortFields(0).SortDirection = CrystalDecisions.[Shared].SortDirection.DescendingOrder
            End If

            ' The parameter collection is read before Refresh, and each parameter's current values
            ' are then set back on the report, so the refreshed report keeps the same parameter
            ' values.
            pfs = oReport.ParameterFields
            oReport.Refresh()
            For Each oParamField In pfs
                oReport.SetParameterValue(oParamField.Name, oParamField.CurrentValues)
            Next
            ' Assigning the document to the viewer again makes it show the new order.
            crvReport.ReportSource = oReport
        End If
    End Sub
#End Region

#Region " Translation "
    ''' <summary>
    ''' Passes the caption and the viewer tooltip through the localization lookup.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL(Me.Text)
        Me.ToolTip1.SetToolTip(Me.crvReport, ZenveLor.modLocalize.TL("Report document."))
    End Sub
#End Region
End Class
