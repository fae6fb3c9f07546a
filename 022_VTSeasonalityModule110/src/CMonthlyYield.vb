''' <summary>
''' Provides the monthly seasonality indicator: one average yield per calendar month over the chosen
''' years, optionally relative to a reference symbol. That value is copied onto every daily bar by
''' its month and also drawn as a separate twelve-month graph. PlotIndicator serves both
''' GetEntryFilterData, which scales the per-bar values to percent, and Plot. Plot keeps the graph
''' object in moGraph between calls and only refreshes its data once the graph exists.
''' </summary>
Public Class CMonthlyYield
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Seasonality Monthly", "SEAM", "The average yield of each calendar month over the start to end years (market relative: against the reference symbol), on every bar of that month and as a graph of the twelve months.")
        InitializeParameters(4, New String() {"Start Year", "End Year", "Market Relative", "Reference Symbol"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeBoolean, ZenveLor.enuParamType.enuParamTypeString}, New Single() {1990, Now.Year, 0, 0})
        InitializeParametersString(1, New Integer() {3}, New String() {"$SPX"})
        InitializeDisplaySettings(1, New String() {"Monthly Yield"})
    End Sub

    '**************************************************************
    '   Local/Private Variables
    '**************************************************************

    Private moGraph As CGraphSeasonal

    ''' <summary>
    ''' End year before start year, or market relative with a blank symbol, gives False and a
    ''' message. Exceptions passed by the native filter are logged and also leave False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sErr As String = String.Empty

        Try

            If (Me.mafParamValue(1) < Me.mafParamValue(0)) Then
                sErrorDescription = "End year cannot be before the start year."
                Exit Function
            End If

            If (Me.mafParamValue(2) <> 0) Then
            If (Me.masParamValueString(0).Trim.Length = 0) Then
                sErrorDescription = "Please enter a valid reference symbol from the focus list."
                Exit Function
            End If
        End If

            ValidParameters = True

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sErr As String = String.Empty
        Dim i As Integer

        Try
            bSeperateArrays = False


            ' Called with no plot and bPlot False, so only the per-bar array is filled and moGraph
            ' is left alone.
            If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Exit Function

            'trasform to percentage before returning data.
            For i = 0 To afLongIndicator.Length - 1
                ' Scales in place by 100; for example, 0.012 becomes 1.2. Plot draws the unscaled
                ' values, so only the filter data is in percent.
                afLongIndicator(i) = afLongIndicator(i) * 100I
            Next i
            ' Assigned after scaling, so the short side shares the same percent array.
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
            ' The result is ignored, so a failed guard simply draws or updates nothing.
            PlotIndicator(oDP, afPlot, oIndicators, oPlot, True)

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
    End Sub

    ''' <summary>
    ''' There is no Try here, so exceptions go to the caller's Catch. Each early Exit Function
    ''' returns False.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afSeasonality() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean) As Boolean
        Dim oSeasonalityModule As CyraLia.CSeasonalityModule = VelnoMex.modUtilityMain.goGlobals.goSeasonalityModule
        Dim oPlotFF As ZenveLor.CSystemPlotExBase
        Dim adtDateList() As Date
        Dim afMonthlySeasonality() As Single

        ' Implicit conversion to the extended plot type. The value is Nothing when called from
        ' GetEntryFilterData and is dereferenced only inside the bPlot branch.
        oPlotFF = oPlot


            '   Check for valid data
            If oDP.NumRec < 0 Then Exit Function
            ' Only daily, uncompressed data is accepted. A blank symbol or reversed years also
            ' stop the calculation, whether market relative is on or not.
            If oDP.Periodicity <> ZenveLor.enuPeriodicity.enuPeriodDaily Then Exit Function
            If oDP.Compression <> 1 Then Exit Function
            If (Me.masParamValueString(0).Trim.Length = 0) Then Exit Function
            If CInt(Me.mafParamValue(1)) < CInt(Me.mafParamValue(0)) Then Exit Function


            ' The range spans both whole years, from 1 January of the start year to 31 December of
            ' the end year. The Single parameters are converted implicitly for the Date
            ' constructor. A nonzero third parameter switches on market relative.
            If CyraLia.CSeasonalityModule.indMonthlySeasonality(oDP, CyraLia.CSeasonalityModule.enuSeasonalityStats.AvgMonthly, New Date(Me.mafParamValue(0), 1, 1), New Date(Me.mafParamValue(1), 12, 31), Me.mafParamValue(2), Me.masParamValueString(0), ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityMonthly, afMonthlySeasonality) = False Then Exit Function


            ReDim afSeasonality(0 To (oDP.NumRec - 1))

            adtDateList = oDP.ArrDate

            For i As Integer = 0 To (oDP.NumRec - 1)
                ' Looked up by the bar's calendar month, 1 to 12, so element 0 is never read here.
                ' For example, a bar dated 15 March gets element 3.
                afSeasonality(i) = afMonthlySeasonality(adtDateList(i).Month)
            Next i

            If bPlot Then

                ' A graph the host no longer treats as initialized is dropped, so a fresh one is
                ' built and added below.
                If moGraph IsNot Nothing AndAlso Not moGraph.Initialized Then moGraph = Nothing

                If moGraph Is Nothing Then
               ' -1 means no plot area has been assigned yet, so an indicator area named "MSEA" is
               ' requested before the graph is built.
               If oPlotFF.PlotArea = -1 Then
                  oPlotFF.PlotArea = oPlotFF.GraphManager.OTPicture.GetPlotArea("MSEA", ZenveLor.enuPlotType.enuPlotTypeIndicator)
               End If
                    ' The first argument is False here, while the quarterly indicator passes True.
                    moGraph = New CGraphSeasonal(False, oPlotFF.PlotArea, manLineColor(0), Me.DisplayCaption)
                    ' The graph receives the per-month array, not the per-bar one.
                    moGraph.SetData(afMonthlySeasonality)
                    oPlotFF.AddGraph(moGraph, oPlotFF.PlotArea)
                Else
                    ' An existing graph keeps its area; only its data is replaced.
                    moGraph.SetData(afMonthlySeasonality)
                End If

            End If

            Return True

    End Function
End Class
