' Implements a long-term trend line break system on the ZenveLor system base, with a single break
' percentage parameter (default 1) and two plot lines. CreateSignals covers a given record range
' without drawing, and CreatePlot covers all records and draws. Both go through RunSignals, which
' takes no indicator library. RunSignals skips the first 64 records of the range and passes the
' trend line work, signals and any drawing to modSystemSignals.GenerateTrendLineSignals, along
' with the long-term enuTerm value and the inherited line colour, style and width arrays.
' WarmupPeriod reports the same fixed 64.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemTLNBL
    Inherits ZenveLor.CSystemBase
    ''' <summary>
    ''' Parameter slot 0 holds the break percentage read by RunSignals. The two display entries name
    ''' the support and resistance lines, whose colour, style and width arrays RunSignals hands on.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Long-Term Trend Line Break", "TLNBL", "Short when the close breaks a rising 64-bar trend line by more than the percent, long when it breaks a falling one.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(1, New String() {"Break %"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {1})
        InitializeDisplaySettings(2, New String() {"Support Line", "Resistance Line"})
    End Sub

    ''' <summary>
    ''' Returns the same phrase as the medium and short trend line classes.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AdvisorText = "a Trend Line Break"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' ***********************************************************************************
    ' WarmupPeriod
    ' ***********************************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Fixed at 64 whatever afMaxParm holds, matching the 64-record offset that RunSignals
            ' applies.
            WarmupPeriod = 64
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ' ***********************************************************************************
    ' CreateSignals
    ' ***********************************************************************************
    Public Overrides Sub CreateSignals( _
    ByVal lStartRec As Integer, _
    ByVal lEndRec As Integer, _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNativeInfo As String = String.Empty
        Try
            ' The indicator library is not forwarded. Passing Nothing with False means
            ' GenerateTrendLineSignals receives no plot object when only signals are wanted.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
        ' ***********************************************************************************
        ' CreatePlot
        ' ***********************************************************************************
    Public Overrides Sub CreatePlot( _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
    ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty
        Try
            ' Covers records 0 to NumRec - 1, so with 500 records the trend line work runs from
            ' record 64 to 499.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '--------------------------------------------------------------------------------------------------
    Private Sub RunSignals( _
    ByVal lStartRec As Integer, _
    ByVal lEndRec As Integer, _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oPlot As ZenveLor.CSystemPlotBase, _
    ByVal bPlot As Boolean)

        ' ****************************************************************************
        ' get the parameters from the array
        ' ****************************************************************************
        Dim fBreakPct As Single = mafParamValue(0)
        ' bTrnd is passed as True and lTerminateBreakOn as the long-term enuTerm value. Apart from
        ' the description and the number 64 used for warmup and offset, these settings match
        ' CSystemTLNBM and CSystemTLNBS.
        Dim bTrnd = True
        ' The check below exits unless lEndRec reaches lStartRec + 64: records 0 to 63 give
        ' nothing, while 0 to 64 hand GenerateTrendLineSignals the single record 64.
        Dim lTerminateBreakOn As ZenveLor.enuTerm = ZenveLor.enuTerm.enuTermLong
        ' ****************************************************************************
        ' Make sure that this is a valid request
        ' ****************************************************************************
        If (lStartRec + 64) > lEndRec Then Exit Sub
        ' ****************************************************************************
        ' call the GenerateTrendLineSignals() calculation
        ' ****************************************************************************
        Call modSystemSignals.GenerateTrendLineSignals(lStartRec + 64, lEndRec, oDP, bTrnd, fBreakPct, lTerminateBreakOn, oSignals, oPlot, bPlot, manLineColor, manLineStyle, manLineWidth)

    End Sub
     ' ***********************************************************************************
    ' end code
    ' ***********************************************************************************
End Class
