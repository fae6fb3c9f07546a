Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VTProcess110
Imports CyraLia

''' <summary>
''' A chart in one of the program's windows: the window's GDI+ surface (103's CGDIPlus, put on
''' the window when its handle is made) with the chart (089's CChart) on it, bound to a symbol's
''' data object from the data server and to its analysis (whose strategies' signals the chart
''' draws). The window's events (size, paint, mouse, wheel, keys) come
''' here by the window's id.
''' </summary>
Friend Class CChartWindow

    Friend ReadOnly WindowID As Short
    Friend ReadOnly Window As IWindowInfo
    Private moSurface As CGDIPlus
    Private ReadOnly moChart As New CChart
    Private moRTData As CRTData
    ''' <summary>The symbol's analysis, which the chart's plots of trade plans ask for.</summary>
    Private moAnalysis As CAnalyze
    Private mtSymbol As tSymbol
    Private mnPeriodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily
    Private mnCompression As Short = 1
    Private mfLastX, mfLastY As Single

    Friend Sub New(ByVal nWindowID As Short, ByVal oWindow As IWindowInfo)
        WindowID = nWindowID
        Window = oWindow
    End Sub

    ''' <summary>The window's handle is made: the surface goes on it and the chart on the surface.</summary>
    Friend Sub Attach(ByVal hWnd As Integer)
        Dim oControl As Control = Control.FromHandle(New IntPtr(hWnd))
        If oControl Is Nothing Then Exit Sub
        If Not moSurface Is Nothing AndAlso moSurface.Surface Is oControl Then Exit Sub
        moSurface = New CGDIPlus
        moSurface.Initialize(oControl)
        CType(moSurface, IOTGraphManager).AddGraph(moChart, enuPCDChartZone.enuChartZonePricePlot)
    End Sub

    Friend ReadOnly Property Chart() As CChart
        Get
            Return moChart
        End Get
    End Property

    Friend ReadOnly Property Symbol() As tSymbol
        Get
            Return mtSymbol
        End Get
    End Property

    Friend ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Friend ReadOnly Property Compression() As Short
        Get
            Return mnCompression
        End Get
    End Property

    Friend ReadOnly Property Data() As CRTData
        Get
            Return moRTData
        End Get
    End Property

    ''' <summary>
    ''' The chart shows the symbol in the timeframe: the data server's object of the symbol (from
    ''' its data source), the timeframe's bars, and the chart's title on the window.
    ''' </summary>
    Friend Sub ShowSymbol(ByVal tSymbol As tSymbol, ByVal sDataSource As String, ByVal sDataPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim oOld As CRTData = moRTData
        mtSymbol = tSymbol
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        With tSymbol
            moRTData = modMain.goDataServer.GetReferenceVTEx(.sSymbol, If(Len(.sDisplaySymbol) > 0, .sDisplaySymbol, .sSymbol), .sName, .sCountry, .sExchange, .sGroup, .nSymbolType, sDataSource, sDataPath, True, True, moChart, Nothing)
        End With
        If Not moRTData Is Nothing Then moRTData.RequestAllMissingData(False, 0, True, CPeriod.IsIntradayPeriodicity(nPeriodicity))
        ' The symbol's analysis (its signals, stops and patterns on the chart).
        If Not moAnalysis Is Nothing Then modMain.goAnalyzeServer.FreeReference(moAnalysis, moChart)
        With tSymbol
            moAnalysis = If(modMain.goAnalyzeServer Is Nothing, Nothing, modMain.goAnalyzeServer.GetReference(.sSymbol, .sCountry, .sExchange, .nSymbolType, moChart))
        End With
        moChart.Initialize(moRTData, If(moRTData Is Nothing, Nothing, moRTData.DPObject(nPeriodicity, nCompression)), moAnalysis, tSymbol, tSymbol, nPeriodicity, nCompression)
        ' The template's look (the signals' row among its visible parts) holds from the chart's first drawing.
        moChart.ApplyTemplate(False, False, CChartTemplate.enuTemplateUpdate.enuMainGraph)
        If Not oOld Is Nothing AndAlso Not oOld Is moRTData Then modMain.goDataServer.FreeReference(oOld, moChart)
        Window.Refresh()
        Render()
    End Sub

    ''' <summary>The bars of the timeframe, once the data object has them.</summary>
    Friend Sub Rebind()
        If moRTData Is Nothing Then Exit Sub
        Dim oDP As IOTDP = moRTData.DPObject(mnPeriodicity, mnCompression)
        If oDP Is Nothing Then Exit Sub
        moChart.Initialize(moRTData, oDP, moAnalysis, mtSymbol, mtSymbol, mnPeriodicity, mnCompression)
        Render()
    End Sub

    ''' <summary>The chart's bars (0 before the data is loaded).</summary>
    Friend ReadOnly Property NumBars() As Integer
        Get
            If moRTData Is Nothing Then Return 0
            Dim oDP As IOTDP = moRTData.DPObject(mnPeriodicity, mnCompression)
            Return If(oDP Is Nothing, 0, oDP.NumRec)
        End Get
    End Property

    Friend Sub Render()
        If Not moSurface Is Nothing Then moSurface.Render()
    End Sub

    ''' <summary>Drawn again when something changed (the render timer).</summary>
    Friend Sub RenderIfDirty()
        If moChart.Dirty Then
            ' New bars reach the data object after the chart was bound: take them.
            If NumBars > 0 AndAlso CType(moChart, IGalmeLia).NumRec = 0 Then Rebind() Else Render()
        End If
    End Sub

    Friend Sub Resize()
        If moSurface Is Nothing Then Exit Sub
        moSurface.Resize()
        moSurface.Render()
    End Sub

    Friend Function MouseDown(ByVal nButton As Short, ByVal nShift As Short, ByVal fX As Single, ByVal fY As Single) As Boolean
        mfLastX = fX : mfLastY = fY
        If moSurface Is Nothing Then Return False
        Return moSurface.MouseDown(CType(nButton, enuMouseButtons), CType(nShift, enuKeyMasks), fX, fY)
    End Function

    Friend Function MouseMove(ByVal nButton As Short, ByVal nShift As Short, ByVal fX As Single, ByVal fY As Single) As Boolean
        mfLastX = fX : mfLastY = fY
        If moSurface Is Nothing Then Return False
        Return moSurface.MouseMove(CType(nButton, enuMouseButtons), CType(nShift, enuKeyMasks), fX, fY)
    End Function

    Friend Function MouseUp(ByVal nButton As Short, ByVal nShift As Short, ByVal fX As Single, ByVal fY As Single) As Boolean
        If moSurface Is Nothing Then Return False
        Return moSurface.MouseUp(CType(nButton, enuMouseButtons), CType(nShift, enuKeyMasks), fX, fY)
    End Function

    ''' <summary>The wheel scrolls the chart's bars.</summary>
    Friend Function MouseWheel(ByVal nShift As Short, ByVal nDelta As Integer, ByVal fX As Single, ByVal fY As Single) As Boolean
        If Not CType(moChart, IOTGraph).MouseScroll(nDelta > 0, nShift, fX, fY, 0, 0) Then Return False
        Render()
        Return True
    End Function

    Friend Function DoubleClick() As Boolean
        If moSurface Is Nothing Then Return False
        Return CType(moSurface, IOTGraphManager).DoubleClick(mfLastX, mfLastY)
    End Function

    Friend Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As Short) As Boolean
        If moSurface Is Nothing Then Return False
        Return CType(moSurface, IOTGraphManager).KeyDown(nKeyCode, CType(nShift, enuKeyMasks))
    End Function

    ''' <summary>A drawing tool for the next clicks on the chart.</summary>
    Friend Sub SetGraphMode(ByVal nMode As enuPCDGraphMode)
        If Not moSurface Is Nothing Then CType(moSurface, IOTGraphManager).GraphMode = nMode
        CType(moChart, IOTGraphManager).GraphMode = nMode
    End Sub

    ''' <summary>The chart lets go of its data and its surface.</summary>
    Friend Sub Close()
        If Not moRTData Is Nothing Then modMain.goDataServer.FreeReference(moRTData, moChart)
        moRTData = Nothing
        If Not moAnalysis Is Nothing Then modMain.goAnalyzeServer.FreeReference(moAnalysis, moChart)
        moAnalysis = Nothing
        If Not moSurface Is Nothing Then moSurface.Terminate()
        moSurface = Nothing
    End Sub
End Class
