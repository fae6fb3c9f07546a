Imports System.Runtime.InteropServices

''' <summary>
''' Genetic-algorithm solver of the GA Signals blocks. A rule (chromosome) holds one required bin
''' per gene (input), 0 to Discretization - 1, or -1 for "don't care" when DontCare is set. Run
''' searches the rules with a population, crossover, mutation, the better half surviving, and
''' iterations; the caller rates each rule through the Fitness event. The best rules that pass the
''' constraints form the knowledge base (KB), kept in the strategy database with the fitness of
''' each iteration:
''' [Name_Rules-L/-S]: Date, Rule, Gene1..GeneN, Fitness, Hits, Profit, HitRate, APR, SNR,
'''   StDeviation, Excursion, WildersRisk, AvgBarsInTrade, Uniqueness, ActiveGenes;
''' [Name_Info-L/-S]: Date, Iteration, Fitness, RulesFound.
''' The block's samples stand in [Name_Data-L/-S]. A static GA keeps its KB under Date.MinValue, a
''' dynamic one under each window's end date.
''' </summary>
Partial Public Class CGeneticAlgorithm

    Public Enum enuFitnessType
        eProfitPerTrade = 0
        eAPR = 1
        eHitRate = 2
        eSignalToNoise = 3
        eExcursion = 4
        eWilders = 5
        eFormula = 6
    End Enum

    Public Enum enuRunFor
        Both = 0
        Longs = 1
        Shorts = 2
    End Enum

    ''' <summary>
    ''' The KB statistic a lookup threshold applies to, in the order of the accuracy panel's metric
    ''' list. Standard leaves no threshold out.
    ''' </summary>
    Public Enum enuGALookupType
        enuPPT = 0
        enuHR = 1
        enuAPR = 2
        enuHits = 3
        enuStDev = 4
        enuUniqueness = 5
        enuSNR = 6
        enuExcursion = 7
        enuWildersRisk = 8
        enuActiveGenes = 9
        enuMaxActiveGenes = 10
        enuMinBarsInTrade = 11
        enuMaxBarsInTrade = 12
        Standard = 13
    End Enum

    ''' <summary>
    ''' Thresholds a KB rule must meet to be looked up; each applies only when enabled.
    ''' </summary>
    Public Structure TypeGALookup
        Public EnableMinPPT As Boolean
        Public MinPPT As Single
        Public EnableMinHitRate As Boolean
        Public MinHitRate As Single
        Public EnableMinAPR As Boolean
        Public MinAPR As Single
        Public EnableMinHits As Boolean
        Public MinHits As Integer
        Public EnableMaxDeviation As Boolean
        Public MaxDeviation As Single
        Public EnableMinUniqueness As Boolean
        Public MinUniqueness As Single
        Public EnableMinSNR As Boolean
        Public MinSNR As Single
        Public EnableMinExcursion As Boolean
        Public MinExcursion As Single
        Public EnableMinWildersRisk As Boolean
        Public MinWildersRisk As Single
        Public EnableMinNumActiveGenes As Boolean
        Public MinNumActiveGenes As Integer
        Public EnableMaxNumActiveGenes As Boolean
        Public MaxNumActiveGenes As Integer
        Public EnableMinBarsInTrade As Boolean
        Public MinBarsInTrade As Single
        Public EnableMaxBarsInTrade As Boolean
        Public MaxBarsInTrade As Single
        Public AutomaticAdjustment As Boolean
        Public AutomaticMetric As Integer
        Public DesiredSignals As Single
    End Structure

    ''' <summary>
    ''' What the caller measured for a rule on its samples. HitRate counts the trades that gain at
    ''' least ConstraintMinHRProfit.
    ''' </summary>
    Public Structure TypeRuleStats
        Public Fitness As Single
        Public Hits As Integer
        Public Profit As Single
        Public HitRate As Single
        Public APR As Single
        Public SNR As Single
        Public StDeviation As Single
        Public Excursion As Single
        Public WildersRisk As Single
        Public AvgBarsInTrade As Single
    End Structure

    Private msName As String
    Private msPath As String
    Private mnGenes As Short
    Private mnDiscretization As Short = 8
    Private mbDontCare As Boolean = True
    Private mbDynamic As Boolean
    Private mnDynamicStep As Integer
    Private mbDataPeriod As Boolean
    Private mdLastDate As Date = Today
    Private mnBarsPriorTo As Integer = 1000
    Private mnRunFor As enuRunFor
    Private mbReRun As Boolean
    Private mnReinitialize As Integer = 20
    Private mnPopulationSize As Short = 100
    Private mnMutationRate As Short = 10
    Private mnIterations As Integer = 200
    Private mnNoOfRules As Short = 100
    Private mnFitnessType As enuFitnessType
    Private mbAutomatic As Boolean = True
    Private mbManual As Boolean
    Private mbFilterRuleNumberEnabled As Boolean
    Private mnFilterRuleNumber As Integer
    Private mnMinNumActiveGenes As Short = 1
    Private mbMinProfitEnabled As Boolean
    Private mfMinProfit As Single
    Private mbMinAPREnabled As Boolean
    Private mfMinAPR As Single
    Private mbMinHitsEnabled As Boolean
    Private mnMinHits As Integer
    Private mbMinHitRateEnabled As Boolean
    Private mfMinHitRate As Single
    Private mfMinHRProfit As Single
    Private mbMinUniquenessEnabled As Boolean
    Private mfMinUniqueness As Single

    Public Sub New()
    End Sub

    Public Sub New(ByVal sName As String, ByVal nGenes As Short, ByVal sPath As String)
        msName = sName
        mnGenes = nGenes
        msPath = sPath
    End Sub

    ''' <summary>
    ''' bAll sets every search setting to its default; otherwise only the ones automatic mode
    ''' derives from the number of genes: a population of ten per gene (at least 50), twenty
    ''' iterations per gene (at least 100), and at least one and at most three active genes.
    ''' </summary>
    Public Sub InitializeSettings(ByVal bAll As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            If bAll Then
                mnDiscretization = 8
                mbDontCare = True
                mnMutationRate = 10
                mnNoOfRules = 100
                mnReinitialize = 20
                mbManual = False
                mbMinProfitEnabled = False
                mbMinAPREnabled = False
                mbMinHitsEnabled = False
                mbMinHitRateEnabled = False
                mbMinUniquenessEnabled = False
            End If
            mnPopulationSize = CShort(Math.Max(50, 10 * mnGenes))
            mnIterations = Math.Max(100, 20 * mnGenes)
            mnMinNumActiveGenes = CShort(Math.Max(1, Math.Min(3, mnGenes)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    ''' <summary>The strategy database.</summary>
    Public Property Path() As String
        Get
            Return msPath
        End Get
        Set(ByVal Value As String)
            msPath = Value
        End Set
    End Property

    Public Property Genes() As Short
        Get
            Return mnGenes
        End Get
        Set(ByVal Value As Short)
            mnGenes = Value
        End Set
    End Property

    ''' <summary>Bins per gene.</summary>
    Public Property Discretization() As Short
        Get
            Return mnDiscretization
        End Get
        Set(ByVal Value As Short)
            mnDiscretization = Value
        End Set
    End Property

    ''' <summary>Whether a rule may leave genes out (-1).</summary>
    Public Property DontCare() As Boolean
        Get
            Return mbDontCare
        End Get
        Set(ByVal Value As Boolean)
            mbDontCare = Value
        End Set
    End Property

    Public Property Dynamic() As Boolean
        Get
            Return mbDynamic
        End Get
        Set(ByVal Value As Boolean)
            mbDynamic = Value
        End Set
    End Property

    Public Property DynamicStep() As Integer
        Get
            Return mnDynamicStep
        End Get
        Set(ByVal Value As Integer)
            mnDynamicStep = Value
        End Set
    End Property

    ''' <summary>True for a custom data period (LastDate, BarsPriorTo) instead of the backtest.</summary>
    Public Property DataPeriod() As Boolean
        Get
            Return mbDataPeriod
        End Get
        Set(ByVal Value As Boolean)
            mbDataPeriod = Value
        End Set
    End Property

    Public Property LastDate() As Date
        Get
            Return mdLastDate
        End Get
        Set(ByVal Value As Date)
            mdLastDate = Value
        End Set
    End Property

    Public Property BarsPriorTo() As Integer
        Get
            Return mnBarsPriorTo
        End Get
        Set(ByVal Value As Integer)
            mnBarsPriorTo = Value
        End Set
    End Property

    Public Property RunFor() As enuRunFor
        Get
            Return mnRunFor
        End Get
        Set(ByVal Value As enuRunFor)
            mnRunFor = Value
        End Set
    End Property

    Public Property ReRun() As Boolean
        Get
            Return mbReRun
        End Get
        Set(ByVal Value As Boolean)
            mbReRun = Value
        End Set
    End Property

    ''' <summary>Iterations without a new KB rule after which the population is drawn afresh.</summary>
    Public Property Reinitialize() As Integer
        Get
            Return mnReinitialize
        End Get
        Set(ByVal Value As Integer)
            mnReinitialize = Value
        End Set
    End Property

    Public Property PopulationSize() As Short
        Get
            Return mnPopulationSize
        End Get
        Set(ByVal Value As Short)
            mnPopulationSize = Value
        End Set
    End Property

    ''' <summary>Percent chance that a gene of a child takes a random value.</summary>
    Public Property MutationRate() As Short
        Get
            Return mnMutationRate
        End Get
        Set(ByVal Value As Short)
            mnMutationRate = Value
        End Set
    End Property

    Public Property Iterations() As Integer
        Get
            Return mnIterations
        End Get
        Set(ByVal Value As Integer)
            mnIterations = Value
        End Set
    End Property

    ''' <summary>Largest number of rules the KB keeps.</summary>
    Public Property NoOfRules() As Short
        Get
            Return mnNoOfRules
        End Get
        Set(ByVal Value As Short)
            mnNoOfRules = Value
        End Set
    End Property

    Public Property FitnessType() As enuFitnessType
        Get
            Return mnFitnessType
        End Get
        Set(ByVal Value As enuFitnessType)
            mnFitnessType = Value
        End Set
    End Property

    Public Property Automatic() As Boolean
        Get
            Return mbAutomatic
        End Get
        Set(ByVal Value As Boolean)
            mbAutomatic = Value
        End Set
    End Property

    ''' <summary>The search runs until Quit instead of for Iterations.</summary>
    Public Property Manual() As Boolean
        Get
            Return mbManual
        End Get
        Set(ByVal Value As Boolean)
            mbManual = Value
        End Set
    End Property

    ''' <summary>Lookups then see only this KB rule.</summary>
    Public Property FilterRuleNumberEnabled() As Boolean
        Get
            Return mbFilterRuleNumberEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbFilterRuleNumberEnabled = Value
        End Set
    End Property

    Public Property FilterRuleNumber() As Integer
        Get
            Return mnFilterRuleNumber
        End Get
        Set(ByVal Value As Integer)
            mnFilterRuleNumber = Value
        End Set
    End Property

    Public Property ConstraintMinNumActiveGenes() As Short
        Get
            Return mnMinNumActiveGenes
        End Get
        Set(ByVal Value As Short)
            mnMinNumActiveGenes = Value
        End Set
    End Property

    Public Property ConstraintMinProfitEnabled() As Boolean
        Get
            Return mbMinProfitEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbMinProfitEnabled = Value
        End Set
    End Property

    Public Property ConstraintMinProfit() As Single
        Get
            Return mfMinProfit
        End Get
        Set(ByVal Value As Single)
            mfMinProfit = Value
        End Set
    End Property

    Public Property ConstraintMinAPREnabled() As Boolean
        Get
            Return mbMinAPREnabled
        End Get
        Set(ByVal Value As Boolean)
            mbMinAPREnabled = Value
        End Set
    End Property

    Public Property ConstraintMinAPR() As Single
        Get
            Return mfMinAPR
        End Get
        Set(ByVal Value As Single)
            mfMinAPR = Value
        End Set
    End Property

    Public Property ConstraintMinHitsEnabled() As Boolean
        Get
            Return mbMinHitsEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbMinHitsEnabled = Value
        End Set
    End Property

    Public Property ConstraintMinHits() As Integer
        Get
            Return mnMinHits
        End Get
        Set(ByVal Value As Integer)
            mnMinHits = Value
        End Set
    End Property

    Public Property ConstraintMinHitRateEnabled() As Boolean
        Get
            Return mbMinHitRateEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbMinHitRateEnabled = Value
        End Set
    End Property

    Public Property ConstraintMinHitRate() As Single
        Get
            Return mfMinHitRate
        End Get
        Set(ByVal Value As Single)
            mfMinHitRate = Value
        End Set
    End Property

    ''' <summary>Profit a trade needs to count as a hit.</summary>
    Public Property ConstraintMinHRProfit() As Single
        Get
            Return mfMinHRProfit
        End Get
        Set(ByVal Value As Single)
            mfMinHRProfit = Value
        End Set
    End Property

    Public Property ConstraintMinUniquenessEnabled() As Boolean
        Get
            Return mbMinUniquenessEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbMinUniquenessEnabled = Value
        End Set
    End Property

    Public Property ConstraintMinUniqueness() As Single
        Get
            Return mfMinUniqueness
        End Get
        Set(ByVal Value As Single)
            mfMinUniqueness = Value
        End Set
    End Property

End Class
