Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices

''' <summary>
''' The search: PerformTraining evolves a population of rules, keeps the best ones that meet the
''' constraints in the KB and stores the KB and the fitness of each iteration.
''' </summary>
Partial Public Class CGeneticAlgorithm

    ''' <summary>The caller measures the rule on its samples and sets tStats.Fitness (higher is better).</summary>
    Public Event Fitness(ByVal anRule() As Integer, ByRef tStats As TypeRuleStats)

    ''' <summary>After each iteration: the best fitness of every iteration so far (from index 1).</summary>
    Public Event Run(ByVal nIteration As Integer, ByVal afFitness() As Single)

    Private Structure TypeKBRule
        Public anGenes() As Integer
        Public tStats As TypeRuleStats
        Public fUniqueness As Single
        Public nActiveGenes As Integer
    End Structure

    Private moKB As List(Of TypeKBRule)
    Private mbQuit As Boolean
    Private moRandom As New Random()

    Public Sub Quit(ByVal bStop As Boolean)
        mbQuit = bStop
    End Sub

    ''' <summary>
    ''' Searches the rules of one side and replaces that side's KB and fitness curve for dDate
    ''' (Date.MinValue for a static GA). Each iteration rates the population, sorts it, keeps the
    ''' better half and fills the other half with children of two survivors: genes up to a random
    ''' cut from one parent, the rest from the other, each gene then changed at random with
    ''' MutationRate percent. After Reinitialize iterations without a new KB rule all but the best
    ''' are drawn afresh. Returns True when Quit stopped it.
    ''' </summary>
    Public Function PerformTraining(ByVal bLong As Boolean, ByVal dDate As Date) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nPop As Integer = Math.Max(2, CInt(mnPopulationSize))
            Dim nSurvivors As Integer = (nPop + 1) \ 2
            Dim anPop(nPop - 1)() As Integer
            Dim afFit(nPop - 1) As Single
            Dim abValid(nPop - 1) As Boolean
            Dim anOrder(nPop - 1) As Integer
            Dim afBest As New List(Of Single)
            Dim anFound As New List(Of Integer)
            Dim nIteration As Integer
            Dim nStale As Integer
            Dim i As Integer

            mbQuit = False
            moKB = New List(Of TypeKBRule)
            afBest.Add(0)
            anFound.Add(0)
            For i = 0 To nPop - 1
                anPop(i) = NewRule()
            Next

            Do
                nIteration += 1
                Dim bNewRule As Boolean = False
                For i = 0 To nPop - 1
                    Dim tStats As New TypeRuleStats
                    RaiseEvent Fitness(anPop(i), tStats)
                    afFit(i) = tStats.Fitness
                    abValid(i) = MeetsConstraints(tStats)
                    If abValid(i) AndAlso AddToKB(anPop(i), tStats) Then bNewRule = True
                    anOrder(i) = i
                Next

                ' Rules that meet the constraints rank before those that do not, then by fitness.
                Array.Sort(anOrder, Function(a As Integer, b As Integer)
                                        If abValid(a) <> abValid(b) Then Return IIf(abValid(a), -1, 1)
                                        Return afFit(b).CompareTo(afFit(a))
                                    End Function)
                afBest.Add(afFit(anOrder(0)))
                anFound.Add(moKB.Count)
                RaiseEvent Run(nIteration, afBest.ToArray())
                If Not ZenveLor.modMain.goProcess Is Nothing Then ZenveLor.modMain.goProcess.DoEvents(True)

                If mbQuit OrElse (Not mbManual AndAlso nIteration >= mnIterations) Then Exit Do

                nStale = IIf(bNewRule, 0, nStale + 1)
                Dim bRenew As Boolean = mnReinitialize > 0 AndAlso nStale >= mnReinitialize
                Dim anNext(nPop - 1)() As Integer
                anNext(0) = anPop(anOrder(0))
                For i = 1 To nPop - 1
                    If bRenew Then
                        anNext(i) = NewRule()
                    ElseIf i < nSurvivors Then
                        anNext(i) = anPop(anOrder(i))
                    Else
                        anNext(i) = Child(anNext(moRandom.Next(nSurvivors)), anNext(moRandom.Next(nSurvivors)))
                    End If
                Next
                If bRenew Then nStale = 0
                anPop = anNext
            Loop

            SaveKB(bLong, dDate, afBest, anFound)

            Return mbQuit

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Function RandomGene() As Integer
        If mbDontCare Then Return moRandom.Next(-1, mnDiscretization)
        Return moRandom.Next(0, mnDiscretization)
    End Function

    Private Function NewRule() As Integer()
        Dim anRule(mnGenes - 1) As Integer
        For i As Integer = 0 To mnGenes - 1
            anRule(i) = RandomGene()
        Next
        Return Repair(anRule)
    End Function

    Private Function Child(ByVal anFather() As Integer, ByVal anMother() As Integer) As Integer()
        Dim anRule(mnGenes - 1) As Integer
        Dim nCut As Integer = moRandom.Next(1, Math.Max(2, CInt(mnGenes)))
        For i As Integer = 0 To mnGenes - 1
            anRule(i) = IIf(i < nCut, anFather(i), anMother(i))
            If moRandom.Next(100) < mnMutationRate Then anRule(i) = RandomGene()
        Next
        Return Repair(anRule)
    End Function

    ''' <summary>Turns don't-care genes on until the rule has ConstraintMinNumActiveGenes of them.</summary>
    Private Function Repair(ByVal anRule() As Integer) As Integer()
        Do While ActiveGenes(anRule) < Math.Min(CInt(Math.Max(mnMinNumActiveGenes, 1S)), anRule.Length)
            anRule(moRandom.Next(anRule.Length)) = moRandom.Next(0, mnDiscretization)
        Loop
        Return anRule
    End Function

    Private Shared Function ActiveGenes(ByVal anRule() As Integer) As Integer
        Dim nActive As Integer
        For Each nGene As Integer In anRule
            If nGene <> -1 Then nActive += 1
        Next
        Return nActive
    End Function

    Private Function MeetsConstraints(ByVal tStats As TypeRuleStats) As Boolean
        If mbMinProfitEnabled AndAlso tStats.Profit < mfMinProfit Then Return False
        If mbMinAPREnabled AndAlso tStats.APR < mfMinAPR Then Return False
        If mbMinHitsEnabled AndAlso tStats.Hits < mnMinHits Then Return False
        If mbMinHitRateEnabled AndAlso tStats.HitRate < mfMinHitRate Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Uniqueness is the percent of the rule's active genes that the most alike KB rule does not
    ''' share. A rule already in the KB is not added again; a full KB swaps its worst rule for a
    ''' fitter one.
    ''' </summary>
    Private Function AddToKB(ByVal anRule() As Integer, ByVal tStats As TypeRuleStats) As Boolean
        Dim tRule As New TypeKBRule
        Dim nWorst As Integer = -1
        Dim nShared As Integer
        Dim nMostShared As Integer

        tRule.anGenes = CType(anRule.Clone(), Integer())
        tRule.tStats = tStats
        tRule.nActiveGenes = ActiveGenes(anRule)
        For k As Integer = 0 To moKB.Count - 1
            nShared = 0
            For i As Integer = 0 To anRule.Length - 1
                If anRule(i) <> -1 AndAlso anRule(i) = moKB(k).anGenes(i) Then nShared += 1
            Next
            If nShared = tRule.nActiveGenes AndAlso tRule.nActiveGenes = moKB(k).nActiveGenes Then Return False
            nMostShared = Math.Max(nMostShared, nShared)
            If nWorst < 0 OrElse moKB(k).tStats.Fitness < moKB(nWorst).tStats.Fitness Then nWorst = k
        Next
        tRule.fUniqueness = CSng(100 * (1 - nMostShared / Math.Max(tRule.nActiveGenes, 1)))
        If mbMinUniquenessEnabled AndAlso tRule.fUniqueness < mfMinUniqueness Then Return False

        If moKB.Count < Math.Max(CInt(mnNoOfRules), 1) Then
            moKB.Add(tRule)
        ElseIf tStats.Fitness > moKB(nWorst).tStats.Fitness Then
            moKB(nWorst) = tRule
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>Replaces the side's rules and fitness rows of dDate; the rules are numbered by fitness.</summary>
    Private Sub SaveKB(ByVal bLong As Boolean, ByVal dDate As Date, ByVal afBest As List(Of Single), ByVal anFound As List(Of Integer))
        Dim sRules As String = RulesTable(msName, bLong)
        Dim sInfo As String = msName & IIf(bLong, "_Info-L", "_Info-S")
        Dim sSQL As String
        Dim i As Integer

        Using oConn As VelnoMex.CADOConnection = Connect()
            If Not oConn.TableExists(sRules) Then
                sSQL = "CREATE TABLE [" & sRules & "] ([Date] DATE NOT NULL, [Rule] INT NOT NULL, "
                For i = 1 To mnGenes
                    sSQL &= "[Gene" & i & "] INT NOT NULL, "
                Next
                sSQL &= "[Fitness] FLOAT NOT NULL, [Hits] INT NOT NULL, [Profit] FLOAT NOT NULL, [HitRate] FLOAT NOT NULL, [APR] FLOAT NOT NULL, [SNR] FLOAT NOT NULL, " & _
                        "[StDeviation] FLOAT NOT NULL, [Excursion] FLOAT NOT NULL, [WildersRisk] FLOAT NOT NULL, [AvgBarsInTrade] FLOAT NOT NULL, " & _
                        "[Uniqueness] FLOAT NOT NULL, [ActiveGenes] INT NOT NULL, Primary Key ([Date], [Rule]))"
                oConn.ExecuteNonQuery(sSQL)
            End If
            If Not oConn.TableExists(sInfo) Then
                oConn.ExecuteNonQuery("CREATE TABLE [" & sInfo & "] ([Date] DATE NOT NULL, [Iteration] INT NOT NULL, [Fitness] FLOAT NOT NULL, [RulesFound] INT NOT NULL, Primary Key ([Date], [Iteration]))")
            End If
            Command(oConn, "DELETE FROM [" & sRules & "] WHERE [Date] = ?", dDate).ExecuteNonQuery()
            Command(oConn, "DELETE FROM [" & sInfo & "] WHERE [Date] = ?", dDate).ExecuteNonQuery()

            moKB.Sort(Function(a As TypeKBRule, b As TypeKBRule) b.tStats.Fitness.CompareTo(a.tStats.Fitness))
            For nRule As Integer = 0 To moKB.Count - 1
                Dim aoValues As New List(Of Object)
                aoValues.Add(dDate)
                aoValues.Add(nRule + 1)
                For Each nGene As Integer In moKB(nRule).anGenes
                    aoValues.Add(nGene)
                Next
                With moKB(nRule).tStats
                    aoValues.AddRange(New Object() {.Fitness, .Hits, .Profit, .HitRate, .APR, .SNR, .StDeviation, .Excursion, .WildersRisk, .AvgBarsInTrade})
                End With
                aoValues.Add(moKB(nRule).fUniqueness)
                aoValues.Add(moKB(nRule).nActiveGenes)
                Command(oConn, "INSERT INTO [" & sRules & "] VALUES (" & String.Join(", ", Enumerable.Repeat("?", aoValues.Count)) & ")", aoValues.ToArray()).ExecuteNonQuery()
            Next
            For i = 1 To afBest.Count - 1
                Command(oConn, "INSERT INTO [" & sInfo & "] VALUES (?, ?, ?, ?)", dDate, i, afBest(i), anFound(i)).ExecuteNonQuery()
            Next
        End Using
    End Sub

    Private Function Connect() As VelnoMex.CADOConnection
        Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()
        Return oConn
    End Function

    Private Shared Function Command(ByVal oConn As VelnoMex.CADOConnection, ByVal sSQL As String, ParamArray aoValues() As Object) As OleDb.OleDbCommand
        Dim oCommand As New OleDb.OleDbCommand(sSQL, oConn.Connection)
        For Each oValue As Object In aoValues
            oCommand.Parameters.AddWithValue("?", oValue)
        Next
        Return oCommand
    End Function

    Private Shared Function RulesTable(ByVal sName As String, ByVal bLong As Boolean) As String
        Return sName & IIf(bLong, "_Rules-L", "_Rules-S")
    End Function

End Class
