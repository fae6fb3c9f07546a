Option Explicit On

Partial Public Class CResultSymbolMgr

    ''' <summary>
    ''' The results database whose SymbolInfo table it keeps (096 COrders creates it so; nothing
    ''' else sets the database it queries).
    ''' </summary>
    Public Sub New(ByVal oDBResults As DAO.Database)
        MyBase.New()
        moDBResults = oDBResults
    End Sub
End Class
