Namespace Global.VelnoMex
Public Class CContextMenu
Public Event Click(ByVal sParentId As String, ByVal sId As String)
End Class
Public Class CMenuItem
End Class
End Namespace
Public Class ctlTradeScopeSettings
Inherits UserControl
Public Event UpdateTradeScopeTab(ByVal sTradeScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nHorizontalMargin As Integer, ByVal bAdjustVerticalScale As Boolean, ByVal bPlotHistorical As Boolean)
End Class
Public Class frmSeasonality
Inherits Form
End Class
Public Class CRTData
End Class
Public Class CAnalyze
End Class
Public Class CDP
End Class
Public Class CVotingEngineLib
End Class
Namespace Global.VTVotingEngine110
Public Class CVotingEngineLib
End Class
End Namespace
Namespace Global.VelnoMex
Partial Public Class CGDIPlus
Public Event DrawCrosshairs(ByVal bVisible As Boolean, ByVal lX As Integer, ByRef bRefresh As Boolean)
End Class
End Namespace
