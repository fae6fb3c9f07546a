''' <summary>
''' Builds the low of each opening-range window as a step series that Plot draws and
''' GetEntryFilterData hands to the entry-filter engine. Both delegate to the shared
''' indOpenRangeLower over the whole series (start 0, oDP.NumRec bars) with the daily lows and the
''' two offset parameters, and differ only in whether drawing is requested. The shared routine walks
''' the bars once. It restarts the tracked low at each window's first bar, lowers it inside the
''' window, and repeats the last window's level on later bars until the next window opens.
''' </summary>
Public Class CIndicatorOpenRangeLower : Inherits ZenveLor.CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Open Range Lower", "GAP_RNG_DOWN", "The bottom of the opening range: the lowest price from the session open until the given hours and minutes after it.")
    InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypePriceBased)
    ' Parameter 0 (default 0) and parameter 1 (default 30) reach the calculation as
    ' mafParamValue(0) and mafParamValue(1), the hour and minute offsets passed to
    ' AfterSessionOpen.
    InitializeParameters(2, New String() {"After Hour", "After Minute"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeInteger}, New Single() {0, 30})
    InitializeDisplaySettings(1, New String() {"Open Range Lower"})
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
      Dim afOpenRangeLower() As Single = Nothing

      ' Drawing happens inside this call and the filled array is discarded; a False result, from a
      ' missing or too short close series, leaves the chart without a line.
      If indOpenRangeLower(oDP, _
                           0, _
                           oDP.NumRec, _
                           oDP.ArrClose(), _
                           oDP.ArrLow(), _
                           mafParamValue(0), _
                           mafParamValue(1), _
                           True, _
                           oPlot, _
                           manLineColor(0), _
                           manLineWidth(0), _
                           manLineStyle(0), _
                           afOpenRangeLower) = False Then Exit Sub

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Dim afOpenRangeLower() As Single = Nothing

      ' Plotting is off here, so Nothing is passed for the plot object; a failed calculation makes
      ' the method return False.
      If indOpenRangeLower(oDP, _
                           0, _
                           oDP.NumRec, _
                           oDP.ArrClose(), _
                           oDP.ArrLow(), _
                           mafParamValue(0), _
                           mafParamValue(1), _
                           False, _
                           Nothing, _
                           manLineColor(0), _
                           manLineWidth(0), _
                           manLineStyle(0), _
                           afOpenRangeLower) = False Then GetEntryFilterData = False : Exit Function

      ' Both outputs receive the same array, so long and short filters compare against identical
      ' levels, and bSeperateArrays = False reports that.
      afLongIndicator = afOpenRangeLower
      afShortIndicator = afOpenRangeLower
      bSeperateArrays = False

      GetEntryFilterData = True

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  ''' <summary>
  ''' Resizes afOpenRangeLower to nStartRec + nNumRec bars and stores at each bar the low of the
  ''' current or most recent window; with bPlot set, each window is drawn as a flat line at its
  ''' final low. afClose serves only the length check, and the output is left untouched when afClose
  ''' is Nothing or shorter than nStartRec + nNumRec.
  ''' </summary>
  Friend Shared Function indOpenRangeLower(ByVal oDP As ZenveLor.CNSDPBase, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nNumRec As Integer, _
                                           ByVal afClose() As Single, _
                                           ByVal afLow() As Single, _
                                           ByVal nAfterHour As Integer, _
                                           ByVal nAfterMin As Integer, _
                                           ByVal bPlot As Boolean, _
                                           ByVal oPlot As ZenveLor.CSystemPlotBase, _
                                           ByVal nLineColor As Integer, _
                                           ByVal nLineWidth As Short, _
                                           ByVal nLineStyle As ZenveLor.enuLineStyle, _
                                           ByRef afOpenRangeLower() As Single) As Boolean

    Dim i As Integer
    Dim bAfterSession As Boolean
    Dim bCurAfterSession As Boolean
    ' Holds the current window's low, with lLineStartRec its first bar; both start at 0, so bars
    ' after nStartRec but before the first window store 0.
    Dim fLowOR As Single
    Dim lLineStartRec As Integer

    'verify data series
    If afClose Is Nothing Then Return False
    If afClose.Length < (nStartRec + nNumRec) Then Return False

    'get the After Open arrays
    Dim afMinFromOpen() As Single = modGapTraderUtils.AfterSessionOpen(oDP, 0, 0)
    ' Both arrays come from the same helper with one value per bar, once with zero offsets and
    ' once with the parameters; the loop only tests their entries against zero.
    Dim afBarIsAfterOpen() As Single = modGapTraderUtils.AfterSessionOpen(oDP, nAfterHour, nAfterMin)

    'clear the output array
    ReDim afOpenRangeLower(nStartRec + nNumRec - 1)

    'first rec initialization
    afOpenRangeLower(nStartRec) = afLow(nStartRec)

    'calculate OpenRangeLower
    For i = nStartRec + 1 To nStartRec + nNumRec - 1
      ' A bar is inside the window when its zero-offset entry is non-zero and its parameter-offset
      ' entry is zero; the same test on the previous bar decides whether this bar opens a new
      ' window.
      bCurAfterSession = (afMinFromOpen(i) <> 0 AndAlso afBarIsAfterOpen(i) = 0)

      If bCurAfterSession Then
        bAfterSession = (afMinFromOpen(i - 1) <> 0 AndAlso afBarIsAfterOpen(i - 1) = 0)

        'if this is the start of an after session plot (if necessary) the previous 
        'after session data and initialize the current after session data
        If (bAfterSession = False) Then
          ' Opening a new window closes the previous one: its line runs from lLineStartRec to i -
          ' 1 at its final low, and then tracking restarts from this bar's low.
          If bPlot Then oPlot.PlotPriceLine(lLineStartRec, _
                                            fLowOR, _
                                            i - 1, _
                                            fLowOR, _
                                            nLineColor, _
                                            nLineStyle, _
                                            nLineWidth)
          lLineStartRec = i
          fLowOR = afLow(i)

          'update the afterhours low with the recent low price
        ElseIf afLow(i) < fLowOR Then
          ' Example: window lows 50.2 then 49.8 store 50.2 then 49.8; a next bar outside the
          ' window with low 49.5 still stores 49.8, since only bars inside a window update fLowOR.
          fLowOR = afLow(i)
        End If
      End If

      'stick the current low in the array
      afOpenRangeLower(i) = fLowOR

      'if we're at the terminus plot this final after session data (if nec.)
      If i = oDP.NumRec - 1 Then
        ' The last window is still open when the data ends, so it is drawn through bar i; the test
        ' uses oDP.NumRec - 1, which is the loop's last bar because both callers pass start 0 and
        ' oDP.NumRec bars.
        If bPlot Then oPlot.PlotPriceLine(lLineStartRec, _
                                          fLowOR, _
                                          i, _
                                          fLowOR, _
                                          nLineColor, _
                                          nLineStyle, _
                                          nLineWidth)
      End If

    Next i

    indOpenRangeLower = True

  End Function

End Class
