Option Strict Off
Option Explicit On

Public Class frmBatchDownload
    Inherits System.Windows.Forms.Form
End Class
