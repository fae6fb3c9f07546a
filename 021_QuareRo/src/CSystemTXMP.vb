' Generates long and short signals from a Trix momentum series: long when the series rises from a
' bar below zero, short when it falls from a bar above zero, and the two directions must
' alternate. CreateSignals and CreatePlot both hand off to RunSignals. CreateSignals covers the
' caller's record range with no drawing; CreatePlot covers every record and draws the scale, the
' Trix line and the signal markers. The Trix array is indexed by absolute record number, so every
' loop and plot call is offset from lStartRec. In each member, only exceptions accepted by
' FilterNativeException are caught and logged; any others propagate to the caller.
Imports System.Math
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuSignals

Public Class CSystemTXMP
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Trix-Momentum Peak", "TXMP", "Long when the trix turns up below zero, short when it turns down above zero.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {9})
        InitializeDisplaySettings(1, New String() {"Trix"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Const sPROC As String = "AdvisorText"

            Dim sSTACK As String = String.Empty

            Try


                AdvisorText = "a Trix-Momentum Peak"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Allows two Trix cycles of warmup, so the default of 9 periods gives 18. The Single product
    ''' is converted to Integer on assignment.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "WarmupPeriod"
        Dim sSTACK As String = String.Empty

        Try


            WarmupPeriod = afMaxParm(0) * 2 'Allow for 2 cycles of Trix

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Const sPROC As String = "CreateSignals"
        Dim sSTACK As String = String.Empty

        Try


            ' Computes signals only. Passing Nothing for the plot works because bPlot False skips
            ' every use of oPlot.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sPROC As String = "CreatePlot"
        Dim sSTACK As String = String.Empty

        Try


            ' Plotting always covers the whole data set, records 0 through NumRec - 1.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Sub
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        Const sPROC As String = "RunSignals"
        Dim sSTACK As String = String.Empty

        Try
            Dim afTrix() As Single
            Dim afParm(2) As Single
            Dim asParm(2) As String
            Dim bDone As Boolean
            Dim fOldValue As Single
            Dim fMin As Single
            Dim fMax As Single
            Dim lStartIndex As Integer
            Dim lLen As Integer
            Dim lPeriods As Integer
            Dim lLastSignal As Integer

            lPeriods = mafParamValue(0)
            lLen = lEndRec - lStartRec + 1
            ' The range must hold more records than lPeriods. With 9 periods, a range of 9 or
            ' fewer records produces nothing.
            If lLen <= 0 Or lLen <= lPeriods Then Exit Sub

            If Not oIndicators.indTrixMomentum(lStartRec, lLen, oDP.ArrClose(), _
                                lPeriods, _
                                afTrix) Then Exit Sub

            ' The first tested bar is lStartRec + lPeriods, so the previous value is seeded from
            ' the bar just before it. For example, with lStartRec 0 and 9 periods, bar 9 is
            ' compared against bar 8.
            fOldValue = afTrix(lStartRec + lPeriods - 1)
            For lCtr As Integer = lStartRec + lPeriods To lEndRec
                ' After any signal the next bar is not tested, but the jump to NextCtr still
                ' updates fOldValue. For example, a long at bar 20 means bar 21 cannot signal, and
                ' bar 22 is compared with bar 21.
                If bDone Then
                    bDone = False
                    GoTo NextCtr
                End If
                ' A turn up needs the previous bar below zero and the current bar above it. A
                ' previous value equal to Single.MinValue never counts as a turn.
                If (fOldValue < 0) AndAlso (afTrix(lCtr) > fOldValue) AndAlso _
                    (fOldValue <> Single.MinValue) Then
                    'Buy Signal
                    If lLastSignal <> 1 Then
                        ' lLastSignal starts at 0, so the first signal can go either way. After
                        ' that, repeated upturns below zero add only one long until a short is
                        ' recorded.
                        bDone = True
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lCtr, afTrix(lCtr), enuPCDChartZone.enuChartZoneSystemPlot)
                        lLastSignal = 1
                    End If
                ElseIf (fOldValue > 0) AndAlso (afTrix(lCtr) < fOldValue) AndAlso _
                        (fOldValue <> Single.MaxValue) Then
                    'Sell signal
                    If lLastSignal <> -1 Then
                        ' Mirrors the long rule: consecutive shorts are suppressed until a long is
                        ' recorded, and a previous value of Single.MaxValue never counts.
                        bDone = True
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lCtr, afTrix(lCtr), enuPCDChartZone.enuChartZoneSystemPlot)
                        lLastSignal = -1
                    End If
                End If

                'Default
NextCtr:
                ' Runs for every bar, skipped ones included, so fOldValue always holds the bar
                ' just before the next one tested.
                fOldValue = afTrix(lCtr)
            Next lCtr

            'DO PLOTTING
            If bPlot Then
                ' GetStartIndex gives the offset from lStartRec where the Trix line is drawn and
                ' where the minimum search begins. The maximum is searched over the whole range.
                lStartIndex = GetStartIndex(afTrix)
                fMin = oIndicators.indMin(lStartRec + lStartIndex, lLen - lStartIndex, afTrix)
                fMax = oIndicators.indMax(lStartRec, lLen, afTrix)
                ' A flat series would give a scale of zero height, so it is widened by one unit
                ' each way. For example, a minimum and maximum of 0 become -1 and 1.
                If fMin = fMax Then
                    fMin -= 1
                    fMax += 1
                End If

                ' Sets three scale levels: zero, labelled "0" through the implicit
                ' number-to-string conversion, and the unlabelled minimum and maximum.
                afParm(0) = 0
                asParm(0) = 0
                afParm(1) = fMin
                asParm(1) = ""
                afParm(2) = fMax
                asParm(2) = ""
                oPlot.PlotFullScaleCustom(3, afParm, asParm, afTrix, afTrix, True, oPlot.Palette(enuPCDPalette.enuPalScale))

                oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, _
                                        afTrix, manLineColor(0), manLineStyle(0), manLineWidth(0), _
                                        afTrix, afTrix)

                'Plot Signals
                oPlot.PlotFullSignals(oSignals, afTrix, afTrix)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)

        End Try
    End Sub
End Class
