''' <summary>
''' An MB Trading route as the order client lists it (CMBUtils.SetRouteDetails copies its flags).
''' Order types and times in force that no flag names are allowed; an unknown time in force is not.
''' </summary>
Friend Class CMBRoute
    Implements ZenveLor.IRoute

    ''' <summary>
    ''' Flags copied from the order client's route. AllowOptions, AllowFutures, AllowPref,
    ''' AllowReplace, AllowTimeTriggered and DefaultRoute are not read by either method below.
    ''' </summary>
    Public Property AllowDay As Boolean Implements ZenveLor.IRoute.AllowDay
    Public Property AllowDayPlus As Boolean Implements ZenveLor.IRoute.AllowDayPlus
    Public Property AllowGTC As Boolean Implements ZenveLor.IRoute.AllowGTC
    Public Property AllowIOC As Boolean Implements ZenveLor.IRoute.AllowIOC
    Public Property AllowMarket As Boolean Implements ZenveLor.IRoute.AllowMarket
    Public Property AllowMOC As Boolean Implements ZenveLor.IRoute.AllowMOC
    Public Property AllowMOO As Boolean Implements ZenveLor.IRoute.AllowMOO
    Public Property AllowOptions As Boolean Implements ZenveLor.IRoute.AllowOptions
    Public Property AllowFutures As Boolean Implements ZenveLor.IRoute.AllowFutures
    Public Property AllowPref As Boolean Implements ZenveLor.IRoute.AllowPref
    Public Property AllowReplace As Boolean Implements ZenveLor.IRoute.AllowReplace
    Public Property AllowStop As Boolean Implements ZenveLor.IRoute.AllowStop
    Public Property AllowStopLimit As Boolean Implements ZenveLor.IRoute.AllowStopLimit
    Public Property AllowTimeTriggered As Boolean Implements ZenveLor.IRoute.AllowTimeTriggered
    Public Property AllowTrailingStop As Boolean Implements ZenveLor.IRoute.AllowTrailingStop
    Public Property DefaultRoute As Boolean Implements ZenveLor.IRoute.DefaultRoute
    Public Property Name As String Implements ZenveLor.IRoute.Name

    ''' <summary>
    ''' Select Case True takes the first case whose test holds, so the specific types come first:
    ''' market on open, market on close and stop limit, then trailing before the general stop and
    ''' market tests, which an order type may also pass. Order types that none of these tests names
    ''' are allowed.
    ''' </summary>
    Public Function IsAllowableOrderType(ByVal nOrderType As ZenveLor.IOrder.enuOrderType) As Boolean Implements ZenveLor.IRoute.IsAllowableOrderType
        Select Case True
            Case nOrderType = ZenveLor.IOrder.enuOrderType.enuMarketOpen : Return AllowMOO
            Case nOrderType = ZenveLor.IOrder.enuOrderType.enuMarketClose : Return AllowMOC
            Case nOrderType = ZenveLor.IOrder.enuOrderType.enuStopLimit : Return AllowStopLimit
            Case VelnoMex.COrderUtils.IsTrailingOrder(nOrderType) : Return AllowTrailingStop
            Case VelnoMex.COrderUtils.IsStopOrder(nOrderType) : Return AllowStop
            Case VelnoMex.COrderUtils.IsMarketOrder(nOrderType) : Return AllowMarket
            Case Else : Return True
        End Select
    End Function

    ''' <summary>
    ''' Day and its DayNB form share AllowDay. No time in force (enuNone) always passes, and any
    ''' value not listed here is refused.
    ''' </summary>
    Public Function IsAllowableTIF(ByVal nTimeInForce As ZenveLor.IOrder.enuTimeInForce) As Boolean Implements ZenveLor.IRoute.IsAllowableTIF
        Select Case nTimeInForce
            Case ZenveLor.IOrder.enuTimeInForce.enuNone : Return True
            Case ZenveLor.IOrder.enuTimeInForce.enuDay, ZenveLor.IOrder.enuTimeInForce.enuDayNB : Return AllowDay
            Case ZenveLor.IOrder.enuTimeInForce.enuDayPlus : Return AllowDayPlus
            Case ZenveLor.IOrder.enuTimeInForce.enuGTC : Return AllowGTC
            Case ZenveLor.IOrder.enuTimeInForce.enuIOC : Return AllowIOC
            Case Else : Return False
        End Select
    End Function

End Class
