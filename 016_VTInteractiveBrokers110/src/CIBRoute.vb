' Holds one order route's settings: a name, a default-route flag, and Boolean permissions for
' asset classes, order types and time-in-force values. Callers set the flags through the IRoute
' properties, then ask IsAllowableOrderType or IsAllowableTIF whether an order fits the route.
' Both checks only read the flags. Every member is Private, so it can be reached only through an
' IRoute reference.
Imports ZenveLor

Friend Class CIBRoute
    Implements IRoute

    ' Base variables. 
    Private mbAllowOptions As Boolean
    Private mbAllowFutures As Boolean

    ' Route order availability 
    Private mbAllowAON As Boolean
    Private mbAllowConditional As Boolean
    Private mbAllowDay As Boolean
    Private mbAllowDayNB As Boolean
    Private mbAllowDayPlus As Boolean
    Private mbAllowDiscReserve As Boolean
    Private mbAllowDiscretionary As Boolean
    Private mbAllowGTC As Boolean
    Private mbAllowIOC As Boolean
    Private mbAllowMarket As Boolean
    Private mbAllowMOC As Boolean
    Private mbAllowMOO As Boolean
    Private mbAllowNOW As Boolean
    Private mbAllowPostNoPref As Boolean
    Private mbAllowPref As Boolean
    Private mbAllowReplace As Boolean
    Private mbAllowReserve As Boolean
    Private mbAllowStop As Boolean
    Private mbAllowStopLimit As Boolean
    Private mbAllowTHRU As Boolean
    Private mbAllowTimeTriggered As Boolean
    Private mbAllowTrailingStop As Boolean
    Private mbAllowTTO As Boolean
    ''' <summary>
    ''' Stored and returned exactly as set; nothing in this class compares it with other routes.
    ''' </summary>
    Private mbDefaultRoute As Boolean
    ''' <summary>
    ''' Route name, Nothing until the Name property is assigned.
    ''' </summary>
    Private msRouteName As String

    ''' <summary>
    ''' Determines if an order type is allowed for a route.
    ''' </summary>
    Private Function IsAllowableOrderType(ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IRoute.IsAllowableOrderType

        ' Call the function to determine if the requested order type is allowed for this route.
        ' These virtual functions must not descend thrrough the class heirarchy.
        Select Case True
            ' Select Case True compares True with each Boolean in turn, and the first match wins,
            ' so order matters. An order that is both discretionary and reserve must be caught
            ' here, before either single test below. And evaluates both helper calls.
            Case Is = VelnoMex.COrderUtils.IsDiscretionaryOrder(nOrderType) And VelnoMex.COrderUtils.IsReserveOrder(nOrderType)
                Return mbAllowDiscReserve
            Case Is = VelnoMex.COrderUtils.IsDiscretionaryOrder(nOrderType)
                Return mbAllowDiscretionary
            Case Is = VelnoMex.COrderUtils.IsReserveOrder(nOrderType)
                Return mbAllowReserve
            ' Open and close market orders are tested before the general IsMarketOrder check. That
            ' way they answer to their own MOO and MOC flags even if that check would also match
            ' them.
            Case Is = nOrderType = IOrder.enuOrderType.enuMarketOpen
                Return mbAllowMOO
            Case Is = nOrderType = IOrder.enuOrderType.enuMarketClose
                Return mbAllowMOC
            Case Is = VelnoMex.COrderUtils.IsMarketOrder(nOrderType)
                Return mbAllowMarket
            ' Stop-limit comes before IsStopOrder for the same reason, so it reads
            ' mbAllowStopLimit rather than mbAllowStop.
            Case Is = nOrderType = IOrder.enuOrderType.enuStopLimit
                Return mbAllowStopLimit
            Case Is = VelnoMex.COrderUtils.IsStopOrder(nOrderType)
                Return mbAllowStop
            Case Is = VelnoMex.COrderUtils.IsTrailingOrder(nOrderType)
                Return mbAllowTrailingStop
            ' Types that match none of the tests above are allowed unless they are TTO orders,
            ' which follow mbAllowTTO. A route therefore cannot forbid such types through these
            ' flags.
            Case Else
                If VelnoMex.COrderUtils.IsTTOOrder(nOrderType) Then Return mbAllowTTO
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Only Day, DayNB, DayPlus, GTC and IOC have flags. Any other value, such as OPG, leaves the
    ''' Select without a Return and yields False, the Boolean default.
    ''' </summary>
    Private Function IsAllowableTIF(ByVal nTimeInForce As IOrder.enuTimeInForce) As Boolean Implements IRoute.IsAllowableTIF
        Select Case nTimeInForce
            Case IOrder.enuTimeInForce.enuDay : Return mbAllowDay
            Case IOrder.enuTimeInForce.enuDayNB : Return mbAllowDayNB
            Case IOrder.enuTimeInForce.enuDayPlus : Return mbAllowDayPlus
            Case IOrder.enuTimeInForce.enuGTC : Return mbAllowGTC
            Case IOrder.enuTimeInForce.enuIOC : Return mbAllowIOC
        End Select
    End Function

    ''' <summary>
    ''' Each Allow property is a plain read/write pass-through to its flag with no validation. A
    ''' change takes effect on the next IsAllowable call.
    ''' </summary>
    Private Property AllowDay() As Boolean Implements IRoute.AllowDay
        Get
            AllowDay = mbAllowDay
        End Get
        Set(ByVal Value As Boolean)
            mbAllowDay = Value
        End Set
    End Property

    Private Property AllowDayPlus() As Boolean Implements IRoute.AllowDayPlus
        Get
            AllowDayPlus = mbAllowDayPlus
        End Get
        Set(ByVal Value As Boolean)
            mbAllowDayPlus = Value
        End Set
    End Property
    ''' <summary>
    ''' The lower-case name still implements IRoute.AllowOptions, since Visual Basic names are not
    ''' case-sensitive.
    ''' </summary>
    Private Property allowoptions() As Boolean Implements IRoute.AllowOptions
        Get
            allowoptions = mbAllowOptions
        End Get
        Set(ByVal Value As Boolean)
            mbAllowOptions = Value
        End Set
    End Property
    Private Property allowfutures() As Boolean Implements IRoute.AllowFutures
        Get
            allowfutures = mbAllowFutures
        End Get
        Set(ByVal Value As Boolean)
            mbAllowFutures = Value
        End Set
    End Property
    Private Property AllowGTC() As Boolean Implements IRoute.AllowGTC
        Get
            AllowGTC = mbAllowGTC
        End Get
        Set(ByVal Value As Boolean)
            mbAllowGTC = Value
        End Set
    End Property
    Private Property AllowIOC() As Boolean Implements IRoute.AllowIOC
        Get
            AllowIOC = mbAllowIOC
        End Get
        Set(ByVal Value As Boolean)
            mbAllowIOC = Value
        End Set
    End Property
    Private Property AllowMarket() As Boolean Implements IRoute.AllowMarket
        Get
            AllowMarket = mbAllowMarket
        End Get
        Set(ByVal value As Boolean)
            mbAllowMarket = value
        End Set
    End Property
    Private Property AllowMOC() As Boolean Implements IRoute.AllowMOC
        Get
            AllowMOC = mbAllowMOC
        End Get
        Set(ByVal Value As Boolean)
            mbAllowMOC = Value
        End Set
    End Property
    Private Property AllowMOO() As Boolean Implements IRoute.AllowMOO
        Get
            AllowMOO = mbAllowMOO
        End Get
        Set(ByVal Value As Boolean)
            mbAllowMOO = Value
        End Set
    End Property
    Private Property AllowPref() As Boolean Implements IRoute.AllowPref
        Get
            AllowPref = mbAllowPref
        End Get
        Set(ByVal Value As Boolean)
            mbAllowPref = Value
        End Set
    End Property
    Private Property AllowReplace() As Boolean Implements IRoute.AllowReplace
        Get
            AllowReplace = mbAllowReplace
        End Get
        Set(ByVal Value As Boolean)
            mbAllowReplace = Value
        End Set
    End Property
    Private Property AllowStop() As Boolean Implements IRoute.AllowStop
        Get
            AllowStop = mbAllowStop
        End Get
        Set(ByVal Value As Boolean)
            mbAllowStop = Value
        End Set
    End Property
    Private Property AllowStopLimit() As Boolean Implements IRoute.AllowStopLimit
        Get
            AllowStopLimit = mbAllowStopLimit
        End Get
        Set(ByVal Value As Boolean)
            mbAllowStopLimit = Value
        End Set
    End Property
    Private Property AllowTimeTriggered() As Boolean Implements IRoute.AllowTimeTriggered
        Get
            AllowTimeTriggered = mbAllowTimeTriggered
        End Get
        Set(ByVal Value As Boolean)
            mbAllowTimeTriggered = Value
        End Set
    End Property
    Private Property AllowTrailingStop() As Boolean Implements IRoute.AllowTrailingStop
        Get
            AllowTrailingStop = mbAllowTrailingStop
        End Get
        Set(ByVal Value As Boolean)
            mbAllowTrailingStop = Value
        End Set
    End Property
    Private Property DefaultRoute() As Boolean Implements IRoute.DefaultRoute
        Get
            DefaultRoute = mbDefaultRoute
        End Get
        Set(ByVal Value As Boolean)
            mbDefaultRoute = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the name exactly as given, including Nothing or an empty string; nothing here trims
    ''' or checks it.
    ''' </summary>
    Private Property Name() As String Implements IRoute.Name
        Get
            Name = msRouteName
        End Get
        Set(ByVal Value As String)		 'Assign value to the property
            msRouteName = Value
        End Set
    End Property

End Class
