' Elementwise math over bar arrays of Single values: absolute value, exponent, power, rounding,
' negation, square root, trigonometry, the four arithmetic operations and remainder, plus a
' windowed midpoint and a windowed mode. Each method takes an inclusive bar range
' nStartBar..nEndBar and resizes its ByRef output with ReDim Preserve, to nEndBar or, in indMode,
' to the input's upper bound. Results land at the same index as the input they came from, and only
' bars in the range are written. A method returns False when its range or parameter checks fail,
' when a helper fails, or when a filtered exception is logged through modOTError, and True once
' its loop finishes. indMidPoint relies on indHighestHigh and indLowestLow elsewhere in the class,
' while the other methods stand alone.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.CIndicatorLibBase

Partial Public Class CIndicatorLib
	Inherits CIndicatorLibBase


    ''' <summary>
    ''' Writes the absolute value of afData(n) into afAbsolute(n) for each bar n from nStartBar to
    ''' nEndBar, so -2.5 becomes 2.5 and 0 stays 0.
    ''' </summary>
    Public Overrides Function indAbsoluteValue(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afAbsolute() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' A start below zero or after the end exits before the function is assigned, so it
            ' returns the Boolean default False and the output array is left untouched.
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ' Preserve keeps any values the caller already holds below nStartBar, and entries
            ' above nEndBar are cut off. afData is not resized here, so it must reach at least
            ' index nEndBar or the loop raises an index error inside the Try.
            ReDim Preserve afAbsolute(nEndBar)

            indAbsoluteValue = False

            For nBar = nStartBar To nEndBar
                afAbsolute(nBar) = System.Math.Abs(afData(nBar))
            Next nBar
            indAbsoluteValue = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Stores e raised to each input value, computed in Double and narrowed to Single. For example,
    ''' 0 gives 1 and 1 gives about 2.71828.
    ''' </summary>
    Public Overrides Function indExponential(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afExp() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afExp(nEndBar)

            indExponential = False

            For nBar = nStartBar To nEndBar
                afExp(nBar) = CSng(System.Math.Exp(CDbl(afData(nBar))))
            Next nBar
            indExponential = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Raises each input to dblPow. The test dblPow Mod 1 is nonzero only when the power has a
    ''' fractional part: 2.5 Mod 1 = 0.5, so a base of -8 with power 2.5 takes the FLT_FLOOR branch,
    ''' while -8 with power 3 yields -512.
    ''' </summary>
    Public Overrides Function indRaiseToPower(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByVal dblPow As Double, ByRef afData() As Single, ByRef afResult() As Single) As Boolean

        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afResult(nEndBar)

            indRaiseToPower = False

            ' A negative base with a fractional power, such as (-8) ^ 0.5, has no real
            ' result, so it gets FLT_FLOOR. By contrast, (-8) ^ 2 gives 64. A NaN input makes
            ' Math.Sign throw.
            For nBar = nStartBar To nEndBar
                '@ This fix will not occur in Excel.  In Excel num using a neg # to a power that's not an integer returns a #NUM! error.

                If (System.Math.Sign(afData(nBar)) = -1) And (dblPow Mod 1# <> 0) Then
                    afResult(nBar) = FLT_FLOOR
                Else
                    ' Positive and zero bases take this path for any power, so 4 with power 0.5
                    ' gives 2. A zero base with a negative power gives positive infinity from the
                    ' ^ operator.
                    afResult(nBar) = CSng(afData(nBar) ^ dblPow)
                End If
            Next nBar
            indRaiseToPower = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Rounds each value to the nearest whole number through Math.Round(Double), which sends exact
    ''' halves to the even neighbour: 2.5 becomes 2, 3.5 becomes 4 and -1.5 becomes -2.
    ''' </summary>
    Public Overrides Function indRoundTheArray(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afRound() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afRound(nEndBar)

            indRoundTheArray = False

            For nBar = nStartBar To nEndBar
                afRound(nBar) = CSng(System.Math.Round(CDbl(afData(nBar))))
            Next nBar
            indRoundTheArray = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Stores, for each bar with a full window of nPeriods bars, the value halfway between that
    ''' window's highest and lowest values as supplied by indHighestHigh and indLowestLow.
    ''' </summary>
    Public Overrides Function indMidPoint(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByVal nPeriods As Integer, ByRef afData() As Single, ByRef afMid() As Single) As Boolean
        Dim nBar As Integer
        Dim afHighest() As Single
        Dim afLowest() As Single
        Dim sNativeInfo As String = String.Empty
        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ' A zero or negative window is rejected before any array is resized.
            If nPeriods <= 0 Then Exit Function

            ReDim Preserve afMid(nEndBar)
            ' The two work arrays start as Nothing, so these statements create fresh zero-filled
            ' arrays sized like the output.
            ReDim Preserve afHighest(nEndBar)
            ReDim Preserve afLowest(nEndBar)

            indMidPoint = False

            ' The helpers receive the bar count (nEndBar - nStartBar) + 1 rather than the end bar,
            ' so bars 10..29 pass 20. And does not short-circuit, so indLowestLow runs even when
            ' indHighestHigh fails. Either failure returns False, with afMid already resized but
            ' not filled.
            If indHighestHigh(nStartBar, (nEndBar - nStartBar) + 1, afData, nPeriods, afHighest) And indLowestLow(nStartBar, (nEndBar - nStartBar) + 1, afData, nPeriods, afLowest) Then
                For nBar = nStartBar To nEndBar
                    ' Only bars with a full window get a midpoint. With nStartBar 10 and nPeriods
                    ' 5 the first is bar 14, and bars 10..13 get 0.
                    If nBar >= (nStartBar + nPeriods) - 1 Then
                        ' Low plus half the range: a high of 12 and a low of 8 give 8 + 4 / 2 =
                        ' 10.
                        afMid(nBar) = CSng(afLowest(nBar) + ((afHighest(nBar) - afLowest(nBar)) / 2))
                    Else
                        afMid(nBar) = 0
                    End If
                Next nBar
                indMidPoint = True
            Else
                indMidPoint = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Flips the sign of each value in the range, so 3 becomes -3 and -1.25 becomes 1.25.
    ''' </summary>
    Public Overrides Function indNegateTheArray(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afNeg() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afNeg(nEndBar)

            indNegateTheArray = False

            For nBar = nStartBar To nEndBar
                afNeg(nBar) = -afData(nBar)
            Next nBar
            indNegateTheArray = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
	
    Public Overrides Function indSquareRoot(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afSqRoot() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afSqRoot(nEndBar)

            indSquareRoot = False

            For nBar = nStartBar To nEndBar
                ' Math.Sign is 1 only for strictly positive values, so zero and negative inputs
                ' both store 0 rather than NaN. A NaN input makes Math.Sign throw.
                If (System.Math.Sign(afData(nBar)) = 1) Then
                    afSqRoot(nBar) = CSng(System.Math.Sqrt(CDbl(afData(nBar))))
                Else
                    afSqRoot(nBar) = 0
                End If
            Next nBar
            indSquareRoot = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Sine of each value taken as radians, computed in Double and stored as Single, so 1.5708
    ''' gives about 1.
    ''' </summary>
    Public Overrides Function indSine(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afSine() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afSine(nEndBar)

            indSine = False

            For nBar = nStartBar To nEndBar
                afSine(nBar) = CSng(System.Math.Sin(CDbl(afData(nBar))))
            Next nBar
            indSine = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Cosine of each value taken as radians, so 0 gives 1 and 3.14159 gives about -1.
    ''' </summary>
    Public Overrides Function indCoSine(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afCoSine() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afCoSine(nEndBar)

            indCoSine = False

            For nBar = nStartBar To nEndBar
                afCoSine(nBar) = CSng(System.Math.Cos(CDbl(afData(nBar))))
            Next nBar
            indCoSine = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Tangent of each value taken as radians. Values near odd multiples of pi/2 give very large
    ''' magnitudes, so 1.57 gives about 1256.
    ''' </summary>
    Public Overrides Function indTan(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData() As Single, ByRef afTan() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afTan(nEndBar)

            indTan = False

            For nBar = nStartBar To nEndBar
                afTan(nBar) = CSng(System.Math.Tan(CDbl(afData(nBar))))
            Next nBar
            indTan = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Adds the two inputs bar by bar, and both inputs must reach index nEndBar.
    ''' </summary>
    Public Overrides Function indAddArrays(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afAddition() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afAddition(nEndBar)

            indAddArrays = False

            For nBar = nStartBar To nEndBar
                afAddition(nBar) = afData1(nBar) + afData2(nBar)
            Next nBar
            indAddArrays = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Stores afData1 minus afData2 for each bar, so 5 and 7 give -2.
    ''' </summary>
    Public Overrides Function indSubtractArrays(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afSubtract() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afSubtract(nEndBar)

            indSubtractArrays = False

            For nBar = nStartBar To nEndBar
                afSubtract(nBar) = CSng(afData1(nBar) - afData2(nBar))
            Next nBar
            indSubtractArrays = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    ''' <summary>
    ''' Multiplies the two inputs bar by bar, so 2.5 and 4 give 10.
    ''' </summary>
    Public Overrides Function indMultiplyArrays(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMultiply() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afMultiply(nEndBar)

            indMultiplyArrays = False

            For nBar = nStartBar To nEndBar
                afMultiply(nBar) = CSng(afData1(nBar) * afData2(nBar))
            Next nBar
            indMultiplyArrays = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    Public Overrides Function indDivideArrays(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afDivide() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afDivide(nEndBar)

            indDivideArrays = False

            For nBar = nStartBar To nEndBar
                ' A zero divisor stores 0 instead of infinity or NaN. For example, 6 over 0 stores
                ' 0, while 6 over 4 stores 1.5.
                If afData2(nBar) = 0 Then
                    afDivide(nBar) = 0
                Else
                    afDivide(nBar) = CSng(afData1(nBar) / afData2(nBar))
                End If
            Next nBar
            indDivideArrays = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
	
    Public Overrides Function indRemainder(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMod() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            ReDim Preserve afMod(nEndBar)

            indRemainder = False

            For nBar = nStartBar To nEndBar
                If afData2(nBar) = 0 Then
                    afMod(nBar) = 0
                Else
                    ' Floating-point Mod allows fractions and keeps the sign of the dividend: 7.5
                    ' Mod 2 = 1.5 and -7 Mod 3 = -1.
                    afMod(nBar) = afData1(nBar) Mod afData2(nBar)
                End If
            Next nBar
            indRemainder = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Finds the most frequent value in each full window of nPeriods bars and stores it at the
    ''' window's last bar. On a tie, nType 1 keeps the larger value and nType -1 the smaller, and
    ''' any other nType returns False after the arrays are resized.
    ''' </summary>
    Public Overrides Function indMode(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByVal nPeriods As Integer, ByVal nType As Integer, ByRef afData() As Single, ByRef afMode() As Single) As Boolean
        Dim nBar As Integer
        Dim nLowerBound As Integer
        Dim nRunningOcc As Integer
        Dim dblHigh As Single
        Dim dblLow As Single
        Dim nRsltNdx As Integer
        Dim nMaxOcc As Integer
        Dim afTemp() As Single
        Dim nModeIdx As Integer
        Dim nBarIdx As Integer
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            If nPeriods <= 0 Then Exit Function

            ' Unlike the other methods, the output and the scratch copy are sized to afData's
            ' upper bound rather than nEndBar. Bars before nStartBar + nPeriods - 1 keep earlier
            ' values, or 0 where the array was newly grown.
            ReDim Preserve afMode(UBound(afData))
            ReDim Preserve afTemp(UBound(afData))

            indMode = False


            If (nType = 1) Or (nType = -1) Then
                ' afTemp keeps the original order of afData, because each window is sorted in
                ' place inside the caller's array and has to be restored afterwards.
                For nIdx = LBound(afData) To UBound(afData)
                    afTemp(nIdx) = afData(nIdx)
                Next nIdx

                ' The last window ends exactly at nEndBar. If nPeriods exceeds the bar count, the
                ' loop never runs and the function still returns True with no modes written.
                For nBarIdx = nStartBar To (nEndBar - nPeriods) + 1
                    ' Array.Sort with an index and length orders just this window in ascending
                    ' order, so equal values sit next to each other and can be counted as runs.
                    Call System.Array.Sort(afData, nBarIdx, nPeriods)
                    nLowerBound = nBarIdx
                    nRunningOcc = 1
                    ' Reset for each window so that one window's counts never carry into the next.
                    nMaxOcc = 0
                    For nModeIdx = (nBarIdx + 1) To ((nBarIdx + nPeriods) - 1)
                        ' Extends the current run while values match. When a new value appears,
                        ' the finished run is compared with the best count so far, and a longer
                        ' run replaces the stored mode.
                        If (afData(nModeIdx) = afData(nLowerBound)) Then
                            nRunningOcc = nRunningOcc + 1
                        Else
                            If (nRunningOcc > nMaxOcc) Then
                                afMode(((nBarIdx + nPeriods) - 1)) = afData(nLowerBound)
                                nMaxOcc = nRunningOcc
                            Else
                                ' On a tie, nType 1 keeps the larger of the stored and new values.
                                ' With nType -1 nothing changes, and because the sort is ascending
                                ' the earlier, smaller value stays.
                                If (nRunningOcc = nMaxOcc) And (nType = 1) Then
                                    dblHigh = afMode(((nBarIdx + nPeriods) - 1))
                                    dblLow = afData(nLowerBound)
                                    afMode(((nBarIdx + nPeriods) - 1)) = System.Math.Max(dblHigh, dblLow)
                                End If
                            End If
                            'Pick up the next number.
                            nLowerBound = nModeIdx
                            nRunningOcc = 1
                        End If
                    Next nModeIdx

                    ' The final run never meets a differing value inside the loop, so it is judged
                    ' here. Window 3,1,3,2,2 sorts to 1,2,2,3,3, and the runs of 1 and then 2 make
                    ' 2 the mode. The tying final run of 3s makes it 3 for nType 1 but leaves 2
                    ' for nType -1. With nPeriods 1, the single value is its own mode.
                    If nRunningOcc > nMaxOcc Then
                        afMode(((nBarIdx + nPeriods) - 1)) = afData(nLowerBound)
                    Else
                        If (nRunningOcc = nMaxOcc) And (nType = 1) Then
                            dblHigh = afMode(((nBarIdx + nPeriods) - 1))
                            dblLow = afData(nLowerBound)
                            afMode(((nBarIdx + nPeriods) - 1)) = System.Math.Max(dblHigh, dblLow)
                        End If
                    End If

                    ' Restores this window from afTemp so the next, overlapping window is sorted
                    ' from the original values. If an exception stops the loop first, afData may
                    ' be left partly sorted.
                    For nRsltNdx = nBarIdx To (nBarIdx + nPeriods) - 1
                        afData(nRsltNdx) = afTemp(nRsltNdx)
                    Next nRsltNdx
                Next nBarIdx

                indMode = True
            Else
                indMode = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function	
End Class
