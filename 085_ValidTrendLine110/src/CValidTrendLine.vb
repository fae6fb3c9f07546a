''' <summary>
''' Scans a range of bars for a trend line through highs (mfDirSign +1) or lows (-1) that recent
''' closes have moved past, then plots the line and may add a long or short signal. CalcTrendline
''' keeps rolling sums of the last mlMinBars highs and lows to choose candidate bars, sets
''' mfDirSign, and calls FindTrendLine. FindTrendLine runs TrendCanBreak, the reverse-fit check,
''' FindLeftAnchor with GoodLeftAnchor, a forward fit, MakeFitPretty and ValidateSignal in that
''' order. These steps pass results through fields rather than return values: mfDirSign, the anchor
''' indices, mlFitLength, mlBreakPoint, msExplanation and the fit left in moTrendFor, which
''' PlotTrendLine reads afterwards. Values from the Set* methods apply to the next CalcTrendline
''' call.
''' </summary>
Friend Class CValidTrendLine
   ''' <summary>
   ''' Default minimum window length; mlBARSMAX caps every window and also sizes the trend objects
   ''' and the outlier table.
   ''' </summary>
   Const mlBARSMIN As Integer = 5
   Const mlBARSMAX As Integer = 32

   Dim mlMinBars As Integer
   Dim mlMaxBars As Integer
   Dim mfTrendMove As Single
   Dim mfBreakMove As Single
   Dim mlConfirms As Integer
   ''' <summary>
   ''' Number of outliers to drop from a fit, indexed by its bar count (0 to mlBARSMAX).
   ''' </summary>
   Dim malOutLiers() As Integer
   Dim mbAnnotate As Boolean
   Dim mbShowLine As Boolean

   ''' <summary>
   ''' Set by CalcTrendline before each FindTrendLine call and multiplied into every comparison, so
   ''' one code path serves both highs and lows.
   ''' </summary>
   Dim mfDirSign As Single
   Dim moTrendFor As CTrendLine
   Dim moTrendRev As CTrendLine

   ''' <summary>
   ''' Bar span of the accepted line, inclusive at both ends, so it covers mlFitLength bars.
   ''' </summary>
   Dim mlIndexLeft As Integer
   Dim mlIndexRite As Integer
   Dim mlFitLength As Integer
   ''' <summary>
   ''' Bar where a signal is placed; 0 means no signal for the current candidate.
   ''' </summary>
   Dim mlBreakPoint As Integer

   ''' <summary>
   ''' Short code for why a signal was dropped ("b", "t" or "m"), shown by PlotExplanation.
   ''' </summary>
   Dim msExplanation As String

   ''' <summary>
   ''' A minimum outside 3 to mlBARSMAX is ignored and the previous value stays; for example, 2
   ''' leaves it at 5.
   ''' </summary>
   Public Sub SetTrendLineParameters(ByVal nMinBars As Short, ByVal nMaxBars As Short, ByVal fCorrel As Single)
      If (nMinBars >= 3) And (nMinBars <= mlBARSMAX) Then
         mlMinBars = nMinBars
      End If

      ' Only capped from above; a maximum below the minimum makes CalcTrendline return without
      ' doing anything.
      mlMaxBars = CInt(IIf(nMaxBars > mlBARSMAX, mlBARSMAX, nMaxBars))
      moTrendFor.RSquared = fCorrel
      moTrendRev.RSquared = fCorrel
   End Sub

   Public Sub SetSignalParameters(ByVal nConfirms As Short, ByVal fTrendPct As Single, ByVal fBreakPct As Single)
      ' Clamps the confirmation count to 0..2, matching the cases in TrendCanBreak: 5 becomes 2
      ' and -1 becomes 0.
      mlConfirms = CInt(IIf(nConfirms < 0, 0, IIf(nConfirms > 2, 2, nConfirms)))
      ' Percent to fraction: 3 becomes 0.03.
      mfTrendMove = fTrendPct / 100.0!
      mfBreakMove = fBreakPct / 100.0!
   End Sub

   Public Sub SetAnnotate(ByVal nOpt As Short)
      ' 0 draws nothing extra, 1 also draws rejected lines, 2 or more also writes their
      ' explanation.
      mbShowLine = nOpt > 0
      mbAnnotate = nOpt > 1
   End Sub

   Private Sub Class_Initialize_Renamed()
      mlMaxBars = mlBARSMAX
      ' Capacity is set to mlBARSMAX before any fit, since every later fit uses at most that many
      ' bars.
      moTrendFor.Create(mlMaxBars)
      moTrendFor.Monotonic = True
      moTrendRev.Create(mlMaxBars)
      moTrendRev.Monotonic = True

      SetTrendLineParameters(mlBARSMIN, mlBARSMAX, 0.95!)
      SetSignalParameters(0, 0.0!, 0.0!)

      InitOutliers()
   End Sub

   Public Sub New()
      MyBase.New()
      ' Both trend objects must exist before Class_Initialize_Renamed, which calls methods on
      ' them.
      moTrendFor = New CTrendLine
      moTrendRev = New CTrendLine
      Class_Initialize_Renamed()
   End Sub

   Private Sub InitOutliers()
      ' Indices 0 to 2 stay 0; longer fits drop more points, for example 12 bars drop 4.
      ReDim malOutLiers(CInt(mlBARSMAX))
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

   Public Sub CalcTrendline(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.INSDP, ByVal oSignals As ZenveLor.IOTSignals, _
                            ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal bFilter As Boolean, ByVal abLongFilter() As Boolean, ByVal abShortFilter() As Boolean, _
                            ByVal nDownColor As Integer, ByVal nDownWidth As Short, ByVal nDownStyle As ZenveLor.enuLineStyle, _
                            ByVal nUpColor As Integer, ByVal nUpWidth As Short, ByVal nUpStyle As ZenveLor.enuLineStyle)
      Dim fUpPriceSum As Double
      Dim fDnPriceSum As Double

      Dim fHighs As Single() 'pass arrays for speed
      Dim fLows As Single()
      Dim fCloses As Single()

      Dim dInv As Double
      Dim lEndTrendRecs As Integer
      Dim lNumRec As Integer
      Dim lStartTrendRecs As Integer
      Dim j As Integer

      'dimension the local data storage
      lNumRec = oDP.NumRec
      fHighs = oDP.ArrHigh
      fLows = oDP.ArrLow
      fCloses = oDP.ArrClose

      If (lEndRec < 0) Or (lEndRec >= lNumRec) Then
         Exit Sub
      End If

      If (lStartRec < 0) Or (lStartRec >= lNumRec) Then
         Exit Sub
      End If

      If lStartRec >= lEndRec Then
         Exit Sub
      End If

      ' Requires at least mlMaxBars bars in the range, so the look-back loops below stay inside
      ' the arrays.
      If lEndRec - lStartRec < mlMaxBars Then
         Exit Sub
      End If

      If mlMaxBars < mlMinBars Then
         Exit Sub
      End If

      ' Starting no earlier than bar mlMaxBars keeps j - mlMinBars and the left-anchor search at
      ' or above index 0.
      lStartTrendRecs = CInt(IIf(lStartRec > mlMaxBars, lStartRec, mlMaxBars))
      lEndTrendRecs = lEndRec

      ' From here on lNumRec marks one past lEndRec, so later methods treat lEndRec as the last
      ' bar they may read.
      lNumRec = lEndRec + 1
      dInv = CDbl(1.0#) / mlMinBars

      ' Seeds the sums with the mlMinBars bars before the first candidate, so sum * dInv is their
      ' average.
      For j = lStartTrendRecs - mlMinBars To lStartTrendRecs - 1
         fUpPriceSum = fUpPriceSum + fHighs(j)
         fDnPriceSum = fDnPriceSum + fLows(j)
      Next

      '-----------------------------------------------------
      For j = lStartTrendRecs To lEndTrendRecs

         ' With filtering on, a bar the long filter rejects skips straight to the short test.
         If bFilter AndAlso Not abLongFilter(j) Then
            GoTo L_DOWN
         End If

         ' High side is tried only when the previous bar's high is under the average of the last
         ' mlMinBars highs.
         If fUpPriceSum * dInv > fHighs(j - 1) Then

            mfDirSign = CSng(1.0#)

            If FindTrendLine(j, lNumRec, fHighs, fCloses) Then
               ' fPrice is the right-anchor low for a high-side line (and the high below), the
               ' y-position for any explanation text.
               PlotAllData(oPlot, lNumRec, fLows(mlIndexRite), nDownColor, nDownWidth, _
                           nDownStyle, nUpColor, nUpWidth, nUpStyle)
               ' A line can be plotted without a signal; only a nonzero break point adds one.
               If mlBreakPoint <> 0 Then
                  oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuLongSignal, mlBreakPoint, 0.0!, ZenveLor.enuPCDChartZone.enuPCDMain)
               End If
            End If
         End If
L_DOWN:
         If bFilter AndAlso Not abShortFilter(j) Then
            GoTo L_ROLL_FORWARD
         End If

         ' Low side is tried only when the previous bar's low is above the average of recent lows.
         If fDnPriceSum * dInv < fLows(j - 1) Then

            mfDirSign = -CSng(1.0#)

            If FindTrendLine(j, lNumRec, fLows, fCloses) Then
               PlotAllData(oPlot, lNumRec, fHighs(mlIndexRite), nDownColor, nDownWidth, _
                           nDownStyle, nUpColor, nUpWidth, nUpStyle)
               If mlBreakPoint <> 0 Then
                  oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuShortSignal, mlBreakPoint, 0.0!, ZenveLor.enuPCDChartZone.enuPCDMain)
               End If
            End If
         End If

L_ROLL_FORWARD:
         ' Slides both windows one bar: drop bar j - mlMinBars, add bar j, giving bars
         ' j-mlMinBars+1..j for the next candidate.
         fUpPriceSum = fUpPriceSum - fHighs(j - mlMinBars) + fHighs(j)
         fDnPriceSum = fDnPriceSum - fLows(j - mlMinBars) + fLows(j)

      Next

   End Sub

   Private Function FindTrendLine(ByVal lPoint As Integer, _
                                  ByVal lNumRec As Integer, _
                                  ByRef afData() As Single, _
                                  ByRef afClose() As Single) As Boolean

      ' Cleared first so a break point from an earlier candidate is never reported; with at least
      ' mlConfirms bars after lPoint, TrendCanBreak runs early to skip the fitting when closes
      ' have not moved past.
      mlBreakPoint = 0

      'Don't look for breakpoints too close to the end of the data dependent upon the confirmations

      If (lNumRec - lPoint - 1) >= mlConfirms Then
         If Not TrendCanBreak(lPoint, afData, afClose) Then Exit Function
      End If

      'find trend going down from the point of interest backwards in time
      moTrendRev.ReverseFit(lNumRec, lPoint - 1, afData)
      ' Takes the BestR2 length between mlMinBars and mlMaxBars; a result under mlMinBars fails
      ' IsValidTrendRev.
      Dim lntrendRevBars = moTrendRev.BestR2(CTrendLine.enuPolyOrder.enuQUAD, mlMinBars, mlMaxBars)
      If Not IsValidTrendRev(lntrendRevBars) Then Exit Function

      ' Returns False on any failed check, leaving mlBreakPoint at 0.
      FindTrendLine = BetterTrendLine(lPoint, lNumRec, afData, afClose)
   End Function

   Private Function BetterTrendLine(ByVal lPoint As Integer, _
                                    ByVal lNumRec As Integer, _
                                    ByRef afData() As Single, _
                                    ByRef afClose() As Single) As Boolean

      ' 0 means no anchor was found, and IsValidTrendRev rejects it because 0 < mlMinBars.
      Dim recLength As Integer = FindLeftAnchor(lPoint - 1, afData, afClose)
      If Not IsValidTrendRev(recLength) Then Exit Function

      ' Example: lPoint 100, recLength 8 gives bars 92..99.
      mlIndexLeft = lPoint - recLength
      mlIndexRite = lPoint - 1
      mlFitLength = recLength

      'look back
      moTrendFor.ForwardFit(lNumRec, mlIndexLeft, afData)
      ' Refits moTrendFor on the whole span, replacing the state GoodLeftAnchor left in it.
      Dim ClosestRec = recLength
      If Not IsValidTrendFor(ClosestRec) Then Exit Function

      ' MakeFitPretty leaves moTrendFor refitted without outliers, so validity is checked again on
      ' that fit.
      MakeFitPretty(ClosestRec, mlIndexLeft, afData)
      If Not IsValidTrendFor(ClosestRec) Then Exit Function

      'there are not enough records
      If lNumRec - lPoint - 1 < mlConfirms Then
         ' Near the end of data the line is accepted without confirmation and no signal is placed.
         BetterTrendLine = True
         msExplanation = ""
      Else
         ' When the closes fail TrendCanBreak the function returns False and nothing is plotted.
         If TrendCanBreak(lPoint, afData, afClose) Then
            BetterTrendLine = ValidateSignal(lPoint, lNumRec, afData, afClose)
         End If
      End If

   End Function

   Private Function ValidateSignal(ByVal lPoint As Integer, _
                                   ByVal lNumRec As Integer, _
                                   ByRef afData() As Single, _
                                   ByRef afClose() As Single) As Boolean


      ' The break point lPoint + mlConfirms must be a bar within the data.
      If lPoint + mlConfirms >= lNumRec Then Exit Function

      ' Starts as a signal; each failed test below clears mlBreakPoint but the function still
      ' returns True, so the line can still be drawn.
      mlBreakPoint = lPoint + mlConfirms
      ValidateSignal = True

      ' Close at lPoint past the prior bar's value in the trend direction; positive when it has
      ' broken through.
      Dim fCloseMove As Single = mfDirSign * (afClose(lPoint) - afData(lPoint - 1))
      ' Signed drop of the line from left to right anchor.
      Dim fTrendMove As Single = mfDirSign * (afData(mlIndexLeft) - afData(mlIndexRite))

      If mlConfirms = 1 Then
         ' With one confirmation, the next close must continue further in the break direction.
         If Not ((mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < CSng(0.0#)) And (mfDirSign * (afClose(lPoint) - afClose(lPoint + 1)) < CSng(0.0#))) Then
            msExplanation = "b"
            mlBreakPoint = 0
         End If
      End If

      ' Example: left 110, right 100, average 105; with mfTrendMove 0.05 the line must move 5.25,
      ' and its move of 10 passes.
      Dim fAvgTrendValue As Single = CSng((afData(mlIndexLeft) + afData(mlIndexRite)) / 2.0!)
      'First check implied slope (length) alone
      Dim fMinMove As Single = mfTrendMove * fAvgTrendValue
      If (fTrendMove < fMinMove) Then
         If fAvgTrendValue <> 0 Then
            msExplanation = "t " + Format(fTrendMove / fAvgTrendValue, "0.00%")
         End If
         mlBreakPoint = 0
      End If

      'test for dramatic move in either length or convicition based on closing price.
      fMinMove = mfBreakMove * afClose(mlIndexRite)
      ' Example: right-anchor close 100 with mfBreakMove 0.01 requires fCloseMove of at least 1.
      If (fCloseMove < fMinMove) Then
         If afClose(mlIndexRite) <> 0 Then
            msExplanation = "m " + Format(fCloseMove / afClose(mlIndexRite), "0.00%")
         End If
         mlBreakPoint = 0
      End If

   End Function

   Private Function IsValidTrendRev(ByVal lBars As Integer) As Boolean

      ' Also rejects the 0 that FindLeftAnchor returns when nothing fits.
      If lBars < mlMinBars Then Exit Function

      ' Needs a good fit and mfDirSign times the reverse slope above zero; IsValidTrendFor asks
      ' the opposite of the forward slope.
      Return moTrendRev.IsGoodFit(CTrendLine.enuPolyOrder.enuQUAD, lBars) And _
         (mfDirSign * moTrendRev.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, 0) > 0)

   End Function

   Private Function IsValidTrendFor(ByVal lBars As Integer) As Boolean

      If lBars < mlMinBars Then Exit Function

      Return moTrendFor.IsGoodFit(CTrendLine.enuPolyOrder.enuQUAD, lBars) And _
  (mfDirSign * moTrendFor.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, 0) < 0)

   End Function

   Private Function TrendCanBreak(ByVal lPoint As Integer, _
                                  ByRef afData() As Single, _
                                  ByRef afClose() As Single) As Boolean
      ' Each confirmation requires one more close, lPoint through lPoint + mlConfirms, past the
      ' value at lPoint - 1; callers make sure those bars exist.
      Select Case mlConfirms
         Case 0
            TrendCanBreak = mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < CSng(0.0#)
         Case 1
            TrendCanBreak = (mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < CSng(0.0#)) And _
               (mfDirSign * (afData(lPoint - 1) - afClose(lPoint + 1)) < CSng(0.0#))
         Case 2
            TrendCanBreak = (mfDirSign * (afData(lPoint - 1) - afClose(lPoint)) < CSng(0.0#)) And _
               (mfDirSign * (afData(lPoint - 1) - afClose(lPoint + 1)) < CSng(0.0#)) And _
               (mfDirSign * (afData(lPoint - 1) - afClose(lPoint + 2)) < CSng(0.0#))
      End Select
   End Function

   Private Function FindLeftAnchor(ByVal lRite As Integer, _
                                   ByRef afData() As Single, _
                                   ByRef afClose() As Single) As Integer
      Dim lLeft As Integer
      Dim lIndex As Integer
      Dim fMax As Single

      fMax = afData(lRite)
      lLeft = lRite
      lIndex = 2
      ' lIndex counts bars in lLeft..lRite, so the first step already covers 2 bars.
      While lIndex <= mlMaxBars
         lLeft = lLeft - 1
         If lLeft < 0 Then Exit While

         ' Only a new extreme (a higher high for +1, a lower low for -1) can become the left
         ' anchor.
         If mfDirSign * (afData(lLeft) - fMax) > CSng(0.0#) Then
            fMax = afData(lLeft)

            ' Keeps overwriting the result, so the longest passing span is returned, or 0 if none
            ' passes.
            If (lIndex >= mlMinBars) And moTrendRev.IsGoodFit(CTrendLine.enuPolyOrder.enuQUAD, lIndex) Then
               'get longest trend with most convinving residual
               If GoodLeftAnchor(lLeft, lIndex, afData, afClose) Then FindLeftAnchor = lIndex
            End If
         End If
         lIndex = lIndex + 1
      End While

   End Function

   Private Function GoodLeftAnchor(ByVal lLeft As Integer, _
                                   ByVal lBars As Integer, _
                                   ByRef afData() As Single, _
                                   ByRef afClose() As Single) As Boolean
      Dim lError, lVorstenArr As Integer
      ' Arrays are one longer than used; only indices 0..lBars-1 are read.
      Dim atmp() As Single = New Single(lBars) {}

      For i As Integer = 0 To lBars - 1
         atmp(i) = afData(lLeft + i)
      Next
      moTrendFor.ForwardFit(lBars, 0, atmp)
      Dim fR2init As Double = moTrendFor.CoefR2(CTrendLine.enuPolyOrder.enuQUAD, lBars)

      Dim fErr() As Single = New Single(lBars) {}
      For i As Integer = 0 To lBars - 1
         Dim dThisVal = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, lBars, i + 1))
         ' Positive residual means the data lies inside the line, away from the break side.
         fErr(i) = mfDirSign * (dThisVal - atmp(i))
      Next

      ' Drops the largest inside residuals by zeroing both the value and its residual so it is not
      ' picked twice.
      For j As Integer = 1 To malOutLiers(lBars)
         Dim fLargest As Single = -99999
         lVorstenArr = 0

         For i As Integer = 0 To lBars - 1
            If fLargest < fErr(i) Then
               fLargest = fErr(i)
               lVorstenArr = i
            End If
         Next

         ' A largest residual on the first bar rejects the anchor.
         If lVorstenArr = 0 Then Exit Function

         atmp(lVorstenArr) = 0
         fErr(lVorstenArr) = 0

      Next
      moTrendFor.ForwardFit(lBars, 0, atmp)

      ' Removing outliers must not lower R-squared from the first fit.
      If moTrendFor.CoefR2(CTrendLine.enuPolyOrder.enuQUAD, lBars) < fR2init Then Exit Function
      fR2init = moTrendFor.CoefR2(CTrendLine.enuPolyOrder.enuQUAD, lBars)

      ' A slope near zero at either end rejects the line.
      If (Math.Abs(moTrendFor.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, 1)) < 0.0001) Or (Math.Abs(moTrendFor.Slope(CTrendLine.enuPolyOrder.enuQUAD, lBars, lBars)) < 0.0001) Then Exit Function

      For i As Integer = 0 To lBars - 1
         Dim d = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, lBars, i + 1))
         Dim dd = mfDirSign * (d - afClose(lLeft + i))
         If dd < 0 Then
            If afClose(lLeft + i) <> 0 Then
               If dd / afClose(lLeft + i) < -0.002 Then Exit Function
            End If
         End If
      Next

      Return True
   End Function

   Private Sub MakeFitPretty(ByVal lBars As Integer, _
                             ByVal lPoint As Integer, _
                             ByRef afData() As Single)
      ' Reads moTrendFor as fitted by the caller, so it must be called right after that
      ' ForwardFit.
      Dim atmp() As Single = New Single(lBars) {}
      For i As Integer = 0 To lBars - 1
         atmp(i) = afData(lPoint + i)
      Next

      Dim fErr() As Single = New Single(lBars) {}
      For i As Integer = 0 To lBars - 1
         Dim dThisVal = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, lBars, i + 1))
         fErr(i) = mfDirSign * (dThisVal - atmp(i))
      Next

      Dim lVorstenArr = 0
      Dim fLargest As Single
      For j As Integer = 1 To malOutLiers(lBars)
         fLargest = -99999
         ' Only interior bars are searched, so both anchors are never zeroed.
         For i As Integer = 1 To lBars - 2
            If fLargest < fErr(i) Then
               fLargest = fErr(i)
               lVorstenArr = i
            End If
         Next
         atmp(lVorstenArr) = 0
         fErr(lVorstenArr) = 0

      Next

      ' This cleaned fit starts at index 0 of atmp and is the one PlotTrendLine draws.
      moTrendFor.ForwardFit(lBars, 0, atmp)
   End Sub

   Private Sub PlotAllData(ByVal oPlot As ZenveLor.IOTSystemPlot, _
                           ByVal lNumRec As Integer, _
                           ByVal fPrice As Single, _
                           ByVal nDownColor As Integer, _
                           ByVal nDownWidth As Short, _
                           ByVal nDownStyle As ZenveLor.enuLineStyle, _
                           ByVal nUpColor As Integer, _
                           ByVal nUpWidth As Short, _
                           ByVal nUpStyle As ZenveLor.enuLineStyle)
      If oPlot Is Nothing Then
         Exit Sub
      End If

      ' Lines with a signal are always drawn; rejected ones only as SetAnnotate allows.
      If mlBreakPoint <> 0 Then
         PlotTrendLine(oPlot, lNumRec, nDownColor, nDownWidth, nDownStyle, _
                       nUpColor, nUpWidth, nUpStyle)
      Else
         If mbShowLine Then
            PlotTrendLine(oPlot, lNumRec, nDownColor, nDownWidth, nDownStyle, _
                          nUpColor, nUpWidth, nUpStyle)
         End If

         If mbAnnotate Then
            PlotExplanation(oPlot, fPrice)
         End If
      End If

   End Sub

   Private Sub PlotTrendLine(ByVal oPlot As ZenveLor.IOTSystemPlot, _
                             ByVal lNumRec As Integer, _
                             ByVal nDownColor As Integer, _
                             ByVal nDownWidth As Short, _
                             ByVal nDownStyle As ZenveLor.enuLineStyle, _
                             ByVal nUpColor As Integer, _
                             ByVal nUpWidth As Short, _
                             ByVal nUpStyle As ZenveLor.enuLineStyle)
      Dim l As Integer
      Dim afPlot() As Single
      Dim nWidth As Short
      Dim nStyle As ZenveLor.enuLineStyle
      Dim nColor As Integer

      ' Sized to the full data, but only mlIndexLeft..mlIndexRite are filled; fit positions run
      ' from 1.
      ReDim afPlot(lNumRec)

      For l = mlIndexLeft To mlIndexRite
         afPlot(l) = CSng(moTrendFor.Value(CTrendLine.enuPolyOrder.enuQUAD, _
                                           mlFitLength, _
                                           l - mlIndexLeft + 1))
      Next

      ' Low-side lines (mfDirSign -1) use the down settings.
      If mfDirSign < 0 Then
         nStyle = nDownStyle
         nWidth = nDownWidth
         nColor = nDownColor
      Else
         nStyle = nUpStyle
         nWidth = nUpWidth
         nColor = nUpColor
      End If
      oPlot.PlotPriceIndicator(mlIndexLeft, mlIndexRite, afPlot, nColor, nStyle, nWidth)

   End Sub

   Private Sub PlotExplanation(ByVal oPlot As ZenveLor.IOTSystemPlot, ByVal fPrice As Single)
      ' Empty text is not plotted.
      If msExplanation <> "" Then
         oPlot.PlotPriceText(mlIndexRite, fPrice, msExplanation)
      End If
   End Sub

End Class
