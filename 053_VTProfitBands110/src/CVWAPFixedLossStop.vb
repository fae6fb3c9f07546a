Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Parameters are:
''' 0. indicator periodicity
''' 1. short term EMA
''' 2. long term EMA
''' 3. period, used to calculate the avgerage ratio. (Not used any longer)
''' 4. cushioning factor. round to integer number of ticks beyond the VWAP Band. 
''' - set this number to 2/3 of the ATR to buffer out the oscillator approching the VWAP Band line in whipsaw market
''' <remarks>
'''   Use an VWAP Bands indicator with the same parameters (and timeframe) 
'''   so we can spot the target levels on the chart.
''' </remarks>
''' </summary>
''' <pptype>BCL_FIXEDLOSSSTOP</pptype>
Public Class CVWAPFixedLossStop
    Inherits CStopBase

    Private Const MODULE_NAME As String = "CVWAPFixedLossStop."

    Public Sub New()
        InitializeDescription("VWAP Fixed Loss Stop", "VWAPFixedLoss", "Loss stop a cushion of ATRs beyond the VWAP band the entry came from, fixed at its value on the entry bar.")
        InitializeParameters(7, New String() {"Boundary", "Boundary Periods", "Method", "Deviation Periods", "Cushion (ATRs)", "ATR Periods", "Deviation Factor"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, _
                             New Single() {1, 1, 1, 20, 1, 14, 1})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, False, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(1, New String() {"Stop"})
    End Sub

    ''' <summary>
    ''' Sets a fixed stop at the entry bar from the VWAP bands plus a volatility cushion. It then
    ''' scans from the entry bar to the current exit bar for the first bar that reaches the stop.
    ''' Parameter 4 is the cushion multiplier and parameter 5 the ATR period.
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


        Const sPROC_NAME As String = MODULE_NAME & "CalculateExit"
        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim lStartRec As Integer
            Dim lEndRec As Integer

            ' We need to see if we have to go back to the previous signal so we can get the band for the entry
            Dim afBands(6)() As Single
            Dim afStopBand() As Single = Nothing
            Dim afEntryBand() As Single = Nothing

            ' CalcStop reads the ATR of the bar before entry, so an entry on bar 0 gets no stop.
            If lEntryRec <= 0 Then Exit Sub
            ' An ATR period of zero or less ends the calculation only for the DOLLAR unit. Other
            ' units go on with it.
            If mafParamValue(5) <= 0 Then
                If mnUnit = enuPriceUnit.enuPriceUnitPoints Then Exit Sub
            End If

            Dim anBoundary() As Integer = Nothing

            ' Get the VWAP Extension Band data
            If Not CVWAPBandsIndicator.indVWAPBands(oDP, _
                oIndicators, _
                0, _
                oDP.NumRec, _
                CType(mafParamValue(0) + 1, enuPeriodicity), _
                CInt(mafParamValue(1)), _
                CInt(mafParamValue(2)), _
                CInt(mafParamValue(3)), _
                mafParamValue(6), _
                oDP.ArrDate, _
                oDP.ArrHigh, _
                oDP.ArrLow, _
                oDP.ArrClose, _
                oDP.ArrVolume, _
                afBands(0), _
                afBands(1), _
                afBands(2), _
                afBands(3), _
                afBands(4), _
                afBands(5), _
                afBands(6), _
                anBoundary) Then

                ' Without bands, tExitInfo is left as it was, so no exit is set.
                Exit Sub

            End If

            ' We need to see if we have to go back to the previous signal so we can get the band for the entry
            '   GetVWAPBands will also set the stop to the even before the entry
            If Not GetVWAPBands(bLong, _
                                 lEntryRec, _
                                 oDP, _
                                 afBands, _
                                 afEntryBand, _
                                 afStopBand) Then

                ' If no stop can be found then exit it in the entry bar.
                tExitInfo.nExitBar = lEntryRec
                ' Marked with the same exit signal as a stop hit.
                tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                Exit Sub
            End If

            ' Each time the subroutine is called this for loop will check once again to see if a stop was hit.
            ' It starts from the entry bar.

            ' Use the VWAPBand value in the entry bar to calculate a stop
            GetStop(oDP, bLong, lEntryRec, afStopBand, mafParamValue, tExitInfo.fCurrentLossLevel)
            ' The next level equals the current one, so the level is fixed at entry and never
            ' trails.
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            ' lEndRec is set so that the end of the loop is the current record (tExitInfo.nExitBar).
            ' If tExitInfo.nExitBar is > the last record (NumRec - 1), set lEndRec to the last record;
            '   otherwise the next for loop could go beyond NumRec.
            tExitInfo.bActive = True

            lEndRec = oDP.NumRec - 1
            ' For example, 500 records and an nExitBar of 620 give an lEndRec of 499.
            If (lEndRec > tExitInfo.nExitBar) Then lEndRec = tExitInfo.nExitBar

            Dim HClose As Single()
            Dim LClose As Single()

            ' With bCloseThruStop only the close can reach the stop. Otherwise the bar's low
            ' (long) or high (short) does.
            If bCloseThruStop Then
                HClose = oDP.ArrClose()
                LClose = oDP.ArrClose()
            Else
                HClose = oDP.ArrHigh()
                LClose = oDP.ArrLow()
            End If

            If bLong = True Then

                ' The entry bar itself is tested, so a trade can exit on the bar it entered.
                For lStartRec = lEntryRec To lEndRec

                    ' Touching the level counts as a hit. If no bar reaches it, nExitBar is left
                    ' unchanged.
                    If LClose(lStartRec) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lStartRec
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If

                Next lStartRec

            Else

                For lStartRec = lEntryRec To lEndRec

                    If HClose(lStartRec) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lStartRec
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If

                Next lStartRec

            End If

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Draws each trade's stop as a flat line from entry to exit. It uses the same band choice and
    ''' stop level as CalculateExit.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                             ByVal oSignals As CSignalsBase, _
                             ByVal oIndicators As CIndicatorLibBase, _
                             ByVal oPlot As CSystemPlotBase, _
                             ByVal anLongAdvisor() As Short, _
                             ByVal anShortAdvisor() As Short)


        Const sPROC_NAME As String = MODULE_NAME & "Plot"
        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim afVWAPBands(6)() As Single
            Dim afVWAPStopBand() As Single = Nothing
            Dim afVWAPEntryBand() As Single = Nothing
            Dim anBoundary() As Integer = Nothing
            Dim bLong As Boolean
            Dim bMore As Boolean
            Dim nEntryRec As Integer
            Dim nExitRec As Integer
            Dim nExitFill As Integer
            Dim fEntryValue As Single
            Dim fStopLevel As Single
            Dim nTrade As Integer
            Dim ePeriod As enuPeriodicity = CType(mafParamValue(0) + 1, enuPeriodicity)

            If oDP.NumRec <= 0 Then Exit Sub
            If mafParamValue(5) <= 0 Then
                If mnUnit = enuPriceUnit.enuPriceUnitPoints Then Exit Sub
            End If

            ' Get the VWAP Extension Band data and plot it
            If Not CVWAPBandsIndicator.indVWAPBands(oDP, _
                                                    oIndicators, _
                                                    0, _
                                                    oDP.NumRec, _
                                                    ePeriod, _
                                                    CInt(mafParamValue(1)), _
                                                    CInt(mafParamValue(2)), _
                                                    CInt(mafParamValue(3)), _
                                                    mafParamValue(6), _
                                                    oDP.ArrDate, _
                                                    oDP.ArrHigh, _
                                                    oDP.ArrLow, _
                                                    oDP.ArrClose, _
                                                    oDP.ArrVolume, _
                                                    afVWAPBands(0), _
                                                    afVWAPBands(1), _
                                                    afVWAPBands(2), _
                                                    afVWAPBands(3), _
                                                    afVWAPBands(4), _
                                                    afVWAPBands(5), _
                                                    afVWAPBands(6), _
                                                    anBoundary) Then

                Exit Sub

            End If

            ' Loop through the trades
            bMore = oSignals.GetNextTrade(0, nEntryRec, nExitRec, nTrade, nExitFill, fEntryValue, bLong)
            ' A first trade whose entry is bar 0 is skipped, because CalcStop needs the bar before
            ' entry.
            If bMore And nEntryRec = 0 Then bMore = oSignals.GetNextTrade(nTrade, nEntryRec, nExitRec, nTrade, nExitFill, fEntryValue, bLong)
            While bMore And nEntryRec > 0
                If Not GetVWAPBands(bLong, _
                                     nEntryRec, _
                                     oDP, _
                                     afVWAPBands, _
                                     afVWAPEntryBand, _
                                     afVWAPStopBand) Then

                    ' Each skip must fetch the next trade first, or the same trade would be tested
                    ' again without end.
                    bMore = oSignals.GetNextTrade(nTrade, nEntryRec, nExitRec, nTrade, nExitFill, fEntryValue, bLong)
                    Continue While
                End If

                ' Currently there are not stops for a one day trade.
                If nEntryRec = nExitRec Then

                    ' A trade with entry and exit on the same bar gets no line.
                    bMore = oSignals.GetNextTrade(nTrade, nEntryRec, nExitRec, nTrade, nExitFill, fEntryValue, bLong)
                    Continue While

                End If

                ' Get the stop and plot it
                GetStop(oDP, bLong, nEntryRec, afVWAPStopBand, mafParamValue, fStopLevel)
                oPlot.PlotPriceLine(nEntryRec, _
                                    fStopLevel, _
                                    nExitRec, _
                                    fStopLevel, _
                                    manLineColor(0), _
                                    manLineStyle(0), _
                                    manLineWidth(0))

                bMore = oSignals.GetNextTrade(nTrade, nEntryRec, nExitRec, nTrade, nExitFill, fEntryValue, bLong)

            End While

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Every unit gives the same text.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get

            Const sPROC_NAME As String = MODULE_NAME & "Summary"
            Dim sNativeStackInfo As String = String.Empty

            Try

                Dim sReturn As String
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPip
                        sReturn = "Fixed Loss Stop based on VWAP bands"
                    Case enuPriceUnit.enuPriceUnitPercent : sReturn = "Fixed Loss Stop based on VWAP bands"
                    Case enuPriceUnit.enuPriceUnitPoints : sReturn = "Fixed Loss Stop based on VWAP bands"
                    Case enuPriceUnit.enuPriceUnitPoints : sReturn = "Fixed Loss Stop based on VWAP bands"
                    Case Else : sReturn = "Fixed Loss Stop based on VWAP bands"
                End Select

                Return sReturn

            Catch ex As Exception
                If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                    modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
                End If
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Get the values for the stop.
    ''' </summary>
    Private Sub GetStop(ByVal oDp As CNSDPBase, _
                        ByVal bLong As Boolean, _
                        ByVal nEntryRec As Integer, _
                        ByVal afVWAPBand() As Single, _
                        ByVal afParams() As Single, _
                        ByRef fStopLevel As Single)

        ' The band value at the entry bar sets the stop for the whole trade. Later band values are
        ' not used.
        Dim fVWAPBandLevel As Single = afVWAPBand(nEntryRec)

        ' Calculate the stop, based on the VWAP band and an ATR buffer
        CalcStop(oDp, _
                 bLong, _
                 fVWAPBandLevel, _
                 CInt(afParams(5)), _
                 afParams(4), _
                 nEntryRec, _
                 fStopLevel)

    End Sub

    ''' <summary>
    ''' Calculates the stop based on an VWAP entry, ATR and buffer. The stop is push back to prevent
    ''' whipsaws which frequently occur around the entry.
    ''' </summary>
    Private Sub CalcStop(ByVal oDp As CNSDPBase, _
                         ByVal bLong As Boolean, _
                         ByVal fVWAPBandLevel As Single, _
                         ByVal nATRPeriod As Integer, _
                         ByVal fCushionSize As Single, _
                         ByVal nEntryRec As Integer, _
                         ByRef fStopLevel As Single)

        Dim ATRValue As Single

        ' nEntryRec must be at least 1; both callers ensure this.
        ATRValue = oDp.ATREx(nEntryRec - 1, nATRPeriod)
        Dim fCushionValue As Single

        ' Only a positive value below 1E+38 is used. Zero, negative, NaN or out-of-range values
        ' fall back to 1% of the band, and fCushionSize is then ignored. For example, ATR 2.0 and
        ' cushion 0.67 give 1.34; without an ATR, a band at 150 gives 1.5.
        If (ATRValue > -1.0E+38 And ATRValue < 1.0E+38) And ATRValue > 0 Then
            fCushionValue = ATRValue * fCushionSize
        Else
            fCushionValue = fVWAPBandLevel * 0.01F ' 1% of value
        End If

        ' Long stops go below the band and short stops above it, then RoundLevel rounds to the
        ' tick size. For example, a long with band 150 and cushion 1.34 gives 148.66 before
        ' rounding.
        fStopLevel = RoundLevel(fVWAPBandLevel + CSng(IIf(bLong, -fCushionValue, fCushionValue)), oDp.TickSize)

    End Sub

    ''' <summary>
    ''' Gets 2 VWAP bands, one for the entry and one for the stop
    ''' </summary>
    ''' <param name="bLong">Are we in a long or short trade?</param>
    ''' <param name="nEntryRec">The record number of the entry</param>
    ''' <param name="oDP">The analysis object</param>
    ''' <param name="afBands">the array of VWAPExtension Bands</param>
    ''' <param name="afEntryBand">The band for the entry</param>
    ''' <param name="afStopBand">The band for the stop</param>
    ''' <returns>False if no stop is found</returns>
    ''' <remarks>
    '''   It is possible that the current bar the price did not penetrate far enough to hit the VWAP stop. 
    '''   If the price action in the current bar hasn't hit the band. Then the stop can be virtual one 
    '''   in the direction as it matches up to the reference band.  Otheriwse go back to the previous signal 
    '''   to look for a VWAP entry band. If any VWAP band is hit in those preceding bars, then assign them 
    '''   to fEntryBand and fStopBand.
    '''   If a VWAP band was not hit at all, then extend the last Upper/Lower line up or down.
    ''' </remarks>
    Private Function GetVWAPBands(ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal oDP As CNSDPBase, _
                            ByVal afBands()() As Single, ByRef afEntryBand() As Single, _
                            ByRef afStopBand() As Single) As Boolean

        Dim j As Integer
        Dim fDiff As Single
        Dim i As Integer
        Dim k As Integer
        Dim fDiff2 As Single
        Dim N As Integer

        ' Long: counting up from the lowest line, the first line above the entry bar's low is the
        ' entry band and the line below it is the stop. A low equal to a line does not count.
        If bLong Then

            ' Get the band we busted
            For j = 0 To afBands.Length - 1
                ' Did we breach one of the reference band lines?
                '   If this line is > than the low during the current bar,
                '       then the next highest line has been breached.
                If oDP.Low(nEntryRec) < afBands(j)(nEntryRec) Then
                    ' Make sure that we aren't the first line
                    If j - 1 >= 0 Then
                        ' We aren't, so set the entry line as this one, 
                        ' and the one directly below as the stop
                        afEntryBand = afBands(j)
                        ' Array references are assigned, not copied, so the stop band is the same
                        ' array as afBands(j - 1).
                        afStopBand = afBands(j - 1)
                        Return True
                    Else
                        ' We are the first line. Now we need to fake a 
                        ' band under this one  that is equidistant

                        ' set the entry band as normal
                        afEntryBand = afBands(j)
                        ' The fake band is a new array, so afBands itself is not changed.
                        ReDim afStopBand(afBands(j).Length - 1)

                        ' Get the difference between line [i] and [i+1]
                        ' This sets the distance of our 'fake below'
                        fDiff = afBands(j + 1)(nEntryRec) - afBands(j)(nEntryRec)

                        ' This creates the entire fake line.
                        For i = 0 To afStopBand.Length - 1
                            afStopBand(i) = afEntryBand(i) - fDiff
                        Next

                        Return True
                    End If
                End If
            Next

        Else

            ' Get the band we busted
            For k = afBands.Length - 1 To 0 Step -1
                ' Did we breach one of the reference band lines?
                '   If this line is < than the high during the current bar,
                '       then the next lowest line has been breached.
                If oDP.High(nEntryRec) > afBands(k)(nEntryRec) Then
                    ' Make sure that we aren't the last line
                    If k + 1 < afBands.Length Then
                        ' We aren't, so set the entry line as this one, and the one directly up as the
                        ' stop
                        afEntryBand = afBands(k)
                        ' Short mirrors long: counting down from the highest line, the first line
                        ' below the entry bar's high is the entry band and the line above it is
                        ' the stop. This is again a shared reference.
                        afStopBand = afBands(k + 1)
                        Return True
                    Else
                        ' We are the last line, so fake one up

                        ' Set the entry band as normal
                        afEntryBand = afBands(k)
                        ReDim afStopBand(afBands(k).Length - 1)

                        ' Get the difference between line [i] and [i-1]
                        ' This sets the distance of our 'fake above'
                        fDiff2 = afBands(k)(nEntryRec) - afBands(k - 1)(nEntryRec)

                        ' See comment in similar part above
                        For N = 0 To afStopBand.Length - 1
                            afStopBand(N) = afEntryBand(N) + fDiff2
                        Next

                        Return True
                    End If
                End If
            Next

        End If

        ' No band hit
        ' No band line was found at the entry bar, so return false
        ' whatever bands the caller passed in, since no stop can
        ' be based on this entry bar.
        Return False

    End Function


End Class
