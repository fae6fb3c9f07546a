' Declares the COM-visible contract for a world. A world exposes its symbols and groups, its
' profile mode, and the periodicity/compression pairs it analyzes. Results come back mostly
' through ByRef parameters next to a Boolean or Integer return, not as returned objects.
' Periodicity and compression always travel together as an enuPeriodicity plus a Short, the same
' pair that TypeAnalyzeSettings stores in nUpdatePeriodicity and nUpdateCompression. AddSymbol,
' RemoveGroup and RemoveSymbol each take a bUpdateWorld flag, alongside the standalone
' UpdateWorld(bForced).
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed Guid is the COM interface identifier, so changing it breaks clients built against the
''' old one.
''' </summary>
<Guid("C4A14BD4-B05E-4B93-9D9E-C174A8F2C26F")> _
Public Interface IWorld

    Property Name() As String
    ReadOnly Property BTLength() As Integer
    ReadOnly Property FTLength() As Integer
    ReadOnly Property MinPeriodicity() As enuPeriodicity
    ReadOnly Property MinCompression() As Short
    ''' <summary>
    ''' tSettings is passed ByRef, so the callee writes into the caller's own structure; the outcome
    ''' is reported only through the Boolean result.
    ''' </summary>
    Function GetAnalyzeSettings(ByVal oTP As INSTradePeriodPC, ByVal nMinPeriodicity As enuPeriodicity, _
                                ByVal nMinCompression As Short, ByRef tSettings As TypeAnalyzeSettings) As Boolean
    Function GetRTDataGroup(ByVal sGroup As String) As IOTRTData
    Function GroupExists(ByVal sGroup As String) As Boolean
    ReadOnly Property ProfileMode() As enuProfileMode
    ReadOnly Property IsEODProfile() As Boolean
    ReadOnly Property IsRTProfile() As Boolean
    ReadOnly Property IsTestProfile() As Boolean
    Function PCAnalyzed(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
    ReadOnly Property NumPCS() As Integer
    ''' <summary>
    ''' Reads one analyzed timeframe by position and returns four values through ByRef arguments:
    ''' its periodicity/compression pair and the strategy and pattern flags.
    ''' </summary>
    Sub PCByIndex(ByVal nIndex As Integer, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, _
                  ByRef bAnalyzeStrategies As Boolean, ByRef bAnalyzePatterns As Boolean)
    Sub Transform()
    Sub UpdateWorld(ByVal bForced As Boolean)
    Sub UpdatePlots()
    ''' <summary>
    ''' Takes only sSymbol as input and hands back six descriptive values through ByRef arguments,
    ''' with the outcome given as a Boolean.
    ''' </summary>
    Function FindSymbolEx(ByVal sSymbol As String, ByRef sBaseSymbol As String, ByRef sName As String, _
                          ByRef sCountry As String, ByRef sExchange As String, ByRef sGroup As String, _
                          ByRef nSymbolType As enuSymbolType) As Boolean
    Sub ClickVote(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal nRec As Integer, _
                  ByVal oDP As IOTDP, ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, _
                  ByVal nCompression As Short)
    Sub ResetDataLoadStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Function AddIndicatorColumnToConfigDatabase(ByVal sDatabaseField As String, ByVal sColumnName As String, _
                                                ByVal sDescription As String, ByVal nPosition As Integer, _
                                                ByVal sSettings As String, ByVal bProfile As Boolean, _
                                                ByVal bGlobal As Boolean, ByVal bEasyView As Boolean) As Boolean
    Function RemoveColumnFromConfigDatabase(ByVal sColumnName As String, ByVal bProfile As Boolean, _
                                            ByVal bGlobal As Boolean, ByVal bEasyView As Boolean) As Boolean
    Function GetIndicatorColumns(ByRef asFields() As String, ByRef asSettings() As String) As Integer
    Sub CheckSymbolsDataSource(ByVal sService As String)
    Sub ReInitialize()
    ''' <summary>
    ''' Two ByRef flags, bGroupAdded and bSymbolAlreadyExists, come back alongside the Boolean
    ''' result, while bUpdateWorld is an input.
    ''' </summary>
    Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, _
                            ByVal sExchange As String, ByVal nType As Integer, _
                            ByVal sName As String, ByVal sBaseSymbol As String, _
                            ByVal sGroup As String, ByVal nTradeSession As Integer, _
                            ByVal sDataSource As String, _
                            ByVal sDataPath As String, ByRef bGroupAdded As Boolean, _
                            ByRef bSymbolAlreadyExists As Boolean, ByVal bUpdateWorld As Boolean) As Boolean
    Sub RemoveGroup(ByVal sGroup As String, ByVal bUpdateWorld As Boolean)
    Sub RemoveSymbol(ByVal sSymbol As String, ByVal sCountry As String, _
                                ByVal sExchange As String, ByVal nType As Integer, _
                                ByVal sGroup As String, ByVal bUpdateWorld As Boolean)

    Function IsGroupSelected() As Boolean
    Sub LoadGroupTraderSettings(ByVal bETF As Boolean, ByRef tSettings As TypeGroupTraderSettings)
    Sub SaveGroupTraderSettings(ByVal bETF As Boolean, ByRef tSettings As TypeGroupTraderSettings)
    ''' <summary>
    ''' These list queries share one shape: the caller passes a tSymbol array ByRef, which lets the
    ''' callee reallocate and fill it, and an Integer comes back.
    ''' </summary>
    Function GetAllSymbols(ByRef atSymbols() As tSymbol) As Integer
    Function GetAllGroups(ByRef atGroups() As tSymbol) As Integer
    Function GetMainFocusListGroups(ByRef atGroups() As tSymbol) As Integer
    Function GetSecondFocusListGroups(ByRef atGroups() As tSymbol) As Integer

    Function IsSymbolsListEditable() As Boolean
    Function GetMySymbols(ByRef atSymbols() As tSymbol) As Integer
    Sub ChartGroup(ByVal sGroup As String)
    Sub SaveNTBPeriodsSettings()

    Property AnalyzeFormingBars() As Boolean
    Property AnalyzePriorToCompletion() As Boolean

    Sub SetPosition(ByVal sSymbol As String, ByVal nValue As Integer)
    Sub SetindIcatorValue(ByVal sSymbol As String, ByVal sIndicator As String, ByVal fValue As Single)

    Property LongSignalColor() As Integer
    Property ShortSignalColor() As Integer

    ReadOnly Property AnalysisComplete() As Boolean

    ReadOnly Property AnalysisQueueIsEmpty() As Boolean

    Function DataLastBar(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date

End Interface
