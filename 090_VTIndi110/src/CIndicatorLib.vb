' This class computes technical indicators over parallel Single price arrays, where the array
' index is the bar number and every output array is sized to cover the last bar requested. Most
' indicator methods resize their outputs, then pass the inputs with the count and start bar to a
' matching native routine, and turn a nonzero return into True. Others are built from sibling
' indicators: DI+ and DI- come from indADX, Bollinger bands from indSimpleMovAvg and indStdDev,
' and choppiness from Wilder volatility, a moving average and the highest and lowest values. Beta
' is worked out entirely in managed code. Each method catches exceptions through a filter that
' fills a local string with native exception details and logs it, and the method then returns
' whatever its result held, False unless it was already set.
Imports ZenveLor.CLogAll
Imports ZenveLor.modOTError
Imports ZenveLor.modOTGeneric
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

<ComClass("54E7FB51-F053-4335-96AF-EB8FC3D87F60", "9D5403F9-8F99-4F45-9E4B-27CE2F62272D")>
Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase

    Const FLT_CEIL As Single = Single.MaxValue   '3.402823E+38
    ''' <summary>
    ''' Single.MinValue serves as the no-value marker. Beta treats reference closes equal to it as
    ''' missing, and Bollinger writes it to bars that have no band.
    ''' </summary>
    Const FLT_FLOOR As Single = Single.MinValue  '-3.402823E+38

    ''' <summary>
    ''' Shared fields belong to the class rather than to an instance, so every CIndicatorLib object
    ''' sees the same values.
    ''' </summary>
    Private Shared mbCustNumSet As Boolean = False
    Private Shared mnCustNum As Integer = 0

    ''' <summary>
    ''' Calls goSecurity.Initialize without a null check, so if goSecurity is Nothing the resulting
    ''' exception goes to the filter below.
    ''' </summary>
    Public Sub Initialize()
        ' The filter fills this string with native exception details before the stack unwinds,
        ' which is why it is declared outside the Try.
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            goSecurity.Initialize()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Initialize, this skips the call when goSecurity is Nothing, so calling it before the
    ''' object exists does nothing rather than raising.
    ''' </summary>
    Public Sub ReInitialize()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If goSecurity IsNot Nothing Then
                goSecurity.Initialize()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Example: with lStartRec 10 and lNumRec 5, the output is resized to upper bound 14. The
    ''' routine fills bars 10 to 14, and bars 0 to 9 keep the caller's values.
    ''' </summary>
    Public Overrides Function indAccumDist( _
                    ByVal lStartRec As Integer, _
                    ByVal lNumRec As Integer, _
                    ByRef afHigh() As Single, _
                    ByRef afLow() As Single, _
                    ByRef afClose() As Single, _
                    ByRef afVolume() As Single, _
                    ByRef afAccumDist() As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec > 0 Then
                ' Preserve keeps values below lStartRec, so the output must be sized to the last
                ' bar before the routine writes into it. Elements past that bar are
                ' dropped.
                ReDim Preserve afAccumDist(lStartRec + lNumRec - 1)

                ' The routine reads each series from lStartRec for the count lNumRec.
                ' A nonzero result means success. With lNumRec ≤ 0 nothing is touched and
                ' the result is False.
                indAccumDist = Not (indAccumDistCPP(afHigh, _
                                        afLow, _
                                        afClose, _
                                        afVolume, _
                                        afAccumDist, _
                                        lNumRec, lStartRec) = 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Sizes all four outputs to the same last bar, because the native routine writes the same bar
    ''' range into each of them.
    ''' </summary>
    Public Overrides Function indADX( _
                    ByVal lStartRec As Integer, _
                    ByVal lNumRec As Integer, _
                    ByRef afHigh() As Single, _
                    ByRef afLow() As Single, _
                    ByRef afClose() As Single, _
                    ByVal nPeriods As Integer, _
                    ByRef afADX() As Single, _
                    ByRef afADXR() As Single, _
                    ByRef afPlusDIp() As Single, _
                    ByRef afMinusDIp() As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec > 0 Then
                ReDim Preserve afADX(lStartRec + lNumRec - 1)
                ReDim Preserve afPlusDIp(lStartRec + lNumRec - 1)
                ReDim Preserve afMinusDIp(lStartRec + lNumRec - 1)
                ReDim Preserve afADXR(lStartRec + lNumRec - 1)


                ' The routine's argument order is ADX, +DI, -DI, ADXR, which differs from this
                ' method's parameters, where ADXR comes second. Keep the two lists matched.
                indADX = Not (indADXCPP(afHigh, _
                                        afLow, _
                                        afClose, _
                                        nPeriods, _
                                        afADX, _
                                        afPlusDIp, _
                                        afMinusDIp, _
                                        afADXR, _
                                        lNumRec, lStartRec) = 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the full ADX calculation and keeps only -DI. ADX, ADXR and +DI go into local arrays
    ''' that are thrown away when the method returns.
    ''' </summary>
    Public Overrides Function indDirectionalIndexMinus( _
                                ByVal nStartBar As Integer, _
                                ByVal nEndBar As Integer, _
                                ByVal nPeriods As Integer, _
                                ByRef afHigh() As Single, _
                                ByRef afLow() As Single, _
                                ByRef afClose() As Single, _
                                ByRef afMinusDI() As Single) As Boolean
        Dim afADX() As Single
        Dim afADXR() As Single
        Dim afPlusDI() As Single
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The sizing happens before the range checks, so afMinusDI is resized to upper bound
            ' nEndBar even when the method then returns False.
            ReDim Preserve afADX(nEndBar)
            ReDim Preserve afADXR(nEndBar)
            ReDim Preserve afPlusDI(nEndBar)
            ReDim Preserve afMinusDI(nEndBar)

            ' Set explicitly so that every early GoTo PROC_EXIT returns False.
            indDirectionalIndexMinus = False

            ' The start bar must lie in 0 to nEndBar. Or evaluates both sides, which changes
            ' nothing here.
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo PROC_EXIT
            End If

            If nEndBar < 0 Then
                GoTo PROC_EXIT
            End If

            ' Only the close array's length is checked against nEndBar. The high and low arrays
            ' are not checked here.
            If nEndBar > UBound(afClose) Then
                GoTo PROC_EXIT
            End If

            If nPeriods < 0 Then
                GoTo PROC_EXIT
            End If

            ' The end bar is turned into a count. For example, start 20 and end 99 give 80 bars,
            ' and indADX then sizes the outputs to 20 + 80 - 1 = 99, which matches nEndBar.
            If indADX(nStartBar, nEndBar - nStartBar + 1, _
                afHigh, afLow, afClose, nPeriods, afADX, afADXR, afPlusDI, afMinusDI) Then
                indDirectionalIndexMinus = True
            Else
                indDirectionalIndexMinus = False
                GoTo PROC_EXIT
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

' Reached by the early exits and after the Try. Exit Function returns the value assigned so far.
PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' Mirrors indDirectionalIndexMinus, but here afPlusDI is the caller's array and the other
    ''' three outputs are local scratch arrays.
    ''' </summary>
    Public Overrides Function indDirectionalIndexPlus( _
                                    ByVal nStartBar As Integer, _
                                    ByVal nEndBar As Integer, _
                                    ByVal nPeriods As Integer, _
                                    ByRef afHigh() As Single, _
                                    ByRef afLow() As Single, _
                                    ByRef afClose() As Single, _
                                    ByRef afPlusDI() As Single) As Boolean
        Dim afADX() As Single
        Dim afADXR() As Single
        Dim afMinusDI() As Single
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ReDim Preserve afADX(nEndBar)
            ReDim Preserve afADXR(nEndBar)
            ReDim Preserve afPlusDI(nEndBar)
            ReDim Preserve afMinusDI(nEndBar)

            indDirectionalIndexPlus = False

            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo PROC_EXIT
            End If

            If nEndBar < 0 Then
                GoTo PROC_EXIT
            End If

            If nEndBar > UBound(afClose) Then
                GoTo PROC_EXIT
            End If

            If nPeriods < 0 Then
                GoTo PROC_EXIT
            End If

            If indADX(nStartBar, nEndBar - nStartBar + 1, _
                afHigh, afLow, afClose, nPeriods, afADX, afADXR, afPlusDI, afMinusDI) Then
                indDirectionalIndexPlus = True
            Else
                indDirectionalIndexPlus = False
                GoTo PROC_EXIT
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' Bear power is built on an EMA of the close, which the native routine lines up with the low
    ''' from lStartRec.
    ''' </summary>
    Public Overrides Function indBearPower( _
                    ByVal lStartRec As Integer, _
                    ByVal lNumRec As Integer, _
                    ByRef afLow() As Single, _
                    ByRef afClose() As Single, _
                    ByVal lPeriods As Integer, _
                    ByRef afBearPower() As Single _
                    ) As Boolean

        Dim afEMA() As Single
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (lNumRec <= 0) Then
                GoTo PROC_EXIT
            End If

            ' The period must be positive and no larger than the last bar index. For example,
            ' start 0 and count 10 give a last index of 9, so periods of 1 to 9 pass.
            If lPeriods > lStartRec + lNumRec - 1 _
                Or lPeriods <= 0 Then
                GoTo PROC_EXIT
            End If

            ReDim Preserve afBearPower(lStartRec + lNumRec - 1)

            ' The EMA uses the same start, count and period as the output. The method's final
            ' result is the one assigned from the native routine below.
            indBearPower = indExpMovAvg(lStartRec, _
                        lNumRec, _
                        afClose, _
                        lPeriods, _
                        afEMA)

            ' The EMA of the close is computed into a local array first, then lined up with the low
            ' from lStartRec by the routine.
            indBearPower = Not (indBearPowerCPP(afLow, _
                                    afEMA, _
                                    afBearPower, _
                                    lNumRec, lStartRec) = 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' Computes a rolling beta as the least-squares slope of the target's percent change against
    ''' the reference's percent change over nPeriods bars, using running sums that add the newest
    ''' term and drop the oldest.
    ''' </summary>
    Public Overrides Function indBeta(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                        ByVal nPeriods As Integer, ByRef afTargetClose() As Single, _
                                        ByRef afReferenceClose() As Single, ByRef afBeta() As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim afXY() As Single
            Dim afX() As Single
            Dim afY() As Single
            Dim afXSquared() As Single
            Dim nCurrentEndBar As Integer
            Dim fPctChangeTarget As Single
            Dim fPctChangeReference As Single
            Dim fDenominator As Single
            Dim nCount As Integer
            Dim afPctChangeTarget() As Single
            Dim afPctChangeReference() As Single

            ' The index of the last bar. Every working array, and afBeta, is sized to it.
            nCurrentEndBar = nStartRec + nNumRec - 1
            ' ReDim without Preserve gives arrays filled with zeros. afBeta is replaced as well,
            ' so values the caller held below nStartRec are lost, unlike the native wrappers that
            ' use Preserve.
            ReDim afXY(nCurrentEndBar)
            ReDim afX(nCurrentEndBar)
            ReDim afY(nCurrentEndBar)
            ReDim afXSquared(nCurrentEndBar)
            ReDim afBeta(nCurrentEndBar)

            ReDim afPctChangeTarget(nCurrentEndBar)
            ReDim afPctChangeReference(nCurrentEndBar)

            ' Skip to first valid price in reference data.
            '--------------------------------------------
            For nCount = nStartRec + 1 To nCurrentEndBar
                ' nStartRec is advanced on every pass, including the pass that finds a valid
                ' price, so it ends at the first usable reference bar after the original start.
                ' For example, start 0 with reference close 0 at bar 1 and a real price at bar 2
                ' leaves nStartRec = 2. If no usable bar exists, it ends at the last bar.
                nStartRec = nStartRec + 1
                If (afReferenceClose(nCount) <> 0) And (afReferenceClose(nCount) <> FLT_FLOOR) Then
                    Exit For
                End If
            Next nCount

            For nCount = nStartRec + 1 To nCurrentEndBar
                ' If the current or previous reference close is zero or the floor marker, all sums
                ' and beta are carried forward. That bar's percent changes stay 0, so removing
                ' them nPeriods bars later subtracts nothing.
                If (afReferenceClose(nCount) = 0 Or afReferenceClose(nCount) = FLT_FLOOR) _
                    OrElse (afReferenceClose(nCount - 1) = 0 Or afReferenceClose(nCount - 1) = FLT_FLOOR) Then
                    afBeta(nCount) = afBeta(nCount - 1)
                    afXY(nCount) = afXY(nCount - 1)
                    afX(nCount) = afX(nCount - 1)
                    afY(nCount) = afY(nCount - 1)
                    afXSquared(nCount) = afXSquared(nCount - 1)
                Else
                    ' Only the reference series is screened. A zero previous target close yields
                    ' an infinite or NaN Single rather than an exception.
                    fPctChangeTarget = ((afTargetClose(nCount) - afTargetClose(nCount - 1)) / afTargetClose(nCount - 1)) * 100
                    fPctChangeReference = ((afReferenceClose(nCount) - afReferenceClose(nCount - 1)) / afReferenceClose(nCount - 1)) * 100


                    ' The changes are stored per bar so the same terms can be subtracted when they
                    ' leave the window nPeriods bars later.
                    afPctChangeTarget(nCount) = fPctChangeTarget
                    afPctChangeReference(nCount) = fPctChangeReference

                    ' Update accumulator variables.
                    '------------------------------------
                    afXY(nCount) = afXY(nCount - 1) + (fPctChangeTarget * fPctChangeReference)
                    ' afX sums the target's changes and afY sums the reference's changes.
                    ' afXSquared sums the squares of the reference changes, the same series as
                    ' afY.
                    afX(nCount) = afX(nCount - 1) + fPctChangeTarget
                    afY(nCount) = afY(nCount - 1) + fPctChangeReference
                    afXSquared(nCount) = afXSquared(nCount - 1) + CSng(Math.Pow(fPctChangeReference, 2))

                    ' Beta is written only once the window is full. For example, with nStartRec 2
                    ' and nPeriods 5, terms start at bar 3, bar 7 holds terms 3 to 7, and bar 8
                    ' adds 8 and drops 3, leaving five terms. Earlier bars keep beta 0.
                    If (nCount > (nPeriods + nStartRec)) Then
                        '---------------------------------------------
                        ' Remove trailing terms from accumulator vars.
                        '---------------------------------------------
                        If (nCount > nPeriods) Then
                            afXY(nCount) = afXY(nCount) - (afPctChangeTarget(nCount - nPeriods) * _
                                afPctChangeReference(nCount - nPeriods))

                            afX(nCount) = afX(nCount) - _
                                afPctChangeTarget(nCount - nPeriods)

                            afY(nCount) = afY(nCount) - _
                                afPctChangeReference(nCount - nPeriods)

                            afXSquared(nCount) = afXSquared(nCount) - _
                                CSng(Math.Pow(afPctChangeReference(nCount - nPeriods), 2))
                        End If

                        ' New denominator.
                        '-----------------
                        fDenominator = (nPeriods * afXSquared(nCount)) - CSng(Math.Pow(afY(nCount), 2))
                        ' The denominator is zero when every reference change in the window is
                        ' equal. In that case a positive previous beta is kept, and otherwise beta
                        ' becomes 0.
                        If (fDenominator = 0) Then
                            If (nCount > 0) Then
                                If (afBeta(nCount - 1) > 0) Then
                                    afBeta(nCount) = afBeta(nCount - 1)
                                Else
                                    afBeta(nCount) = 0
                                End If
                            End If
                        Else
                            ' This is n·Σxy − Σx·Σy over n·Σy² − (Σy)². For example, target
                            ' changes 2 and 4 against reference changes 1 and 2 give (20 − 18) /
                            ' (10 − 9) = 2, so the target moves twice as much.
                            afBeta(nCount) = ((nPeriods * afXY(nCount)) - (afX(nCount) * afY(nCount))) / _
                                            fDenominator
                        End If
                    End If
                End If
            Next nCount

            ' Returns True even when no usable reference bar was found and every beta stayed 0.
            indBeta = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Outputs: afDest3 is the simple moving average (middle band), afDest2 is the standard
    ''' deviation, afDest1 is the upper band and afDest4 is the lower band.
    ''' </summary>
    Public Overrides Function indBollingerBands( _
                ByVal nStartRec As Integer, _
                ByVal nNumRec As Integer, _
                ByRef afArrClose() As Single, _
                ByVal nPeriods As Integer, _
                ByVal fDeviations As Single, _
                ByRef afDest1() As Single, _
                ByRef afDest2() As Single, _
                ByRef afDest3() As Single, _
                ByRef afDest4() As Single) As Boolean

        Dim bRet As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim i As Integer

            bRet = False

            If (nNumRec <= 0) Then
                GoTo PROC_EXIT
            End If

            ' The same guard as the power indicators: the period must be positive and no larger
            ' than the last bar index.
            If nPeriods > nStartRec + nNumRec - 1 _
                Or nPeriods <= 0 Then
                GoTo PROC_EXIT
            End If

            ' The standard deviation is computed only if the average succeeds. Otherwise bRet
            ' stays False and the method exits.
            If (indSimpleMovAvg(nStartRec, _
                        nNumRec, _
                        afArrClose, _
                        nPeriods, _
                        afDest3)) Then
                bRet = indStdDev(nStartRec, _
                            nNumRec, _
                            afArrClose, _
                            nPeriods, _
                            afDest2)

            End If

            If Not bRet Then
                indBollingerBands = False
                GoTo PROC_EXIT
            End If

            ' ReDim without Preserve, so bars below nStartRec in the upper and lower bands come
            ' back as 0 rather than the caller's values.
            ReDim afDest1(nStartRec + nNumRec - 1)
            ReDim afDest4(nStartRec + nNumRec - 1)

            i = nStartRec
            ' Marks the warm-up bars as missing, stopping at the last bar. For example, start 0
            ' and period 20 set bars 0 to 18 to the floor, and the first band is at bar 19.
            Do While i <= nStartRec + nNumRec - 1 And i < nStartRec + nPeriods - 1
                afDest1(i) = FLT_FLOOR
                afDest4(i) = FLT_FLOOR
                i = i + 1
            Loop

            For i = nStartRec + nPeriods - 1 To nStartRec + nNumRec - 1
                ' If either input bar is missing, both bands are marked missing too, so callers
                ' can test a single marker.
                If afDest2(i) = FLT_FLOOR Or _
                    afDest3(i) = FLT_FLOOR Then
                    afDest1(i) = FLT_FLOOR
                    afDest4(i) = FLT_FLOOR
                Else
                    ' For example, mean 50, deviation 1.5 and fDeviations 2 give an upper band of
                    ' 53 and a lower band of 47.
                    afDest1(i) = afDest3(i) + (fDeviations * afDest2(i))
                    afDest4(i) = afDest3(i) - (fDeviations * afDest2(i))
                End If
            Next i

            indBollingerBands = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' Mirrors indBearPower, lining the EMA of the close up with the high instead of the low.
    ''' </summary>
    Public Overrides Function indBullPower( _
                ByVal lStartRec As Integer, _
                ByVal lNumRec As Integer, _
                ByRef afHigh() As Single, _
                ByRef afClose() As Single, _
                ByVal lPeriods As Integer, _
                ByRef afBullPower() As Single _
                ) As Boolean
        Dim afEMA() As Single
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (lNumRec <= 0) Then
                GoTo PROC_EXIT
            End If

            ' The period must be positive and no larger than the last bar index, as in
            ' indBearPower.
            If lPeriods > lStartRec + lNumRec - 1 _
                Or lPeriods <= 0 Then
                GoTo PROC_EXIT
            End If

            ReDim Preserve afBullPower(lStartRec + lNumRec - 1)

            indBullPower = indExpMovAvg(lStartRec, _
                        lNumRec, _
                        afClose, _
                        lPeriods, _
                        afEMA)

            ' The EMA of the close is computed into a local array first, then lined up with the high
            ' from lStartRec by the routine.
            indBullPower = Not (indBullPowerCPP(afHigh, _
                                    afEMA, _
                                    afBullPower, _
                                    lNumRec, lStartRec) = 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

PROC_EXIT:
        Exit Function
    End Function

    ''' <summary>
    ''' nPeriods is not validated here and goes to the native routine as given. With lNumRec ≤ 0
    ''' nothing is touched and the result is False.
    ''' </summary>
    Public Overrides Function indCCI( _
                ByVal lStartRec As Integer, _
                ByVal lNumRec As Integer, _
                ByRef afHigh() As Single, _
                ByRef afLow() As Single, _
                ByRef afClose() As Single, _
                ByVal nPeriods As Integer, _
                ByRef afCCI() As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec > 0 Then
                ReDim Preserve afCCI(lStartRec + lNumRec - 1)

                indCCI = Not (indCCICPP(afHigh, _
                                        afLow, _
                                        afClose, _
                                        nPeriods, _
                                        afCCI, _
                                        lNumRec, lStartRec) = 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same shape as indCCI but calls a different native routine. Only lNumRec is checked before
    ''' the call.
    ''' </summary>
    Public Overrides Function indCCIDalriza( _
                ByVal lStartRec As Integer, _
                ByVal lNumRec As Integer, _
                ByRef afHigh() As Single, _
                ByRef afLow() As Single, _
                ByRef afClose() As Single, _
                ByVal nPeriods As Integer, _
                ByRef afCCI() As Single) As Boolean

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec > 0 Then
                ReDim Preserve afCCI(lStartRec + lNumRec - 1)

                indCCIDalriza = Not (indCCIDalrizaCPP(afHigh, _
                                        afLow, _
                                        afClose, _
                                        nPeriods, _
                                        afCCI, _
                                        lNumRec, lStartRec) = 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes no period argument, and the native routine receives only the four series, the output,
    ''' the count and the start.
    ''' </summary>
    Public Overrides Function indChaikinOsc( _
                    ByVal lStartRec As Integer, _
                    ByVal lNumRec As Integer, _
                    ByRef afHigh() As Single, _
                    ByRef afLow() As Single, _
                    ByRef afClose() As Single, _
                    ByRef afVolume() As Single, _
                    ByRef afChaikinOsc() As Single) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec > 0 Then
                ReDim Preserve afChaikinOsc(lStartRec + lNumRec - 1)

                indChaikinOsc = Not (indChaikinOscCPP(afHigh, _
                                        afLow, _
                                        afClose, _
                                        afVolume, _
                                        afChaikinOsc, _
                                        lNumRec, lStartRec) = 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Choppiness is 100 times the log, base nPeriod, of the summed true range over the period
    ''' divided by the high–low range over the same span.
    ''' </summary>
    Public Overrides Function indChoppiness(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                            ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, _
                            ByVal nPeriod As Integer, ByRef afChoppiness() As Single) As Boolean
        Dim afTrueRange() As Single
        Dim afSumTrueRange() As Single
        Dim afHighestHigh() As Single
        Dim afLowestLow() As Single
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim nCount As Integer

            ' Integrity check(s).
            '==================================
            If nNumRec < 1 Then
                indChoppiness = False
                GoTo PROC_EXIT
            End If
            ' A period of 1 would make Math.Log(nPeriod) zero, the divisor of the final formula.
            If nPeriod < 2 Then
                indChoppiness = False
                GoTo PROC_EXIT
            End If
            ' One extra bar is required because the first true range has no previous close.
            If nNumRec < nPeriod + 1 Then
                indChoppiness = False
                GoTo PROC_EXIT
            End If


            ' Step 1) Calculate TR (true range) for each bar
            '-----------------------------------------------
            If (indWildersVolatility(nStartRec, nNumRec, afHigh, afLow, afClose, 1, afTrueRange) = False) Then
                ' Wilder volatility with a period of 1 is used as the per-bar true range.
                indChoppiness = False
                GoTo PROC_EXIT
            End If

            ' Step 2: Calculate SUM(TR) for Period bars. Note, first TRUE_RANGE is undefined.
            '---------------------------------------------------------------------------------
            If indSimpleMovAvg(nStartRec + 1, nNumRec - 1, _
                                afTrueRange, nPeriod, afSumTrueRange) = False Then
                ' The average starts one bar later, with one fewer record, because the first true
                ' range is undefined.
                indChoppiness = False
                GoTo PROC_EXIT
            End If


            ' Step 3: Calculate max(high)-min(low) over period
            '-------------------------------------------------
            ' 3a: max(high)
            If Not (indHighestHigh(nStartRec, nNumRec, afHigh, nPeriod, afHighestHigh)) Then
                indChoppiness = False
                GoTo PROC_EXIT
            End If

            ' 3b: min(low)
            If Not (indLowestLow(nStartRec, nNumRec, afLow, nPeriod, afLowestLow)) Then
                indChoppiness = False
                GoTo PROC_EXIT
            End If


            ' Step 4: Calculate final value
            '------------------------------
            ReDim afChoppiness(nStartRec + nNumRec - 1)

            ' Starting at nStartRec + nPeriod + 1 keeps nCount - nPeriod - 1 at nStartRec or
            ' above. For example, start 0 and period 14 first compute bar 15, which reads the
            ' close of bar 0. Earlier bars stay 0.
            For nCount = nStartRec + nPeriod + 1 To nStartRec + nNumRec - 1

                ' The local high and low arrays are widened in place by the close from nPeriod + 1
                ' bars back. With period 14, bar 20 takes in the close of bar 5.
                afHighestHigh(nCount) = Math.Max(afHighestHigh(nCount), afClose(nCount - nPeriod - 1))
                afLowestLow(nCount) = Math.Min(afLowestLow(nCount), afClose(nCount - nPeriod - 1))

                ' For a flat range the previous value is carried forward, which is 0 at the first
                ' computed bar.
                If ((afHighestHigh(nCount) - afLowestLow(nCount)) = 0) Then
                    afChoppiness(nCount) = afChoppiness(nCount - 1)

                Else
                    ' The average is multiplied back by nPeriod to give the sum. For example,
                    ' period 14, summed true range 28 and range 14 give 100·ln 2 / ln 14 ≈ 26.3,
                    ' and a summed range equal to 14 times the range gives 100.
                    afChoppiness(nCount) = CSng(100 * _
                                            Math.Log(afSumTrueRange(nCount) * nPeriod / (afHighestHigh(nCount) - afLowestLow(nCount)) _
                                                            ) / _
                                            Math.Log(nPeriod))

                End If

            Next nCount

            ' Only reached after every step succeeded. Each failure above leaves through PROC_EXIT
            ' with False.
            indChoppiness = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

PROC_EXIT:
        Exit Function
    End Function

End Class
