' Scores a turn in a MACD histogram built with fast 30, slow 55 and signal 12. The histogram is
' taken per 1000 of the close and divided by a full-scale factor that GetFullScale picks from the
' bar period. Transform scores one bar for real-time use, TransformAll scores every bar for
' testing, and Plot draws that same series. Each one fetches the scale first and passes it, with
' the constants, to shared routines that CMeasureReversalMT also calls. A bar keeps its value only
' when the histogram has changed sign against two bars back and has moved monotonically over the
' last four bars; otherwise it scores 0.
#If TARGET_DB = "ACCESS" Then
Imports VTDatabaseAccess11
#ElseIf TARGET_DB = "SQLSERVER" Then
Imports VTDatabaseSQLServer11
#End If

Imports VelnoMex
Imports ZenveLor
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

''' <summary>
''' Exposed to COM under fixed class and interface identifiers; existing COM clients bind to these,
''' so they must stay unchanged.
''' </summary>
<ComClass("BE0BCBCF-A124-4723-9961-53684562A307", "91B0BC55-B334-4C93-92C9-14AF4199AAFD")> _
Public Class CMeasureReversalLT
    Inherits CMeasurementBase

    Public Sub New()
        ' The numbers in the description, (30, 55, 12), must be kept in step with FAST, SLOW and
        ' DELAY below.
        InitializeDescription("Reversal (L)", "ReversalL", "The MACD histogram (30, 55, 12) per 1000 of the close on a bar where it crossed zero within the last two bars.")
    End Sub

    ''' <summary>
    ''' BARS sets the range that CalculateReversal normalizes, lRec - BARS - 1 to lRec, and that
    ''' range has to cover the four bars the crossing test reads.
    ''' </summary>
    Private Const SLOW As Integer = 55
    Private Const FAST As Integer = 30
    Private Const DELAY As Integer = 12
    Private Const BARS As Integer = 2


    Public Overrides ReadOnly Property DisplayName() As String
        Get
            ' stNativeInfo is handed to FilterNativeException in the Catch filter, which runs
            ' before the stack unwinds, so Marshal.GetExceptionPointers still refers to the live
            ' exception; the text is then appended to the logged trace, and the other Try blocks
            ' here do the same.
            Dim stNativeInfo As String = String.Empty
            Try
                DisplayName = TL("Reversal (L)") 'localized reversal lt name
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The periods are fixed constants, so the getter yields 0 for any index and the setter
    ''' discards the value.
    ''' </summary>
    Public Overrides Property Parameter(nParameter As Short) As Single
        Get
            Dim stNativeInfo As String = String.Empty
            Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get

        Set(Value As Single)
        End Set
    End Property


    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim stNativeInfo As String = String.Empty
            Try
                ' Both thresholds sit at 0, the score of a bar without a qualifying crossing.
                PositiveThreshold = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim stNativeInfo As String = String.Empty
            Try
                NegativeThreshold = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get
    End Property


    'transformation for real time measurements
    Public Overrides Function Transform(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, lRec As Integer, bCalculateMaxValue As Boolean, dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim stNativeInfo As String = String.Empty
        Dim fFullScale As Single
        Try

            ' The scale is worked out here because GetFullScale is a private instance method,
            ' while CalculateReversal is shared and takes the scale as an argument.
            fFullScale = GetFullScale(oDP.Period)
            ' Returns False only when the histogram cannot be computed; a bar with no qualifying
            ' crossing still returns True with fValue 0.
            Transform = CalculateReversal(SLOW, FAST, DELAY, BARS, fFullScale, oDP, oIndicators, lRec, bCalculateMaxValue, dLastTick, fValue, fGhostValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try
    End Function


    'transformation for all indicator values needed in testing and optimizing
    Public Overrides Function TransformAll(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim stNativeInfo As String = String.Empty
        Dim fFullScale As Single
        Try

            fFullScale = GetFullScale(oDP.Period)
            TransformAll = CalculateTransformAll(SLOW, FAST, DELAY, BARS, fFullScale, oDP, oIndicators, afValues)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Scores bar lRec only: it builds the histogram over the first lRec + 1 bars, normalizes the
    ''' last four, then keeps the lRec value when the sign flipped against lRec - 2 with a monotonic
    ''' run from lRec - 3. lRec must be at least 3, or the look-back indexes fall below 0.
    ''' fGhostValue is never set to anything but 0.
    ''' </summary>
    Friend Shared Function CalculateReversal(nSLOW As Integer, nFAST As Integer, nDELAY As Integer, nBARS As Integer, fFullScale As Single, oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, lRec As Integer, bCalculateMaxValue As Boolean, dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim oPriceMACDHist() As Single
        Dim fpClose() As Single
        Dim l As Integer
        Dim nCurve As Integer

        'clear params
        fValue = 0
        ' Both outputs are cleared first, so every early return, including a failed histogram,
        ' leaves them at 0.
        fGhostValue = 0

        fpClose = oDP.ArrClose

        ' On failure, Exit Function leaves the return value at its default of False.
        If Not oIndicators.indMACDHistogram(0, lRec + 1, _
           fpClose, nFAST, nSLOW, _
            nDELAY, oPriceMACDHist) Then
            Exit Function
        End If


        ' Only lRec - 3 through lRec are converted, which are exactly the bars the crossing checks
        ' read. Example: a histogram of 0.5 on a close of 100 becomes 1000 * 0.5 / 100 = 5, then
        ' divided by fFullScale. A zero close leaves the raw histogram value in place.
        For l = lRec - BARS - 1 To lRec

            If (fpClose(l) <> 0) Then
                oPriceMACDHist(l) = 1000 * oPriceMACDHist(l) / fpClose(l) / fFullScale
            End If

        Next l

        ' Upward case: the value is above 0 now but was at or below 0 two bars back. The loop then
        ' checks the pairs (lRec-3, lRec-2), (lRec-2, lRec-1) and (lRec-1, lRec) and gives up at
        ' the first drop. Example: -0.2, -0.1, 0.05, 0.3 scores 0.3, while -0.05, -0.1, 0.05, 0.3
        ' scores 0 because the first pair falls.
        If (oPriceMACDHist(lRec) > 0) And (oPriceMACDHist(lRec - 2) <= 0) Then
            For nCurve = lRec - 2 To lRec
                If oPriceMACDHist(nCurve - 1) > oPriceMACDHist(nCurve) Then
                    'something is wrong, we found a falling peak
                    Return (True)
                End If
            Next nCurve
            fValue = oPriceMACDHist(lRec)
        End If

        ' Mirror of the upward case: each of the four bars must be no higher than the one before.
        ' The two branches cannot both fire, and a value of exactly 0 at lRec fires neither.
        If (oPriceMACDHist(lRec) < 0) And (oPriceMACDHist(lRec - 2) >= 0) Then
            For nCurve = lRec - 2 To lRec
                If oPriceMACDHist(nCurve - 1) < oPriceMACDHist(nCurve) Then
                    'something is wrong, we found a rising peak
                    Return (True)
                End If
            Next nCurve
            fValue = oPriceMACDHist(lRec)
        End If

        Return (True)
    End Function

    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase)
        Dim stNativeInfo As String = String.Empty
        Dim fFullScale As Single
        Try

            fFullScale = GetFullScale(oDP.Period)
            ' LineColor(0) is converted to a Win32 integer colour because the shared overload
            ' takes the colour as an Integer.
            Plot(SLOW, FAST, DELAY, BARS, fFullScale, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies CalculateReversal's rule to the whole series: all bars are normalized, then each bar
    ''' from 3 on starts with its own value and is zeroed when the crossing test or the monotonic
    ''' check fails. Bars 0 to 2 keep the 0 from ReDim, since they lack the three earlier bars the
    ''' test reads. Returns False when the histogram fails or when an exception is caught and
    ''' logged.
    ''' </summary>
    Public Shared Function CalculateTransformAll(nSLOW As Integer, nFAST As Integer, nDELAY As Integer, nBARS As Integer, fFullScale As Single, oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim oPriceMACDLevel() As Single
        Dim stNativeInfo As String = String.Empty
        Dim fpClose() As Single

        Dim l As Integer
        Dim nCurve As Integer

        Try

            fpClose = oDP.ArrClose

            If Not oIndicators.indMACDHistogram(0, oDP.NumRec, _
                       fpClose, nFAST, nSLOW, _
                        nDELAY, oPriceMACDLevel) Then
                Return (False)
            End If


            For l = 0 To oDP.NumRec - 1

                If (fpClose(l) <> 0) Then
                    oPriceMACDLevel(l) = 1000 * oPriceMACDLevel(l) / fpClose(l) / fFullScale
                End If

            Next l

            ' The array is allocated only after the histogram succeeds, so a failure leaves the
            ' caller's array untouched; ReDim also zeroes every element.
            ReDim afValues(0 To oDP.NumRec - 1)

            For l = 3 To oDP.NumRec - 1
                afValues(l) = oPriceMACDLevel(l)

                ' Unlike CalculateReversal, this loop does not stop at the first offending pair;
                ' any offending pair zeroes the value, and later pairs cannot restore it.
                If (oPriceMACDLevel(l) > 0) And (oPriceMACDLevel(l - 2) <= 0) Then
                    For nCurve = l - 2 To l
                        If oPriceMACDLevel(nCurve - 1) > oPriceMACDLevel(nCurve) Then
                            'something is wrong, we found a falling peak
                            afValues(l) = 0
                        End If
                    Next nCurve


                ElseIf (oPriceMACDLevel(l) < 0) And (oPriceMACDLevel(l - 2) >= 0) Then

                    For nCurve = l - 2 To l
                        If oPriceMACDLevel(nCurve - 1) < oPriceMACDLevel(nCurve) Then
                            'something is wrong, we found a rising peak
                            afValues(l) = 0
                        End If
                    Next nCurve
                Else
                    ' No sign change against two bars back, including a histogram of exactly 0,
                    ' scores 0.
                    afValues(l) = 0
                End If
            Next l

            Return (True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Repeats the scoring of CalculateTransformAll into fpReversal and draws it over every bar.
    ''' The rule is written out separately in this method, CalculateTransformAll and
    ''' CalculateReversal, so a change to it must be made in all three.
    ''' </summary>
    Public Overloads Shared Sub Plot(nSLOW As Integer, nFAST As Integer, nDELAY As Integer, nBARS_BACK As Integer, fFullScale As Single, nLineColor As Integer, nLineStyle As enuLineStyle, nLineWidth As Short, oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase)

        Dim fpReversal() As Single
        Dim oPriceMACDLevel() As Single
        Dim fpClose() As Single
        Dim stNativeInfo As String = String.Empty

        Dim l As Integer
        Dim nCurve As Integer

        Try

            ReDim fpReversal(0 To oDP.NumRec - 1)
            ReDim fpClose(0 To oDP.NumRec - 1)
            fpClose = oDP.ArrClose

            If Not oIndicators.indMACDHistogram(0, oDP.NumRec, _
                  fpClose, nFAST, nSLOW, _
                   nDELAY, oPriceMACDLevel) Then
                Exit Sub
            End If


            For l = 0 To oDP.NumRec - 1

                If (fpClose(l) <> 0) Then
                    oPriceMACDLevel(l) = 1000 * oPriceMACDLevel(l) / fpClose(l) / fFullScale
                End If

            Next l

            For l = 3 To oDP.NumRec - 1
                fpReversal(l) = oPriceMACDLevel(l)

                If (oPriceMACDLevel(l) > 0) And (oPriceMACDLevel(l - 2) <= 0) Then
                    For nCurve = l - 2 To l
                        If oPriceMACDLevel(nCurve - 1) > oPriceMACDLevel(nCurve) Then
                            'something is wrong, we found a falling peak
                            fpReversal(l) = 0
                        End If
                    Next nCurve


                ElseIf (oPriceMACDLevel(l) < 0) And (oPriceMACDLevel(l - 2) >= 0) Then

                    For nCurve = l - 2 To l
                        If oPriceMACDLevel(nCurve - 1) < oPriceMACDLevel(nCurve) Then
                            'something is wrong, we found a rising peak
                            fpReversal(l) = 0
                        End If
                    Next nCurve
                Else
                    fpReversal(l) = 0
                End If
            Next l


            oPlot.PlotFullScaleAuto(fpReversal, fpReversal)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, fpReversal, nLineColor, nLineStyle, nLineWidth, fpReversal, fpReversal)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the periodicity and compression of a time-based, non-calculated period, and the base
    ''' ones otherwise. A smaller divisor enlarges the score: 1-minute bars use 0.5, so a histogram
    ''' of 0.05 on a close of 100 gives 1000 * 0.05 / 100 = 0.5, then 0.5 / 0.5 = 1. Minute
    ''' compressions other than 1, 5, 15, 30 and 60 fall back to 2, and unlisted periodicities use
    ''' 1.
    ''' </summary>
    Private Function GetFullScale(oPeriod As IPeriod) As Single
        Dim nTimeBased As Integer
        If (oPeriod.TimeBased AndAlso Not oPeriod.Calculated) Then
            nTimeBased = 1
        Else
            nTimeBased = 0
        End If

        Dim Periodicity As enuPeriodicity
        Dim Compression As Short
        If (nTimeBased > 0) Then
            Periodicity = oPeriod.Periodicity
            Compression = oPeriod.Compression
        Else
            Periodicity = oPeriod.BasePeriodicity
            Compression = oPeriod.BaseCompression
        End If

        Select Case Periodicity
            Case enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly, enuPeriodicity.enuPeriodMonthly, enuPeriodicity.enuPeriodQuarterly, enuPeriodicity.enuPeriodYearly
                Return (1)
            Case enuPeriodicity.enuPeriodTicks
                Return (0.5F)
            Case enuPeriodicity.enuPeriodMinutes 'time-based compression
                Select Case Compression
                    Case 1
                        Return (0.5F)
                    Case 5
                        Return (0.75F)
                    Case 15
                        Return (1)
                    Case 30
                        Return (2)
                    Case 60
                        Return (3)
                    Case Else
                        Return (2)
                End Select
            Case Else
                Return (1)
        End Select
    End Function

End Class
