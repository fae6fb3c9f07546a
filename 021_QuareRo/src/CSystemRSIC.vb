' Turns an RSI series into long and short signals for an oscillator pane, over a requested record
' range or, when plotting, over the whole data set. CreateSignals and CreatePlot both go through
' RunSignals, which reads the three parameters, gets the RSI from the indicator library and hands
' it to GenerateSignalsRSI. Only the plot path then draws the 0 to 100 scale, the two level lines,
' the RSI line and the signals. A crossing gives a signal only after an earlier crossing has armed
' that side.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemRSIC
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("RSI Crossover", "RSIC", "Long when the RSI rises through the first level, short when it falls through the second, once an earlier crossing has armed the side.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(3, New String() {"RSI Periods", "Level 1", "Level 2"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 30, 70})
        InitializeDisplaySettings(1, New String() {"RSI"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Const sVALUE As String = "a RSI Crossover"

                AdvisorText = sVALUE
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Reached only for exceptions the When filter accepts, and the property then
                ' returns Nothing; any exception the filter rejects propagates to the caller.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nRC As Integer
            ' Rounds the first entry of afMaxParm to Integer under Option Strict Off: 14.0 gives
            ' 14, and 14.5 also gives 14 because halves round to even.
            nRC = afMaxParm(0)
            WarmupPeriod = nRC
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afArrHi1() As Single
        Dim afArrLo1() As Single
        Dim afRSI() As Single
        Dim afMaxParmArr(2) As Single
        Dim asMaxParmArr(2) As String
        Dim i As Integer

        Dim lPeriods As Integer
        Dim lLevel1 As Single
        Dim lLevel2 As Single
        Dim lCount As Integer
        Dim lStartRSIRec As Integer

        lPeriods = mafParamValue(0)
        lLevel1 = mafParamValue(1)
        lLevel2 = mafParamValue(2)

        lCount = lEndRec - lStartRec + 1


        ' Needs at least lPeriods + 1 records: with the default 14 periods, a range of 14 records
        ' returns here without signals.
        If lCount <= 0 Or lCount <= lPeriods Then
            Exit Sub
        End If

        If Not oIndicators.indRelStrengthIndex(lStartRec, lCount, oDP.ArrClose, lPeriods, afRSI) Then
            Exit Sub
        End If

        ' The returned index is absolute: the first record holding a defined RSI, or 0 when there
        ' is none.
        lStartRSIRec = GenerateSignalsRSI(lLevel1, lLevel2, afRSI, oSignals, lStartRec, lEndRec, lPeriods)

        If bPlot Then
            ' afArrLo1 stays all zeros and afArrHi1 is 100 across the range, so the scale and the
            ' RSI line are bounded to 0 to 100.
            ReDim afArrLo1(lEndRec)
            ReDim afArrHi1(lEndRec)
            For i = lStartRec To lEndRec

                afArrHi1(i) = 100

            Next i

            afMaxParmArr(0) = lLevel1
            asMaxParmArr(0) = lLevel1.ToString
            afMaxParmArr(1) = lLevel2
            asMaxParmArr(1) = lLevel2.ToString
            oPlot.PlotFullScaleCustom(2, afMaxParmArr, asMaxParmArr, afArrLo1, afArrHi1, False, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))
            ' In the plot path lStartRec is 0, so the line starts at the first record with a
            ' defined RSI.
            oPlot.PlotFullIndicator((lStartRec + lStartRSIRec), lEndRec, afRSI, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), afArrLo1, afArrHi1)

            oPlot.PlotFullSignals(oSignals, afRSI, afRSI)
        End If


    End Sub


    ''' <summary>
    ''' Walks the RSI once, emitting signals at level crossings, and returns the index of its first
    ''' defined value. bWriteNewHigh2 arms longs and bWriteNewLow1 arms shorts, while i records the
    ''' last event (0 none or re-armed, 1 long, 2 short). A fall through Level 1 arms longs before
    ''' any arming or after a long, and a rise through Level 2 arms shorts before any arming or
    ''' after a short. Each signal disarms its own side and arms the other.
    ''' </summary>
    Private Shared Function GenerateSignalsRSI(ByVal lLevel1 As Single, ByVal lLevel2 As Single, ByRef afData() As Single, ByVal oSignals As ZenveLor.CSignalsBase, ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer) As Integer

        Dim lCurrRec As Integer
        Dim fCurrentValue As Single
        Dim bNewCrossOver As Boolean
        Dim bWriteNewLow1 As Boolean
        Dim bWriteNewHigh2 As Boolean
        Dim bFirstSignal As Boolean
        Dim bCrossOver As Boolean
        Dim lStartRSIRec As Integer
        Dim i As Integer

        bFirstSignal = True
        bNewCrossOver = False
        bCrossOver = False

        bWriteNewLow1 = False
        bWriteNewHigh2 = False
        lStartRSIRec = 0

        fCurrentValue = 0

        i = 0

        For lCurrRec = lStartRec To lEndRec
            ' Overwrites the first lPeriods - 1 records with Single.MinValue, the marker the next
            ' loop skips. With lStartRec 0 and 14 periods that is records 0 to 12, and the
            ' caller's RSI array keeps these values.
            If lCurrRec >= lStartRec + lPeriods - 1 Then Exit For
            afData(lCurrRec) = System.Single.MinValue
        Next

        For lCurrRec = (lStartRec + lPeriods - 1) To lEndRec
            If afData(lCurrRec) <> System.Single.MinValue Then Exit For
        Next
        ' When no defined value was found, the loop variable ends at lEndRec + 1 and the function
        ' returns 0.
        If lCurrRec > lEndRec Then
            Return lStartRSIRec
        End If

        fCurrentValue = afData(lCurrRec)
        lStartRSIRec = lCurrRec
        lCurrRec = lCurrRec + 1

        Do While lCurrRec <= lEndRec

            ' Trace with levels 30 and 70: RSI 50 then 25 arms longs, and 35 gives a long plotted
            ' at 30 and arms shorts. Then 75 arms nothing because the last event was a long, and
            ' 65 gives a short plotted at 70.
            If Not bCrossOver And afData(lCurrRec) > lLevel1 And fCurrentValue <= lLevel1 And bWriteNewHigh2 Then

                bNewCrossOver = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lCurrRec, lLevel1, enuPCDChartZone.enuChartZoneSystemPlot)
                i = 1
                bWriteNewHigh2 = False
                bWriteNewLow1 = True


            ElseIf Not bCrossOver And afData(lCurrRec) < lLevel2 And fCurrentValue >= lLevel2 And bWriteNewLow1 Then

                bNewCrossOver = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lCurrRec, lLevel2, enuPCDChartZone.enuChartZoneSystemPlot)
                i = 2
                bWriteNewLow1 = False
                bWriteNewHigh2 = True


            ElseIf fCurrentValue >= lLevel1 And afData(lCurrRec) < lLevel1 Then

                If i = 1 Or bFirstSignal Then

                    i = 0
                    bWriteNewHigh2 = True
                    bFirstSignal = False
                End If


            ElseIf fCurrentValue <= lLevel2 And afData(lCurrRec) > lLevel2 Then

                If i = 2 Or bFirstSignal Then

                    i = 0

                    bWriteNewLow1 = True
                    bFirstSignal = False
                End If

            End If

            ' bCrossOver is True only on the record right after a signal, which blocks a second
            ' long or short there while still letting that record arm a side.
            If bNewCrossOver Then
                bCrossOver = True
                bNewCrossOver = False
            ElseIf bCrossOver Then
                bCrossOver = False
            End If

            fCurrentValue = afData(lCurrRec)

            lCurrRec = lCurrRec + 1
        Loop

        Return lStartRSIRec

    End Function

End Class
