' Holds plot templates in a keyed collection. Stop, pattern and trade-plan plots always get a
' fixed key, and every other plot gets a key made from a running counter and its plottable's name.
' Each Add overload ends in the base Add, and all but the type-only one route through
' Add(template) so that a key is always generated. Dispose and Clear both dispose each template's
' plottable, empty the collection and reset the counter, so numbering restarts afterwards. Every
' member logs any exception that FilterNativeException accepts and returns normally. Exceptions
' the filter rejects reach the caller.
Option Explicit On
Option Strict On

<ComClass("EACD0924-3256-4DAF-AEFD-12DA8EFB457F", "71009D68-847D-4DA6-BE26-63814A987A0A")>
Public Class CPlotTemplateCollectionCore
	Inherits VelnoMex.CNSCollection
	Implements System.IDisposable

	''' <summary>
	''' Last number handed out by GenerateKey; it is 0 when the collection is new or after Dispose
	''' or Clear.
	''' </summary>
	Private mnPlotIDCounter As Integer

	''' <summary>
	''' A fixed key from GetKey takes precedence; only when GetKey gives Nothing does the counter
	''' advance, so fixed-key plots never use up a number.
	''' </summary>
	Private Function GenerateKey(ByVal nPlotType As ZenveLor.enuPlotType, ByVal oPlottable As ZenveLor.IZalviRo) As String
		' PURPOSE: generate a key from a plottable and an enuPlotType

		GenerateKey = GetKey(nPlotType)

		If GenerateKey Is Nothing Then
			mnPlotIDCounter = mnPlotIDCounter + 1
			' Seven-digit zero padding: a counter of 4 becomes 5 here and yields "0000005_"
			' followed by the plottable's Name.
			GenerateKey = mnPlotIDCounter.ToString("0000000") & "_" & oPlottable.Name
		End If
	End Function

	''' <summary>
	''' Any plot type other than the three listed falls through with no assignment, so the result is
	''' Nothing, which GenerateKey reads as "needs a numbered key".
	''' </summary>
	Public Function GetKey(ByVal nPlotType As ZenveLor.enuPlotType) As String
		Dim sNativeInfo As String = String.Empty

		Try
			Select Case nPlotType
				Case ZenveLor.enuPlotType.enuPlotTypeStops
					GetKey = "_DrawStops"

				Case ZenveLor.enuPlotType.enuPlotTypePatterns
					GetKey = "_DrawPatterns"

				Case ZenveLor.enuPlotType.enuPlotTypeTradePlans
					GetKey = "_DrawTradePlan"

			End Select
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Public Overloads Sub Add(ByVal oPlotTemplate As VelnoMex.CPlotTemplate)
		Dim sNativeInfo As String = String.Empty

		Try
			Call MyBase.Add(GenerateKey(oPlotTemplate.Type, oPlotTemplate.Plottable), oPlotTemplate)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Overloads Sub Add(ByVal nPlotType As ZenveLor.enuPlotType)
		Dim sNativeInfo As String = String.Empty
		Dim oPlotTemplate As VelnoMex.CPlotTemplate

		Try
			oPlotTemplate = New VelnoMex.CPlotTemplate(nPlotType)
			' No plottable is passed, so this path depends on nPlotType mapping to a fixed key in
			' GetKey; otherwise GenerateKey would read Name from Nothing.
			Call MyBase.Add(GenerateKey(nPlotType, Nothing), oPlotTemplate)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Overloads Sub Add(ByVal nPlotArea As ZenveLor.enuPCDChartZone, ByVal nType As ZenveLor.enuPlotType, ByVal oPlottable As ZenveLor.IZalviRo, ByVal sProgId As String)
		Dim sNativeInfo As String = String.Empty

		Try
			' Routed through Add(template) so the key comes from the new template's own Type and
			' Plottable.
			Call Add(New VelnoMex.CPlotTemplate(nPlotArea, nType, oPlottable, sProgId))
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Overloads Sub Add(ByVal nPlotArea As ZenveLor.enuPCDChartZone, ByVal nType As ZenveLor.enuPlotType, ByVal oPlottable As ZenveLor.IZalviRo, ByVal sProgId As String, ByVal nSubProgId As Integer)
		Dim sNativeInfo As String = String.Empty

		Try
			Call Add(New VelnoMex.CPlotTemplate(nPlotArea, nType, oPlottable, sProgId, nSubProgId))
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
		' NOTE: we use early binding when we automate the charts, so we don't need to dispose of the actual
		' automation object, just clear the object instance variables

		Dim sNativeInfo As String = String.Empty
		Dim oTemplate As VelnoMex.CPlotTemplate

		Try
			' Only the plottables are disposed; the templates themselves are just dropped when the
			' base collection is cleared.
			For Each oTemplate In MyBase.Values
				If Not oTemplate.Plottable Is Nothing Then
					oTemplate.Plottable.Dispose()
				End If
			Next oTemplate

			' MyBase.Clear is called here instead of Clear, because the overridden Clear calls
			' Dispose and would otherwise recurse.
			Call MyBase.Clear()

			' Resetting the counter makes the next numbered key start again at "0000001".
			mnPlotIDCounter = 0
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Emptying the collection goes through Dispose, so clearing also disposes every plottable and
	''' resets key numbering.
	''' </summary>
	Public Overrides Sub Clear()
		' PURPOSE: make a currently defined collection

		Dim sNativeInfo As String = String.Empty

		Try
			Call Dispose()
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public ReadOnly Property Item(ByVal nInteger As Integer) As VelnoMex.CPlotTemplate
		Get
			Dim sNativeInfo As String = String.Empty

			Try
				' If the lookup throws and the filter accepts the exception, it is logged and the
				' property returns Nothing.
				Item = CType(MyBase.Item(nInteger), VelnoMex.CPlotTemplate)
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property Item(ByVal sKey As String) As VelnoMex.CPlotTemplate
		Get
			Dim sNativeInfo As String = String.Empty

			Try
				Item = CType(MyBase.Item(sKey), VelnoMex.CPlotTemplate)
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	''' <summary>
	''' Shadows the base Count to add the same filtered logging as the other members; the value is
	''' the base count unchanged.
	''' </summary>
	Public Shadows ReadOnly Property Count() As Integer
		Get
			Dim sNativeInfo As String = String.Empty

			Try
				Count = MyBase.Count
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
End Class
