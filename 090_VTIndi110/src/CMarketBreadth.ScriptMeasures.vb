' Defines nine constructor-only subclasses of CMarketBreadthBase, each tying one market breadth
' measure to its script name, description and inputs. Every constructor picks the measure and sets
' the exchange and smoothing flags first, then makes the same four Initialize calls in the same
' order. The five high/low, advance/decline and McClellan measures take an integer Exchange
' parameter that defaults to 1. The three put/call ratios take a Periods parameter that defaults
' to 10. The volatility index takes no parameter. All nine are level indicators with one display
' line.
Imports ZenveLor

' The market breadth measures that the script language names (052's MB_ functions) beside the
' ones in CMarketBreadth.vb and Indicators.vb. Each picks its measure, and whether it takes an
' exchange (0 common, 1 NYSE, 2 NASDAQ, 3 AMEX) and a smoothing period, for CMarketBreadthBase.

Public Class CMarketBreadth2W : Inherits CMarketBreadthBase
	Public Sub New()
		' The measure, the exchange flag and the smoothing flag are the only settings that differ
		' from one class to the next. The Initialize calls below change only in their text and
		' parameters.
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enu2W
		mbAllExchanges = True
		mbSmoothIt = False
		' The second string is the name a script uses to call this measure, so it has to be unique
		' among the classes here.
		InitializeDescription("Market Breadth 2-Week Highs/Lows", "MB_HL2WK", "The ratio of the exchange's 2-week new highs to new lows.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		' The count comes first, then three parallel arrays that give the name, type and default
		' of each parameter. Here each array has one entry.
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		' The one display name matches the single line count that is passed with it.
		InitializeDisplaySettings(1, New String() {"2-Week Highs/Lows"})
	End Sub

End Class

Public Class CMarketBreadth4W : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enu4W
		mbAllExchanges = True
		mbSmoothIt = False
		InitializeDescription("Market Breadth 4-Week Highs/Lows", "MB_HL4WK", "The ratio of the exchange's 4-week new highs to new lows.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		InitializeDisplaySettings(1, New String() {"4-Week Highs/Lows"})
	End Sub

End Class

Public Class CMarketBreadthAD : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuAdvanceDecline
		mbAllExchanges = True
		mbSmoothIt = False
		InitializeDescription("Market Breadth Advance/Decline", "MB_AD", "The advance/decline line of the exchange.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		InitializeDisplaySettings(1, New String() {"Advance/Decline"})
	End Sub

End Class

Public Class CMarketBreadthMCO : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuMcClellanOscillator
		mbAllExchanges = True
		mbSmoothIt = False
		InitializeDescription("Market Breadth McClellan Oscillator", "MB_MCO", "The McClellan oscillator of the exchange.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		InitializeDisplaySettings(1, New String() {"McClellan Oscillator"})
	End Sub

End Class

Public Class CMarketBreadthMSI : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuMcClellanSummationIndex
		mbAllExchanges = True
		mbSmoothIt = False
		InitializeDescription("Market Breadth McClellan Summation", "MB_MSI", "The McClellan summation index of the exchange.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Exchange"}, _
		                     New enuParamType() {enuParamType.enuParamTypeInteger}, _
		                     New Single() {1})
		InitializeDisplaySettings(1, New String() {"McClellan Summation"})
	End Sub

End Class

Public Class CMarketBreadthPCRE : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioEquities
		' Put/call ratios are the reverse of the exchange measures: no exchange input, smoothing
		' turned on.
		mbAllExchanges = False
		mbSmoothIt = True
		InitializeDescription("Market Breadth Put/Call Equities", "MB_PCRE", "The put/call ratio of equity options, averaged over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		' The one input is a smoothing period of type Period, not an exchange number, and it
		' defaults to 10 records.
		InitializeParameters(1, New String() {"Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod}, _
		                     New Single() {10})
		InitializeDisplaySettings(1, New String() {"Put/Call Equities"})
	End Sub

End Class

Public Class CMarketBreadthPCRI : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioIndexes
		mbAllExchanges = False
		mbSmoothIt = True
		InitializeDescription("Market Breadth Put/Call Indexes", "MB_PCRI", "The put/call ratio of index options, averaged over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod}, _
		                     New Single() {10})
		InitializeDisplaySettings(1, New String() {"Put/Call Indexes"})
	End Sub

End Class

Public Class CMarketBreadthPCRT : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioTotal
		mbAllExchanges = False
		mbSmoothIt = True
		InitializeDescription("Market Breadth Put/Call Total", "MB_PCRT", "The put/call ratio of all options, averaged over the periods.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeParameters(1, New String() {"Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod}, _
		                     New Single() {10})
		InitializeDisplaySettings(1, New String() {"Put/Call Total"})
	End Sub

End Class

Public Class CMarketBreadthVIX : Inherits CMarketBreadthBase
	Public Sub New()
		mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuVIX
		' Both flags are off and InitializeParameters is never called, so this measure has no
		' inputs for a script to pass.
		mbAllExchanges = False
		mbSmoothIt = False
		InitializeDescription("Market Breadth Volatility Index", "MB_VIX", "The CBOE volatility index.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
		InitializeDisplaySettings(1, New String() {"Volatility Index"})
	End Sub

End Class
