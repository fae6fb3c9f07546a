' Declares a client for server-side strategies and a callback interface for strategy events.
' Initialize takes the credentials, and Connect and Disconnect bracket the session. Callers
' register an IStrategyRunnerSubscriber, keep the returned Integer cookie, and pass it back to
' unsubscribe. Strategies are found by name or Id, uploaded, and listed into TypeStrategyRecord
' arrays. Their signals come back as parallel symbol and signal arrays.
Imports System.Runtime.InteropServices

<Guid("F046A910-2400-4649-8C68-9FD76F970CC1")> Public Interface IStrategyRunnerManager

    ' Setup and teardown
    Sub Initialize(ByVal user As String, ByVal password As String)
    Sub Connect()
    Sub Disconnect()

    ' Event connection
    Function SubscribeToStrategyNotifications(ByVal oSubscriber As IStrategyRunnerSubscriber) As Integer
    ''' <summary>
    ''' nCookie is the value SubscribeToStrategyNotifications returned for the subscriber being
    ''' removed.
    ''' </summary>
    Sub UnsubscribeFromStrategyNotifications(ByVal nCookie As Integer)

	' Strategy functions
	Function IsServerStrategy(ByVal sStrategy As String) As Boolean
	Function StrategyId(ByVal sStrategyName As String) As Integer
	Function MyStrategyExists(ByVal sStrategyName As String) As Boolean
	Function StrategyName(ByVal nStrategyId As Integer) As String
	Function UploadStrategy(ByVal strategyPath As String, ByVal strategyName As String, ByVal sOmniVestStrategyName As String, ByVal sOmniVestPortfolioName As String, ByVal profilePath As String, ByVal vbaPath As String, ByVal uploadAllVBAFiles As Boolean, ByVal asUserSelectedFiles() As String, ByVal xmlStrategyInfo As String) As Integer

	' Grid contents
	Function GetStrategiesInfo(ByRef atStrategies As TypeStrategyRecord()) As Integer
	Function GetStrategyInfo(ByVal nStrategyId As Integer, ByRef tStrategyInfo As TypeStrategyRecord) As Boolean

	' Replace Weblink
	Function GetSignals(ByVal sStrategy As String, ByRef atSymbols() As tSymbol, ByRef anSignals() As Integer, ByRef dSignalsDate As Date) As Integer
	''' <summary>
	''' Takes the date of the caller's last signals and passes back, through ByRef arguments, a new
	''' signals date, the symbol and signal arrays and their count. GetSignals returns that count
	''' instead.
	''' </summary>
	Function UpdateSignals(ByVal sStrategy As String, ByVal dLastUpdated As Date, ByRef dNewSignalsDate As Date, ByRef atSymbols() As tSymbol, ByRef anSignals() As Integer, ByRef nNumSignals As Integer) As Boolean

	' Monitors
	Sub ServerSubscribeToStrategies(ByVal strategies As List(Of Integer))
	Sub ServerUnsubscribeFromAllStrategies()


	Function GetVoteLineData(ByVal strategyName As String, ByVal symbol As String, ByVal country As String, ByVal symbolType As enuSymbolType, ByVal periodicity As enuPeriodicity, ByVal compression As Short) As Byte()
End Interface


''' <summary>
''' Every callback identifies a strategy only by Id; StrategyName on the manager maps an Id back to
''' a name.
''' </summary>
<Guid("96E5BEEF-97CA-4470-8FA7-417786D68CBB")> Public Interface IStrategyRunnerSubscriber
	Sub StrategyAdded(ByVal nStrategyId As Integer)
	Sub StrategyRemoved(ByVal nStrategyId As Integer)
	Sub StrategyStatusChanged(ByVal nStrategyId As Integer, ByVal sStatus As String, ByVal sDetails As String)
	Sub StrategySignalsUpdated(ByVal nStrategyId As Integer)
End Interface
