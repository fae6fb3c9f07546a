' Defines three trend-line reversal systems, long, medium and short term, which differ only in
' their bar count (64, 32 and 16) and the enuTerm value they pass on. In each, the constructor
' registers a single Tolerance % parameter defaulting to 1 and two display lines, support and
' resistance. CreateSignals and CreatePlot both call the class's RunSignals, which skips the first
' bar-count records and hands the rest to GenerateTrendLineSignals. That call carries the
' tolerance, the term, the plot target and the line settings. None of the three classes uses the
' indicator library argument.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemTLNRL
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Long-Term Trend Line Reversal", "TLNRL", "Long when price touches a rising 64-bar trend line within the tolerance and turns up, short when it touches a falling one and turns down.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(1, New String() {"Tolerance %"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {1})
        InitializeDisplaySettings(2, New String() {"Support Line", "Resistance Line"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Trend Line Reversal"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The warmup of 64 equals the offset RunSignals adds to lStartRec. Changing one without the
    ''' other would make the reported warmup differ from the bars actually skipped.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            WarmupPeriod = 64
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The signal path passes Nothing as the plot and False for bPlot, so no plot object is
            ' involved; CreatePlot passes the real plot over records 0 to NumRec - 1.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            'Final adjustments Dec-27-2006
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        'From "Futures Vol.5 No.4"
        Dim lLookBack As Single
        Dim lTerm As enuTerm
        Dim bCounterTrend As Boolean

        ' The Tolerance % value is held in lLookBack, a Single, and passed through unchanged.
        ' Counter-trend mode is always off in this system.
        lLookBack = mafParamValue(0)
        bCounterTrend = False
        lTerm = enuTerm.enuTermLong

        ' Signals need at least 65 records in range. With lStartRec 0, an lEndRec of 63 gives
        ' nothing, while 64 leaves the single bar 64 to evaluate. The manLine arrays carry the
        ' color, style and width of the two display lines.
        If lStartRec + 64 <= lEndRec Then
            Call GenerateTrendLineSignals(lStartRec + 64, lEndRec, oDP, bCounterTrend, lLookBack, lTerm, oSignals, oPlot, bPlot, manLineColor, manLineStyle, manLineWidth)
        End If

    End Sub

End Class

''' <summary>
''' Medium-term variant that follows the same flow with a 32-bar offset and enuTermMedium.
''' </summary>
Public Class CSystemTLNRM
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Medium-Term Trend Line Reversal", "TLNRM", "Long when price touches a rising 32-bar trend line within the tolerance and turns up, short when it touches a falling one and turns down.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(1, New String() {"Tolerance %"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {1})
        InitializeDisplaySettings(2, New String() {"Support Line", "Resistance Line"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Trend Line Reversal"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returns 32 for any afMaxParm, the same count RunSignals skips below.
            WarmupPeriod = 32
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            'Final adjustments Dec-27-2006
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        'From "Futures Vol.5 No.4"
        Dim lLookBack As Single
        Dim lTerm As enuTerm
        Dim bCounterTrend As Boolean

        lLookBack = mafParamValue(0)
        bCounterTrend = False
        ' Apart from the offset, the term value is the only thing that sets this call to
        ' GenerateTrendLineSignals apart from the other two classes.
        lTerm = enuTerm.enuTermMedium

        ' With lStartRec 100, signals need an lEndRec of at least 132 and begin at record 132; a
        ' shorter range makes no call, and oSignals is left as it was.
        If lStartRec + 32 <= lEndRec Then
            Call GenerateTrendLineSignals(lStartRec + 32, lEndRec, oDP, bCounterTrend, lLookBack, lTerm, oSignals, oPlot, bPlot, manLineColor, manLineStyle, manLineWidth)
        End If

    End Sub

End Class

''' <summary>
''' Short-term variant with a 16-bar offset and enuTermShort, otherwise the same as the long and
''' medium systems.
''' </summary>
Public Class CSystemTLNRS
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Short-Term Trend Line Reversal", "TLNRS", "Long when price touches a rising 16-bar trend line within the tolerance and turns up, short when it touches a falling one and turns down.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(1, New String() {"Tolerance %"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {1})
        InitializeDisplaySettings(2, New String() {"Support Line", "Resistance Line"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Trend Line Reversal"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returns 16, matching the offset RunSignals adds before generating signals.
            WarmupPeriod = 16
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plotting covers the full data set from record 0, so lines and signals can appear on every
    ''' bar after the first 16.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            'Final adjustment Dec-27-2006
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        'From "Futures Vol.5 No.4"
        Dim lLookBack As Single
        Dim lTerm As enuTerm
        Dim bCounterTrend As Boolean

        lLookBack = mafParamValue(0)
        bCounterTrend = False
        lTerm = enuTerm.enuTermShort

        ' Twenty records (0 to 19) leave bars 16 to 19 for GenerateTrendLineSignals, while 16 or
        ' fewer records produce nothing.
        If lStartRec + 16 <= lEndRec Then
            Call GenerateTrendLineSignals(lStartRec + 16, lEndRec, oDP, bCounterTrend, lLookBack, lTerm, oSignals, oPlot, bPlot, manLineColor, manLineStyle, manLineWidth)
        End If

    End Sub

End Class
