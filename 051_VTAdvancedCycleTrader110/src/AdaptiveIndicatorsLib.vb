' Computes cycle-adaptive versions of the DMI/ADX, CCI, EMA, deviation, RSI and TRIX indicators
' from bar arrays, plus a chart indicator that plots the adaptive RSI. Each public calculation
' first calls the shared CalculatePeriod, which estimates a dominant cycle length per bar and
' clamps it between the minimum and maximum periods. It then runs one forward pass in which every
' smoothing step is an exponential average weighted 2/(period+1) for that bar, so the lookback
' changes from bar to bar. Outputs are indexed by absolute record number. Each calculation returns
' True only after its pass finishes. CAdaptRelStrengthIndex validates its two period parameters,
' calls the RSI calculation and hands the result to the host's plotting and entry-filter hooks.
Option Explicit On
Imports System.Math
Imports ZenveLor

'****************************************************************************************************
Public Class CAdaptiveIndicatorLib

    ' Adaptive DMI

    '******************************************************************************
    '* Name: ADX Calculation                                                      *
    '* Type: Function                                                             *
    '******************************************************************************
    Function indAdaptADX(ByVal lStartRec As Integer, _
                         ByVal lNumRec As Integer, _
                         ByVal nMinPer As Integer, _
                         ByVal nMaxPer As Integer, _
                         ByRef afHigh() As Single, _
                         ByRef afLow() As Single, _
                         ByRef afClose() As Single, _
                         ByRef afAdaptADX() As Single, _
                         ByRef afAdaptADXR() As Single, _
                         ByRef afAdaptPlusDIp() As Single, _
                         ByRef afAdaptMinusDIp() As Single) As Boolean

        Dim lRec As Integer
        Dim nPerIndex As Integer
        Dim afPer() As Single
        ' These previous-bar smoothed values start at zero, so the +DM, -DM, true range and DX
        ' averages rise from zero over the first bars instead of starting from a seeded level.
        Dim dPrevMinusDM As Double
        Dim dPrevPlusDM As Double
        Dim dPrevSmoothDX As Double
        Dim dPrevTR As Double
        Dim sRaw As String = String.Empty

        Try
            ' Rejecting an empty range first keeps the ReDim bounds and the loop limits from going
            ' below the start record.
            If lNumRec <= 0 Then
                '  Output array can contain no records
                indAdaptADX = False
                Exit Function
            End If

            ' Output arrays are sized to lStartRec + lNumRec so record numbers index them
            ' directly; entries before the first computed record stay 0.
            ReDim afAdaptADX(0 To lStartRec + lNumRec - 1)
            ReDim afAdaptPlusDIp(0 To lStartRec + lNumRec - 1)
            ReDim afAdaptMinusDIp(0 To lStartRec + lNumRec - 1)
            ReDim afAdaptADXR(0 To lStartRec + lNumRec - 1)
            ' The cycle period is derived from the closes only, and the same per-bar period drives
            ' the DM, true range and DX smoothing.
            If Not CalculatePeriod(afClose, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then
                '  Failed period calculation
                indAdaptADX = False
                Exit Function

            End If
            ' Calculation Method
            For lRec = Max(lStartRec, 1) To lStartRec + lNumRec - 1
                ' The loop starts at record 1 or later because every step reads the prior bar at
                ' lRec - 1.
                nPerIndex = lRec

                ' Smoothing weight for this bar: with a period of 10 it is 2/11, about 0.18, so a
                ' new value contributes 18% and the running average 82%.
                Dim f2 As Single = 2 / (afPer(nPerIndex) + 1)
                Dim nHighChg As Single = afHigh(lRec) - afHigh(lRec - 1)
                Dim nLowChg As Single = afLow(lRec - 1) - afLow(lRec)
                ' Only the larger of the two moves counts, and only if it is positive; for example
                ' a high that rises by 2 while the low falls by 0.5 gives +DM 2 and -DM 0, and a
                ' high that falls by 1 while the low rises by 0.5 gives 0 for both.
                If nHighChg > nLowChg Then
                    nLowChg = 0
                    nHighChg = Max(nHighChg, 0)
                Else
                    nHighChg = 0
                    nLowChg = Max(nLowChg, 0)
                End If

                Dim nSmoothPlusDM As Double = (f2 * nHighChg) + ((1 - f2) * dPrevPlusDM)
                Dim nSmoothMinusDM As Double = (f2 * nLowChg) + ((1 - f2) * dPrevMinusDM)
                ' True range is the higher of this high and the prior close minus the lower of
                ' this low and the prior close, smoothed with the same weight.
                Dim dTR As Double = (f2 * (Max(afHigh(lRec), afClose(lRec - 1)) - Min(afLow(lRec), afClose(lRec - 1)))) + ((1 - f2) * dPrevTR)
                Dim nSmoothDX As Double
                ' When both smoothed DM values are zero, DX has no defined ratio, so the previous
                ' smoothed DX is carried forward unchanged.
                If nSmoothPlusDM + nSmoothMinusDM > 0 Then
                    nSmoothDX = (f2 * (Abs(nSmoothPlusDM - nSmoothMinusDM) / (nSmoothPlusDM + nSmoothMinusDM))) + ((1 - f2) * dPrevSmoothDX)
                Else
                    nSmoothDX = dPrevSmoothDX
                End If
                ' A zero true range would divide by zero, so both DI lines are set to 0 for that
                ' bar.
                If dTR > 0 Then
                    afAdaptMinusDIp(lRec) = 100 * CSng(nSmoothMinusDM / (dTR))
                    afAdaptPlusDIp(lRec) = 100 * CSng(nSmoothPlusDM / (dTR))
                Else
                    afAdaptMinusDIp(lRec) = 0
                    afAdaptPlusDIp(lRec) = 0
                End If
                ' DX is a ratio between 0 and 1, so scaling it by 100 puts ADX on a 0 to 100
                ' scale.
                afAdaptADX(lRec) = 100 * CSng(nSmoothDX)

                ' ADXR averages the current ADX with the ADX one rounded period earlier, clamped
                ' at index 0; for example a period of 10 at record 25 averages records 25 and 15.
                afAdaptADXR(lRec) = 0.5 * (afAdaptADX(lRec) + _
                                afAdaptADX(System.Math.Max(lRec - CInt(afPer(lRec)), 0)))

                ' These values carry the smoothed state into the next bar, so the bars must be
                ' processed in ascending order.
                dPrevSmoothDX = nSmoothDX
                dPrevPlusDM = nSmoothPlusDM
                dPrevMinusDM = nSmoothMinusDM
                dPrevTR = dTR

            Next lRec
            indAdaptADX = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRaw)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRaw, False)
        End Try

    End Function

    '******************************************************************************
    '* Name: Adaptive Commodity Channel Index (CCI)
    '                                                        *
    '******************************************************************************
    Function indAdaptCCI(ByVal lStartRec As Integer, _
                            ByVal lNumRec As Integer, _
                            ByVal nMinPer As Integer, _
                            ByVal nMaxPer As Integer, _
                            ByRef afHigh() As Single, _
                            ByRef afLow() As Single, _
                            ByRef afClose() As Single, _
                            ByRef afAdaptCCI() As Single) As Boolean

        Dim lRec As Integer
        Dim nPerIndex As Integer
        Dim afPer() As Single
        Dim nEMAClose As Double
        Dim nEMAAbsDev As Double
        Dim dPrevEMAClose As Double
        Dim dPrevEMAAbsDev As Double
        Dim nAverage As Single
        Dim nScaleFactor As Single
        Dim sRaw As String = String.Empty

        Try
            ' An empty range is rejected before ReDim so the output bounds stay valid.
            If lNumRec <= 0 Then
                '  Output array can contain no records
                indAdaptCCI = False
                Exit Function
            End If

            ' The output is sized so that record numbers index it directly; records before
            ' lStartRec stay 0.
            ReDim afAdaptCCI(0 To lStartRec + lNumRec - 1)
            If Not CalculatePeriod(afClose, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then
                '  Failed period calculation
                indAdaptCCI = False
                Exit Function

            End If
            ' Calculation Method
            For lRec = lStartRec To lStartRec + lNumRec - 1
                nPerIndex = lRec

                ' it's a type of EMA.
                nScaleFactor = 2 / (afPer(nPerIndex) + 1)
                ' CCI works on the typical price, the mean of high, low and close for the bar.
                nAverage = (afHigh(lRec) + afLow(lRec) + afClose(lRec)) / 3

                ' True EMA for current bar 
                nEMAClose = (nScaleFactor * nAverage) + _
                            (1 - nScaleFactor) * dPrevEMAClose
                ' Average Absolute Difference from True EMA
                nEMAAbsDev = (nScaleFactor * Abs(nAverage - nEMAClose)) + _
                            (1 - nScaleFactor) * dPrevEMAAbsDev

                ' A zero mean deviation would divide by zero, so CCI is set to 0 for that bar.
                If nEMAAbsDev > 0 Then
                    afAdaptCCI(lRec) = (nAverage - nEMAClose) / _
                                       (0.015 * (nEMAAbsDev))
                Else
                    ' nEMAbsDev should only be zero for near constant data
                    afAdaptCCI(lRec) = 0
                End If

                ' save for next bar
                dPrevEMAClose = nEMAClose
                dPrevEMAAbsDev = nEMAAbsDev

            Next lRec
            indAdaptCCI = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRaw)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRaw, False)
        End Try

    End Function

    '******************************************************************************
    '* Name: indAdaptExpMovAvg                                                    *
    '* Type: Function                                                             *
    '* Purpose: Calculates exponential moving average per John Ehlers             *
    '******************************************************************************
    Function indAdaptExpMovAvg(ByVal lStartRec As Integer, _
                              ByVal lNumRec As Integer, _
                              ByVal nMinPer As Integer, _
                              ByVal nMaxPer As Integer, _
                              ByRef afData() As Single, _
                              ByRef afAdaptExpMovAvg() As Single) As Boolean

        Dim lRec As Integer
        Dim nPerIndex As Integer
        Dim afPer() As Single
        Dim nScaleFactor As Single
        Dim nNewAvg As Double
        Dim nPrevAvg As Double
        Dim sRaw As String = String.Empty

        Try
            If lNumRec <= 0 Then
                '  Output array can contain no records
                indAdaptExpMovAvg = False
                Exit Function
            End If

            ReDim afAdaptExpMovAvg(0 To lStartRec + lNumRec - 1)

            ' Seeding with the first data value makes the first output equal that value, since f*x
            ' + (1-f)*x = x.
            nPrevAvg = afData(lStartRec)
            If Not CalculatePeriod(afData, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then
                '  Failed period calculation
                indAdaptExpMovAvg = False
                Exit Function

            End If
            ' Calculation Method
            For lRec = lStartRec To lStartRec + lNumRec - 1
                nPerIndex = lRec

                ' With a period of 10 the weight is 2/11; data 11 after an average of 10 gives 10
                ' + 2/11, about 10.18.
                nScaleFactor = 2 / (afPer(nPerIndex) + 1)
                nNewAvg = (nScaleFactor * afData(lRec)) + (1 - nScaleFactor) * nPrevAvg
                afAdaptExpMovAvg(lRec) = nNewAvg

                nPrevAvg = nNewAvg
            Next lRec
            indAdaptExpMovAvg = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRaw)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRaw, False)
        End Try

    End Function

    '******************************************************************************
    '* Name: Adaptive Standard Deviation                                          *
    '* Type: Function                                                             *
    '******************************************************************************
    Function indAdaptDev(ByVal nStartRec As Integer, _
                         ByVal nNumRec As Integer, _
                         ByRef afData() As Single, _
                         ByRef afEMA() As Single, _
                         ByVal nMinPer As Integer, _
                         ByVal nMaxPer As Integer, _
                         ByRef afStdDev() As Single) As Boolean

        Dim nRec As Integer
        Dim nPerIndex As Integer
        Dim afPer() As Single
        Dim nScaleFactor As Single
        Dim nNewStdDev As Double
        Dim nPrevStdDev As Double
        Dim sRaw As String = String.Empty

        Try
            If nNumRec <= 0 Then
                ' Output array can contain no records
                indAdaptDev = False
                Exit Function
            End If

            ReDim afStdDev(0 To nStartRec + nNumRec - 1)

            ' The seed is the absolute gap between data and afEMA at the start record, so afEMA
            ' must cover the same record range as afData.
            nPrevStdDev = Abs(afData(nStartRec) - afEMA(nStartRec))
            If Not CalculatePeriod(afData, nMinPer, nMaxPer, nStartRec, nNumRec, afPer) Then
                '  Failed period calculation
                indAdaptDev = False
                Exit Function

            End If

            ' Each bar exponentially averages the absolute distance of the data from afEMA, using
            ' the adaptive period of afData itself.
            For nRec = nStartRec To nStartRec + nNumRec - 1
                nPerIndex = nRec
                'according to vidya thesis, the constant Dc = 2/(Period + 1)
                'or 2 / (AdaptedPeriod of Vidya + 1)
                nScaleFactor = 2 / (afPer(nRec) + 1)
                nNewStdDev = (nScaleFactor * Abs(afData(nRec) - afEMA(nRec))) + _
                             (1 - nScaleFactor) * nPrevStdDev
                afStdDev(nRec) = nNewStdDev
                nPrevStdDev = Abs(nNewStdDev)
            Next nRec
            indAdaptDev = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRaw)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRaw, False)
        End Try

    End Function

    '******************************************************************************
    '* Name: Adaptive Relative Strength Index (RSI) (avg each period separately   *
    '                                                           *
    '******************************************************************************
    Function indAdaptRelStrengthIndex(ByVal lStartRec As Integer, _
                                   ByVal lNumRec As Integer, _
                                   ByVal nMinPer As Integer, _
                                   ByVal nMaxPer As Integer, _
                                   ByRef afClose() As Single, _
                                   ByRef afAdaptRSI() As Single) As Boolean

        Dim lRec As Integer
        Dim nPerIndex As Integer
        Dim afPer() As Single
        Dim nScaleFactor As Single
        Dim nSmoothUp As Double
        Dim nSmoothDown As Double
        Dim dPrevSmoothUp As Double
        Dim dPrevSmoothDown As Double
        Dim sRaw As String = String.Empty

        Try
            If lNumRec <= 0 Then
                ' Output array can contain no records
                indAdaptRelStrengthIndex = False
                Exit Function
            End If

            ReDim afAdaptRSI(0 To lStartRec + lNumRec - 1)

            ' The period comes from the closes, so the up and down averages share one weight per
            ' bar.
            If Not CalculatePeriod(afClose, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then
                '  Failed period calculation
                indAdaptRelStrengthIndex = False
                Exit Function

            End If
            ' Calculation Method
            For lRec = Max(lStartRec, 1) To lStartRec + lNumRec - 1
                nPerIndex = lRec

                'it's a type of EMA.
                nScaleFactor = 2 / (afPer(nPerIndex) + 1)
                ' An up close adds its gain to the up average and 0 to the down average, and a
                ' down close does the reverse; both averages start at zero.
                nSmoothUp = (nScaleFactor * Max(afClose(lRec) - afClose(lRec - 1), 0)) + _
                            (1 - nScaleFactor) * dPrevSmoothUp
                nSmoothDown = (nScaleFactor * Max(afClose(lRec - 1) - afClose(lRec), 0)) + _
                              (1 - nScaleFactor) * dPrevSmoothDown

                ' For example, a first rise of 1 with weight 2/11 gives up 0.18 and down 0, so RSI
                ' is 100.
                If nSmoothUp + nSmoothDown > 0 Then
                    afAdaptRSI(lRec) = 100 * nSmoothUp / (nSmoothUp + nSmoothDown)
                Else
                    ' With no movement in either average, RSI repeats the prior bar; at the first
                    ' computed bar the prior value is the default 0.
                    afAdaptRSI(lRec) = afAdaptRSI(lRec - 1)
                End If

                dPrevSmoothUp = nSmoothUp
                dPrevSmoothDown = nSmoothDown
            Next lRec
            indAdaptRelStrengthIndex = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRaw)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRaw, False)
        End Try

    End Function

    '******************************************************************************
    '* Name: Adaptive Trix
    '* Type: Function                                                             *

    Function indAdaptTrix(ByVal lStartRec As Integer, _
                          ByVal lNumRec As Integer, _
                          ByVal nMinPer As Integer, _
                          ByVal nMaxPer As Integer, _
                          ByRef afClose() As Single, _
                          ByRef afTrix() As Single) As Boolean

        Dim lRec As Integer
        Dim nPerIndex As Integer
        Dim afPer() As Single
        Dim nScaleFactor1 As Single
        Dim nNewEMA1 As Double
        Dim nPrevEMA1 As Double
        Dim nNewEMA2 As Double
        Dim nPrevEMA2 As Double
        Dim nNewEMA3 As Double
        Dim nPrevEMA3 As Double
        Dim sRaw As String = String.Empty

        Try
            If lNumRec <= 0 Then
                ' Output array can contain no records
                indAdaptTrix = False
                Exit Function
            End If

            ' The output is indexed by absolute record; all three EMAs are then seeded with the
            ' first close, so the first ratio is 1 and the first TRIX value is 0.
            ReDim afTrix(0 To lStartRec + lNumRec - 1)

            'EMA1 = start value..
            nPrevEMA1 = afClose(lStartRec)
            'EMA2 = start value..
            nPrevEMA2 = afClose(lStartRec)
            'EMA3 = start value..
            nPrevEMA3 = afClose(lStartRec)

            ' The period is taken from the closes, and all three EMA stages share the same weight
            ' for each bar.
            If Not CalculatePeriod(afClose, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then
                '  Failed period calculation
                indAdaptTrix = False
                Exit Function

            End If
            ' Calculation Method
            For lRec = lStartRec To lStartRec + lNumRec - 1
                nPerIndex = lRec

                'it's a type of EMA
                nScaleFactor1 = 2 / (afPer(nPerIndex) + 1)
                ' The three EMAs are chained: the second smooths the first and the third smooths
                ' the second within the same bar.
                nNewEMA1 = (nScaleFactor1 * afClose(lRec)) + _
                           (1 - nScaleFactor1) * nPrevEMA1
                nNewEMA2 = (nScaleFactor1 * nNewEMA1) + (1 - nScaleFactor1) * nPrevEMA2
                nNewEMA3 = (nScaleFactor1 * nNewEMA2) + (1 - nScaleFactor1) * nPrevEMA3
                ' The guard skips the ratio when the previous triple EMA is zero or negative; for
                ' example 100.5 after 100 gives 100 * (1.005 - 1) = 0.5.
                If nPrevEMA3 > 0 Then
                    afTrix(lRec) = 100 * CSng(((nNewEMA3) / (nPrevEMA3)) - 1)
                Else
                    afTrix(lRec) = 0
                End If

                ' The three averages are carried to the next bar, so records must be processed in
                ' ascending order.
                nPrevEMA1 = nNewEMA1
                nPrevEMA2 = nNewEMA2
                nPrevEMA3 = nNewEMA3
            Next lRec
            indAdaptTrix = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRaw)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRaw, False)
        End Try

    End Function

    ''' <summary>
    ''' Estimates a dominant cycle period for every record from lStartRec to the end record and
    ''' writes it, clamped between the minimum and maximum, into afPer. It returns False without
    ''' computing anything if the minimum is below 2, the maximum is below 3, or the range ends
    ''' before record 6. afData must hold at least lStartRec + lNumRec values. All work arrays start
    ''' at zero, and that zero history seeds every filter.
    ''' </summary>
    Private Shared Function CalculatePeriod(ByVal afData() As Single, _
                               ByVal nMinPeriods As Integer, _
                               ByVal nMaxPeriods As Integer, _
                               ByVal lStartRec As Integer, _
                               ByVal lNumRec As Integer, _
                               ByRef afPer() As Single) As Boolean

        Dim i As Integer
        Dim lEndRec As Integer
        Dim Smooth() As Double
        Dim InPhase() As Double
        Dim Quadrature() As Double
        Dim Detrender() As Double
        Dim i1() As Double
        Dim q1() As Double
        Dim jI() As Double
        Dim jQ() As Double
        Dim Im() As Double
        Dim Re() As Double
        Dim DcPeriod() As Double

        ' Every work array spans from index 0 to lEndRec so that lookbacks up to i - 6 stay in
        ' range.
        lEndRec = lStartRec + lNumRec - 1
        ReDim Smooth(0 To lEndRec)
        ReDim InPhase(0 To lEndRec)
        ReDim Quadrature(0 To lEndRec)
        ReDim Detrender(0 To lEndRec)
        ReDim i1(0 To lEndRec)
        ReDim q1(0 To lEndRec)
        ReDim jI(0 To lEndRec)
        ReDim jQ(0 To lEndRec)
        ReDim Im(0 To lEndRec)
        ReDim Re(0 To lEndRec)
        ReDim DcPeriod(0 To lEndRec)

        ' afPer is resized before the parameter checks, so a caller receives a zero-filled array
        ' of the full size even when the function returns False.
        ReDim afPer(0 To lEndRec)

        If nMinPeriods < 2 Then
            CalculatePeriod = False
            Exit Function

        End If

        If nMaxPeriods < 3 Then
            CalculatePeriod = False
            Exit Function

        End If

        ' The filters below read six bars back, so at least seven records are needed.
        If lEndRec < 6 Then
            CalculatePeriod = False
            Exit Function

        End If
        ' Records lStartRec to 5 get a period of 6 because the loop cannot compute them; record 6
        ' is then overwritten by the loop.
        If lStartRec < 6 Then
            For i = lStartRec To 6
                afPer(i) = 6
            Next i
        End If
        ' calculate the dominant cycle period 
        ' per John Ehlers article "Adaptive indicators, part 1" 
        ' TASC, August 1999
        For i = Max(lStartRec, 6) To lEndRec

            ' A 4-3-2-1 weighted average of the last four values, divided by the weight sum of 10.
            Smooth(i) = ((4 * afData(i)) + (3 * afData(i - 1)) + _
                            (2 * afData(i - 2)) + afData(i - 3)) / 10
            ' The same four-tap filter over lags 0, 2, 4 and 6 is applied here and below, each
            ' time scaled by a factor that grows with the previous bar's period.
            Detrender(i) = ((0.25 * Smooth(i)) + (0.75 * Smooth(i - 2)) - (0.75 * Smooth(i - 4)) - (0.25 * Smooth(i - 6))) * _
                                                        (0.046 * DcPeriod(i - 1) + 0.332)
            q1(i) = ((0.25 * Detrender(i)) + (0.75 * Detrender(i - 2)) - (0.75 * Detrender(i - 4)) - _
                    (0.25 * Detrender(i - 6))) * (0.046 * DcPeriod(i - 1) + 0.332)
            ' i1 is the detrender delayed three bars; jI and jQ apply the same four-tap filter to
            ' i1 and q1.
            i1(i) = Detrender(i - 3)
            jI(i) = (0.25 * i1(i)) + (0.75 * i1(i - 2)) - (0.75 * i1(i - 4)) - (0.25 * i1(i - 6))
            jQ(i) = (0.25 * q1(i)) + (0.75 * q1(i - 2)) - (0.75 * q1(i - 4)) - (0.25 * q1(i - 6))
            ' InPhase and Quadrature combine the components and are then smoothed with weights
            ' 0.15 and 0.85.
            InPhase(i) = i1(i) - jQ(i)
            Quadrature(i) = q1(i) + jI(i)
            InPhase(i) = (0.15 * InPhase(i)) + (0.85 * InPhase(i - 1))
            Quadrature(i) = (0.15 * Quadrature(i)) + (0.85 * Quadrature(i - 1))
            ' These products of the current and previous InPhase and Quadrature values form the
            ' real and imaginary parts, which are smoothed with weights 0.2 and 0.8.
            Dim nIReI1 As Double = InPhase(i) * InPhase(i - 1)
            Dim nIQIMQ1 As Double = InPhase(i) * Quadrature(i - 1)
            Dim nQRQR1 As Double = Quadrature(i) * Quadrature(i - 1)
            Dim nQIIMI1 As Double = Quadrature(i) * InPhase(i - 1)
            Re(i) = nIReI1 + nQRQR1
            Im(i) = nIQIMQ1 - nQIIMI1
            Re(i) = (0.2 * Re(i)) + (0.8 * Re(i - 1))
            Im(i) = (0.2 * Im(i)) + (0.8 * Im(i - 1))
            ' Without a usable angle, DcPeriod(i) keeps its initial 0 and the clamps below set it
            ' from the previous bar and the limits.
            If Im(i) <> 0 And Re(i) <> 0 Then
                DcPeriod(i) = 6.28 / Atan(Im(i) / Re(i))
            End If
            ' The period may change by at most a factor of 1.5 up or down to 0.67 per bar. At the
            ' first bar the previous period is 0, so the value is clamped to 0 and then raised to
            ' the minimum.
            If DcPeriod(i) > (1.5 * DcPeriod(i - 1)) Then
                DcPeriod(i) = 1.5 * DcPeriod(i - 1)
            End If
            If DcPeriod(i) < (0.67 * DcPeriod(i - 1)) Then
                DcPeriod(i) = 0.67 * DcPeriod(i - 1)
            End If
            ' The hard limits are applied after the ratio clamps, so they take precedence over
            ' them.
            If DcPeriod(i) < nMinPeriods Then
                DcPeriod(i) = nMinPeriods
            End If
            If DcPeriod(i) > nMaxPeriods Then
                DcPeriod(i) = nMaxPeriods
            End If
            ' Smoothing starts from 0, so the period rises gradually; with a minimum of 10 the
            ' first values are 2, then 3.6, then 4.88.
            DcPeriod(i) = (0.2 * DcPeriod(i)) + (0.8 * DcPeriod(i - 1))
            ' A second clamp keeps afPer inside the limits even while the smoothed DcPeriod is
            ' still below the minimum.
            afPer(i) = Min(nMaxPeriods, Max(nMinPeriods, _
                        DcPeriod(i)))
        Next i
        CalculatePeriod = True

        Exit Function

    End Function


End Class

' Adaptive RSI
Public NotInheritable Class CAdaptRelStrengthIndex
    Inherits ZenveLor.CIndicatorBase

    ''' <summary>
    ''' Sets the name, oscillator type, two period parameters with defaults 10 and 30, and one
    ''' plotted line.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Adaptive RSI", "ARSI", "RSI whose period follows the dominant cycle of the close, between the minimum and maximum periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 30})
        InitializeDisplaySettings(1, New String() {"Adaptive RSI"})
    End Sub

    ''' <summary>
    ''' Computes the adaptive RSI over all records and draws it with reference levels at 70, 50 and
    ''' 30; on invalid parameters, no data or a failed calculation nothing is drawn.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim lRec As Integer
        Dim sRuntimeErr As String = String.Empty

        Dim oAdaptInd As CAdaptiveIndicatorLib

        Try
            Dim afRSI() As Single
            Dim afMaxRSI() As Single
            Dim afZeros() As Single
            Dim afPlotLevels() As Single = New Single() {70, 50, 30}
            Dim asLabels() As String = New String() {"70", "50", "30"}
            ' Either period must be positive and no larger than the number of records, or nothing
            ' is plotted.
            If Me.ParameterValue(0) <= 0 Or Me.ParameterValue(0) > oDP.NumRec Then
                Exit Sub
            End If
            If Me.ParameterValue(1) <= 0 Or Me.ParameterValue(1) > oDP.NumRec Then
                Exit Sub
            End If

            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            oAdaptInd = New CAdaptiveIndicatorLib

            With oAdaptInd
                ' Produce your calcuations
                If .indAdaptRelStrengthIndex(0, oDP.NumRec, mafParamValue(0), mafParamValue(1), _
                            oDP.ArrClose, afRSI) Then
                    ' Your calculations were successful

                    ' RSI should always be between 0 and 100
                    ReDim afMaxRSI(0 To oDP.NumRec - 1)
                    ' afMaxRSI is filled with 100 and afZeros starts at zero; together they are
                    ' passed as the lower and upper range arrays of the plot.
                    ReDim afZeros(0 To oDP.NumRec - 1)
                    For lRec = 0 To (oDP.NumRec - 1)
                        afMaxRSI(lRec) = 100
                    Next lRec
                    ReDim Preserve afMaxRSI(0 To oDP.NumRec - 1)

                    ' The upper range array is replaced with the result of indMaxArray applied to
                    ' the constant 100 array and the RSI.
                    afMaxRSI = oIndicators.indMaxArray(0, oDP.NumRec, afMaxRSI, afRSI)

                    oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afRSI, _
                        manLineColor(0), manLineStyle(0), manLineWidth(0), _
                              afZeros, afMaxRSI)

                    For lRec = 0 To (oDP.NumRec - 1)
                        ' replace entire array with zeros
                        afZeros(lRec) = 0
                    Next lRec
                    ' The zero arrays passed here are rewritten to zero just above, after the
                    ' first plot call.
                    oPlot.PlotFullScaleCustom(3, afPlotLevels, asLabels, afZeros, afZeros, False, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))

                End If
            End With

            ' The calculation object is released once plotting is done.
            oAdaptInd = Nothing

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets sErrorDescription and returns the default False at the first rule that fails; these
    ''' rules match the minimum of 2 and maximum of 3 that CalculatePeriod requires.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sRuntimeErr As String = String.Empty

        Try

            If mafParamValue(0) < 2 Then
                ' 2 is a minimum in order to avoid dividing by 0 with some of the adaptive indicators
                sErrorDescription = "Min Periods cannot be less than two (2)."
                Exit Function
            End If

            If mafParamValue(1) < 3 Then
                sErrorDescription = "Max Periods cannot be less than three (3)."
                Exit Function
            End If
            ' The maximum must be strictly greater than the minimum, so equal values are rejected
            ' even when both pass their own limits.
            If mafParamValue(1) <= mafParamValue(0) Then
                sErrorDescription = "Max Periods must be greater than Min Periods."
                Exit Function
            End If

            ' True is returned only when all three checks pass.
            ValidParameters = True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)

        End Try

    End Function

    ''' <summary>
    ''' Supplies the adaptive RSI as entry filter data under the same parameter checks as Plot; it
    ''' returns the calculation's result and False on invalid input.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim oAdaptInd As CAdaptiveIndicatorLib
        Dim sRuntimeErr As String = String.Empty

        Try
            If Me.ParameterValue(0) <= 0 Or Me.ParameterValue(0) > oDP.NumRec Then
                Return False
            End If
            If Me.ParameterValue(1) <= 0 Or Me.ParameterValue(1) > oDP.NumRec Then
                Return False
            End If

            If oDP.NumRec <= 0 Then
                '  Non-existent data.
                Return False
            End If

            oAdaptInd = New CAdaptiveIndicatorLib

            With oAdaptInd
                ' Produce your calcuations
                GetEntryFilterData = .indAdaptRelStrengthIndex(0, oDP.NumRec, mafParamValue(0), mafParamValue(1), _
                            oDP.ArrClose, afLongIndicator)
                ' Arrays are reference types, so the short indicator refers to the same array as
                ' the long one, not a copy.
                If GetEntryFilterData Then
                    '  Your calculations were successful.
                    afShortIndicator = afLongIndicator
                End If
                ' This flag is cleared even when the calculation fails, telling the caller that
                ' one array serves both sides.
                bSeperateArrays = False
            End With

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)

            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)

        End Try
    End Function

End Class
