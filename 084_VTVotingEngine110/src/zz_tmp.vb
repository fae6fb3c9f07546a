' TEMPORARY - delete
Namespace Global.MicroPred
    Public Class clsNetwork
    End Class
End Namespace
Public Interface INSOptimize
End Interface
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
