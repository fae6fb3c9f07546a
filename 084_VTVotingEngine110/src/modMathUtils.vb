Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Every routine here runs its body inside a Try whose filter decides whether the exception is
''' caught. When it is caught, it is logged and the routine returns its type's default: 0 for the
''' comparisons, which callers read as equal, and 0.0, 0 or False for the others.
''' </summary>
Public Module modMathUtils


#Region "Prices"
    ''' <summary>
    ''' This is an absolute tolerance for prices: 10.004 and 10.0 compare equal, while 10.02 and
    ''' 10.0 do not. CompareSinglesPct also uses it as slack on a fraction.
    ''' </summary>
    Public Const PRICE_EPSILON As Single = 0.01F
    ''' <summary>
    ''' This is the fallback tolerance for CompareDoubles when the caller passes zero or a negative
    ''' precision.
    ''' </summary>
    Public Const DEFAULT_DOUBLE_PRECISION As Double = 0.00001

    ' ********************************************************************************
    '   ComparePrices
    '       Compares a price that differs by .01 to be equivalent
    ' ********************************************************************************
    Public Function ComparePrices(ByVal fPrice1 As Single, ByVal fPrice2 As Single) As Integer
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ComparePrices = CompareSingles(fPrice1, fPrice2, PRICE_EPSILON)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

#End Region


    ' ********************************************************************************
    '   Compare a double to a single
    '   dPrecision - is the tolerance in percent, ie 1% = 0.01
    ' ********************************************************************************
    Public Function CompareDoubleToSingle( _
                    ByVal dDouble As Double, _
                    ByVal fSingle As Single, _
                    ByVal dPrecision As Double) _
                    As Integer

        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' dPrecision is compared with the raw difference and is not scaled by either value, so
            ' 100.0 against 100.5 with 0.01 returns 1. Widening the Single keeps its binary value,
            ' so 0.1F becomes about 0.1000000015; that gap is below the default tolerance.
            CompareDoubleToSingle = CompareDoubles(dDouble, CDbl(fSingle), dPrecision)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    ' ********************************************************************************
    '   Compare a single to a double
    ' dPrecision - is the tolerance in percent, ie 1% = 0.01
    ' ********************************************************************************
    Public Function CompareSingleToDouble( _
                    ByVal fSingle As Single, _
                    ByVal dDouble As Double, _
                    ByVal dPrecision As Double) _
                    As Integer

        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' This follows the same rule as CompareDoubleToSingle with the arguments in the other
            ' order; the Single is still the one widened.
            CompareSingleToDouble = CompareDoubles(CDbl(fSingle), dDouble, dPrecision)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    ' ********************************************************************************
    '   Compare 2 Singles
    '   - Purpose of this routine is not to have to error check the Close value to
    '     zero in our tests
    ' ********************************************************************************
    Public Function CompareSingles(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fPrecission As Single) As Integer
        Dim fDiff As Single
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            fDiff = fValue1 - fValue2
            ' The test is strict, so a difference of exactly the tolerance is unequal. No fallback
            ' applies here: with a zero or negative fPrecission even identical values return 1,
            ' and a NaN difference also returns 1.
            If Math.Abs(fDiff) < fPrecission Then
                CompareSingles = 0
            ElseIf fDiff < 0.0 Then
                CompareSingles = -1
            Else
                CompareSingles = 1
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    ' ********************************************************************************
    '   Compare 2 doubles
    '   dPrecision - is the tolerance in percent, ie 1% = 0.01
    ' ********************************************************************************
    Public Function CompareDoubles(
                            ByVal dValue1 As Double,
                            ByVal dValue2 As Double,
                            ByVal dPrecision As Double) As Integer

        Dim dDiff As Double
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' dPrecision is ByVal, so replacing it here does not change the caller's value.
            If dPrecision <= 0.0 Then dPrecision = DEFAULT_DOUBLE_PRECISION

            dDiff = dValue1 - dValue2
            If Math.Abs(dDiff) < dPrecision Then
                ' --- Equal
                CompareDoubles = 0
            ElseIf (dDiff < 0.0) Then
                ' --- Less than
                CompareDoubles = -1
            Else
                ' --- Greater than
                CompareDoubles = 1
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    ' ********************************************************************************
    '   GetDPPricePrecission
    '   - Given a number, return what the correct precission is to show it at.
    '   - 4 is used below a price of 2, 3 below 10, and 2 after that, or more
    '     if the input data has more decimals.
    ' ********************************************************************************
    Public Function GetDPPricePrecission(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer) As Integer

        Const CONST_MAX_PRECISSION As Integer = 4

        Dim fPrice As Single
        Dim nDecimals As Integer
        Dim bRetContinue As Boolean
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' An out-of-range record returns 2. When NumRec is zero every nRec is rejected here,
            ' which keeps the NumRec - 1 read below from running on an empty series.
            If (nRec < 0 Or nRec >= oDP.NumRec) Then
                GetDPPricePrecission = CONST_MAX_PRECISSION \ 2
                Exit Function
            End If


            'determine if a price is recorded with enough detail.
            nDecimals = Math.Max(NumDecimals(oDP.Open(nRec)), _
                Math.Max(NumDecimals(oDP.High(nRec)), _
                    Math.Max(NumDecimals(oDP.Low(nRec)), _
                        NumDecimals(oDP.Close(nRec)))))

            ' ---- Get the price that we want to base our multiplier on.
            fPrice = oDP.Close(oDP.NumRec - 1)

            ' Decimals come from record nRec, but the tier comes from the last close. The first
            ' Case that is True wins, so the tiers are tested in rising order. Example: a last
            ' close of 1.5 with five-decimal data gives 5, and a last close of 25 with prices like
            ' 25.25 gives 2.
            bRetContinue = True
            Select Case bRetContinue
                Case (fPrice < 2.0) ' Do we need 4 decimal points
                    ' Return 4 precission or the number of decimals in the input data
                    GetDPPricePrecission = Math.Max(CONST_MAX_PRECISSION, nDecimals)
                ' Integer division gives (4 \ 4) * 3 = 3.
                Case (fPrice < 10)
                    ' Return 3 precission or the number of decimals in the input data
                    GetDPPricePrecission = Math.Max((CONST_MAX_PRECISSION \ 4) * 3, nDecimals)
                Case Else
                    ' Return 2 precission or the number of decimals in the input data
                    GetDPPricePrecission = Math.Max(CONST_MAX_PRECISSION \ 2, nDecimals)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    '*********************************************************************************
    ' MakePercent
    '   converts a value like 1.01 to a percent.
    '   Note: percent is good for reporting like profit, watch for low and highs when using
    '         for calculations
    '*******************************************************************************************/
    Public Function MakePercent(ByVal fValue As Single) As Single

        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' 1.01 gives about 1 and 0.95 gives -5; the result carries Single rounding, so it may
            ' differ slightly from the exact percent.
            MakePercent = (fValue - 1.0F) * 100.0F
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    '******************************************************************
    ' CompareSinglesPct
    ' - Purpose of this routine is not to have to error check the Close value to zero in our tests
    '   **The first value is used as the base of the percent difference***
    '******************************************************************
    Public Function CompareSinglesPct(ByVal fValue1 As Single, ByVal fValue2 As Single, ByVal fMaxPct As Single) As Integer
        Dim fDiffPct As Single
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' fValue1 is the base, and the sign describes fValue2 relative to it, the reverse of
            ' CompareSingles: 100 against 97 with fMaxPct 0.01 returns -1. A zero base gives
            ' Infinity or NaN rather than an exception, so 0 against 0 returns 1.
            fDiffPct = (fValue2 - fValue1) / fValue1
            ' Values count as equal when the fraction is within fMaxPct plus just under
            ' PRICE_EPSILON: with fMaxPct 0.01, 100 against 101.5 (0.015) still returns 0.
            If CompareSingles(Math.Abs(fDiffPct), CSng(fMaxPct), PRICE_EPSILON) <= 0 Then
                'return equal enough
                CompareSinglesPct = 0
            ElseIf fDiffPct < 0.0 Then
                CompareSinglesPct = -1
            Else
                CompareSinglesPct = 1
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    '******************************************************************************
    ' IntRangeCheck
    '  - checks if a value can be bounded with in a range
    ' *************************************************************************************
    Public Sub IntRangeCheck(ByRef val As Integer, ByVal min As Integer, ByVal max As Integer)

        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' Max is applied before min, so when min exceeds max the result is min: val 7, min 10,
            ' max 5 gives 10.
            If (val > max) Then
                val = max
            End If
            If (val < min) Then
                val = min
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Sub

    '*************************************************************************************
    '    Factorial
    '    - calculates the number of combinations distinct without repeated sets.
    '    - Smaller numbers work best, 20 is ful on.
    '    - works best if you choose the larger set and the smaller group
    '*************************************************************************************
    Public Function Factorial(ByVal nBase As Integer) As Double
        Dim i As Integer
        Dim dSum As Double
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            dSum = 1.0
            ' For an nBase of 1, 0 or any negative value the loop does not run and 1 is returned.
            ' Factorial(5) is 120; past 170 the Double overflows to Infinity without raising an
            ' error.
            For i = nBase To 2 Step -1
                dSum = dSum * i
            Next i
            Factorial = dSum
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    '****************************************************************************************
    ' IsBool
    ' Returns true if it is. False otherwise.
    '****************************************************************************************
    Public Function IsBool(ByVal sData As String) As Boolean
        Dim NATIVEEXCSTACK As String = String.Empty

        Try
            ' Case is ignored, but no trimming is done: "TRUE" passes, while " true", "1" and
            ' "yes" do not.
            IsBool = StrComp(Boolean.FalseString, sData, CompareMethod.Text) = 0 _
                 Or StrComp(Boolean.TrueString, sData, CompareMethod.Text) = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

    '*******************************************************************************
    ' NumDecimals
    ' - Returns the number of places after the decimal point up to 8 decimal places.
    '*******************************************************************************
    Public Function NumDecimals(ByVal fNumber As Double) As Integer

        Const CONST_EPSILON As Double = 0.00000001
        Const CONST_MAX_DECIMALS As Integer = 8

        Dim NATIVEEXCSTACK As String = String.Empty
        Dim nNumDecimals As Integer
        Dim dNumber As Decimal

        Try
            ' Multiply the number by 10 until it is an integer. The shifts are exact in Decimal,
            ' and a Single price is taken at its own 7 digits, so 1.1 gives 1.
            ' Decimal holds numbers below 1E28; larger ones are whole, and NaN has no decimals: 0.
            If Not (Math.Abs(fNumber) < 1.0E+28) Then Return 0
            If CDbl(CSng(fNumber)) = fNumber Then dNumber = CDec(CSng(fNumber)) Else dNumber = CDec(fNumber)
            While ((nNumDecimals < CONST_MAX_DECIMALS And Math.Abs(dNumber - Math.Floor(dNumber)) > CONST_EPSILON))
                dNumber *= 10
                nNumDecimals += 1
            End While

            Return nNumDecimals
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NATIVEEXCSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NATIVEEXCSTACK, False)
        End Try
    End Function

End Module
