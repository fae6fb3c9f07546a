' Exposes the line colors to IZalviRo by index. LineColor reads and writes manLineColor directly,
' LineColorDefault only reads manLineColorDefault, and an index outside either array throws.
Option Strict On
Option Explicit On

Partial Public MustInherit Class CPlottableBase

    Private Property IZalviRo_LineColor(ByVal nIndex As Integer) As Integer Implements IZalviRo.LineColor
        Get
            Return manLineColor(nIndex)
        End Get
        Set(ByVal nColor As Integer)
            manLineColor(nIndex) = nColor
        End Set
    End Property

    Private ReadOnly Property IZalviRo_LineColorDefault(ByVal nIndex As Integer) As Integer Implements IZalviRo.LineColorDefault
        Get
            Return manLineColorDefault(nIndex)
        End Get
    End Property

End Class
