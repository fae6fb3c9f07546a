' TEMPORARY - delete
Namespace Global.MicroPred
    Public Class clsNetwork
    End Class
End Namespace
Namespace Global.VelnoMex
    Public Class ctlDropDownButton : Inherits Button
        Public Event DropdownClick As EventHandler
        Public Property ButtonText As String
        Public Sub ShowContextMenu()
        End Sub
    End Class
End Namespace
Public Class ctlBlockSystemRanking : Inherits UserControl
End Class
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
Partial Public MustInherit Class CBlockScoring
    Public Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    End Sub
End Class
