Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The control on frmThreadSynch whose window the libraries hand work to (BeginInvoke), so that it
''' runs on the user interface's thread.
''' </summary>
<Guid(ctlThreadSynch_GUID)> _
Public Class ctlThreadSynch
    Inherits System.Windows.Forms.UserControl
End Class
