' Computes a money-flow measure: for each bar, the sum of close times volume over the Periods bars
' before it, excluding the bar itself, divided by Periods. Transform gives the value at one record
' and, when asked, a ghost value from an earlier bar by calling itself once. TransformAll fills
' the whole series in one pass with a running sum, and Plot draws that series. Periods, set
' through Parameter, is the state both calculation paths read. All members except the constructor
' and the Parameter setter use the same filtered handler, which logs the exception and falls
' through, so functions then return their default (False, 0 or Nothing).
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.CUtility
Imports System.Math
Imports System.Drawing
Imports System.Runtime.InteropServices

<ComClass("65A96333-DCE2-4D0B-9F9D-8B7DF2884425", "5967345A-5D32-48BC-B2FB-E02E96AE8BF8")> _
Public Class CMeasureMoneyFlow
    Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        InitializeDescription("Money Flow", "MoneyFlow", "The mean of close times volume over the periods before the bar.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {15})
        ' Periods is a plain field that starts at 0, so the default of 15 is also copied into it
        ' here through the Parameter setter.
        Parameter(0) = 15
    End Sub

    Public Overrides ReadOnly Property _
      PositiveThreshold() As Single
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try


                Return 0


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                ' After logging, the getter ends without a Return, so the property yields 0.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property _
      NegativeThreshold() As Single
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try


                Return 0


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
    End Property

    Public Overrides Function Transform( _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
    ByVal lRec As Integer, _
    ByVal bCalculateMaxValue As Boolean, _
    ByVal dLastTick As Date, _
    ByRef fValue As Single, _
    ByRef fGhostValue As Single) As Boolean

        Dim strNativeErrorStack As String = String.Empty

        Try

            Dim afValue As Single
            Dim i As Integer


            ' Only the record count is checked here; lRec itself may be near the start, and the
            ' loop below then skips negative indices.
            If oDP.NumRec < Periods Then
                Transform = False
                Exit Function
            End If

            Dim lLower As Integer
            Dim lUpper As Integer
            ' The window is the Periods bars before lRec and never includes lRec: with Periods 3
            ' and lRec 10 it spans bars 7 to 9.
            lLower = lRec - Periods
            lUpper = lRec - 1

            For i = lLower To lUpper
                ' Indices before the first record add nothing, yet the sum is still divided by the
                ' full Periods: with Periods 3 and lRec 1 only bar 0 counts, giving
                ' ArrClose(0)*ArrVolume(0)/3. TransformAll produces the same values for the early
                ' bars.
                If i >= 0 Then
                    afValue = afValue + oDP.ArrClose(i) * oDP.ArrVolume(i)
                End If
            Next


            fValue = afValue / Periods

            ' The ghost value is this same measure taken Bars_Back records earlier; the nested
            ' call passes False, so the recursion stops after one level, and its own ghost output
            ' goes into a discarded local.
            If bCalculateMaxValue Then
                Dim unused As Single = 0
                Transform(oDP, oIndicators, lRec - Bars_Back, False, dLastTick, fGhostValue, unused)
            Else
                fGhostValue = 0
            End If

            ' Set only at the end, so an exception anywhere above leaves the result False after
            ' logging.
            Transform = True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
        End Try
    End Function

    Public Overrides Function TransformAll( _
              ByVal oDP As ZenveLor.CNSDPBase, _
              ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
              ByRef afValues() As Single) As Boolean

        Dim strNativeErrorStack As String = String.Empty

        Try

            Dim i As Integer
            Dim afPrices() As Single
            Dim afVolumes() As Single
            Dim adMoneyFlow(oDP.NumRec - 1) As Double
            Dim dMoneyFlowSum As Double

            ' VB's / operator yields a Double even for integer operands, so the multiplier is a
            ' fraction such as 1/15 rather than 0.
            Dim dMultiplier As Double = 1 / Periods
            dMoneyFlowSum = 0

            ' At least Periods+1 records are required; afValues is left untouched when this check
            ' fails.
            If oDP.NumRec < Periods + 1 Then TransformAll = False : Exit Function
            ReDim afValues(oDP.NumRec - 1)
            ' This check comes after the ReDim, so a non-positive Periods returns False with
            ' afValues already resized to NumRec zeros.
            If Periods <= 0 Then TransformAll = False : Exit Function

            afPrices = oDP.ArrClose
            afVolumes = oDP.ArrVolume

            For i = 0 To oDP.NumRec - 1
                adMoneyFlow(i) = afPrices(i) * afVolumes(i)

                ' The output is stored before the current bar is added, so afValues(i) is the mean
                ' of bars i-Periods to i-1, the same window Transform uses. With Periods 3 and
                ' products 10, 20, 30, 40, 50, the outputs are 0, 10/3, 10, 20, 30.
                afValues(i) = dMoneyFlowSum
                ' While fewer than Periods bars have been seen, the sum only grows; after that,
                ' each new product enters and the one Periods bars back leaves, which keeps the
                ' window at Periods bars in a single pass.
                If i < Periods Then
                    dMoneyFlowSum = dMoneyFlowSum + (adMoneyFlow(i)) * dMultiplier
                Else
                    dMoneyFlowSum = dMoneyFlowSum + ((adMoneyFlow(i) * dMultiplier) - (adMoneyFlow(i - Periods) * dMultiplier))
                End If
            Next


            TransformAll = True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
        End Try
    End Function

    Public Overrides Sub Plot( _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim strNativeErrorStack As String = String.Empty

        Try

            Dim sngArr_As() As Single = Nothing
            ' Plotting happens only when TransformAll succeeds; the same array is passed for every
            ' series argument, and the drawn range covers every record from 0.
            If TransformAll(oDP, oIndicators, sngArr_As) Then
                oPlot.PlotFullScaleAuto(sngArr_As, sngArr_As)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, sngArr_As, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), _
                     LineWidth(0), sngArr_As, sngArr_As)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
        End Try
    End Sub

    Public Overrides ReadOnly Property _
      DisplayName() As String
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try

                Return TL("Money Flow")


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
    End Property

    Private Periods As Integer
    ''' <summary>
    ''' Only index 0 is handled; any other index reads as 0, and writes to it are ignored.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try


                Select Case nParameter
                    Case 0
                        Return Periods
                End Select

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
        Set(ByVal fValue As Single)
            Select Case nParameter
                Case 0
                    ' With Option Strict Off the Single is converted to Integer by rounding to
                    ' nearest with ties to even, so 15.5 becomes 16 and 14.5 becomes 14.
                    Periods = fValue
                Case Else
            End Select
        End Set
    End Property

End Class
