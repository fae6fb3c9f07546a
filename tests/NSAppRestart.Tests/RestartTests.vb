Imports System.IO
Imports Xunit

Public Class RestartTests

    ''' <summary>
    ''' Four folders above the test binaries' folder, then out.
    ''' </summary>
    Private Shared ReadOnly msProgramDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))

    ''' <summary>
    ''' NSAppRestart /AppExe:path closes the running program of that name and starts it again.
    ''' </summary>
    <Fact>
    Public Sub ClosesTheProgramAndStartsItAgain()
        Dim sTarget As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RestartTarget.exe")
        Dim sStarts As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RestartTarget.starts")
        ' Removed first so the file's existence and line count reflect only this run.
        File.Delete(sStarts)
        Dim oTarget As Process = Process.Start("mono", """" & sTarget & """")
        Try
            WaitFor(Function() File.Exists(sStarts), 20)

            Dim oRestart As Process = Process.Start("mono", """" & Path.Combine(msProgramDir, "NSAppRestart.exe") & """ /AppExe:" & sTarget)
            Assert.True(oRestart.WaitForExit(60000))

            Assert.True(oTarget.HasExited)
            WaitFor(Function() File.ReadAllLines(sStarts).Length = 2, 20)
        Finally
            If Not oTarget.HasExited Then oTarget.Kill()
            For Each oProc As Process In Process.GetProcessesByName("RestartTarget")
                oProc.Kill()
            Next
        End Try
    End Sub

    Private Shared Sub WaitFor(ByVal bDone As Func(Of Boolean), ByVal nSeconds As Integer)
        Dim dEnd As Date = Now.AddSeconds(nSeconds)
        Do Until bDone()
            Assert.True(Now < dEnd, "timed out")
            Threading.Thread.Sleep(200)
        Loop
    End Sub

End Class
