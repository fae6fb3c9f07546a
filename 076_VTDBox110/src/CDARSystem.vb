' Generates Darvas box breakout trading signals and can also draw the boxes on the price chart.
' CreateSignals and CreatePlot both pass a record range to RunSignals. RunSignals gets per-record
' box top, bottom, left edge and active flag from indDarvas, then adds a long or short signal on
' active-box bars that break out. When plotting, it also draws each active box, the top line of
' the last box and optional warning lines inside the box. Settings come from mafParamValue and the
' manLine* display arrays, which are filled by the Initialize calls in the constructor.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CDARSystem
    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Darvas Breakout (Classic)", "DAR", "Long when the price breaks above an active Darvas box, short when it breaks below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' The four parameters become mafParamValue(0) to (3), which RunSignals reads: close-based
        ' breakout, close-based breakdown, box size (default 3) and warning-line percent (default
        ' 10).
        InitializeParameters(4, New String() {"Close Breakout", "Close Breakdown", "Box Size", "Warning Line Percent"}, _
            New enuParamType() {enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, New Single() {1, 1, 3, 10})
        ' Display slots 0 to 3 index manLineColor, manLineStyle and manLineWidth: 0 is the box
        ' outline, 1 is the top line of the last box, and 2 and 3 are the upper and lower warning
        ' lines.
        InitializeDisplaySettings(4, New String() {"Box", "Last Box", "Upper Warning", "Lower Warning"})
    End Sub


    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim s As String = String.Empty
            Try
                Return "Darvas Breakout (Classic)"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
            End Try
        End Get
    End Property


    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim s As String = String.Empty
        Try
            Return 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim s As String = String.Empty
        Try
            ' Passes oPlot as Nothing with bPlot False, so RunSignals adds signals but never
            ' reaches the plotting branch.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, Nothing, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim s As String = String.Empty
        Try
            ' Covers the whole series from record 0 to NumRec - 1, and adds signals as well as
            ' drawing them.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), s)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean)
        Dim bCloseBreakout As Boolean = (mafParamValue(0) <> 0)
        ' Despite its name, this flag is the "Close Breakdown" parameter and decides between the
        ' close and the low for short signals.
        Dim bCloseBetween As Boolean = (mafParamValue(1) <> 0)
        Dim sBoxSize As Short = CShort(mafParamValue(2))

        ' An end record of 0 exits here, so a range made of record 0 alone yields no signals or
        ' plot.
        If lEndRec <= 0 Then Exit Sub
        If lStartRec < 0 Then Exit Sub
        If lEndRec < lStartRec Then Exit Sub
        ' Number of records handed to indDarvas; for example, records 10 to 19 give 10.
        Dim lCalc As Integer = lEndRec - lStartRec + 1

        Dim afUB() As Single
        Dim afLB() As Single
        Dim alBoxLeft() As Integer
        Dim abActiveBox() As Boolean
        ' The returned arrays are read below by absolute record number from lStartRec to lEndRec.
        ' If indDarvas reports failure, nothing is signalled or drawn.
        If Not indDarvas(oDP, lStartRec, lCalc, bCloseBreakout, bCloseBetween, sBoxSize, afUB, afLB, alBoxLeft, abActiveBox) Then Exit Sub

        Dim lRec As Integer
        For lRec = lStartRec To lEndRec
            If abActiveBox(lRec) = True Then
                'signals
                If (bCloseBreakout AndAlso oDP.Close(lRec) > afUB(lRec)) OrElse Not bCloseBreakout AndAlso oDP.High(lRec) > afUB(lRec) Then
                    oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
                ElseIf (bCloseBetween AndAlso oDP.Close(lRec) < afLB(lRec)) OrElse Not bCloseBetween AndAlso oDP.Low(lRec) < afLB(lRec) Then
                    oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
                End If
            End If
        Next

        If bPlot = True Then
            For lRec = lStartRec To lEndRec
                If abActiveBox(lRec) Then
                    ' The four calls draw the top, the bottom, the left edge at alBoxLeft and the
                    ' right edge at the current record. Because this repeats on every active
                    ' record, the rectangle is drawn again one bar wider each time.
                    oPlot.PlotPriceLine(alBoxLeft(lRec), afUB(lRec), lRec, afUB(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
                    oPlot.PlotPriceLine(alBoxLeft(lRec), afLB(lRec), lRec, afLB(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
                    oPlot.PlotPriceLine(alBoxLeft(lRec), afUB(lRec), alBoxLeft(lRec), afLB(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
                    oPlot.PlotPriceLine(lRec, afLB(lRec), lRec, afUB(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
                ElseIf lRec = lEndRec Then
                    oPlot.PlotPriceLine(alBoxLeft(lRec), afUB(lRec), lRec, afUB(lRec), manLineColor(1), manLineStyle(1), manLineWidth(1))
                End If
            Next

            ' Warning lines are drawn only for a percent strictly between 0 and 100.
            If mafParamValue(3) > 0 And mafParamValue(3) < 100 Then
                Dim fSupport1 As Single
                Dim fSupport2 As Single
                For lRec = lStartRec To lEndRec
                    If abActiveBox(lRec) Then
                        ' Each line sits the given percent of the box height inside the box. For
                        ' example, top 110, bottom 100 and 10 percent put fSupport1 at 109 and
                        ' fSupport2 at 101.
                        fSupport1 = afUB(lRec) - ((afUB(lRec) - afLB(lRec)) * (mafParamValue(3) / 100))
                        fSupport2 = afLB(lRec) + ((afUB(lRec) - afLB(lRec)) * (mafParamValue(3) / 100))
                        oPlot.PlotPriceLine(alBoxLeft(lRec), fSupport1, lRec, fSupport1, manLineColor(2), manLineStyle(2), manLineWidth(2))
                        oPlot.PlotPriceLine(alBoxLeft(lRec), fSupport2, lRec, fSupport2, manLineColor(3), manLineStyle(3), manLineWidth(3))
                    End If
                Next
            End If
        End If
    End Sub

End Class
