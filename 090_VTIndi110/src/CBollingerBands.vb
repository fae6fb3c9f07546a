' Computes Bollinger Bands from closing prices and draws them as a price envelope of three lines,
' or returns the outer bands to strategy code. Plot and GetEntryFilterData both delegate to
' PlotBOL. PlotBOL makes a single indBollingerBands call and draws only when asked and given a
' plot object. The constructor fixes the parameter order, Periods then Deviations, and the private
' index constants must match it. The display setting indexes 0, 1 and 2 line up with the upper,
' middle and lower arrays drawn in PlotBOL.
Imports ZenveLor

Public NotInheritable Class CBollingerBands
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Bollinger Bands", "BOL", "A simple moving average of the close with bands the given number of standard deviations above and below it.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        InitializeParameters(2, New String() {"Periods", "Deviations"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, _
                             New Single() {20, 2})
        InitializeDisplaySettings(3, New String() {"Upper Band", "Middle Band", "Lower Band"})
    End Sub

    ''' <summary>
    ''' These indexes follow the name order given to InitializeParameters; reordering either one
    ''' without the other would swap period and deviation values.
    ''' </summary>
    Private Const mnPARAM_PERIODS As Integer = 0
    Private Const mnPARAM_DEVIATIONS As Integer = 1


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sMethod As String = String.Empty

        Try

            ' Only Periods is checked here, and values under 2 are rejected; for example, 1.9
            ' fails while 2 passes. Because the result is never set on that path, the function
            ' returns False.
            If mafParamValue(mnPARAM_PERIODS) < 2 Then

                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Function

            Else

                ValidParameters = True

            End If


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                           ControlChars.CrLf & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                           sMethod, False)

        End Try
    End Function


    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                              ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                              ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                              ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sMethod As String = String.Empty

        ' These buffers receive the bands, but Plot does not use them after PlotBOL returns.
        Dim afLongIndicator() As Single
        Dim afShortIndicator() As Single


        ' PlotBOL has no handler of its own, so any exception it raises is caught by the filter on
        ' this Try.
        Try

            ' Plot the indicator in the Chart Window
            PlotBOL(oDP, afLongIndicator, afShortIndicator, _
                                oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                           ControlChars.CrLf & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                           sMethod, False)

        End Try


    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                                 ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                 ByRef afLongIndicator() As Single, _
                                                 ByRef afShortIndicator() As Single, _
                                                 ByRef bSeperateArrays As Boolean) As Boolean

        Dim sMethod As String = String.Empty
        Try

            ' Calculate the indicator values and return the result to the Strategy Code
            bSeperateArrays = True
            ' Unlike the single-line indicators, this method reports separate arrays: the upper
            ' band is returned as long and the lower band as short. bSeperateArrays is set to True
            ' before the call, so it stays True even if the calculation fails.
            GetEntryFilterData = PlotBOL(oDP, afLongIndicator, afShortIndicator, _
                                         oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                           ControlChars.CrLf & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                           sMethod, False)

        End Try

    End Function

    ''' <summary>
    ''' Shared by drawing and strategy code. Passing Nothing or bShouldPlot False computes the bands
    ''' without drawing, and the return value is the library's success flag.
    ''' </summary>
    Private Function PlotBOL(ByVal oDP As ZenveLor.CNSDPBase, _
                            ByRef afLongIndicator() As Single, _
                            ByRef afShortIndicator() As Single, _
                            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                            ByVal oPlot As ZenveLor.CSystemPlotBase, _
                            ByVal bShouldPlot As Boolean) As Boolean

        Dim afLowerLine() As Single
        Dim afMiddle() As Single

        Dim bOK As Boolean

        With oDP

            ' The library fills four arrays in this argument order. The period is rounded with
            ' CInt (20.5 becomes 20), while the deviation multiplier is passed unrounded as a
            ' Single.
            bOK = oIndicators.indBollingerBands(0, _
                                                .NumRec, _
                                                .ArrClose(), _
                                                CInt(mafParamValue(mnPARAM_PERIODS)), _
                                                mafParamValue(mnPARAM_DEVIATIONS), _
                                                afLongIndicator, _
                                                afLowerLine, _
                                                afMiddle, _
                                                afShortIndicator)

            ' All three conditions must hold. Because And does not short-circuit, every operand is
            ' evaluated, but IsNothing only tests oPlot and does not use it.
            If bOK And bShouldPlot And Not IsNothing(oPlot) Then

                ' The upper band is drawn with display settings index 0 ("Upper Band") over bars 0
                ' to NumRec - 1.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, _
                                         afLongIndicator, _
                                         manLineColor(0), _
                                         manLineStyle(0), _
                                         manLineWidth(0))

                ' The middle band uses display settings index 1.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, _
                                         afMiddle, _
                                         manLineColor(1), _
                                         manLineStyle(1), _
                                         manLineWidth(1))

                ' afShortIndicator is drawn as the lower band with settings index 2, and it is the
                ' same array handed to strategy code as the short data.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, _
                                         afShortIndicator, _
                                         manLineColor(2), _
                                         manLineStyle(2), _
                                         manLineWidth(2))

            End If

        End With

        Return bOK

    End Function


End Class
