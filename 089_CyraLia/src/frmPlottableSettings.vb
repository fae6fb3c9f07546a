Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110.modSDK
Imports VelnoMex.CPlottableUtil
' These GUIDs provide the COM identity for this class 
' and its COM interfaces. If you change them, existing 
' clients will no longer be able to access the class.
<ComClass("55F3FD8B-A2E4-4115-AA33-10B309616571", "C2D2BB19-70C7-4810-9CEC-DD873161A13C")> _
Public Class frmPlottableSettings
    Inherits frmBase

#Region "Constructor"
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
#End Region

#Region "Variables"
    'Variables to hold the object we are setting
    Private moPlot As IOTSystemPlotEx
    Private moPicture As IOTPicture
    Private moPlottable As CPlottableBase
    Private moCopy As CPlottableBase
    Private mbCancel As Boolean 'True if user hits Cancel button
    Private mbChanges As Boolean 'True if user changes a settings
    Private mbRecalcAll As Boolean 'True if needs full recalculation
    Private mbParamSettingOnly As Boolean
    Private mbLower As Boolean
#End Region

#Region "Form Code"
    Private WithEvents ctlPlottableSettings As New ctlPlottableSettings
    Protected Overrides Sub TranslateForm()
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        cmdDefaultValues.Text = TL("Restore &Defaults")
        cmdSaveSettings.Text = TL("&Save Settings")
        ' TranslateForm can run before a plottable is assigned, so the title falls back to the
        ' bare prefix.
        If Not moPlottable Is Nothing Then
            Me.Text = TL("Settings for ") & moPlottable.Name
            If moPlottable.HeatMap Then
                Me.Text = Me.Text & " Heatmap"
            End If
        Else
            Me.Text = TL("Settings for ")
        End If
        lblctlPlottableSettings.Text = TL("lblctlPlottableSettings")
    End Sub

    Public Sub Initialize(ByVal sSettings As String)
        Dim sNativeInfo As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Initialize(ByVal oPlottable As CPlottableBase, _
                          ByVal sProgId As String)
        Dim sNativeInfo As String = String.Empty

        Try
            If oPlottable Is Nothing Then Exit Sub

            mbParamSettingOnly = True

            ' The hidden designer label only marks the area the settings control should occupy.
            ctlPlottableSettings.SetControlSize(lblctlPlottableSettings)

            moPlottable = oPlottable
            'Make copy of settings so we can revert back to them if the
            'user chooses Cancel. If we don't make a full copy, we may inadvertently
            'change things within the chart when we set values on what we think is a
            'copy of the settings (when, in fact, we are still pointing to the original settings).
            moCopy = CChartTemplate.ClonePlottable(moPlottable, sProgId)

            ctlPlottableSettings.Initialize(moPlottable, True, True, False, gcolAllIndicatorObjects)

            cmdOK.Top = ctlPlottableSettings.Top + ctlPlottableSettings.Height + 4
            cmdCancel.Top = cmdOK.Top
            cmdDefaultValues.Top = cmdOK.Top
            cmdSaveSettings.Top = cmdOK.Top

            ' The buttons sit 4 pixels below the control. The form height adds the caption height
            ' and 4 more, so the buttons stay clear of the bottom edge.
            Me.Height = (cmdOK.Top + cmdOK.Height + modAppUtils.GetCaptionHeight(FormBorderStyle) + 4)
            ' The width is the control width plus a fixed frame border on each side plus 6.
            ' Example: 352 + 2 * 3 + 6 = 364.
            Me.Width = ctlPlottableSettings.Width + 2 * SystemInformation.FixedFrameBorderSize.Width + 6

            Me.Left = 5
            ' The form is centred vertically in the working area and pinned 5 pixels from the
            ' left. StartPosition is Manual, so these values take effect. Example: a work area at
            ' top 0 with height 1040 and a 500 pixel form gives 0 + 540 \ 2 = 270.
            Me.Top = SystemInformation.WorkingArea.Top + (SystemInformation.WorkingArea.Height - Me.Height) \ 2

            If moPlottable.Name = "Dynamic Target" Then
                cmdDefaultValues.Visible = False
                cmdSaveSettings.Visible = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException returns True. It runs as a filter before the
            ' stack unwinds, while Marshal.GetExceptionPointers still describes the fault.
            ' Exceptions it rejects pass on to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function ShowSettingsForm() As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim eRes As System.Windows.Forms.DialogResult

        Try
            eRes = Me.ShowDialog()

            ' Only an OK close returns True. A caught exception leaves the default False.
            ShowSettingsForm = (eRes = System.Windows.Forms.DialogResult.OK)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region

#Region "Public interface"
    Public Function ShowForm(ByVal oPlot As IOTSystemPlotEx, ByVal oPicture As IOTPicture) As Boolean
        'If user chooses cancel or X, then ignore all changes
        'If user chooses OK, save the changes
        Dim sNativeInfo As String = String.Empty
        Dim res As DialogResult

        Try
            'We've only implemented this in the type library for OTSystemPlot,
            'but it could be implemented for Axes, and other plottables
            If TypeOf oPlot.GetChild Is CPlottableBase Then

                ctlPlottableSettings.SetControlSize(lblctlPlottableSettings)
                moPlot = oPlot
                moPicture = oPicture
                moPlottable = oPlot.GetChild
                'Make copy of settings so we can revert back to them if the
                'user chooses Cancel. If we don't make a full copy, we may inadvertently
                'change things within the chart when we set values on what we think is a
                'copy of the settings (when, in fact, we are still pointing to the original settings).
                moCopy = CChartTemplate.ClonePlottable(moPlottable, oPlot.ProgID)

                Me.Text = TL("Settings for ") & DirectCast(oPlot.GetChild, CPlottableBase).Name
                'We need to include the heatmap label for heatmaps
                'that may have the exact same name as its underlying
                'plottable (i.e.: Win/Loss heatmap and Win/Loss indicator)
                If moPlottable.HeatMap Then Me.Text = Me.Text & " Heatmap"

                ' Dynamic Target gets False as the second argument and loses the default and save
                ' buttons, in both Initialize and ShowForm.
                ctlPlottableSettings.Initialize(moPlottable, Not (moPlottable.Name = "Dynamic Target"), True, True, gcolAllIndicatorObjects)
                If moPlottable.Name = "Dynamic Target" Then
                    cmdDefaultValues.Visible = False
                    cmdSaveSettings.Visible = False
                End If

                cmdOK.Top = ctlPlottableSettings.Top + ctlPlottableSettings.Height + 4
                cmdCancel.Top = cmdOK.Top
                cmdDefaultValues.Top = cmdOK.Top
                cmdSaveSettings.Top = cmdOK.Top

                Me.Height = (cmdOK.Top + cmdOK.Height + modAppUtils.GetCaptionHeight(FormBorderStyle) + 4)
                Me.Width = ctlPlottableSettings.Width + 2 * SystemInformation.FixedFrameBorderSize.Width + 6

                Me.Left = 5
                Me.Top = SystemInformation.WorkingArea.Top + (SystemInformation.WorkingArea.Height - Me.Height) \ 2

                res = Me.ShowDialog()
                'Doesn't seem like COM sets appropriate variable to Nothing
                moCopy.Dispose()
                ShowForm = (res = DialogResult.OK)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Sub ReverseChanges()
        'We are reversing the changes in the passed DDE macro or Plottable,
        'then we recalculate the plots so we do not have to wait for the
        'recalculation of the plot in the main application.
        Dim n As Integer

        If moPlottable Is Nothing Then Exit Sub

        For n = 0 To moPlottable.NumParameters - 1
            ' Any lower-bound parameter forces a full recalc on rollback, whether or not it was
            ' edited.
            If moPlottable.ParameterType(n) = enuParamType.enuParamTypePeriod Then
                mbRecalcAll = True
            End If
            ' Label-only parameters hold text, so they are restored through the string value. All
            ' others are restored through the numeric value.
            If moPlottable.ParameterType(n) = enuParamType.enuParamTypeString Then
                moPlottable.ParameterValueString(n) = moCopy.ParameterValueString(n)
            Else
                moPlottable.ParameterValue(n) = moCopy.ParameterValue(n)
            End If
        Next
        For n = 0 To moPlottable.NumLines - 1
            moPlottable.LineColor(n) = moCopy.LineColor(n)
            moPlottable.LineStyle(n) = moCopy.LineStyle(n)
            moPlottable.LineWidth(n) = moCopy.LineWidth(n)
        Next
        'Recalc plot
        RecalcPlot(mbRecalcAll)
    End Sub

    Private Sub RecalcPlot(ByVal bRecalcAll As Boolean)

        ' Initialize(oPlottable, sProgId) sets this flag and never sets moPlot or moPicture, so in
        ' that mode there is no chart to recalculate. Values are still edited and reverted on
        ' moPlottable.
        If mbParamSettingOnly Then Exit Sub

        If bRecalcAll Then
            moPicture.RecalcChart(enuRecalcChart.enuRecalcChartSystemPlot, moPlot)
            ' A full recalculation can rebuild the plot's child, so the plottable is fetched again
            ' and the control is repointed. Otherwise later edits and ReverseChanges would go to
            ' the old object. moCopy stays the clone made when the form opened.
            moPlottable = moPlot.GetChild
            ctlPlottableSettings.Plottable = moPlottable
        Else
            moPicture.RecalcChart(enuRecalcChart.enuRecalcChartSystemPlot, moPlot)
        End If
    End Sub

    Public Function GetIndicatorInfo(ByRef sSettings As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            GetIndicatorInfo = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region "Command Buttons"
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeInfo As String = String.Empty
        Try
            mbCancel = True
            Me.Close()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdDefaultValues_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDefaultValues.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' The control puts its defaults into the plottable. These edits are still undone by
            ' ReverseChanges if the dialog is cancelled.
            ctlPlottableSettings.RestoreDefaultValues()
            RecalcPlot(mbRecalcAll)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveSettings.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sShortName As String

            sShortName = moPlottable.ShortName
            ' The current values are written as the new defaults under the plottable's short name.
            ' The chart is then recalculated with the current full/partial choice.
            SavePlottable(moPlottable, True, True, goGlobals.goIni, sShortName)

            RecalcPlot(mbRecalcAll)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Form Validation And Settings Changed"
    Private Sub frmPlottableSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim sNativeInfo As String = String.Empty
        Dim nResponse As MsgBoxResult

        Try
            ' OK with invalid settings keeps the form open, so the OK result is only returned for
            ' settings the control accepts.
            If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
                If ctlPlottableSettings.HasErrors Then 'Settings are incomplete
                    MsgBox(TL("Current settings cannot be saved. Please fix the errors first."), MsgBoxStyle.Exclamation, "Invalid Settings for " & moPlottable.Name)
                    e.Cancel = True
                    Exit Sub
                End If
            Else
                ' mbCancel is set only by the Cancel button, so that path rolls back without
                ' asking. Closing with X or Esc after an edit asks first.
                If mbChanges And Not mbCancel Then
                    mbCancel = False
                    nResponse = MsgBox("Do you want to save the changes?", MsgBoxStyle.YesNoCancel, "Save Changes?")

                    ' Yes keeps the edits already applied to the plottable and skips
                    ' ReverseChanges. If the control reports errors, the form stays open instead.
                    If nResponse = MsgBoxResult.Yes Then
                        If ctlPlottableSettings.HasErrors Then 'Settings are incomplete
                            MsgBox(TL("Current settings cannot be saved. Please fix the errors first."), MsgBoxStyle.Exclamation, "Invalid Settings for " & moPlottable.Name)
                            e.Cancel = True
                        End If
                        Exit Sub
                    ElseIf nResponse = MsgBoxResult.Cancel Then
                        ' Cancel in the prompt keeps the dialog open with the edits in place.
                        e.Cancel = True
                        Exit Sub
                    End If
                End If

                ' Reached after the Cancel button, a No answer, or a close with no edits. It
                ' copies every parameter and line setting back from moCopy.
                ReverseChanges()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlPlottableSettings_ParamChanged(ByVal nParam As Integer) Handles ctlPlottableSettings.ParamChanged
        Dim sNativeInfo As String = String.Empty
        Try
            If nParam >= 0 Then
                ' mbRecalcAll only ever turns on. After one lower-bound or label-only parameter
                ' changes, every later recalc in this dialog is a full one. A negative nParam
                ' skips the type lookup but still recalcs and marks a change.
                mbRecalcAll = Me.mbRecalcAll Or (moPlottable.ParameterType(nParam) = enuParamType.enuParamTypePeriod Or moPlottable.ParameterType(nParam) = enuParamType.enuParamTypeString)
            End If
            RecalcPlot(mbRecalcAll)
            mbChanges = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlPlottableSettings_SymbolChanged() Handles ctlPlottableSettings.SymbolChanged
        Dim sNativeInfo As String = String.Empty
        Try
            RecalcPlot(mbRecalcAll)
            mbChanges = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlPlottableSettings_DisplaySettingsChanged() Handles ctlPlottableSettings.DisplaySettingsChanged
        Dim sNativeInfo As String = String.Empty
        Try
            RecalcPlot(mbRecalcAll)
            mbChanges = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

End Class
