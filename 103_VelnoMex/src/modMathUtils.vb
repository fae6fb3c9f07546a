' Compares prices and other floating-point values within a tolerance, returning -1, 0 or 1 as the
' first value is below, near or above the second. ComparePrices and the mixed Single/Double forms
' reduce to CompareSingles or CompareDoubles, and GetDPPricePrecission uses NumDecimals to pick a
' display precision from a data series. Every routine wraps its body in the same Try, whose filter
' collects native exception details that are then logged. When that filter accepts an exception,
' the function returns its type's default (0 or False), so a failed comparison reads as equal.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Module modMathUtils

    ''' <summary>
    ''' PRICE_EPSILON is the fixed tolerance of ComparePrices and of the percentage test in
    ''' CompareSinglesPct; DEFAULT_DOUBLE_PRECISION replaces any precision of 0 or less in
    ''' CompareDoubles.
    ''' </summary>
    Public Const PRICE_EPSILON As Single = 0.01!, DEFAULT_DOUBLE_PRECISION As Double = 0.00001


    Public Function ComparePrices(ByVal fPrice1 As Single, ByVal fPrice2 As Single) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            ' Prices closer than one cent count as equal: 10.004 against 10.0 gives a difference
            ' of 0.004, below 0.01, so 0.
            ComparePrices = CompareSingles(fPrice1, fPrice2, PRICE_EPSILON)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Function CompareDoubleToSingle(ByVal dDouble As Double, ByVal fSingle As Single, ByVal dPrecision As Double) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            ' The Single is widened to Double, which can add tiny digits: 1.1 as Single becomes
            ' about 1.10000002, which is still within the default 0.00001 of the Double 1.1, so
            ' the result is 0.
            CompareDoubleToSingle = CompareDoubles(dDouble, fSingle, dPrecision)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Function CompareSingleToDouble(ByVal fSingle As Single, ByVal dDouble As Double, ByVal dPrecision As Double) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            ' The argument order is the reverse of CompareDoubleToSingle, so the sign is relative
            ' to the Single.
            CompareSingleToDouble = CompareDoubles(fSingle, dDouble, dPrecision)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    ''' <summary>
    ''' Unlike CompareDoubles, there is no default here: a precision of 0 or less never yields 0,
    ''' and two equal values then return 1.
    ''' </summary>
    Public Function CompareSingles(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fPrecission As Single) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            Dim fDiff As Single
            fDiff = fValue1 - fValue2
            If Math.Abs(fDiff) < fPrecission Then
                CompareSingles = 0
                Exit Function
            End If

            ' A NaN difference fails both tests and falls through to 1.
            If fDiff < 0 Then
                CompareSingles = -1
                Exit Function
            End If

            CompareSingles = 1

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Function CompareDoubles(ByVal dValue1 As Double, ByVal dValue2 As Double, Optional ByVal dPrecision As Double = 0) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            Dim dDiff As Double

            ' The optional precision defaults to 0, which lands here, so callers that omit it
            ' compare to within 0.00001.
            If dPrecision <= 0 Then dPrecision = DEFAULT_DOUBLE_PRECISION
            dDiff = dValue1 - dValue2
            If Math.Abs(dDiff) < dPrecision Then
                CompareDoubles = 0
                Exit Function
            End If

            If dDiff < 0 Then
                CompareDoubles = -1
                Exit Function
            End If

            CompareDoubles = 1

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Function GetDPPricePrecission(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            ' An out-of-range record, including any record of an empty series, gives 2 before the
            ' last record's Close is read.
            If nRec < 0 Or nRec >= oDP.NumRec Then
                GetDPPricePrecission = 2
                Exit Function
            End If

            Dim nNumDecimals As Integer
            Dim fOpen As Single, fHigh As Single, fLow As Single, fClose As Single

            fOpen = oDP.Open(nRec)
            fHigh = oDP.High(nRec)
            fLow = oDP.Low(nRec)
            fClose = oDP.Close(nRec)

            ' Takes the most decimals shown by any of the record's four prices, e.g. open 1.25 and
            ' close 1.2345 give 4.
            nNumDecimals = Math.Max(NumDecimals(fOpen), Math.Max(NumDecimals(fHigh), Math.Max(NumDecimals(fLow), NumDecimals(fClose))))

            ' The floor comes from the series' last Close, not from record nRec. A last close of
            ' 1.5 with record prices having 2 decimals gives Max(4, 2) = 4; a last close of 50
            ' with 50.25 gives 2.
            Select Case oDP.Close(oDP.NumRec - 1)
                Case Is < 2
                    GetDPPricePrecission = Math.Max(4, nNumDecimals)
                Case Is < 10
                    GetDPPricePrecission = Math.Max(3, nNumDecimals)
                Case Else
                    GetDPPricePrecission = Math.Max(2, nNumDecimals)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Function MakePercent(ByVal fValue As Single) As Single

        Dim sNatErrMsg As String = String.Empty

        Try
            ' Turns a ratio into a percent change: 1.05 gives 5 and 0.9 gives -10, both
            ' approximately because Single is used.
            MakePercent = (fValue - 1) * 100
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Function CompareSinglesPct(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fMaxPct As Single) As Integer

        Dim sNatErrMsg As String = String.Empty

        Try
            Dim fDiff As Single
            ' The change is relative to fValue1: 100 and 103 give 0.03. A zero fValue1 gives an
            ' infinity or NaN in Single arithmetic rather than an exception.
            fDiff = (fValue2 - fValue1) / fValue1

            ' fMaxPct is a fraction, not a percent, and the 0.01 tolerance widens it: with 0.05, a
            ' change of 0.055 still counts as within and returns 0, while 100 to 110 gives 0.10
            ' and returns 1.
            If CompareSingles(Math.Abs(fDiff), fMaxPct, PRICE_EPSILON) <= 0 Then
                CompareSinglesPct = 0
                Exit Function
            End If

            If fDiff < 0 Then
                CompareSinglesPct = -1
                Exit Function
            End If

            CompareSinglesPct = 1

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    Public Sub IntRangeCheck(ByRef val As Integer, ByVal min As Integer, ByVal max As Integer)

        Dim sNatErrMsg As String = String.Empty

        Try
            ' Clamps in place through ByRef: 15 with range 0 to 10 becomes 10. When min exceeds
            ' max, the second test wins and val ends at min.
            If val > max Then val = max
            If val < min Then val = min
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returned as Double so results beyond the Integer range fit: 5 gives 5*4*3*2 = 120. Inputs of
    ''' 1, 0 or below skip the loop and give 1, and above 170 the product overflows Double to
    ''' infinity.
    ''' </summary>
    Public Function Factorial(ByVal nBase As Integer) As Double

        Dim sNatErrMsg As String = String.Empty

        Try
            Dim i As Integer, lRunningProduct As Double

            lRunningProduct = 1
            For i = nBase To 2 Step -1
                lRunningProduct = lRunningProduct * i
            Next i
            Factorial = lRunningProduct
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    'Added to VTUtility to replace IS_BOOL in lVarTypeConv.bas of old pUtility.
    Public Function IsBool(ByVal sData As String) As Boolean

        Dim sNatErrMsg As String = String.Empty

        Try
            ' Matches "True" or "False" in any letter case; surrounding spaces are not trimmed, so
            ' " true" is not a Boolean string.
            IsBool = (StrComp(System.Boolean.FalseString, sData, CompareMethod.Text) = 0 Or StrComp(System.Boolean.TrueString, sData, CompareMethod.Text) = 0)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

    ''' <summary>
    ''' GetDPPricePrecission passes each Single price here widened to Double; the result is between
    ''' 0 and 8.
    ''' </summary>
    Public Function NumDecimals(ByVal fNumber As Double) As Integer

        Dim sNatErrMsg As String = String.Empty
        Dim nDecimals As Integer
        Dim dNumber As Decimal

        Try
            ' Shifts the decimal point until the fraction is within 1E-8, capped at 8 digits. For
            ' example, 1.25 becomes 12.5 and then 125, giving 2; whole numbers give 0. The shifts
            ' are exact in Decimal, and a Single price is taken at its own 7 digits, so 1.1 gives 1.
            ' Decimal holds numbers below 1E28; larger ones are whole, and NaN has no decimals: 0.
            If Not (Math.Abs(fNumber) < 1.0E+28) Then Return 0
            If CDbl(CSng(fNumber)) = fNumber Then dNumber = CDec(CSng(fNumber)) Else dNumber = CDec(fNumber)
            Do While nDecimals < 8 And Math.Abs(dNumber - Math.Floor(dNumber)) > 0.00000001D
                dNumber = dNumber * 10
                nDecimals = nDecimals + 1
            Loop

            NumDecimals = nDecimals
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrMsg, False)
        End Try

    End Function

End Module
