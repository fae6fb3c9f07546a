Option Strict On
Option Explicit On

''' <summary>
''' The data services of the data settings: the service a datafeed's display name stands for.
''' </summary>
Public NotInheritable Class CDataSettings

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The ID of the data service whose name (as the plug-ins list shows it) is sName, compared
    ''' without case; an empty string when no service has that name.
    ''' </summary>
    Public Shared Function GetServiceId(ByVal sName As String) As String
        If String.IsNullOrEmpty(sName) Then Return String.Empty
        Dim oPlugins As New VelnoMex.CPlugins
        Dim asIDs() As String = oPlugins.GetDataServiceIDs()
        If asIDs Is Nothing Then Return String.Empty
        For Each sID As String In asIDs
            If String.Compare(oPlugins.Name(sID), sName, True) = 0 Then Return sID
        Next
        Return String.Empty
    End Function

End Class
