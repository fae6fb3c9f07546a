''' <summary>
''' The one route of a DalveDex account (CDalveDexClient.LoadRoutes): the service takes market,
''' limit, stop and stop limit orders, day or good till cancelled, for stocks and options.
''' </summary>
Friend Class CTKRoute
    Implements ZenveLor.IRoute

    Public Property AllowDay As Boolean = True Implements ZenveLor.IRoute.AllowDay
    Public Property AllowDayPlus As Boolean Implements ZenveLor.IRoute.AllowDayPlus
    Public Property AllowGTC As Boolean = True Implements ZenveLor.IRoute.AllowGTC
    Public Property AllowIOC As Boolean Implements ZenveLor.IRoute.AllowIOC
    Public Property AllowMarket As Boolean = True Implements ZenveLor.IRoute.AllowMarket
    Public Property AllowMOC As Boolean Implements ZenveLor.IRoute.AllowMOC
    Public Property AllowMOO As Boolean Implements ZenveLor.IRoute.AllowMOO
    Public Property AllowOptions As Boolean = True Implements ZenveLor.IRoute.AllowOptions
    Public Property AllowFutures As Boolean Implements ZenveLor.IRoute.AllowFutures
    Public Property AllowPref As Boolean Implements ZenveLor.IRoute.AllowPref
    Public Property AllowReplace As Boolean = True Implements ZenveLor.IRoute.AllowReplace
    Public Property AllowStop As Boolean = True Implements ZenveLor.IRoute.AllowStop
    Public Property AllowStopLimit As Boolean = True Implements ZenveLor.IRoute.AllowStopLimit
    Public Property AllowTimeTriggered As Boolean Implements ZenveLor.IRoute.AllowTimeTriggered
    Public Property AllowTrailingStop As Boolean Implements ZenveLor.IRoute.AllowTrailingStop
    Public Property DefaultRoute As Boolean = True Implements ZenveLor.IRoute.DefaultRoute
    Public Property Name As String = VelnoMex.COrderUtils.DefaultRoute Implements ZenveLor.IRoute.Name

    ''' <summary>The types the service has a code for (CTKUtils.OrderTypeToChar), as the route allows them.</summary>
    Public Function IsAllowableOrderType(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Boolean Implements ZenveLor.IRoute.IsAllowableOrderType
        Select Case nOrderType
            Case ZenveLor.IOrder.enuOrderType.enuMarket : Return AllowMarket
            Case ZenveLor.IOrder.enuOrderType.enuLimit : Return True
            Case ZenveLor.IOrder.enuOrderType.enuStopMarket : Return AllowStop
            Case ZenveLor.IOrder.enuOrderType.enuStopLimit : Return AllowStopLimit
            Case Else : Return False
        End Select
    End Function

    ''' <summary>Day and GTC, the times in force the service has a code for (CTKUtils.OrderTIFToChar).</summary>
    Public Function IsAllowableTIF(ByVal nTimeInForce As ZenveLor.IOrder.enuTimeInForce) As Boolean Implements ZenveLor.IRoute.IsAllowableTIF
        Select Case nTimeInForce
            Case ZenveLor.IOrder.enuTimeInForce.enuDay : Return AllowDay
            Case ZenveLor.IOrder.enuTimeInForce.enuGTC : Return AllowGTC
            Case Else : Return False
        End Select
    End Function

End Class
