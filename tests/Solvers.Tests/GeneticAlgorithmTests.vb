Imports Xunit
Imports VTGeneticAlgorithmSolver110

''' <summary>
''' The GA Signals solver searching rules against a fitness the test gives, then its knowledge base
''' read back as the GA forms of the voting engine read it.
''' </summary>
Public Class GeneticAlgorithmTests

    Private Shared ReadOnly manTarget() As Integer = {2, -1, 0, 3, -1, -1, 1, -1}

    Private WithEvents moGA As CGeneticAlgorithm

    ' One point for each gene the rule has as the target has it.
    Private Sub moGA_Fitness(ByVal anRule() As Integer, ByRef tStats As CGeneticAlgorithm.TypeRuleStats) Handles moGA.Fitness
        For i As Integer = 0 To anRule.Length - 1
            If anRule(i) = manTarget(i) Then tStats.Fitness += 1
        Next
        ' Rules that test more genes fire more often here.
        tStats.Profit = tStats.Fitness
        For Each nGene As Integer In anRule
            If nGene <> -1 Then tStats.Hits += 10
        Next
    End Sub

    Private Function Search(ByVal sPath As String) As Boolean
        moGA = New CGeneticAlgorithm("GA Signals", CShort(manTarget.Length), sPath)
        moGA.Discretization = 4
        moGA.DontCare = True
        moGA.PopulationSize = 60
        moGA.MutationRate = 10
        moGA.Iterations = 150
        moGA.NoOfRules = 10
        moGA.ConstraintMinNumActiveGenes = 1
        Return moGA.PerformTraining(True, Date.MinValue)
    End Function

    Private Function Rules(ByVal sPath As String) As DataTable
        Using oConn As New VelnoMex.CADOConnection(JET & sPath)
            oConn.Open()
            Return oConn.GetDataTable("SELECT * FROM [GA Signals_Rules-L] ORDER BY [Rule]", "GA Signals_Rules-L")
        End Using
    End Function

    <Fact>
    Public Sub SearchFindsTheOptimumOfTheFitness()
        Dim sPath As String = NewStrategy()
        Assert.False(Search(sPath))

        Dim bLong, bShort, bSamples As Boolean
        Dim sLong As String = "", sShort As String = "", sKB As String = ""
        moGA.CheckKBs(Date.MinValue, bLong, bShort, bSamples, sLong, sShort, sKB)
        Assert.True(bLong)
        Assert.False(bShort)

        Dim nIterations, nIterationsShort As Integer
        Dim anFound(), anFoundShort() As Integer
        Dim afFitness(), afFitnessShort() As Single
        moGA.GetFitness(Date.MinValue, nIterations, anFound, afFitness, nIterationsShort, anFoundShort, afFitnessShort)
        Assert.Equal(150, nIterations)
        Assert.Equal(8.0F, afFitness(nIterations))
        Assert.Equal(10, anFound(nIterations))
        Assert.Null(afFitnessShort)

        ' The best KB rule is the target.
        Dim oBest As DataRow = Rules(sPath).Rows(0)
        For i As Integer = 0 To manTarget.Length - 1
            Assert.Equal(manTarget(i), CInt(oBest("Gene" & (i + 1))))
        Next
        Assert.Equal(8.0, CDbl(oBest("Fitness")))
    End Sub

    <Fact>
    Public Sub RulesBelowTheConstraintsStayOutOfTheKB()
        Dim sPath As String = NewStrategy()
        moGA = New CGeneticAlgorithm("GA Signals", CShort(manTarget.Length), sPath)
        moGA.Discretization = 4
        moGA.PopulationSize = 40
        moGA.Iterations = 40
        moGA.NoOfRules = 20
        moGA.ConstraintMinHitsEnabled = True
        moGA.ConstraintMinHits = 50
        moGA.PerformTraining(True, Date.MinValue)

        Dim dtRules As DataTable = Rules(sPath)
        Assert.True(dtRules.Rows.Count > 0)
        For Each oRule As DataRow In dtRules.Rows
            Assert.True(CInt(oRule("Hits")) >= 50)
            Assert.True(CInt(oRule("ActiveGenes")) >= 5)
        Next
    End Sub

    ''' <summary>
    ''' The accuracy panel's lookup: the KB rules passing a minimum profit per trade, their signals
    ''' against the block's samples, and the threshold that gives a wanted signal rate.
    ''' </summary>
    <Fact>
    Public Sub LookupCountsAndCalibratesTheKBRules()
        Dim sPath As String = NewStrategy()
        Search(sPath)
        Execute(sPath, "CREATE TABLE [GA Signals_Data-L] ([Rec] INT NOT NULL, Primary Key ([Rec]))")
        For nRec As Integer = 1 To 100
            Execute(sPath, "INSERT INTO [GA Signals_Data-L] VALUES (" & nRec & ")")
        Next

        Dim tLookup As New CGeneticAlgorithm.TypeGALookup
        tLookup.EnableMinPPT = True
        tLookup.MinPPT = 8
        Dim nTriggers, nRules, nSignals, nShortRules, nShortSignals, nShortTriggers As Integer
        Dim bLongKB, bShortKB As Boolean
        moGA.CheckKBs(tLookup, Date.MinValue, "", "", nTriggers, bLongKB, nRules, nSignals, bShortKB, nShortRules, nShortSignals, nShortTriggers)
        Assert.True(bLongKB)
        Assert.False(bShortKB)
        Assert.Equal(100, nTriggers)
        Assert.Equal(1, nRules)
        Assert.Equal(40, nSignals)

        ' 400 signals per 1000 triggers are the target rule's 40 hits alone.
        Dim fValue As Single
        Assert.True(moGA.AdjustFilter(New CGeneticAlgorithm.TypeGALookup, Date.MinValue, CGeneticAlgorithm.enuGALookupType.enuPPT, "", "", 400, nTriggers, fValue))
        Assert.Equal(8.0F, fValue)
    End Sub

End Class
