Imports System.IO

Partial Class CVBAMeasurement

    ''' <summary>
    ''' The wrapper of a measurement script: it registers for compile notifications, then binds the
    ''' script's function (module "_mod" plus the file name), as CVBAFilter does.
    ''' </summary>
    Public Sub New(ByVal sPath As String)
        Set_BARSBACK()
        mnNumObjects += 1
        msCompileKey = "CVBAMeasurement_" & mnNumObjects.ToString
        msPath = sPath
        Dim sName As String = IO.Path.GetFileNameWithoutExtension(sPath)
        InitializeDescription(0, sName, sName, sName)
        goIDE.AddCompileNotification(Me)
        GetDelegate()
    End Sub

End Class
