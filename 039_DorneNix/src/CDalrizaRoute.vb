' Describes one fixed order route: which order types and time-in-force values it accepts, and a
' few fixed flags. Most Allow properties do not hold their own answer; they call
' IsAllowableOrderType or IsAllowableTIF, so the Select Case lists in those two functions decide
' them. The remaining flags and the name are hard-coded. The class keeps no state, so each getter
' works out its value on every call.
#Region " Imports "
Imports ZenveLor
#End Region

Public Class CDalrizaRoute
	Implements IRoute

#Region " Properties "
	''' <summary>
	''' Members are Private and can be reached only through an IRoute reference.
	''' </summary>
	Private Property IRoute_AllowDay() As Boolean Implements IRoute.AllowDay
		Get
			' enuDay is in the list in IsAllowableTIF, so this returns True.
			Return IRoute_IsAllowableTIF(IOrder.enuTimeInForce.enuDay)
		End Get
		Set(ByVal value As Boolean)
			' The setter raises instead of storing, so that the flag always follows
			' IsAllowableTIF; any assignment through IRoute fails at run time.
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowDayPlus() As Boolean Implements IRoute.AllowDayPlus
		Get
			' enuDayPlus is not in the TIF list, so this returns False.
			Return IRoute_IsAllowableTIF(IOrder.enuTimeInForce.enuDayPlus)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	''' <summary>
	''' The value is hard-coded and no lookup is made. The setter is empty, so assignments are
	''' silently dropped instead of raising.
	''' </summary>
	Private Property IRoute_AllowFutures() As Boolean Implements IRoute.AllowFutures
		Get
			Return True
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property
	Private Property IRoute_AllowGTC() As Boolean Implements IRoute.AllowGTC
		Get
			Return IRoute_IsAllowableTIF(IOrder.enuTimeInForce.enuGTC)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowIOC() As Boolean Implements IRoute.AllowIOC
		Get
			' enuIOC falls to Case Else in IsAllowableTIF, so this returns False.
			Return IRoute_IsAllowableTIF(IOrder.enuTimeInForce.enuIOC)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowMarket() As Boolean Implements IRoute.AllowMarket
		Get
			Return IRoute_IsAllowableOrderType(IOrder.enuOrderType.enuMarket)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowMOC() As Boolean Implements IRoute.AllowMOC
		Get
			' enuMarketClose is not in the order-type list, so this returns False. AllowMOO and
			' AllowTrailingStop return False for the same reason.
			Return IRoute_IsAllowableOrderType(IOrder.enuOrderType.enuMarketClose)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowMOO() As Boolean Implements IRoute.AllowMOO
		Get
			Return IRoute_IsAllowableOrderType(IOrder.enuOrderType.enuMarketOpen)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowOptions() As Boolean Implements IRoute.AllowOptions
		Get
			Return False
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property
	Private Property IRoute_AllowPref() As Boolean Implements IRoute.AllowPref
		Get
			Return False
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowReplace() As Boolean Implements IRoute.AllowReplace
		Get
			Return True
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowStop() As Boolean Implements IRoute.AllowStop
		Get
			' enuStopMarket is listed in IsAllowableOrderType, so this returns True.
			Return IRoute_IsAllowableOrderType(IOrder.enuOrderType.enuStopMarket)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowStopLimit() As Boolean Implements IRoute.AllowStopLimit
		Get
			Return IRoute_IsAllowableOrderType(IOrder.enuOrderType.enuStopLimit)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowTimeTriggered() As Boolean Implements IRoute.AllowTimeTriggered
		Get
			' This is hard-coded and no order type is checked, so editing the order-type list does
			' not change it.
			Return False
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	Private Property IRoute_AllowTrailingStop() As Boolean Implements IRoute.AllowTrailingStop
		Get
			Return IRoute_IsAllowableOrderType(IOrder.enuOrderType.enuTrailingStop)
		End Get
		Set(ByVal value As Boolean)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
	''' <summary>
	''' Always True. As with AllowFutures and AllowOptions, the setter drops the value instead of
	''' raising.
	''' </summary>
	Private Property IRoute_DefaultRoute() As Boolean Implements IRoute.DefaultRoute
		Get
			Return True
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property
	Private Property IRoute_Name() As String Implements IRoute.Name
		Get
			Return "Default"
		End Get
		Set(ByVal value As String)
			Err.Raise(Number:=&H80004001, Source:="CDalrizaRoute", Description:="Set should not be used.")
		End Set
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Market, limit, stop-market and stop-limit are accepted here. Adding a case changes the
	''' matching Allow property. For example, adding enuMarketClose would make AllowMOC return True.
	''' No property in this class reads enuLimit.
	''' </summary>
	Private Function IRoute_IsAllowableOrderType(ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IRoute.IsAllowableOrderType
		Select Case nOrderType
			Case IOrder.enuOrderType.enuMarket, _
				 IOrder.enuOrderType.enuLimit, _
				 IOrder.enuOrderType.enuStopMarket, _
				 IOrder.enuOrderType.enuStopLimit

				Return True
			' Every other value returns False, including a number outside the enumeration.
			Case Else
				Return False

		End Select
	End Function

	''' <summary>
	''' Only Day and GTC pass. AllowDay, AllowDayPlus, AllowGTC and AllowIOC all read this list.
	''' </summary>
	Private Function IRoute_IsAllowableTIF(ByVal nTimeInForce As IOrder.enuTimeInForce) As Boolean Implements IRoute.IsAllowableTIF
		Select Case nTimeInForce
			Case IOrder.enuTimeInForce.enuDay, _
				 IOrder.enuTimeInForce.enuGTC

				Return True
			Case Else
				Return False
		End Select
	End Function
#End Region
End Class
