' A modal dialog that lets the user pick one color from seven color panels, each filled with a
' palette supplied by the caller. GetColor marks the incoming color in the matching panel and
' opens the dialog. Picking a color in any panel clears the other six and copies the pick to a
' preview label. On OK, the label's back color is returned through the ByRef argument.
Imports ZenveLor
Imports VelnoMex

Public Class frmEasySetupChooseColor
    Inherits System.Windows.Forms.Form

    Public Function GetColor(ByVal acColors()() As System.Drawing.Color, ByRef nColor As System.Drawing.Color) As Boolean
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim actlColorPanel As NSControls.ColorPanel()
            Dim anSelectedIndex As Integer
            ' Never assigned, so it holds the default Color value; every panel except the selected
            ' one gets it.
            Dim nDummy As System.Drawing.Color
            Dim i As Integer

            actlColorPanel = New NSControls.ColorPanel() {Me.ctlPanelRed, Me.ctlPanelViolet, _
                Me.ctlPanelOrange, Me.ctlPanelGray, Me.ctlPanelBlue, Me.ctlPanelYellow, Me.ctlPanelGreen}

            ' Integer division by ten, then minus one, gives a zero-based panel position: a
            ' returned index of 34 gives 3 - 1 = 2, the third panel, ctlPanelOrange.
            anSelectedIndex = modUtilityMain.goEasySetupManager.GetColorIndex(nColor.ToArgb) \ 10 - 1
            Me.lblColorDisplay.BackColor = nColor
            For i = 0 To actlColorPanel.Length - 1
                ' acColors is matched to panels by position in the array above, so it needs at
                ' least seven entries in that same order.
                actlColorPanel(i).CustomColors = acColors(i)
                If i = anSelectedIndex Then
                    actlColorPanel(i).Color = nColor
                Else
                    actlColorPanel(i).Color = nDummy
                End If
            Next i

            ' nColor changes only on OK; otherwise the caller keeps its original value.
            If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
                nColor = Me.lblColorDisplay.BackColor
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ' After logging, the function ends without a Return, so it yields False.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try

    End Function

    Private Sub ctlColorPanel_ColorChanged(ByVal sender As Object, ByVal e As NSControls.ColorChangedEventArgs) _
            Handles ctlPanelRed.ColorChanged, ctlPanelViolet.ColorChanged, ctlPanelOrange.ColorChanged, ctlPanelYellow.ColorChanged, _
            ctlPanelGray.ColorChanged, ctlPanelBlue.ColorChanged, ctlPanelGreen.ColorChanged

        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim ctlPanel As NSControls.ColorPanel
            Dim aCtlPanel As NSControls.ColorPanel() = New NSControls.ColorPanel() {Me.ctlPanelGreen, Me.ctlPanelYellow, Me.ctlPanelBlue, _
                                                        Me.ctlPanelGray, Me.ctlPanelOrange, Me.ctlPanelViolet, Me.ctlPanelRed}
            Dim nDummy As System.Drawing.Color

            For Each ctlPanel In aCtlPanel
                ' Compared by reference, so only the panel that raised the event keeps a color.
                If ctlPanel IsNot sender Then ctlPanel.Color = nDummy
            Next ctlPanel


            ' GetColor reads this label's back color as the result when the dialog closes with OK.
            Me.lblColorDisplay.BackColor = e.Color

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try

    End Sub

End Class
