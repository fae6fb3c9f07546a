Imports System.IO

''' <summary>
''' A program folder and an empty strategy database of its own for a test, with the error log and
''' the progress object (goProcess) handed in as the program's launcher does through CBaseLib.
''' </summary>
Friend Module StrategyFolder
    Friend Const JET As String = "Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source="

    Friend Function NewStrategy() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "solvers-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        VelnoMex.modAppUtils.AppPath = sDir
        Dim oBusy As New VelnoMex.CBusy
        Call New ZenveLor.CBaseLib().InitError(sDir, "Solvers.log", oBusy, oBusy)
        Dim sPath As String = Path.Combine(sDir, "Strategy.ots")
        VelnoMex.modUtility.goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        Return sPath
    End Function

    Friend Function Execute(ByVal sPath As String, ByVal sSQL As String) As Integer
        Using oConn As New VelnoMex.CADOConnection(JET & sPath)
            oConn.Open()
            Return oConn.ExecuteNonQuery(sSQL)
        End Using
    End Function
End Module
