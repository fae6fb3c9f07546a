Imports System.IO

''' <summary>Reads and writes a script file's text.</summary>
Friend NotInheritable Class CFile

    ''' <summary>The file's text; "" when there is no file.</summary>
    Friend Shared Function Load(ByVal sPath As String) As String
        If Not File.Exists(sPath) Then Return ""
        Return File.ReadAllText(sPath)
    End Function

    Friend Shared Sub Save(ByVal sPath As String, ByVal sText As String)
        File.WriteAllText(sPath, sText)
    End Sub

End Class
