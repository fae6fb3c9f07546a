Imports System.IO

''' <summary>
''' A program folder in the temp folder as the install lays it out: the maintenance program and
''' its config, Logs\, Database\, the empty symbols database (_Stocks.OTD) and the vendors
''' database (Dlls\Vendors.otd), with the OmniData folder beside it, where the maintenance looks
''' for it when DALRIZA.INI names none. Run starts the program as the scheduler does, with
''' /Silent, its libraries from this test's folder.
''' </summary>
Friend Class CMadeProgram
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "DataMaintenance" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Program As String = Path.Combine(Root, "Prog")
    Public ReadOnly OmniData As String = Path.Combine(Root, "OmniData")

    Public Sub New()
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(Program, "Logs"))
        Directory.CreateDirectory(Path.Combine(Program, "Database"))
        Directory.CreateDirectory(Path.Combine(Program, "Dlls"))
        Directory.CreateDirectory(OmniData)
        File.Copy(Path.Combine(sBin, "Vendors.otd"), Path.Combine(Program, "Dlls", "Vendors.otd"))
        For Each sFile As String In {"VTDataMaintenance110.exe", "VTDataMaintenance110.exe.config", "_Stocks.OTD"}
            File.Copy(Path.Combine(sBin, sFile), Path.Combine(Program, sFile))
        Next
    End Sub

    ''' <summary>Runs the program to its end and returns its log.</summary>
    Public Function Run() As String
        Dim oStart As New ProcessStartInfo("mono", "--debug """ & Path.Combine(Program, "VTDataMaintenance110.exe") & """ /Silent") With {.UseShellExecute = False}
        oStart.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Using oProcess As Process = Process.Start(oStart)
            Assert.True(oProcess.WaitForExit(300000), "The maintenance did not end.")
        End Using
        Return File.ReadAllText(Path.Combine(Program, "Logs", "OMNIDATA.LOG"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' DATAMAINTENANCE_KEEP_FOLDER=1 keeps the folder to look at after a run.
        If Environment.GetEnvironmentVariable("DATAMAINTENANCE_KEEP_FOLDER") Is Nothing Then Directory.Delete(Root, True)
    End Sub

End Class
