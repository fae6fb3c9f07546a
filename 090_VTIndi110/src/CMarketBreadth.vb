' Computes market-breadth indicators through one shared base class. Each subclass constructor sets
' which breadth series to use, whether an exchange parameter exists, whether the series is
' smoothed, and the parameter list; the base class does the rest. Plot and GetEntryFilterData both
' go through PlotIndicator. PlotIndicator reads the parameters by position, asks the indicator
' library for the raw series and optionally averages it. When plotting, it calls GetMinMax and
' PlotScale, which are overridable hooks that subclasses use to draw fixed gridlines and, for
' percentage series, to pin the scale to 0 to 100.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public MustInherit Class CMarketBreadthBase : Inherits CIndicatorBase

	''' <summary>
	''' Selects which breadth series the library computes; set by each subclass constructor and read
	''' only in PlotIndicator.
	''' </summary>
	Protected mnMarketBreadthIndicator As CIndicatorLibBase.enuMarketBreadthIndicator
	''' <summary>
	''' When True, parameter 0 is the exchange and the smoothing periods move to parameter 1;
	''' ValidParameters and PlotIndicator both rely on this index layout.
	''' </summary>
	Protected mbAllExchanges As Boolean

	''' <summary>
	''' When True, the raw series is passed through a simple moving average whose period comes from
	''' the parameters.
	''' </summary>
	Protected mbSmoothIt As Boolean

	''' <summary>
	''' Checks only the periods parameter, and only when smoothing is on, choosing its index the
	''' same way PlotIndicator does. Jumping to Block_Exit skips Return True, so the function
	''' returns its default False with the error text set. Example: exchange 1 and periods 0 gives 0
	''' &lt; 1, so the message is set and False comes back.
	''' </summary>
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Const sPROCEDURE_NAME As String = "ValidParameters"
		Dim sBuf As String = String.Empty

		Try
			If mbSmoothIt = True Then
				If mbAllExchanges = True Then
					If mafParamValue(1) < 1 Then
						sErrorDescription = "Periods need to be a positive number!"
						GoTo Block_Exit
					End If
				Else
					If mafParamValue(0) < 1 Then
						sErrorDescription = "Periods need to be a positive number!"
						GoTo Block_Exit
					End If
				End If
			End If

			' Valid parameter combination
			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			' The filter decides whether the exception is handled here; if it is, it is logged and
			' the function falls through to return its default False, otherwise the exception
			' propagates.
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
Block_Exit:
	End Function
	''' <summary>
	''' Computes the series without plotting and hands the same array to both outputs;
	''' bSeperateArrays = False tells the caller that one series serves long and short. Returns
	''' False when PlotIndicator fails, for example on empty data or periods below 1.
	''' </summary>
	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
		Const sPROC_NAME As String = "GetEntryFilterData"
		Dim sBuf As String = String.Empty

		Try
			bSeperateArrays = False
			' oPlot is Nothing here, which works only because bPlot is False, so PlotIndicator
			' never touches the plot object.
			If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
			' Array assignment copies the reference, so both outputs name one array.
			afShortIndicator = afLongIndicator

			Return True

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Function

	''' <summary>
	''' The computed array is local and discarded after drawing, and the success result is ignored.
	''' </summary>
	Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
		Const sPROC_NAME As String = "Plot"
		Dim sBuf As String = String.Empty

		Try
			Dim afIndicator() As Single
			PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
	''' <summary>
	''' Has no Try block of its own, so exceptions surface in the caller's handler. Returns False
	''' without drawing when there are no records, when the smoothing periods are below 1, or when a
	''' library call fails; otherwise afIndicator holds the series and, if bPlot is set, it is drawn
	''' using the subclass's bounds and scale.
	''' </summary>
	Protected Overridable Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean) As Boolean
		Dim nStartVP As Integer
		Dim nNumVP As Integer
		Dim baCalcOK As Boolean
		Dim nExchanges As CIndicatorLibBase.enuMarketBreadthExchange
		Dim nPeriods As Integer
		Dim afRaw() As Single
		Dim afIndicatorMin() As Single
		Dim afIndicatorMax() As Single

		' Validate required input data
		If oDP.NumRec <= 0 Then Return False

		' Parameter positions depend on the flags: with both True, as in CMarketBreadthARMS with
		' defaults {1, 10}, the exchange is 1 and periods 10; with only smoothing on, periods
		' would come from index 0.
		If Me.mbAllExchanges = True Then
			' The stored Single is converted to the exchange enumeration. Without the
			' all-exchanges option, the common (US) index is always used.
			nExchanges = CType(CInt(mafParamValue(0)), CIndicatorLibBase.enuMarketBreadthExchange)
			If Me.mbSmoothIt = True Then
				' CInt rounds to the nearest whole number with halves going to even, so 10.4
				' becomes 10 and 2.5 becomes 2.
				nPeriods = CInt(mafParamValue(1))
			End If
		Else
			nExchanges = CIndicatorLibBase.enuMarketBreadthExchange.enuGlobal
			If Me.mbSmoothIt = True Then
				nPeriods = CInt(mafParamValue(0))
			End If
		End If

		' Validate required input data
		If Me.mbSmoothIt = True Then
			' Repeats the ValidParameters check, because this path can run without prior
			' validation.
			If nPeriods < 1 Then
				Return False
			End If
		End If

		' Calculate the indicator values
		baCalcOK = oIndicators.indMarketBreadth(mnMarketBreadthIndicator, nExchanges, oDP, afRaw, nStartVP, nNumVP)

		If Me.mbSmoothIt = True Then
			' A simple moving average over nPeriods of the raw series. It runs only when the raw
			' series succeeded, and its result then sets the success flag.
			baCalcOK = baCalcOK AndAlso oIndicators.indSimpleMovAvg(nStartVP, nNumVP, afRaw, nPeriods, afIndicator)
		Else
			' Without smoothing the output is the raw array itself, not a copy.
			afIndicator = afRaw
		End If

		' Should we plot the indicator too?
		If baCalcOK And bPlot Then
			' Bounds come from the overridable hook so that subclasses can fix the vertical range;
			' the same arrays then feed both the indicator draw and the scale.
			GetMinMax(afIndicator, afIndicatorMin, afIndicatorMax)
			' Draws only the valid span: with nStartVP = 5 and nNumVP = 100, the last index is 5 +
			' 100 - 1 = 104.
			oPlot.PlotFullIndicator(nStartVP, nStartVP + nNumVP - 1, afIndicator, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), afIndicatorMin, afIndicatorMax)
			PlotScale(oPlot, afIndicatorMin, afIndicatorMax)
		End If

		' The success flag is returned whether or not anything was drawn.
		PlotIndicator = baCalcOK
	End Function
	''' <summary>
	''' Default scale, derived automatically from the bounds arrays passed in.
	''' </summary>
	Public Overridable Sub PlotScale(ByVal oPlot As CSystemPlotBase, ByVal afMinIndicator() As Single, ByVal afMaxIndicator() As Single)
		Const sPROC_NAME As String = "PlotScale"
		Dim sBuf As String = String.Empty

		Try
			oPlot.PlotFullScaleAuto(afMinIndicator, afMaxIndicator)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
	''' <summary>
	''' Default bounds point both arrays at the indicator array itself, so the vertical range
	''' follows the data's own values.
	''' </summary>
	Public Overridable Sub GetMinMax(ByVal afIndicator() As Single, ByRef afMinIndicator() As Single, ByRef afMaxIndicator() As Single)
		Const sPROC_NAME As String = "GetMinMax"
		Dim sBuf As String = String.Empty

		Try
			afMinIndicator = afIndicator
			afMaxIndicator = afIndicator
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
End Class

''' <summary>
''' Smoothed breadth series with an exchange parameter, drawn with one reference gridline at 1.
''' </summary>
Public Class CMarketBreadthARMS : Inherits CMarketBreadthBase

	''' <summary>
	''' The fields are set before the Initialize calls; the parameter order Exchange, Periods
	''' matches the layout PlotIndicator reads when both flags are True, with defaults of exchange 1
	''' and 10 periods.
	''' </summary>
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuTRIN
		mbAllExchanges = True
		mbSmoothIt = True
		InitializeDescription("Market Breadth TRIN", "MB_TRIN", "Arms' trading index of the exchange, averaged over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(2, New String() {"Exchange", "Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod}, _
		                     New Single() {1, 10})
		InitializeDisplaySettings(1, New String() {"TRIN"})
	End Sub

	''' <summary>
	''' Replaces the automatic scale with a single gridline at value 1 labelled "1", still bounded
	''' by the data-derived bounds arrays.
	''' </summary>
	Public Overrides Sub PlotScale(ByVal oPlot As CSystemPlotBase, ByVal afMinIndicator() As Single, ByVal afMaxIndicator() As Single)
		Const sPROC_NAME As String = "PlotScale"
		Dim sBuf As String = String.Empty

		Try
			oPlot.PlotFullScaleCustom(1, _
			 New Single() { _
			 1 _
			}, New String() { _
			 "1" _
			}, afMinIndicator, afMaxIndicator, True, oPlot.Palette(enuPCDPalette.enuPalScale))
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
End Class

''' <summary>
''' Unsmoothed percentage series with an exchange parameter; the scale is fixed at 0 to 100.
''' </summary>
Public Class CMarketBreadth50 : Inherits CMarketBreadthBase

	''' <summary>
	''' With smoothing off, only the exchange parameter exists, defaulting to 1.
	''' </summary>
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove50MA
		mbAllExchanges = True
		mbSmoothIt = False
		InitializeDescription("Market Breadth Above 50-Day MA", "MB_50MA", "The percentage of the exchange's stocks above their 50-day moving average.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		InitializeDisplaySettings(1, New String() {"Above 50-Day MA"})
	End Sub

	''' <summary>
	''' Three labelled gridlines at 0, 50 and 100.
	''' </summary>
	Public Overrides Sub PlotScale(ByVal oPlot As CSystemPlotBase, ByVal afMinIndicator() As Single, ByVal afMaxIndicator() As Single)
		Const sPROC_NAME As String = "PlotScale"
		Dim sBuf As String = String.Empty

		Try
			oPlot.PlotFullScaleCustom(3, _
			 New Single() { _
			 0, 50, 100 _
			}, New String() { _
			 "0", "50", "100" _
			}, afMinIndicator, afMaxIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
	''' <summary>
	''' ReDim of a Single array fills it with zeros, so every minimum is 0 and the loop sets every
	''' maximum to 100. For a 3-element series the bounds are {0,0,0} and {100,100,100}, whatever
	''' the data values.
	''' </summary>
	Public Overrides Sub GetMinMax(ByVal afIndicator() As Single, ByRef afMinIndicator() As Single, ByRef afMaxIndicator() As Single)
		'This is because I want my Max at 100 not the data higest value

		Const sPROC_NAME As String = "GetMinMax"
		Dim sBuf As String = String.Empty

		Try
			Dim I As Integer

			ReDim afMinIndicator(afIndicator.Length - 1)
			ReDim afMaxIndicator(afIndicator.Length - 1)

			For I = 0 To afMaxIndicator.Length - 1
				afMaxIndicator(I) = 100
			Next I
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
End Class
''' <summary>
''' Same layout as CMarketBreadth50, but with a different library series and gridlines at 0, 30, 50,
''' 70 and 100.
''' </summary>
Public Class CMarketBreadthBPI : Inherits CMarketBreadthBase

	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuBullishPercentIndex
		mbAllExchanges = True
		mbSmoothIt = False
		InitializeDescription("Market Breadth Bullish Percent", "MB_BPI", "The bullish percent index of the exchange.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		InitializeDisplaySettings(1, New String() {"Bullish Percent"})
	End Sub

	Public Overrides Sub PlotScale(ByVal oPlot As CSystemPlotBase, ByVal afMinIndicator() As Single, ByVal afMaxIndicator() As Single)
		Const sPROC_NAME As String = "PlotScale"
		Dim sBuf As String = String.Empty

		Try
			oPlot.PlotFullScaleCustom(5, _
			 New Single() { _
			 0, 30, 50, 70, 100 _
			}, New String() { _
			 "0", "30", "50", "70", "100" _
			}, afMinIndicator, afMaxIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
	''' <summary>
	''' Pins the bounds to 0 and 100 as CMarketBreadth50 does, so the gridlines at 30 and 70 always
	''' fall inside the range.
	''' </summary>
	Public Overrides Sub GetMinMax(ByVal afIndicator() As Single, ByRef afMinIndicator() As Single, ByRef afMaxIndicator() As Single)
		'This is because I want my Max at 100 not the data higest value

		Const sPROC_NAME As String = "GetMinMax"
		Dim sBuf As String = String.Empty

		Try
			Dim I As Integer

			ReDim afMinIndicator(afIndicator.Length - 1)
			ReDim afMaxIndicator(afIndicator.Length - 1)

			For I = 0 To afMaxIndicator.Length - 1
				afMaxIndicator(I) = 100
			Next I
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sBuf)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
		End Try
	End Sub
End Class
