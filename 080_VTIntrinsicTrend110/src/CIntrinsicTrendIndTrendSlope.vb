Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' This is a VT-Studio related class. It defines the Trend Slope indicator.
''' </summary>
Public Class CIntrinsicTrendIndTrendSlope
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Slope", "IT_SLOPE", "Slope of the intrinsic trend line over the given periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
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

            ' Both parameters must be above zero. Zero or negative values return the message
            ' below.
            VTStudio:If Me.ParameterValue(0) > 0 And Me.ParameterValue(1) > 0 Then Return True Else sErrorDescription = "Parameters cannot be zero." : Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOldHandler)
            ' The filter reads the native exception pointers before unwinding. After logging, the
            ' Function returns False with sErrorDescription left empty.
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
            Dim afTop As Single(), afBot As Single(), afIntrinsicPlotColors As Integer()
            Dim nStaleTrend As Integer, j As Integer, afSlope As Single(), fSum As Single
            Dim fTop As Single, fBot As Single, afCalcBuf As Single()
            ReDim anLineColor(oDP.NumRec - 1)
            ' afSlope is only allocated and never filled, so the black line drawn at the end sits
            ' at zero.
            ReDim afSlope(oDP.NumRec - 1)
            ReDim afBot(oDP.NumRec - 1)
            ReDim afTop(oDP.NumRec - 1)
            fNumPeriods = ParameterValue(0)
            ' fMult is passed as zero. In this class ParameterValue(1) is the slope lookback, not
            ' an input to CalculateIndicator.
            fMult = 0 : fSum = 0
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriods, fMult, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return
            nNumPeriods = Me.ParameterValue(1)
            If Not CalculateSlope(afCenter, abLong, nNumPeriods, afCalcBuf) Then Return

            ' The absolute slopes of all bars are summed to size the fixed top and bottom lines.
            For j = 0 To oDP.NumRec - 1
                fSum = fSum + Math.Abs(afCalcBuf(j))
            Next

            ' The average runs over the bars after bar 0, whose slope is always 0. For example,
            ' fSum 198 over 100 bars gives 5 * 198 / 99 = 10, so the lines sit at 10 and -10.
            fTop = 5 * fSum / (oDP.NumRec - 1)
            fBot = -fTop
            For j = 0 To oDP.NumRec - 1
                afTop(j) = fTop
                afBot(j) = fBot
            Next

            nStaleTrend = 0
            ' Each same-direction run is drawn by one call in its colour. Index 0 keeps colour 0.
            For r = 1 To oDP.NumRec - 1
                anLineColor(r) = IIf(abLong(r), manLineColor(0), manLineColor(1))

                If abLong(r) <> abLong(r - 1) Then
                    oPlot.PlotFullIndicatorWithColors(nStaleTrend, r - 1, afCalcBuf, anLineColor, manLineStyle(0), _
                                  manLineWidth(0), afBot, afTop)
                    nStaleTrend = r
                ElseIf r = oDP.NumRec - 1 Then
                    oPlot.PlotFullIndicatorWithColors(nStaleTrend, r, afCalcBuf, anLineColor, manLineStyle(0), _
                              manLineWidth(0), afBot, afTop)
                End If
            Next

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afSlope, Color.Black.ToArgb(), enuLineStyle.enuLineStyleSolid, 1, _
                                                       afBot, afTop)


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
            If Not CalculateSlope(afCenter, abLong, nNumPeriods, afCalcBuf) Then Return False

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
    ''' Gives the percent change of the center line per bar. It is 0 on each flip bar and on bar 0.
    ''' </summary>
    Private Function CalculateSlope(ByVal afCenter As Single(), ByVal abLong As Boolean(), _
                                    ByVal nPeriods As Integer, ByRef afSlope As Single()) As Boolean
        Dim nPeriodsToAvg As Integer, j As Integer, nStaleTrend As Integer
        ' Output length follows afCenter, so abLong must be at least that long.
        nPeriodsToAvg = afCenter.Length - 1 : ReDim afSlope(nPeriodsToAvg)
        ' nStaleTrend starts at 0, so bars before the first flip measure from bar 0.
        For j = 1 To nPeriodsToAvg
            If abLong(j) <> abLong(j - 1) Then
                nStaleTrend = j : afSlope(j) = 0
            ElseIf (j - nStaleTrend) > nPeriods Then
                ' Only reached when j - nPeriods > nStaleTrend, so the lookback bar lies inside
                ' the current run. Worked example: center 100 five bars back and 105 now, with
                ' nPeriods 5, gives 100 * 5 / (5 * 100) = 1 percent per bar.
                afSlope(j) = 100 * (afCenter(j) - afCenter(j - nPeriods)) / (nPeriods * afCenter(j - nPeriods))
            Else
                ' Early in a run the span is j - nStaleTrend. It is never zero, because j =
                ' nStaleTrend takes the flip branch. A start value of zero or less gives 0.
                If afCenter(nStaleTrend) > 0 Then _
                    afSlope(j) = 100 * (afCenter(j) - afCenter(nStaleTrend)) / ((j - nStaleTrend) * afCenter(nStaleTrend)) _
                Else afSlope(j) = 0
            End If
        Next
        Return True
    End Function

End Class
