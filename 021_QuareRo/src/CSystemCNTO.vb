Option Strict On
Option Explicit On

Imports ZenveLor 'Ignore Namespace
Imports System.Math
Imports System.Runtime.InteropServices

'************************************************************
' CSystemCNTO: Candle Formation for a Three Outside Pattern
' ----------------------------------------------------------
' 081009 - Created
' 2/19/2011 Converted to .net
'************************************************************
Public Class CSystemCNTO
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Three Outside Candle Pattern", "CNTO", "Long on three outside up, short on three outside down.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub

    '************************************************************
    ' CSystemCNTO.AdvisorText
    ' --------------------------------------------------
    ' 081009 - Created
    '************************************************************
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            ' The exception filter fills sNativeInfo, which is appended to the logged stack. If
            ' the filter returns False the exception goes on to the caller. After a logged error
            ' the property returns Nothing.
            Dim sNativeInfo As String = String.Empty
            Try
                Return "a Three Outside Candle Pattern"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************************
    ' CSystemCNTO.indWarmupPeriod
    ' --------------------------------------------------
    ' 081009 - Created
    ' 2/19/2011 Converted to .Net
    '************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Four warm-up bars match the scan in RunSignals, which begins at lStartRec + 4.
            Return 4
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '************************************************************
    ' CSystemCNTO.CreateSignals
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
            ' oIndicators goes unused because the pattern reads only the raw open, high, low and
            ' close arrays.
            RunSignals(lStartRec, lEndRec, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '************************************************************
    ' CSystemCNTO.CreatePlot
    ' --------------------------------------------------
    ' 081009 - Created
    ' 2/22/2011 - Converted To .Net
    '************************************************************
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        ' Rescans the whole series from 0 to NumRec - 1 and only records signals; oPlot is not
        ' used here.
        Try
            'Plot price bar chart.	
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '************************************************************
    ' CSystemCNTO.RunSignals
    ' --------------------------------------------------
    ' 081009 - Created
    ' 2/22/2011 - Converted To .Net
    '************************************************************
    Private Shared Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase)
        ' Shared and stateless, so the signals depend only on the price arrays and the record
        ' range passed in.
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
        ' aafOHLC holds the opens from ArrOpen, and every open test below reads it.
        Dim aafOHLC() As Single = oDP.ArrOpen()
        Dim afHigh() As Single = oDP.ArrHigh()
        ' The scan starts four bars in, so reads back to lRec - 2 stay inside the range. When
        ' lEndRec < lStartRec + 4 no bar is tested.
        Dim afLow() As Single = oDP.ArrLow()

        ' we need open, high, low, and close price arrays for this system
        For lRec = (lStartRec + 4) To lEndRec
            ' get the candle measurements for today (lRec-2)
            CandleMeasurements(aafOHLC, afPrice, afHigh, afLow, fBody, fUpShadow, fLowShadow, _
              fLowBody, fHighBody, fMidBody, fLowShadow1, fHighShadow1, _
              fMidShadow1, fLowShadow3, fHighShadow3, (lRec))

            ' test for a bearish candle for a condition of a newly forming bearrish pattern
            If fLowShadow < 0.0# AndAlso fUpShadow > 0.0# AndAlso fBody > 0.0# Then
                ' test for a bullish candle for a condition of a newly forming bullish pattern
                If (aafOHLC(lRec - 2) < afPrice(lRec - 1) AndAlso afPrice(lRec - 2) > aafOHLC(lRec - 1)) Then
                    ' Reached when bar lRec - 2 opens below bar lRec - 1's close and closes above
                    ' its open. For example, open 10 and close 11 against open 9 and close 12. A
                    ' close on lRec above 12 then gives the buy.
                    If (afPrice(lRec) > afPrice(lRec - 1)) Then
                        ' Buy and sell sit in exclusive branches, so each bar adds at most one
                        ' signal.
                        oSignals.AddSignal(enuSignals.enuSignalsLong, (lRec))
                    End If ' returning bullish pattern 
                End If ' engulfing bearish pattern
                ' test for a bullish candle for a condition of a newly forming bullish pattern
            ElseIf fLowShadow > 0.0# AndAlso fUpShadow < 0.0# AndAlso fBody < 0.0# Then

                ' Mirror of the buy test: bar lRec - 2 opens above bar lRec - 1's close and closes
                ' below its open. A lower close on lRec than on lRec - 1 then gives the sell.
                If (aafOHLC(lRec - 2) > afPrice(lRec - 1) AndAlso afPrice(lRec - 2) < aafOHLC(lRec - 1)) Then
                    ' test for a bearish candle for a condition of reversal
                    ' has price gone higher that previous bar open (lRec-1)
                    If (afPrice(lRec) < afPrice(lRec - 1)) Then
                        ' close > open of bar (lRec-1)
                        oSignals.AddSignal(enuSignals.enuSignalsShort, (lRec))
                    End If ' returning bearish pattern 
                End If ' engulfing bullish pattern
            End If ' bullish candle
        Next lRec
        Exit Sub
    End Sub

End Class
