' Exposes the chart's data source, real-time data, analysis object, template, chart type, handle,
' display flags and integer color settings as properties of the partial CChart class. Every getter
' reads its backing field inside a Try whose exception filter passes the current exception
' pointers and sNativeInfo to modOTError.FilterNativeException, and the Catch logs the managed
' stack trace together with that native text. Most setters compare the incoming value with the
' stored field and, only when they differ, store it and call SetDirty with a key naming the
' change. The DP, Template and ChartHandle setters store without calling SetDirty. Both price bar
' edge colors report the same "ColorPrice" key.
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VTProcess110
Imports System.Collections.Generic

Partial Public Class CChart
	Implements IGalmeLia
	Implements IOTGraph
	Implements IOTDataNotify
	Implements IOTAnalyzeNotify
	Implements IOTPicture
	Implements IOTGraphManager
	Implements IOTGraphNotify
	Implements IDisposable
	
	''' <summary>
	''' The data source behind the chart, exposed through IGalmeLia. It can be read and replaced from
	''' outside.
	''' </summary>
	Public Property DP() As ZenveLor.IOTDP Implements ZenveLor.IGalmeLia.DP
		Get
			' Starts empty and is passed to FilterNativeException in the When clause, so the Catch
			' below can log whatever native detail the filter wrote into it.
			Dim sNativeInfo As String = String.Empty
			Try
				' Assigning to the property name sets the getter's return value; if the Catch runs
				' before this assignment, the getter returns Nothing.
				DP = moDP
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				' The exception is logged and swallowed rather than rethrown, so the caller gets
				' the property's default result. If the filter returned False, the Catch never
				' runs and the exception propagates to the caller instead.
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal oDP As ZenveLor.IOTDP)
			' The new source is stored without a SetDirty call, so replacing it does not by itself
			' mark the chart dirty.
			moDP = oDP
		End Set
	End Property
	
	''' <summary>
	''' Read-only, so callers can use the CRTData instance held in moRTData but cannot replace it
	''' through this property.
	''' </summary>
	Public ReadOnly Property RTData() As CRTData
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				' For this reference type a swallowed exception leaves the result as Nothing, so
				' callers should allow for a null return.
				RTData = moRTData
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Read-only access to the CAnalyze instance in moAnalyze, using the same getter-only guarded
	''' pattern as RTData.
	''' </summary>
	Public ReadOnly Property Analyze() As CAnalyze
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Analyze = moAnalyze
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property
	
	''' <summary>
	''' Setting a new template may dispose the old one, so code that still holds the previous
	''' template reference must not use it after replacing a custom template.
	''' </summary>
	Public Property Template() As CChartTemplate
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				Template = moTemplate
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal oTemplate As CChartTemplate)
			' Both checks matter: the first skips disposal when no template is held yet, and the
			' second keeps a re-assignment of the current instance from disposing the object that
			' is about to be stored again.
			If (Not moTemplate Is Nothing) AndAlso (Not moTemplate Is oTemplate) Then
				'Dispose of any old custom template:
				If (moTemplate.Custom = True) Then
					' Only templates whose Custom flag is True are disposed here; any other
					' outgoing template is simply dropped from moTemplate.
					moTemplate.Dispose()
				End If
			End If
			' Nothing is accepted and stored as-is, and no SetDirty call follows, so a template
			' swap does not mark the chart dirty on its own.
			moTemplate = oTemplate
		End Set
	End Property
	
	''' <summary>
	''' The chart type is one of the change-tracked settings reported to SetDirty under the
	''' "ChartType" key.
	''' </summary>
	Public Property ChartType() As enuChartType
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ChartType = mnChartType
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal nChartType As enuChartType)
			' Example: if mnChartType already holds the assigned value, the setter returns at once
			' and SetDirty is not called, so redundant assignments are free of side effects.
			If (mnChartType <> nChartType) Then
				mnChartType = nChartType
				Call Me.SetDirty("ChartType")
			End If
		End Set
	End Property
	
	''' <summary>
	''' An integer handle that is stored and returned without validation; zero or any other value is
	''' accepted as given.
	''' </summary>
	Public Property ChartHandle() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ChartHandle = mlChartHandle
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lChartHandle As Integer)
			' Stored unconditionally with no comparison and no SetDirty call, unlike the display
			' properties below.
			mlChartHandle = lChartHandle
		End Set
	End Property
	
	''' <summary>
	''' Grid visibility is change-tracked under the "ShowGrid" key.
	''' </summary>
	Public Property ShowGrid() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ShowGrid = mbShowGrid
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal bShowGrid As Boolean)
			' Setting True when mbShowGrid is already True does nothing; only a real change stores
			' the flag and calls SetDirty.
			If (mbShowGrid <> bShowGrid) Then
				mbShowGrid = bShowGrid
				Call Me.SetDirty("ShowGrid")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Date-scale visibility follows the same compare, store and SetDirty sequence, reporting
	''' "ShowDateScale".
	''' </summary>
	Public Property ShowDateScale() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ShowDateScale = mbShowDateScale
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			If (mbShowDateScale <> Value) Then
				mbShowDateScale = Value
				Call Me.SetDirty("ShowDateScale")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Volume-data visibility is change-tracked under the "ShowVolumeData" key.
	''' </summary>
	Public Property ShowVolumeData() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ShowVolumeData = mbShowVolumeData
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal bShowVolumeData As Boolean)
			If (mbShowVolumeData <> bShowVolumeData) Then
				mbShowVolumeData = bShowVolumeData
				Call Me.SetDirty("ShowVolumeData")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Colors are plain Integers with no range check, so any 32-bit value, including a negative
	''' one, is stored and reported as a change.
	''' </summary>
	Public Property ColorBackground() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorBackground = mlColorBackground
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorBackground As Integer)
			' Comparing before assigning means only an actual color change reaches SetDirty with
			' "ColorBackground".
			If (mlColorBackground <> lColorBackground) Then
				mlColorBackground = lColorBackground
				Call Me.SetDirty("ColorBackground")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Title color is change-tracked under the "ColorTitle" key.
	''' </summary>
	Public Property ColorTitle() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorTitle = mlColorTitle
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorTitle As Integer)
			If (mlColorTitle <> lColorTitle) Then
				mlColorTitle = lColorTitle
				Call Me.SetDirty("ColorTitle")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Text color is change-tracked under the "ColorText" key.
	''' </summary>
	Public Property ColorText() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorText = mlColorText
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorText As Integer)
			If (mlColorText <> lColorText) Then
				mlColorText = lColorText
				Call Me.SetDirty("ColorText")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Divider color is change-tracked under the "ColorDivider" key.
	''' </summary>
	Public Property ColorDivider() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorDivider = mlColorDivider
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorDivider As Integer)
			If (mlColorDivider <> lColorDivider) Then
				mlColorDivider = lColorDivider
				Call Me.SetDirty("ColorDivider")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Grid color is change-tracked under "ColorGrid", separate from the ShowGrid flag, so changing
	''' the color alone does not report "ShowGrid".
	''' </summary>
	Public Property ColorGrid() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorGrid = mlColorGrid
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorGrid As Integer)
			If (mlColorGrid <> lColorGrid) Then
				mlColorGrid = lColorGrid
				Call Me.SetDirty("ColorGrid")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' The up-edge color reports the shared key "ColorPrice" rather than a key of its own.
	''' </summary>
	Public Property ColorPriceBarEdgeUp() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorPriceBarEdgeUp = mlColorPriceBarEdgeUp
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorPriceBarEdgeUp As Integer)
			If (mlColorPriceBarEdgeUp <> lColorPriceBarEdgeUp) Then
				mlColorPriceBarEdgeUp = lColorPriceBarEdgeUp
				' Because the down-edge setter sends the same key, SetDirty cannot tell from the
				' key alone which edge color changed. Example: changing only the up edge and
				' changing only the down edge both produce "ColorPrice".
				Call Me.SetDirty("ColorPrice")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Mirror of ColorPriceBarEdgeUp for the down edge, reporting the same "ColorPrice" key.
	''' </summary>
	Public Property ColorPriceBarEdgeDown() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorPriceBarEdgeDown = mlColorPriceBarEdgeDown
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorPriceBarEdgeDown As Integer)
			If (mlColorPriceBarEdgeDown <> lColorPriceBarEdgeDown) Then
				mlColorPriceBarEdgeDown = lColorPriceBarEdgeDown
				Call Me.SetDirty("ColorPrice")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Up-bar color uses its own "ColorPriceUpBar" key, distinct from the shared edge key, so
	''' changing an edge color never reports this key.
	''' </summary>
	Public Property ColorPriceUpBar() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorPriceUpBar = mlColorPriceUpBar
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorPriceUpBar As Integer)
			If (mlColorPriceUpBar <> lColorPriceUpBar) Then
				mlColorPriceUpBar = lColorPriceUpBar
				Call Me.SetDirty("ColorPriceUpBar")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Down-bar color is change-tracked under the "ColorPriceDownBar" key.
	''' </summary>
	Public Property ColorPriceDownBar() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorPriceDownBar = mlColorPriceDownBar
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorPriceDownBar As Integer)
			If (mlColorPriceDownBar <> lColorPriceDownBar) Then
				mlColorPriceDownBar = lColorPriceDownBar
				Call Me.SetDirty("ColorPriceDownBar")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Volume up color is tracked separately from the ShowVolumeData flag and reports
	''' "ColorVolumeUp".
	''' </summary>
	Public Property ColorVolumeUp() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorVolumeUp = mlColorVolumeUp
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorVolumeUp As Integer)
			If (mlColorVolumeUp <> lColorVolumeUp) Then
				mlColorVolumeUp = lColorVolumeUp
				Call Me.SetDirty("ColorVolumeUp")
			End If
		End Set
	End Property
	
	''' <summary>
	''' Volume down color reports "ColorVolumeDown" on a real change.
	''' </summary>
	Public Property ColorVolumeDown() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorVolumeDown = mlColorVolumeDown
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorVolumeDown As Integer)
			If (mlColorVolumeDown <> lColorVolumeDown) Then
				mlColorVolumeDown = lColorVolumeDown
				Call Me.SetDirty("ColorVolumeDown")
			End If
		End Set
	End Property
	
	''' <summary>
	''' History marker color is change-tracked under the "ColorHistoryMarker" key.
	''' </summary>
	Public Property ColorHistoryMarker() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorHistoryMarker = mlColorHistoryMarker
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorHistoryMarker As Integer)
			If (mlColorHistoryMarker <> lColorHistoryMarker) Then
				mlColorHistoryMarker = lColorHistoryMarker
				Call Me.SetDirty("ColorHistoryMarker")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Background color for the data values area reports "ColorDataValuesBackground"; its text
	''' color is the separate ColorDataValuesText property.
	''' </summary>
	Public Property ColorDataValuesBackground() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorDataValuesBackground = mlColorDataValuesBackground
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorDataValuesBackground As Integer)
			If (mlColorDataValuesBackground <> lColorDataValuesBackground) Then
				mlColorDataValuesBackground = lColorDataValuesBackground
				Call Me.SetDirty("ColorDataValuesBackground")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Background color for the RTStats area reports "ColorRTStatsBackground"; its text color is a
	''' separate property with its own key.
	''' </summary>
	Public Property ColorRTStatsBackground() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorRTStatsBackground = mlColorRTStatsBackground
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorRTStatsBackground As Integer)
			If (mlColorRTStatsBackground <> lColorRTStatsBackground) Then
				mlColorRTStatsBackground = lColorRTStatsBackground
				Call Me.SetDirty("ColorRTStatsBackground")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Text color for the RTStats area reports "ColorRTStatsText" only when the stored value
	''' actually changes.
	''' </summary>
	Public Property ColorRTStatsText() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorRTStatsText = mlColorRTStatsText
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorRTStatsText As Integer)
			If (mlColorRTStatsText <> lColorRTStatsText) Then
				mlColorRTStatsText = lColorRTStatsText
				Call Me.SetDirty("ColorRTStatsText")
			End If
		End Set
	End Property
	
	
	''' <summary>
	''' Text color for the data values area reports "ColorDataValuesText".
	''' </summary>
	Public Property ColorDataValuesText() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorDataValuesText = mlColorDataValuesText
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorDataValuesText As Integer)
			If (mlColorDataValuesText <> lColorDataValuesText) Then
				mlColorDataValuesText = lColorDataValuesText
				Call Me.SetDirty("ColorDataValuesText")
			End If
		End Set
	End Property
	
	''' <summary>
	''' ColorBTMarks follows the same compare, store and SetDirty sequence, reporting the
	''' "ColorBTMarks" key.
	''' </summary>
	Public Property ColorBTMarks() As Integer
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				ColorBTMarks = mlColorBTMarks
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal lColorBTMarks As Integer)
			If (mlColorBTMarks <> lColorBTMarks) Then
				mlColorBTMarks = lColorBTMarks
				Call Me.SetDirty("ColorBTMarks")
			End If
		End Set
	End Property
	
End Class
