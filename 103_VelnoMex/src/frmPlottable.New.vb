''' <summary>
''' The dialog's designer controls are made when it is (nothing called InitializeComponent: the
''' placeholder label was Nothing and every plot's settings dialog failed in Initialize).
''' </summary>
Partial Public Class frmPlottable

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
