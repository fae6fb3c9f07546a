''' <summary>
''' Describes one alert: the symbol it watches (Symbol, Country, Exchange and SymbolType together),
''' the bar size (Periodicity with Compression), the limit and direction, optional trendline points,
''' and the status, date and value recorded once it is hit. RTField and Status use enums nested in
''' IAlertManager, while AlertType is a plain Integer. IndicatorTriggered returns a Boolean for the
''' long or short side, given a data provider and an indicator library.
''' </summary>
<System.Runtime.InteropServices.Guid("687F0374-48A5-4F02-9925-E2A3ED079D6A")> Public Interface IAlert

    Property AlertID() As Integer

    Property Symbol() As String

    Property Country() As String

    Property Exchange() As String

    Property SymbolType() As enuSymbolType

    Property Periodicity() As enuPeriodicity

    Property Compression() As Short

    Property Limit() As Single

    Property DirectionBelow() As Boolean

    Property RTField() As IAlertManager.enuAlertType

    Property Status() As IAlertManager.enuAlertStatus

    Property GTC() As Boolean

    Property Timeout() As Integer

    Property ShowChart() As Boolean

    Property DateCreated() As Date

    Property AlertType() As Integer

    Property WAVPath() As String

    Property PlayTimes() As Integer

    Property DateHit() As Date

    Property RTValueHit() As Single

    Property Trendline() As Boolean

    Property TrendlineDate1() As Date

    Property TrendlineDate2() As Date

    Property TrendlinePrice1() As Single

    Property TrendlinePrice2() As Single

    Property AlertSignalType() As Integer

    Property AlertSignalDirection() As enuSignalAlertDirections

    Property AlertAlwaysActive() As Boolean

    Property AlertPatterns() As String()

    Property Strategy() As String

    Property LongIndicator() As String

    Property ShortIndicator() As String

    Function Clone() As IAlert

    Sub CopyProperties(ByVal oAlertSource As IAlert)

    Sub Compile()
    Function IndicatorTriggered(ByVal bLong As Boolean, ByVal oDP As IOTDP, ByVal oIndicatorLib As CIndicatorLibBase) As Boolean

End Interface
