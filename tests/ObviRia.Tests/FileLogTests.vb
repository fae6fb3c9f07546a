Imports System.Diagnostics
Imports System.IO
Imports ObviRia
Imports Xunit

''' <summary>CFileLog, the program's own log file.</summary>
Public Class FileLogTests

    ''' <summary>An exception whose text holds braces is logged as it stands.</summary>
    <Fact>
    Public Sub AnExceptionWithBracesInItsTextIsLogged()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "FileLog" & Guid.NewGuid().ToString("N"))
        CFileLog.Initialize("", sDir, "Test.log")
        Try
            CFileLog.LogException(New InvalidOperationException("Bad key {IBM}"))
        Finally
            CFileLog.Terminate()
        End Try
        Assert.Contains("Bad key {IBM}", File.ReadAllText(Path.Combine(sDir, "Test.log")))
        Directory.Delete(sDir, True)
    End Sub

End Class
