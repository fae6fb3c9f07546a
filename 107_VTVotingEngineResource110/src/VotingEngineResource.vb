' The handle on the resource assembly. The callers create one and read the embedded pictures
' through its type's assembly (oRes.GetType.Assembly.GetManifestResourceStream(name)); it has
' no members of its own. Stream returns a picture by its short name ("Long.ico").
Public Class VotingEngineResource

    Public Const Prefix As String = "VTVotingEngineResource110."

    Public Function Stream(ByVal sName As String) As System.IO.Stream
        Return GetType(VotingEngineResource).Assembly.GetManifestResourceStream(Prefix & sName)
    End Function

    Public Shared ReadOnly Property Names As String()
        Get
            Return GetType(VotingEngineResource).Assembly.GetManifestResourceNames()
        End Get
    End Property

End Class
