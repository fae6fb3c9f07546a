' Computes the rate of change of each bar's volume over a configurable number of periods (default
' 12) and shows it in a zero-based pane or returns it as entry filter data. Plot and
' GetEntryFilterData both go through the private PlotIndicator. PlotIndicator guards against empty
' data, a period longer than the data and a period under 2, then calls indPriceRateOfChange on
' oDP.ArrVolume. Only the Plot path draws; the filter path computes the same array without a plot
' object.
Imports ZenveLor.enuLineStyle
Imports ZenveLor

Public NotInheritable Class CVolumeROC
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volume Rate of Change", "VROC", "The percent change of the volume over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Registers one 'Periods' parameter with a default of 12, stored at slot mnPARAM_PERIODS
        ' of mafParamValue.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {12})
        InitializeDisplaySettings(1, New String() {"Volume ROC"})
    End Sub

    Const mnPARAM_PERIODS = 0

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDetail As String = String.Empty

        ' Exit Try skips the True assignment, so any period below 2 returns False with the message
        ' set, while 2 or more passes.
        Try
            ' the period must be greater than 1
            If (mafParamValue(mnPARAM_PERIODS) < 2) Then
                sErrorDescription = "Periods must be greater than one (1)."
                Exit Try
            End If

            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            ' Runs only if the native-exception filter accepts the exception; the return value
            ' stays False and sDetail is appended to the logged stack trace.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                        ByVal oIndicators As CIndicatorLibBase, _
                        ByVal oPlot As CSystemPlotExBase, _
                        ByVal oSignals As CVoteLineBase)
        Dim sDetail As String = String.Empty
        Dim afIndicator() As Single = Nothing
        Try
            ' The return value is ignored, so a failed guard or calculation simply leaves the
            ' chart without this line.
            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByRef afLongIndicator() As Single, _
                                ByRef afShortIndicator() As Single, _
                                ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDetail As String = String.Empty

        Try
            ' Long and short filter data share one array.
            bSeperateArrays = False

            ' INDICATOR IS PLOTTED IN ITS OWN WINDOW
            If Not PlotIndicator(oDP, afLongIndicator, _
                            oIndicators, Nothing, _
                            False) Then Exit Function

            'fill the short filter array, for now make them exactly the same
            ' as the long filter data
            afShortIndicator = afLongIndicator

            ' Reached only after a successful PlotIndicator; afShortIndicator now refers to the
            ' very same array as afLongIndicator.
            GetEntryFilterData = True

        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False and leaves afIndicator untouched unless there is at least one record, the
    ''' period is no larger than the record count, and the period is at least 2. For example, with
    ''' 10 records and the default period of 12 the second check exits, so nothing is computed or
    ''' drawn; with 30 records the calculation runs over all of them.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, _
                                    ByRef afIndicator() As Single, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase, _
                                    ByVal bShouldPlot As Boolean) As Boolean
        ' make sure we have enough data to calculate the indicator
        If oDP.NumRec < 1 Then
            ' do nothing.
            Exit Function
        End If

        ' make sure we have enough data to calculate the indicator
        If mafParamValue(mnPARAM_PERIODS) > oDP.NumRec Then
            ' do nothing.
            Exit Function
        End If

        ' make sure we can use the indicator we want to plot
        If mafParamValue(mnPARAM_PERIODS) < 2 Then
            ' do nothing this is a skip situation
            Exit Function
        End If

        ' now calculate the indicator
        PlotIndicator = oIndicators.indPriceRateOfChange(0, oDP.NumRec, oDP.ArrVolume, mafParamValue(mnPARAM_PERIODS), afIndicator)


        ' now plot the indicator
        If PlotIndicator And bShouldPlot Then
            ' Draws bars 0 through NumRec - 1 in the indicator's own pane, passing the single
            ' series for every array argument.
            Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, _
                                            afIndicator, _
                                            manLineColor(0), manLineStyle(0), _
                                            manLineWidth(0), afIndicator, _
                                            afIndicator)
            ' Autoscales the pane to the computed series.
            Call oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
        End If

    End Function

End Class
