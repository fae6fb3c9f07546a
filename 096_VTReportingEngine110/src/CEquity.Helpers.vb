' Turns per-method equity statistics into report rows, builds lookup keys, locates dates in sorted
' date arrays, and loads and caches data providers under memory pressure. FormList lays every
' statistics object out as a SortedList keyed by fixed row ids and fills one shared table of row
' names and formats. AddToRow then copies one id from all the lists into a DataRow. GetDP keeps
' loaded providers in a caller-supplied collection and asks RunningLowOnMemory whether to cache
' each new one; once that check reports low memory it keeps reporting it. FindDate and
' RunningLowOnMemory keep Static counters, so their results depend on earlier calls on the same
' instance.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data.SqlClient

Imports ZenveLor
Imports VTDataStoreAPI110.modDataStoreAPI
Imports VTDataStoreAPI110.modStoredProcs
Imports VelnoMex.modUtilityMain


Partial Public Class CEquity

#Region "Implements"
    Implements IDisposable

#End Region

#Region "Constants"

#End Region


#Region "Variables"

#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Builds one SortedList per element of aoStats, keyed by report row id 0 to 48, plus a single
    ''' aoStatInfo table giving each id's display name, type and sign. Ids 7, 13, 27, 31, 37 and 43
    ''' are never added, so those aoStatInfo slots stay Nothing and the lists have no entry there.
    ''' Header rows (0, 8, 14, 28) hold 0 and are typed STRING_STAT. nLastIndex returns the highest
    ''' id used.
    ''' </summary>
    Private Sub FormList(ByVal aoStats() As CEquityStatistics, ByRef aoStatInfo() As CStatsInfo, ByRef aoValueList() As SortedList, ByRef nLastIndex As Integer)
        Dim i As Integer


        ' The upper bound is Length - 1, so the array has exactly one SortedList per statistics
        ' object.
        aoValueList = New SortedList(aoStats.Length - 1) {}
        ' Holds 49 slots, ids 0 through 48, filled only on the first pass because the row metadata
        ' is the same for every method; if aoStats is empty no slot is filled.
        aoStatInfo = New CStatsInfo(48) {}

        For i = 0 To aoStats.Length - 1
            aoValueList(i) = New SortedList
            ' Id 0 is the "Position Size" section heading, so it carries a placeholder 0 instead
            ' of a statistic.
            aoValueList(i).Add(0, 0)
            If i = 0 Then
                aoStatInfo(0) = New CStatsInfo("Position Size", modEquity.enuEquityStatsTypes.STRING_STAT, 0)
            End If
            aoValueList(i).Add(1, aoStats(i).dblMaxSizeShares)
            If i = 0 Then
                aoStatInfo(1) = New CStatsInfo("Max_Size", modEquity.enuEquityStatsTypes.NUMBER_STAT, 0)
            End If
            aoValueList(i).Add(2, aoStats(i).dblMaxSizeDollar)
            If i = 0 Then
                aoStatInfo(2) = New CStatsInfo("Max_Size_Amount", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(3, aoStats(i).dblMinSizeShares)
            If i = 0 Then
                aoStatInfo(3) = New CStatsInfo("Min_Size", modEquity.enuEquityStatsTypes.NUMBER_STAT, 0)
            End If
            aoValueList(i).Add(4, aoStats(i).dblMinSizeDollar)
            If i = 0 Then
                aoStatInfo(4) = New CStatsInfo("Min_Size_Amount", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(5, aoStats(i).dblAvgSizeShares)
            If i = 0 Then
                aoStatInfo(5) = New CStatsInfo("Avg_Size", modEquity.enuEquityStatsTypes.NUMBER_STAT, 0)
            End If
            aoValueList(i).Add(6, aoStats(i).dblAvgSizeDollar)
            If i = 0 Then
                aoStatInfo(6) = New CStatsInfo("Avg_Size_Amount", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            ' Id 7 is skipped to leave a gap before the "Equity" heading at id 8.
            aoValueList(i).Add(8, 0)
            If i = 0 Then
                aoStatInfo(8) = New CStatsInfo("Equity", modEquity.enuEquityStatsTypes.STRING_STAT, 0)
            End If
            aoValueList(i).Add(9, aoStats(i).dblStartingEquity)
            If i = 0 Then
                aoStatInfo(9) = New CStatsInfo("Starting_Equity", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(10, aoStats(i).dblEndingEquity)
            If i = 0 Then
                aoStatInfo(10) = New CStatsInfo("Ending_Equity", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(11, aoStats(i).dblEquityHigh)
            If i = 0 Then
                aoStatInfo(11) = New CStatsInfo("Equity_High", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(12, aoStats(i).dblEquityLow)
            If i = 0 Then
                aoStatInfo(12) = New CStatsInfo("Equity_Low", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(14, 0)
            If i = 0 Then
                aoStatInfo(14) = New CStatsInfo("EquityAnalysis", modEquity.enuEquityStatsTypes.STRING_STAT, 0)
            End If
            aoValueList(i).Add(15, aoStats(i).dblNetProfit)
            If i = 0 Then
                aoStatInfo(15) = New CStatsInfo("Net_Profit", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(16, aoStats(i).fROI)
            If i = 0 Then
                aoStatInfo(16) = New CStatsInfo("Return_On_Starting", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(17, aoStats(i).dblMaxDrawDownDollar)
            If i = 0 Then
                aoStatInfo(17) = New CStatsInfo("Max_Drawdown", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(18, aoStats(i).fMaxDrawDownPercent)
            If i = 0 Then
                aoStatInfo(18) = New CStatsInfo("Max_Drawdown%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(19, 0)
            If i = 0 Then
                ' Id 19 stores a 0 placeholder rather than a date, and its row is typed
                ' STRING_STAT.
                aoStatInfo(19) = New CStatsInfo("Max_Drawdown_Date", modEquity.enuEquityStatsTypes.STRING_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(20, aoStats(i).fLargestLossOnEquity)
            If i = 0 Then
                aoStatInfo(20) = New CStatsInfo("Largest_Loss_On_Equity", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(21, aoStats(i).fProfitFactor)
            If i = 0 Then
                aoStatInfo(21) = New CStatsInfo("Profit_Factor", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(22, aoStats(i).fReturnDrawDownRatio)
            If i = 0 Then
                aoStatInfo(22) = New CStatsInfo("Return_Drawdown_Ratio", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(23, aoStats(i).fSharpeRatioModified)
            If i = 0 Then
                aoStatInfo(23) = New CStatsInfo("Modified_Sharpe_Ratio", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(24, aoStats(i).fAvgYealryROI)
            If i = 0 Then
                aoStatInfo(24) = New CStatsInfo("Avg_Ann_ROI", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(25, aoStats(i).fAvgYearlyDrawdownPercent)
            If i = 0 Then
                aoStatInfo(25) = New CStatsInfo("Avg_Ann_Max_DD%", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(26, aoStats(i).fCalmarRatio)
            If i = 0 Then
                aoStatInfo(26) = New CStatsInfo("Calmar_Ratio", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(28, 0)
            If i = 0 Then
                aoStatInfo(28) = New CStatsInfo("Trades", modEquity.enuEquityStatsTypes.STRING_STAT, 0)
            End If
            aoValueList(i).Add(29, aoStats(i).nNumberOfTrades)
            If i = 0 Then
                aoStatInfo(29) = New CStatsInfo("Number_Of_Trades", modEquity.enuEquityStatsTypes.NUMBER_STAT, 0)
            End If
            aoValueList(i).Add(30, aoStats(i).dblHR)
            If i = 0 Then
                aoStatInfo(30) = New CStatsInfo("Profitable_Trades%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(32, aoStats(i).dblLargestWin)
            If i = 0 Then
                aoStatInfo(32) = New CStatsInfo("Largest_Win", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(33, aoStats(i).fLargestWinPercent)
            If i = 0 Then
                aoStatInfo(33) = New CStatsInfo("Largest_Win%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(34, aoStats(i).dblAvgWinDollar)
            If i = 0 Then
                aoStatInfo(34) = New CStatsInfo("Avg_Win", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(35, aoStats(i).dblAvgWinPercent)
            If i = 0 Then
                aoStatInfo(35) = New CStatsInfo("Avg_Win%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(36, aoStats(i).nMaxConsecutiveWins)
            If i = 0 Then
                aoStatInfo(36) = New CStatsInfo("Max_Consec_Wins", modEquity.enuEquityStatsTypes.NUMBER_STAT, 0)
            End If
            aoValueList(i).Add(38, aoStats(i).dblLargestLoss)
            If i = 0 Then
                aoStatInfo(38) = New CStatsInfo("Largest_Loss", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(39, aoStats(i).fLargestLossPercent)
            If i = 0 Then
                aoStatInfo(39) = New CStatsInfo("Largest_Loss%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(40, aoStats(i).dblAveLossDollar)
            If i = 0 Then
                aoStatInfo(40) = New CStatsInfo("Avg_Loss", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(41, aoStats(i).dblAvgLossPercent)
            If i = 0 Then
                aoStatInfo(41) = New CStatsInfo("Avg_Loss%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(42, aoStats(i).nMaxConsecutiveLosses)
            If i = 0 Then
                aoStatInfo(42) = New CStatsInfo("Max_Consec_Losses", modEquity.enuEquityStatsTypes.NUMBER_STAT, 0)
            End If
            aoValueList(i).Add(44, aoStats(i).fWinLossRatio)
            If i = 0 Then
                aoStatInfo(44) = New CStatsInfo("Win_Loss_Ratio", modEquity.enuEquityStatsTypes.NO_SIGN_STAT, 0)
            End If
            aoValueList(i).Add(45, aoStats(i).dblAvgGainDollar)
            If i = 0 Then
                aoStatInfo(45) = New CStatsInfo("Avg_Profit", modEquity.enuEquityStatsTypes.CURRENCY_STAT, modEquity.enuEquityStatsTypes.CURRENCY_STAT)
            End If
            aoValueList(i).Add(46, aoStats(i).fAvgGainPercent)
            If i = 0 Then
                aoStatInfo(46) = New CStatsInfo("Avg_Profit%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(47, aoStats(i).fAvgInvestedPercent)
            If i = 0 Then
                aoStatInfo(47) = New CStatsInfo("Avg_Invested%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
            aoValueList(i).Add(48, aoStats(i).fGainStandardDeviation)
            If i = 0 Then
                aoStatInfo(48) = New CStatsInfo("Gain_Standard_Deviation%", modEquity.enuEquityStatsTypes.PERCENT_STAT, modEquity.enuEquityStatsTypes.PERCENT_STAT)
            End If
        Next
        ' Matches the last key added above, so callers can loop ids 0..nLastIndex and test
        ' aoStatInfo for Nothing to skip the gaps.
        nLastIndex = 48

    End Sub

    ''' <summary>
    ''' Fills one report row for stat id nId, taking the value at that key from each method's
    ''' SortedList and converting it to a string. colStats must hold at least seven lists, because
    ''' Method1 to Method7 are read unconditionally. Lists beyond the eleventh are ignored.
    ''' </summary>
    Private Sub AddToRow(ByRef oRow As DataRow, ByVal nId As Integer, ByVal tStat As CStatsInfo, ByVal colStats() As SortedList)

        oRow.Item("Id") = nId
        oRow.Item("StatName") = tStat.sName
        oRow.Item("Method1") = CStr(colStats(0).Item(nId))
        oRow.Item("Method2") = CStr(colStats(1).Item(nId))
        oRow.Item("Method3") = CStr(colStats(2).Item(nId))
        oRow.Item("Method4") = CStr(colStats(3).Item(nId))
        oRow.Item("Method5") = CStr(colStats(4).Item(nId))
        oRow.Item("Method6") = CStr(colStats(5).Item(nId))
        oRow.Item("Method7") = CStr(colStats(6).Item(nId))
        ' Optional columns: with 9 lists, Method8 and Method9 come from colStats(7) and
        ' colStats(8), while Method10 and Method11 are set to 0.
        If colStats.Length > 7 Then
            oRow.Item("Method8") = CStr(colStats(7).Item(nId))
        Else
            oRow.Item("Method8") = 0
        End If
        If colStats.Length > 8 Then
            oRow.Item("Method9") = CStr(colStats(8).Item(nId))
        Else
            oRow.Item("Method9") = 0
        End If
        If colStats.Length > 9 Then
            oRow.Item("Method10") = CStr(colStats(9).Item(nId))
        Else
            oRow.Item("Method10") = 0
        End If
        If colStats.Length > 10 Then
            oRow.Item("Method11") = CStr(colStats(10).Item(nId))
        Else
            oRow.Item("Method11") = 0
        End If

        ' Type and Sign come from the shared metadata, so every method column in the row is
        ' formatted the same way.
        oRow.Item("Type") = tStat.nType
        oRow.Item("Sign") = tStat.nSign
    End Sub

    ''' <summary>
    ''' Returns the distinct Symbol values of the view in the order they first appear.
    ''' ArrayList.Contains uses String.Equals, so symbols that differ only in case are kept as
    ''' separate entries. An empty view yields a zero-length array.
    ''' </summary>
    Private Function GetSymbols(ByVal dvView As DataView) As String()
        Dim oList As ArrayList
        Dim i As Integer
        Dim asSymbols() As String

        ' We will throw everything in a list that eliminates duplicates
        oList = New ArrayList
        ' Contains scans the list linearly, so the work grows with the square of the number of
        ' distinct symbols.
        For i = 0 To dvView.Count - 1
            If Not (oList.Contains(CStr(dvView(i).Row.Item("Symbol")))) Then
                oList.Add(CStr(dvView(i).Row.Item("Symbol")))
            End If
        Next i
        ' Not dump our list into a string array
        ReDim asSymbols(oList.Count - 1)
        ' Copies the list into a String array sized by the ReDim above, which is -1 (empty array)
        ' when no rows exist.
        For i = 0 To oList.Count - 1
            asSymbols(i) = oList.Item(i)
        Next i

        Return asSymbols
    End Function

    ''' <summary>
    ''' Returns the index of dDate in the ascending array adDate. It first tries the last index
    ''' found and the one after it, which serves callers that walk bars in order, and otherwise
    ''' falls back to a binary search. nLastFound is Static, so it persists across calls on this
    ''' instance even when a different array is passed in.
    ''' </summary>
    Private Function FindDate(ByVal dDate As Date, ByVal adDate() As Date) As Int32
        Static nLastFound As Int32

        ' Index 0 is excluded by nLastFound > 0, so a date at position 0 always goes through the
        ' binary search. The AndAlso keeps adDate from being indexed out of range.
        If ((nLastFound > 0) And (nLastFound <= adDate.Length - 1)) AndAlso adDate(nLastFound) = dDate Then
            ' This is already where we want it
            FindDate = nLastFound
        ElseIf (nLastFound > 0) And ((nLastFound + 1) <= adDate.Length - 1) AndAlso adDate(nLastFound + 1) = dDate Then
            ' The next guess is what we need
            nLastFound += 1
            ' Example: with four dates and nLastFound = 2, asking for adDate(3) returns 3 without
            ' searching.
            FindDate = nLastFound
        Else
            ' We must find it
            nLastFound = FindDateBinarySearch(dDate, 0, adDate.Length - 1, adDate)
            ' The search can return -1 for a date before the first element; that value is stored
            ' and fails the > 0 test, so the next call searches again.
            FindDate = nLastFound
        End If

    End Function

    ''' <summary>
    ''' Recursive binary search over adDate(nStart..nEnd). On a miss it returns nStart - 1, the
    ''' index of the last date below dDate. Example with dates [1, 3, 5] and target 4: mid=1 (3)
    ''' goes right, then mid=2 (5) goes left, the range empties with nStart=2, and the result is 1.
    ''' A target before the first date gives -1; one after the last gives the last index.
    ''' </summary>
    Private Function FindDateBinarySearch(ByVal dDate As Date, ByVal nStart As Int32, ByVal nEnd As Int32, ByVal adDate() As Date) As Int32
        Dim nMid As Int32

        If nEnd < nStart Then
            ' DP not found, return whatever close to it
            FindDateBinarySearch = nStart - 1
            ' An empty range ends the recursion; each step shrinks the range by at least one
            ' element.
            Exit Function
        End If

        ' Calculate the mid point
        nMid = (nEnd + nStart) / 2

        ' Equality is tested on OLE Automation day values within DATE_EPSILON, so nearly equal
        ' timestamps count as a match. FindDate's fast path, by contrast, uses exact equality.
        If System.Math.Abs(dDate.ToOADate - adDate(nMid).ToOADate) < DATE_EPSILON Then
            ' Found it
            Return nMid
        ElseIf dDate < adDate(nMid) Then
            ' Recurse down the left array
            FindDateBinarySearch = FindDateBinarySearch(dDate, nStart, nMid - 1, adDate)
        ElseIf dDate > adDate(nMid) Then
            ' Reurse down the right array
            FindDateBinarySearch = FindDateBinarySearch(dDate, nMid + 1, nEnd, adDate)
        End If

    End Function

    ''' <summary>
    ''' Returns the first Int32 key whose value matches sSymbol, ignoring case (CompareMethod.Text),
    ''' or -1 if none does. Hashtable enumeration order is unspecified, so if several keys share a
    ''' symbol, which one is returned is not fixed. Every key must be an Int32, or the For Each
    ''' conversion fails.
    ''' </summary>
    Private Function GetKeyForSymbol(ByVal oHashTable As Hashtable, ByVal sSymbol As String) As Int32
        For Each nKey As Int32 In oHashTable.Keys
            If StrComp(oHashTable(nKey), sSymbol, CompareMethod.Text) = 0 Then
                Return nKey
            End If
        Next

        ' Key not found
        Return -1
    End Function

    ''' <summary>
    ''' Builds a dash-separated key from the order's symbol, country, exchange and the two
    ''' symbol-type enums, which &amp; concatenates as their numbers. Composite and custom-basket
    ''' bases also append the base symbol, so baskets over different principals get distinct keys.
    ''' This overload must stay in step with the CEntryDetails overload, so that an order and an
    ''' entry with the same fields give the same key.
    ''' </summary>
    Private Function GetKey(ByVal oEquityOrder As CEquityOrder, ByVal bUniqueForResults As Boolean) As String
        GetKey = oEquityOrder.sSymbol & "-" & oEquityOrder.sCountry & "-" & oEquityOrder.sExchange & "-" & oEquityOrder.nSymbolType & "-" & oEquityOrder.nBaseSymbolType
        If oEquityOrder.nBaseSymbolType = enuSymbolType.enuSymbolTypeComposite OrElse oEquityOrder.nBaseSymbolType = enuSymbolType.enuCustomBasket Then
            ' The type is master, therefore, we need to add the base symbol of the principal on which to simulate
            GetKey = GetKey & "-" & oEquityOrder.sBaseSymbol
        End If

        ' With bUniqueForResults, the trade-on symbol and the strategy are added, so the same data
        ' symbol traded by different strategies or onto different instruments yields separate
        ' result keys. Without it the key identifies only the data series.
        If bUniqueForResults Then
            ' We need to add the trade-on to the key
            If oEquityOrder.oTradeOnSymbolX IsNot Nothing Then
                ' The trade-on segment is appended straight after the previous segment with no
                ' dash in front, while its own parts are dash-separated.
                GetKey = GetKey & oEquityOrder.oTradeOnSymbolX.sSymbol & "-" & oEquityOrder.oTradeOnSymbolX.sCountry & "-" & oEquityOrder.oTradeOnSymbolX.sExchange & "-" & oEquityOrder.oTradeOnSymbolX.nSymbolType
            End If

            ' Add the strategy to the key
            GetKey = GetKey & "-" & oEquityOrder.sStrategy

        End If

    End Function

    ''' <summary>
    ''' Same key layout as the CEquityOrder overload, built from the entry's properties.
    ''' </summary>
    Private Function GetKey(ByVal oEntry As CEntryDetails, ByVal bUniqueForResults As Boolean) As String
        GetKey = oEntry.Symbol & "-" & oEntry.Country & "-" & oEntry.Exchange & "-" & oEntry.SymbolType & "-" & oEntry.BaseSymbolType
        If oEntry.BaseSymbolType = enuSymbolType.enuSymbolTypeComposite OrElse oEntry.BaseSymbolType = enuSymbolType.enuCustomBasket Then
            ' The type is master, therefore, we need to add the base symbol of the principal on which to simulate
            GetKey = GetKey & "-" & oEntry.BaseSymbol
        End If

        If bUniqueForResults Then
            ' We need to add the trade-on to the key
            If oEntry.oTradeOnSymbolX IsNot Nothing Then
                GetKey = GetKey & oEntry.oTradeOnSymbolX.sSymbol & "-" & oEntry.oTradeOnSymbolX.sCountry & "-" & oEntry.oTradeOnSymbolX.sExchange & "-" & oEntry.oTradeOnSymbolX.nSymbolType
            End If

            ' Add the strategy to the key
            GetKey = GetKey & "-" & oEntry.sStrategy

        End If

    End Function

    ''' <summary>
    ''' Returns the data provider cached under sDPKey or, on a miss, loads it through oDPManager.
    ''' The loaded provider is copied so the manager's original is left untouched, stripped of
    ''' calculations, and cached unless memory is low. Returns Nothing when the manager has no data.
    ''' A cache hit returns the same shared instance every time, so changes made by a caller persist
    ''' in the cache.
    ''' </summary>
    Private Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oTradeOnSymbolX As CSymbolX, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByVal sDPKey As String, ByVal oDPManager As IOTDPMgr, ByVal oSignalWatch As IOTSignalWatch, ByVal colDPs As SortedList(Of String, CNSDPBase)) As CNSDPBase

        '**************************************************
        '* Get the DP
        Dim bRunningLowOnMemory As Boolean
        ' Starts as Nothing so the release step below runs only if the load left a real-time
        ' reference in it.
        Dim oRTData As IOTRTData = Nothing

        ' Check to see if the DP is in the module level collection; otherwise, add it
        GetDP = Nothing
        ' The lookup uses only sDPKey; the symbol fields are used just for loading, so callers
        ' must build the key consistently.
        If Not colDPs.ContainsKey(sDPKey) Then
            ' It is not, update the user
            Dim sTrailer As String = goProcess.ProcessMajor
            ' The previous status text is kept in sTrailer and restored on both exits of this
            ' branch, so the loading message does not linger.
            goProcess.ProcessMajor = TL("%1: Loading data for symbol '%2'.", sTrailer, sSymbol)

            ' Grab the original DP
            GetDP = DirectCast(oDPManager.GetDataReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing, nPeriodicity, nCompression, False, oRTData), CNSDPBase)
            If GetDP Is Nothing Then
                ' This is a workaround to deal with EOD streams
                goProcess.ProcessMajor = sTrailer
                ' A failed load is not cached, so a later call with the same key tries the manager
                ' again.
                Return Nothing
            End If

            ' Make a copy of the DP so that we do not mess up the original DP
            GetDP = DirectCast(DirectCast(GetDP, COTDPBase).Copy(GetDP.NumRec), COTDPBase)
            ' The copy holds all NumRec records, so the manager's reference can be released
            ' straight away.
            If oRTData IsNot Nothing Then
                ' Now, release the good DP
                oDPManager.FreeDataReference(oRTData)
            End If

            ' Remove all calculation.  This will prevent memory issues.
            DirectCast(GetDP, COTDPBase).RemoveCalculations(True)

            ' Now, cache the DP at the module level so that it does not have to be loaded next time
            ' First, check to see if we are running low on memory
            bRunningLowOnMemory = RunningLowOnMemory("ProcessOrder", sSymbol)

            ' Cache the DP if we are not running low on memory
            If Not bRunningLowOnMemory Then
                ' When memory is low the copy is returned but not stored, so the next request for
                ' this key loads it again.
                colDPs.Add(sDPKey, GetDP)
            End If
            goProcess.ProcessMajor = sTrailer
        Else
            ' Otherwise, grab the DP from the module level collection
            oRTData = Nothing
            ' Cached providers were already copied and stripped when first loaded.
            GetDP = colDPs(sDPKey)
        End If

        ' Option data is attached lazily to cached providers too; once loaded, it stays on the
        ' cached object.
        If GetDP.OptionData Is Nothing Then
            ' Loads option data when the trade-on symbol is an optionable equity or, with no
            ' trade-on symbol, when the symbol itself is. The data is loaded for sSymbol, sCountry
            ' and sExchange in both cases.
            If (oTradeOnSymbolX IsNot Nothing AndAlso oTradeOnSymbolX.nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquity) OrElse (oTradeOnSymbolX Is Nothing AndAlso nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquity) Then
                ' This optionable is the underlying and does not have the options data loaded.  Load it.
                GetDP.OptionData = goOptionsDataManager.LoadOptionable(sSymbol, sCountry, sExchange, nSymbolType)
            End If
        End If

    End Function

    ''' <summary>
    ''' Reports whether caching should stop. The flag mbLowMemory latches: it is set to True and
    ''' never cleared here, so once low memory is seen every later call returns True. The log shows
    ''' the count of the class-level mcolDPs, not of the collection passed to GetDP.
    ''' </summary>
    Private Overloads Function RunningLowOnMemory(ByVal sSource As String, ByVal sSymbol As String) As Boolean
        Static nCallCount As Int32
        Dim bGCed As Boolean

        ' nCallCount starts at 0, so the first call and every hundredth after it (100, 200, ...)
        ' force a full collection before checking.
        If nCallCount Mod 100 = 0 Then
            ' Aggressively clean up memory
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            bGCed = True
        End If
        nCallCount += 1

        Dim nAvailableMemory As Int32
        Dim nConsumedMemory As Int32
        ' The system check runs only while memory has not yet been flagged low, or right after a
        ' forced collection.
        If (Not mbLowMemory Or bGCed) AndAlso goGlobals.Utility.RunningLowOnMemory(False, nAvailableMemory, nConsumedMemory) Then

            ' Aggressively clean up memory
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            ' Check to see if we just ran low on memory
            Log("{0}: Running low on memory (Available={1} Mb, Consumed={2} Mb){3}Caching DPs in memory disabled from this point forward (Symbol={4}, NumCached={5}", sSource, nAvailableMemory, nConsumedMemory, vbNewLine, sSymbol, mcolDPs.Count)

            ' We are running low on memory, stop caching
            mbLowMemory = True
        End If
        ' Return whether running low on memory
        RunningLowOnMemory = mbLowMemory
    End Function


#End Region

#Region "Classes"

    ''' <summary>
    ''' Per-trade working record. aoLegs holds leg trades, and bLegTrade marks an instance that is
    ''' itself a leg.
    ''' </summary>
    Private Class CTradeInfo
        Friend nTradeID As Int32
        Friend dblTotalInvest As Double
        Friend dblEquity As Double
        Friend dblTotalShares As Double
        Friend dblNetProfit As Double
        Friend dMargin As Double
        Friend sSymbol As String
        Friend dDisplayEntryDate As Date
        Friend dEntryDate As Date
        Friend dblEntryPrice As Double
        Friend dblEntryShares As Double
        Friend dExitDate As Date
        Friend nIndex As Int32
        Friend nLegID As Int32
        Friend aoLegs() As CTradeInfo
        Friend bLegTrade As Boolean

        ''' <summary>
        ''' Copies this trade's values onto oLegTrade, marks it as a leg and clears its own aoLegs
        ''' so legs never nest. nLegID and dDisplayEntryDate are not copied, so the target keeps its
        ''' existing values for them.
        ''' </summary>
        Public Sub CopyTradeIntoLeg(ByRef oLegTrade As CTradeInfo)
            With oLegTrade
                .bLegTrade = True
                .aoLegs = Nothing
                .dblEntryPrice = Me.dblEntryPrice
                .dblEntryShares = Me.dblEntryShares
                .dblEquity = Me.dblEquity
                .dblNetProfit = Me.dblNetProfit
                .dblTotalInvest = Me.dblTotalInvest
                .dblTotalShares = Me.dblTotalShares
                .dEntryDate = Me.dEntryDate
                .dExitDate = Me.dExitDate
                .dMargin = Me.dMargin
                .nIndex = Me.nIndex
                .nTradeID = Me.nTradeID
                .sSymbol = Me.sSymbol
            End With

        End Sub
    End Class

    ''' <summary>
    ''' Display metadata for one report row. nType and nSign hold enuEquityStatsTypes values; in
    ''' FormList nSign is either 0 or the same value as nType.
    ''' </summary>
    Private Class CStatsInfo
        Friend nType As Int16
        Friend nSign As Int16
        Friend sName As String

        ''' <summary>
        ''' Stores the name, type and sign passed in, unchanged.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal nType As Int16, ByVal nSign As Int16)
            Me.sName = sName
            Me.nType = nType
            Me.nSign = nSign
        End Sub

    End Class

#End Region

#Region "Enumerations"

#End Region

#Region "Delegates"
    ''' <summary>
    ''' Signature taking a SortedList of arguments and an array of Single parameters, returning
    ''' Boolean.
    ''' </summary>
    Private Delegate Function _OptimizeDelegate(ByVal oListArgs As SortedList, ByVal afParams() As Single) As Boolean
    ''' <summary>
    ''' Signature for a callback that receives a bar date.
    ''' </summary>
    Public Delegate Sub DelegateUpdateChart(ByVal dBarDate As Date)

#End Region

End Class
