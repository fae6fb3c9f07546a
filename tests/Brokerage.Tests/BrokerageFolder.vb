Imports System.IO
Imports ZenveLor
Imports VelnoMex

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own with a copy of the brokerage database the build ships, opened
''' through the Jet stand-in as the brokerage engine opens it.
''' </summary>
Friend Module BrokerageFolder
    Friend msDir As String

    Friend Function NewBrokerageDB() As DAO.Database
        msDir = Path.Combine(Path.GetTempPath(), "brokerage-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Brokerage"))
        File.Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Brokerage", "Brokerage.otd")),
                  Path.Combine(msDir, "Brokerage", "Brokerage.otd"))
        VelnoMex.modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Brokerage.log", oBusy, oBusy)
        Return New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath)
    End Function

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Brokerage.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function
End Module
