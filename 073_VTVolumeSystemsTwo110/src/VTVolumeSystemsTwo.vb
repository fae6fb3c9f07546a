''' <summary>
''' Defines four trading systems and one library descriptor on the host's base classes. In each
''' system, CreateSignals (for a caller-chosen record range) and CreatePlot (for every record) both
''' call a private RunSignals. RunSignals computes a volume-based indicator series and writes
''' signals into the supplied signals object. It draws lines, scale and signals only when asked to
''' plot. Two systems signal on a crossover of two series, and the other two find pivots on the
''' indicator and pass them, with price arrays, to a shared divergence routine. Every overridden
''' member wraps its body in the same filtered Try/Catch, which logs native exception details.
''' </summary>
Public Class VolumeFlowCrossSystem
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Flow Cross", "VFOC", "Long when the fast volume flow crosses above the slow one, short when it crosses below.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassOscillator)
        ' There are three period parameters, read by index in WarmupPeriod and RunSignals: 0 is
        ' the period count, 1 the fast smoothing and 2 the slow smoothing (defaults 5, 12, 26).
        ' Reordering them would change both methods.
        InitializeParameters(3, New String() {"Periods", "Fast Smoothing", "Slow Smoothing"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {5, 12, 26})
        ' Style index 0 draws the fast line and index 1 the slow line in RunSignals.
        InitializeDisplaySettings(2, New String() {"Fast Volume Flow", "Slow Volume Flow"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' The warmup is the largest of the three periods, so the defaults give max(26, max(5,
            ' 12)) = 26. RunSignals uses this value minus one as its start offset.
            Return System.Math.Max(CInt(ParameterValue(2)), System.Math.Max(CInt(ParameterValue(0)), CInt(ParameterValue(1))))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ' The catch runs only when the filter call returns True; otherwise the exception keeps
            ' propagating. sNativeInfo starts empty and is appended to the logged stack text. The
            ' function ends without a Return here, so the caller receives 0.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'WarmupPeriod

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' This path produces signals only, over the caller's range. oPlot is Nothing and bPlot
            ' is False, so RunSignals never touches the plot object.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Plotting covers records 0 to NumRec - 1. With zero records, lEndRec is -1 and
            ' RunSignals returns at its first check.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.IOTSignals, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal bPlot As Boolean)

        Dim afSlow() As Single = Nothing
        Dim afMaxArr() As Single
        Dim afMinArr() As Single
        Dim afFast() As Single = Nothing
        Dim bIgnore As Boolean
        Dim iNumRec As Integer
        Dim iWarmup As Integer
        Dim oInd As ZenveLor.CIndicatorBase

        If lEndRec < lStartRec Then Return
        ' If the fast smoothing is not strictly shorter than the slow one, the method returns
        ' early and oSignals is left unchanged. The defaults pass because 12 < 26.
        If mafParamValue(1) >= mafParamValue(2) Then Return

        ' This is the offset of the first record that gets signals or lines: the largest period
        ' minus one, so 26 - 1 = 25 with the defaults.
        iWarmup = Math.Max(CInt(mafParamValue(2)), Math.Max(CInt(mafParamValue(0)), CInt(mafParamValue(1)))) - 1

        ' This check needs at least one record after warmup. With lStartRec 0 and the defaults,
        ' lEndRec must be 25 or more; a range of 0 to 20 returns here.
        If lStartRec + iWarmup > lEndRec Then Return

        ' The count is inclusive, so records 0 to 99 give 100. It is used as the length for the
        ' min/max scale arrays.
        iNumRec = lEndRec - lStartRec + 1

        ' One indicator object computes both series. The period and the fast smoothing are set
        ' first, and later only the smoothing is changed, so the fast call must come before the
        ' slow one.
        oInd = New CVolumeFlowOscillator()
        oInd.ParameterValue(0) = CInt(mafParamValue(0))
        oInd.ParameterValue(1) = CInt(mafParamValue(1))
        ' The same array variable is passed for both output arguments. A failure returns before
        ' any signals are written.
        If Not oInd.GetEntryFilterData(oDP, oIndicators, afFast, afFast, bIgnore) Then Return

        oInd.ParameterValue(1) = CInt(mafParamValue(2))
        ' Parameter 0 still holds the period set above. Both series must exist before the
        ' crossover step, which starts at lStartRec + iWarmup and takes fast as the first series
        ' and slow as the second.
        If Not oInd.GetEntryFilterData(oDP, oIndicators, afSlow, afSlow, bIgnore) Then Return

        'SIGNALS
        CrossoverSignals(lStartRec + iWarmup, lEndRec, afFast, afSlow, oSignals)

        If bPlot = True Then
            ' The scale bounds are built from both series over the requested range so the two
            ' lines share one vertical scale. They are computed before any drawing because every
            ' draw call below takes them.
            afMinArr = oIndicators.indMinArray(lStartRec, iNumRec, afFast, afSlow)
            afMaxArr = oIndicators.indMaxArray(lStartRec, iNumRec, afFast, afSlow)
            oPlot.PlotFullScaleAuto(afMinArr, afMaxArr)
            ' Lines start at the warmup offset, the same record where crossover signals begin.
            oPlot.PlotFullIndicator(lStartRec + iWarmup, lEndRec, afFast, manLineColor(0), manLineStyle(0), manLineWidth(0), afMinArr, afMaxArr)
            oPlot.PlotFullIndicator(lStartRec + iWarmup, lEndRec, afSlow, manLineColor(1), manLineStyle(1), manLineWidth(1), afMinArr, afMaxArr)
            ' Signals are drawn last, against the same bounds as the lines.
            oPlot.PlotFullSignals(oSignals, afMinArr, afMaxArr)
        End If

    End Sub

End Class

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    ''' <summary>
    ''' Passes the log path and file name to the shared error module's own InitError.
    ''' </summary>
    Public Overloads Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overloads Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Returns a fixed numeric identifier, unchanged on every call.
                Return 231
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' This is the library's display name. MenuCategory below returns a separate
                ' grouping string.
                Return "Volume Systems 2"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "Volume Systems"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

End Class

''' <summary>
''' A divergence system on the volume flow oscillator. It finds low and high pivots on the
''' oscillator, then hands them with price highs and lows to the shared divergence routine, which
''' writes the signals.
''' </summary>
Public Class CSystemVFOD
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Flow Divergence", "VFOD", "Long on a bullish and short on a bearish divergence between the price and the volume flow oscillator.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassDivergence)
        ' Parameters 0 and 1 (period, smoothing) feed the oscillator. Parameters 2–3 and 4–5 are
        ' sensitivity/period pairs for the first and second GetWTPivots calls. Parameter 6 is the
        ' integer tolerance given to the divergence routine. The defaults are 20, 5, 1, 14, 1, 14,
        ' 3.
        InitializeParameters(7, New String() {"Periods", "Smoothing", "Indicator Pivot Sensitivity", "Indicator Pivot Periods", "Price Pivot Sensitivity", "Price Pivot Periods", "Tolerance"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeInteger}, New Single() {20, 5, 1, 14, 1, 14, 3})
        ' Style index 0 draws the oscillator line and index 2 the pivot lines. The full style
        ' arrays are also passed to the divergence routine.
        InitializeDisplaySettings(3, New String() {"Volume Flow", "Divergence", "Pivots"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' The warmup is the period parameter alone, 20 by default. RunSignals applies no
            ' warmup offset of its own.
            Return CInt(ParameterValue(0))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.IOTSignals, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal bPlot As Boolean)

        ' Returns on an inverted range or when the range ends before record 0. From CreatePlot
        ' with zero records, lEndRec is -1, so nothing runs.
        If (lStartRec > lEndRec) OrElse (lEndRec < 0) Then Return

        Dim afVol() As Single = Nothing
        Dim alLowL() As Integer
        Dim alLowR() As Integer
        Dim alHigL() As Integer
        Dim alHigR() As Integer
        Dim bIgnore As Boolean
        Dim oInd As ZenveLor.CIndicatorBase

        oInd = New CVolumeFlowOscillator()
        oInd.ParameterValue(0) = CInt(mafParamValue(0))
        oInd.ParameterValue(1) = CInt(mafParamValue(1))
        ' The oscillator is computed with the period and smoothing parameters. If it fails, no
        ' pivots or signals are produced.
        If Not oInd.GetEntryFilterData(oDP, oIndicators, afVol, afVol, bIgnore) Then Return

        ' The pivot arrays are sized to every record in the data set (indices 0 to NumRec - 1),
        ' regardless of lStartRec and lEndRec.
        ReDim alLowL(0 To (oDP.NumRec - 1))
        ReDim alLowR(0 To (oDP.NumRec - 1))
        ReDim alHigL(0 To (oDP.NumRec - 1))
        ReDim alHigR(0 To (oDP.NumRec - 1))

        If bPlot = True Then
            ' The oscillator line is drawn over the requested range, with the oscillator array
            ' itself given as both scale bounds.
            oPlot.PlotFullIndicator(lStartRec, lEndRec, afVol, manLineColor(0), manLineStyle(0), manLineWidth(0), afVol, afVol)
        End If

        ' The first pivot pass uses parameters 2 and 3, fills the low arrays and passes False. If
        ' either pass fails, the method returns before any divergence signals.
        If GetWTPivots(oDP, afVol, oIndicators, ParameterValue(2), CInt(ParameterValue(3)), alLowL, alLowR, False, oPlot, bPlot, manLineColor(2), manLineStyle(2), manLineWidth(2)) = False Then Return
        ' The second pass uses parameters 4 and 5, fills the high arrays and passes True. Both
        ' passes read the oscillator array, and when plotting they draw with style index 2.
        If GetWTPivots(oDP, afVol, oIndicators, ParameterValue(4), CInt(ParameterValue(5)), alHigL, alHigR, True, oPlot, bPlot, manLineColor(2), manLineStyle(2), manLineWidth(2)) = False Then Return

        ' This call combines the oscillator, price highs and lows, the ArrTBO array, tolerance
        ' from parameter 6 and all four pivot arrays over the requested range. The cast to the
        ' derived data type throws if oDP is not that type, and the exception goes to the caller's
        ' Try.
        VolumeSystemsDivergence(lStartRec, lEndRec, afVol, oDP.ArrHigh(), oDP.ArrLow(), CType(oDP, ZenveLor.COTDPBase).ArrTBO, CInt(mafParamValue(6)), alLowL, alLowR, alHigL, alHigR, bPlot, afVol, afVol, oSignals, oPlot, manLineColor, manLineStyle, manLineWidth)

        If bPlot = True Then
            ' The scale is set from the oscillator array alone, then the signals are drawn against
            ' it.
            oPlot.PlotFullScaleAuto(afVol, afVol)
            oPlot.PlotFullSignals(oSignals, afVol, afVol)
        End If

    End Sub

End Class

''' <summary>
''' Crossover system between the volume weighted MACD and an exponential moving average of it, which
''' serves as the signal line.
''' </summary>
Public Class CSystemVMACDC
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Weighted MACD Cross", "VMACDC", "Long when the volume weighted MACD crosses above its signal line, short when it crosses below.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassMovingAverage)
        ' Index 0 holds the signal periods (9), 1 the short periods (12) and 2 the long periods
        ' (26). RunSignals maps 1 and 2 onto the MACD's own parameters 0 and 1.
        InitializeParameters(3, New String() {"Signal Periods", "Short Periods", "Long Periods"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {9, 12, 26})
        InitializeDisplaySettings(2, New String() {"VWMACD", "Signal"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' The warmup is the largest of the three periods, 26 with the defaults. RunSignals
            ' starts signals at this value minus one.
            Return System.Math.Max(CInt(ParameterValue(2)), System.Math.Max(CInt(ParameterValue(0)), CInt(ParameterValue(1))))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'WarmupPeriod

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.IOTSignals, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal bPlot As Boolean)

        Dim afArr1() As Single = Nothing
        Dim afVol() As Single = Nothing
        Dim iWarmup As Integer
        Dim iNumRec As Integer
        Dim bIgnore As Boolean
        Dim oInd As ZenveLor.CIndicatorBase
        Dim afMinArr() As Single
        Dim afMaxArr() As Single

        If lEndRec < lStartRec Then Return
        ' The short period must be strictly shorter than the long one; otherwise nothing is
        ' computed.
        If mafParamValue(1) >= mafParamValue(2) Then Return

        ' This gives 25 with the defaults, so signals and lines begin 25 records after lStartRec.
        iWarmup = CInt(Math.Max(CInt(mafParamValue(2)), Math.Max(CInt(mafParamValue(0)), CInt(mafParamValue(1))))) - 1

        ' For example, with lStartRec 10 the range must reach record 35.
        If lStartRec + iWarmup > lEndRec Then Return

        iNumRec = lEndRec - lStartRec + 1

        oInd = New CVolWeightedMACD()
        ' System parameter 1 becomes MACD parameter 0 and system parameter 2 becomes MACD
        ' parameter 1.
        oInd.ParameterValue(0) = CInt(mafParamValue(1))
        oInd.ParameterValue(1) = CInt(mafParamValue(2))
        If oInd.GetEntryFilterData(oDP, oIndicators, afVol, afVol, bIgnore) = False Then Return

        ' The signal line is an exponential moving average of the MACD series over the requested
        ' range, using parameter 0 as its period. It is written into afArr1, and the crossover
        ' step needs it, so a failure stops here.
        If oIndicators.indExpMovAvg(lStartRec, iNumRec, afVol, CInt(mafParamValue(0)), afArr1) = False Then Return

        'SIGNALS
        CrossoverSignals(lStartRec + iWarmup, lEndRec, afVol, afArr1, oSignals)

        If bPlot = True Then
            ' The min and max bounds span both the signal line and the MACD so both share one
            ' scale.
            afMinArr = oIndicators.indMinArray(lStartRec, iNumRec, afArr1, afVol)
            afMaxArr = oIndicators.indMaxArray(lStartRec, iNumRec, afArr1, afVol)
            oPlot.PlotFullScaleAuto(afMinArr, afMaxArr)
            ' Style 0 draws the MACD and style 1 the signal line, both starting at the warmup
            ' offset.
            oPlot.PlotFullIndicator(lStartRec + iWarmup, lEndRec, afVol, manLineColor(0), manLineStyle(0), manLineWidth(0), afMinArr, afMaxArr)
            oPlot.PlotFullIndicator(lStartRec + iWarmup, lEndRec, afArr1, manLineColor(1), manLineStyle(1), manLineWidth(1), afMinArr, afMaxArr)
            oPlot.PlotFullSignals(oSignals, afMinArr, afMaxArr)
        End If

    End Sub

End Class

''' <summary>
''' Divergence system on the volume weighted MACD. It follows the same pivot-then-divergence flow as
''' the volume flow divergence system, with the MACD series in place of the oscillator.
''' </summary>
Public Class CSystemVMACDD
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Weighted MACD Divergence", "VMACDD", "Long on a bullish and short on a bearish divergence between the price and the volume weighted MACD.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassDivergence)
        ' Parameters 0 and 1 are the MACD short and long periods (12, 26). Parameters 2–5 are the
        ' two sensitivity/period pairs for the pivot passes, and 6 is the divergence tolerance.
        InitializeParameters(7, New String() {"Short Periods", "Long Periods", "Indicator Pivot Sensitivity", "Indicator Pivot Periods", "Price Pivot Sensitivity", "Price Pivot Periods", "Tolerance"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeInteger}, New Single() {12, 26, 1, 14, 1, 14, 3})
        InitializeDisplaySettings(3, New String() {"VWMACD", "Divergence", "Pivots"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' The warmup is the larger of the two MACD periods, 26 by default.
            Return System.Math.Max(CInt(ParameterValue(0)), CInt(ParameterValue(1)))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'WarmupPeriod

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.IOTSignals, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal bPlot As Boolean)

        Dim iWarmup As Integer                   'Do not change these lines
        Dim iNumRec As Integer                    'Do not change these lines
        Dim oIndMACD As ZenveLor.CIndicatorBase
        Dim bIgnore As Boolean
        Dim afVol() As Single = Nothing

        ' iNumRec acts as a flag here, not a count: 0 means the range is usable and 1 means
        ' everything is skipped. For example, CreatePlot with zero records gives lEndRec -1, hence
        ' 1.
        If (lStartRec <= lEndRec) AndAlso (lEndRec >= 0) Then iNumRec = 0 Else iNumRec = 1

        If iNumRec = 0 Then

            oIndMACD = New CVolWeightedMACD()
            oIndMACD.ParameterValue(0) = CInt(mafParamValue(0))
            ' Unlike the crossover system, this passes system parameters 0 and 1 straight through
            ' to the MACD.
            oIndMACD.ParameterValue(1) = CInt(mafParamValue(1))
            If oIndMACD.GetEntryFilterData(oDP, oIndicators, afVol, afVol, bIgnore) = False Then Return

            ' A Dim with upper bound NumRec - 1 yields NumRec elements, so these arrays cover the
            ' whole data set, not just the requested range.
            Dim alLowL(oDP.NumRec - 1) As Integer
            Dim alLowR(oDP.NumRec - 1) As Integer
            Dim alHigL(oDP.NumRec - 1) As Integer
            Dim alHigR(oDP.NumRec - 1) As Integer
            Dim afHighDiv(oDP.NumRec - 1) As Single
            Dim afLowDiv(oDP.NumRec - 1) As Single

            If bPlot = True Then
                oPlot.PlotFullIndicator(lStartRec, lEndRec, afVol, manLineColor(0), manLineStyle(0), manLineWidth(0), afVol, afVol)
            End If

            ' The low pass uses parameters 2 and 3 with False, and the high pass uses 4 and 5 with
            ' True. Either failing returns before the divergence step.
            If GetWTPivots(oDP, afVol, oIndicators, Me.ParameterValue(2), CInt(Me.ParameterValue(3)), alLowL, alLowR, False, oPlot, bPlot, manLineColor(2), manLineStyle(2), manLineWidth(2)) = False Then Return
            If GetWTPivots(oDP, afVol, oIndicators, Me.ParameterValue(4), CInt(Me.ParameterValue(5)), alHigL, alHigR, True, oPlot, bPlot, manLineColor(2), manLineStyle(2), manLineWidth(2)) = False Then Return

            ' The MACD series, price highs and lows, ArrTBO, the tolerance and the four pivot
            ' arrays drive the divergence signals. The cast requires oDP to be the derived data
            ' type.
            VolumeSystemsDivergence(lStartRec, lEndRec, afVol, oDP.ArrHigh, oDP.ArrLow, CType(oDP, ZenveLor.COTDPBase).ArrTBO, CInt(mafParamValue(6)), alLowL, alLowR, alHigL, alHigR, bPlot, afVol, afVol, oSignals, oPlot, manLineColor, manLineStyle, manLineWidth)

            If bPlot = True Then
                ' The scale comes from the MACD array alone, then the signals are drawn against
                ' it.
                oPlot.PlotFullScaleAuto(afVol, afVol)
                oPlot.PlotFullSignals(oSignals, afVol, afVol)
            End If
        End If
    End Sub

End Class
