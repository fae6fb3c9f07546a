''' <summary>
''' The stop plug-ins' picture holder: each modStops keeps one (gofrmPictures) for the pictures it
''' draws with. It is never shown and holds no controls of its own.
''' </summary>
Public Class frmPictures
    Inherits System.Windows.Forms.Form
End Class
