''' <summary>
''' Builds the high of each opening-range window as a step series that Plot draws and
''' GetEntryFilterData passes to the entry-filter engine. Both delegate to the shared
''' indOpenRangeUpper over the whole series (start 0, oDP.NumRec bars) with the daily highs and the
''' hour and minute offsets, and Plot also asks it to draw. The routine walks the bars once. It
''' restarts the tracked high at each window's first bar, raises it inside the window, and carries
''' the last level forward on bars outside it.
''' </summary>
Public Class CIndicatorOpenRangeUpper : Inherits ZenveLor.CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Open Range Upper", "GAP_RNG_UP", "The top of the opening range: the highest price from the session open until the given hours and minutes after it.")
    InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypePriceBased)
    ' The offsets default to 0 hours and 30 minutes and reach the calculation as mafParamValue(0)
    ' and mafParamValue(1).
    InitializeParameters(2, New String() {"After Hour", "After Minute"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeInteger}, New Single() {0, 30})
    InitializeDisplaySettings(1, New String() {"Open Range Upper"})
  End Sub

  Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
    Dim sNativeStack As String = String.Empty
    Try
      'For this indicator, the warmup period is 1
      WarmupPeriod = 1
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      ValidParameters = MyBase.ValidParameters(sErrorDescription)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
    Dim sNativeStack As String = String.Empty
    Try
      Dim afOpenRangeUpper() As Single = Nothing

      ' Lines are drawn inside the call; the array it fills is not used further, and a False
      ' result draws nothing.
      If indOpenRangeUpper(oDP, _
                           0, _
                           oDP.NumRec, _
                           oDP.ArrClose(), _
                           oDP.ArrHigh(), _
                           mafParamValue(0), _
                           mafParamValue(1), _
                           True, _
                           oPlot, _
                           manLineColor(0), _
                           manLineWidth(0), _
                           manLineStyle(0), _
                           afOpenRangeUpper) = False Then Exit Sub

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Dim afOpenRangeUpper() As Single = Nothing

      ' Only the array is wanted, so plotting is off and no plot object is passed; a failure makes
      ' this method return False.
      If indOpenRangeUpper(oDP, _
                           0, _
                           oDP.NumRec, _
                           oDP.ArrClose(), _
                           oDP.ArrHigh(), _
                           mafParamValue(0), _
                           mafParamValue(1), _
                           False, _
                           Nothing, _
                           manLineColor(0), _
                           manLineWidth(0), _
                           manLineStyle(0), _
                           afOpenRangeUpper) = False Then GetEntryFilterData = False : Exit Function

      ' The same array backs both directions, so long and short filters see one level per bar, and
      ' bSeperateArrays = False says so.
      afLongIndicator = afOpenRangeUpper
      afShortIndicator = afOpenRangeUpper
      bSeperateArrays = False

      GetEntryFilterData = True

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  ''' <summary>
  ''' Resizes afOpenRangeUpper to nStartRec + nNumRec bars and stores at each bar the high of the
  ''' current or most recent window, drawing each window as a flat line at its final high when bPlot
  ''' is set. Returns False before any work when afClose is Nothing or has fewer than nStartRec +
  ''' nNumRec entries; afClose is used for nothing else.
  ''' </summary>
  Friend Shared Function indOpenRangeUpper(ByVal oDP As ZenveLor.CNSDPBase, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nNumRec As Integer, _
                                           ByVal afClose() As Single, _
                                           ByVal afHigh() As Single, _
                                           ByVal nAfterHour As Integer, _
                                           ByVal nAfterMin As Integer, _
                                           ByVal bPlot As Boolean, _
                                           ByVal oPlot As ZenveLor.CSystemPlotBase, _
                                           ByVal nLineColor As Integer, _
                                           ByVal nLineWidth As Short, _
                                           ByVal nLineStyle As ZenveLor.enuLineStyle, _
                                           ByRef afOpenRangeUpper() As Single) As Boolean

    Dim i As Integer
    Dim bAfterSession As Boolean
    Dim bCurAfterSession As Boolean
    ' Starts at 0, and the first bar is also stored as 0, so the output is 0 up to the first
    ' window rather than a price.
    Dim fHighOR As Single
    Dim lLineStartRec As Integer

    'verify data series
    If afClose Is Nothing Then Return False
    If afClose.Length < (nStartRec + nNumRec) Then Return False

    'get the After Open arrays
    Dim afMinFromOpen() As Single = modGapTraderUtils.AfterSessionOpen(oDP, 0, 0)
    ' Both arrays come from the same helper with one value per bar; the window test below reads
    ' only this parameter-offset one.
    Dim afBarIsAfterOpen() As Single = modGapTraderUtils.AfterSessionOpen(oDP, nAfterHour, nAfterMin)

    'clear the output array
    ReDim afOpenRangeUpper(nStartRec + nNumRec - 1)

    'first rec initialization
    afOpenRangeUpper(nStartRec) = 0

    'calculate OpenRangeUpper
    For i = nStartRec + 1 To nStartRec + nNumRec - 1
      ' Here a bar counts as inside the window when its parameter-offset entry is zero; repeating
      ' the test on the previous bar finds the window's first bar.
      bCurAfterSession = (afBarIsAfterOpen(i) = 0)

      If bCurAfterSession Then
        bAfterSession = (afBarIsAfterOpen(i - 1) = 0)

        'if this is the start of an after session plot (if necessary) the previous 
        'after session data and initialize the current after session data
        If (bAfterSession = False) Then
          ' At a new window's first bar, the finished window is drawn from lLineStartRec to i - 1
          ' at its final high, and then tracking restarts at this bar's high.
          If bPlot Then oPlot.PlotPriceLine(lLineStartRec, _
                                            fHighOR, _
                                            i - 1, _
                                            fHighOR, _
                                            nLineColor, _
                                            nLineStyle, _
                                            nLineWidth)
          lLineStartRec = i
          fHighOR = afHigh(i)

          'update the afterhours high with the recent high price
        ElseIf afHigh(i) > fHighOR Then
          ' Example: window highs 20.1, 20.4, 20.3 store 20.1, 20.4, 20.4, and later bars outside
          ' the window keep 20.4 until the next window starts.
          fHighOR = afHigh(i)
        End If
      End If

      'stick the current high in the array
      afOpenRangeUpper(i) = fHighOR

      'if we're at the terminus plot this final after session data (if nec.)
      If i = oDP.NumRec - 1 Then
        ' Draws the still-open last window through bar i; oDP.NumRec - 1 is the loop's final bar
        ' only because both callers pass start 0 and oDP.NumRec bars.
        If bPlot Then oPlot.PlotPriceLine(lLineStartRec, _
                                          fHighOR, _
                                          i, _
                                          fHighOR, _
                                          nLineColor, _
                                          nLineStyle, _
                                          nLineWidth)
      End If

    Next i

    indOpenRangeUpper = True

  End Function

End Class
