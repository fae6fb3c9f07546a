Option Strict On
Option Explicit On

Imports ZenveLor 'Ignore Namespace
Imports System.Math
Imports System.Runtime.InteropServices

'************************************************************
' CSystemCNTSC: Test for Candle Formation for a Three White Soldiers/Black Crows Candle Pattern
' ----------------------------------------------------------
' 081009 - Created
' 2/19/2011 Converted to .net
'************************************************************
Public Class CSystemCNTSC
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Three White Soldiers/Black Crows Candle Pattern", "CNTSC", "Long on three white soldiers, short on three black crows.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub

    '************************************************************
    ' CSystemCNTSC.AdvisorText
    ' --------------------------------------------------
    ' 081009 - Created
    '************************************************************
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The exception filter fills sNativeInfo for the log. After a logged error the
                ' property returns Nothing.
                Return "a Three White Soldiers/Black Crows Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************************
    ' CSystemCNTSC.indWarmupPeriod
    ' --------------------------------------------------
    ' 081009 - Created
    ' 2/19/2011 Converted to .Net
    '************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Reports seven warm-up bars, while the scan itself begins four bars after lStartRec.
            Return 7
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '************************************************************
    ' CSystemCNTSC.CreateSignals
    ' --------------------------------------------------
    '
    ' NOTES:
    ' 081009 - Created
    ' 2/22/2011 - Converted To .Net
    '************************************************************
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' oIndicators goes unused because the pattern reads only raw price arrays.
            RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '************************************************************
    ' CSystemCNTSC.CreatePlot
    ' --------------------------------------------------
    ' 081009 - Created
    ' 2/22/2011 - Converted To .Net
    '************************************************************
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        ' Rescans the whole series and only records signals; oPlot is not used here.
        Try
            'Plot price bar chart.	
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '************************************************************
    ' CSystemCNTSC.RunSignals
    ' --------------------------------------------------
    ' 081009 - Created
    ' 2/22/2011 - Converted To .Net
    '************************************************************
    Private Shared Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase)
        ' Shared and stateless, so the signals depend only on the price arrays and the range
        ' passed in.
        Dim lRec As Integer
        Dim fBody As Single
        Dim fUpShadow As Single
        Dim fLowShadow As Single
        Dim fLowBody As Single
        Dim fHighBody As Single
        Dim fMidBody As Single
        Dim fLowShadow1 As Single
        Dim fHighShadow1 As Single
        Dim fMidShadow1 As Single
        Dim fLowShadow3 As Single
        Dim fHighShadow3 As Single
        ' end of definitions for code


        If (lEndRec < lStartRec) Then Exit Sub
        Dim afPrice() As Single = oDP.ArrClose()
        Dim aafOHLC() As Single = oDP.ArrOpen()
        Dim afHigh() As Single = oDP.ArrHigh()
        ' aafOHLC holds opens. The scan starts at lStartRec + 4 so that lRec - 2 stays in range,
        ' and it tests nothing when fewer bars are given.
        Dim afLow() As Single = oDP.ArrLow()

        ' we need open, high, low, and close price arrays for this system
        For lRec = (lStartRec + 4) To lEndRec
            ' get the candle measurements for today (lRec-2)
            CandleMeasurements(aafOHLC, afPrice, afHigh, afLow, fBody, fUpShadow, fLowShadow, _
                fLowBody, fHighBody, fMidBody, fLowShadow1, fHighShadow1, _
                fMidShadow1, fLowShadow3, fHighShadow3, (lRec))

            ' test for a bullish candle for a condition of a newly forming bullish pattern
            If fBody > 0.0# AndAlso fUpShadow > 0.0# AndAlso fLowShadow > 0.0# AndAlso fMidBody < fBody / 3.0! AndAlso fLowShadow1 < fUpShadow / 3.0! AndAlso fHighShadow1 < fLowShadow / 3.0! Then
                ' test for two more white candles with increasing closes and opens added
                If (afPrice(lRec) > afPrice(lRec - 1) AndAlso afPrice(lRec - 1) > afPrice(lRec - 2) AndAlso aafOHLC(lRec) > aafOHLC(lRec - 1) AndAlso aafOHLC(lRec - 1) > aafOHLC(lRec - 2)) Then
                    ' Each open must sit below the previous bar's close while opens and closes
                    ' both rise. For example, opens 9, 10, 10.8 with closes 10.5, 11.2, 12 pass,
                    ' because 10.8 < 11.2 and 10 < 10.5.
                    If (aafOHLC(lRec) < afPrice(lRec - 1) AndAlso aafOHLC(lRec - 1) < afPrice(lRec - 2)) Then
                        ' The signal lands on the third bar, lRec, once the whole run is
                        ' confirmed.
                        oSignals.AddSignal(enuSignals.enuSignalsLong, (lRec))
                    End If ' opens inside previous white candle bodies 
                End If ' new window candles
            ElseIf fBody < 0.0# AndAlso fUpShadow < 0.0# AndAlso fLowShadow < 0.0# AndAlso fMidShadow1 < Abs(fBody) / 3.0! AndAlso fLowShadow3 < Abs(fUpShadow) / 3.0! AndAlso fHighShadow3 < Abs(fLowShadow) / 3.0! Then
                ' test for two more black candles with decreasing closes and and opens added
                If (afPrice(lRec) < afPrice(lRec - 1) AndAlso afPrice(lRec - 1) < afPrice(lRec - 2) AndAlso aafOHLC(lRec) < aafOHLC(lRec - 1) AndAlso aafOHLC(lRec - 1) < aafOHLC(lRec - 2)) Then
                    ' The branch test above uses Abs() because body and shadows are negative here,
                    ' so the one-third ratios compare magnitudes. Each open must sit above the
                    ' previous close while opens and closes both fall.
                    If (aafOHLC(lRec) > afPrice(lRec - 1) AndAlso aafOHLC(lRec - 1) > afPrice(lRec - 2)) Then
                        ' The branches are exclusive, so each bar adds at most one signal.
                        oSignals.AddSignal(enuSignals.enuSignalsShort, (lRec))
                    End If ' opens inside previous black candle bodies
                End If ' new window black candles
            End If ' bullish candle
            ' false signals could occur with candles maintaining continuous highs and lows (no trend)
        Next lRec

    End Sub
End Class
