Option Strict Off
Option Explicit On

''' <summary>
''' The settings and run statistics of the process layer (004: data server, analysis, market
''' map). The start and the option dialogs set the settings; they stay off until then.
''' </summary>
Partial Public Class CGlobals

    ' Data loading.
    Public AllSessions As Boolean
    Public DownloadFLSymbolsOnly As Boolean
    Public OmniDataFeedSelected As Boolean
    Public ModelingDataUpdate As enuModelingDataUpdate
    Public DalrizaId As String = String.Empty

    ' The program's role: a geometry server, a game server, a publisher of OmniVest signals, a
    ' client of the signals server.
    Public GeometryServer As Boolean
    Public ServerGameMode As Boolean
    Public OmniVestPublisher As Boolean
    Public EnableServerSignals As Boolean

    ' Analysis.
    Public ChartSpeed As enuChartSpeed = enuChartSpeed.enuAnalyzeEntireChart
    Public SetupColumnPresent As Boolean
    Public LeadingIndicatorColumnPresent As Boolean
    Public UseLastBarOfData As Boolean

    ' Lab mode: the dates it replays and what it records.
    Public LabModeStartDate As Date
    Public LabModeEndDataDate As Date
    Public LabModePatternStats As Boolean
    Public LabShowPatterns As Boolean
    Public LabmodeDump As Boolean

    ' Run times of the analysis (seconds) and how many runs they cover, shown when DebugStats is
    ' on.
    Public DebugStats As Boolean
    Public TotalTimeSignals As Double
    Public TotalTimePatterns As Double
    Public TotalTimeUpdateFL As Double
    Public TotalTimeUpdatePS As Double
    Public TotalTimeAnalysis As Double
    Public NumRunsSignals As Integer
    Public NumRunsPatterns As Integer
    Public NumUpdatesFL As Integer
    Public NumUpdatesPS As Integer
    Public NumAnalysis As Integer

    ''' <summary>
    ''' Starts the run-time averages afresh once they cover nMaxRuns signal runs.
    ''' </summary>
    Public Sub ResetAnalyzeStats(ByVal nMaxRuns As Integer)
        If NumRunsSignals < nMaxRuns Then Return
        TotalTimeSignals = 0 : NumRunsSignals = 0
        TotalTimePatterns = 0 : NumRunsPatterns = 0
        TotalTimeUpdateFL = 0 : NumUpdatesFL = 0
        TotalTimeUpdatePS = 0 : NumUpdatesPS = 0
    End Sub

    ''' <summary>The group as shown, from its name (as DisplaySymbol for symbols).</summary>
    Public Function DisplayGroup(ByVal sGroup As String) As String
        Return DisplaySymbol(sGroup)
    End Function

    ''' <summary>The program is closing (modOTError.gbExitingApplication).</summary>
    Public Property gbExit() As Boolean
        Get
            Return gbExitingApplication
        End Get
        Set(ByVal bValue As Boolean)
            gbExitingApplication = bValue
        End Set
    End Property

    ''' <summary>The option chains' manager (modUtilityMain.goOptionsDataManager).</summary>
    Public ReadOnly Property goOptionsDataManager() As ZenveLor.IOptionsDataManager
        Get
            Return modUtilityMain.goOptionsDataManager
        End Get
    End Property

    ''' <summary>The event queue's priorities (modUtilityMain.goEventProcessingManager).</summary>
    Public ReadOnly Property EventProcessingManager() As CEventProcessingManager
        Get
            Return goEventProcessingManager
        End Get
    End Property

End Class
