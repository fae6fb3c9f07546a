' Computes indicator series over records lStartRec to lStartRec + lNumRec - 1, sizes each ByRef
' output array itself, and returns True on success. indSmoothD calls the two-pole smoother
' indOptiSmooth three times: once each for a short and a long smooth, whose difference it takes,
' and once for a trigger line. indFocusedCCI and indFocusedRelStrengthIndex share one pipeline:
' Focus filters the input, CalculatePeriod measures a per-bar cycle length from it, and that
' length sets the alpha of the exponential averages behind the CCI or RSI. Records a loop cannot
' reach, because it needs earlier bars, stay zero.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CACT2IndicatorLib
  
  ''' <summary>
  ''' Two-pole recursive filter of a two-bar average of afData. Because f1 + f2 + f3 = 1, a constant
  ''' input of 10 settles to an output of 10. The feedback runs in Double, and only the stored
  ''' output is rounded to Single.
  ''' </summary>
  Public Function indOptiSmooth(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                  ByVal Periods As Integer, _
                                  ByVal afData() As Single, ByRef afOptiSmooth() As Single) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim sngOPTIc As Double, sng_e1 As Double, sng_f1 As Double, sng_f2 As Double, sng_f3 As Double
      Dim adOptiSoothTemp() As Double
      Dim lCurRec As Integer

      If lNumRec <= 0 Then Return False

      ReDim adOptiSoothTemp(lStartRec + lNumRec - 1)
      ReDim afOptiSmooth(lStartRec + lNumRec - 1)
      ' A larger Periods moves sngOPTIc toward 1, which shifts weight onto the feedback terms and
      ' gives a smoother, slower output.
      sngOPTIc = Math.Exp((-4.442208259999999 / Periods))
      sng_e1 = (2 * sngOPTIc * Math.Cos((2.2211041299999996 / Periods)))
      sng_f2 = sng_e1
      sng_f3 = (-sngOPTIc * sngOPTIc)
      sng_f1 = (1 - sng_f3 - sng_f2)

      ' Starts at record 2 at least, because each step reads two earlier results. With lStartRec =
      ' 0, the first two outputs stay 0.
      For lCurRec = Math.Max(2, lStartRec) To lStartRec + lNumRec - 1
        adOptiSoothTemp(lCurRec) = (sng_f1 * (afData(lCurRec) + afData(lCurRec - 1)) / 2) + sng_f2 * adOptiSoothTemp(lCurRec - 1) + sng_f3 * adOptiSoothTemp(lCurRec - 2)
        afOptiSmooth(lCurRec) = CSng(adOptiSoothTemp(lCurRec))
      Next lCurRec

      Return True

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Puts the short-minus-long OptiSmooth difference in afSmoothD. Puts the same smoother, run over
  ''' that difference with SigPeriods, in afTrigger. Any failing step returns False at once.
  ''' </summary>
  Public Function indSmoothD(ByVal lStartRec As Integer, _
                              ByVal lNumRec As Integer, ByVal ShortPeriods As Integer, ByVal LongPeriods As Integer, _
                              ByVal SigPeriods As Integer, ByVal afData() As Single, _
                              ByRef afSmoothD() As Single, ByRef afTrigger() As Single) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim afOptiSmooth As Single(), afLongOptiSmooth As Single()
      Dim lCurRec As Integer

      If lNumRec <= 0 Then Return False

      ReDim afSmoothD(lStartRec + lNumRec - 1)

      If Not indOptiSmooth(lStartRec, lNumRec, _
                                ShortPeriods, afData, _
                                afOptiSmooth) Then Return False

      If Not indOptiSmooth(lStartRec, lNumRec, _
                                LongPeriods, afData, _
                                afLongOptiSmooth) Then Return False

      ' Calculate difference between OptiSmooth 1 and OptiSmooth 2
      For lCurRec = lStartRec To lStartRec + lNumRec - 1
        afSmoothD(lCurRec) = afOptiSmooth(lCurRec) - afLongOptiSmooth(lCurRec)
      Next lCurRec

      ' Must follow the difference loop, because it reads afSmoothD. indOptiSmooth sizes
      ' afTrigger.
      If Not indOptiSmooth(lStartRec, lNumRec, _
                                SigPeriods, afSmoothD, _
                                afTrigger) Then Return False

      Return True
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Focuses the typical price (high + low + close) / 3 and measures a per-bar period from it. Then
  ''' divides the focused value's distance from its exponential average by the exponential average
  ''' of that distance.
  ''' </summary>
  Public Function indFocusedCCI(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                  ByVal nMinPer As Integer, ByVal nMaxPer As Integer, _
                                  ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, _
                                  ByRef afAdaptCCI() As Single) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim afCloseF() As Single, dSingleAD As Double, afPer() As Single
      Dim afTp() As Single, adAv() As Double, lCurRec As Integer
      Dim sngAlpha As Single, dAv As Double, dAD As Double

      If lNumRec <= 0 Then Return False

      ReDim afCloseF(lStartRec + lNumRec - 1)
      ReDim afTp(lStartRec + lNumRec - 1)
      ReDim adAv(lStartRec + lNumRec - 1)
      ReDim afAdaptCCI(lStartRec + lNumRec - 1)

      For lCurRec = lStartRec To lStartRec + lNumRec - 1
        afTp(lCurRec) = (afHigh(lCurRec) + afLow(lCurRec) + afClose(lCurRec)) / 3.0F
      Next lCurRec

      If Not Focus(afTp, nMinPer, nMaxPer, lStartRec, lNumRec, afCloseF) Then Return False

      If Not CalculatePeriod(afCloseF, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then Return False

      For lCurRec = lStartRec To lStartRec + lNumRec - 1
        ' With afPer = 10, alpha = 2 / 11 ≈ 0.18, so a longer cycle gives slower averages. dAv and
        ' dAD start at 0, so both averages build up from zero.
        sngAlpha = 2.0F / (afPer(lCurRec) + 1.0F)
        adAv(lCurRec) = sngAlpha * afCloseF(lCurRec) + (1.0F - sngAlpha) * dAv
        dSingleAD = sngAlpha * Math.Abs(afCloseF(lCurRec) - adAv(lCurRec)) + (1.0F - sngAlpha) * dAD

        ' Example: focused 2, average 1.5 and deviation 0.5 give 0.5 / 0.0075 ≈ 66.7. A zero
        ' deviation, as on a flat series, yields 0 instead of a division by zero.
        If dSingleAD > 0 Then
          afAdaptCCI(lCurRec) = CSng((afCloseF(lCurRec) - adAv(lCurRec)) / (0.015 * dSingleAD))
        Else
          afAdaptCCI(lCurRec) = 0
        End If

        dAv = adAv(lCurRec)
        dAD = dSingleAD
      Next lCurRec

      Return True
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' RSI of the focused close built from exponential averages of up and down moves, with alpha
  ''' taken per bar from the measured period.
  ''' </summary>
  Public Function indFocusedRelStrengthIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                                ByVal nMinPer As Integer, ByVal nMaxPer As Integer, _
                                                ByRef afClose() As Single, _
                                                ByRef afFocusedRSI() As Single) As Boolean
    Dim strNativeErrorInfo As String = String.Empty

    Try
      Dim afCloseF() As Single, afPer() As Single, sngAlpha As Single
      Dim dAvU As Double, dAvD As Double, dU As Double, dD As Double, lCurRec As Integer

      If lNumRec <= 0 Then Return False

      ReDim afCloseF(lStartRec + lNumRec - 1)

      If afClose Is Nothing OrElse afClose.Length = 0 Then Return False

      ReDim afFocusedRSI(lStartRec + lNumRec - 1)

      If Not Focus(afClose, nMinPer, nMaxPer, lStartRec, lNumRec, afCloseF) Then Return False

      If Not CalculatePeriod(afCloseF, nMinPer, nMaxPer, lStartRec, lNumRec, afPer) Then Return False

      ' Starts at record 1 at least, because each step compares with the previous bar, so record 0
      ' stays 0.
      For lCurRec = Math.Max(lStartRec, 1) To lStartRec + lNumRec - 1

        sngAlpha = 2 / (afPer(lCurRec) + 1)

        dU = sngAlpha * Math.Max(afCloseF(lCurRec) - afCloseF(lCurRec - 1), 0.0F) + (1.0F - sngAlpha) * dAvU
        dD = sngAlpha * Math.Max(afCloseF(lCurRec - 1) - afCloseF(lCurRec), 0.0F) + (1.0F - sngAlpha) * dAvD

        ' Up 0.3 and down 0.1 give 100 × 0.3 / 0.4 = 75. When both are zero, the previous value is
        ' repeated.
        If dU + dD > 0 Then
          afFocusedRSI(lCurRec) = CSng(100 * dU / (dU + dD))
        Else
          afFocusedRSI(lCurRec) = afFocusedRSI(lCurRec - 1)
        End If

        dAvU = dU
        dAvD = dD
      Next lCurRec

      Return True
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' The first stage works on the second difference of afData, which is zero for constant or
  ''' straight-line data: 1, 2, 3, 4 gives Temp = 0 and so FocusedData = 0. The second stage is
  ''' indOptiSmooth's smoother form, set by MinPeriods.
  ''' </summary>
  Private Shared Function Focus(ByVal afData() As Single, ByVal MinPeriods As Integer, ByVal MaxPeriods As Integer, _
                                ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef FocusedData() As Single) As Boolean
    If lNumRec <= 0 Then Return False

    Dim a As Double, b As Double, c1 As Double, c2 As Double, c3 As Double
    Dim sp As Double

    Dim Temp() As Double, Result() As Double
    ReDim Temp(lStartRec + lNumRec - 1), Result(lStartRec + lNumRec - 1), FocusedData(lStartRec + lNumRec - 1)

    b = (4.44284032563 / MaxPeriods)
    a = (Math.Cos(b) + Math.Sin(b) - 1) / Math.Cos(b)

    sp = Math.Exp(-4.44284032563 / MinPeriods)
    c2 = 2 * sp * Math.Cos((2.221420162815 / MinPeriods))
    c3 = -sp * sp
    ' Halved because c1 multiplies the sum of two Temp values. This keeps 2 × c1 + c2 + c3 = 1.
    c1 = (1 - c2 - c3) / 2

    For CurRec As Integer = Math.Max(2, lStartRec) To lStartRec + lNumRec - 1
      Temp(CurRec) = (1 - a / 2) * (1 - a / 2) * (afData(CurRec) - 2 * afData(CurRec - 1) + afData(CurRec - 2))
      Temp(CurRec) += 2 * (1 - a) * Temp(CurRec - 1) - (1 - a) * (1 - a) * Temp(CurRec - 2)
      Result(CurRec) = c1 * (Temp(CurRec) + Temp(CurRec - 1)) + c2 * Result(CurRec - 1) + c3 * Result(CurRec - 2)
      FocusedData(CurRec) = CSng(Result(CurRec))
    Next

    Return True
  End Function

  ''' <summary>
  ''' afPer is sized before the checks below, so a False result still leaves a zero-filled array.
  ''' From record 6 on, every value lies within nMinPeriods to nMaxPeriods.
  ''' </summary>
  Private Shared Function CalculatePeriod(ByVal afData() As Single, ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer, _
                                          ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPer() As Single) As Boolean


    Dim lUpperRec As Integer = lStartRec + lNumRec - 1
    Dim dtI1(lUpperRec) As Double, Q1(lUpperRec) As Double, Q2(lUpperRec) As Double
    Dim I3(lUpperRec) As Double, Q2Temp(lUpperRec) As Double, I1(lUpperRec) As Double
    Dim Q3(lUpperRec) As Double, I2(lUpperRec) As Double, Re(lUpperRec) As Double
    Dim Im(lUpperRec) As Double
    Dim dtPer(lUpperRec) As Double

    ' Create arrays such as signal processing variables
    ReDim afPer(lUpperRec)

    'Min period cannot be less than 2
    If nMinPeriods < 2 Then Return False

    'Max period cannot be less than 3
    If nMaxPeriods < 3 Then Return False

    'Array must have at least 7 bars 
    If lUpperRec < 6 Then Return False

    ' Initialize value for the first bars
    If lStartRec < 6 Then
      ' Bars below 6 lack the history the loop reads and get a fixed 6. Bar 6 is then overwritten.
      For CurRec As Integer = lStartRec To 6
        afPer(CurRec) = 6
      Next CurRec
    End If

    For CurRec As Integer = Math.Max(lStartRec, 6) To lUpperRec
      Dim sngReOld As Double, sngImOld As Double, sngI2Old As Double, sngQ2Old As Double

      'Detrend Smooth prices and multiply it by the Hilbert Transform multiplier
      dtI1(CurRec) = (4 * afData(CurRec) + 3 * afData(CurRec - 1) + 2 * afData(CurRec - 2) + afData(CurRec - 3)) / 10
      ' The multiplier grows with the previous period: 0.046 × 20 + 0.332 = 1.252. At the first
      ' bar, where dtPer is still 0, it is 0.332.
      Q1(CurRec) = (0.25 * dtI1(CurRec) + 0.75 * dtI1(CurRec - 2) - 0.75 * dtI1(CurRec - 4) - 0.25 * dtI1(CurRec - 6)) * (0.046 * dtPer(CurRec - 1) + 0.332)

      ' This is my own invention - averaging I1 and Q1 makes result smoother 
      I1(CurRec) = (0.25 * Q1(CurRec) + 0.75 * Q1(CurRec - 2) - 0.75 * Q1(CurRec - 4) - 0.25 * Q1(CurRec - 6)) * (0.046 * dtPer(CurRec - 1) + 0.332)

      'Advance the phase of the I1 by Q1 by 90 degrees
      Q2(CurRec) = Q1(CurRec - 3)
      Q2Temp(CurRec) = 0.25 * Q2(CurRec) + 0.75 * Q2(CurRec - 2) - 0.75 * Q2(CurRec - 4) - 0.25 * Q2(CurRec - 6)

      I2(CurRec) = 0.25 * I1(CurRec) + 0.75 * I1(CurRec - 2) - 0.75 * I1(CurRec - 4) - 0.25 * I1(CurRec - 6)

      'Phasor addition for 3 bar averaging
      I3(CurRec) = Q2(CurRec) - I2(CurRec)
      Q3(CurRec) = I1(CurRec) + Q2Temp(CurRec)
      I3(CurRec) = 0.15 * I3(CurRec) + 0.85 * (I3(CurRec - 1))
      Q3(CurRec) = 0.15 * Q3(CurRec) + 0.85 * (Q3(CurRec - 1))

      'Calculate of the product of current and previous phasors
      sngReOld = I3(CurRec) * I3(CurRec - 1)
      sngImOld = I3(CurRec) * Q3(CurRec - 1)
      sngI2Old = Q3(CurRec) * Q3(CurRec - 1)
      sngQ2Old = Q3(CurRec) * I3(CurRec - 1)
      Re(CurRec) = sngReOld + sngI2Old
      Im(CurRec) = sngImOld - sngQ2Old
      Re(CurRec) = 0.2 * Re(CurRec) + 0.8 * (Re(CurRec - 1))
      Im(CurRec) = 0.2 * Im(CurRec) + 0.8 * (Im(CurRec - 1))

      ' If either part is zero, dtPer stays 0 for this bar. The 0.67 limit below then raises it,
      ' as it does a negative raw value.
      If Im(CurRec) <> 0 And Re(CurRec) <> 0 Then dtPer(CurRec) = 6.28 / Math.Atan(Im(CurRec) / Re(CurRec))
      'On the next statement 1.5 factor could be changed to higher value like 1.6 and lower vice verse. 
      If dtPer(CurRec) > 1.5 * dtPer(CurRec - 1) Then dtPer(CurRec) = 1.5 * dtPer(CurRec - 1)
      If dtPer(CurRec) < 0.67 * dtPer(CurRec - 1) Then dtPer(CurRec) = 0.67 * dtPer(CurRec - 1)

      'Minimum 
      If dtPer(CurRec) < nMinPeriods Then dtPer(CurRec) = nMinPeriods

      'Maximum
      If dtPer(CurRec) > nMaxPeriods Then dtPer(CurRec) = nMaxPeriods

      ' With limits 10 and 48, a previous 20 and a raw 40 become 30 after the cap, then 0.2 × 30 +
      ' 0.8 × 20 = 22. On the first bar the previous value is 0, so the limits give 0, the minimum
      ' lifts it to 10, and this line yields 2.
      dtPer(CurRec) = 0.2 * dtPer(CurRec) + 0.8 * dtPer(CurRec - 1)
      ' dtPer climbs from zero (2, then 3.6 with minimum 10), so this second clamp makes those
      ' early bars report nMinPeriods.
      afPer(CurRec) = Math.Min(nMaxPeriods, Math.Max(nMinPeriods, CSng(dtPer(CurRec))))
    Next

    Return True
  End Function

End Class
