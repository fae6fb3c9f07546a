Friend Class frmBlockARM2R2Probe

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Loads the shared application icon; construction fails if the file is missing.
        Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
        'Add any initialization after the InitializeComponent() call
    End Sub

End Class
