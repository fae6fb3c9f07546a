' Computes a simple moving average over each bar's volume and either draws it in its own
' autoscaled pane or hands it out as entry filter data. Plot and GetEntryFilterData both go
' through the private PlotIndicator. PlotIndicator rejects a period under 2, runs the library's
' simple moving average over oDP.ArrVolume, and draws only when asked. The period sits in slot 0
' of mafParamValue, is registered in the constructor with a default of 20, and is checked by
' ValidParameters.
Imports ZenveLor

Public NotInheritable Class CVolumeMA
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volume Moving Average", "VOLMA", "A simple moving average of the volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeVolumeBased)
        ' Registers one parameter, 'Periods', with a default of 20; every later read goes through
        ' mafParamValue(mnPARAM_PERIODS).
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        ' Registers one display line; PlotIndicator reads its colour, style and width at index 0.
        InitializeDisplaySettings(1, New String() {"Volume MA"})
    End Sub

    Const mnPARAM_PERIODS = 0

    Public Overrides Function ValidParameters(
                               ByRef sErrorDescription As String) As Boolean
        Dim sDetail As String = String.Empty

        ' A failed check uses Exit Try to skip the True assignment, so the function returns its
        ' default False with sErrorDescription set. For example, 1 is rejected and 20 passes.
        Try
            ' the period must be greater than 1
            If (mafParamValue(mnPARAM_PERIODS) <= 1) Then
                sErrorDescription = "Periods must be greater than one (1)"
                Exit Try
            End If

            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            ' Runs only when FilterNativeException accepts the exception; the result stays False
            ' and the stack trace is logged together with sDetail.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    Public Overrides Sub Plot( _
                ByVal oDP As CNSDPBase, _
                ByVal oIndicators As CIndicatorLibBase, _
                ByVal oPlot As CSystemPlotExBase, _
                ByVal oSignals As CVoteLineBase)
        Dim sDetail As String = String.Empty
        Dim afIndicator() As Single = Nothing

        Try
            ' The computed array is thrown away here because Plot only needs the drawing; a False
            ' from PlotIndicator just means nothing is drawn.
            PlotIndicator(oDP, afIndicator, oIndicators, _
                          oPlot, True)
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
            ' Long and short share one array, so the caller is told not to expect separate ones.
            bSeperateArrays = False

            ' INDICATOR IS PLOTTED IN ITS OWN WINDOW
            If Not PlotIndicator(oDP, afLongIndicator, _
                            oIndicators, Nothing, _
                            False) Then Exit Function

            'fill the short filter array, for now make them exactly the same
            ' as the long filter data
            afShortIndicator = afLongIndicator

            ' Reached only when PlotIndicator succeeded; arrays are references, so both ByRef
            ' outputs now point at the same array.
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
    ''' Returns False without touching afIndicator when the period is under 2; otherwise it returns
    ''' whatever indSimpleMovAvg reports. The plot calls run only when that result and bShouldPlot
    ''' are both True, which is why GetEntryFilterData can pass Nothing for oPlot.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, _
                                   ByRef afIndicator() As Single, _
                                   ByVal oIndicators As CIndicatorLibBase, _
                                   ByVal oPlot As CSystemPlotBase, _
                                   ByVal bShouldPlot As Boolean) As Boolean
        ' make sure we can use the indicator we want to plot
        If mafParamValue(mnPARAM_PERIODS) < 2 Then
            ' do nothing this is a skip situation
            Exit Function
        End If

        ' now calculate the indicator
        PlotIndicator = oIndicators.indSimpleMovAvg( _
             0, oDP.NumRec, oDP.ArrVolume, _
             mafParamValue(mnPARAM_PERIODS), _
             afIndicator)

        ' now plot the indicator
        If PlotIndicator And bShouldPlot Then
            ' The calculation is given NumRec while the last plotted index is NumRec - 1, so bars
            ' 0 through NumRec - 1 are drawn; the one series fills every array argument.
            Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, _
                                         afIndicator, _
                                         manLineColor(0), manLineStyle(0), _
                                         manLineWidth(0), afIndicator, _
                                         afIndicator)
            ' Autoscales the pane from the same single series.
            Call oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
        End If
    End Function

End Class
