Partial Public Class CResultsMgr

    Public Sub New()
    End Sub

    ''' <summary>A results manager for one strategy, set up by Initialize (084 creates it so).</summary>
    Public Sub New(ByVal sResultsPath As String, ByVal sStrategy As String, ByVal oDBResults As DAO.Database)
        Initialize(sResultsPath, sStrategy, oDBResults)
    End Sub

End Class
