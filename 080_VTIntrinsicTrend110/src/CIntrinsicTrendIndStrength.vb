Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports System.Math

''' <summary>
''' This is a VT-Studio related class. It defines the Trend Strength indicator.
''' </summary>
Public Class CIntrinsicTrendIndStrength
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Strength", "IT_STRENGTH", "Strength of the intrinsic trend, smoothed over the given periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Major Pivot Sense", "Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {3, 14})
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

            ' Only the first parameter is checked. ParameterValue(1), the EMA length, is used as
            ' given.
            VTStudio:If Me.ParameterValue(0) >= 2 Then Return True Else sErrorDescription = "Periods cannot be less than two." : Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOldHandler)
            ' The filter reads the native exception pointers before unwinding. After logging, the
            ' Function returns False with sErrorDescription empty.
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
            Dim fMult As Single, fNumPeriods As Single
            Dim nNumPeriods As Integer, r As Integer
            Dim afMid As Single(), afBot As Single(), afIntrinsicPlotColors As Integer()
            Dim nStaleTrend As Integer, j As Integer, afTrendStrength As Single()
            Dim afCalcBuf As Single()
            ReDim anLineColor(oDP.NumRec - 1)
            ReDim afTrendStrength(oDP.NumRec - 1)
            ReDim afBot(oDP.NumRec - 1)
            ReDim afMid(oDP.NumRec - 1)
            fNumPeriods = ParameterValue(0)
            ' fMult is passed as zero. ParameterValue(1) goes only to CalculateStrength.
            fMult = 0
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriods, fMult, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return
            nNumPeriods = Me.ParameterValue(1)
            ' Uses the raw closes from oDP.ArrClose(), not the afClose returned by
            ' CalculateIndicator.
            If Not CalculateStrength(afCenter, abLong, oDP.ArrClose(), nNumPeriods, afCalcBuf) Then Return

            ' Constant rows of 100, 0 and 50. The first two go to every histogram call, and the
            ' last is drawn as the black midline.
            For j = 0 To oDP.NumRec - 1
                afTrendStrength(j) = 100 : afBot(j) = 0 : afMid(j) = 50
            Next

            nStaleTrend = 0
            ' Each same-direction run is drawn by one call in its colour. Index 0 is never
            ' coloured. With a single bar, only the midline appears.
            For r = 1 To oDP.NumRec - 1
                anLineColor(r) = IIf(abLong(r), manLineColor(0), manLineColor(1))

                If abLong(r) <> abLong(r - 1) Then
                    ' Histograms are based at 50, the value every flip bar takes.
                    oPlot.PlotFullHistogramWithColors(nStaleTrend, r - 1, 50, afCalcBuf, anLineColor, _
                              manLineStyle(0), manLineWidth(0), afTrendStrength, afBot)
                    nStaleTrend = r
                End If
                If r = oDP.NumRec - 1 Then
                    oPlot.PlotFullHistogramWithColors(nStaleTrend, r, 50, afCalcBuf, anLineColor, _
                              manLineStyle(0), manLineWidth(0), afTrendStrength, afBot)
                End If
            Next

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afMid, Color.Black.ToArgb(), enuLineStyle.enuLineStyleSolid, 1, _
                                                       afTrendStrength, afBot)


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
            Dim fMult As Single, fNumPeriods As Single
            Dim nNumPeriods As Integer, afIntrinsicPlotColors As Integer()
            Dim afCalcBuf As Single()
            ReDim anLineColor(oDP.NumRec - 1)
            fNumPeriods = ParameterValue(0)
            fMult = 0
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriods, fMult, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return False
            nNumPeriods = Me.ParameterValue(1)
            If Not CalculateStrength(afCenter, abLong, oDP.ArrClose(), nNumPeriods, afCalcBuf) Then Return False

            ' Separate clones are returned. With bSeperateArrays False, only afShortIndicator is
            ' used.
            afLongIndicator = afCalcBuf.Clone : afShortIndicator = afCalcBuf.Clone
            bSeperateArrays = False
            Return True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOldHandler)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE" & _
             " EXCEPTION" & " INFO/STACK:" & vbNewLine & sOldHandler, False)
        End Try
    End Function


    ''' <summary>
    ''' Like CalculateQuality, but measured against the center line in both directions. The range is
    ''' 0 to 100, with 50 on flip bars and bar 0 left at 0.
    ''' </summary>
    Private Function CalculateStrength(ByVal afCenter As Single(), _
                             ByVal abLong As Boolean(), ByVal afClose As Single(), _
                             ByVal nPeriods As Integer, _
                             ByRef afStrength As Single()) As Boolean
        Dim fPosBias As Single, fNegBias As Single, nPeriodsToAvg As Integer
        Dim j As Integer, fAlpha As Single
        ' Output length follows afCenter, so abLong and afClose must be at least that long.
        nPeriodsToAvg = afCenter.Length - 1 : ReDim afStrength(nPeriodsToAvg)
        ' EMA weight: nPeriods 3 gives 0.5, and nPeriods 1 gives 1, which means no smoothing.
        If nPeriods < 1 Then Return False
        fAlpha = 2 / (nPeriods + 1)
        For j = 1 To nPeriodsToAvg
            ' Any change of direction reseeds both averages from this bar alone, dropping the
            ' previous run's history.
            If abLong(j) <> abLong(j - 1) Then
                fPosBias = Max(0, afClose(j) - afCenter(j))
                fNegBias = Max(0, afCenter(j) - afClose(j))
                afStrength(j) = 50
            ElseIf abLong(j) Then
                fPosBias = fAlpha * Max(0, afClose(j) - afCenter(j)) + (1 - fAlpha) * fPosBias
                fNegBias = fAlpha * Max(0, afCenter(j) - afClose(j)) + (1 - fAlpha) * fNegBias
                ' Worked example: alpha 0.5, prior pos 1 and neg 1, close 2 above center gives pos
                ' 1.5, neg 0.5, strength 75. If both averages are 0, the Single division yields
                ' NaN.
                afStrength(j) = 100 * fPosBias / (fNegBias + fPosBias)
            Else
                ' The averages update the same way in both directions. Only the reported share
                ' differs.
                fPosBias = fAlpha * Max(0, afClose(j) - afCenter(j)) + (1 - fAlpha) * fPosBias
                fNegBias = fAlpha * Max(0, afCenter(j) - afClose(j)) + (1 - fAlpha) * fNegBias
                ' Short bars report the below-center share, so a steady downtrend reads high just
                ' as an uptrend does.
                afStrength(j) = 100 * fNegBias / (fNegBias + fPosBias)
            End If
        Next

        Return True

    End Function

End Class
