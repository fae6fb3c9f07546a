Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTGraphs110

Partial Public Class CChart

    ''' <summary>The chart's dynamic target (Chart Options' Targets tab), drawn by 090's Dynamic Target.</summary>
    Private moTargetPlot As IOTSystemPlotEx

    ''' <summary>
    ''' Draws the template's targets: the dynamic target's three targets (and their time projection
    ''' and stops), the cycles it measures and their projection, and the rule of eighths, in the
    ''' price pane; with no target mode, or no dynamic target licence, the plot is taken away.
    ''' </summary>
    Private Sub DrawTargets()
        If Not moTargetPlot Is Nothing Then
            ' A replot of the template's plots has already ended it.
            If mcolPlots.Remove(moTargetPlot) Then moTargetPlot.Terminate(False)
            moTargetPlot = Nothing
        End If
        If moTemplate Is Nothing OrElse moTemplate.TargetMode = enuTargetMode.enuNone Then Exit Sub
        If Not goSecurity.AuthorizedDynamicTarget Then Exit Sub
        PlotTargets()
    End Sub

    ''' <summary>Behind the licence check: the template's targets plotted by a Dynamic Target over the chart's bars.</summary>
    Private Sub PlotTargets()
        Dim oTarget As New VTIndi110.CDynamicTarget
        With moTemplate
            ' The parameters in the order CDynamicTarget declares them: its preset is the target
            ' method (Fibonacci, Tirone, Fibonacci extensions, or the custom percentages).
            Dim afValues() As Single = {CSng(.TargetMode), CSng(.TargetMethod),
                                        If(.Target(0), 1, 0), .TargetPercent(0),
                                        If(.Target(1), 1, 0), .TargetPercent(1),
                                        If(.Target(2), 1, 0), .TargetPercent(2),
                                        If(.ShowTargetProjection, 1, 0),
                                        If(.PlotWithStopLevels, 1, 0), .LossDenominator, .LossNumerator,
                                        .PivotSensitivity, 3, .Cycles, If(.AllCycles, 1, 0),
                                        If(.ShowTargetCycles, 1, 0), If(.PlotCycleProjection, 1, 0),
                                        If(.ShowTargetRuleOfEights, 1, 0)}
            For nIndex As Integer = 0 To afValues.Length - 1
                oTarget.ParameterValue(nIndex) = afValues(nIndex)
            Next
        End With
        ' No ProgID: the targets come from the template's Targets tab, not from its plots.
        moTargetPlot = SetupSystemPlot(oTarget, "", "", enuPlotType.enuPlotTypeIndicator, "DrawTargets", enuPCDChartZone.enuChartZonePricePlot)
        mcolPlots.Add(moTargetPlot)
        If Not moDP Is Nothing AndAlso moDP.NumRec > 0 Then PlotPlotObject(moTargetPlot)
    End Sub

End Class
