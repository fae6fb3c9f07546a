Imports System.Windows.Forms

''' <summary>Choosing a drawing tool gives the main window the tool's cursor (OLE's picture is absent under Mono).</summary>
Public Class DrawingToolCursorTests

    <Fact>
    Public Sub ChoosingTheLineToolShowsItsCursorWithoutAnError()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim sBefore As String = LoggedErrors()
        Item("ToolStripMenuItemDrawLine").PerformClick()
        WaitFor(Function() False, 1)
        Assert.Equal(sBefore, LoggedErrors())
        ' The chart's line cursor (a cursor of its own, not one of the standard pointers).
        Assert.False(oMain.Cursor.Handle = Cursors.Default.Handle OrElse oMain.Cursor.Handle = IntPtr.Zero)
        Item("ToolStripButtonResetToPointer").PerformClick()
    End Sub

End Class
