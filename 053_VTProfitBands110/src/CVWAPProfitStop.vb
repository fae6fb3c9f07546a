' Sets a profit target that lies a cushion of ATRs short of a chosen VWAP band array and is
' recomputed on every bar from entry. CalculateExit and Plot each build the seven band arrays with
' indVWAPBands and pass them to CalcExitInternal. CalcExitInternal picks the array, walks the bars
' and records in tExitInfo the first bar whose high (long) or low (short) reaches the target.
' GetStop and CalcStop turn one bar's band value into a tick-rounded target using the previous
' bar's ATR or a 1% fallback. Plot repeats this for each trade from the signals object and draws
' the target paths.
Option Explicit On
Option Strict On

Imports VelnoMex
Imports ZenveLor
Imports System.Runtime.InteropServices
Imports VTProfitBands110.CVWAPBandsIndicator

Public Class CVWAPProfitStop
    Inherits CStopBase

    Public Sub New()
        InitializeDescription("VWAP Profit Stop", "VWAPProfit", "Profit target a cushion of ATRs short of the chosen VWAP band on the far side of the trade, following the band bar by bar.")
        ' Indices 0, 1, 2, 4 and 5 feed indVWAPBands. Index 3 is the band offset from the centre
        ' array, index 6 the cushion in ATRs and index 7 the ATR period, both read in GetStop.
        ' Band sits at index 3 here but at index 5 in the pivots indicator.
        InitializeParameters(8, New String() {"Boundary", "Boundary Periods", "Method", "Band", "Deviation Periods", "Deviation Factor", "Cushion (ATRs)", "ATR Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, _
                             New Single() {1, 1, 1, 1, 20, 1, 0.5, 14})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, False, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(1, New String() {"Target"})
    End Sub

    ''' <summary>
    ''' Scans from the entry record up to the earlier of the last record and the exit bar already in
    ''' tExitInfo. tExitInfo is left unchanged when the entry is on record 0 or earlier, when the
    ''' ATR-period check fails, or when the bands cannot be computed.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, _
                                ByVal oDP As CNSDPBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByVal lEntryRec As Integer, _
                                ByVal fEntryValue As Single, _
                                ByVal bCloseThruStop As Boolean, _
                                ByVal anLongAdvisor() As Short, _
                                ByVal anShortAdvisor() As Short, _
                                ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty
        Dim nLastIndex As Integer
        Dim afLL()() As Single
        Dim anBarID() As Integer = Nothing

        Try
            ReDim afLL(6)
            If lEntryRec <= 0 Then
                Exit Sub
            End If

            'check that the correct ATR Period information exists
            If (mafParamValue(7) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitPoints) Then
                ' Stops only when the ATR period is 0 or less and the unit is points; with any
                ' other unit, a non-positive period still proceeds.
                Exit Sub
            End If

            If indVWAPBands(oDP, _
                        oIndicators, _
                        0, _
                        oDP.NumRec, _
                        CType(mafParamValue(0) + 1, enuPeriodicity), _
                        CInt(mafParamValue(1)), _
                        CInt(mafParamValue(2)), _
                        CInt(mafParamValue(4)), _
                        mafParamValue(5), _
                        oDP.ArrDate(), _
                        oDP.ArrHigh(), _
                        oDP.ArrLow(), _
                        oDP.ArrClose(), _
                        oDP.ArrVolume(), _
                        afLL(0), _
                        afLL(1), _
                        afLL(2), _
                        afLL(3), _
                        afLL(4), _
                        afLL(5), _
                        afLL(6), _
                        anBarID) = False Then
                Exit Sub
            End If

            ' Clamping to tExitInfo.nExitBar keeps the target from firing after the exit bar
            ' already set. No plot object or buffers are passed, so nothing is drawn from here.
            nLastIndex = oDP.NumRec - 1
            If nLastIndex > tExitInfo.nExitBar Then
                nLastIndex = tExitInfo.nExitBar
            End If

            'defined region for profit target
            Call CalcExitInternal(bLong, _
                                oDP, _
                                oIndicators, _
                                Nothing, _
                                lEntryRec, _
                                nLastIndex, _
                                fEntryValue, _
                                bCloseThruStop, _
                                anLongAdvisor, _
                                anShortAdvisor, _
                                afLL, _
                                Nothing, _
                                Nothing, _
                                tExitInfo)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the target line for each trade, starting from record 0. A trade entered on record 0
    ''' is skipped, which keeps ATR lookups at bar 0 or later.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty
        Dim tExitInfo As INSStops.TypeExitInfo
        Dim bLong As Boolean
        Dim nX As Integer
        Dim nEntryRecord As Integer
        Dim nExitRecord As Integer
        Dim nNextRecord As Integer
        Dim fEntryValue As Single
        Dim bStarted As Boolean
        Dim anRecsForPlot() As Integer
        Dim afValsForPlot() As Single
        Dim afVWAPBand()() As Single
        Dim anVWAPBarID() As Integer = Nothing

        Try
            ' The seven slots are filled by indVWAPBands and shared by every trade below.
            ReDim afVWAPBand(6)

            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            'check that the correct ATR Period information exists
            If (mafParamValue(7) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitPoints) Then
                Exit Sub
            End If

            If indVWAPBands(oDP, _
            oIndicators, _
            0, _
            oDP.NumRec, _
            CType(mafParamValue(0) + 1, enuPeriodicity), _
            CInt(mafParamValue(1)), _
            CInt(mafParamValue(2)), _
            CInt(mafParamValue(4)), _
            mafParamValue(5), _
            oDP.ArrDate(), _
            oDP.ArrHigh(), _
            oDP.ArrLow(), _
            oDP.ArrClose(), _
            oDP.ArrVolume(), _
            afVWAPBand(0), _
            afVWAPBand(1), _
            afVWAPBand(2), _
            afVWAPBand(3), _
            afVWAPBand(4), _
            afVWAPBand(5), _
            afVWAPBand(6), _
            anVWAPBarID) = False Then
                Exit Sub
            End If
            ' These buffers hold up to one point per record and are shared across trades; each
            ' CalcExitInternal call writes them from index 0.
            ReDim afValsForPlot(oDP.NumRec - 1)
            ReDim anRecsForPlot(oDP.NumRec - 1)
            ' Each call starts at the record given and passes back the entry and exit records
            ' along with nNextRecord, which seeds the following call.
            bStarted = oSignals.GetNextTrade(0, nEntryRecord, nExitRecord, nNextRecord, nX, fEntryValue, bLong)
            If bStarted And nEntryRecord = 0 Then bStarted = oSignals.GetNextTrade(nNextRecord, nEntryRecord, nExitRecord, nNextRecord, nX, fEntryValue, bLong)
            ' The loop also stops at the first later trade whose entry record is 0 or less. Each
            ' trade is scanned from entry to its exit record using high and low tests, since
            ' bCloseThruStop is False.
            Do While bStarted = True And nEntryRecord > 0
                Call Me.CalcExitInternal(bLong, oDP, oIndicators, oPlot, nEntryRecord, nExitRecord, fEntryValue, False, anLongAdvisor, anShortAdvisor, afVWAPBand, anRecsForPlot, afValsForPlot, tExitInfo)
                bStarted = oSignals.GetNextTrade(nNextRecord, nEntryRecord, nExitRecord, nNextRecord, nX, fEntryValue, bLong)
            Loop

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the band array, then walks bars lEntryRec to nEndRec and recomputes the target on
    ''' each bar. It stops at the first bar where price reaches the target and stores it as nExitBar
    ''' with the fixed-profit code. If no bar reaches it, nExitBar keeps its incoming value and
    ''' fCurrentProfitLevel holds the level from nEndRec. With oPlot set, the levels are collected
    ''' and drawn as one polyline when the target is hit.
    ''' </summary>
    Private Sub CalcExitInternal(ByVal bLong As Boolean, _
                                        ByVal oDP As CNSDPBase, _
                                        ByVal oIndicators As CIndicatorLibBase, _
                                        ByVal oPlot As CSystemPlotBase, _
                                        ByVal lEntryRec As Integer, _
                                        ByVal nEndRec As Integer, _
                                        ByVal fEntryValue As Single, _
                                        ByVal bCloseThruStop As Boolean, _
                                        ByVal anLongAdvisor() As Short, _
                                        ByVal anShortAdvisor() As Short, _
                                        ByVal afBands()() As Single, _
                                        ByVal anRecsForPlot() As Integer, _
                                        ByVal afValsForPlot() As Single, _
                                        ByRef tExitInfo As INSStops.TypeExitInfo _
                                        )
        Dim nBandToUse As Integer
        Dim bExitNow As Boolean
        Dim afStopBand() As Single = Nothing
        Dim afHighData() As Single
        Dim afLowData() As Single
        Dim j As Integer
        Dim nRecsForPlotCount As Integer

        nBandToUse = CInt(Me.mafParamValue(3))

        ' Band 0 uses the centre array (index 3) for both directions. Otherwise longs take index 3
        ' + Band and shorts 3 - Band; for example, Band 1 gives 4 for longs and 2 for shorts.
        If nBandToUse = 0 Then
            afStopBand = afBands(3)
        Else
            'find start of band
            bExitNow = Not Me.GetVWAPBand(bLong, lEntryRec, oDP, afBands, nBandToUse, afStopBand)
            ' A missing band array ends the trade on its entry bar as a fixed-profit exit instead
            ' of scanning without a target.
            If bExitNow = True Then
                tExitInfo.nExitBar = lEntryRec
                tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                Exit Sub
            End If
        End If

        tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel
        tExitInfo.bActive = True
        ' With bCloseThruStop set, both tests use the close, so only a close at or beyond the
        ' target ends the trade.
        If bCloseThruStop Then
            afHighData = oDP.ArrClose()
            afLowData = oDP.ArrClose()
        Else
            afHighData = oDP.ArrHigh()
            afLowData = oDP.ArrLow()
        End If
        If bLong Then
            For j = lEntryRec To nEndRec
                tExitInfo.fCurrentProfitLevel = Me.GetStop(oDP, bLong, j, afStopBand, mafParamValue)
                If Not oPlot Is Nothing Then
                    anRecsForPlot(nRecsForPlotCount) = j
                    afValsForPlot(nRecsForPlotCount) = tExitInfo.fCurrentProfitLevel
                    nRecsForPlotCount = nRecsForPlotCount + 1
                End If
                tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel
                tExitInfo.bActive = True

                ' The long target is hit when the bar's high (or close) reaches or exceeds it.
                ' Because the level is recomputed every bar, the target follows the band as it
                ' moves.
                If afHighData(j) >= tExitInfo.fCurrentProfitLevel Then
                    If Not oPlot Is Nothing Then
                        ' The drawn path runs from entry through the hit bar, including the hit
                        ' bar's own level.
                        oPlot.PlotPricePolyLine(anRecsForPlot, afValsForPlot, nRecsForPlotCount, manLineColor(0), manLineStyle(0), manLineWidth(0))
                    End If
                    tExitInfo.nExitBar = j
                    tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                    nRecsForPlotCount = 0
                    Exit Sub
                End If
            Next j

        Else
            For j = lEntryRec To nEndRec
                tExitInfo.fCurrentProfitLevel = Me.GetStop(oDP, bLong, j, afStopBand, mafParamValue)
                If Not oPlot Is Nothing Then
                    anRecsForPlot(nRecsForPlotCount) = j
                    afValsForPlot(nRecsForPlotCount) = tExitInfo.fCurrentProfitLevel
                    nRecsForPlotCount = nRecsForPlotCount + 1
                End If
                tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel
                tExitInfo.bActive = True
                ' Mirror case for shorts: the low (or close) at or below the target ends the
                ' trade.
                If afLowData(j) <= tExitInfo.fCurrentProfitLevel Then
                    If Not oPlot Is Nothing Then
                        oPlot.PlotPricePolyLine(anRecsForPlot, afValsForPlot, nRecsForPlotCount, manLineColor(0), manLineStyle(0), manLineWidth(0))
                    End If
                    tExitInfo.nExitBar = j
                    tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                    nRecsForPlotCount = 0
                    Exit Sub
                End If
            Next j
        End If
    End Sub

    ''' <summary>
    ''' Every branch returns the same text, so the unit never changes the summary; a logged
    ''' exception makes the property return Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitATR
                        Return "Profit Target Loss Stop based on VWAP bands"
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return "Profit Target Loss Stop based on VWAP bands"
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return "Profit Target Loss Stop based on VWAP bands"
                    Case enuPriceUnit.enuPriceUnitPercent
                        Return "Profit Target Loss Stop based on VWAP bands"
                    Case Else
                        Return "Profit Target Loss Stop based on VWAP bands"
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads the band at the bar being scanned, not only at entry, and passes the cushion
    ''' (parameter 6) and ATR period (parameter 7) to CalcStop.
    ''' </summary>
    Private Function GetStop(ByVal oDp As CNSDPBase, ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal afVWAPBand() As Single, ByVal afParams() As Single) As Single
        Dim fBandLevel As Single = afVWAPBand(nEntryRec)

        Return Me.CalcStop(oDp, bLong, fBandLevel, CInt(afParams(7)), afParams(6), nEntryRec)
    End Function

    Private Function CalcStop(ByVal oDp As CNSDPBase, _
                             ByVal bLong As Boolean, _
                             ByVal fVWAPBandLevel As Single, _
                             ByVal nATRPeriod As Integer, _
                             ByVal fCushionSize As Single, _
                             ByVal nEntryRec As Integer _
                             ) As Single
        Dim fATR As Single
        Dim fStopDist As Single

        ' The ATR is taken one bar back, so the target for bar j uses volatility measured before
        ' j.
        fATR = oDp.ATREx(nEntryRec - 1, nATRPeriod)
        ' Values outside the finite Single range, or not above 0, are treated as not available.
        If (fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0) Then
            fStopDist = fATR * fCushionSize
        Else
            'ATR value is invalid/not calculated
            'so revert to default 1% price change used by stops indicators
            fStopDist = fVWAPBandLevel * 0.01!
        End If

        ' Longs subtract the distance from the band and shorts add it. Example: band 100, ATR 2
        ' and cushion 0.5 give a distance of 1, so a long target of 99 and a short target of 101
        ' before tick rounding. Without a valid ATR, the 1% fallback also gives a distance of 1
        ' here.
        Return RoundLevel(fVWAPBandLevel + CSng(IIf(bLong, -fStopDist, fStopDist)), oDp.TickSize)
    End Function

    ''' <summary>
    ''' Returns False when the selected array is Nothing. Band must be 1 to 3 for 3 ± Band to stay
    ''' within indices 0 to 6 of the seven arrays.
    ''' </summary>
    Private Function GetVWAPBand(ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal oDP As CNSDPBase, ByVal afBands()() As Single, ByVal nBandToUse As Integer, ByRef afStopBand() As Single) As Boolean
        If bLong Then
            afStopBand = afBands(3 + nBandToUse)
        Else
            afStopBand = afBands(3 - nBandToUse)
        End If
        Return Not afStopBand Is Nothing
    End Function

End Class
