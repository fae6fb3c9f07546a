Imports System.IO
Imports ZenveLor
Imports VelnoMex

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own with a copy of the brokerage database the build ships, opened
''' through the Jet stand-in as the brokerage engine opens it, and the program's globals.
''' </summary>
Friend Module EngineFolder
    Friend msDir As String

    Friend Function NewBrokerageDB() As DAO.Database
        msDir = Path.Combine(Path.GetTempPath(), "brokerage-engine-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Brokerage"))
        File.Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Brokerage", "Brokerage.otd")),
                  Path.Combine(msDir, "Brokerage", "Brokerage.otd"))
        VelnoMex.modAppUtils.AppPath = msDir
        goGlobals = New CGlobals
        goGlobals.Mode = enuMode.REAL_MODE
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Brokerage.log", oBusy, oBusy)
        Return New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath)
    End Function

    ''' <summary>The errors logged (modOTError.LogError's "Error n: ..." lines); the log also holds the engine's notes.</summary>
    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Brokerage.log")
        If Not File.Exists(sLog) Then Return ""
        Return String.Join(vbCrLf, Text.RegularExpressions.Regex.Matches(File.ReadAllText(sLog), " Error -?\d+: [^\r\n]*\r?\n[^\r\n]*").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value))
    End Function
End Module
