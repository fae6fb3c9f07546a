Option Strict Off
Option Explicit On

''' <summary>
''' The main window loads once. Under Mono a window raises Load again each time its handle is
''' made anew, and mdiMain's handle is: its Load hides it (it isn't in the task bar), and the
''' launcher then shows it, from within that Load. The start (mdiMain_Load) runs once, as on
''' Windows.
''' </summary>
Partial Public Class mdiMain
    Private mbLoaded As Boolean

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        If mbLoaded Then Exit Sub
        mbLoaded = True
        MyBase.OnLoad(e)
    End Sub
End Class
