Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor

' modOTError's log is one for the process: the tests that log run in turn (one collection).
<Collection("modOTError")>
Public Class WindowErrorTests

    ''' <summary>
    ''' An error that no handler of a window catches (here its Paint, run by the window's message
    ''' loop) reaches modOTError's thread handler: it is logged as an unhandled thread
    ''' exception and the user is asked whether to restart (answered No), and the program goes on.
    ''' </summary>
    <Fact>
    Public Sub AnErrorInAWindowsEventIsLoggedAndTheProgramGoesOn()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "zenvelor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim oLib As New CBaseLib
        oLib.InitError(sDir, "ZenveLor.log", Nothing, Nothing)
        ' The error is logged, not shown (the report window needs the program folder's icon).
        modOTError.SilentReport = True
        Dim sAsked As String = Nothing
        Dim bTicked As Boolean

        Using oForm As New Form With {.ShowInTaskbar = False}, oAnswer As New Timer With {.Interval = 50}
            AddHandler oForm.Paint, Sub()
                                        If bTicked Then Exit Sub
                                        bTicked = True
                                        Throw New InvalidOperationException("Paint failed")
                                    End Sub
            AddHandler oAnswer.Tick, Sub()
                                         For Each oOpen As Form In Application.OpenForms.OfType(Of Form)().ToList()
                                             If oOpen.Modal Then sAsked = oOpen.Text : oOpen.Close()
                                         Next
                                     End Sub
            oAnswer.Start()
            oForm.Show()
            Dim dEnd As Date = Now.AddSeconds(5)
            Do While (Not bTicked OrElse sAsked Is Nothing) AndAlso Now < dEnd
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
        End Using
        modOTError.SilentReport = False

        Assert.Equal("Restart VelmeVik", sAsked)
        Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "ZenveLor.log"))
        Assert.Contains("Unhandled Thread Exception", sLog)
        Assert.Contains("Error -99998: Paint failed", sLog)
    End Sub

End Class
