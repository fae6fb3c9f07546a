' Defines chart indicators as subclasses of shared indicator base classes. Each constructor
' registers the indicator's description, its type, its parameters with their defaults, and the
' names of its display lines. Plot computes a series through the indicator library and draws it
' with the plot object. ValidParameters rejects bad parameter values and returns a message.
' GetEntryFilterData returns long and short arrays for entry filtering. Plot and
' GetEntryFilterData do not recheck parameters; the limits exist only in ValidParameters, and
' every overridden method logs filtered exceptions through modOTError.
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Lowest low of the last Periods bars, drawn as a price-based line and also supplied as
''' entry-filter data.
''' </summary>
Public NotInheritable Class CLowestLow
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Lowest Low Price", "LLV", "The lowest low of the periods.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
    ' One parameter, Periods, with a default of 20. The methods below read it as mafParamValue(0)
    ' and the single line's settings as index 0, in the order given here.
    InitializeParameters(1, New String() {"Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod}, _
                         New Single() {20})
    InitializeDisplaySettings(1, New String() {"Lowest Low"})
  End Sub
  
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Dim afLow() As Single
    Try
      ' If the library call returns False, nothing is drawn; on success the whole range 0 to
      ' NumRec - 1 is plotted.
      If oIndicators.indLowestLow(0, oDP.NumRec, oDP.ArrLow, mafParamValue(0), afLow) Then oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afLow, manLineColor(0), manLineStyle(0), manLineWidth(0))
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ' Runs only when FilterNativeException returned True for the exception, so the filter
      ' decides which exceptions are logged here and which propagate to the caller.
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Any value below 1 is rejected, so 0 or 0.5 fail while 1 or 20 pass. Fractional values such
      ' as 1.5 are not rejected here.
      If mafParamValue(0) < 1 Then
        sErrorDescription = "Number of periods needs to be at least 1."
        Return False
      End If

      Return True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ' After a caught exception the function ends without Return, so it yields False, the Boolean
      ' default, and leaves sErrorDescription unchanged.
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function
  
  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Same computation as Plot, written straight into the long output.
      GetEntryFilterData = oIndicators.indLowestLow(0, oDP.NumRec, oDP.ArrLow, mafParamValue(0), afLongIndicator)
      ' Clone gives the short output its own copy, so a caller can change one array without
      ' affecting the other. On failure afShortIndicator keeps whatever the caller passed in.
      If GetEntryFilterData Then afShortIndicator = CType(afLongIndicator.Clone, Single())
      ' Set on every path that does not throw, including a failed computation.
      bSeperateArrays = False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ' After a caught exception the result is whatever was last assigned to GetEntryFilterData,
      ' which is False if nothing was assigned.
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function

End Class

''' <summary>
''' The raw low price series, with no parameters and no library computation.
''' </summary>
Public NotInheritable Class CLowPrice
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Low", "LOW", "The low prices.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
    ' There is no InitializeParameters call, so this indicator has no parameters and
    ' ValidParameters has nothing to reject.
    InitializeDisplaySettings(1, New String() {"Low"})
  End Sub

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Draws ArrLow directly, without calling the indicator library.
      oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, oDP.ArrLow, manLineColor(0), manLineStyle(0), manLineWidth(0))
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Return True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function
  
  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Both outputs receive what ArrLow returns, and success is reported whenever no exception
      ' occurs.
      afLongIndicator = oDP.ArrLow
      afShortIndicator = oDP.ArrLow
      bSeperateArrays = False
      GetEntryFilterData = True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function

End Class

''' <summary>
''' MACD line computed from closes, plotted together with a signal line that is an exponential
''' average of the MACD line.
''' </summary>
Public NotInheritable Class CMACD
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("MACD", "MACD", "The short less the long exponential average of the close, with its 9-bar average as signal.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
    ' Short and Long periods default to 12 and 26. The signal period is not a parameter; it is
    ' fixed at 9 in Plot.
    InitializeParameters(2, New String() {"Short Periods", "Long Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {12, 26})
    InitializeDisplaySettings(2, New String() {"MACD", "Signal"})
  End Sub

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Dim afExpAvgMACD() As Single, afLineMACD() As Single
    Dim afMin() As Single, afMax() As Single
    
    Try
      ' The calls are nested, so if either the MACD line or its 9-period average fails, nothing at
      ' all is drawn.
      If oIndicators.indMACD(0, oDP.NumRec, oDP.ArrClose, mafParamValue(0), mafParamValue(1), afLineMACD) Then
        If oIndicators.indExpMovAvg(0, oDP.NumRec, afLineMACD, 9, afExpAvgMACD) Then
          ' The bounds arrays are built from both lines and passed to both plot calls and to the
          ' scale, so the MACD and signal lines share one scale.
          afMin = oIndicators.indMinArray(0, oDP.NumRec, afLineMACD, afExpAvgMACD)
          afMax = oIndicators.indMaxArray(0, oDP.NumRec, afLineMACD, afExpAvgMACD)
          oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLineMACD, manLineColor(0), manLineStyle(0), manLineWidth(0), afMin, afMax)
          oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afExpAvgMACD, manLineColor(1), manLineStyle(1), manLineWidth(1), afMin, afMax)
          oPlot.PlotFullScaleAuto(afMin, afMax)
        End If
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' The checks run in order and the first failure sets the message. For example, 26/12 passes
      ' the first two checks but fails the third, and 12/12 also fails the third because the
      ' values are equal.
      If mafParamValue(0) < 1 Then
        sErrorDescription = "Short Periods cannot be less than one (1)."
        Return False
      ElseIf mafParamValue(1) < 1 Then
        sErrorDescription = "Long Periods cannot be less than one (1)."
        Return False
      ElseIf mafParamValue(0) >= mafParamValue(1) Then
        sErrorDescription = "Short Periods cannot equal or be greater than Long Periods."
        Return False
      End If
      
      Return True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function

  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Only the MACD line is used for filtering; the signal line is not computed here.
      GetEntryFilterData = oIndicators.indMACD(0, oDP.NumRec, oDP.ArrClose, mafParamValue(0), mafParamValue(1), afLongIndicator)
      ' Assigns the same array object, so a change made through either output shows through the
      ' other.
      If GetEntryFilterData Then afShortIndicator = afLongIndicator
      bSeperateArrays = False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function

End Class

''' <summary>
''' Histogram of MACD minus its trigger line, computed from closes with three period parameters.
''' </summary>
Public NotInheritable Class CMACDHistogram
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("MACD Histogram", "MACD_HIST", "The MACD less its trigger line.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
    ' The defaults are 12, 26 and 9, in the order Short, Long, Trigger.
    InitializeParameters(3, New String() {"Short Periods", "Long Periods", "Trigger Line Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {12, 26, 9})
    InitializeDisplaySettings(1, New String() {"MACD Histogram"})
  End Sub
  
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Dim afHistogram() As Single, afZero() As Single
    
    Try
      ' CInt rounds each Single to the nearest integer, with ties going to even, so 12.5 becomes
      ' 12 and 13.5 becomes 14.
      If oIndicators.indMACDHistogram(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), CInt(mafParamValue(2)), afHistogram) Then
        ' An upper bound of NumRec - 1 gives NumRec elements, all zero, or an empty array when
        ' NumRec is 0.
        ReDim afZero(oDP.NumRec - 1)
        ' afZero serves as the lower bounds array and the histogram itself as the upper one, and
        ' the same pair feeds PlotFullScaleAuto.
        oPlot.PlotFullHistogram(0, oDP.NumRec - 1, 0, afHistogram, manLineColor(0), manLineStyle(0), manLineWidth(0), afZero, afHistogram)
        oPlot.PlotFullScaleAuto(afZero, afHistogram)
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Each period must be at least 2, and the order check comes last. Because the comparison
      ' uses the raw Singles while the computation uses CInt values, 12.6 and 12.9 pass here yet
      ' both become 13.
      If mafParamValue(0) < 2 Then
        sErrorDescription = "Short Periods cannot be less than two (2)."
        Return False
      ElseIf mafParamValue(1) < 2 Then
        sErrorDescription = "Long Periods cannot be less than two (2)."
        Return False
      ElseIf mafParamValue(2) < 2 Then
        sErrorDescription = "Trigger Line Periods cannot be less than two (2)."
        Return False
      ElseIf mafParamValue(0) >= mafParamValue(1) Then
        sErrorDescription = "Short Periods cannot equal or be greater than Long Periods."
        Return False
      End If
      
      Return True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function

  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Same histogram computation as Plot; the short output then references the same array.
      GetEntryFilterData = oIndicators.indMACDHistogram(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), CInt(mafParamValue(2)), afLongIndicator)
      If GetEntryFilterData Then afShortIndicator = afLongIndicator
      bSeperateArrays = False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function

End Class

''' <summary>
''' Counts how often the close crossed its moving average within the lookback window.
''' </summary>
Public NotInheritable Class CMACrossoverCount
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Moving Average Crossover Count", "MACC", "The number of times the close crossed its moving average over the lookback.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
    InitializeParameters(2, New String() {"Periods", "Lookback"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                         New Single() {20, 50})
    InitializeDisplaySettings(1, New String() {"Crossovers"})
  End Sub
  
  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Reads values through ParameterValue rather than mafParamValue. When both values are below
      ' 2, only the Periods message is reported; for example, 20/1 yields the Lookback message.
      If ParameterValue(0) >= 2 And ParameterValue(1) >= 2 Then
        ValidParameters = True
      Else
        If ParameterValue(0) < 2 Then
          sErrorDescription = "Periods cannot be less than two."
        Else
          sErrorDescription = "Lookback cannot be less than two."
        End If
        ValidParameters = False
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function
  
  Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Dim afIndicator() As Single

    Try
      Dim bReturn As Boolean, lLoop As Integer
      Dim afHundred() As Single
      
      bReturn = oIndicators.indMACrossOverCount(0, oDP.NumRec, oDP.ArrClose, mafParamValue(0), mafParamValue(1), afIndicator)
      ' A failed computation leaves Plot before anything is drawn.
      If bReturn = False Then Exit Sub
      
      ' Drawing starts at bar index Periods, which is 20 by default. The indicator itself is
      ' passed as both bounds arrays, so its own values set the scale.
      oPlot.PlotFullIndicator(ParameterValue(0), oDP.NumRec - 1, afIndicator, manLineColor(0), LineStyle(0), LineWidth(0), afIndicator, afIndicator)
      oPlot.PlotFullScaleAuto(afIndicator, afIndicator)

      ' Builds a constant gray reference line at 100. ReDim(NumRec) allocates NumRec + 1 elements;
      ' the loop fills the first NumRec, and the plot range uses only those.
      ReDim afHundred(oDP.NumRec)
      For lLoop = 0 To oDP.NumRec - 1
        afHundred(lLoop) = 100
      Next
      ' Drawn after the scale, bounded by the indicator's arrays and using fixed gray colour,
      ' style 0 and width 1.
      oPlot.PlotFullIndicator(ParameterValue(0), oDP.NumRec - 1, afHundred, Color.Gray.ToArgb, 0, 1, afIndicator, afIndicator)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub
  
  Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Same count as Plot; on success the short output references the same array.
      GetEntryFilterData = oIndicators.indMACrossOverCount(0, oDP.NumRec, oDP.ArrClose, mafParamValue(0), mafParamValue(1), afLongIndicator)
      If GetEntryFilterData Then afShortIndicator = afLongIndicator
      bSeperateArrays = False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Function
End Class

''' <summary>
''' Configures CMarketBreadthBase for the share of stocks above their 150-day average and fixes the
''' display range at 0 to 100. Not NotInheritable, so it can be subclassed.
''' </summary>
Public Class CMarketBreadth150
  Inherits CMarketBreadthBase

  Public Sub New()
    ' The breadth selector and the two flags are fixed here rather than exposed as parameters. The
    ' only parameter is the integer Exchange, with a default of 1.
    mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove150MA
    mbAllExchanges = True
    mbSmoothIt = False
    InitializeDescription("Market Breadth Above 150-Day MA", "MB_150MA", "The percentage of the exchange's stocks above their 150-day moving average.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
    InitializeParameters(1, New String() {"Exchange"}, _
                         New enuParamType() {enuParamType.enuParamTypeInteger}, _
                         New Single() {1})
    InitializeDisplaySettings(1, New String() {"Above 150-Day MA"})
  End Sub
  
  ''' <summary>
  ''' Ticks and labels are fixed at 0, 50 and 100 whatever the data, matching the bounds GetMinMax
  ''' produces.
  ''' </summary>
  Public Overrides Sub PlotScale(ByVal oPlot As CSystemPlotBase, ByVal afMinIndicator() As Single, ByVal afMaxIndicator() As Single)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Draws a scale from 0-100
      '
      oPlot.PlotFullScaleCustom(3, New Single() {0, 50, 100}, New String() {"0", "50", "100"}, afMinIndicator, afMaxIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub
  
  ''' <summary>
  ''' Ignores the indicator values and uses only their count. For 250 values it returns 250 zeros as
  ''' minima and 250 hundreds as maxima; an empty input gives empty arrays.
  ''' </summary>
  Public Overrides Sub GetMinMax(ByVal afIndicator() As Single, ByRef afMinIndicator() As Single, ByRef afMaxIndicator() As Single)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Dim lLoop As Integer
      
      ' ReDim leaves every element at 0, so only the maxima need the loop.
      ReDim afMinIndicator(afIndicator.Length - 1)
      ReDim afMaxIndicator(afIndicator.Length - 1)
      For lLoop = 0 To afMaxIndicator.Length - 1
        afMaxIndicator(lLoop) = 100
      Next
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub
End Class

''' <summary>
''' Identical to CMarketBreadth150 except that the base class is told to use the 200-day moving
''' average series.
''' </summary>
Public Class CMarketBreadth200
  Inherits CMarketBreadthBase

  Public Sub New()
    mnMarketBreadthIndicator = CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove200MA
    mbAllExchanges = True
    mbSmoothIt = False
    InitializeDescription("Market Breadth Above 200-Day MA", "MB_200MA", "The percentage of the exchange's stocks above their 200-day moving average.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
    InitializeParameters(1, New String() {"Exchange"}, _
                         New enuParamType() {enuParamType.enuParamTypeInteger}, _
                         New Single() {1})
    InitializeDisplaySettings(1, New String() {"Above 200-Day MA"})
  End Sub
  
  ''' <summary>
  ''' Same fixed 0, 50 and 100 scale as the 150-day class.
  ''' </summary>
  Public Overrides Sub PlotScale(ByVal oPlot As CSystemPlotBase, ByVal afMinIndicator() As Single, ByVal afMaxIndicator() As Single)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      ' Draws a scale from 0-100
      '
      oPlot.PlotFullScaleCustom(3, New Single() {0, 50, 100}, New String() {"0", "50", "100"}, afMinIndicator, afMaxIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub
  
  ''' <summary>
  ''' Fixed bounds of 0 and 100 for every element, sized to match afIndicator.
  ''' </summary>
  Public Overrides Sub GetMinMax(ByVal afIndicator() As Single, ByRef afMinIndicator() As Single, ByRef afMaxIndicator() As Single)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Dim lLoop As Integer
      
      ReDim afMinIndicator(afIndicator.Length - 1)
      ReDim afMaxIndicator(afIndicator.Length - 1)
      For lLoop = 0 To afMaxIndicator.Length - 1
        afMaxIndicator(lLoop) = 100
      Next
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try
  End Sub
End Class
