''' <summary>
''' A period list starts with its empty periods collection, as ResetCollection makes it: nothing
''' made it before, so every list's first Add or ShowAll failed (096 frmReportSetup, 089
''' frmPlaybackBookmarks).
''' </summary>
Partial Public Class ctlCmbPC

    Public Sub New()
        InitializeComponent()
        ResetCollection()
    End Sub

End Class
