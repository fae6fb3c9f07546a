''' <summary>
''' Provides the seasonal correlation indicator for daily bars. It builds the seasonality course of
''' the start to end years, then a normalized correlation between the closes and that course, using
''' the period. GetEntryFilterData and Plot share PlotIndicator. The plot starts at the period's bar
''' and fixes its scale with constant arrays.
''' </summary>
Public NotInheritable Class CSeasonalCorrelation
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Seasonal Correlation", "SEACOR", "How closely the closes have followed the seasonality of the start to end years: their normalized correlation with it over the period.")
        ' Period (default 20), start year and end year. There is no string parameter, so this
        ' indicator has no reference symbol or market relative option.
        InitializeParameters(3, New String() {"Period", "Start Year", "End Year"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeInteger}, New Single() {20, 1990, Now.Year})
        InitializeDisplaySettings(1, New String() {"Seasonal Correlation"})
    End Sub

    ''' <summary>
    ''' Only the period is checked and must be at least 2. An end year before the start year passes
    ''' here but makes PlotIndicator return False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sErr As String = String.Empty

        Try

            If Me.ParameterValue(0) < 2 Then
                sErrorDescription = "Period must be greater than one (1)."
                Exit Function
            End If

            ValidParameters = True

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sErr As String = String.Empty

        Try
            bSeperateArrays = False

            ' The plot is Nothing with bPlot False, so only the correlation array is filled.
            If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Exit Function
            ' Long and short output share one array.
            afShortIndicator = afLongIndicator

            GetEntryFilterData = True

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Dim sErr As String = String.Empty
        Dim afPlot() As Single

        Try
            ' The result is ignored, so a failed guard just leaves nothing drawn.
            PlotIndicator(oDP, afPlot, oIndicators, oPlot, True)

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, so exceptions reach the caller's Catch. Every early exit returns
    ''' False.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afCorrelation() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean) As Boolean
        Dim i As Integer
        Dim nStart As Integer
        Dim afGhost() As Single
        Dim afDate() As Single

        Dim afSeasonality() As Single
        Dim oSeasonalityModule As CyraLia.CSeasonalityModule = VelnoMex.modUtilityMain.goGlobals.goSeasonalityModule
        Dim oInd As New VTIndi110.CIndicatorLib

        '   Check for valid data
        If oDP.NumRec < 0 Then Exit Function
        If oDP.Periodicity <> ZenveLor.enuPeriodicity.enuPeriodDaily Then Exit Function
        If oDP.Compression <> 1 Then Exit Function
        ' Reversed years stop the calculation here, since ValidParameters does not check them.
        If CInt(Me.mafParamValue(2)) < CInt(Me.mafParamValue(1)) Then Exit Function

        ' The period, converted from Single, is both passed to the correlation and used as the
        ' first plotted bar.
        nStart = CInt(Me.mafParamValue(0))

        ' Called without a reference packet and with False as the first flag, where the
        ' seasonality indicator passes True.
        If Not oInd.Seasonality(oDP, CInt(Me.mafParamValue(1)), CInt(Me.mafParamValue(2)), False, True, afSeasonality) Then

            Exit Function

        End If

        ' Correlates the close array with the seasonality array over all bars from index 0.
        If Not oIndicators.indCorrelationNormalized(0, oDP.NumRec, oDP.ArrClose(), afSeasonality, nStart, afCorrelation) Then
            Exit Function

        End If

        If bPlot Then
            ' Every bar holds -1 and 1, and the two arrays are passed as the scaling arrays, so
            ' the auto scale gets the bounds -1 and 1.
            ReDim afGhost(0 To (oDP.NumRec - 1))
            ReDim afDate(0 To (oDP.NumRec - 1))
            For i = 0 To (oDP.NumRec - 1)
                afGhost(i) = -1
                afDate(i) = 1

            Next i

            ' Drawing begins at bar nStart. For example, with period 20, bars 0 to 19 are not
            ' drawn.
            oPlot.PlotFullIndicator(nStart, oDP.NumRec - 1, afCorrelation, manLineColor(0), manLineStyle(0), manLineWidth(0), afGhost, afDate)
            oPlot.PlotFullScaleAuto(afGhost, afDate)

        End If

        Return True

    End Function

End Class
