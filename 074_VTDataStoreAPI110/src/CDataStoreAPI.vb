''' <summary>
''' The data store that CDataStoreLib.Initialize opens into goDataStore and Terminate disposes. It
''' holds what the results of a session need beyond CResultsMgr: nothing so far, as no caller
''' reads goDataStore.
''' </summary>
Public Class CDataStoreAPI

    Public Sub Initialize()
    End Sub

    Public Sub Dispose()
    End Sub

End Class
