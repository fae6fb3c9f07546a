' Shows a Crystal report viewer beside a list of symbols and displays the report for whichever
' symbol is selected. A caller first runs one of the Initialize overloads, which stores a report
' source object, records the report type and binds the symbol list. Each later selection change
' then asks the stored object for that symbol's report, choosing the object by the recorded type.
' The last symbol shown is kept, so selecting it again does no work. Window state and position are
' read from an INI store on load and written back on closing.
Option Compare Text
Option Strict On
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports VelnoMex.modCollectionUtils
Imports VelnoMex.modFileUtils
Imports VelnoMex.modINIUtils
Imports VelnoMex.modRegUtils
Imports VelnoMex.modVTReportUtils
Imports VelnoMex.modUICollectionUtils
Imports VelnoMex.modUIFileUtils
Imports VelnoMex.modUIWindowUtils

Friend Class frmSymbolReport
    Inherits ZenveLor.frmBase

    Private INI_DB As String = "OT.otd"
    Private INI_TABLE As String = "INI"
    Private INI_ITEM_WINDOW_STATE As String = "WindowState"

    Private REPORT_NAME As String = "SymbolPerformanceReports"

    Private moPerfDetail As CPerformanceDetail
    Private moPerfSummary As CPerformanceSummary
    Private moEquity As CEquity
    Private mnReportType As ZenveLor.enuReportTypes

    ''' <summary>
    ''' This path is built from AppPath when the form is created, so the INI database is expected
    ''' beside the application.
    ''' </summary>
    Private msINI_PATH As String = AppPath() & "\" & INI_DB
    ''' <summary>
    ''' This starts as Nothing, which StrComp treats as an empty string, so the first non-empty
    ''' selection always counts as a change.
    ''' </summary>
    Private msCurrentSymbol As String

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    Private Sub frmReport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sNative_Exception_Info As String = String.Empty

        Dim nWindowState As FormWindowState

        Try
            Dim oIni As VelnoMex.CIni = New VelnoMex.CIni(msINI_PATH, INI_TABLE)
            ' Load and Closing build the same key from the form name and REPORT_NAME, so the state
            ' saved on closing is what the next load reads.
            Dim sFormKey As String = Name & "_" & REPORT_NAME

            'Get form state (normal, minimized , or maximized)
            nWindowState = CType(oIni.LoadData(sFormKey, "WindowState", CInt(FormWindowState.Maximized)), FormWindowState)

            'If form state is normal then size & position appropriately
            If (nWindowState = FormWindowState.Normal) Then
                ' Saved location and size are applied only for the Normal state, because only
                ' there do they define the window's bounds.
                oIni.RestoreFormPosition(Me, sFormKey, Location, Size)
                oIni.Dispose()

                WindowState = nWindowState
            Else
                ' Both the Maximized default, used when nothing was stored, and any stored state
                ' other than Normal end up here.
                WindowState = FormWindowState.Maximized
            End If

            oIni.Dispose()

            goMouse.Done()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, True)
        End Try
    End Sub

    Private Sub frmReport_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim sNative_Exception_Info As String = String.Empty

        Try
            Dim oIni As VelnoMex.CIni = New VelnoMex.CIni(msINI_PATH, INI_TABLE)
            Dim sFormKey As String = Name & "_" & REPORT_NAME

            ' A minimized state is never saved, so the next load reopens the window in the last
            ' normal or maximized layout instead.
            If WindowState <> FormWindowState.Minimized Then
                oIni.SaveData(sFormKey, INI_ITEM_WINDOW_STATE, CInt(WindowState))
                oIni.SaveFormPosition(Me, sFormKey)
            End If

            oIni.Dispose()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, True)
        End Try
    End Sub

    Private Sub lstSymbols_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSymbols.SelectedIndexChanged
        Dim sNative_Exception_Info As String = String.Empty

        Try
            ' This needs a selected item: on an empty list SelectedIndex is -1, and Items(-1)
            ' throws.
            Dim sCurrentSymbol As String = CStr(lstSymbols.Items(lstSymbols.SelectedIndex))

            ' Option Compare Text makes this StrComp case-insensitive, so selecting the same
            ' symbol in a different case skips rebuilding the report.
            If (StrComp(sCurrentSymbol, msCurrentSymbol) <> 0) Then
                goMouse.Busy()

                ' Only the detail and summary types assign a report source. No case matches the
                ' type set by the CEquity overload, but the symbol is still recorded below.
                Select Case mnReportType
                    Case ZenveLor.enuReportTypes.enuSymbolPerformanceDetail
                        crvReport.ReportSource = moPerfDetail.GetSymbolReport(sCurrentSymbol)
                    Case ZenveLor.enuReportTypes.enuSymbolPerformanceSummary
                        crvReport.ReportSource = moPerfSummary.GetSymbolReport(sCurrentSymbol)
                End Select

                msCurrentSymbol = sCurrentSymbol

                goMouse.Done()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, True)
        End Try
    End Sub

    ''' <summary>
    ''' Each overload stores its report object and type before binding the list, so any selection
    ''' event raised by that binding finds them in place. The summary and CEquity overloads also
    ''' turn off drill-down.
    ''' </summary>
    Public Sub Initialize(ByVal oPerfDetail As CPerformanceDetail, ByVal asSymbols() As String)
        Text = TL("Symbol Performance Detail Viewer")
        moPerfDetail = oPerfDetail
        mnReportType = ZenveLor.enuReportTypes.enuSymbolPerformanceDetail
        lstSymbols.DataSource = asSymbols
    End Sub

    Public Sub Initialize(ByVal oPerfSummary As CPerformanceSummary, ByVal asSymbols() As String)
        Text = TL("Symbol Performance Summary Viewer")
        moPerfSummary = oPerfSummary
        mnReportType = ZenveLor.enuReportTypes.enuSymbolPerformanceSummary
        crvReport.EnableDrillDown = False
        lstSymbols.DataSource = asSymbols
    End Sub

    ''' <summary>
    ''' This uses the same window title as the summary overload but records its own report type.
    ''' </summary>
    Public Sub Initialize(ByVal oEquity As CEquity, ByVal asSymbols() As String)
        Text = TL("Symbol Performance Summary Viewer")
        moEquity = oEquity
        mnReportType = ZenveLor.enuReportTypes.enuSymbolPortfolioSimulation
        crvReport.EnableDrillDown = False
        lstSymbols.DataSource = asSymbols
    End Sub

    '---------------------------------------------------------------------------
    ' Method:   TranslateForm()
    ' Abstract: Apply the language selected by the user to our forms
    '---------------------------------------------------------------------------
    Protected Overrides Sub TranslateForm()
        'Set tooltips
        ToolTip1.SetToolTip(lstSymbols, TL("List of symbols you can view detailed performance reports on."))
        ToolTip1.SetToolTip(crvReport, TL("Report document."))

    End Sub
End Class
