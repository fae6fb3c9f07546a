Imports System.IO
Imports Xunit
Imports ZenveLor

<Collection("modOTError")>
Public Class ErrorHandlingTests

    ''' <summary>
    ''' An error met inside a Try of 009 passes the handler's When filter, is written to the log
    ''' through LogError with the placeholder of the absent native describer, and then leaves as
    ''' itself (LogError rethrows for a routine that is not the top one).
    ''' </summary>
    <Fact>
    Public Sub ErrorInsideTryIsLoggedAndRethrownAsItself()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "zenvelor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim oLib As New CBaseLib
        oLib.InitError(sDir, "ZenveLor.log", Nothing, Nothing)

        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() oLib.TestErrorHandling(False))

        Assert.IsNotType(Of NotImplementedException)(ex)
        Assert.Equal("Testing error handling", ex.Message)
        Assert.True(oLib.ErrorOccurred())
        Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "ZenveLor.log"))
        Assert.Contains("Error -2: Testing error handling", sLog)
        Assert.Contains("Description N/A", sLog)
    End Sub

End Class
