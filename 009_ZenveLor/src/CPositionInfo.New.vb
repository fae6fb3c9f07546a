Option Explicit On
Option Strict On

Partial Public Class CPositionInfo
    ''' <summary>
    ''' oDP gives the option data the lookups use; bHistorical picks its historical or live table.
    ''' </summary>
    Public Sub New(ByVal oDP As CNSDPBase, ByVal bHistorical As Boolean)
        moDP = oDP
        mbHistorical = bHistorical
    End Sub
End Class
