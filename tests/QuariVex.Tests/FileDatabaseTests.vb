Imports System.IO
Imports QuariVex

''' <summary>
''' The quotes database on a share: Initialize maps the share to the data drive with NET USE (here
''' a made NET.EXE first on the PATH, which notes each command line and the line it reads when
''' asked for the password), then makes the database's folders on that drive.
''' </summary>
Public Class FileDatabaseTests

    <Fact>
    Public Sub ShareIsMappedWithThePasswordOnNetsInputNotItsCommandLine()
        Dim sBin As String = Path.Combine(Path.GetTempPath(), "QuariVexNet" & Guid.NewGuid().ToString("N"))
        Dim sDrive As String = Path.Combine(sBin, "Z")
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Directory.CreateDirectory(sBin)
        File.WriteAllText(Path.Combine(sBin, "NET.EXE"), String.Join(vbLf, New String() {
            "#!/bin/sh",
            "printf '%s\n' ""$*"" >> ""$(dirname ""$0"")/calls.txt""",
            "case "" $* "" in *"" * ""*) read -r p; printf '%s\n' ""$p"" > ""$(dirname ""$0"")/input.txt"";; esac",
            "exit 0", ""}))
        Process.Start("chmod", "+x """ & Path.Combine(sBin, "NET.EXE") & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", sBin & Path.PathSeparator & sPath)
        Try
            Call New CFileDatabase().Initialize("US", "\\server\data", sDrive, "trader", "s3cret", False, False, False, False)
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try

        ' (Mono splits the command line as a Unix shell does, which takes the share's backslashes.)
        Dim asCalls() As String = File.ReadAllLines(Path.Combine(sBin, "calls.txt"))
        Assert.Equal(2, asCalls.Length)
        Assert.Equal("USE /PERSISTENT:NO", asCalls(0))
        Assert.StartsWith("USE " & sDrive & " ", asCalls(1))
        Assert.EndsWith(" * /USER:trader", asCalls(1))
        Assert.DoesNotContain("s3cret", asCalls(1))
        Assert.Equal(New String() {"s3cret"}, File.ReadAllLines(Path.Combine(sBin, "input.txt")))
        Directory.Delete(sBin, True)
    End Sub

End Class
