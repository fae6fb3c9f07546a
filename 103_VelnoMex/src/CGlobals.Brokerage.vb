Option Strict On
Option Explicit On

''' <summary>
''' The brokerage engine's globals (088 VTBrokerageEngine110).
''' </summary>
Partial Public Class CGlobals
    ''' <summary>Whether trades are published to TradeView (088 CBrokerManager sets it, 087 shows it).</summary>
    Public TradeViewPublishTrades As Boolean

    ''' <summary>The Dalriza password with DalrizaId, for the broker agreement checks of the web service.</summary>
    Public DalrizaPassword As String = String.Empty

    ''' <summary>When set, orders and positions are not sent to OmniVest (Elite Trader).</summary>
    Public DontSendOrdersPositionsToOmniVest As Boolean

    Private mdLabMarketDate As Date
    Private mdGameMarketDate As Date

    ''' <summary>
    ''' The present of the lab (simulation) session: the date its driver last set, else OT_Now.
    ''' </summary>
    Public Property LabMarketDate() As Date
        Get
            If mdLabMarketDate = Date.MinValue Then Return OT_Now()
            Return mdLabMarketDate
        End Get
        Set(ByVal value As Date)
            mdLabMarketDate = value
        End Set
    End Property

    ''' <summary>
    ''' The present of the practice game: the date its driver last set, else OT_Now.
    ''' </summary>
    Public Property GameMarketDate() As Date
        Get
            If mdGameMarketDate = Date.MinValue Then Return OT_Now()
            Return mdGameMarketDate
        End Get
        Set(ByVal value As Date)
            mdGameMarketDate = value
        End Set
    End Property
End Class
