' Runs a trend system that uses three inputs from the indicator library: the ADX, an EMA of the
' close, and a band half-width equal to the close's standard deviation times a multiplier.
' GenerateSignalsBOLT walks the records one at a time through a bit-flag state machine held in
' enuFlag. The ADX rising above its level starts the search. The first downturn of the ADX fixes
' the direction from the EMA's slope. Price touching the EMA enters the trade, and a set of stop
' and target tests emits the exit. CreateSignals and CreatePlot both go through RunSignals, and
' only plotting draws the ADX with its level guide, the EMA and both bands.
Option Explicit On

Public Class CSystemBOLT
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Bollinger Band Trend", "BOLT", "Once the ADX has risen above its level and turns down, enters in the direction of the EMA's slope when price touches the EMA, and exits at the band target or at a band, break-even, EMA or swing stop.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' The four parameters default to 14 ADX periods, 20 EMA periods, an ADX level of 30 and 2
        ' band deviations.
        InitializeParameters(4, New String() {"ADX Periods", "EMA Periods", "ADX Level", "Band Deviations"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 20, 30, 2})
        InitializeDisplaySettings(4, New String() {"ADX", "EMA", "Upper Band", "Lower Band"})
    End Sub

    ''' <summary>
    ''' Each member is a separate power of two, so several states live in one value: Or sets a bit,
    ''' And Not clears it, and Test_Flag reads it.
    ''' </summary>
    Private Enum enuFlag As Integer
        nLooking = 1
        nFirst_turn = 2
        nIn_trade = 4
        nBreak_even_test = 8
        nSwing_test = 16
        nEma_test = 32
        nFirst_test = 64
        nTrade_finished = 128
        nTouch_ema = 256
    End Enum

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const csPROC As String = "WarmupPeriod"
        Dim sNativeInfo As String = String.Empty

        Try

            ' The warmup is twice the larger of 2 × ADX periods and EMA periods. With the
            ' defaults, 28 >= 20 gives 2 × 28 = 56.
            If (afMaxParm(0) * 2) >= afMaxParm(1) Then
                WarmupPeriod = 2 * CType((afMaxParm(0) * 2), Integer)
            Else
                WarmupPeriod = 2 * CType(afMaxParm(1), Integer)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Const csPROC As String = "CreateSignals"
        Dim sNativeInfo As String = String.Empty

        Try

            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Const csPROC As String = "CreatePlot"
        Dim sNativeInfo As String = String.Empty

        Try

            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & "" & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afGuid() As Single
        Dim afMedio() As Single
        Dim afBND() As Single
        Dim afADX() As Single
        Dim asADX(0 To 1) As String
        Dim afEMA() As Single

        Dim fGuid(0 To 1) As Single
        Dim afTmp1() As Single
        Dim afTmp2() As Single
        Dim afTmp3() As Single
        Dim anRec() As Integer
        Dim lRec As Integer

        Dim nADXPeriods As Integer = mafParamValue(0)
        Dim nEMAPeriods As Integer = mafParamValue(1)
        Dim nADXLevel As Single = mafParamValue(2)
        Dim nBANDDev As Single = mafParamValue(3)
        Dim nCount As Integer = lEndRec - lStartRec + 1

        If nCount <= 0 Then
            Exit Sub
        End If
        If lStartRec < 0 Or lEndRec < 0 Then
            Exit Sub
        End If

        ' Only afADX is read after this call. A failed ADX, EMA or deviation call leaves no
        ' signals and no plot.
        If Not oIndicators.indADX(lStartRec, nCount, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), nADXPeriods, afADX, afGuid, afMedio, afBND) Then
            Exit Sub
        End If

        If (Not oIndicators.indExpMovAvg(lStartRec, nCount, oDP.ArrClose(), nEMAPeriods, afEMA)) Then
            Exit Sub
        End If

        ' The deviation uses the EMA window. From the first full window on, it is scaled by the
        ' band multiplier, so afTmp1 becomes the band half-width: a deviation of 1.5 with 2
        ' deviations gives 3.
        If (Not oIndicators.indStdDev(lStartRec, nCount, oDP.ArrClose(), nEMAPeriods, afTmp1)) Then
            Exit Sub
        End If
        For lRec = lStartRec + nEMAPeriods - 1 To lEndRec
            afTmp1(lRec) *= nBANDDev
        Next

        ' Signals start at lStartRec + Max(2 × ADX periods, EMA periods), which is 28 with the
        ' defaults. This keeps the look-backs i - 1, i - nADXPer and nTurn_rec - nEMAPer inside
        ' computed data.
        lRec = lStartRec + Math.Max(nADXPeriods * 2, nEMAPeriods)

        Call GenerateSignalsBOLT(lRec, lEndRec, nEMAPeriods, nADXPeriods, nADXLevel, afEMA, afTmp1, afADX, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oSignals)

        If bPlot Then

            ' The plot arrays are sized to lEndRec so they index by record number. anRec holds
            ' each record number as the x coordinate for the polylines.
            ReDim afTmp2(0 To lEndRec)
            ReDim afTmp3(0 To lEndRec)
            ReDim anRec(0 To lEndRec)
            ' The single guide line on the ADX pane sits at the ADX level parameter.
            fGuid(0) = nADXLevel
            For lRec = lStartRec To lEndRec
                ' The upper and lower bands are the EMA plus and minus the scaled deviation from
                ' afTmp1.
                afTmp2(lRec) = afEMA(lRec) + afTmp1(lRec)
                afTmp3(lRec) = afEMA(lRec) - afTmp1(lRec)
                anRec(lRec) = lRec
            Next

            ' GetStartIndex gives the offset added to lStartRec for the first ADX record drawn.
            lRec = GetStartIndex(afADX)

            oPlot.PlotFullScaleCustom(1, fGuid, asADX, afADX, afADX, True, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))
            oPlot.PlotFullIndicator(lStartRec + lRec, lEndRec, afADX, manLineColor(0), manLineStyle(0), manLineWidth(0), afADX, afADX)
            ' Each polyline takes lEndRec + 1 points, one for each record from 0.
            oPlot.PlotPricePolyLine(anRec, afEMA, lEndRec + 1, manLineColor(1), manLineStyle(1), manLineWidth(1))
            oPlot.PlotPricePolyLine(anRec, afTmp2, lEndRec + 1, manLineColor(2), manLineStyle(2), manLineWidth(2))
            oPlot.PlotPricePolyLine(anRec, afTmp3, lEndRec + 1, manLineColor(3), manLineStyle(3), manLineWidth(3))
            ' Signals are drawn against the EMA.
            oPlot.PlotFullSignals(oSignals, afEMA, afEMA)

        End If
    End Sub

    '------------------
    Private Shared Sub GenerateSignalsBOLT(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nEMAPer As Integer, ByVal nADXPer As Integer, ByVal fADXlev As Single, ByVal afEMA() As Single, ByVal afBND() As Single, ByVal afADX() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal oSignals As ZenveLor.CSignalsBase)
        ' Before each signal, the state machine keeps one trade open at a time. It only looks for
        ' a new one after the ADX has dropped back to the level or below.
        Dim i As Integer
        'VARIABLES PRIVADAS
        Dim afMaxs() As Single = Nothing
        Dim afMins() As Single = Nothing
        ' nFlags starts with no bits set.
        Dim nFlags As enuFlag
        Dim bExit As Boolean
        Dim bEntry As Boolean
        ' These switches and bFir_time are all set True below and are not changed in this method,
        ' so every exit test runs.
        Dim bBreak_even As Boolean
        Dim bSwing As Boolean
        Dim bEma As Boolean
        Dim bFir_time As Boolean
        ' fEntry_price is the close on the entry record, and it is the break-even stop.
        Dim fEntry_price As Single
        Dim fStop_price As Single
        ' nStop is the swing extreme taken at entry: for a long, the highest high over the entry
        ' record and the nADXPer records before it; for a short, the lowest low.
        Dim nStop As Single
        Dim nBack As Integer
        ' nTurn_rec is the last record where the ADX was above its level. nLooking is only set
        ' together with it, so this starting value is replaced before the slope test reads it.
        Dim nTurn_rec As Integer
        ' nDIRECTION is +1 for long, -1 for short and 0 after an exit. Multiplying both sides of a
        ' comparison by it lets one test serve both sides, because -1 reverses each inequality.
        Dim nDIRECTION As Integer
        Dim sign As ZenveLor.enuSignals

        'CODIGO GENERADOR
        nTurn_rec = 2 * nEMAPer
        i = nStartRec

        bFir_time = True
        bEma = True
        bSwing = True
        bBreak_even = True
        bEntry = True

        Do While i <= nEndRec

            sign = ZenveLor.enuSignals.enuSignalsNone
            'FLAGS
            If afADX(i) > fADXlev Then
                nTurn_rec = i 'Toca nivel de ADX suficientemente fuerte.
                nFlags = nFlags Or enuFlag.nLooking
            Else
                If Not Test_Flag(nFlags, enuFlag.nIn_trade) Then 'elimina bandera
                    nFlags = nFlags And Not enuFlag.nFirst_turn 'de entrada previa.
                    nFlags = nFlags And Not enuFlag.nTouch_ema
                    nFlags = nFlags And Not enuFlag.nTrade_finished
                End If
            End If

            ' After an exit, nothing below runs until the ADX drops to the level or below, which
            ' clears nTrade_finished.
            If Not (Test_Flag(nFlags, enuFlag.nTrade_finished)) Then

                If (Test_Flag(nFlags, enuFlag.nLooking)) Or Test_Flag(nFlags, enuFlag.nIn_trade) Then 'Estamos buscando entrada o en perc. del trade.

                    If Test_Flag(nFlags, enuFlag.nLooking) Then
                        If Not Test_Flag(nFlags, enuFlag.nIn_trade) Then
                            If Not Test_Flag(nFlags, enuFlag.nFirst_turn) Then
                                ' The first record where the ADX falls from the previous one is
                                ' the turn. Direction comes from the EMA at nTurn_rec against
                                ' nEMAPer records earlier: 105 against 100 means long.
                                If afADX(i - 1) > afADX(i) Then  'Doblaje de extremo en el ADX.
                                    nFlags = nFlags Or enuFlag.nFirst_turn
                                    If afEMA(nTurn_rec) > afEMA(nTurn_rec - nEMAPer) Then
                                        nDIRECTION = 1 'LONG MODE
                                        ' Array assignment copies the reference, so afMaxs and
                                        ' afMins alias the price arrays. For a long, afMaxs is the
                                        ' high and afMins the low; for a short they swap, so
                                        ' afMins is always the side that moves against the trade.
                                        afMaxs = afHigh
                                        afMins = afLow
                                    Else
                                        nDIRECTION = -1 'SHORT MODE
                                        afMins = afHigh
                                        afMaxs = afLow
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Test_Flag(nFlags, enuFlag.nFirst_turn) Then
                        If Not Test_Flag(nFlags, enuFlag.nIn_trade) Then
                            If Not Test_Flag(nFlags, enuFlag.nTouch_ema) Then
                                ' For a long this means the low is under the EMA; for a short,
                                ' -high < -EMA means the high is above it. The entry fires
                                ' immediately on that record.
                                If nDIRECTION * afMins(i) < nDIRECTION * afEMA(i) Then 'Toco la ema.
                                    nFlags = nFlags Or enuFlag.nTouch_ema
                                    nFlags = nFlags And Not enuFlag.nLooking

                                    If nDIRECTION > 0 Then
                                        sign = ZenveLor.enuSignals.enuSignalsLong 'DISPARA SIGNAL
                                    Else
                                        sign = ZenveLor.enuSignals.enuSignalsShort
                                    End If
                                    nFlags = nFlags Or enuFlag.nIn_trade

                                    '----------Pone todas las banderas de salida.
                                    fEntry_price = afClose(i)
                                    ' The stop starts from this record's afMaxs value. It is then
                                    ' widened over the previous nADXPer records in the trade's
                                    ' direction.
                                    nStop = afMaxs(i)
                                    For nBack = 1 To nADXPer
                                        If afMaxs(i - nBack) * nDIRECTION > nStop * nDIRECTION Then
                                            nStop = afMaxs(i - nBack)
                                        End If
                                    Next
                                    ' Clears the exit bits left over from the previous trade.
                                    ' nFirst_test is cleared separately at exit.
                                    nFlags = nFlags And Not enuFlag.nBreak_even_test
                                    nFlags = nFlags And Not enuFlag.nSwing_test
                                    nFlags = nFlags And Not enuFlag.nEma_test
                                End If
                            End If
                        End If
                    End If

                    ' nTouch_ema stays set until afMins is back on the trade side of the EMA.
                    ' Until then, the piercing test below cannot set nFirst_test.
                    If Test_Flag(nFlags, enuFlag.nTouch_ema) Then
                        If nDIRECTION * afMins(i) > nDIRECTION * afEMA(i) Then 'Se fue del ema nuevamente.
                            nFlags = nFlags And Not enuFlag.nTouch_ema
                        End If
                    End If

                    ' These tests also run on the entry record. An exit there replaces the entry
                    ' in sign, so only the exit is added for that record.
                    If Test_Flag(nFlags, enuFlag.nIn_trade) Then
                        bExit = False


                        ' Break-even arms once afMins moves beyond the entry close, for example a
                        ' long whose low rises above an entry of 100.
                        If Not (Test_Flag(nFlags, enuFlag.nBreak_even_test)) Then
                            If nDIRECTION * afMins(i) > nDIRECTION * fEntry_price Then
                                nFlags = nFlags Or enuFlag.nBreak_even_test
                            End If
                        End If

                        ' The EMA stop arms only after the price has pierced the EMA again
                        ' (nFirst_test) and then come back to the trade side.
                        If Test_Flag(nFlags, enuFlag.nFirst_test) Then
                            If nDIRECTION * afMins(i) > nDIRECTION * afEMA(i) Then
                                nFlags = nFlags Or enuFlag.nEma_test
                            End If
                        End If

                        If Test_Flag(nFlags, enuFlag.nIn_trade) And Not Test_Flag(nFlags, enuFlag.nTouch_ema) Then
                            If nDIRECTION * afMins(i) < nDIRECTION * afEMA(i) Then 'LA PERFORO PARA NUEVA SALIDA FIRST_TEST.
                                nFlags = nFlags Or enuFlag.nFirst_test
                            End If
                        End If


                        ' The band stop sits on the opposite side of the EMA: with an EMA of 100
                        ' and a band of 3, a long exits when the low drops under 97.
                        If bFir_time Then
                            'Elemento de salida 5.- BANDA PARALELA AL EMA DE LA ENTRADA.
                            fStop_price = afEMA(i) - afBND(i) * nDIRECTION
                            If fStop_price * nDIRECTION > afMins(i) * nDIRECTION Then
                                bExit = True
                            End If
                        End If

                        'Elemento de salida 1.- PRECIO EN EL BE.
                        If bBreak_even Then
                            If Test_Flag(nFlags, enuFlag.nBreak_even_test) Then
                                fStop_price = fEntry_price
                                If fStop_price * nDIRECTION > afMins(i) * nDIRECTION Then
                                    bExit = True
                                End If
                            End If
                        End If

                        'Elemento de salida 2.- PRECIO EN EL EMA 1ER TIRO.
                        If bEma Then
                            If Test_Flag(nFlags, enuFlag.nEma_test) Then
                                fStop_price = afEMA(i)
                                If fStop_price * nDIRECTION > afMins(i) * nDIRECTION Then
                                    bExit = True
                                End If
                            End If
                        End If

                        'Elemento de salida 4.- PRECIO AL PERFORAR EL ULTIMO INSIDE SWING.
                        If bSwing Then
                            If Test_Flag(nFlags, enuFlag.nSwing_test) Then
                                fStop_price = nStop
                                If fStop_price * nDIRECTION > afMins(i) * nDIRECTION Then
                                    bExit = True
                                End If
                            End If
                        End If

                        ' The target is the far band: for a long, a high above EMA + band; for a
                        ' short, -low > -EMA + band, so a low under EMA - band. With an EMA of 100
                        ' and a band of 3, a high of 103.5 exits the long.
                        If bEntry Then
                            If afMaxs(i) * nDIRECTION > afEMA(i) * nDIRECTION + afBND(i) Then
                                bExit = True
                            End If
                        End If

                        ' Only one exit is emitted no matter how many tests fire. Clearing
                        ' nIn_trade and setting nTrade_finished blocks re-entry until the ADX
                        ' resets.
                        If bExit Then
                            sign = ZenveLor.enuSignals.enuSignalsExit

                            nDIRECTION = 0 'nDIR = STOP ES EL KILL TRADE
                            nFlags = nFlags And Not enuFlag.nFirst_test
                            nFlags = nFlags And Not enuFlag.nIn_trade
                            nFlags = nFlags Or enuFlag.nTrade_finished
                        End If

                        ' After an exit, nDIRECTION is 0, so this compares 0 > 0 and changes
                        ' nothing. Otherwise, once afMins clears the entry swing extreme, the
                        ' swing stop replaces the break-even stop.
                        If afMins(i) * nDIRECTION > nStop * nDIRECTION Then
                            nFlags = nFlags Or enuFlag.nSwing_test
                            nFlags = nFlags And Not enuFlag.nBreak_even_test
                        End If

                    End If 'Test flag in_trade

                End If
            End If


            ' At most one signal is added per record: an entry, an exit or none.
            If sign <> ZenveLor.enuSignals.enuSignalsNone Then
                Call oSignals.AddSignal(sign, i)
            End If

            i = i + 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns True when any bit of nVal is set in x; x is passed ByRef but not changed.
    ''' </summary>
    Private Shared Function Test_Flag(ByRef x As enuFlag, ByVal nVal As enuFlag) As Boolean
        Test_Flag = True
        If (x And nVal) = 0 Then
            Test_Flag = False
        End If
    End Function
End Class
