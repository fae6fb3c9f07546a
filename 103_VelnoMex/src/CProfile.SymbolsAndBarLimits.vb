' Implements part of the IWorld contract for a trading profile: it persists group-trader and
' ETF-trader settings to the INI store, builds per-call analyze settings with the back-test end
' date resolved, and keeps the number of bars loaded per timeframe in line with the back-test
' period. Bar limits live in three places that these methods keep in step: the PeriodSettings
' table or the Timeframes INI section, the MinRecs of the matching goVote period, and
' goGlobals.LimitBarsDaily, which CalculateLimitBarDaily derives from those MinRecs. Symbol and
' group queries are passed straight to goWorld. Every member wraps its body in the same
' native-exception filter and logger.
Imports System.Runtime.InteropServices
Imports ZenveLor


Partial Public Class CProfile
    Implements ZenveLor.IWorld
    ''' <summary>
    ''' Writes one trader settings record to the INI file, choosing the ETF trader section or the
    ''' group trader section by bETF. Both sections use the same keys, so the reader of these values
    ''' must pick the section with the same flag.
    ''' </summary>
    Public Sub SaveGroupTraderSettings(ByVal bETF As Boolean, ByRef tSettings As ZenveLor.TypeGroupTraderSettings) Implements IWorld.SaveGroupTraderSettings

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim sSection As String

            If bETF Then
                sSection = PROFILE_SECT_ETFTRADER
            Else
                sSection = PROFILE_SECT_GROUPTRADER
            End If

            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_SORTFIELD, tSettings.sSortField)
            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_TOPCHARTS, tSettings.nTopCharts)
            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_LOOPBACK, tSettings.nLoopBack)
            ' The voting method enum is stored as its Integer value, so reading it back needs a
            ' cast to the enum.
            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_METHOD, CInt(tSettings.nVotingMethod))
            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_PERCENT, tSettings.fPercentage)
            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_ANALYZEALL, tSettings.bAnalyzeAll)
            moIni.SaveData(sSection, PROFILE_VOTING_ITEM_USENEW, tSettings.bUseNewAndReinforced)
            moIni.SaveData(sSection, PROFILE_VOTING_WEIGHTED, tSettings.bWeightedVoting)
            moIni.SaveData(sSection, PROFILE_ITEM_PLOTGROUPCHART, tSettings.bPlotGroupChart)
            moIni.SaveData(sSection, PROFILE_ITEM_FASTPLOT, tSettings.bFastPlotting)
            moIni.SaveData(sSection, PROFILE_ITEM_PLOTMAINSYMBOLONLY, tSettings.bPlotMainSymbolOnly)
            moIni.SaveData(sSection, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, tSettings.bRunStrategiesOnGroupSymbols)

            ' These five period keys are literal strings rather than profile constants, so any
            ' loader must spell them exactly the same way.
            moIni.SaveData(sSection, "CorrelationPeriods", tSettings.nCorrelationPeriods)
            moIni.SaveData(sSection, "CorrelationEMAPeriods", tSettings.nCorrelationEMAPeriods)
            moIni.SaveData(sSection, "CorrelationSecantPeriods", tSettings.nCorrelationSecantPeriods)
            moIni.SaveData(sSection, "BetaCorrelationPeriods", tSettings.nBetaCorrelationPeriods)
            moIni.SaveData(sSection, "RelativeStrengthPeriods", tSettings.nRelativeStrengthPeriods)


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Fills tSettings from the profile's stored settings for one analysis run and returns True
    ''' only when a floating back test moved the stored back-test end date, so the caller knows to
    ''' refresh dependent data.
    ''' </summary>
    Public Function GetAnalyzeSettings(ByVal oTP As INSTradePeriodPC, ByVal nMinPeriodicity As ZenveLor.enuPeriodicity, ByVal nMinCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings) As Boolean Implements IWorld.GetAnalyzeSettings

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Returning False by default also covers the error path: a caught exception leaves the
            ' function with False.
            GetAnalyzeSettings = False         'default
            ' An invalid periodicity means the caller has no timeframe of its own, so both
            ' periodicity and compression fall back to the profile minimum before a default trade
            ' period is looked up from them.
            If nMinPeriodicity = enuPeriodicity.enuPeriodInvalid Then
                nMinPeriodicity = mnMinPeriodicity
                nMinCompression = mnMinCompression
            End If
            If oTP Is Nothing Then
                oTP = GetDefaultTP(nMinPeriodicity, nMinCompression)
            End If


            '20080727 now always use exact fixed dates
            tSettings = mtSettings
            Dim dNow As Date = goGlobals.OT_Now     'current
            ' The market date is the trading date of the current time as reckoned by the trade
            ' period, so it can differ from the calendar date near a session boundary.
            tSettings.dMarketDate = oTP.MakeTradeDate(dNow)     'use trade period since SA tends to be EST
            tSettings.dStatsDate = tSettings.dMarketDate     'same
            ' Per-symbol back-test dates and optimize-as-needed are cleared on every call, so no
            ' caller value survives in them.
            tSettings.dSymBTStartDate = Nothing
            tSettings.dSymBTEndDate = Nothing
            tSettings.bOptimizeAsNeeded = False		'never passed in


            ' Floating mode recomputes the end date from the market date, the update timeframe and
            ' nLenFT. A changed value is written to the member settings and to the INI store so
            ' later calls and restarts see the same date.
            If mtSettings.bFloatingBacktest Then
                Dim dNewEndDate As Date = CalculateBTEndDate(oTP, tSettings.dMarketDate, mnUpdatePeriodicity, mnUpdateCompression, mtSettings.nLenFT)
                If tSettings.dBTEndDate <> dNewEndDate Then
                    tSettings.dBTEndDate = dNewEndDate
                    mtSettings.dBTEndDate = dNewEndDate		             'update global as well
                    moIni.SaveData("Time Periods", "BTEndDate", dNewEndDate)
                    GetAnalyzeSettings = True		'return local back-test end date changed to caller will force the updates as needed
                End If
                ' A date at or before 1/2/1970 counts as unset. Exit Try keeps a real date and
                ' skips the fallback. For example, if the computed date were the default Date, the
                ' caller would receive the market date instead, although the member and INI
                ' already hold the computed value and the function still returns True.
                If tSettings.dBTEndDate > #1/2/1970# Then
                    Exit Try			'ok
                End If
                tSettings.dBTEndDate = tSettings.dMarketDate
            Else
                ' Fixed mode always reports the configured fixed end date and never changes the
                ' stored settings or the return value.
                tSettings.dBTEndDate = tSettings.dBTFixedEndDate            'auto set here
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    Public Sub SetindIndicatorValue(ByVal sSymbol As String, ByVal sIndicator As String, ByVal fValue As Single) Implements ZenveLor.IWorld.SetindIcatorValue

        Dim sNativeExceptionInfo As String = String.Empty

        Try


            Throw New System.NotImplementedException("CProfile.SetindIcatorValue is not implemented")

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    Public Sub SetPosition(ByVal sSymbol As String, ByVal nValue As Integer) Implements ZenveLor.IWorld.SetPosition

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Throw New System.NotImplementedException("CProfile.SetPosition is not implemented")

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Passes the call to goWorld. If an exception is caught, the function returns 0 and atSymbols
    ''' is left as the callee left it.
    ''' </summary>
    Public Function GetAllSymbols(ByRef atSymbols() As ZenveLor.tSymbol) As Integer Implements IWorld.GetAllSymbols

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return goWorld.GetAllSymbols(atSymbols)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Same delegation as GetAllSymbols, but for groups, with 0 returned after a caught exception.
    ''' </summary>
    Public Function GetAllGroups(ByRef atGroups() As ZenveLor.tSymbol) As Integer Implements IWorld.GetAllGroups

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return goWorld.GetAllGroups(atGroups)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Delegates to goWorld for the main focus list groups, with 0 returned after a caught
    ''' exception.
    ''' </summary>
    Public Function GetMainFocusListGroups(ByRef atGroups() As ZenveLor.tSymbol) As Integer Implements IWorld.GetMainFocusListGroups

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Return goWorld.GetMainFocusListGroups(atGroups)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function
    ''' <summary>
    ''' Delegates to goWorld for the second focus list groups, with 0 returned after a caught
    ''' exception.
    ''' </summary>
    Public Function GetSecondFocusListGroups(ByRef atGroups() As ZenveLor.tSymbol) As Integer Implements IWorld.GetSecondFocusListGroups

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Return goWorld.GetSecondFocusListGroups(atGroups)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    Public Function GetMySymbols(ByRef atSymbols() As ZenveLor.tSymbol) As Integer Implements IWorld.GetMySymbols

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Throw New System.NotImplementedException("GetMySymbols not implemented in CProfile")

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    Public Sub ChartGroup(ByVal sGroup As String) Implements ZenveLor.IWorld.ChartGroup

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Throw New System.NotImplementedException("ChartGroup not implemented in CProfile")

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the names of strategy files in the Strategies folder that are switched on in the INI
    ''' Strategies section. If none qualify, the result is Nothing rather than an empty array,
    ''' because sList is only allocated when the first name is added.
    ''' </summary>
    Public Function GetEnabledStrategies() As String()

        Dim sEach As String
        Dim sNameOnly As String
        Dim sList() As String
        Dim nCnt As Integer

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Dir with a pattern starts the enumeration, and the Dir() call with no arguments at
            ' the loop end fetches the next match. An empty string ends the loop.
            sEach = Dir(AppPath() & "\Strategies\*.ots")
            Do While Len(sEach) > 0

                ' The extension is checked again, case-insensitively, so only names whose
                ' extension is exactly .ots are taken.
                If StrComp(System.IO.Path.GetExtension(sEach), ".ots", CompareMethod.Text) = 0 Then
                    sNameOnly = System.IO.Path.GetFileNameWithoutExtension(sEach)
                    ' Names longer than MAX_STRATEGY_LEN are skipped without notice, even if the
                    ' INI marks them enabled.
                    If Len(sNameOnly) <= MAX_STRATEGY_LEN Then
                        If moIni.LoadData("Strategies", sNameOnly, False) Then        'default is disabled
                            ' The array grows by one element per enabled strategy. This is
                            ' quadratic in copying, but strategy folders are enumerated once per
                            ' call.
                            ReDim Preserve sList(nCnt)
                            sList(nCnt) = sNameOnly
                            nCnt = nCnt + 1
                        End If
                    End If
                End If
                sEach = Dir()
            Loop

            GetEnabledStrategies = sList

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Sets the forecast length to zero in the member settings only. GetAnalyzeSettings passes
    ''' nLenFT to CalculateBTEndDate, so floating end dates computed after this call use a length of
    ''' zero. Nothing is written to the INI store.
    ''' </summary>
    Public Sub DisableFTInLabMode()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            mtSettings.nLenFT = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Applies a new bar count for one timeframe. It writes the PeriodSettings table first, then
    ''' the matching vote period's MinRecs, then LimitBarsDaily. That order matters because
    ''' CalculateLimitBarDaily reads the MinRecs just changed. If no row or vote period matches,
    ''' only LimitBarsDaily is recomputed.
    ''' </summary>
    Public Sub SetDataLoadLimit(ByVal nNumRec As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)

        Dim sSql As String
        Dim nCnt As Integer

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            'when they change the number of bars modify the DB setting
            sSql = "UPDATE PeriodSettings SET Bars=" & nNumRec & " WHERE Periodicity=" & CInt(nPeriodicity) & " AND Compression=" & nCompression
            goGlobals.gdbProfile.Execute(sSql)

            'also must adjust the votes since already initialized
            For nCnt = 0 To goVote.NumPeriods - 1
                If goVote(nCnt).Periodicity = nPeriodicity And goVote(nCnt).Compression = nCompression Then
                    goVote(nCnt).MinRecs = nNumRec
                    Exit For
                End If
            Next nCnt

            ' In end-of-day mode the daily limit becomes the largest vote requirement converted to
            ' daily bars. Any other mode pins it to 1.
            If ProfileMode = enuProfileMode.enuEOD Then
                goGlobals.LimitBarsDaily = CalculateLimitBarDaily        'fixed daily dataset size
            Else
                goGlobals.LimitBarsDaily = 1
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Returns how many bars of oTP must be loaded to cover the back test plus nNumRec bars, and
    ''' sets dStartDateAdjusted to the earliest date needed. If an early exit or a caught error
    ''' occurs, it returns nNumRec and leaves dStartDateAdjusted unchanged.
    ''' </summary>
    Public Function AdjustNumRecForTestPeriod(ByVal oTP As INSTradePeriodPC, ByVal nNumRec As Integer, dNow As Date, ByRef dStartDateAdjusted As Date) As Integer

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            AdjustNumRecForTestPeriod = nNumRec     'default

            If mtSettings.bFloatingBacktest Then
                ' The floating case measures dates on the update-timeframe trade period for the
                ' same symbol, exchange and country. If that period cannot be obtained, the count
                ' stays at nNumRec.
                Dim oTPD As INSTradePeriodPC = goTradePeriodMgr.GetReference(oTP.Symbol, oTP.Country, oTP.Exchange, mnUpdatePeriodicity, mnUpdateCompression, 0, Nothing)            'use daily TP since minute daily can be off
                If oTPD Is Nothing Then Exit Try
                Dim dStartDate As Date = oTPD.MakeTradeDate(dNow)            'most recent end date for starting time
                ' Steps nNumRec bars of oTP back from the latest update-timeframe trade date, then
                ' snaps that point to an update-timeframe trade date.
                Dim dStartTest As Date = oTP.DateBarsAfter(dStartDate, -nNumRec)		 'start at beginning of total range
                Dim dStartDateAdjusted1 As Date = oTPD.MakeTradeDate(dStartTest)
                ' Snapping can land earlier than the bar-based start. Only then is the count
                ' re-measured from the snapped date to dNow, which gives a count at least as large
                ' as needed. Otherwise nNumRec is kept.
                If dStartDateAdjusted1 < dStartTest Then
                    AdjustNumRecForTestPeriod = oTP.NumTradeBarsBetween(dStartDateAdjusted1, dNow)            'adjust old # required
                End If
                dStartDateAdjusted = dStartDateAdjusted1		'make sure updating enough for test period

            Else
                ' The fixed case uses the configured start date, but only if oTP accepts it. An
                ' invalid date leaves both the count and dStartDateAdjusted as they came in.
                If oTP.IsValidDate(mtSettings.dBTFixedStartDate) Then
                    'use actual start versus float backtest that usually uses a short history since just holding for price vs. histog changes
                    Dim dStartDate As Date = oTP.MakeTradeDate(mtSettings.dBTFixedStartDate)
                    Dim dStartTest As Date = oTP.DateBarsAfter(dNow, -nNumRec)		 'start at beginning of total range
                    ' When the fixed start is at or before the point nNumRec bars back, the load
                    ' must reach further. It starts 50 bars before the fixed start and counts from
                    ' there to dNow. For example, with nNumRec 500 and a fixed start 800 bars
                    ' back, loading begins about 850 bars back and the count becomes about 850.
                    If dStartDate <= dStartTest Then            'must be after the needed start
                        'add 50 extra records as buffer for analysis (used some dates like 4 to go back--that went back too far so add back 46 to add to the fixed test start
                        dStartDateAdjusted = oTP.DateBarsAfter(dStartDate, -50)             'must be this many bars back
                        AdjustNumRecForTestPeriod = oTP.NumTradeBarsBetween(dStartDateAdjusted, dNow)	'adjust new # required
                    Else
                        'otherwise backtest start is farther back then the end date affecting the worth calculations
                        dStartDateAdjusted = dStartTest
                    End If
                Else
                    'fixed date is invalid so there is no count to run (should not happen)
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Checks that the loaded bar counts cover the test period, lets ValidateNumberOfBarsLoadedEx
    ''' adjust them, and returns True if any count was adjusted. A warning box is shown unless
    ''' bSuppressWarnings is set.
    ''' </summary>
    Public Function ValidateNumberOfBarsLoaded(ByVal bSuppressWarnings As Boolean) As Boolean

        Dim nPeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short
        Dim nNumRecs As Integer
        Dim sSql As String
        Dim rs As DAO.Recordset
        Dim nNumRecsAdjusted As Integer

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ValidateNumberOfBarsLoaded = False         'init default
            ' End-of-day mode checks one timeframe only, the profile minimum. It uses that
            ' period's MinRecs when the period exists and LimitBarsDaily otherwise, so the message
            ' can report the single adjusted count.
            If ProfileMode = enuProfileMode.enuEOD Then
                nNumRecs = goGlobals.LimitBarsDaily         'default
                If PeriodExists(mnMinPeriodicity, mnMinCompression) Then
                    nNumRecs = GetPeriod(mnMinPeriodicity, mnMinCompression).MinRecs
                End If
                If ValidateNumberOfBarsLoadedEx(mnMinPeriodicity, mnMinCompression, nNumRecs, mtSettings, nNumRecsAdjusted) Then
                    If Not (bSuppressWarnings) Then MsgBox(TL("The total test period is longer than the amount of bars loaded." & vbNewLine & _
                     "The number of bars loaded has been adjusted to %1 in order to match the test period.", Format(nNumRecsAdjusted)), vbExclamation, TL("Not enough data"))
                    ValidateNumberOfBarsLoaded = True
                End If
            Else
                ' Other modes check every PeriodSettings row whose Use flag is nonzero.
                sSql = "SELECT * FROM PeriodSettings WHERE [Use]<>0"
                rs = goGlobals.gdbProfile.OpenRecordset(sSql)
                Do While Not (rs.EOF)
                    nPeriodicity = rs.Fields("Periodicity").Value      '20080426
                    nCompression = rs.Fields("Compression").Value
                    nNumRecs = rs.Fields("Bars").Value
                    ' Or, unlike OrElse, always evaluates its right side, so every row is
                    ' validated and adjusted even after an earlier row has already returned True.
                    ValidateNumberOfBarsLoaded = ValidateNumberOfBarsLoaded Or ValidateNumberOfBarsLoadedEx(nPeriodicity, nCompression, nNumRecs, mtSettings, nNumRecsAdjusted)
                    rs.MoveNext()
                Loop
                rs.Close()
                If ValidateNumberOfBarsLoaded Then
                    ' Several timeframes may have changed, so this message gives no count.
                    If Not (bSuppressWarnings) Then MsgBox(TL("The total test period is longer than the amount of bars loaded." & vbNewLine & _
                      "The number of bars loaded has been adjusted to match the test period."), vbExclamation, TL("Not enough data"))
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Does the same validation for timeframes kept in the INI Timeframes section. It caps each
    ''' adjusted count at nLimitBars, writes it back as BarsLoaded_n and copies it to the first
    ''' matching vote period. Unlike the other check, its warning cannot be suppressed.
    ''' </summary>
    Public Function ValidateNumberOfBarsLoadedVT(ByVal nPeriodFrom As ZenveLor.enuPeriodicity, ByVal nCompressionFrom As Short, ByVal nLimitBars As Integer) As Boolean

        Dim nPeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short
        Dim nNumRecsAdjusted As Integer
        Dim bAdjusted As Boolean

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim nBars As Integer
            Dim nCnt, nSize As Integer
            Dim sList As String = ""
            ' Without an INI store there is nothing to read, so False is returned before the
            ' profile is marked initialized.
            If moIni Is Nothing Then Return False
            mbInitialized = True		'mark as initialized now
            ' Timeframes are stored as indexed keys from 0 to NumTimeframes minus 1. Missing
            ' entries default to daily, compression 1 and LIMITBARSDAILYDEFAULT bars, and a
            ' missing count means no iterations.
            nSize = moIni.LoadData("Timeframes", "NumTimeframes", 0)
            For nCnt = 0 To nSize - 1
              nPeriodicity = moIni.LoadData("Timeframes", "Periodicity_" & nCnt, enuPeriodicity.enuPeriodDaily)
              nCompression = moIni.LoadData("Timeframes", "Compression_" & nCnt, 1)
              nBars = moIni.LoadData("Timeframes", "BarsLoaded_" & nCnt, LIMITBARSDAILYDEFAULT)
              If ValidateNumberOfBarsLoadedEx(nPeriodicity, nCompression, nBars, mtSettings, nNumRecsAdjusted) Then
                bAdjusted = True
              End If
              If bAdjusted Then

                ' For example, an adjustment to 12000 bars with nLimitBars 5000 stores 5000, so
                ' the loaded history may still be shorter than the test period.
                If nNumRecsAdjusted > nLimitBars Then      'cant grow too large or will kill speed and memory fast
                  nNumRecsAdjusted = nLimitBars
                End If
                moIni.SaveData("Timeframes", "BarsLoaded_" & nCnt, nNumRecsAdjusted)			'adjust how many bars to load per timeframe
                For nPeriodsCnt As Integer = 0 To goVote.NumPeriods - 1
                    If goVote(nPeriodsCnt).Periodicity = nPeriodicity And goVote(nPeriodsCnt).Compression = nCompression Then
                        goVote(nPeriodsCnt).MinRecs = nNumRecsAdjusted    'change size per vote
                        Exit For
                    End If
                Next nPeriodsCnt
              End If
            Next nCnt
            ValidateNumberOfBarsLoadedVT = bAdjusted
            If bAdjusted Then
                If sList.Length > 0 Then
                    sList = Left(sList, sList.Length - 2)
                End If
              MsgBox(TL("The total test period is longer than the amount of bars loaded." & vbNewLine & _
                   "The number of bars loaded has been adjusted to match the test period and no more than the max " & CStr(nLimitBars) & " bars. "), vbExclamation, TL("Not enough data"))
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Function

    Public Sub UpdatePlots() Implements ZenveLor.IWorld.UpdatePlots

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Throw New System.NotImplementedException("CProfile.UpdatePlots is not implemented")

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub


    ''' <summary>
    ''' Turns each vote period's MinRecs into an equivalent number of daily bars and returns the
    ''' largest, with a floor of 1. For example, a weekly period with compression 1 and MinRecs 200
    ''' needs 5 times 200, or 1000, daily bars. That beats a daily period with MinRecs 500, so the
    ''' result is 1000.
    ''' </summary>
    Private Function CalculateLimitBarDaily() As Integer

        Dim nCnt As Integer
        Dim sngTemp As Single

        CalculateLimitBarDaily = 1        'never less than 1 to prevent crash
        For nCnt = 0 To goVote.NumPeriods - 1
            Select Case goVote(nCnt).Periodicity
                Case enuPeriodicity.enuPeriodDaily
                    ' The factors approximate trading days: 5 per week, 22 per month, 65 per
                    ' quarter and 260 per year, each multiplied by the compression.
                    sngTemp = 1.0! * goVote(nCnt).Compression
                Case enuPeriodicity.enuPeriodWeekly
                    sngTemp = 5.0! * goVote(nCnt).Compression
                Case enuPeriodicity.enuPeriodMonthly
                    sngTemp = 22.0! * goVote(nCnt).Compression
                Case enuPeriodicity.enuPeriodQuarterly
                    sngTemp = 65.0! * goVote(nCnt).Compression
                Case enuPeriodicity.enuPeriodYearly
                    sngTemp = 260.0! * goVote(nCnt).Compression
                ' Periodicity values from -6 through -1 get a factor of 1, the same as any value
                ' not listed.
                Case -6 To -1
                    sngTemp = 1.0!	  'handled by intraday amounts (get all the data available)
                Case Else
                    sngTemp = 1.0!
            End Select
            ' Single is used so the product cannot overflow Integer during the multiplication. The
            ' assignment back to the Integer result rounds it.
            If sngTemp * goVote(nCnt).MinRecs > CalculateLimitBarDaily Then
                CalculateLimitBarDaily = sngTemp * goVote(nCnt).MinRecs
            End If
        Next nCnt

    End Function


End Class
