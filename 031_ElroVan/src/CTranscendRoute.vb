' Holds one route's permission flags and answers whether an order type or time-in-force may be
' sent on that route. The flags are written and read only through the IRoute properties, because
' every member is Private and implements an interface member. The two IsAllowable checks then
' consult those flags. Until a caller sets them, each flag keeps its Boolean default of False. So
' before configuration, every order type or time-in-force that maps to a flag is rejected.
Option Strict Off
Imports ZenveLor


Friend Class CTranscendRoute
	Implements IRoute
	
	''' <summary>
	''' One flag per order feature. Some are read by IRoute_IsAllowableOrderType, some by
	''' IRoute_IsAllowableTIF, and some only through their properties. All start as False.
	''' </summary>
	Private mbAllowOptions As Boolean
	Private mbAllowFutures As Boolean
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
    ''' Stored and returned through DefaultRoute and Name only; neither check below consults them.
    ''' </summary>
    Private mbDefaultRoute As Boolean
    Private msRouteName As String

    ''' <summary>
    ''' Select Case True runs the first case whose expression is True, so the order of cases decides
    ''' which flag answers. Case order matters when one order type fits several COrderUtils tests. A
    ''' type that matches no case, for instance one that none of the COrderUtils tests recognise, is
    ''' allowed, because bValid stays True.
    ''' </summary>
    Private Function IRoute_IsAllowableOrderType(ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements ZenveLor.IRoute.IsAllowableOrderType
        Dim bValid As Boolean

        bValid = True

        Select Case True
            ' The combined test must come before the separate discretionary and reserve tests.
            ' Otherwise a type that is both would stop at the discretionary case, and
            ' mbAllowDiscReserve would never be read. VB's And evaluates both calls here.
            Case VelnoMex.COrderUtils.IsDiscretionaryOrder(nOrderType) And _
                 VelnoMex.COrderUtils.IsReserveOrder(nOrderType)
                Return Me.mbAllowDiscReserve

            Case VelnoMex.COrderUtils.IsDiscretionaryOrder(nOrderType)
                Return Me.mbAllowDiscretionary

            Case VelnoMex.COrderUtils.IsReserveOrder(nOrderType)
                Return Me.mbAllowReserve

            ' Market-on-open and market-on-close are tested by exact value before the general
            ' IsMarketOrder test. This way they answer with their own flags even if IsMarketOrder
            ' also returns True for them.
            Case nOrderType = IOrder.enuOrderType.enuMarketOpen
                Return Me.mbAllowMOO

            Case nOrderType = IOrder.enuOrderType.enuMarketClose
                Return Me.mbAllowMOC

            Case VelnoMex.COrderUtils.IsMarketOrder(nOrderType)
                Return Me.mbAllowMarket

            ' Stop-limit is tested before IsStopOrder for the same reason, so it is governed by
            ' mbAllowStopLimit rather than mbAllowStop.
            Case nOrderType = IOrder.enuOrderType.enuStopLimit
                Return Me.mbAllowStopLimit

            Case VelnoMex.COrderUtils.IsStopOrder(nOrderType)
                Return Me.mbAllowStop

            Case VelnoMex.COrderUtils.IsTrailingOrder(nOrderType)
                Return Me.mbAllowTrailingStop

            Case VelnoMex.COrderUtils.IsTTOOrder(nOrderType)
                Return Me.mbAllowTTO

        End Select

        ' Reached only when no case matched.
        Return bValid
    End Function

    ''' <summary>
    ''' Only five time-in-force values are mapped. Any other value, such as enuNone, leaves the
    ''' Select with no Return, so the function yields the Boolean default False.
    ''' </summary>
    Private Function IRoute_IsAllowableTIF(ByVal nTimeInForce As IOrder.enuTimeInForce) As Boolean Implements ZenveLor.IRoute.IsAllowableTIF
        Select Case nTimeInForce
            Case IOrder.enuTimeInForce.enuDay: Return Me.mbAllowDay
            Case IOrder.enuTimeInForce.enuDayNB: Return Me.mbAllowDayNB
            Case IOrder.enuTimeInForce.enuDayPlus: Return Me.mbAllowDayPlus
            Case IOrder.enuTimeInForce.enuGTC: Return Me.mbAllowGTC
            Case IOrder.enuTimeInForce.enuIOC: Return Me.mbAllowIOC
        End Select
    End Function

    ''' <summary>
    ''' Like every property below, this is Private but implements IRoute, so callers reach it only
    ''' through an IRoute reference. The setter stores the value with no checks.
    ''' </summary>
    Private Property AllowDay() As Boolean Implements IRoute.AllowDay
        Get
            Return Me.mbAllowDay
        End Get
        Set(ByVal Value As Boolean)
            mbAllowDay = Value
        End Set
    End Property


	Private Property AllowDayPlus() As Boolean Implements IRoute.AllowDayPlus
		Get
			Return mbAllowDayPlus
		End Get
		Set(ByVal Value As Boolean)
            mbAllowDayPlus = Value
        End Set
	End Property

	Private Property AllowOptions() As Boolean Implements IRoute.AllowOptions
		Get
			Return mbAllowOptions
		End Get
		Set(ByVal Value As Boolean)
            mbAllowOptions = Value
        End Set
	End Property

	Private Property AllowFutures() As Boolean Implements IRoute.AllowFutures
		Get
            Return mbAllowFutures
		End Get
		Set(ByVal Value As Boolean)
            mbAllowFutures = Value
        End Set
	End Property

    Private Property AllowGTC() As Boolean Implements IRoute.AllowGTC
        Get
            Return mbAllowGTC
        End Get
        Set(ByVal Value As Boolean)
            mbAllowGTC = Value
        End Set
    End Property

    Private Property AllowIOC() As Boolean Implements IRoute.AllowIOC
        Get
            Return mbAllowIOC
        End Get
        Set(ByVal Value As Boolean)
            mbAllowIOC = Value
        End Set
    End Property

	Private Property AllowMarket() As Boolean Implements IRoute.AllowMarket
		Get
            Return mbAllowMarket
		End Get
		Set(ByVal Value As Boolean)
            mbAllowMarket = Value
        End Set
	End Property

	Private Property AllowMOC() As Boolean Implements IRoute.AllowMOC
		Get
			Return mbAllowMOC
		End Get
		Set(ByVal Value As Boolean)
            mbAllowMOC = Value
        End Set
	End Property

	Private Property AllowMOO() As Boolean Implements IRoute.AllowMOO
		Get
			Return mbAllowMOO
		End Get
		Set(ByVal Value As Boolean)
            mbAllowMOO = Value
        End Set
	End Property

	Private Property AllowPref() As Boolean Implements IRoute.AllowPref
		Get
			Return mbAllowPref
		End Get
		Set(ByVal Value As Boolean)
            mbAllowPref = Value
        End Set
	End Property

	Private Property AllowReplace() As Boolean Implements IRoute.AllowReplace
		Get
			Return mbAllowReplace
		End Get
		Set(ByVal Value As Boolean)
            mbAllowReplace = Value
        End Set
	End Property

	Private Property AllowStop() As Boolean Implements IRoute.AllowStop
		Get
			Return mbAllowStop
		End Get
		Set(ByVal Value As Boolean)
            mbAllowStop = Value
        End Set
    End Property

    Private Property AllowStopLimit() As Boolean Implements IRoute.AllowStopLimit
        Get
            Return mbAllowStopLimit
        End Get
        Set(ByVal Value As Boolean)
            mbAllowStopLimit = Value
        End Set
    End Property

    Private Property AllowTimeTriggered() As Boolean Implements IRoute.AllowTimeTriggered
		Get
			Return mbAllowTimeTriggered
		End Get
		Set(ByVal Value As Boolean)
            mbAllowTimeTriggered = Value
        End Set
	End Property


	Private Property AllowTrailingStop() As Boolean Implements IRoute.AllowTrailingStop
		Get
			Return mbAllowTrailingStop
		End Get
		Set(ByVal Value As Boolean)
            mbAllowTrailingStop = Value
        End Set
	End Property

	''' <summary>
	''' Stored and returned as given. Nothing in this class uses it to choose between routes.
	''' </summary>
	Private Property DefaultRoute() As Boolean Implements IRoute.DefaultRoute
		Get
            Return mbDefaultRoute
		End Get
		Set(ByVal Value As Boolean)
            mbDefaultRoute = Value
        End Set
	End Property


    ''' <summary>
    ''' Any string, including Nothing, is stored unchanged.
    ''' </summary>
    Private Property Name() As String Implements IRoute.Name
        Get
            Return msRouteName
        End Get
        Set(ByVal Value As String)
            msRouteName = Value
        End Set
    End Property
End Class
