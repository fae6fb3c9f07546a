' Declares the owner of the graphs on a picture. Graphs are added into a chart zone and deleted,
' system plots are created from an IOTDP and deleted, and the selected graph, the picture and the
' graph mode are exposed. Its mouse and key members take only a position, without the origin and
' size that the matching IOTGraph members receive.
Imports System.Runtime.InteropServices

<Guid("482688C0-8844-4F89-B7D1-0813FE817E80")> _
Public Interface IOTGraphManager

    Sub AddGraph(ByVal oGraph As ZenveLor.IOTGraph, ByVal nChartZone As enuPCDChartZone)
    ''' <summary>
    ''' DeleteGraph takes an Object ByRef, unlike AddGraph, so an implementation is able to
    ''' overwrite the caller's variable.
    ''' </summary>
    Sub DeleteGraph(ByRef oGraph As Object)
    Function CreateSystemPlot(ByVal oDP As ZenveLor.IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, _
                              ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As ZenveLor.IOTSystemPlotEx
    Sub DeleteSystemPlot(ByVal oSystemPlot As ZenveLor.IOTSystemPlotEx)
    ReadOnly Property SelectedGraph() As ZenveLor.IOTGraph
    ReadOnly Property OTPicture() As ZenveLor.IOTPicture
    Property GraphMode() As enuPCDGraphMode
    Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
    Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean
    Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
    Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean
    Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean

End Interface
