''' <summary>
''' Holds one shared CDataStoreAPI reference, which stays Nothing until some code assigns it.
''' </summary>
Public Module modGlobals
    Public goDataStore As CDataStoreAPI
End Module
