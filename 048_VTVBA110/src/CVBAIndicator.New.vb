Imports System.IO

Partial Class CVBAIndicator

    ''' <summary>
    ''' The wrapper of an indicator script (a quick indicator binds alike), with no lines or parameters until the
    ''' script's init gives them: it registers for compile notifications, then binds the script's
    ''' procedures (module "_mod" plus the file name), as CVBAFilter does.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal bQuickIndicator As Boolean)
        mnNumObjects += 1
        msCompileKey = "CVBAIndicator_" & mnNumObjects.ToString
        msPath = sPath
        Dim sName As String = Path.GetFileNameWithoutExtension(sPath)
        InitializeDescription(0, sName, sName, sName)
        ResetLines()
        ResetParameters()
        goIDE.AddCompileNotification(Me)
        GetDelegate()
    End Sub

End Class
