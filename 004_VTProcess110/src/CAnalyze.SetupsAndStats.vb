' Computes encoded "setup" strings that describe colored indicator columns across timeframes, and
' pushes voted and group statistics into signal objects and focus-list tables. Setup work flows
' from CalculateSetupAndDynamicTrendColumns to the strategy-level CalculateSetupColumn. That
' method has GetSetupForSignal and GetSetupForStrategy choose a setup name, then the data-level
' CalculateSetupColumn encodes it through GetEasyColorPC and BuildSuperSortString, and
' UpdateSetupData stores the result. Group statistics go from RunGroupSignalsPC into
' SetGroupSignalStats. UpdateFL compares current stats with caller-owned caches and writes only
' changed entries, filling a master query along the way. State is shared through globals such as
' goVote, goProfile and goEasySetupManager and through instance fields such as moData, matPCS and
' msSymbol.
#Region "Imports statements"
Imports System.io
Imports dao
Imports VTVotingEngine110
Imports ZenveLor
Imports VelnoMex
Imports VTPatternEngine110
Imports VTRTManager110
Imports QuariVex
Imports VTIndicators110

#End Region


Partial Public Class CAnalyze
    Implements IOTDataNotify, IAnalyze, IDisposable

    ''' <summary>
    ''' Returns False only when the data object, its series for this periodicity, or that series'
    ''' records are missing; otherwise it returns True whatever the per-strategy results are. The
    ''' empty strategy name is computed first, then each voting strategy in goVote order.
    ''' </summary>
    Private Function CalculateSetupAndDynamicTrendColumns(ByVal oData As CRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSaveInDatabase As Boolean) As Boolean
        Dim oDP As COTDPBase
        Dim sSetupData As String
        Dim nCount As Integer
        Dim dDate As Date

        If oData Is Nothing Then Return False

        oDP = oData.DPObject(nPeriodicity, nCompression)
        If oDP Is Nothing Then Return False

        If oDP.NumRec = 0 Then Return False

        ' With the offset off, dDate stays the default Date, which GetEasyColorPC treats as "use
        ' the last record" instead of looking up a date.
        dDate = TIIf(goTransform.OffsetEnabled, goTransform.OffsetDate, Nothing)
        Call CalculateSetupColumn(oDP, "", nPeriodicity, nCompression, bSaveInDatabase, dDate)

        For nCount = 0 To goVote.NumStrategies - 1
            Call CalculateSetupColumn(oDP, goVote.Strategy(nCount), nPeriodicity, nCompression, bSaveInDatabase, dDate)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Resolves which setup applies to this strategy and timeframe, encodes its columns for the
    ''' series, and passes the string on for storage. Always returns True, even when no setup
    ''' applies and the encoded string is empty.
    ''' </summary>
    Private Function CalculateSetupColumn(ByVal oDP As COTDPBase, ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSaveInDatabase As Boolean, ByVal dDate As Date) As Boolean

        Dim sSetup As String
        Dim sSetupData As String

        'Why is this on a Strategy level? and not on a Pattern level...
        sSetup = GetSetupForSignal(sStrategy, nPeriodicity, nCompression)
        sSetupData = CalculateSetupColumn(oDP, dDate, sSetup)
        Call UpdateSetupData(sSetupData, sStrategy, nPeriodicity, nCompression, bSaveInDatabase)
        Return True

    End Function

    Private Sub UpdateSetupData(ByVal sSetupData As String, ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSaveInDatabase As Boolean)

        ' Persisting happens only when SetSetupData reports True and a database save was
        ' requested. An empty strategy name is stored as "All Strategies". A strategy that matches
        ' goVote.BestStrategy, compared case-insensitively, is written a second time under the
        ' empty name.
        If SetSetupData(sStrategy, nPeriodicity, nCompression, sSetupData) = True Then
            If bSaveInDatabase = True Then
                UpdateProfileSetupData(TIIf(sStrategy.Length > 0, sStrategy, "All Strategies"), nPeriodicity, nCompression, sSetupData, False)
                If String.Compare(sStrategy, goVote.BestStrategy, True) = 0 Then
                    UpdateProfileSetupData("", nPeriodicity, nCompression, sSetupData, False)
                End If
            End If
        End If

    End Sub

    Private Sub UpdateProfileSetupData(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSetupData As String, ByVal bDSS As Boolean)

    End Sub

    ''' <summary>
    ''' Resolves the series for a possibly different symbol and timeframe, and returns oDP unchanged
    ''' when sSymbol is empty and nTimeframe is zero.
    ''' </summary>
    Private Function GetDTSymbolAndTimeframe(ByVal oDP As CNSDPBase, ByVal bSymbol As Boolean, ByVal sSymbol As String, ByVal nTimeframe As Integer, ByVal nPeriodIndex As Integer, ByVal aoPeriods() As CPeriod) As CNSDPBase
    
        Dim oPeriod As CPeriod
    
        If sSymbol <> "" Or nTimeframe <> 0 Then
            ' sSymbol is honored only when bSymbol is True; otherwise the current series' symbol
            ' is kept even if sSymbol is non-empty.
            sSymbol = CStr(IIf(bSymbol AndAlso sSymbol.Length > 0, sSymbol, oDP.Symbol))
            Dim nCompression As Short
            Dim nPeriodicity As enuPeriodicity
            If nTimeframe <> 0 Then
    
                ' Codes up to 3, negatives included, are offsets from nPeriodIndex in aoPeriods.
                ' For example, nPeriodIndex 2 with nTimeframe -1 selects aoPeriods(1), and an
                ' index past either end returns Nothing.
                If nTimeframe <= 3 Then
                    Dim nNewPeriod As Integer
                    nNewPeriod = nPeriodIndex + nTimeframe
                    If nNewPeriod < 0 Or nNewPeriod >= aoPeriods.Length Then Return Nothing
                    oPeriod = aoPeriods(nNewPeriod)
                Else
                    ' Codes 4 to 9 map to fixed periods: 5, 15, 30 and 60 minutes, then daily,
                    ' then weekly.
                    Select Case nTimeframe
                    Case 4
                        oPeriod = New CPeriod(enuPeriodicity.enuPeriodMinutes, 5)
                    Case 5
                        oPeriod = New CPeriod(enuPeriodicity.enuPeriodMinutes, 15)
                    Case 6
                        oPeriod = New CPeriod(enuPeriodicity.enuPeriodMinutes, 30)
                    Case 7
                        oPeriod = New CPeriod(enuPeriodicity.enuPeriodMinutes, 60)
                    Case 8
                        oPeriod = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    Case 9
                        oPeriod = New CPeriod(enuPeriodicity.enuPeriodWeekly, 1)
                    End Select
                End If
                nPeriodicity = oPeriod.Periodicity
                nCompression = oPeriod.Compression
            Else
                ' Timeframe 0 keeps the current periodicity and compression, so only the symbol
                ' can change.
                nPeriodicity = oDP.Periodicity
                nCompression = oDP.Compression
            End If
    
            oDP = oDP.GetDPEx(sSymbol, Nothing, Nothing, enuSymbolType.enuSymbolTypeInvalid, nPeriodicity, nCompression)
    
        End If
    
        Return oDP
    
    End Function

    ''' <summary>
    ''' Layout of the result: sortprefix:setupname:field:field..., where each field is
    ''' ordinal/timeframe code/highest rank/rule triggered/color. An all-periods column holds
    ''' several such groups joined by "|". Returns "" when no setup name is given, the setup is
    ''' unknown, or it has no columns.
    ''' </summary>
    Private Function CalculateSetupColumn(ByVal oDP As COTDPBase, ByVal dDate As Date, ByVal sSetup As String) As String 'Returns setup and setup data that needs to be saved
        Dim nNewPeriod As Integer
        Dim aoPeriods() As CPeriod
        Dim anSort As List(Of Integer)
        Dim nIndex As Integer
        Dim nColor As Integer
        Dim nRuleTriggered As Integer
        Dim oBarDP As COTDPBase
        Dim oPeriod As CPeriod
        Dim sSetupData As String
        Dim oEasySetup As IEasySetup
        Dim nCount As Integer
        Dim nRank As Integer
        Dim sHighestRank As String
        Dim sRank As String
        Dim sColor As String
        Dim sSortCode As String
        Dim sSortCodes As String

        If sSetup = "" Then Return ""
        If goEasySetupManager.TryGetSetup(sSetup, oEasySetup) = False Then Return ""

        sSetupData = ""
        anSort = New List(Of Integer)(oEasySetup.Columns.Count)

        ' aoPeriods receives the loaded list of timeframes, and each column's Timeframe value
        ' indexes into it.
        Call goGlobals.Utility.LoadPCs(aoPeriods)

        For Each oColumn As IEasySetupColumn In oEasySetup.Columns

            ' A timeframe at or past the end of the period list yields an empty field (":"), which
            ' keeps the column's position but adds no sort digit.
            If oColumn.Timeframe < aoPeriods.Length Then
                ' A negative timeframe means the column is evaluated on every loaded period.
                If oColumn.Timeframe < 0 Then
                    sColor = ""
                    For nNewPeriod = 0 To aoPeriods.Length - 1
                        oPeriod = aoPeriods(nNewPeriod)

                        ' The passed series is reused when its period matches; otherwise the
                        ' series is fetched from moData.
                        If oDP.Periodicity = oPeriod.Periodicity And oDP.Compression = oPeriod.Compression Then
                            oBarDP = oDP
                        Else
                            oBarDP = moData.DPObject(oPeriod.Periodicity, oPeriod.Compression)
                        End If

                        ' Highest rank inverts the color index: color 2 gives rank 8 and color 7
                        ' gives rank 3. When no color is available, rank 5 and color 5 serve as
                        ' the neutral values, with empty rule and sort fields.
                        If GetEasyColorPC(oBarDP, oColumn, dDate, nRuleTriggered, nColor) = True Then
                            sSortCode = nColor.ToString
                            sRank = nRuleTriggered.ToString
                            nRank = 10 - nColor
                            sHighestRank = nRank.ToString
                        Else
                            sHighestRank = "5"
                            sRank = ""
                            sSortCode = ""
                            nColor = 5
                        End If

                        sColor = sColor & oColumn.Ordinal & "/" & goEasySetupManager.CodeTimeframe(oPeriod.Periodicity, oPeriod.Compression) & "/" & sHighestRank & "/" & sRank & "/" & sSortCode & "|"
                        'It's a hack job so we want to make sure it's only doing this with the active timeframe being analyzed. 
                        If oPeriod.Periodicity = goGlobals.MainPeriodicity AndAlso oPeriod.Compression = goGlobals.MainCompression Then
                            ' Only the main-periodicity result of an all-periods column feeds the
                            ' sort codes, so each column contributes at most one sort digit.
                            sSortCodes = sSortCodes & sHighestRank
                            anSort.Add(nColor)
                        End If
                    Next
                    ' Drops the last "|" separator, then closes the column field with ":".
                    sSetupData = sSetupData & sColor.Remove(sColor.Length - 1) & ":"
                Else
                    oPeriod = aoPeriods(oColumn.Timeframe)
                    If oDP.Periodicity = oPeriod.Periodicity And oDP.Compression = oPeriod.Compression Then
                        oBarDP = oDP
                    Else
                        oBarDP = moData.DPObject(oPeriod.Periodicity, oPeriod.Compression)
                    End If

                    If GetEasyColorPC(oBarDP, oColumn, dDate, nRuleTriggered, nColor) = True Then
                        sSortCode = nColor.ToString
                        sRank = nRuleTriggered.ToString
                        nRank = 10 - nColor
                        sHighestRank = nRank.ToString
                    Else
                        sHighestRank = "5"
                        sRank = ""
                        sSortCode = ""
                        nColor = 5
                    End If

                    sSetupData = sSetupData & oColumn.Ordinal & "/" & goEasySetupManager.CodeTimeframe(oPeriod.Periodicity, oPeriod.Compression) & "/" & sHighestRank & "/" & sRank & "/" & sSortCode & ":"
                    sSortCodes = sSortCodes & sHighestRank
                    anSort.Add(nColor)
                End If
            Else
                sSetupData = sSetupData & ":"
            End If
        Next

        ' Example: two fixed columns colored 2 and 7 give sSortCodes "83" and a super sort of
        ' "331", so the result starts "33183:" followed by the setup name and the fields without
        ' their trailing colon. sSortCodes starts as Nothing, which VB concatenation treats as
        ' empty.
        If sSetupData.Length > 0 Then
            'Want to get rid of the trailing : at the end of this string. 
            sSortCodes = BuildSuperSortString(anSort.ToArray) & sSortCodes
            sSetupData = sSortCodes & ":" & sSetup & ":" & sSetupData.Remove(sSetupData.Length - 1)
        End If

        Return sSetupData
    End Function

    ''' <summary>
    ''' Maps each color to a class digit: below 5 gives "3", exactly 5 gives "2", and above 5 gives
    ''' "1". Every digit except the last is written twice, so n colors yield 2n-1 characters; for
    ''' example, [2, 5, 7] gives "33221". An empty array gives "".
    ''' </summary>
    Private Function BuildSuperSortString(ByVal anColors() As Integer) As String
        Dim nCount As Integer
        Dim sSortString As String

        sSortString = ""
        If anColors.Length = 0 Then Return ""

        For nCount = 0 To anColors.Length - 1
            sSortString = sSortString & TIIf(anColors(nCount) < 5, "3", TIIf(anColors(nCount) = 5, "2", "1"))
            If nCount + 1 < anColors.Length Then
                sSortString = sSortString & TIIf(anColors(nCount) < 5, "3", TIIf(anColors(nCount) = 5, "2", "1"))
            End If
        Next

        Return sSortString

    End Function

    ''' <summary>
    ''' With a non-default dDate, the bar is the record found for that date, and the method fails if
    ''' that record is outside 0..NumRec-1; with the default date, the last record is used. The
    ''' column's GetColor fills the rule and color index by reference and decides the return value.
    ''' </summary>
    Private Function GetEasyColorPC(ByVal oDP As COTDPBase, ByVal oColumn As IEasySetupColumn, ByVal dDate As Date, ByRef nRuleTriggered As Integer, ByRef nColorIndex As Integer) As Boolean
        Dim nRec As Integer

        If oDP Is Nothing Then Return False

        If dDate <> Nothing Then
            nRec = oDP.FindRecordByDate(dDate)
            If nRec < 0 OrElse nRec > oDP.NumRec - 1 Then Return False
        Else
            nRec = oDP.NumRec - 1
        End If

        Return oColumn.GetColor(oDP, nRec, nRuleTriggered, nColorIndex)

    End Function

    ''' <summary>
    ''' Returns "" when no setups exist or the timeframe has no signal slot. When signals or voted
    ''' statistics are missing or show no signal, it returns the fallback, which is the default
    ''' setup only if UseDefaultSetupWhenNoSignal is set.
    ''' </summary>
    Private Function GetSetupForSignal(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Dim nSignalIndex As Integer
        Dim oSignals As INSVotingSignals
        Dim tStrategies As TSTATS
        Dim sSetup As String

        If goEasySetupManager.Setups.Count = 0 Then Return "" 'or could be error condition?

        nSignalIndex = PCRecord(nPeriodicity, nCompression, False) 'want to get which perspective and then the signals for that perspective.
        If nSignalIndex < 0 Then Return "" 'hmmm..what about trends
        sSetup = TIIf(goEasySetupManager.UseDefaultSetupWhenNoSignal, goEasySetupManager.DefaultSetup, "")

        If matPCS(nSignalIndex).oSignals Is Nothing Then Return sSetup
        ' An empty strategy name uses the combined signals of the timeframe; a named strategy uses
        ' its child signals.
        If sStrategy.Length = 0 Then 'get the best strategy/signals/etc for this data set
            oSignals = matPCS(nSignalIndex).oSignals
        Else
            oSignals = matPCS(nSignalIndex).oSignals.GetSignals(sStrategy)
        End If

        If oSignals Is Nothing Then Return sSetup

        oSignals.VotedStatistics(nPeriodicity, nCompression, tStrategies)
        If tStrategies.SigType = 0 Or tStrategies.sStrategy = "" Then Return sSetup

        ' A named strategy is looked up by its own name; for the combined signals, the strategy
        ' picked by the vote is used instead.
        Return GetSetupForStrategy(TIIf(Not sStrategy.Length = 0, sStrategy, tStrategies.sStrategy))

    End Function

    ''' <summary>
    ''' Unlike the fallback in GetSetupForSignal, this returns the default setup unconditionally
    ''' when the strategy is unknown or has no setup of its own.
    ''' </summary>
    Private Function GetSetupForStrategy(ByVal sStrategy As String) As String
        Dim oStrategy As CStrategyBlockBase
        Dim sReturnSetup As String

        oStrategy = goVote.GetStrategyByUniqueId(sStrategy)
        If oStrategy Is Nothing Then Return goEasySetupManager.DefaultSetup

        sReturnSetup = oStrategy.Setup
        If sReturnSetup <> "" Then Return sReturnSetup

        Return goEasySetupManager.DefaultSetup

    End Function

    ''' <summary>
    ''' Keeps the low 24 bits and reads red from bits 16-23, green from 8-15 and blue from 0-7. The
    ''' tests run in order and the first match wins; equal components fall through to 5. For
    ''' example, &amp;H808000 (red 128, green 128, blue 0) hits the green-equals-red branch and
    ''' gives 4, while &amp;H00FF00 matches only the green-largest test and gives 9.
    ''' </summary>
    Private Function GetColorSortValueEx(ByVal nColor As Integer) As Integer
        Dim nRed As Integer
        Dim nGreen As Integer
        Dim nBlue As Integer
        Dim nReturnSort As Integer

        nColor = nColor And 16777215                        'sets the last 8 bits to zero since this is windows dependent code
        nRed = ((nColor \ 65536) Mod 256)
        nGreen = ((nColor \ 256) Mod 256)
        nBlue = ((nColor \ 1) Mod 256)

        nReturnSort = 5 'indecisive
        If nBlue = nRed And nRed > nGreen Then
            nReturnSort = 2 '(light yellow)
        ElseIf nBlue = nGreen And nGreen > nRed Then
            nReturnSort = 3 '(light cyan)
        ElseIf nGreen = nRed And nRed > nBlue Then
            nReturnSort = 4 '(light magenta)
        ElseIf nBlue > nRed And nBlue > nGreen Then
            nReturnSort = 1 '(most saturated)
        ElseIf nGreen > nBlue And nGreen > nRed Then
            nReturnSort = 9 '(strong green)
        ElseIf nRed > nBlue And nRed > nGreen Then
            nReturnSort = 8 '(strong red)
        End If

        GetColorSortValueEx = nReturnSort

    End Function

    ''' <summary>
    ''' Computes group statistics for each strategy enabled on this timeframe and then for "All
    ''' Strategies", writing each into its signal object. Does nothing when the data, series,
    ''' records or signal slot are missing.
    ''' </summary>
    Private Sub RunGroupSignalsPC(ByVal oPeriod As CPeriod, ByVal oSignals As INSVotingSignals) 'PC
        Dim nCount As Integer
        Dim oDP As COTDPBase
        Dim nSignalIndex As Integer
        Dim tStrategies As TSTATS
        Dim tSetup As TypeGroupTraderSettings

        If moData Is Nothing Then Return

        oDP = moData.DPObject(oPeriod.Periodicity, oPeriod.Compression)
        If oDP Is Nothing Then
            Exit Sub
        End If
        If oDP.NumRec = 0 Then Exit Sub

        nSignalIndex = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
        If nSignalIndex < 0 Then Exit Sub 'should not happen

        'For the Symbol Type we 1st need to check if this is one member of an ETF taskgroup az we can use group trader Functions
        Dim oDP1 As IOTRTData = moData
        ' ETF symbols load their own group trader settings. tSetup.bRunStrategiesOnGroupSymbols
        ' then decides whether vote lines are replaced or only the group fields are merged.
        If moData.IsETFSymbol Then
            goProfile.LoadGroupTraderSettings(True, tSetup)
        Else
            goProfile.LoadGroupTraderSettings(False, tSetup)
        End If

        For nCount = 0 To goVote.NumStrategies - 1
            If goVote.IsTimeFrameEnabledForStrategy(goVote.Strategy(nCount), oPeriod.Periodicity, oPeriod.Compression) = True Then
                goProcess.ProcessMajor = TL("%1: Calculating %2 Group's Statistics for %3...", msSymbol, oPeriod.DescriptionTL, goVote.Strategy(nCount))
                ' The callback fills tStrategies by reference, and those values go straight into
                ' SetGroupSignalStats.
                goOTProcessCallback.CalculateGroupStatisticsPC(msSymbol, msCountry, msExchange, mnSymbolType, oDP1.SymbolClass, oDP1.RelativeSymbol, oPeriod.Periodicity, oPeriod.Compression, goVote.Strategy(nCount), False, tSetup, tStrategies)
                Call SetGroupSignalStats(oSignals, oPeriod, goVote.Strategy(nCount), oDP.NumRec, Not tSetup.bRunStrategiesOnGroupSymbols, tStrategies)
                ' Lets pending events run between strategies so a long pass stays responsive.
                goProcess.DoEvents(True)
            End If
        Next

        ' The combined "All Strategies" pass runs whichever strategies are enabled.
        goProcess.ProcessMajor = TL("%1: Calculating %2 Group's Statistics for %3...", msSymbol, oPeriod.DescriptionTL, "All Strategies")
        goOTProcessCallback.CalculateGroupStatisticsPC(msSymbol, msCountry, msExchange, mnSymbolType, oDP1.SymbolClass, oDP1.RelativeSymbol, oPeriod.Periodicity, oPeriod.Compression, "All Strategies", False, tSetup, tStrategies)
        Call SetGroupSignalStats(oSignals, oPeriod, "All Strategies", oDP.NumRec, Not tSetup.bRunStrategiesOnGroupSymbols, tStrategies)


    End Sub

    ''' <summary>
    ''' An empty name or "All Strategies", compared case-insensitively, targets the combined signal
    ''' object; any other name targets that strategy's child and exits if the child is absent.
    ''' </summary>
    Private Sub SetGroupSignalStats(ByVal oSignals As INSVotingSignals, ByVal oPeriod As CPeriod, ByVal sStrategy As String, ByVal nNumRecs As Integer, ByVal bSetVoteLineSignals As Boolean, ByRef groupStats As TSTATS)
        Dim nCount As Integer
        Dim nNumGroupSigs As Integer
        Dim alTurningPoints As Short()
        Dim anPoints As Short()
        Dim alGSig() As Integer
        Dim anBars() As Integer
        Dim anLines() As Short
        Dim bIsBestStrategy As Boolean
        Dim oStats As TSTATS
        Dim oChildSignals As INSVotingSignals

        If sStrategy = "" Or StrComp(sStrategy, "All Strategies", CompareMethod.Text) = 0 Then
            oChildSignals = oSignals
            bIsBestStrategy = True
        Else
            oChildSignals = oSignals.GetSignals(sStrategy)
        End If

        If oChildSignals Is Nothing Then Exit Sub

        ' In replace mode, the signals below the target are cleared (for the combined object, each
        ' strategy's own children). The vote line is then rebuilt from the group signal, and the
        ' full group stats replace the voted statistics.
        If bSetVoteLineSignals = True Then
            If bIsBestStrategy = True Then
                For nCount = 0 To oChildSignals.NumChildSignals - 1
                    oChildSignals.ChildSignals(nCount).NumChildSignals = 0
                Next
            Else
                oChildSignals.NumChildSignals = 0
            End If

            ' With no group signal or no records, SetVoteLine receives zero signals and
            ' unallocated arrays.
            If groupStats.lGSig <> 0 And nNumRecs > 0 Then
                ' At most one group signal is recorded, placed on the last bar.
                ReDim alGSig(0 To 0)
                ReDim anBars(0 To 0)
                ReDim anPoints(0 To nNumRecs - 1)

                alGSig(0) = groupStats.lGSig
                ' The single signal sits on the last bar; for example, 250 records put it on bar
                ' 249.
                anBars(0) = nNumRecs - 1
                anPoints(nNumRecs - 1) = 0

                nNumGroupSigs = 1
            Else
                nNumGroupSigs = 0
            End If

            oChildSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, nNumRecs, nNumGroupSigs, alGSig, anBars, alTurningPoints, anLines)
            oChildSignals.SetVotedStatistics(oPeriod.Periodicity, oPeriod.Compression, groupStats)
        Else
            ' In merge mode, the signal keeps its own voted statistics and only the group signal
            ' and its count are overwritten.
            oChildSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, oStats)
            oStats.lGSig = groupStats.lGSig
            oStats.fGSigCount = groupStats.fGSigCount

            oChildSignals.SetVotedStatistics(oPeriod.Periodicity, oPeriod.Compression, oStats)

        End If
    End Sub
    ''' <summary>
    ''' Writes focus-list data for one timeframe, but only where stats changed. tStrategyStats and
    ''' colStats are caller-owned caches of the last written stats, with colStats keyed by child
    ''' UniqueId plus "All Strategies". They are updated here so later calls can skip unchanged
    ''' entries.
    ''' </summary>
    Friend Sub UpdateFL(ByVal oSignals As INSVotingSignals, ByVal oPeriod As CPeriod, ByVal oDP As COTDPBase, ByVal oTP As INSTradePeriodPC, ByRef tSettings As TypeAnalyzeSettings, ByVal oPatternInfo As CPatternInfo, ByRef tStrategyStats As TSTATS, ByVal colStats As SortedList(Of String, TSTATS), ByVal bGroupStats As Boolean, ByVal bDSS As Boolean, ByVal nDSSRankRegularFL As Integer)
        Dim bNewSignal As Boolean
        Dim bContainsKey As Boolean
        Dim colNewStats As SortedList(Of String, TSTATS)
        Dim tStats As TSTATS
        Dim tEmptyStats As TSTATS
        Dim nCount As Integer
        Dim oChildSignals As INSVotingSignals
        Dim qdfMaster As QueryDef
        Dim sSQLMaster As String
        Dim sStrategy As String
        Dim bSaveDSS As Boolean
        Dim tCompareStats As TSTATS

        colNewStats = New SortedList(Of String, TSTATS)
        oChildSignals = oSignals.GetSignals(goVote.BestStrategy)
        ' The best-strategy row and the master query exist only at main periodicity. At other
        ' timeframes qdfMaster stays Nothing and per-strategy writes go without it.
        If oDP.Periodicity = goGlobals.MainPeriodicity AndAlso oDP.Compression = goGlobals.MainCompression Then 'doesn't make sense to have FL or KCM tables at anything but main periodicity.
            If oChildSignals Is Nothing = False Then
                oChildSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
                If EqualStatsFL(tStats, tStrategyStats) = False Then
                    If goProfile.FLUsesDSSView = bDSS Then
                        SetFieldsForSignals("", oPeriod.Periodicity, oPeriod.Compression, bDSS, False, bGroupStats, tStats, Nothing)
                    End If

                    ' The cache is updated even when a DSS view mismatch skips the write, so the
                    ' same stats are not retried on the next call.
                    tStrategyStats = tStats
                End If
            Else 'erase the FL data.
                ' Without best-strategy signals, empty stats are written to clear the row.
                SetFieldsForSignals("", oPeriod.Periodicity, oPeriod.Compression, bDSS, False, bGroupStats, tEmptyStats, Nothing)
            End If

            qdfMaster = goProfile.Get_MasterStrategyQuery(oPeriod.Periodicity, oPeriod.Compression, oSignals, bDSS)
        Else
            qdfMaster = Nothing
        End If

        For nCount = 0 To oSignals.NumChildSignals - 1
            oChildSignals = oSignals.ChildSignals(nCount)
            oChildSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
            ' A child counts as new when it is absent from the cache or EqualStatsFL reports a
            ' difference; only then is it queued in colNewStats and cached.
            bContainsKey = colStats.ContainsKey(oChildSignals.UniqueId)
            If bContainsKey = True Then
                tCompareStats = colStats(oChildSignals.UniqueId)
                bNewSignal = EqualStatsFL(tStats, tCompareStats) = False
            Else
                bNewSignal = True
            End If

            If bNewSignal = True Then
                colNewStats.Add(oChildSignals.UniqueId, tStats)
                ' SortedList.Add throws on an existing key, so the old entry is removed first.
                If bContainsKey = True Then colStats.Remove(oChildSignals.UniqueId)
                colStats.Add(oChildSignals.UniqueId, tStats)
            End If

            If goProfile.EnableDataForReports = True Then
                bSaveDSS = tSettings.bDSSEnabled
                ' The DSS flag is forced to bDSS so SaveOrders writes the requested view, and the
                ' caller's value is restored right after.
                tSettings.bDSSEnabled = bDSS
                oChildSignals.SaveOrders(oDP, goProfile.Name, oPeriod.Periodicity, oPeriod.Compression, tSettings)
                tSettings.bDSSEnabled = bSaveDSS
            End If
        Next

        ' Each enabled strategy falls into one of three cases. Changed stats get a full write.
        ' Unchanged cached stats only set that strategy's master query parameter. Strategies with
        ' no stats at all get empty stats. Disabled strategies are cleared without the master
        ' query.
        For nCount = 0 To goVote.NumStrategies - 1
            sStrategy = goVote.Strategy(nCount)
            If goVote.IsTimeFrameEnabledForStrategy(sStrategy, oPeriod.Periodicity, oPeriod.Compression) = True Then
                If colNewStats.ContainsKey(sStrategy) = True Then
                    tStats = colNewStats(sStrategy)
                    SetFieldsForSignals(sStrategy, oPeriod.Periodicity, oPeriod.Compression, bDSS, False, bGroupStats, tStats, qdfMaster) 'we know it's a new signal so don't need to cross reference to the table. 
                ElseIf colStats.ContainsKey(sStrategy) = True Then
                    If qdfMaster Is Nothing = False Then
                        tStats = colStats(sStrategy)
                        qdfMaster.Parameters("par" & sStrategy).Value = MaskSignal(tStats.sig, tStats.DaysInSig)
                    End If
                Else
                    SetFieldsForSignals(sStrategy, oPeriod.Periodicity, oPeriod.Compression, bDSS, False, bGroupStats, tEmptyStats, qdfMaster) 'set signals to 0 for all of the trade periods for which there is no signal.
                End If
            Else
                SetFieldsForSignals(sStrategy, oPeriod.Periodicity, oPeriod.Compression, bDSS, False, bGroupStats, tEmptyStats, Nothing) 'set signals to 0 for all of the trade periods for which there is no signal.
            End If
        Next
        ' The combined signals go through the same cache check under the key "All Strategies" and
        ' are written without the master query.
        oSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
        bContainsKey = colStats.ContainsKey("All Strategies")
        If bContainsKey = True Then
            tCompareStats = colStats("All Strategies")
            bNewSignal = EqualStatsFL(tStats, tCompareStats) = False
        Else
            bNewSignal = True
        End If

        If bNewSignal = True Then
            SetFieldsForSignals("All Strategies", oPeriod.Periodicity, oPeriod.Compression, bDSS, False, bGroupStats, tStats, Nothing)
            If bContainsKey = True Then colStats.Remove("All Strategies")
            colStats.Add("All Strategies", tStats)
        End If

        If goProfile.EnableDataForReports = True Then
            bSaveDSS = tSettings.bDSSEnabled
            tSettings.bDSSEnabled = bDSS
            oSignals.SaveOrders(oDP, goProfile.Name, oPeriod.Periodicity, oPeriod.Compression, tSettings)
            tSettings.bDSSEnabled = bSaveDSS
        End If

        ' The master query runs once, after every strategy parameter has been set, with the symbol
        ' identity parameters filled last.
        If qdfMaster Is Nothing = False Then
            qdfMaster.Parameters("parSYMBOL").Value = msSymbol
            qdfMaster.Parameters("parCOUNTRY").Value = msCountry
            qdfMaster.Parameters("parEXCHANGE").Value = msExchange
            qdfMaster.Parameters("parSYMBOLTYPE").Value = mnSymbolType
            qdfMaster.Execute()
        End If

        ' Records when the signals were last written.
        mdUpdatedSignals = goGlobals.OT_Now

    End Sub

    ''' <summary>
    ''' Runs only in lab dump mode. It updates pattern stats and, when LabShowPatterns is on, the
    ''' focus-list pattern tables.
    ''' </summary>
    Private Sub UpdatePSLab(ByVal oDP As COTDPBase, ByVal dStartDate As Date, ByVal oTP As INSTradePeriodPC, ByVal bDSS As Boolean)
        If goGlobals.LabmodeDump = False Then Exit Sub

        Call modPatterns.UpdatePSStats(oDP, dStartDate, oTP)

        Dim nPower As enuPatternPower
        If goGlobals.LabShowPatterns = True Then
            Call UpdateSymbolPatternStats(oDP, nPower)
        End If


    End Sub

    ''' <summary>
    ''' The table name comes from the strength; for example, strength 3 gives "PatternStats3".
    ''' dToday is computed only when both lab flags are on and the strength is 1 to 5; otherwise it
    ''' stays the default Date.
    ''' </summary>
    Private Sub UpdateSymbolPatternStats(ByVal oDP As INSDP, ByVal nStrength As enuPatternPower)
        Dim dToday As Date
        Dim sTableName As String
        Dim sFLTable As String
        Dim nCount As Integer

        sTableName = "PatternStats" & CInt(nStrength)
        goProcess.ProcessMajor = TL("Updating FocusList Table with Patterns")
        If goGlobals.LabModeBegin And goGlobals.LabShowPatterns And nStrength < 6 And nStrength > 0 Then
            dToday = goTradePeriodMgr.MakeTradeDate(oDP.Country, oDP.Exchange, goGlobals.OT_Now, oDP.Period.BasePeriodicity, oDP.Period.BaseCompression)
        End If

        ' The plain FocusList table is updated only at main periodicity.
        If oDP.Periodicity = goGlobals.MainPeriodicity AndAlso oDP.Compression = goGlobals.MainCompression Then
            Call UpdateSymbolPatternStatsFL(oDP, "FocusList", sTableName, dToday, nStrength)
        End If

        For nCount = 0 To goVote.NumStrategies - 1
            ' Example name: strategy "X" with periodicity value 2 and compression 15 gives
            ' "FocusList_X_2_15". With ProcessDSS on, a "-DSS" twin is updated as well.
            sFLTable = "FocusList_" & goVote.Strategy(nCount) & "_" & CInt(oDP.Periodicity) & "_" & CInt(oDP.Compression)
            Call UpdateSymbolPatternStatsFL(oDP, sFLTable, sTableName, dToday, nStrength)

            If goProfile.ProcessDSS = True Then
                Call UpdateSymbolPatternStatsFL(oDP, sFLTable & "-DSS", sTableName, dToday, nStrength)
            End If
        Next

        ' The combined "All Strategies" table follows the same naming and DSS rule.
        sFLTable = "FocusList_" & "All Strategies" & "_" & CInt(oDP.Periodicity) & "_" & CInt(oDP.Compression)
        Call UpdateSymbolPatternStatsFL(oDP, sFLTable, sTableName, dToday, nStrength)

        If goProfile.ProcessDSS = True Then
            Call UpdateSymbolPatternStatsFL(oDP, sFLTable & "-DSS", sTableName, dToday, nStrength)
        End If

        goProcess.ProcessMajor = TL("Done Updating FocusList Table with Patterns")

    End Sub
End Class
