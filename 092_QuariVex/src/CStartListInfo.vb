''' <summary>
''' Bundles three public strings, Id, Name and Profile, filled in by the constructor.
''' </summary>
Class CStartListInfo
    Public Id As String
    Public Name As String
    Public Profile As String

    Sub New(sId As String, sName As String, sProfile As String)
        Id = sId
        Name = sName
        Profile = sProfile
    End Sub
End Class
