' Reads, queries and drops the GA's stored tables: one rules table per side named by RulesTable,
' the per-side _Info-L/_Info-S iteration curves and the _Data-L/_Data-S sample tables. Public
' methods open their own connection through Connect, and any exception that passes
' FilterNativeException is logged instead of raised, so ByRef outputs may be left partly set. SQL
' conditions are built by GetSQLFilter, LookupFilter and Threshold, then counted by Lookup or
' CountRows. LoadGrid must run before DisplayRuleInfo, because it fills mdtRules and mnGridGenes,
' which DisplayRuleInfo reads.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

''' <summary>
''' Reading, looking up and deleting what PerformTraining and the block stored: the KB, the
''' fitness curves and the samples.
''' </summary>
Partial Public Class CGeneticAlgorithm

    ''' <summary>
    ''' Filled by LoadGrid and read by DisplayRuleInfo; Nothing when the table was missing or
    ''' loading failed.
    ''' </summary>
    Private mdtRules As DataTable
    ''' <summary>
    ''' Number of gene columns DisplayRuleInfo lists, capped by LoadGrid at mnGenes.
    ''' </summary>
    Private mnGridGenes As Integer

    ''' <summary>Whether each side has a KB, and whether samples were collected.</summary>
    Public Sub CheckKBs(ByRef bLong As Boolean, ByRef bShort As Boolean, ByRef bSamples As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            Using oConn As VelnoMex.CADOConnection = Connect()
                ' A missing table counts as 0 rows, so its side reports False instead of failing.
                bLong = CountRows(oConn, RulesTable(msName, True), Nothing) > 0
                bShort = CountRows(oConn, RulesTable(msName, False), Nothing) > 0
                ' Samples count as present if either side's data table has any row.
                bSamples = CountRows(oConn, msName & "_Data-L", Nothing) > 0 OrElse CountRows(oConn, msName & "_Data-S", Nothing) > 0
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The same for the KB of dDate, with a line on each side's KB and one on the search settings.
    ''' </summary>
    Public Sub CheckKBs(ByVal dDate As Date, ByRef bLong As Boolean, ByRef bShort As Boolean, ByRef bSamples As Boolean, _
                        ByRef sInfoLong As String, ByRef sInfoShort As String, ByRef sInfoKB As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nIterations As Integer

            ' The dateless overload opens its own connection, so bLong and bShort reflect KBs of
            ' any date, not just dDate.
            CheckKBs(bLong, bShort, bSamples)
            ' The ByRef strings are cleared so a side with no rules for dDate returns an empty
            ' line, not the caller's old value.
            sInfoLong = ""
            sInfoShort = ""
            sInfoKB = ""
            Using oConn As VelnoMex.CADOConnection = Connect()
                For Each bSide As Boolean In New Boolean() {True, False}
                    Dim nRules As Integer = CountRows(oConn, RulesTable(msName, bSide), dDate)
                    If nRules = 0 Then Continue For
                    ' GetNoOfIterations resets nIterations to 0 on each call, so the value does
                    ' not carry over from the long side to the short side.
                    GetNoOfIterations(bSide, dDate, nIterations)
                    ' The ? placeholder is bound to dDate, so the best fitness shown comes from
                    ' the same date's rules as the count.
                    Dim sInfo As String = TL("%1 KB: %2 rules found in %3 iterations, best fitness %4.", IIf(bSide, TL("Long"), TL("Short")), nRules, nIterations, _
                        Command(oConn, "SELECT MAX([Fitness]) FROM [" & RulesTable(msName, bSide) & "] WHERE [Date] = ?", dDate).ExecuteScalar()) & vbCrLf
                    If bSide Then sInfoLong = sInfo Else sInfoShort = sInfo
                Next
            End Using
            If bLong Or bShort Then
                sInfoKB = TL("%1 genes of %2 bins, population %3, mutation rate %4%.", mnGenes, mnDiscretization, mnPopulationSize, mnMutationRate)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Counts for each side the KB rules of dDate that pass the lookup and the gene statements
    ''' (SQL on the rules table), the signals they give (their hits) and the samples the signals
    ''' come from (the triggers).
    ''' </summary>
    Public Sub CheckKBs(ByVal tLookup As TypeGALookup, ByVal dDate As Date, ByVal sLongGenes As String, ByVal sShortGenes As String, _
                        ByRef nLongTriggers As Integer, ByRef bLongKB As Boolean, ByRef nLongRules As Integer, ByRef nLongSignals As Integer, _
                        ByRef bShortKB As Boolean, ByRef nShortRules As Integer, ByRef nShortSignals As Integer, ByRef nShortTriggers As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Using oConn As VelnoMex.CADOConnection = Connect()
                ' Rule existence is checked for dDate only, while the trigger counts on the next
                ' lines cover every row of the sample tables.
                bLongKB = CountRows(oConn, RulesTable(msName, True), dDate) > 0
                bShortKB = CountRows(oConn, RulesTable(msName, False), dDate) > 0
                nLongTriggers = CountRows(oConn, msName & "_Data-L", Nothing)
                nShortTriggers = CountRows(oConn, msName & "_Data-S", Nothing)
                ' Each side gets its own gene statement; with Standard as the lookup, GetSQLFilter
                ' omits only a threshold whose type equals Standard.
                Lookup(oConn, True, LookupFilter(tLookup, dDate, enuGALookupType.Standard, sLongGenes), nLongRules, nLongSignals)
                Lookup(oConn, False, LookupFilter(tLookup, dDate, enuGALookupType.Standard, sShortGenes), nShortRules, nShortSignals)
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The condition on the rules table for the lookup's enabled thresholds, but nLookup's own, and
    ''' for the rule number filter and, for a dynamic GA, the date. Empty when nothing applies.
    ''' </summary>
    Public Function GetSQLFilter(ByVal tLookup As TypeGALookup, ByVal dDate As Date, ByVal bLong As Boolean, ByVal nLookup As enuGALookupType) As String
        ' Conditions are collected here and joined with AND at the end.
        Dim asWhere As New List(Of String)

        With tLookup
            ' Each enabled threshold is added unless it is nLookup's own, which lets AdjustFilter
            ' vary that threshold while keeping all the others.
            If .EnableMinPPT And nLookup <> enuGALookupType.enuPPT Then asWhere.Add(Threshold(enuGALookupType.enuPPT, .MinPPT))
            If .EnableMinHitRate And nLookup <> enuGALookupType.enuHR Then asWhere.Add(Threshold(enuGALookupType.enuHR, .MinHitRate))
            If .EnableMinAPR And nLookup <> enuGALookupType.enuAPR Then asWhere.Add(Threshold(enuGALookupType.enuAPR, .MinAPR))
            If .EnableMinHits And nLookup <> enuGALookupType.enuHits Then asWhere.Add(Threshold(enuGALookupType.enuHits, .MinHits))
            If .EnableMaxDeviation And nLookup <> enuGALookupType.enuStDev Then asWhere.Add(Threshold(enuGALookupType.enuStDev, .MaxDeviation))
            If .EnableMinUniqueness And nLookup <> enuGALookupType.enuUniqueness Then asWhere.Add(Threshold(enuGALookupType.enuUniqueness, .MinUniqueness))
            If .EnableMinSNR And nLookup <> enuGALookupType.enuSNR Then asWhere.Add(Threshold(enuGALookupType.enuSNR, .MinSNR))
            If .EnableMinExcursion And nLookup <> enuGALookupType.enuExcursion Then asWhere.Add(Threshold(enuGALookupType.enuExcursion, .MinExcursion))
            If .EnableMinWildersRisk And nLookup <> enuGALookupType.enuWildersRisk Then asWhere.Add(Threshold(enuGALookupType.enuWildersRisk, .MinWildersRisk))
            If .EnableMinNumActiveGenes And nLookup <> enuGALookupType.enuActiveGenes Then asWhere.Add(Threshold(enuGALookupType.enuActiveGenes, .MinNumActiveGenes))
            If .EnableMaxNumActiveGenes And nLookup <> enuGALookupType.enuMaxActiveGenes Then asWhere.Add(Threshold(enuGALookupType.enuMaxActiveGenes, .MaxNumActiveGenes))
            If .EnableMinBarsInTrade And nLookup <> enuGALookupType.enuMinBarsInTrade Then asWhere.Add(Threshold(enuGALookupType.enuMinBarsInTrade, .MinBarsInTrade))
            If .EnableMaxBarsInTrade And nLookup <> enuGALookupType.enuMaxBarsInTrade Then asWhere.Add(Threshold(enuGALookupType.enuMaxBarsInTrade, .MaxBarsInTrade))
        End With
        ' Restricts the condition to one rule number when rule filtering is on.
        If mbFilterRuleNumberEnabled Then asWhere.Add("[Rule] = " & mnFilterRuleNumber)
        ' Only a dynamic GA filters by date, written as a #MM/dd/yyyy HH:mm:ss# literal in the
        ' invariant culture; a static GA gets no date condition, so rows of every date match.
        If mbDynamic Then asWhere.Add("[Date] = #" & dDate.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#")

        ' With nothing enabled this returns an empty string, which Where turns into no WHERE
        ' clause.
        Return String.Join(" AND ", asWhere.ToArray())
    End Function

    ''' <summary>
    ''' Finds the value of nLookup's threshold that brings the signals per 1000 triggers of both
    ''' sides nearest to fDesiredSignals, among the values the KB rules hold. False without rules.
    ''' </summary>
    Public Function AdjustFilter(ByVal tLookup As TypeGALookup, ByVal dDate As Date, ByVal nLookup As enuGALookupType, _
                                 ByVal sLongGenes As String, ByVal sShortGenes As String, ByVal fDesiredSignals As Single, _
                                 ByVal nTriggers As Integer, ByRef fValue As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' The sorted set merges duplicate values from both sides and iterates them in
            ' ascending order.
            Dim afCandidates As New SortedSet(Of Single)
            ' Starting at infinity guarantees the first candidate is taken.
            Dim fBestDistance As Double = Double.PositiveInfinity
            Dim nRules, nSignals, nTotal As Integer

            ' Standard tests no single column to vary, and without triggers the signals-per-1000
            ' rate would divide by zero.
            If nLookup = enuGALookupType.Standard Or nTriggers <= 0 Then Return False
            Using oConn As VelnoMex.CADOConnection = Connect()
                For Each bSide As Boolean In New Boolean() {True, False}
                    If Not oConn.TableExists(RulesTable(msName, bSide)) Then Continue For
                    ' Candidates are the distinct values of nLookup's column among rules that pass
                    ' every other filter and the side's gene statement.
                    Dim dtValues As DataTable = oConn.GetDataTable("SELECT DISTINCT [" & LookupColumn(nLookup) & "] FROM [" & RulesTable(msName, bSide) & "]" & _
                        Where(LookupFilter(tLookup, dDate, nLookup, IIf(bSide, sLongGenes, sShortGenes))), RulesTable(msName, bSide))
                    For Each oRow As DataRow In dtValues.Rows
                        afCandidates.Add(CSng(oRow(0)))
                    Next
                Next
                ' Each candidate costs one count query per side, so the work grows with the number
                ' of distinct values.
                For Each fCandidate As Single In afCandidates
                    nTotal = 0
                    For Each bSide As Boolean In New Boolean() {True, False}
                        Dim sFilter As String = LookupFilter(tLookup, dDate, nLookup, IIf(bSide, sLongGenes, sShortGenes))
                        ' The candidate is added as nLookup's own threshold on top of the other
                        ' conditions.
                        sFilter &= IIf(sFilter.Length > 0, " AND ", "") & Threshold(nLookup, fCandidate)
                        Lookup(oConn, bSide, sFilter, nRules, nSignals)
                        nTotal += nSignals
                    Next
                    ' Example: with 2000 triggers and 30 signals from both sides, the rate is 30 /
                    ' 2000 × 1000 = 15; if 20 are desired, the distance is 5. The strict < keeps
                    ' the smaller candidate when two candidates tie.
                    If Math.Abs(nTotal / nTriggers * 1000 - fDesiredSignals) < fBestDistance Then
                        fBestDistance = Math.Abs(nTotal / nTriggers * 1000 - fDesiredSignals)
                        fValue = fCandidate
                    End If
                Next
            End Using
            ' With no candidates, fValue is left untouched and False is returned; a logged
            ' exception also returns False.
            Return afCandidates.Count > 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>The last iteration stored for the side's search of dDate.</summary>
    Public Sub GetNoOfIterations(ByVal bLong As Boolean, ByVal dDate As Date, ByRef nIterations As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sInfo As String = msName & IIf(bLong, "_Info-L", "_Info-S")
            ' Starts at 0 so a missing table, or no rows for dDate, yields 0.
            nIterations = 0
            Using oConn As VelnoMex.CADOConnection = Connect()
                If oConn.TableExists(sInfo) Then
                    Dim oMax As Object = Command(oConn, "SELECT MAX([Iteration]) FROM [" & sInfo & "] WHERE [Date] = ?", dDate).ExecuteScalar()
                    ' MAX over no matching rows returns DBNull, which leaves the 0.
                    If Not IsDBNull(oMax) AndAlso oMax IsNot Nothing Then nIterations = CInt(oMax)
                End If
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each side's curves of dDate: the best fitness and the KB size per iteration, from index 1.
    ''' The arrays stay Nothing for a side that was not searched.
    ''' </summary>
    Public Sub GetFitness(ByVal dDate As Date, ByRef nIterations As Integer, ByRef anRulesFound() As Integer, ByRef afFitness() As Single, _
                          ByRef nIterationsShort As Integer, ByRef anRulesFoundShort() As Integer, ByRef afFitnessShort() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            Using oConn As VelnoMex.CADOConnection = Connect()
                ' Both sides share one connection; a side without an info table comes back with 0
                ' iterations and Nothing arrays.
                ReadCurves(oConn, True, dDate, nIterations, anRulesFound, afFitness)
                ReadCurves(oConn, False, dDate, nIterationsShort, anRulesFoundShort, afFitnessShort)
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>The window end dates a dynamic GA has KBs for, oldest first. False when there are none.</summary>
    Public Function GetTrainedDates(ByVal sUniqueID As String, ByRef adDates() As Date) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' A sorted set merges the dates of both sides' tables, removes duplicates and keeps
            ' them oldest first.
            Dim adFound As New SortedSet(Of Date)
            Using oConn As VelnoMex.CADOConnection = Connect()
                For Each bSide As Boolean In New Boolean() {True, False}
                    ' Tables are named from sUniqueID rather than msName, so another GA's KBs can
                    ' be listed.
                    If Not oConn.TableExists(RulesTable(sUniqueID, bSide)) Then Continue For
                    For Each oRow As DataRow In oConn.GetDataTable("SELECT DISTINCT [Date] FROM [" & RulesTable(sUniqueID, bSide) & "]", RulesTable(sUniqueID, bSide)).Rows
                        adFound.Add(CDate(oRow(0)))
                    Next
                Next
            End Using
            ' adDates is set to Nothing before returning False, so the caller never sees a stale
            ' array.
            adDates = Nothing
            If adFound.Count = 0 Then Return False
            adDates = New Date(adFound.Count - 1) {}
            adFound.CopyTo(adDates)
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Drops both sides' rules tables entirely, for every date, not one date's KB.
    ''' </summary>
    Public Sub DeleteKBs()
        DropTables(RulesTable(msName, True), RulesTable(msName, False))
    End Sub

    Public Sub DeleteInfoTable(ByVal bLong As Boolean)
        ' Drops the side's iteration curves for every date.
        DropTables(msName & IIf(bLong, "_Info-L", "_Info-S"))
    End Sub

    Public Sub DeleteSamples()
        ' Drops both sides' sample tables; a missing table is skipped by DropTables.
        DropTables(msName & "_Data-L", msName & "_Data-S")
    End Sub

    ''' <summary>Reads the side's KB of dDate for DisplayRuleInfo, which shows its first nGenes genes.</summary>
    Public Sub LoadGrid(ByVal sUniqueID As String, ByVal nGenes As Integer, ByVal bLong As Boolean, ByVal dDate As Date)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Cleared first so a missing table or a failed load makes DisplayRuleInfo report the
            ' rule as absent, instead of showing the previous grid.
            mdtRules = Nothing
            ' Capped at mnGenes so DisplayRuleInfo never asks for a Gene column beyond those the
            ' KB has.
            mnGridGenes = Math.Min(nGenes, CInt(mnGenes))
            Using oConn As VelnoMex.CADOConnection = Connect()
                If oConn.TableExists(RulesTable(sUniqueID, bLong)) Then
                    mdtRules = New DataTable
                    ' A static GA matches only rows stored under Date.MinValue; a dynamic GA
                    ' matches rows stored under dDate.
                    mdtRules.Load(Command(oConn, "SELECT * FROM [" & RulesTable(sUniqueID, bLong) & "] WHERE [Date] = ? ORDER BY [Rule]", IIf(mbDynamic, dDate, Date.MinValue)).ExecuteReader())
                End If
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>Shows a KB rule that LoadGrid read: its bins and statistics.</summary>
    Public Sub DisplayRuleInfo(ByVal nRule As Integer, ByVal bLong As Boolean, ByVal anSigTypes() As Integer, ByVal bDynamic As Boolean, _
                               ByVal dStartDate As Date, ByVal dEndDate As Date)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim aoRows() As DataRow = Nothing
            ' The Select finds the rule's rows in memory, with no new query.
            If mdtRules IsNot Nothing Then aoRows = mdtRules.Select("[Rule] = " & nRule)
            If aoRows Is Nothing OrElse aoRows.Length = 0 Then
                MsgBox(TL("Rule %1 is not in the knowledge base.", nRule), MsgBoxStyle.Exclamation, TL("Rule Information"))
                Exit Sub
            End If
            ' If the rule number occurs more than once, only the first row is shown.
            With aoRows(0)
                Dim sInfo As String = TL("%1 rule %2", IIf(bLong, TL("Long"), TL("Short")), nRule)
                If bDynamic Then sInfo &= TL(" (%1 to %2)", dStartDate.ToShortDateString(), dEndDate.ToShortDateString())
                sInfo &= vbCrLf
                For i As Integer = 1 To mnGridGenes
                    ' A stored -1 shows as Don't Care; any other value is a zero-based bin shown
                    ' one higher, so a stored 2 shows as bin 3.
                    sInfo &= TL("Gene %1: %2", i, IIf(CInt(.Item("Gene" & i)) = -1, TL("Don't Care"), TL("bin %1", CInt(.Item("Gene" & i)) + 1))) & vbCrLf
                Next
                sInfo &= vbCrLf & TL("Fitness: %1\nHits: %2\nProfit per Trade: %3\nHit Rate: %4\nAPR: %5\nSignal to Noise Ratio: %6\nStd. Deviation: %7\nExcursion: %8\nWilders Risk: %9\nBars in Trade: %10\nUniqueness: %11", _
                    .Item("Fitness"), .Item("Hits"), .Item("Profit"), .Item("HitRate"), .Item("APR"), .Item("SNR"), .Item("StDeviation"), _
                    .Item("Excursion"), .Item("WildersRisk"), .Item("AvgBarsInTrade"), .Item("Uniqueness"))
                MsgBox(sInfo, MsgBoxStyle.Information, TL("Rule Information"))
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ' The rules table column a lookup type tests.
    Private Shared Function LookupColumn(ByVal nLookup As enuGALookupType) As String
        ' Maps each lookup type to the rules table column its threshold tests, for both Threshold
        ' and AdjustFilter's candidate query.
        Select Case nLookup
            Case enuGALookupType.enuPPT : Return "Profit"
            Case enuGALookupType.enuHR : Return "HitRate"
            Case enuGALookupType.enuAPR : Return "APR"
            Case enuGALookupType.enuHits : Return "Hits"
            Case enuGALookupType.enuStDev : Return "StDeviation"
            Case enuGALookupType.enuUniqueness : Return "Uniqueness"
            Case enuGALookupType.enuSNR : Return "SNR"
            Case enuGALookupType.enuExcursion : Return "Excursion"
            Case enuGALookupType.enuWildersRisk : Return "WildersRisk"
            ' Both active-gene lookups test the same column; Threshold makes one a minimum and the
            ' other a maximum.
            Case enuGALookupType.enuActiveGenes, enuGALookupType.enuMaxActiveGenes : Return "ActiveGenes"
            ' Both bars-in-trade lookups fall here, as does any type not listed above.
            Case Else : Return "AvgBarsInTrade"
        End Select
    End Function

    ' The standard deviation, the most active genes and the longest trade are maxima; the rest minima.
    Private Shared Function Threshold(ByVal nLookup As enuGALookupType, ByVal fValue As Single) As String
        ' Standard deviation, the most active genes and the longest trade are upper limits, and
        ' every other lookup type is a lower limit.
        Dim bMax As Boolean = (nLookup = enuGALookupType.enuStDev Or nLookup = enuGALookupType.enuMaxActiveGenes Or nLookup = enuGALookupType.enuMaxBarsInTrade)
        ' Example: enuStDev with 2.5 gives [StDeviation] <= followed by 2.5 as NumericToUS writes
        ' it, while enuHR gives [HitRate] >=.
        Return "[" & LookupColumn(nLookup) & "] " & IIf(bMax, "<=", ">=") & " " & VelnoMex.modDBUtils.NumericToUS(fValue)
    End Function

    ' The lookup filter of dDate, for the stored date of a static GA too, with the gene statement.
    Private Function LookupFilter(ByVal tLookup As TypeGALookup, ByVal dDate As Date, ByVal nLookup As enuGALookupType, ByVal sGenes As String) As String
        Dim sFilter As String = GetSQLFilter(tLookup, dDate, True, nLookup)
        ' The caller's gene statement is ANDed onto the threshold conditions, or stands alone when
        ' there are none.
        If Not String.IsNullOrEmpty(sGenes) Then sFilter &= IIf(sFilter.Length > 0, " AND ", "") & sGenes
        Return sFilter
    End Function

    Private Shared Function Where(ByVal sFilter As String) As String
        ' Adds WHERE only for a non-empty condition, so an empty filter selects the whole table.
        Return IIf(sFilter.Length > 0, " WHERE " & sFilter, "")
    End Function

    ' Rules of a side that pass sFilter, and the sum of their hits.
    Private Sub Lookup(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal sFilter As String, ByRef nRules As Integer, ByRef nSignals As Integer)
        nRules = 0
        nSignals = 0
        ' A missing table gives 0 rules and 0 signals.
        If Not oConn.TableExists(RulesTable(msName, bLong)) Then Exit Sub
        Dim dtCount As DataTable = oConn.GetDataTable("SELECT COUNT(*), SUM([Hits]) FROM [" & RulesTable(msName, bLong) & "]" & Where(sFilter), RulesTable(msName, bLong))
        nRules = CInt(dtCount.Rows(0)(0))
        ' SUM over no matching rows is DBNull, so signals stay 0 when COUNT is 0.
        If Not IsDBNull(dtCount.Rows(0)(1)) Then nSignals = CInt(dtCount.Rows(0)(1))
    End Sub

    ' Rows of a table (0 when it is missing), of one date when oDate is given.
    Private Shared Function CountRows(ByVal oConn As VelnoMex.CADOConnection, ByVal sTable As String, ByVal oDate As Object) As Integer
        If Not oConn.TableExists(sTable) Then Return 0
        ' Nothing means every date is counted; otherwise only rows with the given date are
        ' counted.
        If oDate Is Nothing Then Return CInt(oConn.ExecuteScalar("SELECT COUNT(*) FROM [" & sTable & "]"))
        Return CInt(Command(oConn, "SELECT COUNT(*) FROM [" & sTable & "] WHERE [Date] = ?", oDate).ExecuteScalar())
    End Function

    Private Sub ReadCurves(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal dDate As Date, ByRef nIterations As Integer, ByRef anRulesFound() As Integer, ByRef afFitness() As Single)
        ' Reads one side's curve and is shared by GetFitness for both sides.
        Dim sInfo As String = msName & IIf(bLong, "_Info-L", "_Info-S")
        ' Outputs are reset first so a side with no table or no rows returns 0 and Nothing.
        nIterations = 0
        anRulesFound = Nothing
        afFitness = Nothing
        If Not oConn.TableExists(sInfo) Then Exit Sub
        Dim dtInfo As New DataTable
        dtInfo.Load(Command(oConn, "SELECT [Iteration], [Fitness], [RulesFound] FROM [" & sInfo & "] WHERE [Date] = ? ORDER BY [Iteration]", dDate).ExecuteReader())
        If dtInfo.Rows.Count = 0 Then Exit Sub
        ' Because of the ORDER BY, the last row holds the highest iteration, which sizes both
        ' arrays.
        nIterations = CInt(dtInfo.Rows(dtInfo.Rows.Count - 1)(0))
        ' The arrays run from 0 to nIterations, so iterations 1 to 50 give 51 elements; index 0
        ' and any iteration without a row stay 0.
        ReDim anRulesFound(nIterations)
        ReDim afFitness(nIterations)
        For Each oRow As DataRow In dtInfo.Rows
            afFitness(CInt(oRow(0))) = CSng(oRow(1))
            anRulesFound(CInt(oRow(0))) = CInt(oRow(2))
        Next
    End Sub

    Private Sub DropTables(ByVal ParamArray asTables() As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Using oConn As VelnoMex.CADOConnection = Connect()
                For Each sTable As String In asTables
                    ' Checking for the table first lets this drop any subset of the tables without
                    ' failing on one that is missing.
                    If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
                Next
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
