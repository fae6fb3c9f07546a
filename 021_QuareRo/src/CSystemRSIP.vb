' Generates RSI turn signals with a small state machine. Once the long side is armed by a
' down-cross of the buy level, or by an earlier short, the first bar where the RSI turns up from
' below that level gives a long. Likewise, once the short side is armed by an up-cross of the sell
' level, or by an earlier long, the first bar where it turns down from above that level gives a
' short. CreateSignals and CreatePlot both call RunSignals, which computes the RSI and passes it
' with the two levels to GenerateSignalsRSIP, starting right after the RSI warm-up. Only the plot
' path builds bound arrays and draws the level lines, the RSI and the signals.
Option Strict On
Option Explicit On
Imports ZenveLor

Public Class CSystemRSIP
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Relative Strength Index Peak", "RSIP", "Long when the RSI turns up below the buy level after crossing it, short when it turns down above the sell level after crossing it.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(3, New String() {"RSI Periods", "Buy Level", "Sell Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 30, 70})
        InitializeDisplaySettings(1, New String() {"RSI"})
    End Sub


    '************************************************************************
    ' Public Overrides ReadOnly Property AdvisorText As String
    '   This method is used to provide a one line description
    '   of the system for use in the VT Monitor Control
    Public Overrides ReadOnly Property AdvisorText As String
        Get
            Dim sNativeError As String = ""

            Try
                AdvisorText = "a Relative Strength Index Peak"

            '*** Error Handler
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Warm-up equals the largest RSI period in afMaxParm(0); the level parameters do not lengthen
    ''' it.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeError As String = ""

        Try
            WarmupPeriod = CInt(afMaxParm(0))

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeError As String = ""

        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = ""

        Try
            ' The plot path recomputes over every record, from 0 to NumRec - 1.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean)

        Dim afRSI() As Single
        Dim afPlotData(3) As Single

        Dim afLowIndicator() As Single, afHiIndicator() As Single

        Dim asPlotLabel(3) As String
        Dim lIndex As Integer

        Dim sLevel1 As Single, sLevel2 As Single
        Dim lPeriods As Integer, lRSIPeriods As Integer

        Dim fLevelLow As Single, fLevelHigh As Single

        ' fLevelHigh holds the Buy Level parameter (default 30) and fLevelLow the Sell Level
        ' (default 70). They reach GenerateSignalsRSIP in that order, as fLevel1 and fLevel2.
        lRSIPeriods = CInt(mafParamValue(0))
        fLevelHigh = mafParamValue(1)
        fLevelLow = mafParamValue(2)

        lPeriods = lEndRec - lStartRec + 1

        ' RSI periods must be at least 1 and below the number of records in range.
        If ((lPeriods <= 0) Or (lRSIPeriods < 1) Or (lPeriods <= lRSIPeriods)) Then Exit Sub

        ' The scan below starts lRSIPeriods records after lStartRec; the check above keeps that
        ' start at or before lEndRec, because lPeriods > lRSIPeriods means lStartRec + lRSIPeriods
        ' <= lEndRec.
        If Not (oIndicators.indRelStrengthIndex(lStartRec, lPeriods, oDP.ArrClose, lRSIPeriods, afRSI)) Then Exit Sub

        ' seed the signals using RSI data
        GenerateSignalsRSIP(lStartRec + lRSIPeriods, lEndRec, fLevelHigh, fLevelLow, afRSI, oSignals)

        If bPlot Then
            ' ATTACH MIN AND MAX INDICATORS FOR PLOTTING
            ReDim afLowIndicator(lEndRec)
            ' Both bound arrays get upper bound lEndRec. The high array is preset to 100 across
            ' the range before indMaxArray, while the low array keeps its zero defaults before
            ' indMinArray.
            ReDim afHiIndicator(lEndRec)
            For lIndex = lStartRec To lEndRec
                afHiIndicator(lIndex) = 100
            Next lIndex
            ' The return values replace the arrays just prepared, so the bounds used below are
            ' whatever indMinArray and indMaxArray return.
            afLowIndicator = oIndicators.indMinArray(lStartRec, lPeriods, afLowIndicator, afRSI)
            afHiIndicator = oIndicators.indMaxArray(lStartRec, lPeriods, afHiIndicator, afRSI)

            ' The offset GetStartIndex returns for afRSI sets where the RSI line starts.
            lIndex = GetStartIndex(afRSI)
            sLevel1 = oIndicators.indMin(lStartRec + lIndex, lPeriods - lIndex, afRSI)
            sLevel2 = oIndicators.indMax(lStartRec, lPeriods, afRSI)
            If (sLevel1 = sLevel2) Then
                sLevel1 = sLevel1 - 1
                sLevel2 = sLevel2 + 1
            End If
            ' The scale lines sit at the two levels, buy level first, each labelled with its
            ' value.
            afPlotData(0) = fLevelHigh
            asPlotLabel(0) = CStr(fLevelHigh)
            afPlotData(1) = fLevelLow
            asPlotLabel(1) = CStr(fLevelLow)

            oPlot.PlotFullScaleCustom(2, afPlotData, asPlotLabel, afLowIndicator, afHiIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))
            oPlot.PlotFullIndicator(lStartRec + lIndex, lEndRec, afRSI, manLineColor(0), manLineStyle(0), manLineWidth(0), afLowIndicator, afHiIndicator)
            ' oSignals must actually be a CSignalsExBase, or the CType cast throws into
            ' CreatePlot's handler.
            oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), Nothing, Nothing)
        End If		'If (bPlot) Then
    End Sub

    '*********************
    ' Sub GenerateSignalsRSIP
    ' INPUTS:  lStartRec - First Rec to scan
    '   lEndRec - Last Record to Scan
    '   fLevel1 - Level for buy
    '   fLevel2 - Level for sell
    '   afDest() - RSI to scan for levels
    '   oSignals - container for Long/Short possitions
    Private Shared Sub GenerateSignalsRSIP(ByVal lStartRec As Integer, _
                                    ByVal lEndRec As Integer, _
                                    ByVal fLevel1 As Single, _
                                    ByRef fLevel2 As Single, _
                                    ByRef afDest() As Single, _
                                    ByVal oSignals As CSignalsBase)

        ' Scans afDest from lStartRec to lEndRec, comparing each value with the previous one.
        ' bCrossed arms a long and bDiverge arms a short; each signal disarms its own side and
        ' arms the other, so after a long a short needs only a downturn above fLevel2, and vice
        ' versa. eFirstSpecial remembers the last signal type, so a fresh cross of that side's
        ' level can re-arm it.
        Dim l1 As Integer
        Dim fPrevValue As Single
        Dim bPeaked As Boolean, bValleyed As Boolean
        Dim bCrossed As Boolean, bDiverge As Boolean, bBreakout As Boolean
        Dim eFirstSpecial As Integer

        ' bBreakout lets the first qualifying level cross arm its side without any earlier signal;
        ' after that, a cross arms its side only if it matches the last signal.
        bBreakout = True
        bCrossed = False
        bDiverge = False

        l1 = lStartRec
        ' This guard avoids reading afDest when the range is empty; from RunSignals the start is
        ' always within range.
        If l1 <= lEndRec Then
            fPrevValue = afDest(l1)
            l1 = l1 + 1
        End If

        ' Need to make sure at least one side crosses the trend line
        Do While (l1 <= lEndRec)
            ' Long test: armed by bCrossed, not in the one-bar cool-down, previous value below
            ' fLevel1 and current value higher. With levels 30/70 and an earlier cross down
            ' through 30, RSI 25 then 27 gives a long marked at 27. The current value may itself
            ' be above fLevel1, e.g. 29 then 40.
            If ((Not bValleyed) AndAlso (bCrossed = True) AndAlso (fPrevValue < fLevel1) AndAlso (afDest(l1) > fPrevValue)) Then
                bPeaked = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, l1, afDest(l1), enuPCDChartZone.enuChartZoneSystemPlot)
                eFirstSpecial = enuSignals.enuSignalsLong
                bCrossed = False
                bDiverge = True
            ElseIf ((Not bValleyed) AndAlso (bDiverge = True) AndAlso (fPrevValue > fLevel2) AndAlso (afDest(l1) < fPrevValue)) Then
                ' The short branch mirrors the long at fLevel2: armed by bDiverge, previous value
                ' above fLevel2 and current value lower, e.g. 72 then 69 with a sell level of 70.
                ' It is tested only when the long test failed and is marked at the current RSI
                ' value.
                bPeaked = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, l1, afDest(l1), enuPCDChartZone.enuChartZoneSystemPlot)
                eFirstSpecial = enuSignals.enuSignalsShort
                bCrossed = True
                bDiverge = False
            Else
                ' No signal fired on this record. A strict down-cross of fLevel1 (e.g. 35 then 28
                ' with 30) may arm the long side; otherwise a strict up-cross of fLevel2 may arm
                ' the short side. A value landing exactly on a level is not a cross.
                If ((fPrevValue > fLevel1) AndAlso (afDest(l1) < fLevel1)) Then
                    ' The long side arms only on the first cross ever or when the last signal was
                    ' a long. eFirstSpecial resets to 0, so a further cross before the next long
                    ' changes nothing.
                    If ((eFirstSpecial = enuSignals.enuSignalsLong) OrElse (bBreakout)) Then
                        eFirstSpecial = 0
                        bCrossed = True
                        bBreakout = False
                    End If
                ElseIf ((fPrevValue < fLevel2) AndAlso (afDest(l1) > fLevel2)) Then
                    ' Same rule for the short side, keyed on the last signal being a short.
                    If ((eFirstSpecial = enuSignals.enuSignalsShort) OrElse (bBreakout)) Then
                        eFirstSpecial = 0
                        bDiverge = True
                        bBreakout = False
                    End If
                End If
            End If


            ' One-bar cool-down: a signal sets bValleyed for the next record, which blocks both
            ' signal branches there but still lets level crosses arm a side; the record after that
            ' is open again.
            If (bPeaked) Then
                bValleyed = True
                bPeaked = False
            ElseIf (bValleyed) Then
                bValleyed = False
            End If

            ' The previous value advances on every record, whether or not a signal fired.
            fPrevValue = afDest(l1)
            l1 = l1 + 1
        Loop
    End Sub

End Class
