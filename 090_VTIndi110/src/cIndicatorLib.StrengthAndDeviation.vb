' Computes technical indicators over Single price arrays. Each routine sizes its output arrays to
' nStartRec + nNumRec and returns True only when it finishes. Parabolic SAR, random walk index,
' least squares fit, relative strength, running average and standard deviation are calculated
' here. Rate of change, RSI and simple moving average check their arguments and then pass the work
' to native routines ending in CPP. Composite indicators call other indicators: indRandomWalk uses
' indTrueRange, indStandardErrorBands chains indLinearRegressionCurve, indStdDev and
' indSimpleMovAvg, indStdDev builds on indVariance, and indRelativeStrength uses indExpMovAvg.
' Every routine wraps its body in a Try whose filter captures native stack information through
' modOTError before logging, and any early exit leaves the default False as the result.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Partial Public Class CIndicatorLib
    Inherits CIndicatorLibBase


#Region "Constants"

''''''''''''''''''''''''''
' Declaration statements

#End Region

''' <summary>
''' Walks the bars once, tracking the trend direction in nCurrPosition (1 up, -1 down), the extreme
''' point fEP and the acceleration factor fAF. Each bar's SAR moves from the previous SAR toward fEP
''' by the fraction fAF. nCurrRec counts bars since the last reversal.
''' </summary>
Public Overrides Function indParabolicSAR(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fSARStep As Single, ByVal fSARMax As Single, ByRef afParabolicSAR() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim bReturn As Boolean, nCtr As Integer, fAF As Single, fEP As Single, nCurrPosition As Integer
    Dim fPrevEP As Single, nCurrRec As Integer, nEndRec As Integer, nLastExtreamIsHigh As Integer
    Dim sNativeStack As String = String.Empty

    Try
        ' With no records the function returns False and leaves afParabolicSAR untouched.
        If nNumRec <= 0 Then GoTo modExit

        ' ReDim without Preserve discards the caller's array, so entries below nStartRec come back
        ' as zero.
        ReDim afParabolicSAR(nStartRec + nNumRec - 1)

        ' The run starts in an uptrend with a fixed AF of 0.02. fSARStep only adds to the AF and
        ' never sets its starting value.
        fAF = 0.02
        nCurrPosition = 1
        fEP = afHigh(nStartRec)
        ' fPrevEP seeds the SAR on the first bar of each trend, so the very first SAR equals the
        ' first bar's low. That value cannot trigger a reversal on the same bar.
        fPrevEP = afLow(nStartRec)

        For nCtr = nStartRec To nStartRec + nNumRec - 1
            ' nCurrRec is 0 on the first bar and on the bar after each reversal. There the SAR
            ' restarts at fPrevEP and the AF resets. For example, if an uptrend's highest high was
            ' 105, the first downtrend bar gets a SAR of 105 and an EP equal to its own low.
            If nCurrRec = 0 Then
                fAF = 0.02
                afParabolicSAR(nCtr) = fPrevEP ' do not leave NULL pointers
                If nCurrPosition = 1 Then
                    fEP = afHigh(nCtr)        ' Initialize highest high for uptrend
                Else
                    fEP = afLow(nCtr)         ' Initialize lowest low for downtrend
                End If
            End If
            If nCurrPosition = 1 Then
                If nCurrRec > 0 Then
                    ' Calculate SAR
                    afParabolicSAR(nCtr) = afParabolicSAR(nCtr - 1) + fAF * (fEP - afParabolicSAR(nCtr - 1))
                    ' The nCtr > 1 test is on the absolute index, which keeps nCtr - 2 inside the
                    ' array. An uptrend SAR may not rise above the lows of the two prior bars. For
                    ' example, a computed 99.5 with prior lows of 100 and 99 is pulled down to 99.
                    If nCtr > 1 Then
                        If afParabolicSAR(nCtr) > afLow(nCtr - 1) Or afParabolicSAR(nCtr) > afLow(nCtr - 2) Then
                            If afLow(nCtr - 2) < afLow(nCtr - 1) Then
                                afParabolicSAR(nCtr) = afLow(nCtr - 2)
                            Else
                                afParabolicSAR(nCtr) = afLow(nCtr - 1)
                            End If
                        End If
                    Else
                        ' At index 1 only one prior bar exists, so only that bar's low caps the
                        ' SAR.
                        If afParabolicSAR(nCtr) > afLow(nCtr - 1) Then
                            afParabolicSAR(nCtr) = afLow(nCtr - 1)
                        End If
                    End If

                    ' A new high moves the EP and raises the AF by fSARStep, capped at fSARMax.
                    ' With a step of 0.02 and a max of 0.2, the AF goes 0.02, 0.04, and so on,
                    ' until it stops at 0.2.
                    If afHigh(nCtr) > fEP Then
                        fEP = afHigh(nCtr)             ' Calculate highest high
                        fAF = fAF + fSARStep           ' Increment acceleration factor
                        If fAF > fSARMax Then fAF = fSARMax ' fAF can't be > max
                    End If
                    ' fPrevEP only rises during an uptrend, so at a reversal it holds the trend's
                    ' highest extreme for seeding the next SAR.
                    If fEP > fPrevEP Then
                        fPrevEP = fEP
                    End If
                End If
                ' A low that crosses the SAR flips the trend. nCurrRec is set to -1 so the
                ' increment at the end of the loop makes it 0, and the next bar reinitializes.
                If afLow(nCtr) < afParabolicSAR(nCtr) Then
                    nCurrPosition = -1
                    nCurrRec = -1
                End If
            Else
                If nCurrRec > 0 Then
                    afParabolicSAR(nCtr) = afParabolicSAR(nCtr - 1) + fAF * (fEP - afParabolicSAR(nCtr - 1))
                    If nCtr > 1 Then
                        ' This mirrors the uptrend rule: a downtrend SAR may not fall below the
                        ' highs of the two prior bars, and it is raised to the higher of them.
                        If afParabolicSAR(nCtr) < afHigh(nCtr - 1) Or afParabolicSAR(nCtr) < afHigh(nCtr - 2) Then
                            If afHigh(nCtr - 2) > afHigh(nCtr - 1) Then
                                afParabolicSAR(nCtr) = afHigh(nCtr - 2)
                            Else
                                afParabolicSAR(nCtr) = afHigh(nCtr - 1)
                            End If
                        End If
                    Else
                        If afParabolicSAR(nCtr) < afHigh(nCtr - 1) Then
                            afParabolicSAR(nCtr) = afHigh(nCtr - 1)
                        End If
                    End If
                    ' A new low lowers the EP and accelerates the AF with the same cap. fPrevEP
                    ' then tracks the lowest EP for the next reversal.
                    If afLow(nCtr) < fEP Then
                        fEP = afLow(nCtr)           ' Calculate lowest low
                        fAF = fAF + fSARStep        ' Increment acceleration factor
                        If fAF > fSARMax Then fAF = fSARMax ' fAF can't be > max
                    End If
                    If fEP < fPrevEP Then
                        fPrevEP = fEP
                    End If
                End If
                ' A high above the SAR flips the trend back to up, using the same -1 trick on
                ' nCurrRec.
                If afHigh(nCtr) > afParabolicSAR(nCtr) Then
                    nCurrPosition = 1
                    nCurrRec = -1
                End If
            End If

            nCurrRec = nCurrRec + 1
        Next nCtr

        ' True is set only after every bar has been processed. An exception that the filter
        ' accepts skips this line.
        indParabolicSAR = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function

End Function

Public Overrides Function indPriceRateOfChange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal nPeriods As Integer, ByRef afROC() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim lCtr As Integer
    Dim nRetVal As Integer
    Dim sNativeStack As String = String.Empty

    Try
        If lNumRec <= 0 Then GoTo modExit
        ' nPeriods must lie between 1 and the last index. For example, a start of 0 with 10
        ' records allows up to 9 periods.
        If nPeriods > (lStartRec + lNumRec - 1) Or nPeriods <= 0 Then GoTo modExit

        ' ReDim Preserve keeps any values the caller already has below lStartRec. The native
        ' routine receives the count and start index and fills from there.
        ReDim Preserve afROC(lStartRec + lNumRec - 1)


        ' The routine reads from lStartRec for lNumRec records, so afClose must hold at least
        ' lStartRec + lNumRec elements.
        nRetVal = indPriceRateOfChangeCPP(afClose, nPeriods, afROC, lNumRec, lStartRec)
        ' The native routine signals success with any nonzero return value.
        indPriceRateOfChange = (nRetVal <> 0)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

modExit:
    Exit Function

End Function

    ''' <summary>
    ''' Builds the random walk index. For each lookback, it divides the move from a past bar to the
    ''' current bar by the average true range of that lookback times the square root of its length.
    ''' It keeps the largest ratio on the high and low sides.
    ''' </summary>
    Public Overrides Function indRandomWalk(ByVal nStartRec As Integer, _
                                            ByVal nNumRec As Integer, _
                                            ByRef afHigh() As Single, _
                                            ByRef afLow() As Single, _
                                            ByRef afClose() As Single, _
                                            ByVal nLBMin As Integer, _
                                            ByVal nLBMax As Integer, _
                                            ByRef afRWIHigh() As Single, _
                                            ByRef afRWILow() As Single, _
                                            ByRef afRWISum() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim nEndRec As Integer, nCtr As Integer, fTR() As Single, fATR() As Single, lCtr As Integer
    Dim x As Single, lCtr2 As Integer, fRWIHigh As Single, fRWILow As Single, bReturn As Boolean
    Dim lCtr3 As Integer, fRWIZScore As Single, fRWIHigh_Renamed As Single
    Dim sNativeStack As String = String.Empty

    Try
        ' Both lookbacks must fit within nNumRec. No further check relates nLBMin to nLBMax.
        If Math.Max(nLBMin, nLBMax) > nNumRec Then GoTo modExit

        ' Allocate memory for return buffers
        ReDim afRWIHigh(nStartRec + nNumRec - 1)
        ReDim afRWILow(nStartRec + nNumRec - 1)
        ReDim afRWISum(nStartRec + nNumRec - 1)
        ' Allocate memory for indicator's temp variables
        ReDim fTR(nStartRec + nNumRec - 1)
        ' fATR(k-1) holds the average true range over the last k bars, for k from 1 to nLBMax.
        ' Together these values form one moving average per lookback length.
        ReDim fATR(nLBMax - 1)
        '
        ' Initialize array of average true ranges to zero.
        '
        For lCtr = 0 To nLBMax - 1
            fATR(lCtr) = 0
        Next lCtr

        For nCtr = nStartRec To nStartRec + nNumRec - 1
            afRWIHigh(nCtr) = 0
            afRWILow(nCtr) = 0
        Next nCtr
        '
        ' Calculate True Range
        '
        bReturn = indTrueRange(nStartRec, nNumRec, afHigh, afLow, afClose, fTR)
        If Not bReturn Then
            indRandomWalk = False
            GoTo modExit
        End If
        '
        ' Calculate sum of moving average of True Ranges
        '
        For lCtr = nLBMax To 1 Step -1
            ' Seeds each average from the bars ending at nStartRec + nLBMax - 1, just before the
            ' first RWI bar. With nLBMax of 3: fATR(0) is TR[s+2], fATR(1) is the mean of
            ' TR[s+1..s+2], and fATR(2) is the mean of TR[s..s+2].
            For lCtr2 = nLBMax - 1 To nLBMax - lCtr Step -1
                fATR(lCtr - 1) = fATR(lCtr - 1) + fTR(nStartRec + lCtr2)
            Next lCtr2
            fATR(lCtr - 1) = fATR(lCtr - 1) / lCtr
        Next lCtr

        '
        ' Calculate RWIs
        '
        For nCtr = nStartRec + nLBMax To nStartRec + nNumRec - 1
            ' RWI values start at nStartRec + nLBMax, so every lookback has data. Earlier outputs
            ' stay zero.
            fRWIHigh = 0
            fRWILow = 0
            fRWIZScore = 0
            fRWIHigh_Renamed = 0

            ' lCtr starts at nLBMax and drops by one per pass, so it always equals nCtr - lCtr2,
            ' the lookback distance. Lookbacks run from nLBMax down to nLBMin + 2. If nLBMin + 2
            ' exceeds nLBMax, the loop is empty and the RWIs are zero.
            lCtr = nLBMax
            For lCtr2 = nCtr - nLBMax To nCtr - (nLBMin + 1) - 1
                ' The denominator is the ATR for this distance times the square root of that
                ' distance. Its magnitude grows with the spread of the lookback window.
                x = fATR(lCtr - 1) * CSng(System.Math.Sqrt(System.Math.Abs(lCtr)))

                ' When the denominator is zero, the ratios from the previous lookback, or zero on
                ' the first pass, carry into the max comparisons.
                If x <> 0 Then
                    ' The high side compares the current high with the low lCtr bars ago. The low
                    ' side compares the high lCtr bars ago with the current low.
                    fRWIZScore = (afHigh(nCtr) - afLow(lCtr2)) / x
                    fRWIHigh_Renamed = (afHigh(lCtr2) - afLow(nCtr)) / x
                End If

                If fRWIZScore > fRWIHigh Then
                    fRWIHigh = fRWIZScore
                End If

                If fRWIHigh_Renamed > fRWILow Then
                    fRWILow = fRWIHigh_Renamed
                End If

                lCtr = lCtr - 1
            Next lCtr2

            afRWIHigh(nCtr) = fRWIHigh
            ' The low RWI is stored negated, so it plots below zero.
            afRWILow(nCtr) = -fRWILow

            ' Clamping at 1 (Technically not correct, but logical.)
            If fRWIHigh > 1 Then
                fRWIHigh = fRWIHigh - 1
            Else
                fRWIHigh = 0
            End If

            If fRWILow > 1 Then
                fRWILow = fRWILow - 1
            Else
                fRWILow = 0
            End If

            ' The sum uses only each side's excess over 1, and a side at or below 1 contributes
            ' nothing. For example, a high side of 1.6 and a low side of 1.2 give 0.6 - 0.2 = 0.4.
            afRWISum(nCtr) = fRWIHigh - fRWILow

            '
            ' We will do a recursive calculation of moving averages to save time.
            '
            For lCtr2 = 0 To nLBMax - 1
                ' Rolls each average forward one bar: turn it back into a sum, add fTR(nCtr), drop
                ' the bar that leaves the window, and divide again. Afterward fATR(k-1) covers the
                ' k bars ending at nCtr, ready for the next bar. nCtr - (lCtr2 + 1) never falls
                ' below nStartRec because nCtr starts at nStartRec + nLBMax.
                fATR(lCtr2) = fATR(lCtr2) * (lCtr2 + 1)
                fATR(lCtr2) = fATR(lCtr2) + fTR(nCtr)
                fATR(lCtr2) = fATR(lCtr2) - fTR(nCtr - (lCtr2 + 1))
                fATR(lCtr2) = fATR(lCtr2) / (lCtr2 + 1)
            Next lCtr2
        Next nCtr

        ' bReturn still holds indTrueRange's True at this point.
        indRandomWalk = bReturn

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function
End Function


''' <summary>
''' Keeps running sums of X, Y, XX and XY over the last nPeriods points. It derives slope = (n*Sxy -
''' Sx*Sy)/(n*Sxx - Sx^2) and intercept = (Sy - slope*Sx)/n. Before nPeriods points have
''' accumulated, the sums cover only the points so far, while n is still nPeriods.
''' </summary>
Public Overrides Function indLeastSquaresFit(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anX() As Integer, ByRef afData() As Single, ByVal nPeriods As Integer, ByRef afSlope() As Single, ByRef afIntercept() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    ' See: http://mathworks.com/access/helpdesk/help/techdoc/data_analysis/f1-17291.html#f1-13838

    Dim nCtr As Integer, dSumXX As Double, dSumXY As Double
    Dim dSumXSffXY As Double, dNumerator As Double, nEndRec As Integer
    Dim dSumY As Double, dSumX As Double
    Dim sNativeStack As String = String.Empty

    Try
        ' A fit needs at least two records.
        If nNumRec <= 1 Then GoTo modExit
        If nPeriods > (nStartRec + nNumRec) Or nPeriods <= 0 Then GoTo modExit ' No period ending at ES record!

        ReDim Preserve afSlope(nStartRec + nNumRec - 1)
        ReDim Preserve afIntercept(nStartRec + nNumRec - 1)

        ' Without X values, each X is its record index. The new array goes back to the caller
        ' through ByRef.
        If anX Is Nothing Then
            ReDim anX(nStartRec + nNumRec - 1)
            For nCtr = nStartRec To nStartRec + nNumRec - 1
                anX(nCtr) = nCtr
            Next nCtr
        End If

        For nCtr = nStartRec To nStartRec + nNumRec - 1
            ' Once the window is full, the oldest point leaves before the new one enters. With
            ' nPeriods of 3, the pass at s + 3 removes point s.
            If nCtr >= nStartRec + nPeriods Then
                dSumX = dSumX - anX(nCtr - nPeriods)
                dSumY = dSumY - afData(nCtr - nPeriods)
                dSumXX = dSumXX - anX(nCtr - nPeriods) * anX(nCtr - nPeriods)
                dSumXY = dSumXY - (anX(nCtr - nPeriods) * afData(nCtr - nPeriods))
            End If

            dSumX = dSumX + anX(nCtr)
            dSumY = dSumY + afData(nCtr)
            dSumXX = dSumXX + anX(nCtr) * anX(nCtr)
            dSumXY = dSumXY + (anX(nCtr) * afData(nCtr))

            ' Example: X of 0, 1, 2 and Y of 1, 3, 5 with n = 3 give Sx 3, Sy 9, Sxx 5 and Sxy 13.
            ' The denominator is 15 - 9 = 6, the slope is (39 - 27)/6 = 2, and the intercept is (9
            ' - 6)/3 = 1.
            dNumerator = nPeriods * dSumXX - (dSumX * dSumX)

            ' A zero denominator repeats the previous slope, or 0 at index 0, so no division by
            ' zero occurs.
            If dNumerator <> 0 Then
                afSlope(nCtr) = CSng((nPeriods * dSumXY - dSumX * dSumY) / dNumerator)
            Else
                If nCtr > 0 Then
                    afSlope(nCtr) = afSlope(nCtr - 1)
                Else
                    afSlope(nCtr) = 0
                End If
            End If

            afIntercept(nCtr) = CSng((dSumY - afSlope(nCtr) * dSumX) / nPeriods)
        Next nCtr

        ' The first intercept is overwritten with the first data value.
        afIntercept(nStartRec) = afData(nStartRec)

        indLeastSquaresFit = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function

End Function

''' <summary>
''' In price mode, divides target by reference on each bar and smooths the ratio with an exponential
''' moving average over nPeriods. In the other mode, compares each series' change over nPeriods
''' bars. For example, a target going from 100 to 110 (1.1) against a reference going from 100 to
''' 105 (1.05) gives about 1.0476.
''' </summary>
Public Overrides Function indRelativeStrength(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal nPeriods As Integer, ByVal nUnitType As enuUnitType, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afRelativeStrength() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim nCtr As Integer, avgTarget() As Single, avgReference() As Single, nEndRec As Integer, bReturn As Boolean, scaleFactor() As Single, rsi() As Single
    Dim sNativeStack As String = String.Empty

    Try
        If nNumRec <= 0 Then GoTo modExit

        bReturn = False

        ReDim Preserve avgTarget(nStartRec + nNumRec - 1)
        ReDim Preserve avgReference(nStartRec + nNumRec - 1)
        ReDim Preserve scaleFactor(nStartRec + nNumRec - 1)
        ' ReDim without Preserve zeroes the output, so bars that a branch does not reach stay 0.
        ReDim afRelativeStrength(nStartRec + nNumRec - 1)

        If nUnitType = enuUnitType.enuUnitPrice Then
            ' The ratio is filled from index 0, not nStartRec, so the moving average has every
            ' earlier bar it may read.
            For nCtr = 0 To nStartRec + nNumRec - 1
                ' A reference equal to the FLT_FLOOR marker or to zero yields a ratio of 0 instead
                ' of a division.
                If afReferenceClose(nCtr) <> FLT_FLOOR And afReferenceClose(nCtr) <> 0 Then
                    avgTarget(nCtr) = afTargetClose(nCtr) / afReferenceClose(nCtr)
                Else
                    avgTarget(nCtr) = 0
                End If
            Next nCtr
            bReturn = indExpMovAvg(nStartRec, nNumRec, avgTarget, nPeriods, afRelativeStrength)
        Else
            ' A negative period is treated as 0. Each bar is then compared with itself, so nonzero
            ' values give ratios of 1.
            nPeriods = Math.Max(nPeriods, 0)
            ' Starting at nPeriods keeps nCtr - nPeriods at index 0 or above.
            For nCtr = nPeriods To nStartRec + nNumRec - 1
                If afTargetClose(nCtr) <> FLT_FLOOR And afTargetClose(nCtr - nPeriods) <> 0 Then
                    avgTarget(nCtr) = afTargetClose(nCtr) / afTargetClose(nCtr - nPeriods)
                Else
                    avgTarget(nCtr) = 0
                End If
                If afReferenceClose(nCtr) <> FLT_FLOOR And afReferenceClose(nCtr - nPeriods) <> 0 Then
                    avgReference(nCtr) = afReferenceClose(nCtr) / afReferenceClose(nCtr - nPeriods)
                Else
                    avgReference(nCtr) = 0
                End If
                ' When the reference changed to or through zero, the result is 0 rather than a
                ' division by zero.
                If avgReference(nCtr) <> 0 Then
                    afRelativeStrength(nCtr) = avgTarget(nCtr) / avgReference(nCtr)
                Else
                    afRelativeStrength(nCtr) = 0
                End If
            Next nCtr
            bReturn = True
        End If
        indRelativeStrength = bReturn

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function

End Function


Public Overrides Function indRelStrengthIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal nPeriods As Integer, ByRef afRSI() As Single) As Boolean

    Dim nRetVal As Integer
    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim sNativeStack As String = String.Empty

    Try
        If lNumRec <= 0 Then GoTo modExit
        ' nPeriods must lie between 1 and the last index, the same rule the rate of change uses.
        If nPeriods > (lStartRec + lNumRec - 1) Or nPeriods <= 0 Then GoTo modExit

        ' Values before lStartRec are kept, and the native routine writes the rest.
        ReDim Preserve afRSI(lStartRec + lNumRec - 1)


        nRetVal = indRelStrengthIndexCPP(afClose, nPeriods, afRSI, lNumRec, lStartRec)

        ' Under Option Strict Off, any nonzero result converts to True.
        indRelStrengthIndex = nRetVal

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

modExit:
    Exit Function
End Function

''' <summary>
''' Cumulative mean of closes starting at nStartRec. Closes of 10, 12 and 14 give 10, 11 and 12.
''' </summary>
Public Overrides Function indRunningAveragePrice(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afClose() As Single, ByRef afRunAvgPrice() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim nCtr As Integer, nWeight As Integer, nSum As Single
    Dim sNativeStack As String = String.Empty

    Try
        If (nNumRec < 1) Then
            indRunningAveragePrice = False
            GoTo modExit
        End If

        ' Allocate memory for indicator's return variable
        ReDim Preserve afRunAvgPrice(nStartRec + nNumRec - 1)
        ' nSum is a Single despite its prefix, so the division keeps fractions.
        nSum = 0.0
        nWeight = 1
        For nCtr = nStartRec To nStartRec + nNumRec - 1
            nSum = nSum + afClose(nCtr)
            afRunAvgPrice(nCtr) = nSum / nWeight
            nWeight = nWeight + 1
        Next nCtr

        indRunningAveragePrice = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function
End Function

Public Overrides Function indSimpleMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal nPeriods As Integer, ByRef afMovAvg() As Single) As Boolean

    Dim nRetVal As Integer
    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim avgCtr As Integer, afTemp() As Single, bReturn As Boolean
    Dim sNativeStack As String = String.Empty

    Try
        If lNumRec <= 0 Then GoTo modExit
        ' Unlike RSI and rate of change, nPeriods here may equal the full length lStartRec +
        ' lNumRec.
        If nPeriods > lStartRec + lNumRec Or nPeriods <= 0 Then GoTo modExit
        ' afData must reach the last requested record before the native call reads it.
        If lStartRec + lNumRec > afData.Length Then GoTo modExit

        ' ReDim Preserve keeps the caller's earlier values, which the copy below relies on.
        ReDim Preserve afMovAvg(lStartRec + lNumRec - 1)

        If lStartRec <= 0 Then
            ' When starting at 0, the native routine writes straight into the output.
            nRetVal = indSimpleMovAvgCPP(afData, nPeriods, afMovAvg, lNumRec, lStartRec)
            bReturn = (nRetVal <> 0)
        Else
            ' Don't do the calculation from the beginning. In this case pass in
            ' a temp array for the results of the calculation.
            ReDim afTemp(lStartRec + lNumRec - 1)
            ' For a later start, results go to a scratch array so that bars before the first full
            ' window keep their existing values.
            nRetVal = indSimpleMovAvgCPP(afData, nPeriods, afTemp, lNumRec, lStartRec)
            bReturn = (nRetVal <> 0)
            ' Now copy the results of the full periods from lStartRec on
            ' into the return array
            If bReturn Then
                ' Only bars with a full window from lStartRec are copied. With lStartRec 10 and
                ' nPeriods 5, copying starts at 14, and bars 10 to 13 keep their prior values.
                For avgCtr = lStartRec + (nPeriods - 1) To lStartRec + lNumRec - 1
                    afMovAvg(avgCtr) = afTemp(avgCtr)
                Next avgCtr
            End If
        End If
        indSimpleMovAvg = bReturn

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try

modExit:
    Exit Function
End Function

''' <summary>
''' Builds bands around a linear regression curve of price, using that curve plus or minus a width
''' from the standard deviation. It then smooths the lower band, curve and upper band with a simple
''' moving average and can shift all three forward by nOffset bars.
''' </summary>
Public Overrides Function indStandardErrorBands(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afPrice() As Single, ByVal nLRPeriods As Integer, ByVal nSmoothingP As Integer, ByVal nOffset As Integer, ByRef afLower() As Single, ByRef afMid() As Single, ByRef afUpper() As Single) As Boolean

    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim nCtr As Integer, bReturn As Boolean, nEndRec As Integer, fStdErr As Single, fLRCurve() As Single, fStdDev() As Single
    Dim fUpperBand() As Single, fLowerBand() As Single
    Dim sNativeStack As String = String.Empty

    Try
        If nNumRec <= 0 Then
            indStandardErrorBands = False
            GoTo modExit
        End If

        ' A regression needs at least two periods, which also guarantees that nCtr - 1 stays at or
        ' above nStartRec in the carry-forward below.
        If nLRPeriods <= 1 Then
            indStandardErrorBands = False
            GoTo modExit
        End If

        If nSmoothingP <= 0 Then
            indStandardErrorBands = False
            GoTo modExit
        End If

        If nOffset < 0 Then
            indStandardErrorBands = False
            GoTo modExit
        End If

        ' Calculate the linear regression curve
        bReturn = indLinearRegressionCurve(nStartRec, nNumRec, afPrice, nLRPeriods, fLRCurve)
        ' The regression curve over nLRPeriods must succeed before anything else is computed.
        If Not bReturn Then
            GoTo modExit
        End If

        ' Calculate the standard deviation around the linear regression curve
        bReturn = indStdDev(nStartRec, nNumRec, afPrice, nLRPeriods, fStdDev)
        ' The deviation uses the same nLRPeriods as the curve, so its first valid bar lines up
        ' with the band loop's start.
        If Not bReturn Then
            GoTo modExit
        End If

        ' Calculate the unsmoothend upper and lower bands

        ReDim fUpperBand(nStartRec + nNumRec - 1)
        ReDim fLowerBand(nStartRec + nNumRec - 1)

        ' Before the first full regression window, both bands equal the curve.
        For nCtr = nStartRec To nStartRec + nLRPeriods - 2
            fUpperBand(nCtr) = fLRCurve(nCtr)
            fLowerBand(nCtr) = fLRCurve(nCtr)
        Next nCtr

        For nCtr = nStartRec + nLRPeriods - 1 To nStartRec + nNumRec - 1
            ' The width is 2 * stddev / sqrt(curve). For example, a curve of 100 and a stddev of 5
            ' give 2 * 5 / 10 = 1, so the bands are 99 and 101. A nonpositive curve has no square
            ' root, so the previous band values carry forward.
            If fLRCurve(nCtr) > 0 Then
                fStdErr = CSng(System.Math.Sqrt(fLRCurve(nCtr)))
                fUpperBand(nCtr) = fLRCurve(nCtr) + (2 * (fStdDev(nCtr) / fStdErr))
                fLowerBand(nCtr) = fLRCurve(nCtr) - (2 * (fStdDev(nCtr) / fStdErr))
            Else
                fUpperBand(nCtr) = fUpperBand(nCtr - 1)
                fLowerBand(nCtr) = fLowerBand(nCtr - 1)
            End If
        Next nCtr

        ' Calculate the smoothed bands and the smoothed midline (LRS)

        bReturn = indSimpleMovAvg(nStartRec, nNumRec, fLowerBand, nSmoothingP, afLower)
        ' The midline is the smoothed regression curve, computed with the same nSmoothingP as the
        ' bands.
        If Not bReturn Then
            GoTo modExit
        End If

        bReturn = indSimpleMovAvg(nStartRec, nNumRec, fLRCurve, nSmoothingP, afMid)
        If Not bReturn Then
            GoTo modExit
        End If

        bReturn = indSimpleMovAvg(nStartRec, nNumRec, fUpperBand, nSmoothingP, afUpper)
        If Not bReturn Then
            GoTo modExit
        End If

        ' Apply the offset
        If nOffset > 0 Then
            ' The shift runs from the end backward so that each source value is read before it is
            ' overwritten. With an offset of 2, the value at s lands at s + 2, and the first two
            ' bars become FLT_FLOOR.
            For nCtr = nStartRec + nNumRec - 1 To nStartRec + nOffset Step -1
                afLower(nCtr) = afLower(nCtr - nOffset)
                afMid(nCtr) = afMid(nCtr - nOffset)
                afUpper(nCtr) = afUpper(nCtr - nOffset)
            Next nCtr
            For nCtr = nStartRec To nStartRec + nOffset - 1
                afLower(nCtr) = FLT_FLOOR
                afMid(nCtr) = FLT_FLOOR
                afUpper(nCtr) = FLT_FLOOR
            Next nCtr
        End If

        ' Any failed step above exits early, so reaching this line means every call succeeded.
        indStandardErrorBands = bReturn

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function
End Function

''' <summary>
''' Takes the square root of indVariance's output for each bar with a full window. Earlier bars get
''' the FLT_FLOOR marker.
''' </summary>
Public Overrides Function indStdDev(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afData() As Single, ByVal nPeriods As Integer, ByRef afStdDev() As Single) As Boolean

    Dim x As Integer, bReturn As Boolean, nEndRec As Integer, fVariance() As Single
    ' VT: added NATIVE EXCEPTION/STACK trace section
    Dim sNativeStack As String = String.Empty

    Try
        ' Argument checks come from indVariance, whose False result ends this routine with False.
        bReturn = indVariance(nStartRec, nNumRec, afData, nPeriods, fVariance)

        If Not bReturn Then
            indStdDev = False
            GoTo modExit
        End If

        ReDim Preserve afStdDev(nStartRec + nNumRec - 1)

        ' Min keeps the marker loop inside the output when nPeriods exceeds nNumRec.
        For x = nStartRec To System.Math.Min(nStartRec + nPeriods - 2, nStartRec + nNumRec - 1)
            afStdDev(x) = FLT_FLOOR
        Next x

        ' The first full window ends at nStartRec + nPeriods - 1, the same bar where
        ' indStandardErrorBands starts reading the deviation.
        For x = nStartRec + nPeriods - 1 To nStartRec + nNumRec - 1
            afStdDev(x) = CSng(System.Math.Sqrt(fVariance(x)))
        Next x

        indStdDev = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' VT: added NATIVE EXCEPTION/STACK trace section
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        GoTo modExit
    End Try

modExit:
    Exit Function
End Function

End Class
