' Hosts a plot-settings control in a dialog and sizes the dialog around it. A caller runs
' Initialize for a plottable object or InitializeFulcrum for fulcrum info. Each one sets up the
' embedded control, then places the Close button under it and derives the form height from that.
' Initialize also sets the width and picks a caption by plot type. The control's SymbolChanged,
' ParamChanged and DisplaySettingsChanged events are all relayed as one SettingsChanged event, so
' listeners learn that something changed but not what.
Option Strict On

Imports ZenveLor
Public Class frmPlottable
    Inherits frmBase

    ''' <summary>
    ''' Created when the form is constructed; the WithEvents declaration is what lets the three
    ''' Handles clauses below bind to its events.
    ''' </summary>
    Private WithEvents ctlPlottableSettings1 As New ctlPlottableSettings
    ''' <summary>
    ''' Has no arguments; raised from each of the three control event handlers.
    ''' </summary>
    Public Event SettingsChanged()

    'Initialize the form
    Public Sub Initialize(ByVal oPlottable As CPlottableBase, ByVal bEditParameters As Boolean, _
                            ByVal bEditSymbol As Boolean, ByVal bEditLineStyles As Boolean, _
                            ByVal colAllIndicators As SortedList(Of String, CPlottableBase))
        Const sPROCEDURE_NAME As String = "frmPlottable.Initialize"

        ' Passed to the Catch filter; whatever it holds after the filter runs is appended to the
        ' logged stack trace under the native-exception heading.
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Both calls run before any layout below, because the resize reads the control's Top
            ' and Height as they stand after initialization.
            ctlPlottableSettings1.SetControlSize(lblctlPlottableSettings1)
            ctlPlottableSettings1.Initialize(oPlottable, bEditParameters, bEditSymbol, bEditLineStyles, colAllIndicators)

            'Resize the form
            cmdClose.Top = ctlPlottableSettings1.Top + ctlPlottableSettings1.Height + 4
            ' The Close button sits 4 pixels under the control, and the height adds the button,
            ' the caption bar for the current border style and another 4. For example, control Top
            ' 8 and Height 300 put the button at 312; a 23-pixel button and a 30-pixel caption
            ' then give 312 + 23 + 30 + 4 = 369.
            Me.Height = cmdClose.Top + cmdClose.Height + GetCaptionHeight(Me.FormBorderStyle) + 4
            ' Width is the control's width plus both side frame borders plus 6, e.g. 400 + 2 × 3 +
            ' 6 = 412.
            Me.Width = ctlPlottableSettings1.Width + 2 * SystemInformation.FixedFrameBorderSize.Width + 6

            'Set the form caption
            Select Case oPlottable.PlotType
                Case enuPlotType.enuPlotTypeIndicator
                    ' IIf returns Object, so CStr is needed under Option Strict On; the whole
                    ' phrase, such as "Edit Heatmap Properties", is what TL receives.
                    Me.Text = TL("Edit " & CStr(IIf(oPlottable.HeatMap, "Heatmap", "Indicator")) & " Properties")
                Case enuPlotType.enuPlotTypeStops
                    Me.Text = TL("Edit Stop Properties")
                Case enuPlotType.enuPlotTypeSystem
                    Me.Text = TL("Edit System Properties")
                Case enuPlotType.enuPlotTypePatterns
                    Me.Text = TL("Edit Pattern Properties")
                Case enuPlotType.enuPlotTypeMeasurement
                    Me.Text = TL("Edit Measurement Properties")
                ' Any plot type not listed above gets the generic caption.
                Case Else
                    Me.Text = TL("Edit Plot Properties")
            End Select

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub

    'Initialize the form
    Public Sub InitializeFulcrum(ByVal atFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo)
        Const sPROCEDURE_NAME As String = "InitializeFulcrum"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ctlPlottableSettings1.SetControlSize(lblctlPlottableSettings1)
            ' Unlike Initialize, this path recomputes only the height and leaves the form width
            ' unchanged.
            ctlPlottableSettings1.InitializeFulcrum(atFulcrumInfo)

            'Resize the form
            cmdClose.Top = ctlPlottableSettings1.Top + ctlPlottableSettings1.Height + 4
            Me.Height = cmdClose.Top + cmdClose.Height + GetCaptionHeight(Me.FormBorderStyle) + 4

            'Set the form caption
            Me.Text = TL("Edit Fulcrum Properties")

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Override of the base form's translation hook, supplying this form's own button text.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        cmdClose.Text = TL("&Close")
        ToolTip1.SetToolTip(cmdClose, "Close the form")
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Const sPROCEDURE_NAME As String = "cmdClose_Click"
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Me.Close()
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only relays symbol edits outward; the form itself does nothing else with them.
    ''' </summary>
    Private Sub ctlPlottableSettings1_SymbolChanged() Handles ctlPlottableSettings1.SymbolChanged
        Const sPROCEDURE_NAME As String = "ctlPlottableSettings1_SymbolChanged"
        Dim sNativeErrorInfo As String = String.Empty

        Try

            'Raise an event to the outside world
            RaiseEvent SettingsChanged()

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter index nParam is dropped, so listeners get the same SettingsChanged as for
    ''' symbol or display changes.
    ''' </summary>
    Private Sub ctlPlottableSettings1_ParamChanged(ByVal nParam As Integer) Handles ctlPlottableSettings1.ParamChanged
        Const sPROCEDURE_NAME As String = "ctlPlottableSettings1_ParamChanged"
        Dim sNativeErrorInfo As String = String.Empty

        Try

            'Raise an event to the outside world
            RaiseEvent SettingsChanged()

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub ctlPlottableSettings1_DisplaySettingsChanged() Handles ctlPlottableSettings1.DisplaySettingsChanged
        Const sPROCEDURE_NAME As String = "ctlPlottableSettings1_DisplaySettingsChanged"
        Dim sNativeErrorInfo As String = String.Empty

        Try

            'Raise an event to the outside world
            RaiseEvent SettingsChanged()

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

End Class
