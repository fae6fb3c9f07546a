''' <summary>
''' Analyze is compiled only when NS_CLIENT is not defined. Client and non-client builds therefore
''' expose different member lists under the same GUID, so keep both builds in step when members
''' change. LoadSettings is overloaded, and one form also takes an open DAO database and an OleDb
''' connection. Results come back through ByRef arguments. Analyze fills oVotedSignals and both
''' score arrays. CurrentOrderDetails returns its dates, advisor and closest stop through ByRef
''' parameters as well as its Boolean result.
''' </summary>
<System.Runtime.InteropServices.Guid("A7408440-0674-48C0-878B-F642ADE9B8A0")> _
Public Interface INSStrategyBlock
    'Unique identifying name
    Function Name() As String
    ''' <summary>
    ''' This is the only settable identity member here. The per-item methods below take an sUniqueId
    ''' argument instead of reading this property. GetParametersOfRightClickedItem sets bValidParams
    ''' ByRef alongside the Single array it returns.
    ''' </summary>
    Property UniqueID() As String
    'Symbol Used
    ReadOnly Property Symbol() As String
    'Timeframe Used
    ReadOnly Property Timeframe() As Integer
    'Is Dirty? (changed since last save)
    ReadOnly Property Dirty() As Boolean
    'Short Name
    Function Description() As String 'Used less frequently
    'Long Name
    Function LongDescription() As String 'Used more frequently
    'Does this return a voting signal?
    ReadOnly Property HasVote() As Boolean
    'Does this block create tracks?
    ReadOnly Property HasTracks() As Boolean
    'Does this block create Filters?
    ReadOnly Property HasFilters() As Boolean
    'Does this block support multiple connections (ie multiple connections stats)?
    ReadOnly Property AcceptsMultipleConnections() As Boolean
    'Is it a trainable block?
    ReadOnly Property Trainable() As enuAITrain
    'Settings change date
    ReadOnly Property SettingsDate() As Date

    'Load Settings (specify results path in case it is used by the client for results paths)
    Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)

    'Save Settings
    Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)

    'Edit Settings
    Function EditSettings(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

    'Results (You must delete indexes and files if folder not found at least).
    Sub DeleteSettings(ByVal sPath As String)

    'Specify the timeframes for vote, track or filters for user accessible blocks
    Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)

    'Calculate Voted signals
#If Not NS_CLIENT Then
    'Notes: lStartRec can be specified to get a starting point.
    'lNumRec should be specified because sometimes you need warmup data, lWarmupIndicators
    '       will tell you what the start and end is b4 calculations are done.
    '       but you know the last bar.
    'bOptimize can be specified to tell VI to not gather extensive statistics. ie. save time
    'when running the optimizer.  bReInit can be true when the settings have changed for
    '       the optimizer and ignore digested results indexes.
    'Handling Long & Short signals, the caller will use it to detect change in trend.
    Sub Analyze(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByRef oVotedSignals As INSVotingSignals, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
#End If
    'Mouse Click Handling (can be used to show something)
    Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

    'Mouse Click Handling (can be used to show something)
    Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)

    'Plot Signals
    Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oSignals As INSVotingSignals, ByVal oPlot As IOTSystemPlot, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)

    'Get Stops
    Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByRef tSettings As TypeAnalyzeSettings, ByVal oStopInfo As INSStopInfo)

    'Used to get parameters for editing
    Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSystem As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByRef bValidParams As Boolean) As Single()
    'Load Settings (specify results path in case it is used by the client for results paths)
    Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)

    'Return order details
    Function CurrentOrderDetails(ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean

    'Mechanical Exits?
    Function MechanicalExits() As Boolean

    'Optimization Flag
    Function NoOptimization() As Boolean

    'Options Strategy?
    Function UsesOptions() As Boolean
End Interface
