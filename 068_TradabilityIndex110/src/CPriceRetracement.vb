' Computes, for every bar, the latest move of one chosen price as a percentage of the size of the
' move just before it, offset back by a set number of bars. The indicator routine fills the output
' array, and both the plotting routine and the entry-filter routine call it. The validation
' routine checks the same two ranges, but the indicator routine checks them again itself, so its
' result does not depend on validation having run first. Bars that cannot be computed hold
' FLT_FLOOR.
Option Strict On

Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Compares each bar's move in a chosen price with the move before it. Parameter 0 is the offset (1
''' to 5) and parameter 1 the price (0 open, 1 close, 2 high, 3 low).
''' </summary>
Public Class CPriceRetracement
    Inherits CIndicatorBase

    ''' <summary>
    ''' Registers the indicator as an oscillator with two integer parameters and one output line.
    ''' The value array holds POINT_MIN and 1, one value per parameter. The display settings take
    ''' the lower bounds first and the upper bounds second.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeDescription("Price Retracement", "PRT", "Move of the price against the prior move, in percent, n points back.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Point", "Price Type"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {POINT_MIN, 1})
        InitializeParameterDisplaySettings(New Single() {POINT_MIN, PRICETYPE_MIN}, New Single() {POINT_MAX, PRICETYPE_MAX})
        InitializeDisplaySettings(1, New String() {"Price Retracement"})
    End Sub
    Public Enum enuPivotType As Short
        enuPivotTypePeak = 0
        enuPivotTypeValley
    End Enum

    ''' <summary>
    ''' This is Single.MinValue, used for bars without a value.
    ''' </summary>
    Private Const FLT_FLOOR As Single = -3.4028235E+38!
    ''' <summary>
    ''' These bounds are shared by ValidParameters and indPriceRetracement, so changing one here
    ''' changes both the error messages and the computation.
    ''' </summary>
    Private Const POINT_MIN As Integer = 1
    Private Const POINT_MAX As Integer = 5
    Private Const PRICETYPE_MIN As Integer = 0
    Private Const PRICETYPE_MAX As Integer = 3

    Public Overloads Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
        Dim sErr As String = String.Empty
        Dim afDummy() As Single
        Dim aaRet() As Single

        Try
            If (oDP.NumRec <= 0) Then Exit Sub

            If indPriceRetracement(oDP, aaRet) = True Then
                ' This assigns the array reference, so afDummy and aaRet name the same array. The
                ' same values serve as the scale input and as every array argument of the plot
                ' call.
                afDummy = aaRet
                oPlot.PlotFullScaleAuto(afDummy, afDummy)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afDummy, manLineColor(0), manLineStyle(0), manLineWidth(0), afDummy, afDummy)
            End If
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' The checks compare Single values against whole-number bounds, so an in-range fraction such
    ''' as 2.5 passes. The first parameter that fails sets the message and returns False. If an
    ''' exception is caught, the function ends without a Return and so yields False.
    ''' </summary>
    Public Overloads Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sErr As String = String.Empty

        Try
            If (Me.mafParamValue(0) < POINT_MIN) Or (Me.mafParamValue(0) > POINT_MAX) Then
                sErrorDescription = "Point must be between " & Format(POINT_MIN, "") & " and " & Format(POINT_MAX, "") & "."
                Return False
            End If

            If (Me.mafParamValue(1) < PRICETYPE_MIN) Or (Me.mafParamValue(1) > PRICETYPE_MAX) Then
                sErrorDescription = "Price Type must be between " & Format(PRICETYPE_MIN, "") & " and " & Format(PRICETYPE_MAX, "") & "."
                Return False
            End If

            Return True
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the computation. When the computation fails, afShortIndicator is left
    ''' as the caller passed it, while bSeperateArrays is still set to False.
    ''' </summary>
    Public Overloads Overrides Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sErr As String = String.Empty

        Try
            If (oDP.NumRec <= 0) Then Return False

            ' Long and short filters get the same values, and the clone keeps the arrays separate.
            GetEntryFilterData = indPriceRetracement(oDP, afLongIndicator)
            If GetEntryFilterData Then
                afShortIndicator = DirectCast(afLongIndicator.Clone(), Single())
            End If
            bSeperateArrays = False
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Each parameter is checked before the output array is resized, so a False result leaves the
    ''' caller's array untouched. After that, every bar is written exactly once, either with a
    ''' percentage or with FLT_FLOOR.
    ''' </summary>
    Private Function indPriceRetracement(oDP As CNSDPBase, ByRef afIndicator() As Single) As Boolean
        Dim oPivotPoint As New ARM2_PivotPoint
        Dim nDataPointer As Integer
        Dim nPPoint As Integer
        Dim afOpen() As Single
        Dim afClose() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim fDummy As Single


        If (oDP.NumRec <= 0) Then Return False

        If (mafParamValue(0) < POINT_MIN) Or _
           (mafParamValue(0) > POINT_MAX) Or _
           (mafParamValue(1) < PRICETYPE_MIN) Or _
           (mafParamValue(1) > PRICETYPE_MAX) Then Return False

        ' All four price arrays are fetched once before the loop, whichever price type is
        ' selected.
        afOpen = oDP.ArrOpen
        afClose = oDP.ArrClose
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow

        ' Because the argument is ByRef, this replaces the caller's array with one slot for each
        ' record.
        ReDim afIndicator(0 To oDP.NumRec - 1)
        For nDataPointer = 0 To oDP.NumRec - 1

            ' CInt rounds to the nearest whole number, half to even, so 2.5 becomes 2.
            nPPoint = CInt(mafParamValue(0))

            ' Uses bars d-p-1, d-p and d-p+1. The first p+1 bars lack the earliest of these and
            ' get FLT_FLOOR.
            If (nDataPointer - nPPoint + 1 < 0) Or _
               (nDataPointer - nPPoint < 0) Or _
               (nDataPointer - nPPoint - 1 < 0) Then
                ' For example, with p = 2, bars 0 to 2 land here, and bar 3 is the first to use
                ' bars 0, 1 and 2.
                afIndicator(nDataPointer) = FLT_FLOOR
                Continue For
            End If

            ' A fractional price type passes validation but matches no Case, so it yields
            ' FLT_FLOOR.
            Select Case (mafParamValue(1))
                Case 1
                    ' Example with p 1 at bar 5: closes of 100 at bar 3, 110 at bar 4 and 105 at
                    ' bar 5 give 100 * (105 - 110) / |100 - 110| = -50. The absolute denominator
                    ' leaves the sign to the latest move, and equal earlier prices would divide by
                    ' zero.
                    If afClose(nDataPointer - nPPoint - 1) <> afClose(nDataPointer - nPPoint) Then
                        fDummy = afClose(nDataPointer - nPPoint - 1) - afClose(nDataPointer - nPPoint)
                        fDummy = Math.Abs(fDummy)
                        afIndicator(nDataPointer) = CSng(100 * (afClose(nDataPointer - nPPoint + 1) - afClose(nDataPointer - nPPoint)) / fDummy)
                    Else
                        afIndicator(nDataPointer) = FLT_FLOOR
                    End If

                ' Highs, lows and opens each apply the same formula as the close case, only to a
                ' different price array.
                Case 2
                    If afHigh(nDataPointer - nPPoint - 1) <> afHigh(nDataPointer - nPPoint) Then
                        fDummy = afHigh(nDataPointer - nPPoint - 1) - afHigh(nDataPointer - nPPoint)
                        fDummy = Math.Abs(fDummy)
                        afIndicator(nDataPointer) = CSng(100 * (afHigh(nDataPointer - nPPoint + 1) - afHigh(nDataPointer - nPPoint)) / fDummy)
                    Else
                        afIndicator(nDataPointer) = FLT_FLOOR
                    End If

                Case 3
                    If afLow(nDataPointer - nPPoint - 1) <> afLow(nDataPointer - nPPoint) Then
                        fDummy = afLow(nDataPointer - nPPoint - 1) - afLow(nDataPointer - nPPoint)
                        fDummy = Math.Abs(fDummy)
                        afIndicator(nDataPointer) = CSng(100 * (afLow(nDataPointer - nPPoint + 1) - afLow(nDataPointer - nPPoint)) / fDummy)
                    Else
                        afIndicator(nDataPointer) = FLT_FLOOR
                    End If

                ' The order of the Case clauses does not affect the result, because each value
                ' matches at most one Case.
                Case 0
                    If afOpen(nDataPointer - nPPoint - 1) <> afOpen(nDataPointer - nPPoint) Then
                        fDummy = afOpen(nDataPointer - nPPoint - 1) - afOpen(nDataPointer - nPPoint)
                        fDummy = Math.Abs(fDummy)
                        afIndicator(nDataPointer) = CSng(100 * (afOpen(nDataPointer - nPPoint + 1) - afOpen(nDataPointer - nPPoint)) / fDummy)
                    Else
                        afIndicator(nDataPointer) = FLT_FLOOR
                    End If

                Case Else
                    afIndicator(nDataPointer) = FLT_FLOOR
            End Select
        Next

        ' Once the parameters pass, True is returned even if every value is FLT_FLOOR.
        Return True

    End Function
End Class
