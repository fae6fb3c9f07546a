''' <summary>
''' The base of the drawing libraries' function collections (024 CDFuncCollection).
''' </summary>
Public MustInherit Class CDFuncCollectionBase
End Class
