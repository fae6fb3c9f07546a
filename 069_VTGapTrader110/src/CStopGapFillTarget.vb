''' <summary>
''' Places a profit target at a chosen point between the entry day's open and the previous close,
''' then scans forward for the first bar that reaches it. CalculateExit forwards to CalculateExitEx.
''' CalculateExitEx gets the level from GetStop, which blends the PrevClose and DailyOpen helpers at
''' the entry bar. It then marks the exit active and searches from the entry bar up to the exit bar
''' already in tExitInfo.
''' </summary>
Public Class CStopGapFillTarget : Inherits ZenveLor.CStopBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Gap Fill Target", "GFT", "Profit target at the given percent of the opening gap filled: 100 is the previous close, 0 the daily open.")
    ' Percent Fill, default 100, weights the previous close against the daily open in GetStop.
    InitializeParameters(0, "Percent Fill", ZenveLor.enuParamType.enuParamTypeFloat, 100)
    InitializeStop(False, True, ZenveLor.enuPriceUnit.enuPriceUnitPercent, True, True, False, ZenveLor.INSStops.enuEntryCalcOptions.enuEntry, False)
  End Sub

  Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
    Dim sNativeStack As String = String.Empty
    Try
      ' The public CalculateExitEx does the work, so it can also be called without this wrapper.
      CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
    Dim sNativeStack As String = String.Empty
    Try

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub
  Public Overrides ReadOnly Property Summary() As String
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return "Gap Fill Target"
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  Public Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)

    Dim sNativeStack As String = String.Empty
    Try
      'Check to see if this exit has already been completed
      If lEntryRec <= 0 Then Exit Sub

      'Verify the valid parameter set
      If mafParamValue(0) <= 0 Then Exit Sub

      ' The guards above leave tExitInfo untouched for lEntryRec of 0 or less or a non-positive
      ' percent, and they keep the lEntryRec - 1 reads in range.
      Select Case mnEntryCalcOption
        Case ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
          'no adjustment needed
        Case ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
          fEntryValue = oDP.Open(lEntryRec)
        Case ZenveLor.INSStops.enuEntryCalcOptions.enuClose
          fEntryValue = oDP.Close(lEntryRec - 1)
        Case ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow
          If bLong Then
            fEntryValue = oDP.High(lEntryRec - 1)
          Else
            fEntryValue = oDP.Low(lEntryRec - 1)
          End If
      End Select

      tExitInfo.bActive = True
      ' The current and next profit levels are the same fixed value, so the target does not move
      ' after entry.
      tExitInfo.fCurrentProfitLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue)
      tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel

      Dim afSHC As Single()
      Dim afSLC As Single()
      Dim lLimit As Integer
      Dim i As Integer

      ' The incoming nExitBar bounds the scan; when no bar reaches the target, it is left as it
      ' was.
      lLimit = tExitInfo.nExitBar

      ' With bCloseThruStop, only closes count as reaching the target; otherwise a long checks
      ' highs and a short checks lows.
      If bCloseThruStop Then
        afSHC = oDP.ArrClose
        afSLC = oDP.ArrClose
      Else
        afSHC = oDP.ArrHigh
        afSLC = oDP.ArrLow
      End If

      If (bLong = True) Then
        'long exit range
        For i = lEntryRec To lLimit
          'long trade is closed when the price goes above the target
          If afSHC(i) >= tExitInfo.fCurrentProfitLevel Then
            ' The first bar at or beyond the target, the entry bar included, becomes the exit and
            ' is tagged as a fixed profit exit.
            tExitInfo.nExitBar = i
            tExitInfo.nSigExit = ZenveLor.enuStops.enuStopFixedProfit
            Exit Sub
          End If
        Next
      Else
        'short exit range
        For i = lEntryRec To lLimit
          'short trade is closed when the price goes below the target
          If afSLC(i) <= tExitInfo.fCurrentProfitLevel Then
            tExitInfo.nExitBar = i
            tExitInfo.nSigExit = ZenveLor.enuStops.enuStopFixedProfit
            Exit Sub
          End If
        Next
      End If

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' A linear blend: with previous close 50, daily open 48 and 50 percent, the target is 50*50/100
  ''' + 50*48/100 = 49. A value of 100 gives 50, 0 is rejected by CalculateExitEx, and 150 gives 75
  ''' - 24 = 51, beyond the previous close.
  ''' </summary>
  Private Function GetStop(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single

    GetStop = mafParamValue(0) * modGapTraderUtils.PrevClose(oDP, lEntryRec) / 100 + (100 - mafParamValue(0)) * modGapTraderUtils.DailyOpen(oDP, lEntryRec) / 100

  End Function
End Class
