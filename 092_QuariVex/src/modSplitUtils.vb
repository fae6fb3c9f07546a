Imports ZenveLor
Imports VelnoMex

Friend Module modSplitUtils

  ''' <summary>
  ''' This is a fraction, not a percent. 0.2 means an open at least 20% away from the expected value
  ''' counts as already adjusted.
  ''' </summary>
  Public Const MAX_SPLIT_CHANGE_PCT As Single = 0.2  '20%

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Given the entire array of history bars and the date of a split/dividend, this
  ''' function determines whether the split/dividend has already been applied to the
  ''' data, by comparing the open of the split bar with the prior close.
  ''' </summary>
  ''' <param name="atBars">
  ''' The array of history bars.
  ''' </param>
  ''' <param name="dSplitDate">
  ''' The date of the split/dividend.
  ''' </param>
  ''' <returns>
  ''' <ul>
  '''   <li>0 if the split date lies beyond the data or no prior bar exists.</li>
  '''   <li>Otherwise the result of comparing the split bar with the prior bar.</li>
  ''' </ul>
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function IsSplitApplied(ByVal atBars() As TypeBar, ByVal dSplitDate As Date, _
                                 ByVal bDividend As Boolean, ByVal fRatio As Single) As Integer
    ' Compares the open of the bar on the split date with the prior bar's close, using
    ' MAX_SPLIT_CHANGE_PCT. Returns 1 when the split is already applied, -1 when it is not, and 0
    ' when it cannot tell.
    Dim nSplitRec As Integer

    If atBars Is Nothing Then Return 0
    ' A split dated after the last bar has nothing to compare against, so this reports "cannot
    ' tell" rather than "not applied".
    If dSplitDate > atBars(atBars.Length - 1).dDate Then
      Return 0
    End If
    nSplitRec = FindBar(atBars, atBars.Length, dSplitDate, False)
    ' Index 0 has no prior close to compare with. Negative indexes also end here.
    If nSplitRec <= 0 Then Return 0
    Return IsSplitApplied(atBars(nSplitRec).tQuote.fOpen, atBars(nSplitRec - 1).tQuote.fClose, _
                          bDividend, fRatio, MAX_SPLIT_CHANGE_PCT)

  End Function  'IsSplitApplied

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Given the arrays of history data and the date of a split/dividend, this
  ''' function determines whether the split/dividend has already been applied to the
  ''' data, by comparing the open of the split bar with the prior close.
  ''' </summary>
  ''' <param name="adDate">
  ''' The array of datetime values for each bar of data.
  ''' </param>
  ''' <param name="afOpen">
  ''' The array of Open values in the data.
  ''' </param>
  ''' <param name="afClose">
  ''' The array of Close values in the data.
  ''' </param>
  ''' <param name="dSplitDate">
  ''' The date of the split/dividend.
  ''' </param>
  ''' <param name="bDividends">
  ''' If True, the data represents a dividend (additive adjustment). Otherwise,
  ''' it represents a split (multiplicative adjustment).
  ''' </param>
  ''' <param name="fRatio">
  ''' The amount of the split/dividend adjustment.
  ''' </param>
  ''' <returns>
  ''' <ul>
  '''   <li>0 if the split date lies beyond the data or no prior bar exists.</li>
  '''   <li>Otherwise the result of comparing the split bar with the prior bar.</li>
  ''' </ul>
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function IsSplitApplied(ByVal adDate() As Date, ByVal afOpen() As Single, ByVal afClose() As Single, _
                                 ByVal dSplitDate As Date, ByVal bDividends As Boolean, ByVal fRatio As Single, _
                                 ByVal fErrorMargin As Single) As Integer
    ' Same as the bar overload, except the caller chooses the error margin. The three arrays must
    ' be index-aligned.
    Dim nSplitRec As Integer

    If adDate Is Nothing Then Return 0
    If dSplitDate > adDate(adDate.Length - 1) Then
      Return 0
    End If
    nSplitRec = FindBar(adDate, adDate.Length, dSplitDate, False)
    If nSplitRec <= 0 Then Return 0
    Return IsSplitApplied(afOpen(nSplitRec), afClose(nSplitRec - 1), bDividends, fRatio, fErrorMargin)

  End Function  'IsSplitApplied

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Given the current and previous quotes, this function determines whether a
  ''' split/dividend has already been applied to the data.
  ''' </summary>
  ''' <param name="tCurQuote">
  ''' A quote structure representing the current bar.
  ''' </param>
  ''' <param name="tPrevQuote">
  ''' A quote structure representing the previous bar.
  ''' </param>
  ''' <param name="bDividend">
  ''' True if the history data is being adjusted for a dividend.
  ''' </param>
  ''' <param name="fRatio">
  ''' The amount of the dividend (if adjusting for a dividend).
  ''' </param>
  ''' <param name="fErrorMargin">
  ''' The percentage change from the true value that is considered computational error.
  ''' </param>
  ''' <returns>
  ''' Boolean that is True if the split/dividend has already been applied.
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function IsSplitApplied(ByVal tCurQuote As TypeQuote, ByVal tPrevQuote As TypeQuote, _
                                 ByVal bDividend As Boolean, ByVal fRatio As Single, _
                                 ByVal fErrorMargin As Single) As Boolean

    ' Only the sign matters here; any positive result means applied.
    Return (IsSplitApplied(tCurQuote.fOpen, tPrevQuote.fClose, bDividend, fRatio, fErrorMargin) > 0)

  End Function  'IsSplitApplied

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Given a specific current open and previous close and an error margin,
  ''' this function determines whether a huge gap between the open and prior close
  ''' exists, indicating that a split/dividend has already been applied to the data.
  ''' </summary>
  ''' <param name="fCurOpen">
  ''' The open value from the bar being examined.
  ''' </param>
  ''' <param name="fPrevClose">
  ''' The close value from the previous bar.
  ''' </param>
  ''' <param name="bDividend">
  ''' True if the history data is being adjusted for a dividend.
  ''' </param>
  ''' <param name="fRatio">
  ''' The amount of the dividend (if adjusting for a dividend).
  ''' </param>
  ''' <param name="fMaxChangePct">
  ''' The percentage change from the true value that is considered computational error.
  ''' </param>
  ''' <returns>
  ''' <ul>
  '''   <li><b>-1</b> indicates that the split event is not applied.</li>
  '''   <li><b>1</b> indicates that the split is already applied.</li>
  ''' </ul>
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function IsSplitApplied(ByVal fCurOpen As Single, ByVal fPrevClose As Single, _
                                 ByVal bDividend As Boolean, ByVal fRatio As Single, _
                                 ByVal fMaxChangePct As Single) As Integer
    Dim fTrueValue As Single
    Dim fPctDiff As Single

    ' A dividend is never detected as applied, so the AdjustForSplit overloads never skip one.
    If bDividend Then Return -1

    ' Example: a prior close of 50 after a 0.5 split gives an expected open of 25. An actual open
    ' of 50 is a -50% gap, beyond 20%, so the split counts as applied. With unadjusted data, a
    ' close of 100 gives 50 against an open of 50, a 0% gap, so it is not applied.
    fTrueValue = fPrevClose * fRatio
    ' A zero open makes the quotient infinite or NaN. Neither passes the test below, so the result
    ' is 1.
    fPctDiff = (fTrueValue - fCurOpen) / fCurOpen
    If Math.Abs(fPctDiff) < fMaxChangePct Then Return -1
    Return 1

  End Function  'IsSplitApplied

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Adjusts the data to reflect a specific spit/dividend. The data must begin
  ''' at the start of the split.
  ''' </summary>
  ''' <param name="atBarData">
  ''' The array of bar data to adjust.
  ''' </param>
  ''' <param name="dSplitDate">
  ''' The date of the split.
  ''' </param>
  ''' <param name="fSplitRatio">
  ''' The amount of the split/dividend.
  ''' </param>
  ''' <param name="bDividends">
  ''' Boolean that is True if the dividend defines a dividend. (Dividends are applied
  ''' to the data differently than stock splits.)
  ''' </param>
  ''' <param name="bReverse">
  ''' Boolean that is True if the sense of the split should be reversed. This is used
  ''' to handle reverse splits.
  ''' </param>
  ''' <param name="nType">
  ''' The symbol type.
  ''' </param>
  ''' <returns>
  ''' <ul>
  '''   <li><b>-1</b> if the data was adjusted.</li>
  '''   <li><b>0</b> if no adjustment was applied, because there was no data or
  '''       no ratio.</li>
  '''   <li><b>1</b> if no adjustment was applied, because the split was already
  '''       applied.</li>
  ''' </ul>
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function AdjustForSplit(ByRef atBarData() As TypeBar, ByVal nStartRec As Integer, _
                                 ByVal nNumRec As Integer, ByVal dSplitDate As Date, _
                                 ByVal fSplitRatio As Single, ByVal bDividends As Boolean, _
                                 ByVal bReverse As Boolean, ByVal nType As enuSymbolType) As Integer
    ' Adjusts atBarData in place, but only the bars dated before dSplitDate within [nStartRec,
    ' nStartRec + nNumRec). Bars must be in ascending date order, because the loop stops at the
    ' first bar on or after the split date.
    Dim atSubArray() As TypeBar

    If atBarData Is Nothing OrElse atBarData.Length = 0 Then Return 0
    If fSplitRatio = 0 Then Return 0

    ' Reversing turns a split ratio into its inverse (2 becomes 0.5) and a dividend amount into
    ' its negative. The applied-check below also uses the reversed value.
    If bReverse Then
      If bDividends Then
        fSplitRatio = -fSplitRatio
      Else
        fSplitRatio = 1.0 / fSplitRatio
      End If
    End If

    ' Only the whole-array case shares the caller's array. A segment is copied so the
    ' applied-check sees just the requested range, while the adjustments below still write to
    ' atBarData.
    If nStartRec = 0 And nNumRec = atBarData.Length Then
      'Working with the entire array
      atSubArray = atBarData
    Else
      'Working with a segment of the array
      ReDim atSubArray(Math.Min(nNumRec, atBarData.Length - nStartRec) - 1)
      Array.Copy(atBarData, nStartRec, atSubArray, 0, atSubArray.Length)
    End If

    ' A positive result means the gap at the split date already matches adjusted prices, so
    ' adjusting again would double the change.
    If IsSplitApplied(atSubArray, dSplitDate, bDividends, fSplitRatio) > 0 Then
      'Looks like you have already applied this split to the data!
      Return 1
    End If

    For i As Integer = nStartRec To nStartRec + nNumRec - 1
      ' Stops a range that runs past the end of the array.
      If i >= atBarData.Length Then Exit For
      If atBarData(i).dDate >= dSplitDate Then Exit For
      If bDividends Then
        atBarData(i).tQuote.fOpen -= fSplitRatio
        atBarData(i).tQuote.fHigh -= fSplitRatio
        atBarData(i).tQuote.fLow -= fSplitRatio
        atBarData(i).tQuote.fClose -= fSplitRatio
      Else
        atBarData(i).tQuote.fOpen *= fSplitRatio
        atBarData(i).tQuote.fHigh *= fSplitRatio
        atBarData(i).tQuote.fLow *= fSplitRatio
        atBarData(i).tQuote.fClose *= fSplitRatio
        ' Example: a ratio of 0.5 halves each price and doubles the volume, so price times volume
        ' stays the same. Futures volume is left as it is.
        If nType <> enuSymbolType.enuSymbolTypeFuture Then atBarData(i).tQuote.fVolume /= fSplitRatio
      End If
    Next i
    ' Returns -1 even when no bar precedes the split date and nothing changed.
    Return -1

  End Function  'AdjustForSplit

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Adjusts the data to reflect a specific spit/dividend. The data must begin
  ''' at the start of the split.
  ''' </summary>
  ''' <param name="adDate">
  ''' Array of datetime values defining the bars.
  ''' </param>
  ''' <param name="afOpen">
  ''' The array of opening prices to adjust.
  ''' </param>
  ''' <param name="afHigh">
  ''' The array of high prices to adjust.
  ''' </param>
  ''' <param name="afLow">
  ''' The array of low prices to adjust.
  ''' </param>
  ''' <param name="afClose">
  ''' The array of close prices to adjust.
  ''' </param>
  ''' <param name="afVolume">
  ''' The array of volume values to adjust.
  ''' </param>
  ''' <param name="nNumRec">
  ''' The number of records to adjust.
  ''' </param>
  ''' <param name="dSplitDate">
  ''' The date of the split.
  ''' </param>
  ''' <param name="fSplitRatio">
  ''' The amount of the split/dividend.
  ''' </param>
  ''' <param name="bDividends">
  ''' Boolean that is True if the dividend defines a dividend. (Dividends are applied
  ''' to the data differently than stock splits.)
  ''' </param>
  ''' <param name="bReverse">
  ''' Boolean that is True if the sense of the split should be reversed. This is used
  ''' to handle reverse splits.
  ''' </param>
  ''' <returns>
  ''' <ul>
  '''   <li><b>-1</b> if the data was adjusted.</li>
  '''   <li><b>0</b> if no adjustment was applied, because there was no data or
  '''       no ratio.</li>
  '''   <li><b>1</b> if no adjustment was applied, because the split was already
  '''       applied.</li>
  ''' </ul>
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function AdjustForSplit(ByRef adDate() As Date, ByRef afOpen() As Single, _
                                 ByRef afHigh() As Single, ByRef afLow() As Single, _
                                 ByVal afClose() As Single, ByRef afVolume() As Single, _
                                 ByVal nNumRec As Integer, ByVal dSplitDate As Date, _
                                 ByVal fSplitRatio As Single, ByVal bDividends As Boolean, _
                                 ByVal bReverse As Boolean) As Integer
    ' Adjusts bars from index 0 until nNumRec or the first bar on or after dSplitDate. Dates must
    ' ascend, and all six arrays must be aligned and hold at least nNumRec entries.
    Dim i As Integer

    If nNumRec = 0 Then Return 0
    If fSplitRatio = 0 Then Return 0

    If bReverse Then
      If bDividends Then
        fSplitRatio = -fSplitRatio
      Else
        fSplitRatio = 1.0 / fSplitRatio
      End If
    End If

    If IsSplitApplied(adDate, afOpen, afClose, dSplitDate, bDividends, fSplitRatio, MAX_SPLIT_CHANGE_PCT) > 0 Then
      'Looks like you have already applied this split to the data!
      Return 1
    End If

    ' i starts at 0 because a declared Integer defaults to zero.
    While i < nNumRec AndAlso adDate(i) < dSplitDate
      If bDividends Then
        ' A dividend shifts every price by the same amount and leaves volume unchanged.
        afOpen(i) -= fSplitRatio
        afHigh(i) -= fSplitRatio
        afLow(i) -= fSplitRatio
        afClose(i) -= fSplitRatio
      Else
        afOpen(i) *= fSplitRatio
        afHigh(i) *= fSplitRatio
        afLow(i) *= fSplitRatio
        afClose(i) *= fSplitRatio
        ' This overload has no symbol type, so volume is divided for every symbol.
        afVolume(i) /= fSplitRatio
      End If
      i += 1
    End While

    Return -1

  End Function  'AdjustForSplit

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Adjusts the data to reflect a specific spit/dividend.
  ''' </summary>
  ''' <param name="tQuote">
  ''' The quote to adjust.
  ''' </param>
  ''' <param name="fSplitRatio">
  ''' The amount of the split/dividend.
  ''' </param>
  ''' <param name="bDividends">
  ''' Boolean that is True if the dividend defines a dividend. (Dividends are applied
  ''' to the data differently than stock splits.)
  ''' </param>
  ''' <param name="bReverse">
  ''' Boolean that is True if the sense of the split should be reversed. This is used
  ''' to handle reverse splits.
  ''' </param>
  ''' --------------------------------------------------------------------------------
  Public Sub AdjustForSplit(ByRef tQuote As TypeQuote, ByVal fSplitRatio As Single, _
                            ByVal bDividends As Boolean, ByVal bReverse As Boolean)

    ' Applies the change unconditionally, with no already-applied check, so calling it twice
    ' applies it twice. A zero ratio leaves the quote untouched.
    If fSplitRatio = 0 Then Exit Sub

    If bReverse Then
      If bDividends Then
        fSplitRatio = -fSplitRatio
      Else
        fSplitRatio = 1.0 / fSplitRatio
      End If
    End If

    If bDividends Then
      tQuote.fOpen -= fSplitRatio
      tQuote.fHigh -= fSplitRatio
      tQuote.fLow -= fSplitRatio
      tQuote.fClose -= fSplitRatio
    Else
      tQuote.fOpen *= fSplitRatio
      tQuote.fHigh *= fSplitRatio
      tQuote.fLow *= fSplitRatio
      tQuote.fClose *= fSplitRatio
      tQuote.fVolume /= fSplitRatio
    End If

  End Sub  'AdjustForSplit

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Scan the provided data to see if there are any splits or dividends that have
  ''' not been applied to the data.
  ''' </summary>
  ''' <param name="atBarData">
  ''' The array of data to be tested for splits/dividends.
  ''' </param>
  ''' <param name="bDividend">
  ''' True if the history data defines a dividend. False implies a split.
  ''' </param>
  ''' <param name="dSplit"> <i>(Output)</i> </param>
  ''' <param name="nSplitRec"> <i>(Output)</i> </param>
  ''' <param name="fSplitRatio"> <i>(Output)</i> </param>
  ''' <param name="fErrorMargin"> The percentage change from the true value that is 
  '''   considered computational error.</param>
  ''' <returns>
  ''' Returns true if a split/dividend has been found. False otherwise.
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function ScanForSplit(ByVal atBarData() As TypeBar, ByVal bDividend As Boolean, _
                               ByRef dSplit As Date, ByRef nSplitRec As Integer, _
                               ByRef fSplitRatio As Single, ByVal fErrorMargin As Single) As Boolean

    ' Scans backward from the newest pair of bars and reports only the most recent gap. Fewer than
    ' two bars gives False.
    Dim i As Integer
    Dim bHasProblem As Boolean

    If atBarData Is Nothing OrElse atBarData.Length = 0 Then Return False

    For i = atBarData.Length - 1 To 1 Step -1
      ' Bars with a zero close are skipped.
      If atBarData(i).tQuote.fClose <> 0.0F AndAlso atBarData(i - 1).tQuote.fClose <> 0.0F Then
        ' A ratio of 1.0 reduces each test to the plain change from bar i-1 to bar i. All four
        ' prices must move by at least fErrorMargin; 100 to 50, for example, is a 50% drop. With
        ' bDividend True every test returns -1, so no dividend is ever found.
        bHasProblem = (IsSplitApplied(atBarData(i - 1).tQuote.fOpen, atBarData(i).tQuote.fOpen, bDividend, 1.0, fErrorMargin) > 0) AndAlso _
                      (IsSplitApplied(atBarData(i - 1).tQuote.fHigh, atBarData(i).tQuote.fHigh, bDividend, 1.0, fErrorMargin) > 0) AndAlso _
                      (IsSplitApplied(atBarData(i - 1).tQuote.fLow, atBarData(i).tQuote.fLow, bDividend, 1.0, fErrorMargin) > 0) AndAlso _
                      (IsSplitApplied(atBarData(i - 1).tQuote.fClose, atBarData(i).tQuote.fClose, bDividend, 1.0, fErrorMargin) > 0)
        If bHasProblem Then
          dSplit = atBarData(i).dDate
          nSplitRec = i
          ' The ratio is new close over old close, rounded to 4 places: closes of 100 then 50 give
          ' 0.5.
          fSplitRatio = CSng(Math.Round(atBarData(i).tQuote.fClose / atBarData(i - 1).tQuote.fClose, 4))

          Return True
        End If
      End If
    Next i

    Return False

  End Function  'ScanForSplit

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Scan the provided data to see if there is an abnormally wide change between
  ''' adjacent bars.
  ''' </summary>
  ''' <param name="tQuote1"> The first quote to compare. </param>
  ''' <param name="tQuote2"> The second quote to compare. </param>
  ''' <param name="fMaxChange">
  ''' The maximum amount of change (in %) that two bars can differ before considered 
  ''' problematic.
  ''' </param>
  ''' <returns> Returns true if the two quotes differ by more than fMaxChange.
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function ScanForPercentChange(ByVal tQuote1 As TypeQuote, ByVal tQuote2 As TypeQuote, _
                                       ByVal fMaxChange As Single) As Boolean
    Dim fActualChange As Single

    ' Returns True as soon as any of open, high, low or close exceeds fMaxChange. fActualChange
    ' then holds the last value tested.
    If Not IsBigPercentChange(tQuote1.fOpen, tQuote2.fOpen, fMaxChange, fActualChange) AndAlso _
       Not IsBigPercentChange(tQuote1.fHigh, tQuote2.fHigh, fMaxChange, fActualChange) AndAlso _
       Not IsBigPercentChange(tQuote1.fLow, tQuote2.fLow, fMaxChange, fActualChange) AndAlso _
       Not IsBigPercentChange(tQuote1.fClose, tQuote2.fClose, fMaxChange, fActualChange) Then Return False

    Return True

  End Function  'ScanForPercentChange

  ''' <summary>
  ''' Measures change relative to fValue1: 50 to 65 gives 0.3, which is above a 0.2 limit.
  ''' fActualChange receives that fraction.
  ''' </summary>
  Public Function IsBigPercentChange(ByVal fValue1 As Single, ByVal fValue2 As Single, _
                                     ByVal fMaxChange As Single, _
                                     ByRef fActualChange As Single) As Boolean
    ' A zero base has no relative change. fActualChange gets a large sentinel, and only a move
    ' away from zero counts as big.
    If fValue1 = 0 Then
      fActualChange = 1000000
      Return (fValue2 <> 0)
    End If
    fActualChange = Math.Abs((fValue2 - fValue1) / fValue1)
    Return (fActualChange > fMaxChange)

  End Function  'IsBigPercentChange

  ''' <summary>
  ''' Maps each listed split text to the multiplier applied to older prices, such as "2:1" to 0.5.
  ''' Other numeric text is converted using the current culture. Anything else returns 0, which
  ''' AdjustForSplit treats as no adjustment.
  ''' </summary>
  Public Function ParseRatio(ByVal sRatio As String) As Single
    Dim sTmp As String = Trim(sRatio)

    If sTmp = "2:1" Then          'Declining
      Return 0.5
    ElseIf sTmp = "3:1" Then    'Declining
      Return CSng(1.0 / 3.0)
    ElseIf sTmp = "3:2" Then    'Declining
      Return CSng(2.0 / 3.0)
    ElseIf sTmp = "5:4" Then    'Declining
      Return 0.8
    ElseIf sTmp = "4:1" Then    'Declining
      Return 0.25
    ElseIf sTmp = "5:3" Then    'Declining
      Return 0.6
    ElseIf sTmp = "8:3" Then    'Declining
      Return CSng(3 / 8)
    ElseIf sTmp = "11:10" Then  'Raising
      Return CSng(10 / 11)
    ElseIf IsNumeric(sRatio) Then
      Return CSng(sRatio)
    Else
      Return 0
    End If

  End Function  'ParseRatio

  ''' <summary>
  ''' Checks run top to bottom and their windows overlap, so the first match wins: 0.375 lies within
  ''' 0.1 of 0.333 and returns "3:1". A value matching none, such as 2, comes back as a plain
  ''' number.
  ''' </summary>
  Public Function RatioToString(ByVal fRatio As Single) As String

    If Math.Abs(fRatio - 0.5) < 0.1 Then Return "2:1"           'Declining
    If Math.Abs(fRatio - 0.333) < 0.1 Then Return "3:1"         'Declining
    If Math.Abs(fRatio - 0.666) < 0.1 Then Return "3:2"         'Declining
    If Math.Abs(fRatio - 0.8) < 0.1 Then Return "5:4"           'Declining
    If Math.Abs(fRatio - 0.25) < 0.15 Then Return "4:1"         'Declining
    If Math.Abs(fRatio - 0.6) < 0.15 Then Return "5:3"          'Declining
    If Math.Abs(fRatio - 0.375) < 0.15 Then Return "8:3"        'Declining
    If Math.Abs(fRatio - 0.909) < 0.15 Then Return "11:10"      'Raising
    Return CStr(fRatio)

  End Function  'RatioToString

End Module    'modSplitUtils
