Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports System.Math

''' <summary>
''' This is a VT-Studio related class. It defines the Trend Quality indicator.
''' </summary>
Public Class CIntrinsicTrendIndTrendQuality
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Quality", "IT_QUALITY", "Quality of the intrinsic trend from its correlation and band width, smoothed over the given periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(3, New String() {"Major Pivot Sense", "Bandwidth", "Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {3, 2, 14})
        InitializeDisplaySettings(2, New String() {"Up Trend", "Down Trend"}, New Color() {Color.Green, Color.Red})
    End Sub

    '=============================================================================================
    ' Function: ValidParameters
    ' Purpose: Performs parameter validation.
    '-----------------
    ' Parameters Used:
    ' Name - Type(*Ref) - Purpose
    ' sErrorDescription As String(*Ref) - Returns the textual reason when False is returned by Function.
    '-----------------
    ' Return: Boolean - Success, True indicates parameters are O.K.
    '=============================================================================================
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sOldHandler As String = String.Empty
        Try

            ' Only the first parameter is checked. The other two reach CalculateIndicator and
            ' CalculateQuality as given.
            VTStudio:If Me.ParameterValue(0) >= 2 Then Return True Else sErrorDescription = "Periods cannot be less than two." : Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOldHandler)
            ' The When filter runs before the stack unwinds, while Marshal.GetExceptionPointers
            ' still returns valid data. After logging, the Function falls through and returns
            ' False, leaving sErrorDescription empty.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE" & _
             " EXCEPTION" & " INFO/STACK:" & vbNewLine & sOldHandler, False)
        End Try
    End Function


    '=============================================================================================
    ' Sub: Plot
    ' Purpose: Plotting drawing routine.
    '-----------------
    ' Parameters Used:
    ' Name - Type(*Ref) - Purpose
    ' oDP As CNSDPBase - Price data for this security.
    ' oIndicatorLib As CIndicatorLibBase - Indicator library for this security/timeframe.
    ' oPlot As CSystemPlotExBase - Indicator plotting object.
    ' oSignals As CVoteLineBase - Not used.
    '-----------------
    ' Return: None
    '=============================================================================================
    Public Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase,
                                                    oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
        Dim sOldHandler As String = String.Empty
        Try

            Dim afUpper As Single() = Nothing, afLower As Single()
            Dim afCenter As Single() = Nothing, abLong As Boolean() = Nothing
            Dim anLineColor As Integer() = Nothing, afClose As Single()
            Dim fNumPeriodsIntegral As Single, fR As Single, r As Integer, nNumPeriodsSmoothness As Integer
            Dim afLongMinusShort As Single(), afBottomThreshold As Single(), afIntrinsicPlotColors As Integer()
            Dim nStaleTrend As Integer, j As Integer, afTPsi As Single()
            Dim afMidLine As Single()
            ReDim anLineColor(oDP.NumRec - 1)
            ReDim afMidLine(oDP.NumRec - 1)
            ReDim afBottomThreshold(oDP.NumRec - 1)
            ReDim afLongMinusShort(oDP.NumRec - 1)
            ' ParameterValue(1) goes into CalculateIndicator here. The other indicators pass zero
            ' in this position.
            fNumPeriodsIntegral = ParameterValue(0) : fR = ParameterValue(1)
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriodsIntegral, fR, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return
            nNumPeriodsSmoothness = Me.ParameterValue(2)
            ' Uses the raw closes from oDP.ArrClose(), not the afClose returned by
            ' CalculateIndicator.
            If Not CalculateQuality(afUpper, afLower, abLong, oDP.ArrClose(), nNumPeriodsSmoothness, afTPsi) Then Return

            ' Constant rows of 100, 0 and 50. The first two go to every histogram call below, and
            ' the last is drawn as the black midline.
            For j = 0 To oDP.NumRec - 1
                afLongMinusShort(j) = 100 : afBottomThreshold(j) = 0 : afMidLine(j) = 50
            Next

            ' Each run of bars with the same direction is drawn by one call in that run's colour.
            ' Index 0 is never coloured. With a single bar, only the midline is drawn.
            nStaleTrend = 0
            For r = 1 To oDP.NumRec - 1
                anLineColor(r) = IIf(abLong(r), manLineColor(0), manLineColor(1))

                ' A direction change closes the previous run at r - 1, and the new run starts at
                ' r.
                If abLong(r) <> abLong(r - 1) Then
                    oPlot.PlotFullHistogramWithColors(nStaleTrend, r - 1, 50, afTPsi, anLineColor, _
                              manLineStyle(0), manLineWidth(0), afLongMinusShort, afBottomThreshold)
                    nStaleTrend = r
                End If
                If r = oDP.NumRec - 1 Then
                    ' The last run has no change of direction to close it, so it is drawn up to
                    ' the final bar here.
                    oPlot.PlotFullHistogramWithColors(nStaleTrend, r, 50, afTPsi, anLineColor, _
                              manLineStyle(0), manLineWidth(0), afLongMinusShort, afBottomThreshold)
                End If
            Next

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afMidLine, Color.Black.ToArgb(), enuLineStyle.enuLineStyleSolid, 1, _
                                                       afLongMinusShort, afBottomThreshold)


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOldHandler)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE" & _
             " EXCEPTION" & " INFO/STACK:" & vbNewLine & sOldHandler, False)
        End Try

    End Sub


    '=============================================================================================
    ' Function: GetEntryFilterData
    ' Purpose: Provides indicator data to system at Entry Filter Optimization.
    '-----------------
    ' Parameters Used:
    ' Name - Type(*Ref) - Purpose
    ' oDP As CNSDPBase - Price data for this security.
    ' oIndicators As CIndicatorLibBase - Indicator library for this security/timeframe.
    ' afLongIndic As Single() - Single dimension array of indicator values that are for long sigs
    '                           if not to be kept in one array.
    ' afShortIndic As Single() - Single dimension array of indicator values that are for short sigs
    '                           if not to be kept in one array. Or the combined array.
    ' bSeperateArrays As Boolean - True will put afLongIndic and afShortIndic to VT's arrays, False
    '                              will not use these arrays, assuming all the data is in
    '                              afShortIndic. It is your bility to handle array separation if
    '                              necessary.
    '                           Default is True to keep the arrays unless you have done the setup
    '                           work to mute them in the GUI.
    '-----------------
    ' Return: Boolean - Success.
    '=============================================================================================
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByRef afLongIndicator() As Single, _
                            ByRef afShortIndicator() As Single, _
                            ByRef bSeperateArrays As Boolean) As Boolean
        Dim sOldHandler As String = String.Empty
        Try

            Dim afUpper As Single() = Nothing, afLower As Single()
            Dim afCenter As Single() = Nothing, abLong As Boolean() = Nothing
            Dim anLineColor As Integer() = Nothing, afClose As Single()
            Dim fNumPeriodsIntegral As Single, fR As Single, nNumPeriodsSmoothness As Integer
            Dim afCalcBuf As Single(), afIntrinsicPlotColors As Integer()
            ReDim anLineColor(oDP.NumRec - 1)
            fNumPeriodsIntegral = ParameterValue(0) : fR = ParameterValue(1)
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriodsIntegral, fR, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return False
            nNumPeriodsSmoothness = Me.ParameterValue(2)
            ' On failure, False is returned and the output arrays are left as they were.
            If Not CalculateQuality(afUpper, afLower, abLong, oDP.ArrClose(), nNumPeriodsSmoothness, afCalcBuf) Then Return False

            ' The two clones keep the returned arrays separate objects. With bSeperateArrays
            ' False, only afShortIndicator is used.
            afLongIndicator = afCalcBuf.Clone : afShortIndicator = afCalcBuf.Clone
            bSeperateArrays = False
            Return True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOldHandler)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE" & _
             " EXCEPTION" & " INFO/STACK:" & vbNewLine & sOldHandler, False)
        End Try
    End Function


    ''' <summary>
    ''' Gives, per bar, the share of close excursions on the trend side of the band, from 0 to 100.
    ''' Flip bars read 50, and bar 0 stays 0. Long bars measure against the lower band, short bars
    ''' against the upper band.
    ''' </summary>
    Private Function CalculateQuality(ByVal afUpper As Single(), ByVal afLower As Single(), _
                             ByVal abLong As Boolean(), ByVal afClose As Single(), _
                             ByVal nPeriods As Integer, _
                             ByRef afQuality As Single()) As Boolean
        Dim fPosBias As Single, fNegBias As Single, nPeriodsToAvg As Integer
        Dim j As Integer, fAlpha As Single
        ' Output length follows afUpper, so abLong, afLower and afClose must be at least that
        ' long.
        nPeriodsToAvg = afUpper.Length - 1 : ReDim afQuality(nPeriodsToAvg)
        ' EMA weight: nPeriods 9 gives 0.2, and nPeriods 1 gives 1, which means no smoothing.
        If nPeriods < 1 Then Return False
        fAlpha = 2 / (nPeriods + 1)
        ' Starts at 1 because each bar is compared with the previous bar's direction. The averages
        ' start at 0 until the first flip reseeds them.
        For j = 1 To nPeriodsToAvg
            ' On a switch to long, both averages restart from this bar alone and drop the
            ' short-side history.
            If abLong(j) And (Not abLong(j - 1)) Then
                fPosBias = Max(0, afClose(j) - afLower(j))
                fNegBias = Max(0, afLower(j) - afClose(j))
                afQuality(j) = 50

            ElseIf (Not abLong(j)) And abLong(j - 1) Then
                fPosBias = Max(0, afClose(j) - afUpper(j))
                fNegBias = Max(0, afUpper(j) - afClose(j))
                afQuality(j) = 50

            Else
                If abLong(j) Then
                    fPosBias = fAlpha * Max(0, afClose(j) - afLower(j)) + (1 - fAlpha) * fPosBias
                    fNegBias = fAlpha * Max(0, afLower(j) - afClose(j)) + (1 - fAlpha) * fNegBias
                    ' Worked example: alpha 0.2, prior pos 1 and neg 1, close 3 above the lower
                    ' band gives pos 1.4, neg 0.8, quality about 63.6. If both averages are 0, the
                    ' Single division yields NaN.
                    afQuality(j) = 100 * fPosBias / (fNegBias + fPosBias)
                Else
                    fPosBias = fAlpha * Max(0, afClose(j) - afUpper(j)) + (1 - fAlpha) * fPosBias
                    fNegBias = fAlpha * Max(0, afUpper(j) - afClose(j)) + (1 - fAlpha) * fNegBias
                    ' Short bars report the below-band share, so both directions read high while
                    ' price stays on the trend side.
                    afQuality(j) = 100 * fNegBias / (fPosBias + fNegBias)
                End If
            End If
        Next
        Return True
    End Function

End Class
