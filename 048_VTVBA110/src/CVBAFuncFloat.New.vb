Imports System.IO
Imports VTLanguage110

Partial Class CVBAFuncFloat

    ''' <summary>
    ''' The wrapper of a float function script (sPath may be its bare name), with no lines or parameters until the
    ''' script's init gives them: it registers for compile notifications, then binds the script's
    ''' procedures (module "_mod" plus the file name), as CVBAFilter does.
    ''' </summary>
    Public Sub New(ByVal sPath As String)
        matInitType = New Type() {GetType(IVBAPlottable)}
        matParamType = New Type() {GetType(Single()), GetType(Boolean)}
        mnNumObjects += 1
        msCompileKey = "CVBAFuncFloat_" & mnNumObjects.ToString
        msPath = sPath
        Dim sName As String = Path.GetFileNameWithoutExtension(sPath)
        InitializeDescription(0, sName, sName, sName)
        ResetLines()
        ResetParameters()
        goIDE.AddCompileNotification(Me)
        GetDelegate()
    End Sub

End Class
