Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' This is a VT-Studio related class. It defines the Smoothness indicator.
''' </summary>
Public Class CIntrinsicTrendIndSmoothness
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Smoothness", "IT_SMOOTH", "How closely the price follows the intrinsic trend line since the last major pivot.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Major Pivot Sense"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {3})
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

            ' Only the first parameter is checked. This indicator reads no other parameter.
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
            Dim r As Integer
            Dim afR As Single(), afBot As Single(), afIntrinsicPlotColors As Integer()
            Dim nStaleTrend As Integer, j As Integer, afSmooth As Single(), afTop As Single()
            ReDim anLineColor(oDP.NumRec - 1)
            ' afR is only allocated and never filled, so the black line drawn at the end is a zero
            ' line.
            ReDim afR(oDP.NumRec - 1)
            ReDim afBot(oDP.NumRec - 1)
            ReDim afTop(oDP.NumRec - 1)
            fNumPeriods = ParameterValue(0) : fMult = 0

            ' Constant rows of -100 and 100 go to every plot call below.
            For j = 0 To oDP.NumRec - 1
                afBot(j) = -100 : afTop(j) = 100
            Next

            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriods, fMult, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return
            ' CalculateStability gets the afClose returned by CalculateIndicator, not
            ' oDP.ArrClose() as the Quality and Strength indicators use.
            If Not CalculateStability(afClose, abLong, afSmooth) Then Return

            nStaleTrend = 0
            ' Each same-direction run is drawn by one call in its colour. The last run is closed
            ' at the final bar. Index 0 is never coloured.
            For r = 1 To oDP.NumRec - 1
                anLineColor(r) = IIf(abLong(r), manLineColor(0), manLineColor(1))

                If abLong(r) <> abLong(r - 1) Then
                    ' The baseline is 0 rather than 50 because the values are signed.
                    oPlot.PlotFullHistogramWithColors(nStaleTrend, r - 1, 0, afSmooth, anLineColor, _
                              manLineStyle(0), manLineWidth(0), afBot, afTop)
                    nStaleTrend = r
                End If
                If r = oDP.NumRec - 1 Then
                    oPlot.PlotFullHistogramWithColors(nStaleTrend, r, 0, afSmooth, anLineColor, _
                              manLineStyle(0), manLineWidth(0), afBot, afTop)
                End If
            Next

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afR, Color.Black.ToArgb(), enuLineStyle.enuLineStyleSolid, 1, _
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
            Dim afIntrinsicPlotColors As Integer()
            Dim afCalcBuf As Single()
            ReDim anLineColor(oDP.NumRec - 1)
            fNumPeriods = ParameterValue(0) : fMult = 0
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, fNumPeriods, fMult, afCenter, _
             afUpper, afLower, abLong, afIntrinsicPlotColors, afClose) Then Return False
            ' On failure, False is returned and the output arrays stay untouched.
            If Not CalculateStability(afClose, abLong, afCalcBuf) Then Return False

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
    ''' Scales each input value by 100 and flips the sign on short bars, so a value in the trend
    ''' direction reads positive. Worked example: 0.35 gives 35 on a long bar and -35 on a short
    ''' bar.
    ''' </summary>
    Private Function CalculateStability(ByVal afR As Single(), ByVal abLong As Boolean(), _
                                        ByRef afStability As Single()) As Boolean
        Dim nPeriodsToAvg As Integer, j As Integer
        ' Output length follows afR, so abLong must be at least that long.
        nPeriodsToAvg = afR.Length - 1 : ReDim afStability(nPeriodsToAvg)
        ' No previous bar is read here, yet bar 0 is still skipped and left at 0.
        For j = 1 To nPeriodsToAvg
            If abLong(j) Then
                afStability(j) = afR(j) * 100
            Else
                afStability(j) = -afR(j) * 100
            End If
        Next
        Return True
    End Function

End Class
