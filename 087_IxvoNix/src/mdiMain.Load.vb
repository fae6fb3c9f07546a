Option Strict Off
Option Explicit On

''' <summary>
''' The main window is in the task bar from when its handle is made, as ShowForm puts it once
''' the program runs. Under Mono a change of ShowInTaskbar makes the window's handle anew: that
''' raised Load (the start) a second time, from within the first, and left the pointer on the old
''' handle, so that the first mouse move over the window failed.
''' </summary>
Partial Public Class mdiMain

    Protected Overrides Sub CreateHandle()
        ShowInTaskbar = True
        MyBase.CreateHandle()
    End Sub
End Class
