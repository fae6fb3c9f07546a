''' <summary>
''' Divides each minute bar's volume by the usual share of its day's average volume that its time
''' slot carries. Plot and GetEntryFilterData set the bars per day to 390 divided by the
''' compression, give up on other periodicities, and call SeasonalAdj. SeasonalAdj relies on
''' bIsFullBar to mark full days. It averages each slot's volume-to-day-average ratio over the first
''' n full days. For each later full day, it divides by the current factors before rolling that day
''' in and dropping the oldest.
''' </summary>
Public Class CRTAdjustedVolume : Inherits ZenveLor.CIndicatorBase

  Public Sub New()
    MyBase.New()
    InitializeDescription("Adjusted Volume", "RTAV", "Intraday volume divided by the share of the day's volume that its time slot had over the last n full days.")
    InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypeVolumeBased)
    ' The single period parameter is the number of full days that feed the seasonal factors;
    ' ValidParameters rejects values under 2.
    InitializeParameters(0, "Periods", ZenveLor.enuParamType.enuParamTypePeriod, 10)
    InitializeDisplaySettings(1, New String() {"Adjusted Volume"})
  End Sub

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      If mafParamValue(0) >= 2 Then
        Return True
      Else
        sErrorDescription = "Periods cannot be less than two."
        Return False
      End If

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
    Dim sNativeStack As String = String.Empty
    Try
      Dim afAdjustedVol() As Single
      Dim nLag As Integer

      ReDim afAdjustedVol(oDP.ArrDate().Length - 1)

      Select Case oDP.Periodicity
        Case ZenveLor.enuPeriodicity.enuPeriodMinutes
          ' The / operator yields a Double that is rounded on assignment to Integer: 5-minute bars
          ' give 78, and 7-minute bars give 55.71, stored as 56.
          nLag = 390 / oDP.Compression
        Case Else
          Exit Sub
      End Select

      ' On failure nothing is drawn; bars the adjustment never writes, such as those of the first
      ' n full days, plot as 0 from the ReDim.
      If SeasonalAdj(oDP.ArrVolume, oDP.ArrDate, mafParamValue(0), nLag, afAdjustedVol) = False Then Exit Sub

      oPlot.PlotFullHistogram(0, oDP.ArrDate().Length - 1, 1.0, afAdjustedVol, manLineColor(0), ZenveLor.enuLineStyle.enuLineStyleSolid, 1, afAdjustedVol, afAdjustedVol)

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub
  Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      ' this indicator is used within a general entry condition
      Dim nLag As Integer

      Select Case oDP.Periodicity
        Case ZenveLor.enuPeriodicity.enuPeriodMinutes
          nLag = 390 / oDP.Compression
        Case Else
          Return False
      End Select

      ReDim afLongIndicator(oDP.ArrDate().Length - 1)

      If SeasonalAdj(oDP.ArrVolume, oDP.ArrDate, mafParamValue(0), nLag, afLongIndicator) = False Then
        Return False
      End If

      'Update the passed shortIndicator parameter array
      afShortIndicator = afLongIndicator

      'The calling function (e.g. backtesting engine) expects only a return value of True (indicating legit long and short adjusted vol arrays)
      Return True

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  ''' <summary>
  ''' Fills afSeason with volume divided by the slot factor, returning False when bIsFullBar fails
  ''' or fewer than nPeriods full days exist. afSeasonFactor(s) is kept as the mean, over the days
  ''' whose first bars are listed in anBar, of bar s's volume divided by its day's average volume. A
  ''' day with zero total volume gives fAvg = 0 and NaN ratios under Single arithmetic.
  ''' </summary>
  Public Function SeasonalAdj(ByVal afData() As Single, ByVal adDate() As Date, ByVal nPeriods As Integer, ByVal nLag As Integer, ByRef afSeason() As Single) As Boolean

    Dim sNativeStack As String = String.Empty
    Try
      Dim abFullBar() As Boolean
      Dim afAdjSeries() As Single
      Dim afSeasonFactor() As Single
      Dim afTempArray() As Single
      Dim anBar() As Integer
      Dim fAvg As Single
      Dim i As Integer
      Dim j As Integer = 0
      Dim k As Integer = 0

      ReDim abFullBar(afData.Length - 1)
      ReDim afAdjSeries(afData.Length - 1)
      ReDim afSeasonFactor(nLag - 1)
      ReDim afTempArray(afData.Length - 1)
      ReDim anBar(nPeriods - 1)

      If bIsFullBar(adDate, nLag, abFullBar) = False Then Return False

      'build the initial Sesonal factor table
      Do While j < nPeriods
        ' Running out of data before nPeriods full days are found ends the whole adjustment with
        ' False.
        If k >= afData.Length - 1 Then Return False
        If abFullBar(k) = True Then
          fAvg = 0
          anBar(j) = k
          ' Example with nLag 3 and nPeriods 2: days of 100, 200, 300 (average 200) and 300, 300,
          ' 300 (average 300) give ratios 0.5, 1, 1.5 and 1, 1, 1, so the factors become 0.75, 1,
          ' 1.25.
          For i = k To k + nLag - 1
            fAvg += afData(i) / nLag
          Next
          For i = k To k + nLag - 1
            afTempArray(i) = fAvg
            afAdjSeries(i) = afData(i) / fAvg
            afSeasonFactor(i - k) = afSeasonFactor(i - k) + afAdjSeries(i) / nPeriods
          Next
          k = k + nLag
          j = j + 1
        Else
          k = k + 1
        End If
      Loop

      Do While k < afData.Length - 1
        If abFullBar(k) = True Then
          fAvg = 0
          For i = k To k + nLag - 1
            ' Each later full day is divided by factors built only from earlier days: a day of
            ' 150, 400, 500 gives 200, 400, 400 under those factors.
            afSeason(i) = afData(i) / afSeasonFactor(i - k)
            fAvg += afData(i) / nLag
          Next
          For i = k To k + nLag - 1
            afTempArray(i) = fAvg
            afAdjSeries(i) = afData(i) / fAvg
            ' Adding the new ratio and removing the oldest day's ratio, each over nPeriods, keeps
            ' a rolling mean: slot 0 becomes 0.75 + (0.4286 - 0.5) / 2 = 0.7143, the mean of 1 and
            ' 0.4286.
            afSeasonFactor(i - k) = afSeasonFactor(i - k) + (afAdjSeries(i) - afAdjSeries(anBar(0) + i - k)) / nPeriods
          Next
          For i = 1 To nPeriods - 1
            anBar(i - 1) = anBar(i)
          Next
          anBar(nPeriods - 1) = k
          k = k + nLag
          j = j + 1
        Else
          i = k
          ' Bars outside full days are still adjusted, using the slot given by their distance from
          ' the start of this run of non-full bars.
          Do While i < adDate.Length - 1 AndAlso abFullBar(i) = False
            afSeason(i) = afData(i) / afSeasonFactor((i - k) Mod nLag)
            i = i + 1
          Loop
          k = i
        End If
      Loop

      Return True

    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function
  ''' <summary>
  ''' Marks abFullBar True for blocks of nLag bars whose first bar's short-format clock time matches
  ''' the bar nLag positions later, and skips the rest of any day where it does not. Returns False
  ''' only when every bar has the same date. The first day is never marked, nor is a block whose
  ''' look-ahead bar would fall past the last bar, so the final day stays False.
  ''' </summary>
  Private Function bIsFullBar(ByVal adDate() As Date, ByVal nLag As Integer, ByRef abFullBar() As Boolean) As Boolean
    Dim nCurr As Integer
    Dim j As Integer
    Dim nTotalBars As Integer

    nTotalBars = adDate.Length - 1
    bIsFullBar = False

    'check for Daily data (hence no need for adjustment) or the first partial day
    Do While (adDate(nCurr).ToShortDateString = adDate(nCurr + 1).ToShortDateString)
      abFullBar(nCurr) = False
      nCurr = nCurr + 1
      If nCurr = nTotalBars Then Exit Function
    Loop
    ' Steps past the first day's last bar, so the scan starts on the second date's first bar.
    nCurr = nCurr + 1

    Do While nCurr + nLag < nTotalBars
      ' A mismatch means this day does not hold nLag bars, so the scan jumps to the next date's
      ' first bar.
      If adDate(nCurr).ToShortTimeString <> adDate(nCurr + nLag).ToShortTimeString Then
        Do While ((nCurr < nTotalBars) AndAlso (adDate(nCurr).ToShortDateString = adDate(nCurr + 1).ToShortDateString))
          nCurr = nCurr + 1
          abFullBar(nCurr) = False
        Loop
        nCurr = nCurr + 1
      Else
        For j = nCurr To nCurr + nLag - 1
          abFullBar(j) = True
        Next
        nCurr = nCurr + nLag
      End If
    Loop

    bIsFullBar = True

  End Function
End Class
