' Maps backtest and forward-test windows and record ranges between price data series of different
' symbols or time frames, and saves and loads per-item optimization results. NeedToOptimize
' decides whether optimization runs and whether it must be full, and GetOptimizationIntervals
' turns the settings' dates into record indexes and lengths. AdjustSymbol and AdjustTimeFrame pick
' the series to run on, and AdjustInterval uses ConvertRecord to carry a start record and count
' from one series onto another. The save and load routines all build the same result key from the
' settings, so a result saved by one is found by the others. Each routine logs any exception its
' native-exception filter accepts; a function then returns its type's default value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStrategyBlockUtils
    ''' <summary>
    ''' One second as a fraction of a day: 1 / 86400, about 1.157E-05.
    ''' </summary>
    Private Const DATE_SECOND As Double = 1.0# / (24.0# * 60.0# * 60.0#)
    ''' <summary>
    ''' A tenth of a second in the same day-fraction units.
    ''' </summary>
    Private Const DATE_EPSILON As Double = DATE_SECOND / 10.0#
    Private Shared ReadOnly DATE_EARLIEST As New Date(621356832000000000)
    ''' <summary>
    ''' Private constructor, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns whether optimization should run, and sets bForceAllOptimize to say whether every
    ''' item must be redone. A handled exception makes the result False.
    ''' </summary>
    Public Shared Function NeedToOptimize(ByVal tSettings As TypeAnalyzeSettings, ByVal dSettingsDate As Date, ByRef bForceAllOptimize As Boolean) As Boolean
        Const sPROC_NAME As String = "NeedToOptimize"
        Dim sNativeInfo As String

        sNativeInfo = String.Empty
        Try

            ' Set before the first two checks so that either early return leaves the
            ' full-optimization flag True.
            bForceAllOptimize = True
            If tSettings.bForceFullOptimization Then
                Return True
            End If

            ' Settings saved after the last optimization make earlier results stale, so everything
            ' is redone.
            If dSettingsDate > tSettings.dLastOptimized Then
                Return True
            End If

            ' From here on optimization may still run, but only as needed, not in full.
            bForceAllOptimize = False
            If tSettings.bOptimized Then
                Return True
            End If

            ' Optimization is due when the last run is older than the end of the backtest. That
            ' end is the symbol-specific date when optimizing as needed, else the general one.
            If tSettings.bOptimizeAsNeeded Then
                Return tSettings.dLastOptimized < tSettings.dSymBTEndDate
            Else
                Return tSettings.dLastOptimized < tSettings.dBTEndDate
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Converts the settings' backtest (BT) and forward-test (FT) dates into record indexes of oDP.
    ''' Begins and lengths are returned through the ByRef arguments. Returns False on empty data,
    ''' with all four outputs left at zero.
    ''' </summary>
    Public Shared Function GetOptimizationIntervals(ByVal oDP As ZenveLor.CNSDPBase, ByVal tSettings As TypeAnalyzeSettings, ByRef nBegBT As Integer, ByRef nLenBT As Integer, ByRef nBegFT As Integer, ByRef nLenFT As Integer) As Boolean
        Const sPROC_NAME As String = "GetOptimizationIntervals"
        Dim sNativeInfo As String
        Dim nEndBT As Integer
        Dim nEndFT As Integer
        Dim nLastRec As Integer

        sNativeInfo = String.Empty
        Try

            ' Outputs are zeroed first so that a False return never leaves values from the caller.
            nBegBT = 0
            nLenBT = 0
            nBegFT = 0
            nLenFT = 0
            If oDP.NumRec = 0 Then Return False
            nLastRec = oDP.NumRec - 1

            Dim bMustFindIndexes As Boolean
            ' The symbol-specific dates are used only if both are found and the start comes before
            ' the end; otherwise the indexes are looked up again from the general settings below.
            If tSettings.bOptimizeAsNeeded Then
                nEndBT = oDP.FindRecordByDate(tSettings.dSymBTEndDate)
                nBegBT = oDP.FindRecordByDate(tSettings.dSymBTStartDate)
                bMustFindIndexes = (nEndBT < 0) Or (nBegBT < 0) Or (nBegBT >= nEndBT)
            Else
                bMustFindIndexes = True
            End If

            'set forward test interval indexes
            If tSettings.bFloatingBacktest Then 'floating backtest
                'calculate backtest and forward test ranges
                If bMustFindIndexes Then
                    nEndBT = oDP.FindRecordByDate(tSettings.dBTEndDate)
                    ' The floating backtest counts nLenBT records back from its end record: end
                    ' 499 with nLenBT 200 gives begin 300.
                    nBegBT = nEndBT - (tSettings.nLenBT - 1)
                End If

                ' The forward test starts just after the backtest and spans nLenFT records: nEndBT
                ' 499 and nLenFT 50 give records 500 to 549. When the symbol-specific indexes were
                ' valid, they are kept and the forward test follows them.
                nBegFT = nEndBT + 1
                nEndFT = nBegFT + (tSettings.nLenFT - 1)
            Else 'fixed backtest
                If bMustFindIndexes Then
                    nEndBT = oDP.FindRecordByDate(tSettings.dBTFixedEndDate)
                    nBegBT = oDP.FindRecordByDate(tSettings.dBTFixedStartDate)
                End If
                ' With a fixed backtest, the forward test runs by default from the record after
                ' the backtest to the last record.
                nBegFT = nEndBT + 1
                nEndFT = nLastRec

                If Not tSettings.bFloatingForwadTest Then 'fixed forward test
                    nBegFT = oDP.FindRecordByDate(tSettings.dFTFixedStartDate)
                    nEndFT = oDP.FindRecordByDate(tSettings.dFTFixedEndDate)
                End If
            End If

            ' The checks run in this order because each bound uses a value checked just before it.
            ' nBegFT is bounded by nEndFT + 1, and both backtest indexes by nBegFT. The lower
            ' bound -1 for an end index allows an interval to come out with no records.
            IntRangeCheck(nEndFT, -1, nLastRec)
            IntRangeCheck(nBegFT, 0, nEndFT + 1)
            IntRangeCheck(nEndBT, -1, nBegFT)
            IntRangeCheck(nBegBT, 0, nBegFT)

            ' Lengths are inclusive: nBegBT 300 and nEndBT 499 give nLenBT 200.
            nLenBT = nEndBT - nBegBT + 1
            nLenFT = nEndFT - nBegFT + 1

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the data series to run on. It switches to another symbol when sSymbol names a
    ''' different one, or to another time frame when oPeriod differs from the main data. It then
    ''' maps nStartRec and nNumRec onto the new series. The oResult and oSymbol passed in must be
    ''' instances, because their methods are called to fetch the replacements.
    ''' </summary>
    Public Shared Function AdjustSymbol(ByVal sUniqueId As String, ByVal oDPMain As ZenveLor.CNSDPBase, ByVal sSymbol As String, ByVal oPeriod As CPeriod, ByRef oDPRun As ZenveLor.CNSDPBase, ByRef bDPChanged As Boolean, ByRef oSymbol As INSSymbol, ByRef bSymbolChanged As Boolean, ByRef oSignals As CVotingSignalsBase, ByRef oResult As CVotingResultBase, ByRef nStartRec As Integer, ByRef nNumRec As Integer) As Boolean
        Const sPROC_NAME As String = "AdjustSymbol"
        Dim sNativeInfo As String
        Dim tSymbol As tSymbol

        sNativeInfo = String.Empty
        Try

            ' Both change flags start False so that they report only what this call did.
            bSymbolChanged = False
            bDPChanged = False
            If sSymbol.Length > 0 And oDPMain.Symbol <> sSymbol Then
                ' The other symbol's data is requested in oPeriod's time frame. If none comes
                ' back, the check after this block returns False.
                oDPRun = oDPMain.GetDPExEx(sSymbol, "", "", CType(-1, enuSymbolType), oPeriod.Periodicity, oPeriod.Compression, True)
                If Not oDPRun Is Nothing Then
                    bDPChanged = True
                    With oDPRun
                        ' The signals are pointed at the new symbol's identity before the matching
                        ' result is fetched.
                        oSignals.SetSymbol(.Symbol)
                        oSignals.SetCountry(.Country)
                        oSignals.SetExchange(.Exchange)
                        oSignals.SetSymbolType(.SymbolType)
                        'Make sure there is a result to show
                        oResult = oResult.GetResult(sUniqueId, .Symbol, .Country, .Exchange, .SymbolType)
                        If oResult Is Nothing Then
                            Return False
                        End If

                        ' need create the symbol to DPMain if we switch the trade to symbol
                        With tSymbol
                            .sSymbol = oDPMain.Symbol
                            .sCountry = oDPMain.Country
                            .sExchange = oDPMain.Exchange
                            .nSymbolType = oDPMain.SymbolType
                        End With
                        oSymbol = oSymbol.GetConfirmSymbol(.Symbol, .Country, .Exchange, .SymbolType, tSymbol, True, "AdjustSymbol")
                        If oSymbol Is Nothing Then
                            Return False
                        End If

                        bSymbolChanged = True
                    End With
                End If
            ElseIf oDPMain.Periodicity <> oPeriod.Periodicity Or oDPMain.Compression <> oPeriod.Compression Then
                ' Same symbol but a different periodicity or compression: only the time frame of
                ' the run data changes.
                oDPRun = oDPMain.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oPeriod.Periodicity, oPeriod.Compression)
                bDPChanged = True
            Else
                ' Nothing differs from the main data, so oDPRun and the record range are left as
                ' they are.
                Return True
            End If

            If oDPRun Is Nothing Then Return False

            ' An empty run series is accepted as is, with the record range left unmapped.
            If oDPRun.NumRec = 0 Then
                Return True
            End If

            ' The range was given in main-data records and is rewritten in run-data records.
            Return AdjustInterval(oDPMain, oDPRun, nStartRec, nNumRec)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Picks the period to run on and the matching data series. A non-zero nTimeframe moves oPeriod
    ''' that many places through the sorted time frames before the series is fetched.
    ''' </summary>
    Public Shared Function AdjustTimeFrame(ByVal oDP As ZenveLor.CNSDPBase, ByVal oColTimeFrames As SortedList, ByVal nTimeframe As Integer, ByRef oPeriod As CPeriod, ByRef oDPRun As ZenveLor.CNSDPBase) As Boolean
        Const sPROC_NAME As String = "AdjustTimeFrame"
        Dim sNativeInfo As String
        Dim nIndex As Integer

        sNativeInfo = String.Empty
        Try

            ' Any non-zero offset counts as True here. Zero keeps oPeriod as passed in.
            If nTimeframe Then
                If oColTimeFrames Is Nothing Then Return False

                ' IndexOfKey gives -1 when oPeriod is not a key, so offset +1 then selects the
                ' first entry. At index 2, offset -1 selects index 1.
                nIndex = oColTimeFrames.IndexOfKey(oPeriod) + nTimeframe
                ' A step past either end of the list fails and leaves oPeriod unchanged.
                If nIndex < 0 Or nIndex >= oColTimeFrames.Count Then Return False

                oPeriod = CType(oColTimeFrames.GetByIndex(nIndex), CPeriod)
            End If

            ' When oDP is already in the wanted time frame it is reused as the run series, with no
            ' lookup.
            If oDP.Periodicity = oPeriod.Periodicity And oDP.Compression = oPeriod.Compression Then
                oDPRun = oDP
                Return True
            End If

            oDPRun = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oPeriod.Periodicity, oPeriod.Compression)
            Return (Not oDPRun Is Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a range given as nStartRec and nNumRec in oDPFrom records into oDPTo records.
    ''' Example: source records 10 to 14 mapping to target records 40 to 59 give nStartRec 40 and
    ''' nNumRec 20.
    ''' </summary>
    Public Shared Function AdjustInterval(ByVal oDPFrom As ZenveLor.CNSDPBase, ByVal oDPTo As ZenveLor.CNSDPBase, ByRef nStartRec As Integer, ByRef nNumRec As Integer) As Boolean
        Const sPROC_NAME As String = "AdjustInterval"
        Dim sNativeInfo As String
        Dim nEndRec As Integer
        Dim nNewStartRec As Integer

        sNativeInfo = String.Empty
        Try

            If oDPFrom.NumRec = 0 OrElse oDPTo.NumRec = 0 Then Return False

            ' The start is mapped to the nearest match. A start before any target record becomes 0
            ' instead of failing.
            nNewStartRec = ConvertRecord(oDPFrom, oDPTo, nStartRec, False, False)
            If nNewStartRec < 0 Then nNewStartRec = 0

            ' With no length only the start is moved; an empty range stays empty.
            If nNumRec = 0 Then
                nStartRec = nNewStartRec
                Return True
            End If

            ' The last source record is mapped with bUpperInterval so that it lands on the last
            ' target bar inside it, not the first.
            nEndRec = ConvertRecord(oDPFrom, oDPTo, nStartRec + nNumRec - 1, False, True)
            ' On failure nStartRec and nNumRec keep their incoming values.
            If nEndRec < 0 Then Return False

            nStartRec = nNewStartRec
            nNumRec = nEndRec - nStartRec + 1
            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Returns the oDPTo record matching record nRecFrom of oDPFrom, or -1 when there is none.
    ''' bExactMatch demands equal dates. bUpperInterval picks the last, not the first, finer target
    ''' bar inside a coarser source bar.
    ''' </summary>
    Public Shared Function ConvertRecord(ByVal oDPFrom As ZenveLor.COTDPBase, ByVal oDPTo As ZenveLor.COTDPBase, ByVal nRecFrom As Integer, ByVal bExactMatch As Boolean, ByVal bUpperInterval As Boolean) As Integer
        Const sPROC_NAME As String = "ConvertRecord"
        Dim sNativeInfo As String
        Dim nRecTo As Integer
        Dim dDateFrom As Date
        Dim dDateTo As Date
        Dim dNextDate As Date

        sNativeInfo = String.Empty
        Try

            If nRecFrom < 0 Or nRecFrom >= oDPFrom.NumRec Then Return -1

            ' A date with no time of day in non-intraday data is checked and possibly moved by
            ' AdjustDailyDate. If it cannot be adjusted, the record cannot be mapped.
            dDateFrom = oDPFrom.Date(nRecFrom)
            'if data is in daily format, check that the date is valid and adjust if possible (but also if near to last possible trading date)
            If dDateFrom.TimeOfDay.Ticks = 0 AndAlso Not CPeriod.IsIntradayPeriodicity(oDPFrom.Periodicity) AndAlso Not oDPFrom.TradePeriodPC.AdjustDailyDate(dDateFrom, True, dDateFrom) Then Return -1

            'if both dps have same periodicity then grab the first record of dpto if it matches the oDPFrom date. This is an optimization for fast processing of daily data
            If oDPFrom.Periodicity = oDPTo.Periodicity AndAlso oDPFrom.Compression = oDPTo.Compression AndAlso nRecFrom < oDPTo.NumRec AndAlso oDPTo.Date(nRecFrom) = dDateFrom Then Return nRecFrom

            ' FindRecordByDate gives a negative value when the date cannot be placed in the target
            ' series.
            nRecTo = oDPTo.FindRecordByDate(dDateFrom)
            If nRecTo < 0 Then Return -1

            dDateTo = oDPTo.Date(nRecTo)
            'if data is in daily format, check that the date is valid and adjust if possible (but also if near to last possible trading date)
            If dDateTo.TimeOfDay.Ticks = 0 AndAlso Not CPeriod.IsIntradayPeriodicity(oDPTo.Periodicity) AndAlso Not oDPTo.TradePeriodPC.AdjustDailyDate(dDateTo, True, dDateTo) Then Return -1

            'if oDPFrom is lower periodicity than oDPTo get the next date (upper interval) else make date to match oDPTo data
            If oDPFrom.Periodicity > oDPTo.Periodicity Or (oDPFrom.Periodicity = oDPTo.Periodicity And oDPFrom.Compression > oDPTo.Compression) Then
                If bUpperInterval Then
                    ' The next source trade date, stepped back one target bar, is the last target
                    ' bar that still belongs to the source bar.
                    dNextDate = oDPFrom.TradePeriodPC.NextTradeDate(dDateFrom)
                    dDateTo = oDPTo.TradePeriodPC.PrevTradeDate(dNextDate)
                    nRecTo = oDPTo.FindRecordByDate(dDateTo)
                    If nRecTo < 0 Then Return -1

                    ' If the found record is dated before that bar, the bar itself is the next
                    ' record. At the end of the series there is none, so the call fails.
                    If oDPTo.Date(nRecTo) < dDateTo Then
                        If nRecTo + 1 < oDPTo.NumRec Then
                            Return nRecTo + 1
                        Else
                            Return -1 'error if nRecTo = oDPTo.NumRec (no more valid index values)
                        End If
                    End If
                Else
                    ' The target date is expressed in source bars. If that lands on the source
                    ' record's own date, the found target record belongs to it.
                    dDateFrom = oDPFrom.TradePeriodPC.MakeTradeDate(dDateTo)
                    If dDateFrom = oDPFrom.Date(nRecFrom) Then Return nRecTo
                End If
            ElseIf oDPTo.Periodicity > oDPFrom.Periodicity Or (oDPTo.Periodicity = oDPFrom.Periodicity And oDPTo.Compression > oDPFrom.Compression) Then
                dDateTo = oDPTo.TradePeriodPC.MakeTradeDate(dDateFrom)
                If dDateTo = oDPTo.Date(nRecTo) Then Return nRecTo
            End If

            ' A match from a branch above has already returned. What is left is accepted only when
            ' the dates are equal or an exact match is not required.
            If dDateTo = dDateFrom Then
                Return nRecTo
            ElseIf bExactMatch Then
                Return -1
            Else
                Return nRecTo
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try

    End Function

    ''	Description:  if nRec is at start of a block of same date (except for milliseconds), 
    ''                return the last rec of the block
    ''                continue testing recs as long as the date is the same
    ''                last rec of the block is one less than first record that differs from test date

    Public Shared Function MoveRecordToLastOfSameDate(ByVal oDP As COTDPBase, ByVal nRec As Integer) As Integer
        Const sPROC_NAME As String = "MoveRecordToLastOfSameDate"
        Dim sNativeInfo As String
        Dim nTestRec As Integer
        Dim dTestDate As Date

        sNativeInfo = String.Empty
        Try

            If nRec < 0 OrElse nRec >= oDP.NumRec Then Return nRec
            ' Milliseconds are removed from both sides of the comparison, so stamps within the
            ' same whole second count as one date.
            dTestDate = oDP.Date(nRec).AddMilliseconds(-oDP.Date(nRec).Millisecond)
            nTestRec = nRec + 1

            While nTestRec < oDP.NumRec AndAlso oDP.Date(nTestRec).AddMilliseconds(-oDP.Date(nTestRec).Millisecond) = dTestDate
                nTestRec += 1
            End While

            nTestRec -= 1
            Return nTestRec

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Saves every entry of oListItems under one result key. Each entry's key is a sub-item name
    ''' and its value must be a Single array.
    ''' </summary>
    Public Shared Sub SaveResults(ByVal oResult As CVotingResultBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByVal tSettings As TypeAnalyzeSettings, ByVal oListItems As SortedList)
        Const sPROC_NAME As String = "SaveResults"
        Dim sNativeInfo As String
        Dim tResults() As TypeResult
        Dim i As Integer
        Dim sResultItem As String

        sNativeInfo = String.Empty
        Try

            ' An empty list writes nothing.
            If oListItems.Count = 0 Then Exit Sub

            ' The key is sItem, then "_" and the dynamic confirmation id when it is non-zero, then
            ' "_" and the backtest length. "RSI" with id 3 and nLenBT 200 gives "RSI_3_200"; with
            ' id 0 it gives "RSI_200". The load and save routines below build the same key, and
            ' any change must be made in all of them.
            sResultItem = sItem & TIIf(tSettings.nDynamicConfirmId <> 0, "_" & tSettings.nDynamicConfirmId.ToString, "") & "_" & CStr(tSettings.nLenBT)

            'prepare data
            ReDim tResults(oListItems.Count - 1)
            For i = 0 To oListItems.Count - 1
                tResults(i).sItem = CStr(oListItems.GetKey(i))
                ' The stored array is the list's own array object, not a copy.
                tResults(i).afValues = CType(oListItems.GetByIndex(i), Single())
                tResults(i).nNumValues = tResults(i).afValues.Length
            Next

            oResult.SaveResults(nPeriodicity, nCompression, dDate, sResultItem, oListItems.Count, tResults)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the results saved under the settings' key for this time frame and date into a new
    ''' SortedList keyed by sub-item. Returns how many were found; with none, the list is empty.
    ''' </summary>
    Public Shared Function LoadResults(ByVal oResult As CVotingResultBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByVal tSettings As TypeAnalyzeSettings, ByRef oListItems As SortedList) As Integer
        Const sPROC_NAME As String = "LoadResults"
        Dim sNativeInfo As String
        Dim tResults() As TypeResult = Nothing
        Dim i As Integer
        Dim nNumResults As Integer
        Dim sResultItem As String

        sNativeInfo = String.Empty
        Try

            sResultItem = String.Concat(sItem, TIIf(tSettings.nDynamicConfirmId <> 0, String.Concat("_", tSettings.nDynamicConfirmId.ToString), ""), "_", CStr(tSettings.nLenBT))

            'load results 
            nNumResults = oResult.LoadResults(nPeriodicity, nCompression, dDate, sResultItem, tResults)
            oListItems = New SortedList(nNumResults)
            For i = 0 To nNumResults - 1
                With CType(tResults.GetValue(i), TypeResult)
                    ' SortedList.Add throws on a key already present, so sub-item names in one
                    ' stored result must be unique.
                    oListItems.Add(.sItem, .afValues)
                End With
            Next

            Return nNumResults

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function
    ''' <summary>
    ''' Works like LoadResults, but when nothing is stored for dDate it searches back for the latest
    ''' earlier result still within the backtest length.
    ''' </summary>
    Public Shared Function LoadPrevBTResults(ByVal oResult As CVotingResultBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByVal tSettings As TypeAnalyzeSettings, ByRef oListItems As SortedList) As Integer
        Const sPROC_NAME As String = "LoadPrevBTResults"
        Dim sNativeInfo As String
        Dim tResults() As TypeResult = Nothing
        Dim i As Integer, nNumResults As Integer
        Dim sResultItem As String
        Dim dCurrentDate As Date, dTestDate As Date
        Dim oUpTF As INSTradePeriodPC, oLowTF As INSTradePeriodPC

        sNativeInfo = String.Empty
        Try

            sResultItem = String.Concat(sItem, TIIf(tSettings.nDynamicConfirmId <> 0, String.Concat("_", tSettings.nDynamicConfirmId.ToString), ""), "_", CStr(tSettings.nLenBT))

            'load results 
            nNumResults = oResult.LoadResults(nPeriodicity, nCompression, dDate, sResultItem, tResults)

            If nNumResults = 0 Then
                ' Steps go back in bars of the update time frame, and distance is measured in bars
                ' of the profile's minimum time frame.
                oUpTF = goTradePeriodMgr.GetReference("", oResult.Country, oResult.Exchange, tSettings.nUpdatePeriodicity, tSettings.nUpdateCompression)
                oLowTF = goTradePeriodMgr.GetReference("", oResult.Country, oResult.Exchange, goProfile.MinPeriodicity, goProfile.MinCompression)

                dCurrentDate = dDate
                ' Each pass moves one update bar earlier and tries to load there. The search stops
                ' when the test date lies more than nLenBT minimum-time-frame bars before dDate.
                ' In that case the count stays 0 and an empty list is returned.
                While nNumResults = 0
                    dTestDate = oUpTF.PrevTradeDate(dCurrentDate)
                    If oLowTF.NumTradeBarsBetween(dTestDate, dDate) > tSettings.nLenBT Then Exit While

                    nNumResults = oResult.LoadResults(nPeriodicity, nCompression, dTestDate, sResultItem, tResults)
                    dCurrentDate = dTestDate
                End While
            End If

            oListItems = New SortedList(nNumResults)
            For i = 0 To nNumResults - 1
                With CType(tResults.GetValue(i), TypeResult)
                    oListItems.Add(.sItem, .afValues)
                End With
            Next

            Return nNumResults

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored values of one sub-item under the settings' key into afValues. Returns
    ''' False, with afValues untouched, when that sub-item is not stored.
    ''' </summary>
    Public Shared Function LoadResult(ByVal oResult As CVotingResultBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByVal sSubItem As String, ByVal tSettings As TypeAnalyzeSettings, ByRef afValues() As Single) As Boolean
        Const sPROC_NAME As String = "LoadResult"
        Dim sNativeInfo As String
        Dim tResults() As TypeResult = Nothing
        Dim i As Integer
        Dim nNumResults As Integer
        Dim sResultItem As String

        sNativeInfo = String.Empty
        Try

            sResultItem = sItem & TIIf(tSettings.nDynamicConfirmId <> 0, "_" & tSettings.nDynamicConfirmId.ToString, "") & "_" & CStr(tSettings.nLenBT)

            'load results 
            nNumResults = oResult.LoadResults(nPeriodicity, nCompression, dDate, sResultItem, tResults)
            For i = 0 To nNumResults - 1
                With CType(tResults.GetValue(i), TypeResult)
                    ' The first entry whose name compares equal wins.
                    If .sItem.CompareTo(sSubItem) = 0 Then
                        ' The caller receives a new array of nNumValues elements, not the stored
                        ' one.
                        ReDim afValues(.nNumValues - 1)
                        .afValues.CopyTo(afValues, 0)
                        Return True
                    End If
                End With
            Next
            Return False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Function
    ''' <summary>
    ''' Saves a single sub-item's values under the settings' key. An empty array writes nothing.
    ''' </summary>
    Public Shared Sub SaveResult(ByVal oResult As CVotingResultBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByVal sSubItem As String, ByVal tSettings As TypeAnalyzeSettings, ByVal afValues() As Single)
        Const sPROC_NAME As String = "SaveResult"
        Dim sNativeInfo As String
        Dim tResults() As TypeResult
        Dim sResultItem As String

        sNativeInfo = String.Empty
        Try
            If afValues.Length = 0 Then Return

            sResultItem = sItem & TIIf(tSettings.nDynamicConfirmId <> 0, "_" & tSettings.nDynamicConfirmId.ToString, "") & "_" & CStr(tSettings.nLenBT)

            'prepare data
            ReDim tResults(0)
            tResults(0).sItem = sSubItem
            ' The caller's array is placed in the record as is, without a copy.
            tResults(0).afValues = afValues
            tResults(0).nNumValues = afValues.Length

            ' The stored result holds this one sub-item.
            oResult.SaveResults(nPeriodicity, nCompression, dDate, sResultItem, 1, tResults)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo)
        End Try
    End Sub
End Class
