' Lets the user pick any combination of short, medium and long pattern terms as a bit-flag
' enuPatternTerm value. A caller loads the current flags with Initialize, shows the form, and
' reads the edited flags back with GetTerm. The Closing handler refuses to close while no box is
' checked, so a normally closed form yields at least one term bit.
Imports VTPatternEngine110.CPatternPlotManager
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils

Friend Class frmEditTerm
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Each checkbox shows one flag bit on its own, so passing Short Or Long checks chkShort and
    ''' chkLong and leaves chkMedium clear.
    ''' </summary>
    Friend Sub Initialize(ByVal nTerm As enuPatternTerm)
        chkShort.Checked = ((nTerm And enuPatternTerm.enuPatternTermShort) <> 0)
        chkMedium.Checked = ((nTerm And enuPatternTerm.enuPatternTermMedium) <> 0)
        chkLong.Checked = ((nTerm And enuPatternTerm.enuPatternTermLong) <> 0)
    End Sub
    Friend Sub GetTerm(ByRef nTerm As enuPatternTerm)
        ' Starting from Off means no bits from the caller's old value survive; only the currently
        ' checked boxes are ORed back in.
        nTerm = enuPatternTerm.enuPatternTermOff
        If chkShort.Checked = True Then nTerm = nTerm Or enuPatternTerm.enuPatternTermShort
        If chkMedium.Checked = True Then nTerm = nTerm Or enuPatternTerm.enuPatternTermMedium
        If chkLong.Checked = True Then nTerm = nTerm Or enuPatternTerm.enuPatternTermLong
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Edit Term")
        cmdClose.Text = TL("&Close")
        chkShort.Text = TL("&Short")
        chkMedium.Text = TL("&Medium")
        chkLong.Text = TL("&Long")
        ToolTip1.SetToolTip(cmdClose, TL("Close the form."))
        ToolTip1.SetToolTip(chkShort, TL("Display short term patterns."))
        ToolTip1.SetToolTip(chkMedium, TL("Display medium term patterns."))
        ToolTip1.SetToolTip(chkLong, TL("Display long term patterns."))
    End Sub

    ''' <summary>
    ''' Close still raises the Closing event, and its handler may cancel the close.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Dim stack As String = String.Empty
        Try
            Me.Close()


        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), stack)
            ' Only exceptions the native filter accepts are caught here; the stack text it was
            ' given is appended after the managed stack trace in the log.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + stack, True)
        End Try
    End Sub

    Private Sub frmEditTerm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim stack As String = String.Empty
        Try
            If chkShort.Checked = False And _
                chkMedium.Checked = False And _
                chkLong.Checked = False Then
                ' Cancelling keeps the form open, so GetTerm cannot return Off after the form has
                ' closed.
                e.Cancel = True
                MessageBox.Show(Me, TL("Select at least one term!"), TL("Invalid Term"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If


        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), stack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + stack, True)
        End Try
    End Sub
End Class
