' Holds the ratio and pair-trading maths for spread symbols, the settings load that feeds it, and
' the notification handlers that let a group or pair-trader CRTData rebuild its composite data
' from child feeds and relay events onward. DetrendOrDynamicCalculation is the entry point for
' ratio series: it gathers close prices, scales futures through CalculateFuturePrices, averages
' ratios with AverageHistoricalRatio and optionally hands the result to DetrendCalculatedRatio.
' LoadRatioSettings fills mtRatioSettings once per instance unless forced. The IOTDataNotify
' members react to children in mcolRTData, update the per-periodicity slots in maryPCS, and
' forward events to every listener in mcolNotify while holding a lock on that collection.
#Region "Name Spaces"
Imports System.Windows.Forms

Imports dao
Imports ZenveLor
Imports VelnoMex
Imports QuariVex
Imports VTGateway110
Imports VTStrategyRunnerAPI110

#End Region

Partial Public Class CRTData : Implements IOTRTData : Implements IOTDataNotify

#Region "Public Shared - Utlity Functions"
    ''' <summary>
    ''' Rebuilds oDp in place so every date from TradePeriodPC.NextTradeDate between dStartDate and
    ''' dEndDate has a bar. Matching input dates copy the full bar. Dates missing from the input
    ''' become flat bars at the previous close, with zero volume and open interest. For example,
    ''' input Mon and Wed walked over Mon, Tue and Wed gives Mon (copied), Tue (flat at Mon's close)
    ''' and Wed (copied). The walk stops at dEndDate or when all input records are used.
    ''' </summary>
    Public Shared Sub MakeNoGapDPs(ByRef oDp As VTVotingEngine110.CDP, ByVal nNumRec As Integer, ByVal dStartDate As DateTime, ByVal dEndDate As DateTime)

        Dim sNativeInfo As String = String.Empty

        ' Any exception passing FilterNativeException is logged and swallowed, so oDp is left
        ' unchanged if the rebuild fails partway.
        Try

            'Purpose: Takes an input dp and it start and end dates. Creates new dates the hit all dates
            '         between the start and end dates. Containing the input dp's close price. If not in the input
            '         dp then a repeat of the previous day's close price is used for each of the other data elements.
            '         This was specifically designed for daily dps.  Tick based will be ignored

            Dim sng1() As Single
            Dim sng2() As Single
            Dim sng3() As Single
            Dim sng4() As Single
            Dim oDates() As Date
            Dim vl1() As Single
            Dim vl2() As Single
            Dim nTBO() As Integer
            Dim dWalkDate As DateTime
            Dim nWalkCount As Integer
            Dim nInCount As Integer

            ' Capacity starts at nNumRec plus 50 slots for filled-in dates and grows as more
            ' dates are walked.
            ReDim sng1(nNumRec - 1 + 50)
            ReDim sng2(nNumRec - 1 + 50)
            ReDim sng3(nNumRec - 1 + 50)
            ReDim sng4(nNumRec - 1 + 50)
            ReDim oDates(nNumRec - 1 + 50)
            ReDim vl1(nNumRec - 1 + 50)
            ReDim nTBO(nNumRec - 1 + 50)
            ReDim vl2(nNumRec - 1 + 50)
            ' nWalkCount indexes the output slots and nInCount the input records. The input index
            ' only advances when a record is consumed, so one input can be compared against
            ' several walk dates.
            dWalkDate = dStartDate
            Do Until dWalkDate > dEndDate
                If nInCount >= oDp.NumRec Then Exit Do
                ' When the walk outruns capacity, every array grows together to upper bound
                ' nWalkCount*2, roughly doubling. All eight arrays must stay the same length for
                ' SetPriceArr.
                If nWalkCount > UBound(sng1) Then
                    ReDim Preserve sng1(nWalkCount * 2)
                    ReDim Preserve sng2(nWalkCount * 2)
                    ReDim Preserve sng3(nWalkCount * 2)
                    ReDim Preserve sng4(nWalkCount * 2)
                    ReDim Preserve oDates(nWalkCount * 2)
                    ReDim Preserve vl1(nWalkCount * 2)
                    ReDim Preserve vl2(nWalkCount * 2)
                    ReDim Preserve nTBO(nWalkCount * 2)
                End If
                oDates(nWalkCount) = dWalkDate
                ' Close is filled from the current input record before branching. The later-input
                ' branch overwrites it with the previous close, except in slot 0.
                sng1(nWalkCount) = oDp.Close(nInCount)
                ' The input record is earlier than the walk date, meaning it was not on the walked
                ' calendar. Its close becomes a flat bar at this walk date and the record is
                ' consumed, so it is not lost.
                If oDp.Date(nInCount) < dWalkDate Then
                    sng3(nWalkCount) = sng1(nWalkCount)
                    sng2(nWalkCount) = sng1(nWalkCount)
                    sng4(nWalkCount) = sng1(nWalkCount)
                    vl1(nWalkCount) = 0.0
                    vl2(nWalkCount) = 0.0
                    nTBO(nWalkCount) = oDp.TradePeriodPC.ConvertDateToTBO(dWalkDate)
                    nInCount += 1
                ElseIf oDp.Date(nInCount) > dWalkDate Then
                    If nWalkCount > 0 Then
                        sng1(nWalkCount) = sng1(nWalkCount - 1)

                        sng3(nWalkCount) = sng1(nWalkCount)
                        sng2(nWalkCount) = sng1(nWalkCount)
                        sng4(nWalkCount) = sng1(nWalkCount)
                        vl1(nWalkCount) = 0.0
                        vl2(nWalkCount) = 0.0
                        nTBO(nWalkCount) = oDp.TradePeriodPC.ConvertDateToTBO(dWalkDate)
                    End If
                ElseIf oDp.Date(nInCount) = dWalkDate Then
                    sng3(nWalkCount) = oDp.Open(nInCount)
                    sng2(nWalkCount) = oDp.High(nInCount)
                    sng4(nWalkCount) = oDp.Low(nInCount)
                    vl1(nWalkCount) = oDp.Volume(nInCount)
                    vl2(nWalkCount) = oDp.OpenInt(nInCount)
                    nTBO(nWalkCount) = oDp.TBO(nInCount)
                    nInCount += 1
                End If
                dWalkDate = oDp.TradePeriodPC.NextTradeDate(dWalkDate)
                nWalkCount += 1
            Loop

            ' Arrays are trimmed to the slots actually walked. With no slots walked, nWalkCount -
            ' 1 is -1 and the arrays become empty.
            ReDim Preserve sng3(nWalkCount - 1)
            ReDim Preserve sng1(nWalkCount - 1)
            ReDim Preserve sng2(nWalkCount - 1)
            ReDim Preserve sng4(nWalkCount - 1)
            ReDim Preserve vl1(nWalkCount - 1)
            ReDim Preserve vl2(nWalkCount - 1)
            ReDim Preserve oDates(nWalkCount - 1)
            ReDim Preserve nTBO(nWalkCount - 1)
            ' Arguments go in open, high, low, close, volume, dates, open interest order, matching
            ' what each array was filled with above.
            oDp.SetPriceArr(nWalkCount, sng3, sng2, sng4, sng1, vl1, oDates, vl2)
            oDp.SetArrTBO(nTBO)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for the group symbol type. On a filtered exception it returns the default
    ''' False.
    ''' </summary>
    Public Shared Function IsGroupSymbolType(ByVal nSymbolType As enuSymbolType) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            If nSymbolType = enuSymbolType.enuSymbolTypeGroup Or nSymbolType = enuSymbolType.enuSymbolTypeGroup Then Return True Else Return False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Lists the chart fields treated as bar statistics (aggregates and open-interest measures).
    ''' Every other field returns False.
    ''' </summary>
    Public Shared Function IsBarStatistic(ByVal nStatistic As enuChartField) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            If nStatistic = enuChartField.Average Or _
                nStatistic = enuChartField.Median Or _
                nStatistic = enuChartField.Lowest Or _
                nStatistic = enuChartField.Highest Or _
                nStatistic = enuChartField.Total Or _
                nStatistic = enuChartField.PctOpenInt Or _
                nStatistic = enuChartField.AveOpenInt Or _
                nStatistic = enuChartField.TotalOpenInt Then Return True Else Return False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads this spread's ratio and detrend settings from the Spreads table into mtRatioSettings.
    ''' Once loaded, later calls return at once unless bForceLoad is True.
    ''' </summary>
    Public Sub LoadRatioSettings(ByVal bForceLoad As Boolean)

        Dim sNativeInfo As String = String.Empty
        Dim oRec As Recordset
        Dim oQdf As QueryDef
        Dim sSql As String

        Try

            ' Without a profile database there is nowhere to read from, and SettingsLoaded stays
            ' False.
            If goGlobals.gdbProfile Is Nothing Then Exit Sub

            If Me.mtRatioSettings.SettingsLoaded = True Then
                If bForceLoad = False Then Exit Sub
            End If

            ' Only stock spread symbols carry per-symbol ratio settings. Every other type returns
            ' without touching mtRatioSettings.
            If Not (Me.mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread) And Not Me.mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then
                    Exit Sub
            End If
            
            'Symbol, type
            sSql = "PARAMETERS pSymbol Text(255); SELECT UseDetrend, DetrendPeriod, RatioMethod, RatioLookbackPeriod, RefSymbol,  RatioType, RatioDate, wt1, wt2, Sym1 FROM Spreads WHERE Symbol = pSymbol AND CreatedBy =1"
            ' The symbol is passed as a query parameter rather than concatenated into the SQL
            ' text.
            oQdf = goGlobals.gdbProfile.CreateQueryDef("", sSql)
            oQdf.Parameters("pSymbol").Value = msSymbol
            oRec = oQdf.OpenRecordset(RecordsetTypeEnum.dbOpenSnapshot)

            ' With no row for this symbol, SettingsLoaded stays False, so the next call queries
            ' again. oRec is set to Nothing so the Finally block does not close it a second time.
            If oRec.EOF Then
                oRec.Close()       'Will use the firm wide defaults set in the spreads manager
                oRec = Nothing
                Exit Sub
            End If


            If oRec.EOF Then
                oRec.Close()

                'Hard code the defaults - I hope this never runs
                    mtRatioSettings.sBetaRefSymbol = (goProfileIni.LoadData("PairTraderModule", "BetaRefSymbol", "$SPX"))
                    mtRatioSettings.DetrendPeriod = (goProfileIni.LoadData("PairTraderModule", "DetrendPeriod", 10))
                    mtRatioSettings.RatioMethod = (goProfileIni.LoadData("PairTraderModule", "RatioMethod", CInt(enuSymPairRatioMethod.PriceRatio)))
                    mtRatioSettings.RatioLookbackPeriod = (goProfileIni.LoadData("PairTraderModule", "SpreadRatioPeriod", 90))
                    mtRatioSettings.UseDetrend = (goProfileIni.LoadData("PairTraderModule", "UseDetrend", True))

            Else
                ' Field indices follow the SELECT column order. Reordering or adding columns in
                ' the SQL requires the same change here.
                mtRatioSettings.UseDetrend = CBool(oRec.Fields(0).Value)
                mtRatioSettings.DetrendPeriod = CInt(oRec.Fields(1).Value)
                mtRatioSettings.RatioMethod = CType(oRec.Fields(2).Value, enuSymPairRatioMethod)
                mtRatioSettings.RatioLookbackPeriod = (CInt(oRec.Fields(3).Value))
                mtRatioSettings.sBetaRefSymbol = CStr(oRec.Fields(4).Value)
                ' A null RatioType is read as 0 through ScreenForNull.
                mtRatioSettings.RatioType = CInt(ScreenForNull(oRec.Fields(5).Value, 0))
                ' The stored date only matters for the FloatDate ratio type. Other types get
                ' DateTime.MinValue as a marker.
                If mtRatioSettings.RatioType = enuPairRatioDateType.FloatDate Then
                    mtRatioSettings.RatioDate = CDate(oRec.Fields(6).Value)
                Else
                    mtRatioSettings.RatioDate = System.DateTime.MinValue
                End If

                mtRatioSettings.fWt1 = CSng(oRec.Fields(7).Value)
                mtRatioSettings.fWt2 = CSng(oRec.Fields(8).Value)
                mtRatioSettings.sSym1 = CStr(oRec.Fields(9).Value)

            End If

            ' Marked loaded only after every field is read, so an exception while reading leaves
            ' the settings eligible for reload.
            mtRatioSettings.SettingsLoaded = True
            oRec.Close()
            oRec = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        Finally
            ' Closes whatever the Try left open, including after an exception. The normal path has
            ' already closed oRec and set it to Nothing.
            If oRec IsNot Nothing Then oRec.Close()
            If oQdf IsNot Nothing Then oQdf.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Fills afAvg with a rolling mean of afData1(a)/afData2(a) over nPeriod entries. Before the
    ''' window fills, it averages all entries so far. With nPeriod 3 and ratios 2, 4, 6, 8, the
    ''' result is 2, 3, 4, 6. An index where afData2 is zero is skipped: its afAvg slot stays 0 and
    ''' its ratio never enters the total.
    ''' </summary>
    Public Shared Sub AverageHistoricalRatio(ByVal afData1() As Single, ByVal afData2() As Single, ByVal nPeriod As Integer, ByRef afAvg() As Single)

        Dim sNativeInfo As String = String.Empty
        Dim a As Integer
        Dim sTotal As Single
        Dim nLimit As Integer

        Try
            ReDim afAvg(afData1.Length - 1)
            nLimit = nPeriod - 1
            For a = 0 To afData1.Length - 1
                ' The divide is guarded here. The later subtraction uses the same test, so a ratio
                ' never added is never removed.
                If afData2(a) <> 0 Then
                    'first get Cumilitive sum of the sum Pct1/Pct2 ratios
                    sTotal += afData1(a) / afData2(a)
                    ' The divisor is a + 1 while fewer than nPeriod entries exist, for example
                    ' (2+4)/2 = 3 at index 1.
                    If a < nLimit Then
                        'if we havent reached the lookback period yet just get the avg
                        'of what every data we have so far
                        afAvg(a) = sTotal / (a + 1)
                    Else
                        'once we reach the lookback period start averaging
                        'Cumilitive given the lookback period
                        afAvg(a) = sTotal / nPeriod
                        'now decrease the Cumilitive total by subracting the
                        'oldest Pct1/pct2 ratio from the total
                        If afData2(a - nLimit) <> 0 Then sTotal -= (afData1(a - nLimit) / afData2(a - nLimit))
                    End If
                End If
            Next a
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Produces the per-bar ratio between two legs in afRatio. The method can be price ratio, beta
    ''' ratio or a constant 1.0 for Division. The ratio is either dynamic (rolling) or fixed at
    ''' fRatio. When bDetrend is set, the second leg scaled by the ratio is passed to
    ''' DetrendCalculatedRatio, which replaces afRatio.
    ''' </summary>
    Public Shared Sub DetrendOrDynamicCalculation(ByVal oDp1 As VTVotingEngine110.CDP, ByVal oDp2 As VTVotingEngine110.CDP, ByVal oDpRef As VTVotingEngine110.CDP, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nSPreadRatioPeriod As Integer, ByVal nDetrendPeriod As Integer, ByVal nRatioMethod As enuSymPairRatioMethod, ByVal nRatioType As enuPairRatioDateType, ByVal fRatio As Single, ByVal bDetrend As Boolean, ByRef afRatio() As Single)

        Dim sNativeInfo As String = String.Empty
        Dim sngTmpRatio() As Single
        Dim a As Integer
        Dim sngB1() As Single
        Dim sngB2() As Single
        Dim sngRatio() As Single
        Dim sngCp1() As Single
        Dim sngCp2() As Single
        Dim sngCpRef() As Single
        Dim nSize As Integer

        Try

            sngTmpRatio = Nothing
            ' DateTime.MinValue means use the whole series. Otherwise both legs are cut to the
            ' date range. For a ranged beta calculation, the reference series is fetched later,
            ' inside the beta branch.
            If dStartDate = System.DateTime.MinValue Then
                sngCp1 = oDp1.ArrClose
                sngCp2 = oDp2.ArrClose
                If nRatioMethod = enuSymPairRatioMethod.BetaRatio Then
                    sngCpRef = oDpRef.ArrClose
                End If
            Else
                Call CUtility.GetDataSetByDateRange(oDp1, dStartDate, dEndDate, sngCp1)
                Call CUtility.GetDataSetByDateRange(oDp2, dStartDate, dEndDate, sngCp2)
            End If

            ' Futures closes are multiplied by their price factor so both legs are compared in the
            ' same monetary terms.
            If oDp1.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sngCp1 = CalculateFuturePrices(sngCp1, oDp1.ProfitData.PriceFactor)
            If oDp2.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sngCp2 = CalculateFuturePrices(sngCp2, oDp2.ProfitData.PriceFactor)

            nSize = sngCp1.Length

            ' Division needs no ratio, so every bar gets 1.0 and no detrend runs.
            If nRatioMethod = enuSymPairRatioMethod.Division Then
                ReDim afRatio(0 To nSize - 1)
                For a = 0 To afRatio.Length - 1
                    afRatio(a) = 1.0
                Next a
                Exit Sub
            Else
                ' The detrend period is capped at the series length so the beta and regression
                ' calls never ask for more bars than exist.
                If nDetrendPeriod > nSize Then nDetrendPeriod = nSize
            End If
            ReDim sngRatio(0 To nSize - 1)
            Select Case nRatioMethod
            Case enuSymPairRatioMethod.PriceRatio
                If nRatioType = enuPairRatioDateType.Dynamic Then
                    ' Dynamic price ratio: a rolling average of close1/close2 over
                    ' nSPreadRatioPeriod.
                    Call AverageHistoricalRatio(sngCp1, sngCp2, nSPreadRatioPeriod, sngTmpRatio)
                    If bDetrend = False Then
                        afRatio = sngTmpRatio
                        Exit Sub
                    Else
                        For a = 0 To nSize - 1
                            ' Scaling leg 2 by the ratio puts it on leg 1's price level. The
                            ' detrend step then works on the gap between the legs.
                            sngRatio(a) = sngCp2(a) * sngTmpRatio(a)
                        Next a
                    End If
                Else
                    'fixed
                    If Not bDetrend Then
                        Exit Sub
                    End If
                    For a = 0 To nSize - 1
                        sngRatio(a) = sngCp2(a) * fRatio
                    Next a
                End If
            Case enuSymPairRatioMethod.BetaRatio
                If nRatioType = enuPairRatioDateType.Dynamic Then
                    ' A caller-supplied afRatio is treated as an already-computed beta ratio for
                    ' this range, which skips the beta work.
                    If afRatio Is Nothing Then
                        If dStartDate <> System.DateTime.MinValue Then
                            'calculate over a date range
                            Call CUtility.GetDataSetByDateRange(oDpRef, dStartDate, dEndDate, sngCpRef)
                        End If
                        ' Each leg's beta against the reference over nDetrendPeriod is multiplied
                        ' by that leg's price. AverageHistoricalRatio then averages the
                        ' beta-weighted ratio of the two legs.
                        Call goIndiLib.indBeta(0, nSize, nDetrendPeriod, sngCp1, sngCpRef, sngB1)
                        Call goIndiLib.indBeta(0, nSize, nDetrendPeriod, sngCp2, sngCpRef, sngB2)
                        For a = 0 To nSize - 1
                            sngB1(a) = sngB1(a) * sngCp1(a)
                            sngB2(a) = sngB2(a) * sngCp2(a)
                        Next a
                        Call AverageHistoricalRatio(sngB1, sngB2, nSPreadRatioPeriod, sngTmpRatio)
                        If bDetrend = False Then
                            afRatio = sngTmpRatio
                            Exit Sub
                        End If
                    Else
                        'ratio for the date range has already been calculated
                        sngTmpRatio = afRatio
                    End If

                    For a = 0 To nSize - 1
                        sngRatio(a) = sngCp2(a) * sngTmpRatio(a)
                    Next a
                Else
                    If bDetrend = False Then
                        Exit Sub
                    End If
                    For a = 0 To nSize - 1
                        sngRatio(a) = sngCp2(a) * fRatio
                    Next a
                End If
            End Select
            ' Runs only when a scaled leg-2 series was built above. DetrendCalculatedRatio resizes
            ' afRatio and overwrites it.
            If bDetrend Then Call DetrendCalculatedRatio(sngCp1, sngCp2, sngRatio, Nothing, Nothing, nDetrendPeriod, nRatioMethod, afRatio)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub


#Region "Pair Trading Functions"
    ''' <summary>
    ''' Turns a scaled second leg into a detrended ratio. It takes the residual leg1 - ratioData,
    ''' fits a linear regression curve to it over nDetrendPeriod, and returns (leg1 - (residual -
    ''' curve)) / leg2, which works out to (ratioData + curve) / leg2. For example, leg1 110,
    ''' ratioData 100, curve 8 and leg2 50 give a residual of 10, then 110 - 2 = 108, and 108/50 =
    ''' 2.16.
    ''' </summary>
    Private Shared Sub DetrendCalculatedRatio(ByVal afData1() As Single, ByVal afData2() As Single, ByVal afRatioData() As Single, ByVal afB1() As Single, ByVal afB2() As Single, ByVal nDetrendPeriod As Integer, ByVal nRatioType As enuSymPairRatioMethod, ByRef afRatio() As Single)

        Dim lCalcOffset As Integer
        Dim a As Integer
        Dim sngCurve() As Single
        Dim sngData1() As Single

        ReDim sngData1(0 To afData1.Length - 1)
        ' afRatio is reallocated before any work, so an early exit still returns a zero-filled
        ' array of the full length.
        ReDim afRatio(afData1.Length - 1)
        'get the linear regression curve for the detrend peirod
        'if we have a dynamic ratio, the first "nDetrend" datapoints is bogus because the 
        'beta calculation takes nDetrend periods to start to stabilize so the data wont be ready -
        'this is configured through the spreads manager - when dynamid ratio type and the detrend period is changed
        'the Spread lookback period is reset to the nDetrendPeriod
        If nRatioType = enuSymPairRatioMethod.BetaRatio Or nRatioType = enuSymPairRatioMethod.SDRRatio Then
            lCalcOffset = nDetrendPeriod
        Else
            lCalcOffset = 0
        End If

        For a = lCalcOffset To afData1.Length - 1
            sngData1(a) = afData1(a) - afRatioData(a)
        Next a
        ' If the regression library reports failure, afRatio stays all zeros.
        If Not goIndiLib.indLinearRegressionCurve(0, afData1.Length, sngData1, nDetrendPeriod, sngCurve) Then Exit Sub
        For a = lCalcOffset To sngCurve.Length - 1
            ' The division by afData2 has no zero guard here.
            afRatio(a) = ((afData1(a) - (sngData1(a) - sngCurve(a))) / afData2(a))
        Next a
    End Sub
#End Region

#Region "Public Shared - Utility Functions"
    ''' <summary>
    ''' Chooses close, high, low or open from oDp by nPriceType and multiplies it by the symbol's
    ''' price factor. An empty DP returns Nothing. A price type outside the four listed leaves the
    ''' source array as Nothing.
    ''' </summary>
    Public Shared Function CalculateFuturePrices(ByVal oDp As VTVotingEngine110.CDP, ByVal nPriceType As enuPrice) As Single()

        Dim sNativeInfo As String = String.Empty

        Try

            Dim sngCp() As Single
            Dim sngFutures(oDp.NumRec - 1) As Single
            Dim dPfactor As Double = 0

            sngCp = Nothing
            If oDp Is Nothing OrElse oDp.NumRec = 0 Then Return Nothing
            dPfactor = oDp.ProfitData.PriceFactor
            Select Case nPriceType
            Case enuPrice.enuClose
                sngCp = oDp.ArrClose
            Case enuPrice.enuHigh
                sngCp = oDp.ArrHigh
            Case enuPrice.enuLow
                sngCp = oDp.ArrLow
            Case enuPrice.enuOpen
                sngCp = oDp.ArrOpen
            End Select
            sngFutures = CalculateFuturePrices(sngCp, dPfactor)
            Return sngFutures
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns a new array where each price is multiplied by fPfactor and narrowed to Single. For
    ''' example, factor 0.01 on 1250 gives 12.5. The input array is not modified.
    ''' </summary>
    Public Shared Function CalculateFuturePrices(ByVal afPrices() As Single, ByVal fPfactor As Double) As Single()

        Dim sNativeInfo As String = String.Empty
        Dim a As Integer
        Dim sngFutures() As Single

        Try

            ReDim sngFutures(afPrices.Length - 1)
            For a = 0 To afPrices.Length - 1
                sngFutures(a) = CSng(fPfactor * afPrices(a))
            Next a
            Return sngFutures
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Function
#End Region

#Region "IOTDataNotify Interface"

    ''' <summary>
    ''' Listeners see this instance identified by its symbol.
    ''' </summary>
    Private ReadOnly Property IOTDataNotify_Name() As String Implements IOTDataNotify.Name
        Get
            IOTDataNotify_Name = "CRTData: " & Me.msSymbol
        End Get
    End Property

    Private ReadOnly Property IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            ' Identifies this listener as a data object rather than a chart.
            IsChart = False
        End Get
    End Property

    ''' <summary>
    ''' Only group and pair-trader instances act on child ticks, and only on the final tick of a
    ''' trade. The composite's last bar is updated first, then each listener is notified with Me as
    ''' the source.
    ''' </summary>
    Private Sub NotifyTick(ByVal oData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick

        Dim oNotify As IOTDataNotify
        If Not Me.mnSymbolType = enuSymbolType.enuSymbolTypeGroup AndAlso Not mbPairTrader Then Exit Sub
        If Not bTrade Or Not bLastTick Then Exit Sub
        CompositeUpdateLastBar()

        ' The lock stops listeners being added or removed while the loop walks the collection.
        SyncLock mcolNotify
            For Each oNotify In mcolNotify
                If Not oNotify Is Nothing Then
                    oNotify.NotifyTick(Me, bTrade, bLastTick)
                End If
            Next oNotify
        End SyncLock

    End Sub

    ''' <summary>
    ''' Rebuilds the composite from the child's recent bars. Nothing happens until every child in
    ''' mcolRTData has its initial data for this periodicity and compression, so a partial set of
    ''' children never produces a composite.
    ''' </summary>
    Private Sub NotifyBars(ByVal oData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars

        Dim nPC As Integer
        Dim dStartDate As Date
        Dim oDp As IOTDP
        Dim nChildCount As Integer
        Dim oRtChild As CRTData

        If Not Me.mnSymbolType = enuSymbolType.enuSymbolTypeGroup AndAlso Not mbPairTrader Then Exit Sub

        nChildCount = mcolRTData.Count
        If nChildCount <= 0 Then Exit Sub

        For Each oRtChild In mcolRTData.Values
            If Not oRtChild.InitialDataLoadedPC(nPeriodicity, nCompression) Then Exit Sub
        Next oRtChild

        'get the id for the child pc
        nPC = PCRecord(nPeriodicity, nCompression)
        ' An uncalculated period with no records means the composite slot has nothing to merge
        ' into yet.
        If Not maryPCS(nPC).oDP.Period.Calculated Then
            If maryPCS(nPC).oDP.NumRec = 0 Then Exit Sub
        End If

        oDp = oData.DP(nPeriodicity, nCompression)
        If oDp.NumRec = 0 Then Exit Sub
        ' The start date is nNumBars back from the child's last bar. With 10 records and 3 new
        ' bars, that is index 6. If that index is negative, it uses NumRec - nNumBars instead,
        ' which is index 0 when nNumBars equals NumRec.
        If oDp.NumRec - 1 - nNumBars >= 0 Then
            dStartDate = oDp.Date(oDp.NumRec - 1 - nNumBars)
        Else
            dStartDate = oDp.Date(oDp.NumRec - nNumBars)
        End If
        ' Averaging runs from the start date, then listeners are told the historical data for this
        ' slot changed.
        CompositeAverageDPs(nPC, dStartDate, oDp.Symbol)
        Call NotifyForHistoricalUpdates(nPC, True)

    End Sub

    ''' <summary>
    ''' Reacts to a child's data change, then always relays the same message to this instance's
    ''' listeners with Me as the source.
    ''' </summary>
    Private Sub NotifyChange(ByVal oData As ZenveLor.IOTRTData, ByVal nMessage As ZenveLor.enuDataChangedType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange

        Dim nPC As Integer
        Dim oNotify As IOTDataNotify

        If Not Me.mnSymbolType = enuSymbolType.enuSymbolTypeGroup AndAlso Not mbPairTrader Then Exit Sub

        Select Case nMessage
        ' A rename invalidates every periodicity slot. Each gets a fresh DP flagged pending and
        ' outdated, so data is reloaded rather than merged into stale bars.
        Case enuDataChangedType.SymbolRenamed
            For nPC = 0 To mnPCCount - 1
                With maryPCS(nPC)
                    .oDP = New VTVotingEngine110.CDP
                    .DataLoadIsPending = True
                    .InitialDataLoaded = False
                    .DataOutdated = True
                    InitializeDP(.oDP, .oPeriod)
                End With
            Next nPC
        ' NewBar changes nothing here but is still relayed below.
        Case enuDataChangedType.NewBar
        Case enuDataChangedType.NewLastBar
            ' The composite DP is rebuilt only after the sending child has finished its initial
            ' load for this periodicity.
            If oData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                Call CompositeCreateDP(nPeriodicity, nCompression)
            End If
        Case enuDataChangedType.LastBarUpdate
            If oData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                Call CompositeCreateDP(nPeriodicity, nCompression)
            End If
        End Select

        SyncLock mcolNotify
            For Each oNotify In mcolNotify
                If Not oNotify Is Nothing Then
                    oNotify.NotifyChange(Me, nMessage, nPeriodicity, nCompression)
                End If
            Next oNotify
        End SyncLock

    End Sub
#End Region

    ''' <summary>
    ''' Data may be requested only for time-based periodicities and ticks.
    ''' </summary>
    Private Shared Function AllowRequestData(ByVal nPeriodicity As enuPeriodicity) As Boolean

        If Not CPeriod.IsTimeBased(nPeriodicity) AndAlso Not nPeriodicity = enuPeriodicity.enuPeriodTicks Then Return False Else Return True

    End Function

    ''' <summary>
    ''' Reports history as available for every periodicity.
    ''' </summary>
    Private Shared Function HaveHistory(ByVal nPeriodicity As enuPeriodicity) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Fills this option symbol's real-time fields from its underlying's optionable data. Data
    ''' updated within the last 5 seconds is applied directly. Older data triggers an asynchronous
    ''' refresh that finishes in UpdateOptionableComplete.
    ''' </summary>
    Public Sub SetOptionRTFields()

        Dim sNativeInfo As String = String.Empty
        Dim oOptionable As IOptionable
        Dim sParsedSymbol As String
        Dim bIsOption As Boolean
        Dim dtExpiry As Date
        Dim fStrikePrice As Single

        Try
            ' Repeat calls are skipped once the chain has been updated and a handle exists. With a
            ' zero handle the method runs again.
            If mbOptionChainUpdated AndAlso mnHandle <> 0 Then Exit Sub
            mbOptionChainUpdated = True
            ' Symbols that do not parse as options stop here. The flag is already set, so later
            ' calls with a non-zero handle also stop early.
            If Not ParseOptionSymbol(msSymbol, bIsOption, sParsedSymbol, dtExpiry, fStrikePrice) Then Exit Sub
            oOptionable = goOptionsDataManager.LoadOptionable(sParsedSymbol, msCountry, msExchange, enuSymbolType.enuSymbolTypeOptionableEquity)
            If oOptionable Is Nothing Then Exit Sub
            ' dtExpiry is reused to hold the current time, so the parsed expiry is not used after
            ' this point.
            dtExpiry = System.DateTime.Now
            If dtExpiry.Subtract(oOptionable.LastUpdated).TotalSeconds < 5 Then
                SetRTFieldsFromOptionable(oOptionable)
            Else
                Call goOptionsDataManager.BeginUpdateOptionable(sParsedSymbol, msCountry, msExchange, enuSymbolType.enuSymbolTypeOptionableEquity, True, False, Nothing, AddressOf UpdateOptionableComplete)
            End If
            ' Each successful LoadOptionable is paired with UnloadOptionable, on both the direct
            ' path and the asynchronous path.
            goOptionsDataManager.UnloadOptionable(oOptionable)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Callback for the asynchronous refresh. It completes the update, reloads the optionable by
    ''' reparsing the symbol, applies its fields and unloads it again. It has no exception handler
    ''' of its own.
    ''' </summary>
    Private Sub UpdateOptionableComplete(ByVal oResult As CUpdateOptionableAsyncResult)

        Dim bIsOption As Boolean
        Dim sParsedSymbol As String
        Dim dtExpiry As Date
        Dim fStrikePrice As Single
        Dim oOptionable As IOptionable

        ' EndUpdateOptionable is called before reloading, so the reload reads the refreshed data.
        Call goOptionsDataManager.EndUpdateOptionable(oResult)
        If Not ParseOptionSymbol(msSymbol, bIsOption, sParsedSymbol, dtExpiry, fStrikePrice) Then Exit Sub
        oOptionable = goOptionsDataManager.LoadOptionable(sParsedSymbol, msCountry, msExchange, enuSymbolType.enuSymbolTypeOptionableEquity)
        If oOptionable Is Nothing Then Exit Sub
        SetRTFieldsFromOptionable(oOptionable)
        goOptionsDataManager.UnloadOptionable(oOptionable)
    End Sub

End Class
