''' <summary>Asks for the symbol a formula runs on; Symbol holds it after OK.</summary>
Public Class frmSymbolsInput
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Typed letters are turned to upper case as entered.
    ''' </summary>
    Private ReadOnly txtSymbol As New TextBox With {.Left = 70, .Top = 12, .Width = 150, .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly lblSymbol As New Label With {.Left = 10, .Top = 15, .Width = 60}
    Private ReadOnly cmdOK As New Button With {.Left = 64, .Top = 45, .DialogResult = DialogResult.OK}
    ''' <summary>
    ''' Both buttons close the dialog through DialogResult; AcceptButton and CancelButton tie Enter
    ''' and Esc to them.
    ''' </summary>
    Private ReadOnly cmdCancel As New Button With {.Left = 145, .Top = 45, .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal sSymbol As String)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(235, 80)
        Controls.AddRange(New Control() {lblSymbol, txtSymbol, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        ' The box starts with the symbol passed in, which may be edited or kept.
        txtSymbol.Text = sSymbol
    End Sub

    Public ReadOnly Property Symbol As String
        Get
            ' Trimmed, so a blank entry yields "" and " msft " yields "MSFT".
            Return txtSymbol.Text.Trim()
        End Get
    End Property

    Protected Overrides Sub TranslateForm()
        Text = TL("Symbol")
        lblSymbol.Text = TL("Symbol:")
        cmdOK.Text = TL("OK")
        cmdCancel.Text = TL("Cancel")
    End Sub

End Class
