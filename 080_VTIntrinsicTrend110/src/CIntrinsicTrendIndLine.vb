' Draws an intrinsic-trend indicator on a price chart and supplies its two bands as entry-filter
' data. Plot and GetEntryFilterData both get their series from the Shared
' CIntrinsicTrendBase.CalculateIndicator. They pass it the pivot-sense and bandwidth parameter
' values and receive center, upper, lower, per-bar direction and further arrays. Plot turns the
' direction flags into per-bar color, style and width arrays and hands bar ranges to the plot
' object, while GetEntryFilterData returns copies of the band arrays. ValidParameters checks the
' same two values that the other methods pass to the calculation, and each override logs
' exceptions that pass the native-exception filter.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor


''' <summary>
''' Plots the regression center line colored by direction, and optionally its upper and lower bands.
''' </summary>
Public Class CIntrinsicTrendIndLine
    Inherits CIndicatorBase

    ''' <summary>
    ''' Registers three parameters and three display slots. Plot reads display slots 0 and 1 for the
    ''' two directions and slot 2 for the bands, so reordering these names or colors changes what
    ''' Plot draws.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Line", "IT_LINE", "Regression line of the typical price from the last major pivot, with bands at a multiple of its residual deviation.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Defaults are 3 for the pivot sense, 2 for the bandwidth and 1 for the boolean. A fresh
        ' instance therefore passes ValidParameters, since 3 >= 2 and 2 >= 0.
        InitializeParameters(3, New String() {"Major Pivot Sense", "Bandwidth", "Show Bands"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean}, New Single() {3, 2, 1})
        InitializeDisplaySettings(3, New String() {"Up Trend", "Down Trend", "Bands"}, New Color() {Color.Green, Color.Red, Color.Blue})
    End Sub

    ''' <summary>
    ''' Returns True only when both checks pass, and sErrorDescription is set only by a failed
    ''' check. If an exception is caught and logged, execution falls past End Try and the function
    ''' returns the Boolean default False with sErrorDescription left as passed.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        '====================================================================================
        Const sSOURCE As String = "ValidParameters"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------
        Try
            ' The pivot sensitivity must be at least 2.
            If Me.ParameterValue(ParameterIndex.Sensivity) >= 2 Then
                ' A Bandwidth of 0 is accepted and places both bands on the center line.
                If Me.ParameterValue(ParameterIndex.Bandwidth) >= 0 Then
                    Return True
                Else
                    sErrorDescription = "Invalid Bandwidth."
                    Return False
                End If
            Else
                ' The checks run in order, so when both values are invalid, for example a sense of
                ' 1 and a bandwidth of -1, only this pivot-sense message is reported.
                sErrorDescription = "Invalid Major Pivot Sense."
                Return False
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            ' Reached only when FilterNativeException returns True for the exception; otherwise
            ' the exception propagates to the caller. sCaller is appended after the managed stack
            ' trace under the native-exception header.
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' Colors come from manLineColor, with 0 for long and 1 for short. Style and width use the
    ''' opposite indices: 1 for long and 0 for short.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                              ByVal oIndicators As CIndicatorLibBase, _
                              ByVal oPlot As CSystemPlotExBase, _
                              ByVal oSignals As CVoteLineBase _
                              )
        '-----------------------------------------------------------------
        Const sSOURCE As String = "Plot"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------

        Try
            '-------------------------------------------------------------------------------------------------
            'Call and retreive the indicator values for the dataposition/dataserie -1
            '-------------------------------------------------------------------------------------------------
            Dim afCenter() As Single = Nothing, afUp() As Single = Nothing
            ' All six arrays start as Nothing and are read only after CalculateIndicator returns
            ' True, so that call must fill them. abLong and afCenter must cover every index up to
            ' NumRec - 1.
            Dim afLow() As Single = Nothing
            Dim abLong() As Boolean = Nothing
            Dim anPivotBar() As Integer = Nothing
            Dim aR() As Single = Nothing
            '-------------------------------------------------------------------------------------------------
            Dim anColor(oDP.NumRec() - 1) As Integer, anStyle(oDP.NumRec() - 1) As enuLineStyle, anWidth(oDP.NumRec() - 1) As Short
            '-------------------------------------------------------------------------------------------------
            Dim anColorDefault(oDP.NumRec() - 1) As Integer
            '-------------------------------------------------------------------------------------------------
            Dim nDPBarIndexC As Integer = 0, nDPBarIndex As Integer

            ' The parameter values are passed as stored, without calling ValidParameters here.
            ' When the calculation reports failure, Plot ends with nothing drawn.
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, Me.ParameterValue(ParameterIndex.Sensivity), Me.ParameterValue(ParameterIndex.Bandwidth), afCenter, afUp, afLow, abLong, anPivotBar, aR) Then
                Exit Sub
            End If
            ' Starting at 1 lets each bar compare its direction with bar nDPBarIndex - 1.
            For nDPBarIndex = 1 To oDP.NumRec - 1
                '===================================================================================
                'BAR LOOP
                '-------------------------------------------------------------------
                anColor(nDPBarIndex) = IIf(abLong(nDPBarIndex) = True, Me.manLineColor(0), Me.manLineColor(1))
                ' IIf evaluates both branches before choosing, so manLineColor, manLineStyle and
                ' manLineWidth each need entries 0 and 1 even when every bar has the same
                ' direction.
                anStyle(nDPBarIndex) = IIf(abLong(nDPBarIndex) = True, Me.manLineStyle(1), Me.manLineStyle(0))
                anWidth(nDPBarIndex) = IIf(abLong(nDPBarIndex) = True, Me.manLineWidth(1), Me.manLineWidth(0))
                ' The bands always use slot 2 for color, style and width, whatever the direction.
                anColorDefault(nDPBarIndex) = Me.manLineColor(2)
                '-------------------------------------------------------------------
                If Me.msSymbol Is Nothing OrElse Me.msSymbol.Length = 0 Then
                    ' With no symbol set, the center line is drawn one run per direction. Each run
                    ' uses the style and width of the bar that ends it.
                    If (abLong(nDPBarIndex) <> abLong(nDPBarIndex - 1)) Then
                        ' For example, with abLong = T,T,F,F,F the change is seen at bar 2. Bars 0
                        ' to 1 are drawn here and nDPBarIndexC moves to 2, and bars 2 to 4 are
                        ' drawn later by the last-bar branch.
                        Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, nDPBarIndex - 1, afCenter, anColor, anStyle(nDPBarIndex), anWidth(nDPBarIndex))
                        ' The bands are drawn only when the Shift parameter is non-zero. Bandwidth
                        ' alone does not enable them.
                        If Not Me.ParameterValue(ParameterIndex.Shift) = 0 Then
                            ' Both bands use the same bar range as the center run just drawn, so
                            ' they are split at the same direction changes.
                            Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, nDPBarIndex - 1, afLow, anColorDefault, Me.manLineStyle(2), Me.manLineWidth(2))
                            Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, nDPBarIndex - 1, afUp, anColorDefault, Me.manLineStyle(2), Me.manLineWidth(2))
                        End If
                        ' The next run starts at the bar where the direction changed.
                        nDPBarIndexC = nDPBarIndex
                    ElseIf nDPBarIndex = oDP.NumRec - 1 Then
                        ' Reached only when the last bar keeps the previous bar's direction. It
                        ' closes the open run, with the last bar included.
                        Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, nDPBarIndex, afCenter, anColor, anStyle(nDPBarIndex), anWidth(nDPBarIndex))
                        If Not Me.ParameterValue(ParameterIndex.Shift) = 0 Then
                            Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, nDPBarIndex, afLow, anColorDefault, Me.manLineStyle(2), Me.manLineWidth(2))
                            Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, nDPBarIndex, afUp, anColorDefault, Me.manLineStyle(2), Me.manLineWidth(2))
                        End If
                    End If
                End If
            Next nDPBarIndex
            ' In this case the loop above still filled every per-bar array; only its run-by-run
            ' plotting was skipped.
            If Me.msSymbol IsNot Nothing AndAlso Me.msSymbol.Length <> 0 Then
                ' With a symbol set, nDPBarIndexC is still 0 here. This single call draws the
                ' whole series with the last bar's style and width, while the colors still vary
                ' per bar through anColor.
                Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, oDP.NumRec - 1, afCenter, anColor, anStyle(oDP.NumRec - 1), anWidth(oDP.NumRec - 1))
                If Not Me.ParameterValue(ParameterIndex.Shift) = 0 Then
                    Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, oDP.NumRec - 1, afLow, anColorDefault, Me.manLineStyle(2), Me.manLineWidth(2))
                    Call oPlot.PlotPriceIndicatorWithColors(nDPBarIndexC, oDP.NumRec - 1, afUp, anColorDefault, Me.manLineStyle(2), Me.manLineWidth(2))
                End If
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            ' Plot returns nothing, so after a caught exception any runs already handed to oPlot
            ' stay drawn and the rest are not.
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Sub

    ''' <summary>
    ''' The upper band is returned as the long series and the lower band as the short series, each
    ''' as its own cloned array.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        '====================================================================================
        Const sSOURCE As String = "GetEntryFilterData"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------
        Try
            '-------------------------------------------------------------------------------------------------
            'Call and retreive the indicator values for the dataposition/dataserie -1
            '-------------------------------------------------------------------------------------------------
            Dim afCenter() As Single = Nothing, afUp() As Single = Nothing
            ' The same CalculateIndicator call and parameters as in Plot, so the bands returned
            ' here line up bar for bar with the bands Plot draws.
            Dim afLow() As Single = Nothing
            Dim abLong() As Boolean = Nothing
            Dim anPivotBar() As Integer = Nothing
            Dim aR() As Single = Nothing
            '-------------------------------------------------------------------------------------------------
            Dim anColorDefault(oDP.NumRec() - 1) As Integer
            '-------------------------------------------------------------------------------------------------
            Dim nDPBarIndexC As Integer = 0, nDPBarIndex As Integer
            '-------------------------------------------------------------------------------------------------
            If Not CIntrinsicTrendBase.CalculateIndicator(oDP, _
                                                          oIndicators, _
                                                          Me.ParameterValue(ParameterIndex.Sensivity), _
                                                          Me.ParameterValue(ParameterIndex.Bandwidth), _
                                                          afCenter, _
                                                          afUp, _
                                                          afLow, _
                                                          abLong, _
                                                          anPivotBar, _
                                                          aR _
                                                          ) Then
                ' On a failed calculation the ByRef outputs are not assigned and keep the values
                ' the caller passed.
                Return False
            End If
            '-------------------------------------------------------------------------------------------------
            afLongIndicator = afUp.Clone()
            afShortIndicator = afLow.Clone()
            ' Set only on a successful return. A failed calculation or a caught exception leaves
            ' the caller's value in place.
            bSeperateArrays = True
            '-------------------------------------------------------------------------------------------------
            Return True
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            ' A caught exception falls past End Try, so the function returns False. Any outputs
            ' not yet assigned keep the caller's values.
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Function
End Class
