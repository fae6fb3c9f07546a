Option Explicit On

''' <summary>
''' The confirmation asked with a question and a "do not show again" choice (084's strategy
''' manager warns so before a slow dynamic optimization): Yes or No, and whether to ask again.
''' </summary>
Partial Public Class frmConfirm

    Public Sub Initialize(ByVal sCaption As String, ByVal sMessage As String, ByVal sQuestion As String)
        MyBase.Text = sCaption
        txtMessage.Text = sMessage & vbCrLf & vbCrLf & sQuestion
        mnYesDef = vbYes
        mnNoDef = vbNo
        mResponse = Windows.Forms.DialogResult.No
        cmdOK.Text = TL("&Yes")
        cmdCancel.Text = TL("&No")
        chkNoShowAgain.Enabled = True
    End Sub

    ''' <summary>bShowAgain is False when the user chose not to see the question again.</summary>
    Public Sub GetValues(ByRef bShowAgain As Boolean)
        bShowAgain = Not chkNoShowAgain.Checked
    End Sub

End Class
