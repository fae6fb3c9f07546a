' TEMPORARY - delete
Public Structure TypeSymbolFilter
    Dim x As Integer
End Structure
Public MustInherit Class CBlockGASignals : Inherits CStrategyBlockBase
    Public Enum enuCannedAccuracy
        a
    End Enum
    Public Sub ResetGAData()
    End Sub
End Class
