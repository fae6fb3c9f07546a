Imports ZenveLor

''' <summary>
''' Finds curved trendlines over bar windows, tests each for a breakout in the current direction,
''' and plots the line with a signal or an explanation note. mfDirSign must be set before any helper
''' runs because every comparison is multiplied by it.
''' </summary>
Friend Class CValidTrendLine

Private Const mlBARSMIN = 5
''' <summary>
''' Upper bound on the minimum bar count, and the size of the outlier table, which holds entries for
''' bar counts up to this value only.
''' </summary>
Private Const mlBARSMAX As Integer = 32   'MANAGED!

Private mlMinBars As Integer
Private mlMaxBars As Integer
Private mfTrendMove As Single
Private mfBreakMove As Single
Private mlConfirms As Integer
Private malOutLiers() As Integer
Private mbAnnotate As Boolean
Private mbShowLine As Boolean

Private mfDirSign As Single

Private moTrendFor As New CTrendLine
Private moTrendRev As New CTrendLine

Private mlIndexLeft As Integer
Private mlIndexRite As Integer
Private mlFitLength As Integer
Private mlBreakPoint As Integer

Private msExplanation As String

Public Sub SetTrendLineParameters(nMinBars As Short, nMaxBars As Short, fCorrel As Single)

   ' An out-of-range minimum is ignored and the previous value is kept. The default is 5.
   If nMinBars >= 3 And nMinBars <= mlBARSMAX Then mlMinBars = nMinBars
   ' The maximum is capped at mlBARSMAX, the size of the outlier table and trend objects.
   ' CalcTrendline does nothing when it is below the minimum.
   mlMaxBars = IIf(nMaxBars > mlBARSMAX, mlBARSMAX, nMaxBars)
   moTrendFor.RSquared = fCorrel
   moTrendRev.RSquared = fCorrel
   
End Sub

Public Sub SetSignalParameters(nConfirms As Short, fTrendPct As Single, fBreakPct As Single)
   
   ' Clamped to 0..2 because TrendCanBreak only has cases for 0, 1 and 2. Any other value would
   ' make every breakout test fail.
   mlConfirms = IIf(nConfirms < 0, 0, IIf(nConfirms > 2, 2, nConfirms))
   ' Percent becomes a fraction, for example 1.5 becomes 0.015.
   mfTrendMove = fTrendPct / 100
   mfBreakMove = fBreakPct / 100
   
End Sub

Public Sub SetAnnotate(nOpt As Short)
   
   ' 0 shows nothing, 1 draws lines without a signal, 2 or more also writes the explanation text.
   mbShowLine = nOpt > 0
   mbAnnotate = nOpt > 1
   
End Sub

Private Sub Class_Initialize_Renamed()
   ' The trend objects are created for the full maximum before the parameters are applied. The
   ' defaults then need no confirmation and have zero thresholds.
   mlMaxBars = mlBARSMAX
   moTrendFor.Create(mlMaxBars)
   moTrendFor.Monotonic = True
   moTrendRev.Create(mlMaxBars)
   moTrendRev.Monotonic = True
   SetTrendLineParameters(5, mlBARSMAX, 0.95)
   SetSignalParameters(0, 0, 0)
   InitOutliers()
End Sub

Public Sub New()
   MyBase.New()
   Class_Initialize_Renamed()
End Sub

Private Sub InitOutliers()
   
   ' Indexed by bar count, this gives how many worst points are dropped before refitting. For
   ' example, 10 bars drops 3. Entries 0..2 stay zero.
   ReDim malOutLiers(mlBARSMAX)
   malOutLiers(3) = 0
   malOutLiers(4) = 0
   malOutLiers(5) = 1
   malOutLiers(6) = 2
   malOutLiers(7) = 2
   malOutLiers(8) = 3
   malOutLiers(9) = 3
   malOutLiers(10) = 3
   malOutLiers(11) = 4
   malOutLiers(12) = 4
   malOutLiers(13) = 4
   malOutLiers(14) = 4
   malOutLiers(15) = 5
   malOutLiers(16) = 5
   malOutLiers(17) = 5
   malOutLiers(18) = 5
   malOutLiers(19) = 5
   malOutLiers(20) = 6
   malOutLiers(21) = 6
   malOutLiers(22) = 6
   malOutLiers(23) = 6
   malOutLiers(24) = 6
   malOutLiers(25) = 6
   malOutLiers(26) = 7
   malOutLiers(27) = 7
   malOutLiers(28) = 7
   malOutLiers(29) = 7
   malOutLiers(30) = 7
   malOutLiers(31) = 7
   malOutLiers(mlBARSMAX) = 7
End Sub

Public Sub CalcTrendline(lStartRec As Integer, lEndRec As Integer, oDP As INSDP, oSignals As IOTSignals, oPlot As IOTSystemPlot, bFilter As Boolean, abLongFilter() As Boolean, abShortFilter() As Boolean, nDownColor As Integer, nDownWidth As Short, nDownStyle As enuLineStyle, nUpColor As Integer, nUpWidth As Short, nUpStyle As enuLineStyle)
   Dim lNumRec As Integer
   Dim afHigh() As Single
   Dim afLow() As Single
   Dim afClose() As Single
   Dim lIndex As Integer
   Dim lLast As Integer
   Dim dHiAve As Double
   Dim dLoAve As Double
   Dim fHiSlope As Double
   Dim lPeriod As Integer
   
   lNumRec = oDP.NumRec
   afHigh = oDP.ArrHigh
   afLow = oDP.ArrLow
   afClose = oDP.ArrClose
   
   ' Bad or too-short ranges return without plotting. The range must span at least mlMaxBars bars.
   If lEndRec < 0 Or lEndRec >= lNumRec Then Exit Sub
   If lStartRec < 0 Or lStartRec >= lNumRec Then Exit Sub
   
   If lStartRec >= lEndRec Then Exit Sub
   If lEndRec - lStartRec < mlMaxBars Then Exit Sub
   If mlMaxBars < mlMinBars Then Exit Sub

   ' Starting at least mlMaxBars in keeps the seed window lPeriod-mlMinBars..lPeriod-1 at
   ' non-negative indexes.
   lPeriod = IIf(lStartRec > mlMaxBars, lStartRec, mlMaxBars)
   lIndex = lEndRec
   ' From here on the last usable bar is lEndRec. Confirmation look-ahead never reads past it.
   lNumRec = lEndRec + 1
   
   ' Multiplying the running sums by this gives the mean of the previous mlMinBars bars. For
   ' example, with 5 bars at lLast=40 it is the mean of bars 35..39.
   fHiSlope = 1# / mlMinBars
   
   For lLast = lPeriod - mlMinBars To lPeriod - 1
      dHiAve = dHiAve + afHigh(lLast)
      dLoAve = dLoAve + afLow(lLast)
   Next lLast

   For lLast = lPeriod To lIndex
   
      ' When bFilter is set, the filter arrays are read at every bar up to lEndRec.
      If Not bFilter OrElse abLongFilter(lLast) Then
         ' A long setup needs the prior bar's high to sit below the recent mean high.
         If dHiAve * fHiSlope > afHigh(lLast - 1) Then
            mfDirSign = 1  'Long
            'Try to find a trendline from this point
            If FindTrendLine(lLast, lNumRec, afHigh, afClose) Then
               ' Notes are placed at the low of the right end for longs and at the high for
               ' shorts.
               PlotAllData(oPlot, lNumRec, afLow(mlIndexRite), nDownColor, nDownWidth, nDownStyle, nUpColor, nUpWidth, nUpStyle)
               ' A zero break point means a line was found but no valid signal, so only the
               ' drawing is made.
               If mlBreakPoint <> 0 Then oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, mlBreakPoint, 0, enuPCDChartZone.enuChartZonePricePlot)
            End If
         End If
      End If
      
      If Not bFilter OrElse abShortFilter(lLast) Then
         If dLoAve * fHiSlope < afLow(lLast - 1) Then
            mfDirSign = -1  'Short
            'Try to find a trendline from this point
            If FindTrendLine(lLast, lNumRec, afLow, afClose) Then
               PlotAllData(oPlot, lNumRec, afHigh(mlIndexRite), nDownColor, nDownWidth, nDownStyle, nUpColor, nUpWidth, nUpStyle)
               If mlBreakPoint <> 0 Then oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, mlBreakPoint, 0, enuPCDChartZone.enuChartZonePricePlot)
            End If
         End If
      End If
      
      ' This rolls the window one bar forward: the oldest bar leaves and the current bar enters.
      dHiAve = dHiAve - afHigh(lLast - mlMinBars) + afHigh(lLast)
      dLoAve = dLoAve - afLow(lLast - mlMinBars) + afLow(lLast)
      
   Next lLast

End Sub

Private Function FindTrendLine(lPoint As Integer, lNumRec As Integer, ByRef afData() As Single, ByRef afClose() As Single) As Boolean
   
   'Calculate REVERSE slope while older data is making trendline
   mlBreakPoint = 0
   ' The breakout pre-check runs only when enough later bars exist. Otherwise the line can still
   ' be found and drawn without a signal.
   If lNumRec - lPoint - 1 >= mlConfirms Then
      If Not TrendCanBreak(lPoint, afData, afClose) Then Exit Function
   End If
   
   ' The reverse fit must be done before FindLeftAnchor, which reads moTrendRev goodness for each
   ' candidate length.
   moTrendRev.ReverseFit(lNumRec, lPoint - 1, afData)
   
   If IsValidTrendRev(moTrendRev.BestR2(CTrendLine.enuPolyOrder.enuQUAD, mlMinBars, mlMaxBars)) Then
      FindTrendLine = BetterTrendLine(lPoint, lNumRec, afData, afClose)
   End If
End Function

Private Function BetterTrendLine(lPoint As Integer, lNumRec As Integer, ByRef afData() As Single, ByRef afClose() As Single) As Boolean
   Dim lBars As Integer
   
   'Find the best existing trendline with leftanchor prior to bar lPoint
   'for a forward fit that can produce a good trendline fit
   lBars = FindLeftAnchor(lPoint - 1, afData, afClose)
   ' FindLeftAnchor returns 0 when no anchor qualifies. That value fails here because 0 is below
   ' the minimum.
   If Not IsValidTrendRev(lBars) Then Exit Function

   'Initialize these in case the forward fit fails
   mlIndexLeft = lPoint - lBars
   mlIndexRite = lPoint - 1
   mlFitLength = lBars
   
   'Calculate FORWARD slope since start is fixed
   moTrendFor.ForwardFit(lNumRec, mlIndexLeft, afData)
   
   If Not IsValidTrendFor(lBars) Then Exit Function
   
   ' Pruning outliers changes the fit, so validity is checked again afterwards.
   MakeFitPretty(lBars, mlIndexLeft, afData)
   
   If Not IsValidTrendFor(lBars) Then Exit Function
   
   'Check for confirmation data if required
   If lNumRec - lPoint - 1 < mlConfirms Then
      BetterTrendLine = True
      msExplanation = ""  'no explanation text unless a signal is detected
   ElseIf TrendCanBreak(lPoint, afData, afClose) Then
      'Looks as if we have a real signal
      'Verify it meets the trend move % and break point move % tests
      BetterTrendLine = ValidateSignal(lPoint, lNumRec, afData, afClose)
   End If
   
End Function

''' <summary>
''' Returns True whenever the confirmation bars exist. A failed threshold only clears mlBreakPoint
''' and sets the note, so the line still plots.
''' </summary>
Private Function ValidateSignal(lPoint As Integer, lNumRec As Integer, ByRef afData() As Single, ByRef afClose() As Single) As Boolean
   Dim fAnchor As Single
   Dim fBreakMove As Single
   Dim fTrendMove As Single
   Dim fTrendPrice As Single
   
   If lPoint + mlConfirms >= lNumRec Then Exit Function
   ' The signal is placed on the bar where confirmation completes.
   mlBreakPoint = lPoint + mlConfirms
   ValidateSignal = True
   
   ' Both moves are signed so that a move in the signal direction is positive.
   fBreakMove = mfDirSign * (afClose(lPoint) - afData(lPoint - 1))
   fTrendMove = mfDirSign * (afData(mlIndexLeft) - afData(mlIndexRite))
   
   ' With one confirmation, the second close must also move further in the signal direction.
   If mlConfirms = 1 AndAlso Not (mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < 0 And mfDirSign * (afClose(lPoint) - afClose(lPoint + 1)) < 0) Then
      msExplanation = "b"  'not hit, retest OK
      mlBreakPoint = 0
   End If
   
   'Verify trend move meets threshold
   fAnchor = (afData(mlIndexLeft) + afData(mlIndexRite)) / 2
   
   fTrendPrice = mfTrendMove * fAnchor
   ' The threshold scales with the midpoint of the line ends. For example, at 2% with ends 105 and
   ' 95, the anchor is 100 and the move must be at least 2. A later failing test overwrites an
   ' earlier note.
   If fTrendMove < fTrendPrice Then
      If fAnchor <> 0 Then
         msExplanation = "t " & Format(fTrendMove / fAnchor, "0.00%")
      End If
      mlBreakPoint = 0
   End If
      
   fTrendPrice = mfBreakMove * afClose(mlIndexRite)
   If fBreakMove < fTrendPrice Then
      ' The zero guard only protects the note's division. The signal is still cleared.
      If afClose(mlIndexRite) <> 0 Then
         msExplanation = "m " & Format(fBreakMove / afClose(mlIndexRite), "0.00%")
      End If
      mlBreakPoint = 0
   End If

End Function

Private Function IsValidTrendRev(lBars As Integer) As Boolean

   ' Returning early leaves the result False.
   If lBars < mlMinBars Then Exit Function
   'Criteria for acceptable trend
   'RSquared must be >= correlation percent
   'MUST be going in mfDirSign direction -- slope >0 for buy, <0 for sell
   IsValidTrendRev = (moTrendRev.IsGoodFit(CTrendLine.enuPolyOrder.enuQUAD, lBars) And (mfDirSign * moTrendRev.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, 0)) > 0)

End Function

Private Function IsValidTrendFor(lBars As Integer) As Boolean

   If lBars < mlMinBars Then Exit Function
   'Criteria for acceptable trend
   'RSquared must be >= correlation percent
   'MUST be going in mfDirSign direction -- slope <0 for buy, >0 for sell
   IsValidTrendFor = (moTrendFor.IsGoodFit(CTrendLine.enuPolyOrder.enuQUAD, lBars) And (mfDirSign * moTrendFor.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, 0)) < 0)

End Function

''' <summary>
''' Reads closes up to lPoint+mlConfirms, so the caller must ensure those bars exist.
''' </summary>
Private Function TrendCanBreak(lPoint As Integer, ByRef afData() As Single, ByRef afClose() As Single) As Boolean

   'This function looks ahead and behind the actual turning point
   'to find confirmation.  With mlConfirms = 2, we expect the turning
   'point to be hit at or preceding to 2 bars following.
   Select Case mlConfirms
   
   Case 0
      'Turning point not hit yet. Just retest the turning price.
      TrendCanBreak = (mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < 0)
   Case 1
      'This case actually allows a late breakout by 1 bar before requiring
      'that the trend turning point be exceeded.  Otherwise it is lost entirely
      'which is rather punitive given what DFS does in the face of outlier prices.
      'Turning point not hit yet. Have 2 bars confirm the turning price.
      TrendCanBreak = (mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < 0 And mfDirSign * (afData(lPoint - 1) - afClose(lPoint + 1)) < 0)
   Case 2
      'Want 3 bars to hit or precede the breakout bar (no retest better be possible - 1 shot only!)
      TrendCanBreak = (mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < 0 And mfDirSign * (afData(lPoint - 1) - afClose(lPoint + 1)) < 0 And mfDirSign * (afData(lPoint - 1) - afClose(lPoint + 2)) < 0)
   End Select
   
End Function

Private Function FindLeftAnchor(lRite As Integer, ByRef afData() As Single, ByRef afClose() As Single) As Integer
   'Given lstart, lend and (I+1), locate the first recent swing bar
   'that can serve as the leftmost point or anchor of the trendline
   'This means we search from lEnd to lStart for the most recent bar
   '(L-L or H-H).  Use swing validity criteria to find most recent bars to have 1 stop past a pks/trough (to the left
   'that produces a valid upturning trendline of length > mlMinBars) before lIndex+1.
   Dim lLeft As Integer
   Dim fHiLo As Single
   Dim I As Integer
   
   fHiLo = afData(lRite)
   lLeft = lRite
   For I = 2 To mlMaxBars
      lLeft = lLeft - 1
      If lLeft < 0 Then Exit For
      ' Only bars that set a new extreme in the signal direction are candidates.
      If mfDirSign * (afData(lLeft) - fHiLo) > 0 Then
         'It's a swing pivot
         'Save it
         fHiLo = afData(lLeft)
         ' Later qualifying candidates overwrite earlier ones, so the oldest good anchor wins. If
         ' none qualifies, the result is 0.
         If I >= mlMinBars And moTrendRev.IsGoodFit(CTrendLine.enuPolyOrder.enuQUAD, I) Then
            'Look further into the past to try to find a better anchor point to use
            If GoodLeftAnchor(lLeft, I, afData, afClose) Then FindLeftAnchor = I  'Save good anchor here
         End If
         
      End If
      
   Next I
   
End Function

Private Function GoodLeftAnchor(lLeft As Integer, lBars As Integer, ByRef afData() As Single, ByRef afClose() As Single) As Boolean
   Dim sTemp() As Single
   Dim I As Integer
   Dim J As Integer
   Dim fTrendError() As Single
   Dim fMaxError As Single
   Dim lMaxErrorIndex As Integer
   Dim fCoefR2 As Double
   Dim fTrendValue As Single
   Dim fCloseError As Single
      
   'Test to see if a trend from here to the start of the IP where the most recent swing pk/trough existed
   'but extended to this frame is INDEED a valid new member of the trendline set
   ReDim sTemp(lBars)
   For I = 0 To lBars - 1
      sTemp(I) = afData(lLeft + I)
   Next I
   
   'Do a forward fit on the data to see what we have
   moTrendFor.ForwardFit(lBars, 0, sTemp)
   fCoefR2 = moTrendFor.CoefR2(CTrendLine.enuPolyOrder.enuQUAD, lBars)
   
   'Count the error at each point from mfDirSign*(Data-TrendLine) if negative, form Outlier array
   ReDim fTrendError(lBars)
   For I = 0 To lBars - 1
      fTrendValue = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, lBars, I + 1))
      fTrendError(I) = mfDirSign * (fTrendValue - sTemp(I))
   Next I
   
   'now for each outlier point, sort and assign the largest outliers, then recalc
   'trendline and check each result for adequacy
   For J = 1 To malOutLiers(lBars)
      'Now we recalc by using least squares for the fewer number of remaining points
      'to form a better trendline
      fMaxError = -99999
      For I = 0 To lBars - 1
         If fMaxError < fTrendError(I) Then
            fMaxError = fTrendError(I)
            lMaxErrorIndex = I
         End If
      Next I
      ' The anchor is rejected when its own bar, index 0, holds the largest error.
      If lMaxErrorIndex = 0 Then Exit Function   'This means no outliers in trend (all data within the trendline)
      'Remove the point and update the trendline
      sTemp(lMaxErrorIndex) = 0
      fTrendError(lMaxErrorIndex) = 0
   Next J

   'Do forward fit
   moTrendFor.ForwardFit(lBars, 0, sTemp)
   ' Pruning must not lower R squared below that of the unpruned fit.
   If moTrendFor.CoefR2(CTrendLine.enuPolyOrder.enuQUAD, lBars) < fCoefR2 Then Exit Function

   'Better or equal fit has been made - check it
   fCoefR2 = moTrendFor.CoefR2(CTrendLine.enuPolyOrder.enuQUAD, lBars)
   
   ' Nearly flat ends at either side of the curve are rejected.
   If Math.Abs(moTrendFor.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, 1)) < 0.0001 Or Math.Abs(moTrendFor.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, lBars)) < 0.0001 Then Exit Function

   'Now we accept the trend only if the slope is consistent (mfDirSign * (Data-Trend) < =0) at each
   'point where the data exists
   For I = 0 To lBars - 1
      fTrendValue = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, lBars, I + 1))
      fCloseError = mfDirSign * (fTrendValue - afClose(lLeft + I))  '<=0 means the trendline is above close for buy (below close for sell - good!)
      If fCloseError < 0 And afClose(lLeft + I) <> 0 Then
         ' A close may sit past the line by at most 0.2%. For example, at close 100, a line at
         ' 99.7 gives -0.003 and is rejected, while 99.9 is kept.
         If fCloseError / afClose(lLeft + I) < -0.002 Then Exit Function  'too far off the price to qualify
      End If
   Next I
   GoodLeftAnchor = True
      
End Function

''' <summary>
''' Uses the forward fit already stored in moTrendFor. Only interior points are pruned, so both ends
''' of the line stay, and the refit is always kept.
''' </summary>
Private Sub MakeFitPretty(lBars As Integer, lPoint As Integer, ByRef afData() As Single)
   Dim I As Integer
   Dim J As Integer
   Dim sTemp() As Single
   Dim fTrendValue As Single
   Dim fMaxError As Single
   Dim lMaxErrorIndex As Integer
   'Count the error at each point from mfDirSign*(Data-TrendLine) if negative, form Outlier array
   'now for each outlier point, sort and assign the largest outliers, then recalc
   'trendline and check each result for adequacy
   Dim fTrendError() As Single
   
   ReDim sTemp(lBars)
   For I = 0 To lBars - 1
      sTemp(I) = afData(lPoint + I)
   Next I
   ReDim fTrendError(lBars)
   For I = 0 To lBars - 1
      fTrendValue = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, lBars, I + 1))
      fTrendError(I) = mfDirSign * (fTrendValue - sTemp(I))
   Next I
   
   For J = 1 To malOutLiers(lBars)
      'Now we recalc by using least squares for the fewer number of remaining points
      'to form a better trendline
      fMaxError = -99999
      For I = 1 To lBars - 2
         If fMaxError < fTrendError(I) Then
            fMaxError = fTrendError(I)
            lMaxErrorIndex = I
         End If
      Next I
      'Remove the point and update the trendline
      sTemp(lMaxErrorIndex) = 0
      fTrendError(lMaxErrorIndex) = 0
   Next J
   
   moTrendFor.ForwardFit(lBars, 0, sTemp)
   
End Sub

Private Sub PlotAllData(oPlot As IOTSystemPlot, lNumRec As Integer, fPrice As Single, nDownColor As Integer, nDownWidth As Short, nDownStyle As enuLineStyle, nUpColor As Integer, nUpWidth As Short, nUpStyle As enuLineStyle)
   
   If oPlot Is Nothing Then Exit Sub
   
   ' A breakout always draws the line without a note. Otherwise the annotation options decide what
   ' is drawn.
   If mlBreakPoint Then
      PlotTrendLine(oPlot, lNumRec, nDownColor, nDownWidth, nDownStyle, nUpColor, nUpWidth, nUpStyle)
   Else
      If mbShowLine Then PlotTrendLine(oPlot, lNumRec, nDownColor, nDownWidth, nDownStyle, nUpColor, nUpWidth, nUpStyle)
      If mbAnnotate Then PlotExplanation(oPlot, fPrice)
   End If

End Sub

Private Sub PlotTrendLine(oPlot As IOTSystemPlot, lNumRec As Integer, nDownColor As Integer, nDownWidth As Short, nDownStyle As enuLineStyle, nUpColor As Integer, nUpWidth As Short, nUpStyle As enuLineStyle)
   Dim sData() As Single
   Dim I As Integer
   Dim nColor As Integer
   Dim nWidth As Short
   Dim nStyle As enuLineStyle
   
   ' Only mlIndexLeft..mlIndexRite are filled. Every other element stays zero.
   ReDim sData(lNumRec)
   For I = mlIndexLeft To mlIndexRite
      
      sData(I) = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, mlFitLength, I - mlIndexLeft + 1))
      
   Next I
   
   ' Shorts use the down style and longs use the up style.
   If mfDirSign < 0 Then
      nStyle = nDownStyle
      nWidth = nDownWidth
      nColor = nDownColor
   Else
      nStyle = nUpStyle
      nWidth = nUpWidth
      nColor = nUpColor
   End If

   oPlot.PlotPriceIndicator(mlIndexLeft, mlIndexRite, sData, nColor, nStyle, nWidth)

End Sub

Private Sub PlotExplanation(oPlot As IOTSystemPlot, fPrice As Single)
   
   ' An empty note, the normal case for unconfirmed lines, draws nothing.
   If msExplanation <> "" Then
      oPlot.PlotPriceText(mlIndexRite, fPrice, msExplanation)
   End If
   
End Sub
End Class
