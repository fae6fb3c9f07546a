Imports System.IO

''' <summary>A program folder of its own for a test: the utilities' AppPath and error log point there.</summary>
Friend Module TestFolder
    Friend Function NewProgramFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "velnomex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        VelnoMex.modAppUtils.AppPath = sDir
        ZenveLor.modOTError.InitError(sDir, "VelnoMex.log")
        Return sDir
    End Function
End Module
