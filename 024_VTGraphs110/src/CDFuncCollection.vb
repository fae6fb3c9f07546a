Imports ZenveLor

Partial Public Class CDFuncCollection
    Inherits ZenveLor.CDFuncCollectionBase


End Class
