Partial Class frmSymbolList
    Inherits System.Windows.Forms.Form

    Public WithEvents lblAdd As System.Windows.Forms.Label
    Public WithEvents lblRemove As System.Windows.Forms.Label
    Public WithEvents lblNumSymbols As System.Windows.Forms.Label
    Public WithEvents picRecycleBin As System.Windows.Forms.PictureBox
End Class
