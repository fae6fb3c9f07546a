Option Strict Off
Option Explicit On

Partial Public MustInherit Class COTDPBase
    Public MustOverride Property ProfitData() As IProfitData
End Class
