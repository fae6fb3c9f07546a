' Keeps routes in a string-keyed DictionaryBase and exposes them through IRouteCollection: add,
' remove, look up, list, count and find the route flagged as default. The validation hooks are
' overridden to do nothing, so any key and value go straight into the underlying Hashtable.
Imports ZenveLor

Public Class CRouteCollection
	Inherits System.Collections.DictionaryBase
	Implements IRouteCollection

	Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)
		' Do nothing
	End Sub
	Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)
		' Do nothing
	End Sub
	Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)
		' Do nothing
	End Sub
	Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
		Return oCurrentValue
	End Function

#Region "Implementation"
	Private Sub AddRoute(ByVal sRouteName As String, ByVal oRoute As IRoute) Implements IRouteCollection.AddRoute
		' Hashtable Add throws for a name already present. By contrast, RemoveRoute and the Route
		' setter skip unknown names without error.
		Dictionary.Add(sRouteName, oRoute)
	End Sub

	Private Sub ClearRoutes() Implements IRouteCollection.ClearRoutes
		Clear()
	End Sub

	Private Function ContainsRoute(ByVal sRouteName As String) As Boolean Implements IRouteCollection.ContainsRoute
		Return Dictionary.Contains(sRouteName)
	End Function

	Private Sub RemoveRoute(ByVal sRouteName As String) Implements IRouteCollection.RemoveRoute
		If Me.ContainsRoute(sRouteName) = True Then
			Dictionary.Remove(sRouteName)
		End If
	End Sub

	''' <summary>
	''' The getter returns Nothing for an unknown name; the setter only replaces an existing route
	''' and never adds one.
	''' </summary>
	Private Property Route(ByVal sRouteName As String) As IRoute Implements IRouteCollection.Route
		Get
			If ContainsRoute(sRouteName) Then
				Return CType(Dictionary(sRouteName), IRoute)
			End If
			Return Nothing
		End Get
		Set(ByVal Value As Zenvelor.IRoute)
			If ContainsRoute(sRouteName) Then
				Dictionary(sRouteName) = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Returns the first route with its DefaultRoute flag set in Hashtable enumeration order, which
	''' is unspecified, so with several flagged routes the choice is not fixed. Returns Nothing when
	''' none is flagged.
	''' </summary>
	Private ReadOnly Property DefaultRoute() As IRoute Implements IRouteCollection.DefaultRoute
		Get
			Dim oEnumerator As System.Collections.IEnumerator
			Dim oRoute As IRoute

			oEnumerator = Dictionary.Values.GetEnumerator
			Do While oEnumerator.MoveNext
				oRoute = CType(oEnumerator.Current, IRoute)
				If oRoute.DefaultRoute Then
					Return oRoute
				End If
			Loop

			Return Nothing
		End Get
	End Property

	Private ReadOnly Property Routes() As IRoute() Implements IRouteCollection.Routes
		Get
			Dim aoRoutes() As IRoute
			' With no routes this ReDims to -1, giving an empty array rather than Nothing.
			ReDim aoRoutes(Dictionary.Count - 1)
			Dictionary.Values.CopyTo(aoRoutes, 0)
			Return aoRoutes
		End Get
	End Property

	Private ReadOnly Property NumRoutes() As Integer Implements IRouteCollection.NumRoutes
		Get
			Return Count
		End Get
	End Property
#End Region

End Class
