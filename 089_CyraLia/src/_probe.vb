Namespace Global.VelnoMex
Public Class CContextMenu
Public Event Click(ByVal sParentId As String, ByVal sId As String)
End Class
Public Class CMenuItem
End Class
End Namespace
Public Class CColorChart
End Class
Public Class ctlTradeScopeSettings
Inherits UserControl
Public Event UpdateTradeScopeTab(ByVal sTradeScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nHorizontalMargin As Integer, ByVal bAdjustVerticalScale As Boolean, ByVal bPlotHistorical As Boolean)
End Class
Public Class frmSeasonality
Inherits Form
End Class
Public Class CChartPanel
End Class
Partial Public Class CChart
Private Enum enuInteractionType
a
End Enum
Private Enum enuTrendType
a
End Enum
Private Class CTrendSerie
End Class
Private Class PriceScale
End Class
Private Class DateScale
End Class
Private Class DrawingTools
End Class
Private Class CChartStateInfo
End Class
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
Partial Public Class CChartTemplate
Public Event ColorChartRuleDeleted(ByVal o As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal nOldColor As Integer)
Public Event ColorChartPriorityChanged(ByVal o As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal n2 As Integer)
End Class
Namespace Global.VelnoMex
Partial Public Class CGDIPlus
Public Event DrawCrosshairs(ByVal bVisible As Boolean, ByVal lX As Integer, ByRef bRefresh As Boolean)
End Class
End Namespace
Partial Public Class CChart
Sub p1() Implements IDisposable.Dispose
End Sub
ReadOnly Property p2 As String Implements IOTAnalyzeNotify.Name, IOTDataNotify.Name, IOTGraph.Name
Get
End Get
End Property
Sub p3(oAnalysis As IAnalyze, nMessage As IOTAnalyzeNotify.enuAnalysisChangedType, nPeriodicity As enuPeriodicity, nCompression As Short) Implements IOTAnalyzeNotify.NotifyChange, IOTAnalyzeNotify.NotifyChangeDSS
End Sub
Sub p4(oAnalysis As IAnalyze, nPeriodicity As enuPeriodicity, nCompression As Short) Implements IOTAnalyzeNotify.NotifyVote, IOTAnalyzeNotify.NotifyVoteDSS
End Sub
ReadOnly Property p5 As Boolean Implements IOTDataNotify.IsChart, IOTGraph.Dirty, IOTGraph.IsEmpty
Get
End Get
End Property
Sub p6(oRTData As IOTRTData, nPeriodicity As enuPeriodicity, nCompression As Short, nNumBars As Integer) Implements IOTDataNotify.NotifyBars
End Sub
Sub p7(oRTData As IOTRTData, nMessage As enuDataChangedType, nPeriodicity As enuPeriodicity, nCompression As Short) Implements IOTDataNotify.NotifyChange
End Sub
Sub p8(oRTData As IOTRTData, bTrade As Boolean, bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
End Sub
Function p9(fX As Single, fY As Single, Ori_X As Single, Ori_Y As Single, Width As Single, Height As Single) As Boolean Implements IOTGraph.DblClick, IOTGraph.Delete
End Function
Function p10(oParent As Object) As Boolean Implements IOTGraph.DoSettings
End Function
Function p11(nPropId As Short) As Object Implements IOTGraph.GetProperties
End Function
Function p12() As Object Implements IOTGraph.GetSettings, IOTGraph.GetTag
End Function
Function p13(oDP As IOTDP, dMinX As Date, dMaxX As Date, fX1 As Single, fY1 As Single, fX2 As Single, fYy As Single) As Boolean Implements IOTGraph.IsOutdated
End Function
Function p14(nKeyCode As Short, nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
End Function
Function p15(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, Ori_X As Single, Ori_Y As Single, Width As Single, Height As Single) As Boolean Implements IOTGraph.MouseDown, IOTGraph.MouseMove, IOTGraph.MouseUp
End Function
Function p16(bScrollUp As Boolean, nKey As Short, fX As Single, fY As Single, Ori_X As Single, Ori_Y As Single) As Boolean Implements IOTGraph.MouseScroll
End Function
Property p17 As IOTDP Implements IOTGraph.DataObject
Property p18 As Integer Implements IOTGraph.GraphScale
Property p19 As Boolean Implements IOTGraph.Selected
ReadOnly Property p20 As IOTPicture Implements IOTGraph.PictureObject, IOTGraphManager.OTPicture
Get
End Get
End Property
ReadOnly Property p21 As enuGraphType Implements IOTGraph.Type
Get
End Get
End Property
Sub p22(Ori_X As Single, Ori_Y As Single, Width As Single, Height As Single, nStartRec As Integer, nEndRec As Integer) Implements IOTGraph.Draw
End Sub
Sub p23(oPicture As IOTPicture, oGraphManager As IOTGraphManager, oDP As IOTDP) Implements IOTGraph.Initialize
End Sub
Sub p24() Implements IOTGraph.Refresh, IOTGraph.Terminate
End Sub
Sub p25(nPropId As Short, oValue As Object) Implements IOTGraph.SetProperties
End Sub
Sub p26(oValue As Object) Implements IOTGraph.SetSettings, IOTGraph.SetTag
End Sub
Function p27(oDP As IOTDP, nPeriodicity As enuPeriodicity, nCompression As Short, sCaption As String, sName As String, nPlotType As enuPlotType, sProgId As String, oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
End Function
Sub p28(oGraph As IOTGraph, nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
End Sub
Sub p29(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
End Sub
Sub p30(oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
End Sub
End Class
Partial Public Class CChartTemplate
Function q1(oDP As COTDPBase, nChartZone As enuPCDChartZone, sArea As String, nStartRec As Integer, nEndRec As Integer, ByRef anColor As Integer()) As Boolean Implements IChartTemplate.GetColorArray
End Function
Sub q2() Implements IDisposable.Dispose
End Sub
Property q3 As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
ReadOnly Property q4 As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
Get
End Get
End Property
ReadOnly Property q5 As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
Get
End Get
End Property
Sub q6(nType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
End Sub
Sub q7(ByRef anType As enumVBAScriptType(), ByRef asProgID As String()) Implements IOTVBAScriptNotify.VBAScriptChanged
End Sub
Sub q8() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall
End Sub
Sub q9(nType As enumVBAScriptType, sProgID As String) Implements IOTVBAScriptNotify.VBAScriptDeleted
End Sub
End Class
