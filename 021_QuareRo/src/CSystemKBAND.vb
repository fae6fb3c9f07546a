' Builds a band of standard errors around an exponential moving average of the close, and adds
' signals when price breaks outside the band and then comes back inside. RunSignals checks the
' range, computes the average and the standard error, and hands both to GenerateSignalsKBAND. That
' routine allocates and fills the upper and lower band arrays and adds the signals. When plotting,
' RunSignals then draws the average and both bands. CreateSignals runs without a plot on a range
' the caller gives; CreatePlot runs on every record with one.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CSystemKBAND : Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Kirshenbaum Band", "KBAND", "Long when the low comes back above the lower band of standard errors around an EMA after breaking it, short when the high comes back below the upper band.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Index 0, the EMA period, also sets where the bands start in GenerateSignalsKBAND; index
        ' 2 is used only for the standard error.
        InitializeParameters(3, New String() {"EMA Periods", "Deviations", "Standard Error Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {20, 2, 20})
        InitializeDisplaySettings(3, New String() {"EMA", "Upper Band", "Lower Band"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return ("a Kirshenbaum Band")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' A tie returns the EMA period; maxima of 20 and 30 give 30.
            Select Case afMaxParm(0)
                Case Is >= afMaxParm(2)
                    Return (CInt(afMaxParm(0)))
                Case Else
                    Return (CInt(afMaxParm(2)))
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' The Catch only runs when FilterNativeException returns True; any other exception
            ' propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                                ByVal oDP As CNSDPBase, _
                                                ByVal oSignals As CSignalsBase, _
                                                ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, _
                            oDP, oSignals, oIndicators, _
                            Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, _
                        oDP, oSignals, oIndicators, _
                        oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean)
        Dim nMAPeriods As Integer = CInt(mafParamValue(0))
        Dim fDeviations As Single = mafParamValue(1)
        Dim nSEPeriods As Integer = CInt(mafParamValue(2))
        Dim nDataLength As Integer
        Dim nOffset As Integer
        Dim afMA() As Single = Nothing
        Dim afSE() As Single = Nothing
        Dim afUpper() As Single = Nothing
        Dim afLower() As Single = Nothing

        nDataLength = (lEndRec - lStartRec) + 1

        ' Exits without signals on an empty or reversed range, an EMA period below 1, or a
        ' negative index.
        If (nDataLength <= 0) Or (nMAPeriods < 1) Then
            Exit Sub
        ElseIf lEndRec < 0 Then
            Exit Sub
        ElseIf lStartRec < 0 Then
            Exit Sub
        ElseIf lStartRec > lEndRec Then
            Exit Sub
        End If

        '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
        ' calculate the MA & the SE first.

        If oIndicators.indExpMovAvg(lStartRec, nDataLength, oDP.ArrClose(), nMAPeriods, afMA) = False Then _
            Exit Sub

        ' GenerateSignalsKBAND reads both arrays at absolute record indexes, so a False from
        ' either indicator call ends the run before any band exists.
        If oIndicators.indStdErrReg(lStartRec, nDataLength, oDP.ArrClose(), nSEPeriods, afSE) = False Then _
            Exit Sub

        ' afUpper and afLower go in as Nothing and come back allocated by GenerateSignalsKBAND, so
        ' the plotting below must follow this call.
        GenerateSignalsKBAND(lStartRec, lEndRec, _
                            nMAPeriods, fDeviations, _
                            oDP.ArrHigh(), oDP.ArrLow(), _
                            afMA, afSE, afUpper, afLower, _
                            oSignals)

        If bPlot = True Then
            ' Each line starts at lStartRec plus the offset GetStartIndex returns for its own
            ' array. It uses the colour, style and width slot whose index matches its
            ' display-setting name.
            nOffset = GetStartIndex(afMA)
            oPlot.PlotPriceIndicator(lStartRec + nOffset, lEndRec, _
                                    afMA, _
                                    manLineColor(0), manLineStyle(0), manLineWidth(0))

            nOffset = GetStartIndex(afUpper)
            oPlot.PlotPriceIndicator(lStartRec + nOffset, lEndRec, _
                                    afUpper, _
                                    manLineColor(1), manLineStyle(1), manLineWidth(1))

            nOffset = GetStartIndex(afLower)
            oPlot.PlotPriceIndicator(lStartRec + nOffset, lEndRec, _
                                    afLower, _
                                    manLineColor(2), manLineStyle(2), manLineWidth(2))
        End If
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    Private Shared Sub GenerateSignalsKBAND(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                                ByVal lPeriods As Integer, ByVal fDeviations As Single, _
                                                ByVal afHigh() As Single, ByVal afLow() As Single, _
                                                ByRef afDest1() As Single, ByRef afDest2() As Single, _
                                                ByRef afDest3() As Single, ByRef afDest4() As Single, _
                                                ByVal oSignals As CSignalsBase)
        ' afDest1 is the average and afDest2 the standard error; afDest3 and afDest4 become the
        ' upper and lower bands. The leading fill and the band loop count from lPeriods, which is
        ' the EMA period, not the standard-error period.
        Dim i As Integer
        Dim bLong As Boolean
        Dim bShort As Boolean

        ' Both bands are sized to lEndRec + 1, so they share the absolute indexing of the input
        ' arrays.
        ReDim afDest3(lEndRec)
        ReDim afDest4(lEndRec)
        For i = 0 To lEndRec
            If i >= (lStartRec + lPeriods - 1) Then Exit For
            ' Single.MinValue marks a bar that has no band value; the later loops test for it.
            afDest3(i) = Single.MinValue
            afDest4(i) = Single.MinValue
        Next i
        For i = (lStartRec + lPeriods - 1) To lEndRec
            If (afDest2(i) = Single.MinValue) Or (afDest1(i) = Single.MinValue) Then
                afDest3(i) = Single.MinValue
                afDest4(i) = Single.MinValue
            Else
                ' Worked case: average 100, standard error 1.5 and 2 deviations give an upper band
                ' of 103 and a lower band of 97.
                afDest3(i) = afDest1(i) + (fDeviations * afDest2(i))
                afDest4(i) = afDest1(i) - (fDeviations * afDest2(i))
            End If
        Next i

        ' Finds the first bar from lStartRec + lPeriods that has a lower band. If there is none, i
        ' ends at lEndRec + 1 and the loop below does not run.
        For i = (lStartRec + lPeriods) To lEndRec
            If afDest4(i) <> Single.MinValue Then Exit For
        Next i
        Do While i <= lEndRec
            ' The breakout flags persist across bars until a re-entry consumes them, so the break
            ' and the return can be many bars apart.
            If afHigh(i) > afDest3(i) Then
                bLong = True
            End If
            If afLow(i) < afDest4(i) Then
                bShort = True
            End If

            ' A bar that sets bShort has its low below the band, so it cannot also pass low >
            ' band; the signal comes on a later bar. Long is tested first, and the other flag
            ' stays set. Worked case: with an upper band of 103, a high of 104 sets bLong, and a
            ' later high of 102.5 adds a short signal and clears bLong.
            If (bShort = True) And (afLow(i) > afDest4(i)) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afDest2(i), enuPCDChartZone.enuChartZonePricePlot)
                bShort = False
            ElseIf (bLong = True) And (afHigh(i) < afDest3(i)) Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afDest2(i), enuPCDChartZone.enuChartZonePricePlot)
                bLong = False
            End If
            i += 1
        Loop
    End Sub

End Class
