Option Explicit On
Imports ZenveLor
Imports VTProcess110
Imports VTIndi110
Imports VelnoMex
Imports VTVotingEngine110
Imports System.Collections
Imports System.Runtime.InteropServices

<ComClass("92C924DB-D2E9-4258-A59D-D20ECAAD692C", "0075A8FC-2383-42A3-8232-7DF133F4AD2F")>
Partial Public Class CSeasonalityModule
  Implements ISeasonalityModuleBase

  ''' <summary>
  ''' Shared by every instance and by the static indicator functions, which read it through
  ''' StartDate. LoadSettings and SetDateRange overwrite it.
  ''' </summary>
  Private Shared mdStartDate As Date = #1/1/1990#
  ''' <summary>
  ''' Evaluated once when the type is first used, so it holds that moment until LoadSettings or
  ''' SetDateRange replaces it. EndDateAdjusted stretches it to the last minute of its day for
  ''' non-hourly periods.
  ''' </summary>
  Private Shared mdEndDate As Date = Now
  ''' <summary>
  ''' A value of -1 means automatic: Period then picks hour-of-day or monthly from the main
  ''' periodicity. LoadSettings stores -1 when no saved value exists.
  ''' </summary>
  Private Shared mnPeriod As enuSeasonalityPeriodicity
  ''' <summary>
  ''' Window size that is persisted with the settings and defaults to 4 on load.
  ''' indMonthlySeasonality2 takes its own nFloatingSize argument rather than this field.
  ''' </summary>
  Private mnFloatingPeriods As Integer
  ''' <summary>
  ''' Created lazily by ShowUI and set back to Nothing by FormClosed. Analyze does nothing while it
  ''' is Nothing.
  ''' </summary>
  Private moFrm As frmSeasonality
  'Settings
  Private msRefSymbol As String = "$SPX"
  ''' <summary>
  ''' The four colors and the two thresholds below are read and written only through their
  ''' properties and the settings methods.
  ''' </summary>
  Private moColorUpAbove As System.Drawing.Color = Drawing.Color.Green
  Private moColorUp As System.Drawing.Color = Drawing.Color.LightGreen
  Private moColorDown As System.Drawing.Color = Drawing.Color.LightSalmon
  Private moColorDownBelow As System.Drawing.Color = Drawing.Color.Red
  Private mfThresholdAvg As Single = 0.03
  Private mfThresholdDirectional As Single = 0.75
  ''' <summary>
  ''' Decides in Analyze whether the reference series is fetched and subtracted.
  ''' </summary>
  Private mbMarketRelative As Boolean
  ''' <summary>
  ''' When True, ConvertToDataTable adds the normalized, StdDev and z-score rows to the table.
  ''' </summary>
  Private mbShowStats As Boolean
  ''' <summary>
  ''' Kept so that a form created later by ShowUI can be given the same owner window.
  ''' </summary>
  Private mnParentHandle As Integer
  ''' <summary>
  ''' Shared switch for indMonthlySeasonality2. When it is True, that function ignores its date
  ''' arguments, uses the shared module range, and averages across all segments instead of using
  ''' floating windows.
  ''' </summary>
  Private Shared mbInternalCall As Boolean

#Region "Initialize"
  ''' <summary>
  ''' Stores the owner handle and, if the form already exists, makes that window its owner through
  ''' SetWindowLong with GWL_HWNDPARENT. A form created afterwards receives the stored handle in
  ''' ShowUI.
  ''' </summary>
  Public Sub Initialize(ByVal nParentHandle As Integer) Implements ISeasonalityModuleBase.Initialize
    Dim sFuncParams As String = String.Empty

    Try

      mnParentHandle = nParentHandle

      If moFrm IsNot Nothing Then
        'Sets form parent so when we want to focus on to the next form
        Call modDLL.SetWindowLong(moFrm.Handle.ToInt32, modDLL.GWL_HWNDPARENT, nParentHandle)
      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      ' Only exceptions accepted by FilterNativeException reach this handler. sFuncParams carries
      ' the filter's native stack text into the log. The same pattern recurs in every handler in
      ' this class, and only FormClosed passes True as the last argument.
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)

    End Try

  End Sub

#End Region

#Region "Analyze"
  ''' <summary>
  ''' Recomputes the whole table and curve for one symbol and pushes them to the form, in this
  ''' order: optional reference data, the seasonality DP, segments from the effective start through
  ''' EndDateAdjusted, table columns, table rows, and finally the record range the form should show.
  ''' The mouse stays busy for the whole run and is restored in the Finally block, even on an early
  ''' Exit Sub.
  ''' </summary>
  Public Sub Analyze(ByVal sSymbol As String, _
                     ByVal sCountry As String, _
                     ByVal sExchange As String, _
                     ByVal nSymbolType As enuSymbolType, ByVal bReloadData As Boolean) Implements ISeasonalityModuleBase.Analyze
    Dim sFuncParams As String = String.Empty
    ' Outer key is the segment's start date, that is the parent cycle. Middle key is a seasonal
    ' key such as 03_Mar, or Total. Inner key is the parent date for a yield, or a fixed early
    ' date for a stat.
    Dim colData As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))
    Dim dEndDate As Date
    Dim dTradeDate As Date

    Dim nPeriod As enuSeasonalityPeriodicity
    Dim nDPSeasonailtyPrd As IPeriod
    Dim oDPSeasonality As CDP
    Dim oDPRef As CNSDPBase
    Dim oDP As COTDPBase
    Dim oData As CRTData
    Dim oDataRef As CRTData


    Dim lNumRec As Integer
    Dim lStartRec As Integer
    Dim lEndRec As Integer
    Dim oTradePeriod As INSTradePeriodPC

    Dim dtSeasonality As DataTable
    Dim sName As String
    Dim sSubGroup As String
    Try

      colData = New Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))
      ' Without an open form there is nowhere to show results, so no data is loaded.
      If moFrm Is Nothing Then Exit Sub
      goMouse.Busy()
      Try      'Local Resource Usage

        If mbMarketRelative Then

          ' oDPRef stays Nothing when the analysis is not market-relative, which makes
          ' GetSeasonalityDP call Seasonality2 without a reference.
          GetDPRef(msRefSymbol, oDataRef, oDPRef)

        End If
        ' Resolved once, so that an automatic period (-1) gives the same value to every call
        ' below.
        nPeriod = Period
        GetSeasonalityDP(sSymbol, sCountry, sExchange, nSymbolType, sName, sSubGroup, nPeriod, StartDate, EndDateAdjusted, bReloadData, oDPRef, oData, oDP, oDPSeasonality)
        ' dEndDate is reused here as the segment start. When StartDate lies after the first
        ' record, segments start at the next trade date after it; otherwise they start at
        ' StartDate, which BuildSeasonalitySegments clamps to record 0.
        If StartDate > oDP.Date(0) Then
          dEndDate = oDP.TradePeriodPC.NextTradeDate(StartDate)
        Else
          dEndDate = StartDate
        End If
        Call BuildSeasonalitySegments(oDP, oDPRef, nPeriod, dEndDate, EndDateAdjusted, mbMarketRelative, colData)
        ' With no segments there is nothing to display, so the form keeps its previous content
        ' while the Finally block still restores the mouse.
        If colData.Count = 0 Then Exit Sub

        ' Columns must exist before ConvertToDataTable adds rows, because rows are filled both by
        ' column name and by position.
        dtSeasonality = InitSeasonality(nPeriod, colData)


        If oDP IsNot Nothing Then
          ' A single record cannot form a yield, so in that case the table keeps only its columns.
          If oDP.NumRec > 1 Then
            ConvertToDataTable(colData, nPeriod, dtSeasonality, mbShowStats)

          End If

        End If

        'Calculate the start rec.
        oTradePeriod = oDP.TradePeriod(SeasonalityPeriodToFloatingDPPeriod(nPeriod), 1)
        ' Works out the last date to show (dTradeDate) and the parent cycle it belongs to
        ' (dEndDate). When EndDate precedes all data, the requested dates are used as given.
        ' Otherwise the next trade date after the adjusted end is clamped to the last record,
        ' snapped to its parent cycle, stepped back one trade date and snapped again.
        If EndDate < oDP.Date(0) Then
          dTradeDate = EndDate
          dEndDate = StartDate
        Else
          dTradeDate = oDP.TradePeriodPC.NextTradeDate(EndDateAdjusted)
          If dTradeDate > oDP.Date(oDP.NumRec - 1) Then dTradeDate = oDP.Date(oDP.NumRec - 1)

          dTradeDate = oTradePeriod.MakeTradeDate(dTradeDate)
          dTradeDate = oDP.TradePeriodPC.PrevTradeDate(dTradeDate)
          dEndDate = oTradePeriod.MakeTradeDate(dTradeDate)
        End If

        ' A start before the first record is clamped to record 0. A start past the last record
        ' leaves nothing to show.
        lStartRec = oDP.FindRecordByDate(dEndDate)
        If lStartRec < 0 Then
          lStartRec = 0
        ElseIf lStartRec >= oDP.NumRec Then
          Exit Sub
        End If
        ' Counts the records from lStartRec through dTradeDate inclusive; for example, start
        ' record 40 and end record 59 give 20. A negative result is floored at 0.
        lNumRec = oDP.FindRecordByDate(dTradeDate) - lStartRec + 1
        If lNumRec < 0 Then lNumRec = 0

        ' From here dEndDate is the effective start, never earlier than the first record. lEndRec
        ' counts the parent bars from that start to dTradeDate and is passed to the form.
        dEndDate = StartDate
        If dEndDate < oDP.Date(0) Then
          dEndDate = oDP.Date(0)
        End If

        lEndRec = oTradePeriod.NumTradeBarsBetween(dEndDate, dTradeDate)
        ' Only hour-of-day passes its bar period to the form; every other period sends Nothing.
        If nPeriod = enuSeasonalityPeriodicity.enuSeasonalityHourOfDay Then
          nDPSeasonailtyPrd = PeriodicitySeasonalityToDP(nPeriod)
        End If

        moFrm.UpdateInfo(GetParentPeriodString(nPeriod), sSymbol, sCountry, sExchange, nSymbolType, sName, sSubGroup, dtSeasonality, oData, oDPSeasonality, lEndRec, dTradeDate, lNumRec, nDPSeasonailtyPrd)

      Finally
        goMouse.Done()
      End Try

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Sub
#End Region

#Region "Indicators"
  ''' <summary>
  ''' Fills afMonths(1..12) with one statistic per calendar month, computed from the yields between
  ''' dStartDate and dEndDate. Index 0 is unused, and months without that stat stay 0. The array is
  ''' resized before any check, so even a False return (too few records, or neither seasonality
  ''' authorization) leaves callers with 13 elements.
  ''' </summary>
  Public Shared Function indMonthlySeasonality(ByVal oDP As CNSDPBase, _
                                        ByVal nStat As enuSeasonalityStats, _
                                        ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String, ByVal nPeriod As enuSeasonalityPeriodicity, ByRef afMonths() As Single) As Boolean
    Dim sFuncParams As String = String.Empty
    Dim colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
    Dim sKey As String
    Dim lMonth As Integer
    Dim dTemp As Date
    Try

      colData = New Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
      ReDim afMonths(12)

      If oDP Is Nothing Then Return False
      If oDP.NumRec <= 1 Then Return False
      If Not goSecurity.AuthorizedSeasonality AndAlso Not goSecurity.AuthorizedSeasonality2 Then Return False


      ' Future end dates are cut to today, so no key is created for days that cannot have data.
      If dEndDate > Now.Date Then dEndDate = Now.Date

      InitDataStructure(oDP, nPeriod, dStartDate, dEndDate, colData)
      ' Runs with both stats flags True, so directional, normalized, StdDev and z-score entries
      ' are added next to each key's average.
      CalculateYield(oDP, dStartDate, dEndDate, bMarketRelative, sRefSymbol, True, True, nPeriod, colData)

      ' Rebuilds keys with the same MM_MMM pattern as the monthly case of SeasonalityKey; the year
      ' does not matter because only the month number and name appear. With a quarterly period
      ' only the first month of each quarter has a key, so the other months stay 0.
      For lMonth = 1 To 12
        dTemp = New Date(Now.Year, lMonth, 1)
        sKey = Format(dTemp, "MM_MMM")
        ' The stat is read under SeasonalityStatKey(nStat). Averages are stored under the key of
        ' the period cast to enuSeasonalityStats, so nStat must map to that same date for the
        ' average to be read.
        If colData.ContainsKey(sKey) AndAlso colData.Item(sKey).ContainsKey(SeasonalityStatKey((nStat))) Then
          afMonths(lMonth) = colData(sKey)(SeasonalityStatKey((nStat)))
        End If
      Next lMonth
      Return True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try


  End Function

  ''' <summary>
  ''' Produces one value per record of oDP: each record receives the statistic for its seasonal key,
  ''' taken from the segments chosen by the mode below and written across the records of the
  ''' record's own segment. Returns False when the data is too short, the second authorization is
  ''' missing, the seasonal bar comes before the data's periodicity in enuPeriodicity order, or no
  ''' segments can be built.
  ''' </summary>
  Public Shared Function indMonthlySeasonality2(ByVal oDP As CNSDPBase, _
                                      ByVal nStat As enuSeasonalityStats, _
                                      ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nFloatingSize As Integer, ByRef afSeasonality() As Single) As Boolean
    Dim sFuncParams As String = String.Empty
    Dim colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
    Dim colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))
    Dim afSegments() As Single
    Dim lSegment As Integer
    Dim lStartSegment As Integer
    Dim lEndSegment As Integer
    Dim dSegment As Date
    Dim dSegmentEnd As Date
    Dim lStart As Integer
    Dim lEnd As Integer
    Dim lIndex As Integer
    Dim oDPRef As CNSDPBase
    Dim oDataRef As CRTData
    Try

      colData = New Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
      If oDP Is Nothing Then Return False
      If oDP.NumRec <= 1 Then Return False
      If Not goSecurity.AuthorizedSeasonality2 Then Return False
      ' The data must not be later in enuPeriodicity order than the seasonal bar period.
      If PeriodicitySeasonalityToDP(nPeriod).Periodicity < oDP.Period.Periodicity Then Return False
      If dEndDate > Now.Date Then dEndDate = Now.Date


      If bMarketRelative Then

        GetDPRef(sRefSymbol, oDataRef, oDPRef)

      End If

      ' Internal mode replaces the arguments with the shared range: the next trade date after
      ' StartDate, and the adjusted end snapped by the data's trade period.
      If mbInternalCall Then
        dStartDate = CType(oDP, COTDPBase).TradePeriodPC.NextTradeDate(StartDate)
        dEndDate = CType(oDP, COTDPBase).TradePeriodPC.MakeTradeDate(EndDateAdjusted)
      End If
      If Not BuildSeasonalitySegments(oDP, oDPRef, nPeriod, dStartDate, dEndDate, bMarketRelative, colSegments) Then Return False

      ' One slot per record; slots not covered by any written segment stay 0.
      ReDim afSeasonality(oDP.NumRec - 1)
      If mbInternalCall Then
        ' Internal mode averages every segment's stats over the whole range in a single call. The
        ' range must start within the data, and its end record is clamped to the last record.
        lStartSegment = oDP.FindRecordByDate(dStartDate)

        If lStartSegment < 0 Then lStartSegment = 0
        If lStartSegment > oDP.NumRec - 1 Then Return False

        lEndSegment = oDP.FindRecordByDate(dEndDate)
        If lEndSegment < 0 Then Return False
        If lEndSegment > oDP.NumRec - 1 Then lEndSegment = oDP.NumRec - 1

        Call CalcSeasonalitySegmentsAverage(oDP, lStartSegment, lEndSegment, colSegments, nPeriod, 0, colSegments.Count - 1, afSegments)
        For lIndex = 0 To afSegments.Length - 1
          If lStartSegment + lIndex >= afSeasonality.Length Then Exit For
          afSeasonality(lStartSegment + lIndex) = afSegments(lIndex)
        Next lIndex
        Return True
      Else
        ' Segment 0 is skipped when earlier segments are needed (nFloatingSize >= 0), because none
        ' precede it. A negative size uses the segment's own stats only. A size of 0 uses all
        ' earlier segments, an expanding window. A positive size uses that many immediately
        ' earlier segments: size 4 at segment 6 uses segments 2 to 5, and segment 3 is skipped
        ' because its window would start at -1.
        For lSegment = modUtility.TIIf(nFloatingSize >= 0, 1, 0) To colSegments.Count - 1

          'Calculate the different stats for each segment.
          If nFloatingSize < 0 Then
            lStart = lSegment
            lEnd = lSegment
          ElseIf nFloatingSize = 0 Then
            lStart = 0
            lEnd = lSegment - 1
          Else
            lStart = lSegment - nFloatingSize
            If lStart < 0 Then Continue For
            lEnd = lSegment - 1
          End If
          dSegment = colSegments.Keys(lSegment)
          ' Maps the segment's start date to a record index; segments whose start cannot be placed
          ' within the data are skipped.
          lStartSegment = oDP.FindRecordByDate(dSegment)

          If lStartSegment < 0 OrElse lStartSegment > oDP.NumRec - 1 Then Continue For

          'Find the ending rec to process.
          If lSegment = colSegments.Count - 1 Then
            ' The last segment runs to the final record. Every other segment ends at the record of
            ' the next segment's start, so that boundary record is written twice and keeps the
            ' later segment's value.
            lEndSegment = oDP.NumRec - 1
          Else
            dSegmentEnd = colSegments.Keys(lSegment + 1)
            lEndSegment = oDP.FindRecordByDate(dSegmentEnd)
            If lEndSegment < 0 Then Continue For
            If lEndSegment > oDP.NumRec - 1 Then lEndSegment = oDP.NumRec - 1


          End If


          ' Directional produces up/down shares and Case Else produces averages. The StdDev,
          ' z-score and normalized cases run no calculation in this loop.
          Select Case nStat
            Case enuSeasonalityStats.enuDirectional

              Call CalcSeasonalitySegmentsDirectional(oDP, lStartSegment, lEndSegment, colSegments, nPeriod, lStart, lEnd, afSegments)

            Case enuSeasonalityStats.enuStdDev, enuSeasonalityStats.enuZScore, enuSeasonalityStats.enuNormalized

            Case Else
              Call CalcSeasonalitySegmentsAverage(oDP, lStartSegment, lEndSegment, colSegments, nPeriod, lStart, lEnd, afSegments)

          End Select



          ' Copies the window result onto the segment's records, stopping at the end of the output
          ' array.
          For lIndex = 0 To afSegments.Length - 1
            If lStartSegment + lIndex >= afSeasonality.Length Then Exit For
            afSeasonality(lStartSegment + lIndex) = afSegments(lIndex)
          Next lIndex


        Next lSegment

        Return True
      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try


  End Function

  ''' <summary>
  ''' For each record from nDPStart to nDPEnd, looks up the record's seasonal key and averages that
  ''' key's stored average over segments nStart to nEnd. Segments lacking the key, or holding NaN,
  ''' are skipped. Output index 0 corresponds to nDPStart. For example, a record keyed 03_Mar with
  ''' averages 0.02, 0.04 and NaN in three segments gets 0.03; records with no data stay 0.
  ''' </summary>
  Private Shared Function CalcSeasonalitySegmentsAverage(ByVal oDP As CNSDPBase, ByVal nDPStart As Integer, ByVal nDPEnd As Integer, ByVal colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStart As Integer, ByVal nEnd As Integer, ByRef afAvg() As Single) As Boolean
    Dim lSegment As Integer
    Dim lRec As Integer
    Dim anNumData() As Integer
    anNumData = New Integer(nDPEnd - nDPStart) {}
    Dim sSeasonKey As String
    Dim dSeasonKey As Date
    Dim fStatValue As Single
    Dim oSeasonalityDP As IPeriod
    Dim oSeasonalityTP As INSTradePeriodPC

    oSeasonalityDP = PeriodicitySeasonalityToDP(nPeriod)
    ' CalculateStatsAverage stored the average under the period cast to enuSeasonalityStats, so
    ' the same cast finds it here.
    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    ' Trade period of the seasonal bar size, which the bar-based keys (hour of day and hour of
    ' week) need.
    oSeasonalityTP = oDP.TradePeriod(oSeasonalityDP.Periodicity, oSeasonalityDP.Compression)
    ReDim afAvg(nDPEnd - nDPStart)

    For lSegment = nStart To nEnd
      For lRec = nDPStart To nDPEnd
        sSeasonKey = SeasonalityKey(oSeasonalityTP, nPeriod, oDP.Date(lRec))
        If Not colSegments.Values(lSegment).ContainsKey(sSeasonKey) OrElse Not colSegments(colSegments.Keys(lSegment))(sSeasonKey).ContainsKey(dSeasonKey) Then
          Continue For
        End If
        fStatValue = colSegments(colSegments.Keys(lSegment))(sSeasonKey)(dSeasonKey)
        If Single.IsNaN(fStatValue) Then Continue For
        afAvg(lRec - nDPStart) += fStatValue
        anNumData(lRec - nDPStart) += 1
      Next lRec
    Next lSegment
    For lRec = 0 To afAvg.Length - 1
      ' A nonzero count converts to True; records with no contributing segment stay 0 instead of
      ' being divided.
      If anNumData(lRec) Then
        afAvg(lRec) /= anNumData(lRec)
      End If
    Next lRec




    Return True
  End Function

  ''' <summary>
  ''' Walks the data like CalcSeasonalitySegmentsAverage, but each segment votes 1 when its average
  ''' for the key is at or above 0 and 0 otherwise.
  ''' </summary>
  Private Shared Function CalcSeasonalitySegmentsDirectional(ByVal oDP As CNSDPBase, ByVal nDPStart As Integer, ByVal nDPEnd As Integer, ByVal colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStart As Integer, ByVal nEnd As Integer, ByRef afAvg() As Single) As Boolean
    Dim lSegment As Integer
    Dim lRec As Integer
    Dim anNumData() As Integer
    anNumData = New Integer(nDPEnd - nDPStart) {}
    Dim sSeasonKey As String
    Dim dSeasonKey As Date
    Dim fStatValue As Single
    Dim oSeasonalityDP As IPeriod
    Dim oSeasonalityTP As INSTradePeriodPC

    oSeasonalityDP = PeriodicitySeasonalityToDP(nPeriod)
    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    oSeasonalityTP = oDP.TradePeriod(oSeasonalityDP.Periodicity, oSeasonalityDP.Compression)
    ReDim afAvg(nDPEnd - nDPStart)

    For lSegment = nStart To nEnd
      For lRec = nDPStart To nDPEnd
        sSeasonKey = SeasonalityKey(oSeasonalityTP, nPeriod, oDP.Date(lRec))
        If Not colSegments.Values(lSegment).ContainsKey(sSeasonKey) OrElse Not colSegments(colSegments.Keys(lSegment))(sSeasonKey).ContainsKey(dSeasonKey) Then
          Continue For
        End If
        fStatValue = colSegments(colSegments.Keys(lSegment))(sSeasonKey)(dSeasonKey)
        If Single.IsNaN(fStatValue) Then Continue For
        afAvg(lRec - nDPStart) += modUtility.TIIf(fStatValue >= 0, 1, 0)
        anNumData(lRec - nDPStart) += 1
      Next lRec
    Next lSegment
    For lRec = 0 To afAvg.Length - 1
      If anNumData(lRec) Then
        afAvg(lRec) /= anNumData(lRec)
        ' A share of one half or more is kept as is; below half it becomes the share minus 1, so
        ' the sign shows the majority direction. For example, 3 up out of 4 gives 0.75, and 1 up
        ' out of 4 gives -0.75.
        afAvg(lRec) = modUtility.TIIf(afAvg(lRec) >= 0.5, afAvg(lRec), afAvg(lRec) - 1)
      End If
    Next lRec


    Return True

  End Function
  ''' <summary>
  ''' Splits oDP from dStart into parent cycles and computes one keyed yield collection per cycle,
  ''' keyed by the cycle's start date from the parent trade period. Returns False with an empty
  ''' collection when there are fewer than two records, the data is not time based, or dStart lies
  ''' past the last record. The loop jumps to each cycle's last record, so every cycle is visited
  ''' once, and it stops after the cycle that reaches the last record.
  ''' </summary>
  Private Shared Function BuildSeasonalitySegments(ByVal oDP As CNSDPBase, ByVal oDPRef As CNSDPBase, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dStart As Date, ByVal dEnd As Date, ByVal bMarketRelative As Boolean, ByRef colSeasonality As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))) As Boolean
    Dim lRecord As Integer
    Dim dDates() As Date
    Dim dStartSegment As Date
    Dim dFirstTradeDate As Date
    Dim dEndSegment As Date
    Dim dDateMax As Date

    Dim nStartRec As Integer
    Dim nEndRec As Integer
    Dim nStartSegRec As Integer
    Dim colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
    Dim oDPTP As IPeriod
    Dim oTradePeriod1Min As INSTradePeriodPC
    Dim oSeasonalityPC As INSTradePeriodPC
    Dim bIsDay As Boolean
    Dim bCheckLastSegment As Boolean

    colData = New Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
    colSeasonality = New Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))

    If oDP.NumRec <= 1 Then Return False
    If Not oDP.Period.TimeBased Then Return False
    'Gets the timebased period of the SeasonalityPeriod.
    oDPTP = PeriodicitySeasonalityToDP(nPeriod)
    ' Trade period of the parent cycle. Its MakeTradeDate gives the segment key, the same date
    ' CalculateYieldRaw attaches to yields, which is how ConvertToDataTable finds a segment's own
    ' values by the segment key.
    oSeasonalityPC = oDP.TradePeriod(SeasonalityPeriodToFloatingDPPeriod(nPeriod), 1)


    ' Segment ends are placed with the data's own trade period for intraday seasonal bars, and
    ' with a daily trade period otherwise.
    If oDPTP.Intraday Then
      oTradePeriod1Min = CType(oDP, COTDPBase).TradePeriodPC
    Else
      oTradePeriod1Min = oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)
    End If

    ' bIsDay is False only when the data's periodicity comes before the seasonal bar's in
    ' enuPeriodicity order. In that case a segment ends at the trade date before the next cycle's
    ' first trade date; otherwise it ends at that date snapped by MakeTradeDate.
    If oDP.Period.Periodicity < oDPTP.Periodicity AndAlso (oDP.Period.Periodicity <> oDPTP.Periodicity OrElse oDP.Period.Compression < oDPTP.Compression) Then
      bIsDay = False
    Else
      bIsDay = True
    End If

    ' The binary searches below rely on ArrDate being in ascending order.
    dDates = oDP.ArrDate

    ' A dStart before the data begins at record 0.
    nStartRec = oDP.FindRecordByDate(dStart)
    If nStartRec < 0 Then
      nStartRec = 0
    ElseIf nStartRec >= oDP.NumRec Then
      Return False
    End If

    'Build the data structure.
    For lRecord = nStartRec To oDP.NumRec - 1
      ' Finds the cycle this record falls in. The search below only checks that the cycle's start
      ' can be placed within the data.
      dStartSegment = oSeasonalityPC.MakeTradeDate(dDates(lRecord))

      'Gets start segment, if the date is lesser than dStart
      If dStartSegment < dStart Then
        ' When the date is absent, Array.BinarySearch returns the complement of the insertion
        ' point, and Not turns that into the index of the first later record.
        nStartSegRec = Array.BinarySearch(dDates, dStartSegment)
        If nStartSegRec < 0 Then nStartSegRec = Not nStartSegRec
      Else
        nStartSegRec = Array.BinarySearch(dDates, dStartSegment)
        If nStartSegRec < 0 Then nStartSegRec = Not nStartSegRec
      End If
      If nStartSegRec >= dDates.Length Then Continue For
      'Get End segment record.
      If colSeasonality.ContainsKey(dStartSegment) Then Continue For
      ' Cycles already in the collection were reached earlier and are skipped just above. The next
      ' parent trade date after the cycle start is then used to place this cycle's end.
      dFirstTradeDate = oSeasonalityPC.NextTradeDate(dStartSegment)

      Dim oDPTradePeriod As INSTradePeriodPC = CType(oDP, COTDPBase).TradePeriodPC
      Dim dDateMin As Date = Date.MinValue
      oDPTradePeriod.GetDateBounds(dDateMin, dDateMax)
      ' When that date lies beyond the trade period's date bounds, the cycle runs to the last
      ' record.
      If dFirstTradeDate >= dDateMax Then
        dEndSegment = oDP.Date(oDP.NumRec - 1)
      Else
        If bIsDay Then
          dEndSegment = oTradePeriod1Min.MakeTradeDate(dFirstTradeDate)
        Else
          dEndSegment = oTradePeriod1Min.PrevTradeDate(dFirstTradeDate)
        End If
      End If


      'Include up to the last rec.

      bCheckLastSegment = (dEndSegment >= dDates(oDP.NumRec - 1))


      ' A cycle reaching the last record is still processed and then ends the loop through
      ' bCheckLastSegment. Any cycle end past dEnd is cut to dEnd.
      If dEndSegment > dEnd Then
        'If the end segment is greater than dEnd, dEnd will be the date of the last segment.
        dEndSegment = dEnd
      End If
      ' nEndRec is where the next pass resumes after the loop increment, and it is kept within the
      ' data.
      nEndRec = Array.BinarySearch(dDates, dEndSegment)
      If nEndRec < 0 Then nEndRec = Not nEndRec - 1

      If nEndRec >= oDP.NumRec Then nEndRec = oDP.NumRec - 1

      colData = New Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))


      ' Yields are limited to this cycle's dates. With bStats False, CalculateYieldRaw starts at
      ' the cycle end and stops once it passes the cycle start, and only the average is stored for
      ' each key.
      Call CalculateYield(oDP, oDPRef, dStartSegment, dEndSegment, bMarketRelative, False, False, nPeriod, colData)


      'Adds this seasonality from the Start Seg to the end seg.
      colSeasonality.Add(dStartSegment, colData)

      If bCheckLastSegment Then Exit For
      ' Jumps to the cycle's last record, so Next moves on to the first record of the following
      ' cycle.
      lRecord = nEndRec

    Next lRecord
    Return True


  End Function


#End Region

#Region "SeasonalityLib"
#Region "UI"
  ''' <summary>
  ''' Creates the form on first use, gives it the stored owner handle and hooks FormClosed so the
  ''' reference is dropped on close. It then shows the form and runs Analyze without reloading data.
  ''' </summary>
  Public Sub ShowUI(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements ISeasonalityModuleBase.ShowUI
    Dim sFuncParams As String = String.Empty
    Try

      If moFrm Is Nothing Then

        moFrm = New frmSeasonality
        Call moFrm.Initialize(mnParentHandle)
        AddHandler moFrm.FormClosed, AddressOf FormClosed

      End If
      moFrm.Show()

      Analyze(sSymbol, sCountry, sExchange, nSymbolType, False)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Sub
  ''' <summary>
  ''' Closing the form raises FormClosed, which releases the reference and saves the settings.
  ''' </summary>
  Public Sub Dispose() Implements ISeasonalityModuleBase.Dispose
    Dim sFuncParams As String = String.Empty
    Try

      If moFrm IsNot Nothing Then
        moFrm.Close()

      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Sub

  ''' <summary>
  ''' Unhooks itself and drops the form, so the next ShowUI builds a fresh one. Settings are saved
  ''' every time the form closes.
  ''' </summary>
  Private Sub FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
    Dim sFuncParams As String = String.Empty
    Try

      If moFrm IsNot Nothing Then
        RemoveHandler moFrm.FormClosed, AddressOf FormClosed
        moFrm = Nothing

        SaveSettings()

      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, True)

    End Try

  End Sub
#End Region

  ''' <summary>
  ''' Reads every setting from the SeasonalityModule section, using the current field values as
  ''' defaults except for the dates, the period (-1, automatic) and the floating window (4). Dates
  ''' and period are shared, so loading them in one instance changes them for all instances.
  ''' </summary>
  Public Sub LoadSettings() Implements ISeasonalityModuleBase.LoadSettings
    Dim sFuncParams As String = String.Empty
    Try

      mbMarketRelative = goProfileIni.LoadData("SeasonalityModule", "MarketRelative", mbMarketRelative)
      msRefSymbol = goProfileIni.LoadData("SeasonalityModule", "RefSymbol", msRefSymbol)
      moColorUpAbove = goProfileIni.LoadData("SeasonalityModule", "ColorUpAbove", moColorUpAbove)
      moColorUp = goProfileIni.LoadData("SeasonalityModule", "ColorUp", moColorUp)
      moColorDown = goProfileIni.LoadData("SeasonalityModule", "ColorDown", moColorDown)
      moColorDownBelow = goProfileIni.LoadData("SeasonalityModule", "ColorDownBelow", moColorDownBelow)
      mfThresholdAvg = goProfileIni.LoadData("SeasonalityModule", "ThresholdAvg", mfThresholdAvg)
      mfThresholdDirectional = goProfileIni.LoadData("SeasonalityModule", "ThresholdDirectional", mfThresholdDirectional)
      mdStartDate = goProfileIni.LoadData("SeasonalityModule", "StartDate", #1/1/1990#)
      mdEndDate = goProfileIni.LoadData("SeasonalityModule", "EndDate", Now)
      mbShowStats = goProfileIni.LoadData("SeasonalityModule", "ShowStats", mbShowStats)
      ' SaveSettings stores the period as an integer, and it is cast back to the enum here.
      mnPeriod = CType(goProfileIni.LoadData("SeasonalityModule", "Period", -1), enuSeasonalityPeriodicity)
      mnFloatingPeriods = goProfileIni.LoadData("SeasonalityModule", "FloatingPeriods", 4)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Sub

  ''' <summary>
  ''' Writes the same keys that LoadSettings reads; FormClosed calls it.
  ''' </summary>
  Public Sub SaveSettings()
    Dim sFuncParams As String = String.Empty
    Try

      Call goProfileIni.SaveData("SeasonalityModule", "MarketRelative", mbMarketRelative)
      Call goProfileIni.SaveData("SeasonalityModule", "RefSymbol", msRefSymbol)
      Call goProfileIni.SaveData("SeasonalityModule", "ColorUpAbove", moColorUpAbove)
      Call goProfileIni.SaveData("SeasonalityModule", "ColorUp", moColorUp)
      Call goProfileIni.SaveData("SeasonalityModule", "ColorDown", moColorDown)
      Call goProfileIni.SaveData("SeasonalityModule", "ColorDownBelow", moColorDownBelow)
      Call goProfileIni.SaveData("SeasonalityModule", "ThresholdAvg", mfThresholdAvg)
      Call goProfileIni.SaveData("SeasonalityModule", "ThresholdDirectional", mfThresholdDirectional)
      Call goProfileIni.SaveData("SeasonalityModule", "StartDate", mdStartDate)
      Call goProfileIni.SaveData("SeasonalityModule", "EndDate", mdEndDate)
      Call goProfileIni.SaveData("SeasonalityModule", "ShowStats", mbShowStats)
      Call goProfileIni.SaveData("SeasonalityModule", "Period", CInt(mnPeriod))
      Call goProfileIni.SaveData("SeasonalityModule", "FloatingPeriods", mnFloatingPeriods)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Sub

#Region "Properties"
  ''' <summary>
  ''' Each getter below assigns to the property name inside a Try block, and each setter stores its
  ''' value without any check.
  ''' </summary>
  Public Property MarketRelative() As Boolean Implements ISeasonalityModuleBase.MarketRelative
    Get
      Dim sFuncParams As String = String.Empty
      Try

        MarketRelative = mbMarketRelative
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal bMarketRelative As Boolean)

      mbMarketRelative = bMarketRelative


    End Set
  End Property
  ''' <summary>
  ''' Takes effect on the next Analyze or market-relative calculation, which resolves it through
  ''' GetDPRef.
  ''' </summary>
  Public Property ReferenceSymbol() As String Implements ISeasonalityModuleBase.ReferenceSymbol
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ReferenceSymbol = msRefSymbol
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal sRefSymbol As String)

      msRefSymbol = sRefSymbol


    End Set
  End Property
  Public Property ThresholdAvg() As Single
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ThresholdAvg = mfThresholdAvg
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal fThreshold As Single)

      mfThresholdAvg = fThreshold


    End Set
  End Property
  Public Property ThresholdDirectional() As Single
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ThresholdDirectional = mfThresholdDirectional
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal fThreshold As Single)

      mfThresholdDirectional = fThreshold


    End Set
  End Property
  Public Property ShowStats() As Boolean
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ShowStats = mbShowStats
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal bShowStats As Boolean)

      mbShowStats = bShowStats


    End Set
  End Property
  Public Property ColorUpAbove() As System.Drawing.Color
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ColorUpAbove = moColorUpAbove
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal oColor As System.Drawing.Color)

      moColorUpAbove = oColor


    End Set
  End Property
  Public Property ColorUp() As System.Drawing.Color
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ColorUp = moColorUp
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal oColor As System.Drawing.Color)

      moColorUp = oColor


    End Set
  End Property
  Public Property ColorDown() As System.Drawing.Color
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ColorDown = moColorDown
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal oColor As System.Drawing.Color)

      moColorDown = oColor


    End Set
  End Property
  Public Property ColorDownBelow() As System.Drawing.Color
    Get
      Dim sFuncParams As String = String.Empty
      Try

        ColorDownBelow = moColorDownBelow
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal oColor As System.Drawing.Color)

      moColorDownBelow = oColor


    End Set
  End Property

  ''' <summary>
  ''' Stores the new shared range and returns the result of CheckDataRequirements, because
  ''' SetDateRange starts as False. The range stays stored even when the check returns False.
  ''' </summary>
  Public Function SetDateRange(ByVal dStartDate As Date, ByVal dEndDate As Date) As Boolean
    Dim sFuncParams As String = String.Empty
    Try

      mdStartDate = dStartDate
      mdEndDate = dEndDate

      SetDateRange = SetDateRange Or CheckDataRequirements()


    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function

  ''' <summary>
  ''' Shared, so a change affects every instance and the static indicator functions.
  ''' </summary>
  Public Shared Property StartDate() As Date
    Get
      Dim sFuncParams As String = String.Empty
      Try

        StartDate = mdStartDate
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal dStartDate As Date)

      mdStartDate = dStartDate


    End Set
  End Property

  Public Shared Property EndDate() As Date
    Get
      Dim sFuncParams As String = String.Empty
      Try

        EndDate = mdEndDate
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal dEndDate As Date)

      mdEndDate = dEndDate


    End Set
  End Property

  ''' <summary>
  ''' Hourly periods use the end date as is. Other periods move it to the last minute of its day,
  ''' 1439 minutes after midnight, so an end at 10:15 becomes 23:59 on the same day.
  ''' </summary>
  Public Shared ReadOnly Property EndDateAdjusted() As Date
    Get
      Dim sFuncParams As String = String.Empty
      Try

        If Period = enuSeasonalityPeriodicity.enuSeasonalityHourOfDay OrElse Period = enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek Then
          Return mdEndDate
        Else
          Return mdEndDate.Date.AddMinutes(1439)
        End If

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
  End Property
  ''' <summary>
  ''' Applies the same transformation as EndDateAdjusted to the start date.
  ''' </summary>
  Public Shared ReadOnly Property StartDateAdjusted() As Date
    Get
      Dim sFuncParams As String = String.Empty
      Try

        If Period = enuSeasonalityPeriodicity.enuSeasonalityHourOfDay OrElse Period = enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek Then
          Return mdStartDate
        Else
          Return mdStartDate.Date.AddMinutes(1439)
        End If

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
  End Property

  ''' <summary>
  ''' Resolves -1 to hour-of-day when the main periodicity is intraday, and to monthly otherwise.
  ''' Any stored value is returned unchanged.
  ''' </summary>
  Public Shared Property Period() As enuSeasonalityPeriodicity
    Get
      Dim sFuncParams As String = String.Empty
      Try

        If mnPeriod = -1 Then
          Period = IIf(CPeriod.IsIntradayPeriodicity(goGlobals.MainPeriodicity), enuSeasonalityPeriodicity.enuSeasonalityHourOfDay, enuSeasonalityPeriodicity.enuSeasonalityMonthly)
        Else
          Period = mnPeriod
        End If
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal nSeasonalityPeriod As enuSeasonalityPeriodicity)

      mnPeriod = nSeasonalityPeriod


    End Set
  End Property

  ''' <summary>
  ''' True while the stored period is -1.
  ''' </summary>
  Public ReadOnly Property AutoPeriod() As Boolean
    Get
      Dim sFuncParams As String = String.Empty
      Try

        AutoPeriod = (mnPeriod = -1)
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
  End Property

  Public Property FloatingPeriods() As Integer
    Get
      Dim sFuncParams As String = String.Empty
      Try

        FloatingPeriods = mnFloatingPeriods
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
      End Try

    End Get
    Set(ByVal Value As Integer)

      mnFloatingPeriods = Value


    End Set
  End Property

#End Region

#Region "Public and privates"
  ''' <summary>
  ''' Loads the symbol's data at the best available periodicity and builds oDPSeasonality, a price
  ''' series whose open, high, low and close all equal the compounded seasonality curve. The exits
  ''' for an empty symbol, no compatible periodicity, or a DP with no records all initialize
  ''' oDPSeasonality with blank symbol fields. oDP starts as a new CDP and is replaced by the loaded
  ''' DP.
  ''' </summary>
  Private Shared Sub GetSeasonalityDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef sName As String, ByRef sSubGroup As String, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal bReloadData As Boolean, ByVal oDPRef As CNSDPBase, ByRef oData As CRTData, ByRef oDP As COTDPBase, ByRef oDPSeasonality As CDP)
    Dim nSeasonalPeriod As IPeriod
    Dim fLastValue As Single
    Dim afSeasonality() As Single
    Dim afYieldClose() As Single
    Dim lIndex As Integer
    Dim nDPPeriod As IPeriod
    Dim afVolume() As Single
    Dim afOpenInterest() As Single
    Dim oIndicatorLib As New CIndicatorLib

    oDP = New CDP
    oDPSeasonality = New CDP
    oData = Nothing
    sName = ""
    sSubGroup = ""

    If sSymbol.Length = 0 Then
      oDPSeasonality.Initialize("", "", "", -1, 0.0#, New CPeriod(enuPeriodicity.enuPeriodDaily, 1), goTradePeriodMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1), New CDPMgr(), Nothing, Nothing, True)
      Exit Sub
    End If


    nSeasonalPeriod = PeriodicitySeasonalityToDP(nPeriod)
    Dim oSymbol As New CSymbol
    oSymbol.INSSymbol_Initialize(sSymbol, sCountry, sExchange, nSymbolType, "CSeasonalityModule.GetSeasonalityDP")
    sName = oSymbol.Name
    sSubGroup = CStr(oSymbol.GetDBField("IndSubGrp", dao.DataTypeEnum.dbText))
    oData = goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)

    ' Picks, among the data server's periodicities, the compatible one with the deepest history.
    nDPPeriod = GetDPPeriodToUse(nPeriod, nSeasonalPeriod, oData)


    If nDPPeriod Is Nothing Then
      'DataServer could not find a DP appropriate for the seasonality period
      oDPSeasonality.Initialize("", "", "", -1, 0.0#, New CPeriod(enuPeriodicity.enuPeriodDaily, 1), Nothing, New CDPMgr(), Nothing, Nothing, True)
      Exit Sub
    End If
    ' Data that is already loaded is reloaded only on request; otherwise the data is loaded from
    ' the symbol's path.
    If oData.DataLoadDonePC(nDPPeriod.Periodicity, nDPPeriod.Compression) Then
      If bReloadData Then
        oData.ReloadData(False, False)
      End If
    Else
      oData.LoadData(oSymbol.PathName, oSymbol.PathIndex)
    End If

    oSymbol.Dispose()

    oDP = CType(oData.DPObject(nDPPeriod.Periodicity, nDPPeriod.Compression), CDP)

    If oDP IsNot Nothing Then

      If oDP.NumRec = 0 Then
        oDPSeasonality.Initialize("", "", "", -1, 0.0#, New CPeriod(enuPeriodicity.enuPeriodDaily, 1), Nothing, New CDPMgr(), Nothing, Nothing, True)
        Exit Sub
      End If

      Dim oTP As INSTradePeriodPC = oData.TP(oDP.Periodicity, oDP.Compression)
      'Initialize the seasonality dp.
      oDPSeasonality.Initialize(sSymbol, sCountry, sExchange, -1, 0.0#, nDPPeriod, oTP, oDP.GetDPMgr(), Nothing, Nothing, True)

      'Gets the seasonal end date.
      Dim oSeasonalityPC As INSTradePeriodPC
      ' End dates past the data are pulled back to the parent cycle of the last record; other end
      ' dates are snapped with the data's trade period.
      oSeasonalityPC = oDP.TradePeriod(SeasonalityPeriodToFloatingDPPeriod(nPeriod), 1)
      If dEndDate > oDP.Date(oDP.NumRec - 1) Then
        dEndDate = oSeasonalityPC.MakeTradeDate(oDP.Date(oDP.NumRec - 1))
      Else
        dEndDate = oTP.MakeTradeDate(dEndDate)
      End If

      ' A start on a weekend or holiday moves to the next trade date.
      If dStartDate.DayOfWeek = DayOfWeek.Saturday OrElse dStartDate.DayOfWeek = DayOfWeek.Sunday OrElse oTP.IsHoliday(dStartDate) Then
        dStartDate = oTP.NextTradeDate(dStartDate)
      End If
      ' When a reference DP is present, the curve is computed relative to it.
      If oDPRef Is Nothing Then
        If Not oIndicatorLib.Seasonality2(oDP, SeasonalityPeriodToFloatingPeriod(nPeriod), nSeasonalPeriod.Periodicity, nSeasonalPeriod.Compression, -1, dStartDate, dEndDate, False, False, afSeasonality) Then Exit Sub
      Else

        If Not oIndicatorLib.Seasonality2(oDP, oDPRef, SeasonalityPeriodToFloatingPeriod(nPeriod), nSeasonalPeriod.Periodicity, nSeasonalPeriod.Compression, -1, dStartDate, dEndDate, False, False, afSeasonality) Then Exit Sub
      End If
      If afSeasonality Is Nothing Then Exit Sub

      ' afSeasonality holds per-bar changes in percent, which are compounded from 1; for example,
      ' 2 then -1 gives 1.02 and then 1.0098. The running value is clamped to plus or minus
      ' 100000000.
      ReDim afYieldClose(afSeasonality.Length - 1)
      fLastValue = 1
      For lIndex = 0 To afSeasonality.Length - 1
        fLastValue = fLastValue * (1.0# + (afSeasonality(lIndex) / 100.0#))
        If fLastValue > 100000000 Then fLastValue = 100000000
        If fLastValue < -100000000 Then fLastValue = -100000000
        afYieldClose(lIndex) = fLastValue
      Next lIndex

      ' Volume and open interest are zero arrays. The curve becomes open, high, low and close on
      ' oDP's dates, and the DP is then processed.
      ReDim afVolume(afYieldClose.Length - 1)
      ReDim afOpenInterest(afYieldClose.Length - 1)

      'Set the seasonality DP.
      oDPSeasonality.SetPriceArr(oDP.NumRec, afYieldClose, afYieldClose, afYieldClose, afYieldClose, afVolume, oDP.ArrDate, afOpenInterest)
      oDPSeasonality.ProcessDP(True, True, 0, False)

    End If


  End Sub

  ''' <summary>
  ''' For each periodicity the data server offers, computes the date MinRecs bars before now using
  ''' the symbol's trade period. Among the compatible periodicities it keeps the one whose date is
  ''' earliest. Returns Nothing when none is compatible.
  ''' </summary>
  Private Shared Function GetDPPeriodToUse(ByVal nPeriod As enuSeasonalityPeriodicity, ByVal oSeasonalPeriod As IPeriod, ByVal oData As CRTData) As IPeriod
    Dim dDateSeasonPeriod As Date = Date.MaxValue
    Dim dDateTempStart As Date
    Dim oDPPeriodFound As IPeriod
    Dim oDPTP As INSTradePeriodPC
    For Each oPeriod As CPeriod In goDataServer.PeriodicitiesEx.Values

      oDPTP = oData.TP(oPeriod.Periodicity, oPeriod.Compression)
      dDateTempStart = oDPTP.DateBarsAfter(goGlobals.OT_Now, 0 - oPeriod.MinRecs)
      If Not SeasonalCompatiblePeriods(nPeriod, oSeasonalPeriod, oPeriod) Then
        Continue For
      End If

      If dDateTempStart < dDateSeasonPeriod Then
        oDPPeriodFound = oPeriod
        dDateSeasonPeriod = dDateTempStart
      End If
    Next
    Return oDPPeriodFound

  End Function

  ''' <summary>
  ''' Rejects a data period that comes after the seasonal bar in enuPeriodicity order, or that has
  ''' the same periodicity with a larger compression. Weekly data is accepted only for week-of-year
  ''' and week-of-quarter seasonality.
  ''' </summary>
  Private Shared Function SeasonalCompatiblePeriods(ByVal nPeriod As enuSeasonalityPeriodicity, ByVal oSeasonalPeriod As IPeriod, ByVal oPeriod As IPeriod) As Boolean

    If oPeriod.Periodicity > oSeasonalPeriod.Periodicity OrElse (oPeriod.Periodicity = oSeasonalPeriod.Periodicity AndAlso oPeriod.Compression > oSeasonalPeriod.Compression) Then
      Return False
    End If
    Select Case nPeriod
      Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear, enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
        Return True
    End Select
    If (oPeriod.Periodicity = enuPeriodicity.enuPeriodWeekly) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Builds an empty table with a text column named after the parent cycle, then one Single column
  ''' per distinct seasonal key found in any segment, ordered by raw key, and finally a Total
  ''' column. Numeric prefixes such as 01_ to 12_ make the raw order follow the calendar, while the
  ''' headers show only the display part.
  ''' </summary>
  Private Shared Function InitSeasonality(ByVal nPeriod As enuSeasonalityPeriodicity, ByVal colData As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))) As DataTable
    Dim dtSeasonality As New DataTable
    Dim sKey As String
    Dim sDateValue As String
    Dim lIndex As Integer
    Dim lColumnIndex As Integer
    Dim colColumnsAdded As New Generic.SortedList(Of String, String)

    dtSeasonality.Columns.Add(GetParentPeriodString(nPeriod), GetType(String))

    For lIndex = 0 To colData.Values.Count - 1
      For Each sKey In colData.Values(lIndex).Keys
        ' Total is left out here because it always gets the last column.
        If String.Compare(sKey, "Total", True) = 0 Then Continue For
        If Not colColumnsAdded.ContainsKey(sKey) Then
          sDateValue = MakeDisplayColumn(nPeriod, sKey)
          colColumnsAdded.Add(sKey, sDateValue)
        End If
      Next sKey
    Next lIndex

    For lColumnIndex = 0 To colColumnsAdded.Count - 1
      dtSeasonality.Columns.Add(colColumnsAdded.Values(lColumnIndex), GetType(Single))
    Next lColumnIndex
    dtSeasonality.Columns.Add("Total", GetType(Single))
    Return dtSeasonality
  End Function

  ''' <summary>
  ''' Turns a raw key into its column header, which is the part after the underscore: 03_Mar gives
  ''' Mar and 3_Wed gives Wed. Quarterly keys become quarters instead; 04_Apr gives (4 - 1) / 3 + 1
  ''' = 2, so Qtr2. Keys without an underscore, such as 15 or 0930, are returned unchanged.
  ''' </summary>
  Private Shared Function MakeDisplayColumn(ByVal nPeriod As enuSeasonalityPeriodicity, ByVal sKey As String) As String
    Dim lValue As Integer
    Dim nKeyIndex As Integer
    nKeyIndex = sKey.IndexOf("_")
    If nKeyIndex > 0 Then
      If nPeriod = enuSeasonalityPeriodicity.enuSeasonalityQuarterly AndAlso Integer.TryParse(sKey.Substring(0, nKeyIndex), lValue) Then
        Return "Qtr" & Format(((lValue - 1) / 3) + 1, "0")

      End If
      Return sKey.Substring(nKeyIndex + 1)
    End If

    If Integer.TryParse(sKey, lValue) Then
      Return sKey
    End If
    Return sKey

  End Function

  ''' <summary>
  ''' Row label for a segment, taken from its key date: the year for yearly cycles, month and year
  ''' for day-of-month, and the short date for the rest. Any other period throws.
  ''' </summary>
  Private Shared Function MakeDisplayValue(ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dDate As Date) As String

    Select Case nPeriod
      Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly
        Return dDate.Year.ToString
      Case enuSeasonalityPeriodicity.enuSeasonalityMonthly

        Return dDate.Year.ToString

      Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear
        Return dDate.Year.ToString
      Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
        Return dDate.ToShortDateString

      Case enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek
        Return dDate.ToShortDateString

      Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
        Return Format(dDate, "MMM yyyy")
      Case enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek
        Return dDate.ToShortDateString
      Case enuSeasonalityPeriodicity.enuSeasonalityHourOfDay
        Return dDate.ToShortDateString

      Case Else
        Throw New ApplicationException("Seasonality Periodicity not implemented: " & nPeriod)
    End Select
  End Function

  ''' <summary>
  ''' Clears colData, then adds Total plus an empty list for every seasonal key met while stepping
  ''' from dMin with SeasonalityNextDate until past dMax. The loop runs at least once, so dMin's key
  ''' is always present. For example, monthly stepping from the middle of month 3 to late in month 5
  ''' creates 03_Mar, 04_Apr and 05_May, with names in the culture's short month form.
  ''' </summary>
  Private Shared Sub InitDataStructure(ByVal oDP As CNSDPBase, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dMin As Date, ByVal dMax As Date, ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))

    Dim oSeasonalityPeriod As IPeriod
    Dim oTP As INSTradePeriodPC
    Dim dCurrentDate As Date
    Dim sKey As String


    oSeasonalityPeriod = PeriodicitySeasonalityToDP(nPeriod)
    oTP = oDP.TradePeriod(oSeasonalityPeriod.Periodicity, oSeasonalityPeriod.Compression)

    colData.Clear()
    ' Total always exists, so later code can index it without a check.
    colData.Add("Total", New Generic.SortedList(Of Date, Single))


    dCurrentDate = dMin
    Do

      sKey = SeasonalityKey(oTP, nPeriod, dCurrentDate)
      If Not colData.ContainsKey(sKey) Then
        colData.Add(sKey, New Generic.SortedList(Of Date, Single))
      End If

      dCurrentDate = SeasonalityNextDate(oTP, nPeriod, dCurrentDate)
    Loop While dCurrentDate <= dMax

  End Sub

  ''' <summary>
  ''' Fetches the reference daily DP by symbol when the calculation is market-relative, then
  ''' forwards to the overload that takes a DP.
  ''' </summary>
  Private Shared Sub CalculateYield(ByVal oDP As CNSDPBase, ByVal dStart As Date, ByVal dEnd As Date, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String, ByVal bShowStats As Boolean, ByVal bCalcStats As Boolean, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))
    Dim oDP1 As CNSDPBase
    Dim oDataRef As CRTData

    If bMarketRelative Then

      'Get the reference data
      GetDPRef(sRefSymbol, oDataRef, oDP1)

      CalculateYield(oDP, oDP1, dStart, dEnd, bMarketRelative, bShowStats, bCalcStats, nPeriod, colData)
    Else
      CalculateYield(oDP, Nothing, dStart, dEnd, bMarketRelative, bShowStats, bCalcStats, nPeriod, colData)
    End If

  End Sub

  ''' <summary>
  ''' Resets colData to the key set for the range before any check, so callers get the keys even
  ''' when there is no data. Stats are added in a fixed order: the average first, then directional,
  ''' then normalized (which needs Total's average), then StdDev and z-score (which need each key's
  ''' average).
  ''' </summary>
  Private Shared Sub CalculateYield(ByVal oDP As CNSDPBase, ByVal oDPRef As CNSDPBase, ByVal dStart As Date, ByVal dEnd As Date, ByVal bMarketRelative As Boolean, ByVal bShowStats As Boolean, ByVal bStats As Boolean, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)))

    InitDataStructure(oDP, nPeriod, dStart, dEnd, colData)
    If oDP Is Nothing OrElse oDP.NumRec <= 1 Then Exit Sub

    If bMarketRelative Then


      If oDPRef Is Nothing OrElse oDPRef.NumRec <= 1 Then Exit Sub

      CalculateYieldMarket(colData, oDP, oDPRef, dStart, dEnd, nPeriod)

    Else
      ' Without the full stats, the raw pass scans only the range through bOptimizeInterval; with
      ' them, it scans from the last record.
      CalculateYieldRaw(colData, oDP, dStart, dEnd, nPeriod, Not bStats)
    End If


    CalculateStatsAverage(colData, dStart, dEnd, nPeriod)

    If bStats Then
      CalculateStatsDirectional(colData, nPeriod)
      CalculateStatsNormalized(colData, dStart, dEnd, nPeriod)
      CalculateStatsMath(colData, dStart, dEnd, nPeriod)
    End If

  End Sub

  ''' <summary>
  ''' Maps a date to its position inside the parent cycle, as a string whose sort order follows that
  ''' position. Quarterly gives the quarter's first month (month 5 gives 04_Apr) and monthly gives
  ''' 05_May. Week keys give a two-digit week count from the quarter or year start, day of week
  ''' gives the DayOfWeek number and short name (3_Wed), and day of month gives the two-digit day.
  ''' Hour of week gives a three-digit bar count since the Sunday on or before the date, and hour of
  ''' day gives the bar time as HHmm. Any other period returns an empty key.
  ''' </summary>
  Public Shared Function SeasonalityKey(ByVal oTP As INSTradePeriodPC, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dDate As Date) As String
    Dim sFuncParams As String = String.Empty
    Dim dDateTemp As Date
    Dim dTemp As Date
    Dim lValue As Integer
    Try
      Select Case nPeriod
        Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly
          dTemp = Now
          ' The year from Now only makes the date valid; the key uses the month alone.
          dDate = New Date(dTemp.Year, 1 + ((dDate.Month - 1) \ 3) * 3, 1)
          'Translate first month of quarter
          Return Format(dDate.Month, "00") & "_" & Format(dDate, "MMM")

        Case enuSeasonalityPeriodicity.enuSeasonalityMonthly
          'Translate month 
          Return Format(dDate.Month, "00") & "_" & Format(dDate, "MMM")

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
          dTemp = New Date(dDate.Year, 1 + ((dDate.Month - 1) \ 3) * 3, 1)
          'Returns the first week within the quarter.
          lValue = NumWeeksBetweenDates(dTemp, dDate)
          Return Format(lValue, "00")

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear
          dTemp = New Date(dDate.Year, 1, 1)
          lValue = NumWeeksBetweenDates(dTemp, dDate)
          Return Format(lValue, "00")

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek
          Return CStr(dDate.DayOfWeek) & "_" & Format(dDate, "ddd")

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
          dDateTemp = dDate.Date
          dTemp = New Date(dDate.Year, dDate.Month, 1)
          ' Days since the first of the month plus one; the 15th gives 14 + 1 = 15, formatted as
          ' 15.
          Return Format(dDateTemp.Subtract(dTemp).TotalDays + 1, "00")

        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek
          dDateTemp = dDate.Date
          While dDateTemp.DayOfWeek <> DayOfWeek.Sunday
            dDateTemp = dDateTemp.AddDays(-1)
          End While

          Return Format(oTP.NumTradeBarsBetween(dDateTemp, dDate), "000")

        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfDay
          dDate = oTP.MakeTradeDate(dDate)
          Return Format(dDate, "HHmm")
        Case Else
          Return ""
      End Select
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function

  ''' <summary>
  ''' Counts the Mondays from dDate1 through dDate2, adding one when dDate1 falls Tuesday to Friday
  ''' so that a partial first week counts. From a Wednesday to the Monday 19 days later, the partial
  ''' week gives 1 and the Mondays on days 5, 12 and 19 bring the total to 4. A Saturday or Sunday
  ''' start adds nothing for the partial week, and dDate1 after dDate2 gives 0.
  ''' </summary>
  Private Shared Function NumWeeksBetweenDates(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
    Dim lWeekCount As Integer

    If dDate1 > dDate2 Then Return 0

    lWeekCount = modUtility.TIIf((dDate1.DayOfWeek > DayOfWeek.Monday AndAlso dDate1.DayOfWeek <= DayOfWeek.Friday), 1, 0)
    'Adds the first week
    While dDate1 <= dDate2
      'if Monday, next week
      If dDate1.DayOfWeek = DayOfWeek.Monday Then
        lWeekCount += 1
        dDate1 = dDate1.AddDays(7)
      Else
        dDate1 = dDate1.AddDays(1)
      End If
    End While
    Return lWeekCount
  End Function

  ''' <summary>
  ''' The result depends only on oTP. Callers pass the parent trade period, so every date in one
  ''' cycle gets the same value.
  ''' </summary>
  Public Shared Function SeasonalityKeyParent(ByVal oTP As INSTradePeriodPC, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dDate As Date) As Date
    Dim sFuncParams As String = String.Empty
    Try
      Return oTP.MakeTradeDate(dDate)


    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function

  ''' <summary>
  ''' Step that InitDataStructure uses to visit every key: three months for quarterly and one month
  ''' for monthly. Week and day-of-month keys step one day so no week or day is missed, and
  ''' day-of-week and hourly keys step to the next trade date.
  ''' </summary>
  Public Shared Function SeasonalityNextDate(ByVal oTP As INSTradePeriodPC, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dDate As Date) As Date
    Dim sFuncParams As String = String.Empty
    Try

      Select Case nPeriod
        Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly

          'If quarter of year, then it add 3 months to the date.
          Return dDate.AddMonths(3)

        Case enuSeasonalityPeriodicity.enuSeasonalityMonthly
          'If Month of Year(Monthly) it adds a month to the date.
          Return dDate.AddMonths(1)

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear, enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
          Return dDate.AddDays(1)

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek
          Return oTP.NextTradeDate(dDate)

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
          Return dDate.AddDays(1)

        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfDay

          Return oTP.NextTradeDate(dDate)

        Case Else
          Return #1/1/1970#
      End Select

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function

  ''' <summary>
  ''' Uses the same MakeTradeDate call as SeasonalityKeyParent. CalculateYieldRaw calls it with the
  ''' seasonal bar's trade period to locate that bar's date among the records.
  ''' </summary>
  Public Shared Function SeasonalityEndDate(ByVal oTP As INSTradePeriodPC, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dDate As Date) As Date
    Dim sFuncParams As String = String.Empty
    Try

      Return oTP.MakeTradeDate(dDate)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function


  'Searches the TradeDates that are in the beginning of the quarter date.
  Private Shared Sub CalculateYieldRaw(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)), ByVal oDP As CNSDPBase, ByVal dStart As Date, ByVal dEnd As Date, ByVal nPeriod As enuSeasonalityPeriodicity, ByVal bOptimizeInterval As Boolean)
    Dim sSeasonKey As String
    Dim dMonthEnd As Date
    Dim fYield As Single
    Dim dSeasonKeyParent As Date
    Dim lDPMonthEndPrev As Integer = -1
    Dim dSeasonKeySeries As Date
    Dim lDPRec As Integer
    Dim oTPSeasonality As INSTradePeriodPC
    Dim oParentTP As INSTradePeriodPC
    Dim oSeasonality As IPeriod
    Dim adDate() As Date
    Dim nDateRec As Integer

    oSeasonality = PeriodicitySeasonalityToDP(nPeriod)
    oParentTP = oDP.TradePeriod(SeasonalityPeriodToFloatingDPPeriod(nPeriod), 1)


    oTPSeasonality = oDP.TradePeriod(oSeasonality.Periodicity, oSeasonality.Compression)
    'Searches the TradeDates that are in the beginning of the quarter date.
    If bOptimizeInterval Then
      ' In optimized mode the scan starts at dEnd's record, or at the last record when dEnd is not
      ' found, and ends once a bar ends before dStart.
      lDPRec = oDP.FindRecordByDate(dEnd)
      If lDPRec < 0 Then
        lDPRec = oDP.NumRec - 1
      End If

    Else
      lDPRec = oDP.NumRec - 1
    End If
    ' Empty data has no last record to start from.
    If lDPRec < 0 Then Exit Sub
    lDPMonthEndPrev = lDPRec
    adDate = oDP.ArrDate
    Do
      dMonthEnd = adDate(lDPRec)
      sSeasonKey = SeasonalityKey(oTPSeasonality, nPeriod, adDate(lDPRec))
      dSeasonKeyParent = SeasonalityKeyParent(oParentTP, nPeriod, adDate(lDPRec))
      dSeasonKeySeries = SeasonalityEndDate(oTPSeasonality, nPeriod, adDate(lDPRec))
      ' An absent date gives the complement of the insertion point, and Not turns it into the
      ' index of the first later record.
      nDateRec = Array.BinarySearch(adDate, dSeasonKeySeries)
      If nDateRec < 0 Then nDateRec = Not nDateRec

      ' nDateRec 0 is used only when it equals lDPRec, because a gap yield needs the close at
      ' nDateRec - 1.
      If lDPRec = nDateRec OrElse nDateRec > 0 Then

        If nDateRec < oDP.NumRec Then
          If lDPRec = nDateRec Then
            'If the current date is equal to the Start date of the month, gets the Open - ClosePrev.
            fYield = (oDP.Close(lDPRec) - oDP.Open(lDPRec)) / oDP.Open(lDPRec)
          Else
            fYield = (oDP.Close(lDPRec) - oDP.Close(nDateRec - 1)) / oDP.Close(nDateRec - 1)
          End If


          If dMonthEnd >= dStart AndAlso dMonthEnd <= dEnd Then
            If Not colData.ContainsKey(sSeasonKey) Then
              fYield = fYield
            Else
              colData(sSeasonKey).Add(dSeasonKeyParent, fYield)
            End If
          End If
        End If

      End If
      'Checks if the seasonality key parent is the same as the monthstartparent value.
      lDPRec = nDateRec - 1

      ' Once the step has moved to the record before this bar, a change of parent cycle, or having
      ' no record left, completes the current cycle. Its Total is then the change from the close
      ' at nDateRec to the close at lDPMonthEndPrev, the cycle's last record, and lDPMonthEndPrev
      ' moves to the new cycle's last record.
      If lDPRec < 0 OrElse SeasonalityKeyParent(oParentTP, nPeriod, adDate(lDPRec)) <> dSeasonKeyParent Then
        If lDPMonthEndPrev = nDateRec OrElse nDateRec >= 0 Then

          If nDateRec < oDP.NumRec Then
            If lDPMonthEndPrev = nDateRec Then
              'If the current date is equal to the Start date of the month, gets the Open - ClosePrev.
              fYield = (oDP.Close(nDateRec) - oDP.Open(nDateRec)) / oDP.Open(nDateRec)
            Else
              fYield = (oDP.Close(lDPMonthEndPrev) - oDP.Close(nDateRec)) / oDP.Close(nDateRec)
            End If

            If dMonthEnd >= dStart AndAlso dMonthEnd <= dEnd Then
              colData("Total").Add(dSeasonKeyParent, fYield)
            End If
          End If
        End If
        lDPMonthEndPrev = lDPRec


      End If

      ' Bars older than the range end the optimized scan; the full scan continues back to record
      ' 0.
      If bOptimizeInterval AndAlso dMonthEnd < dStart Then
        Exit Do
      End If
    Loop While lDPRec >= 0 AndAlso lDPRec < oDP.NumRec

  End Sub

  ''' <summary>
  ''' Computes raw yields for the symbol and for the reference over the same keys. For each key and
  ''' parent date present in both, it stores the symbol's yield minus the reference's, so 0.05 -
  ''' 0.03 gives 0.02. Total is skipped, so the caller's Total list receives no dated yields here.
  ''' </summary>
  Private Shared Sub CalculateYieldMarket(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)), ByVal oDP As CNSDPBase, ByVal oDPRef As CNSDPBase, ByVal dStart As Date, ByVal dEnd As Date, ByVal nPeriod As enuSeasonalityPeriodicity)
    Dim colDataSeries As New Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
    Dim colDataSeriesRef As New Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))
    Dim sKey As String
    Dim dDate As Date

    InitDataStructure(oDP, nPeriod, dStart, dEnd, colDataSeries)
    InitDataStructure(oDPRef, nPeriod, dStart, dEnd, colDataSeriesRef)

    CalculateYieldRaw(colDataSeries, oDP, dStart, dEnd, nPeriod, False)
    CalculateYieldRaw(colDataSeriesRef, oDPRef, dStart, dEnd, nPeriod, False)

    For Each sKey In colDataSeries.Keys
      If String.Compare(sKey, "Total", True) = 0 Then Continue For

      For Each dDate In colDataSeries(sKey).Keys
        If colDataSeriesRef.ContainsKey(sKey) AndAlso colDataSeriesRef(sKey).ContainsKey(dDate) Then
          colData(sKey).Add(dDate, colDataSeries(sKey)(dDate) - colDataSeriesRef(sKey)(dDate))
        End If
      Next dDate
    Next sKey
  End Sub

  ''' <summary>
  ''' Resolves the reference symbol to its full symbol, country, exchange and type with
  ''' ResolveSymbol, then obtains the data reference through KeepGetReference. It loads daily data
  ''' if needed and returns the daily DP. If resolution fails, the ByRef outputs are left as the
  ''' caller passed them.
  ''' </summary>
  Public Shared Sub GetDPRef(ByVal sRefSymbol As String, ByRef oDataRef As CRTData, ByRef oDPRef As CNSDPBase)
    Dim sFuncParams As String = String.Empty
    Dim nSymbolType As enuSymbolType
    Dim oDPMgr As IOTDPMgr
    Dim oSymbol As CSymbol
    Dim sCountry As String
    Dim sExchange As String
    Dim tdTDMaxSDP1 As tSymbol
    Dim tdTDMax1 As tSymbol
    Dim sSymbol As String
    Dim tdTD1 As tSymbol

    Try

      oDPMgr = New CDPMgr
      tdTD1.sSymbol = sRefSymbol
      If Not oDPMgr.ResolveSymbol(tdTD1, tdTDMaxSDP1, tdTDMax1) Then Exit Sub
      sSymbol = tdTDMax1.sSymbol
      sCountry = tdTDMax1.sCountry
      sExchange = tdTDMax1.sExchange
      nSymbolType = tdTDMax1.nSymbolType

      oDataRef = goDataServer.KeepGetReference(sSymbol, sCountry, sExchange, nSymbolType)

      If Not oDataRef.DataLoadDonePC(enuPeriodicity.enuPeriodDaily, 1) Then
        oSymbol = New CSymbol
        oSymbol.INSSymbol_Initialize(sSymbol, sCountry, sExchange, nSymbolType, "CSeasonalityModule.GetDPRef")
        oDataRef.LoadData(oSymbol.PathName, oSymbol.PathIndex)
        oSymbol.Dispose()
      End If

      oDPRef = oDataRef.DPObject(enuPeriodicity.enuPeriodDaily, 1)
      goProcess.ProcessMajor = ""

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Sub
#End Region

#Region "Statistics"
  ''' <summary>
  ''' For each key seen in segments nStart..nEnd (Total included), counts the segments whose stored
  ''' average is at or above 0. The share is kept when it is 0.5 or more and becomes share minus 1
  ''' otherwise. Keys with no usable value get 0.
  ''' </summary>
  Private Shared Function CalcSeasonalitySegmentsDirectionalEx(ByVal colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStart As Integer, ByVal nEnd As Integer, ByRef colStats As Generic.SortedList(Of String, Single)) As Boolean
    Dim lSegment As Integer
    Dim sSegKey As String
    Dim dSeasonKey As Date
    Dim fStatValue As Single
    Dim fValue As Single
    Dim fCount As Single
    Dim lNumData As Integer
    Dim sSeasKey As String
    Dim colTotalVoteKeys As New Specialized.StringCollection

    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    ' Sorted by raw key, the same order in which InitSeasonality lays out the columns.
    colStats = New Generic.SortedList(Of String, Single)(100)

    'build the list with all the years and quarters
    'Get the total number of times it was up in all segments.
    For lSegment = nStart To nEnd
      For Each sSegKey In colSegments.Values(lSegment).Keys
        If Not colTotalVoteKeys.Contains(sSegKey) Then
          colTotalVoteKeys.Add(sSegKey)
        End If
      Next
    Next

    For Each sSeasKey In colTotalVoteKeys
      'Gets the numbers of segment whose return were positive or 0 during the specified period.
      fCount = 0
      lNumData = 0
      For lSegment = nStart To nEnd
        If colSegments(colSegments.Keys(lSegment)).ContainsKey(sSeasKey) AndAlso _
          colSegments(colSegments.Keys(lSegment))(sSeasKey).ContainsKey(dSeasonKey) Then
          fStatValue = colSegments(colSegments.Keys(lSegment))(sSeasKey)(dSeasonKey)
          If Single.IsNaN(fStatValue) Then Continue For
          fCount += modUtility.TIIf(fStatValue >= 0, 1, 0)
          lNumData += 1
        End If
      Next

      If lNumData > 0 Then

        fValue = fCount / lNumData
        fValue = modUtility.TIIf(fValue >= 0.5, fValue, fValue - 1)


      Else
        fValue = 0
      End If
      colStats.Add(sSeasKey, fValue)

    Next sSeasKey

    Return True
  End Function

  ''' <summary>
  ''' Averages each key's stored segment averages, skipping NaN; 0.01, 0.03 and 0.05 give 0.03. Keys
  ''' with no values get 0.
  ''' </summary>
  Private Shared Function CalcSeasonalitySegmentsAverageEx(ByVal colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStart As Integer, ByVal nEnd As Integer, ByRef colStats As Generic.SortedList(Of String, Single)) As Boolean

    Dim lSegment As Integer
    Dim sSegKey As String
    Dim dSeasonKey As Date
    Dim fStatValue As Single
    Dim fValue As Single
    Dim fTotal As Single
    Dim lNumData As Integer

    Dim sSeasKey As String
    Dim colTotalVoteKeys As New Specialized.StringCollection

    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    colStats = New Generic.SortedList(Of String, Single)(100)



    'build the list with all the years and quarters
    For lSegment = nStart To nEnd
      For Each sSegKey In colSegments.Values(lSegment).Keys
        If Not colTotalVoteKeys.Contains(sSegKey) Then
          colTotalVoteKeys.Add(sSegKey)
        End If
      Next
    Next

    For Each sSeasKey In colTotalVoteKeys
      fTotal = 0
      lNumData = 0
      For lSegment = nStart To nEnd
        If colSegments(colSegments.Keys(lSegment)).ContainsKey(sSeasKey) AndAlso _
          colSegments(colSegments.Keys(lSegment))(sSeasKey).ContainsKey(dSeasonKey) Then
          fStatValue = colSegments(colSegments.Keys(lSegment))(sSeasKey)(dSeasonKey)
          If Single.IsNaN(fStatValue) Then Continue For
          fTotal += fStatValue
          lNumData += 1
        End If
      Next

      If lNumData > 0 Then

        fValue = fTotal / lNumData


      Else
        fValue = 0
      End If
      colStats.Add(sSeasKey, fValue)

    Next sSeasKey

    Return True
  End Function

  ''' <summary>
  ''' For each key, divides every segment's average by that segment's nonzero Total average and
  ''' averages the ratios; 0.01/0.04 and 0.03/0.06 give (0.25 + 0.5) / 2 = 0.375. Keys with no
  ''' usable segment get 0.
  ''' </summary>
  Private Shared Function CalcSeasonalitySegmentsNormalized(ByVal colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStart As Integer, ByVal nEnd As Integer, ByRef colStats As Generic.SortedList(Of String, Single)) As Boolean
    Dim lSegment As Integer
    Dim fNorm As Single
    Dim sSegKey As String
    Dim dSeasonKey As Date
    Dim fStatValue As Single
    Dim fValue As Single
    Dim lNumData As Integer
    Dim sSeasKey As String
    Dim colTotalVoteKeys As New Specialized.StringCollection

    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    colStats = New Generic.SortedList(Of String, Single)(100)


    'build the list with all the years and quarters
    For lSegment = nStart To nEnd
      For Each sSegKey In colSegments.Values(lSegment).Keys
        If Not colTotalVoteKeys.Contains(sSegKey) Then
          colTotalVoteKeys.Add(sSegKey)
        End If
      Next
    Next

    For Each sSeasKey In colTotalVoteKeys
      fValue = 0
      lNumData = 0
      For lSegment = nStart To nEnd
        If colSegments(colSegments.Keys(lSegment)).ContainsKey(sSeasKey) AndAlso _
          colSegments(colSegments.Keys(lSegment))(sSeasKey).ContainsKey(dSeasonKey) AndAlso colSegments(colSegments.Keys(lSegment))("Total")(dSeasonKey) <> 0 Then
          fNorm = colSegments(colSegments.Keys(lSegment))(sSeasKey)(dSeasonKey) / colSegments(colSegments.Keys(lSegment))("Total")(dSeasonKey)
          If Single.IsNaN(fNorm) Then Continue For
          fValue += fNorm
          lNumData += 1
        End If
      Next

      If lNumData > 0 Then
        fStatValue = fValue / lNumData
      Else
        fStatValue = 0
      End If
      colStats.Add(sSeasKey, fStatValue)

    Next sSeasKey

    Return True
  End Function

  ''' <summary>
  ''' Pools every dated yield of a key from all selected segments, skipping stat entries, NaN and
  ''' infinities. It takes the sample standard deviation from indStdDevSample at element lNumData -
  ''' 1, whose window of lNumData values covers every point. The z-score is mean times the square
  ''' root of the count over the deviation; mean 0.02, 4 values and deviation 0.01 give 0.02 * 2 /
  ''' 0.01 = 4.
  ''' </summary>
  Private Shared Function CalcSeasonalitySegmentsMath(ByVal colSegments As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStart As Integer, ByVal nEnd As Integer, ByRef colStatsStdDev As Generic.SortedList(Of String, Single), ByRef colStatsZScore As Generic.SortedList(Of String, Single)) As Boolean
    Dim iYears() As Single
    Dim fStd() As Single
    Dim fdev As Single
    Dim fAvg As Single
    Dim oMath As New CIndicatorLib

    Dim lSegment As Integer
    Dim sSegKey As String
    Dim dSeasonKey As Date
    Dim fStatValue As Single
    Dim lNumData As Integer
    Dim sSeasKey As String
    Dim colTotalVoteKeys As New Specialized.StringCollection
    Dim dDateSegKey As Date

    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    colStatsStdDev = New Generic.SortedList(Of String, Single)(100)
    colStatsZScore = New Generic.SortedList(Of String, Single)(100)


    'build the list with all the years and quarters
    For lSegment = nStart To nEnd
      For Each sSegKey In colSegments.Values(lSegment).Keys
        If Not colTotalVoteKeys.Contains(sSegKey) Then
          colTotalVoteKeys.Add(sSegKey)
        End If
      Next
    Next

    For Each sSeasKey In colTotalVoteKeys
      ' The buffer grows in steps of 100 and is trimmed to the count afterwards; with no values it
      ' becomes empty.
      ReDim iYears(100)
      lNumData = 0
      fAvg = 0
      For lSegment = nStart To nEnd
        If colSegments(colSegments.Keys(lSegment)).ContainsKey(sSeasKey) Then
          For Each dDateSegKey In colSegments(colSegments.Keys(lSegment))(sSeasKey).Keys
            'Skips the stat keys, which are stored with dates in 1900.
            If dDateSegKey < #1/1/1901# Then Continue For
            fStatValue = colSegments(colSegments.Keys(lSegment))(sSeasKey)(dDateSegKey)
            If Single.IsNaN(fStatValue) OrElse Single.IsInfinity(fStatValue) Then Continue For
            If iYears.Length <= lNumData Then
              ReDim Preserve iYears(lNumData + 100)
            End If
            iYears(lNumData) = colSegments(colSegments.Keys(lSegment))(sSeasKey)(dDateSegKey)
            fAvg += iYears(lNumData)
            lNumData += 1
          Next dDateSegKey
        End If
      Next

      ReDim Preserve iYears(lNumData - 1)
      If lNumData > 0 Then
        If oMath.indStdDevSample(0, lNumData, iYears, lNumData, fStd) Then
          fdev = fStd(lNumData - 1)
          colStatsStdDev.Add(sSeasKey, fdev)
          colStatsZScore.Add(sSeasKey, fAvg / lNumData * Math.Sqrt(lNumData) / fdev)

        End If
      End If


    Next sSeasKey

    Return True

  End Function

  ''' <summary>
  ''' Writes one stat row: the stat name in the first column, the values in the stats' key order in
  ''' the following columns, and Total in the last column. Placement is by position, so it relies on
  ''' the stats being keyed and sorted like the columns InitSeasonality created.
  ''' </summary>
  Private Shared Sub AddStatsToDataTable(ByVal colStats As Generic.SortedList(Of String, Single), ByVal nStat As enuSeasonalityStats, ByVal dtSeasonality As DataTable)
    Dim lIndex As Integer
    Dim asRow(dtSeasonality.Columns.Count - 1) As Object
    Dim sValue As String
    asRow(0) = StatName(nStat)
    lIndex = 1
    For Each sValue In colStats.Keys
      If String.Compare(sValue, "Total", True) = 0 Then Continue For
      asRow(lIndex) = colStats(sValue)
      lIndex += 1

    Next sValue
    If colStats.ContainsKey("Total") Then
      asRow(dtSeasonality.Columns.Count - 1) = colStats.Item("Total")
    End If
    dtSeasonality.Rows.Add(asRow)

  End Sub

  ''' <summary>
  ''' Fills the table with an average row, a directional row, then one row per segment from newest
  ''' to oldest. With bShowStats it also adds normalized, StdDev and z-score rows. A segment row is
  ''' added only when at least one key holds a yield dated by the segment's own key.
  ''' </summary>
  Private Shared Sub ConvertToDataTable(ByVal colData As Generic.SortedList(Of Date, Generic.SortedList(Of String, Generic.SortedList(Of Date, Single))), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal dtSeasonality As DataTable, ByVal bShowStats As Boolean)
    If dtSeasonality Is Nothing Then Exit Sub

    Dim sKey As String
    Dim lColumnIndex As Integer
    Dim asRow() As Object
    Dim bHasData As Boolean
    Dim dDate As Date
    Dim lIndex As Integer
    Dim colStatsTotal As Generic.SortedList(Of String, Single)
    Dim colStatsDirectionality As Generic.SortedList(Of String, Single)
    Dim colStatsZScore As Generic.SortedList(Of String, Single)

    Call CalcSeasonalitySegmentsAverageEx(colData, nPeriod, 0, colData.Count - 1, colStatsTotal)
    Call AddStatsToDataTable(colStatsTotal, CType(nPeriod, enuSeasonalityStats), dtSeasonality)
    Call CalcSeasonalitySegmentsDirectionalEx(colData, nPeriod, 0, colData.Count - 1, colStatsDirectionality)
    Call AddStatsToDataTable(colStatsDirectionality, CSeasonalityModule.enuSeasonalityStats.enuDirectional, dtSeasonality)

    ' Iterates backwards because colData's keys sort by date in ascending order.
    For lIndex = colData.Count - 1 To 0 Step -1
      ReDim asRow(dtSeasonality.Columns.Count - 1)
      dDate = colData.Keys(lIndex)
      asRow(0) = MakeDisplayValue(nPeriod, dDate)
      bHasData = False
      For Each sKey In colData.Values(lIndex).Keys
        If String.Compare(sKey, "Total", True) = 0 Then Continue For
        ' Each key goes to the column InitSeasonality made for it, so the keys a segment lacks
        ' leave their columns empty.
        lColumnIndex = dtSeasonality.Columns.IndexOf(MakeDisplayColumn(nPeriod, sKey))
        ' A segment's yields are dated by their parent cycle, which equals the segment key, so
        ' looking up dDate finds only this segment's values.
        If colData.Values(lIndex)(sKey).ContainsKey(dDate) Then
          asRow(lColumnIndex) = colData.Values(lIndex)(sKey)(dDate)
          bHasData = True
        End If
      Next sKey
      ' The cycle's own Total goes into the last column.
      If colData.Values(lIndex)("Total").ContainsKey(dDate) Then
        asRow(dtSeasonality.Columns.Count - 1) = colData.Values(lIndex)("Total")(dDate)
      End If

      If bHasData Then
        dtSeasonality.Rows.Add(asRow)
      End If
    Next lIndex

    If bShowStats Then
      Call CalcSeasonalitySegmentsNormalized(colData, nPeriod, 0, colData.Count - 1, colStatsTotal)
      Call AddStatsToDataTable(colStatsTotal, CType(CSeasonalityModule.enuSeasonalityStats.enuNormalized, enuSeasonalityStats), dtSeasonality)

      Call CalcSeasonalitySegmentsMath(colData, nPeriod, 0, colData.Count - 1, colStatsTotal, colStatsZScore)
      Call AddStatsToDataTable(colStatsTotal, CType(CSeasonalityModule.enuSeasonalityStats.enuStdDev, enuSeasonalityStats), dtSeasonality)
      Call AddStatsToDataTable(colStatsZScore, CType(CSeasonalityModule.enuSeasonalityStats.enuZScore, enuSeasonalityStats), dtSeasonality)

    End If

  End Sub

  ''' <summary>
  ''' Translated row label for a stat, obtained through TL. Both week stats share Weekly, the day
  ''' stats share Daily and the hour stats share Hourly. Unknown values get a fixed English text.
  ''' </summary>
  Public Shared Function StatName(ByVal nStats As enuSeasonalityStats) As String
    Dim sFuncParams As String = String.Empty
    Try

      Select Case nStats
        Case enuSeasonalityStats.enuQuarterly
          Return TL("Quarterly")

        Case enuSeasonalityStats.enuMonthly
          Return TL("Monthly")

        Case enuSeasonalityStats.enuWeekOfYear
          Return TL("Weekly")

        Case enuSeasonalityStats.enuWeekOfQuarter
          Return TL("Weekly")

        Case enuSeasonalityStats.enuDayOfMonth, enuSeasonalityStats.enuDayOfWeek
          Return TL("Daily")

        Case enuSeasonalityStats.enuHourOfWeek, enuSeasonalityStats.enuHourOfDay
          Return TL("Hourly")

        Case enuSeasonalityStats.enuStdDev
          Return TL("StdDev")


        Case enuSeasonalityStats.enuZScore
          Return TL("z-Score")

        Case enuSeasonalityStats.enuDirectional
          Return TL("Directional")

        Case enuSeasonalityStats.enuNormalized
          Return TL("% of Annual")

        Case Else
          Return "Unknown stat"

      End Select
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function

  ''' <summary>
  ''' Builds one row for a stat keyed by integer: the values in key order, with 0 for any key
  ''' lacking the stat, followed by Total.
  ''' </summary>
  Private Shared Sub ConvertStatToDataTable(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Integer, Single)), ByVal nPeriod As enuSeasonalityPeriodicity, ByVal nStats As enuSeasonalityStats, ByVal dtStats As DataTable)
    Dim sKey As String
    Dim asRow(colData.Count - 1) As Object
    Dim lIndex As Integer
    asRow(0) = StatName(nStats)

    lIndex = 1
    For Each sKey In colData.Keys
      If String.Compare(sKey, "Total", True) = 0 Then Continue For
      If colData(sKey).ContainsKey(nStats) Then
        asRow(lIndex) = colData(sKey)(nStats)
      Else
        asRow(lIndex) = 0.0F
      End If
      lIndex += 1
    Next sKey
    If colData.ContainsKey("Total") AndAlso colData.Item("Total").ContainsKey(nStats) Then
      asRow(lIndex) = colData.Item("Total")(nStats)
    End If

    dtStats.Rows.Add(asRow)

  End Sub
#End Region

#Region "SeasonalityModule EXCEPTION"
#Region "CheckData"
  ''' <summary>
  ''' Estimates the bars needed from the shared start date to now and asks the user before
  ''' proceeding when fewer are loaded. In a real-time profile it counts seasonal bars, and it
  ''' returns True when the profile has no setting for that period. Otherwise it counts daily bars
  ''' plus 250 and rounds up to the next multiple of 250, so 1000 + 250 = 1250 becomes (1 + 5) * 250
  ''' = 1500. A Yes answer sets that daily load limit and returns True.
  ''' </summary>
  Private Shared Function CheckDataRequirements() As Boolean
    Dim lDefaultBarsToLoad As Integer
    Dim oPeriod As IPeriod
    Dim oTP As INSTradePeriodPC

    If goProfile.IsRTProfile Then

      oPeriod = PeriodicitySeasonalityToDP(Period)
      oTP = goTradePeriodMgr.DefaultTP(oPeriod.Periodicity, oPeriod.Compression)

      lDefaultBarsToLoad = oTP.NumTradeBarsBetween(mdStartDate, Now) + 1
      'Gets the period based in the seasonality period.

      oPeriod = CProfile.GetPeriod(oPeriod.Periodicity, oPeriod.Compression)
      If oPeriod Is Nothing Then
        Return True
      End If
      If lDefaultBarsToLoad > oPeriod.NumBarsToLoad Then
        If MsgBoxResult.Yes = MsgBox(TL("The number of bars loaded is not enough for the specified seasonality analysis period. \nWould you like to proceed anyway?.", Format(lDefaultBarsToLoad, "")), MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, TL("Not enough data")) Then
          Return True
        End If
      End If
    Else
      oTP = goTradePeriodMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1)
      lDefaultBarsToLoad = oTP.NumTradeBarsBetween(mdStartDate, Now) + 250

      'Gets the possible value of limit bars to load.
      lDefaultBarsToLoad = (1 + (lDefaultBarsToLoad \ 250)) * 250

      If lDefaultBarsToLoad > goGlobals.LimitBarsDaily Then

        If MsgBoxResult.Yes = MsgBox(TL("The number of bars loaded is not enough for the specified seasonality analysis period. \nWould you like to increase the number of bars loaded to %1 in order to match the seasonality analysis period?.", Format(lDefaultBarsToLoad, "")), MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, TL("Not enough data")) Then
          goProfile.SetDataLoadLimit(lDefaultBarsToLoad, enuPeriodicity.enuPeriodDaily, 1)
          Return True
        End If
      End If

      Return False

    End If

  End Function

#End Region
#Region "CSeasonality"
  ''' <summary>
  ''' Bar size the seasonal keys are measured in: 60-minute bars for hour keys, daily for day keys
  ''' and weekly for week keys, with monthly or quarterly bars for those two periods. Unknown
  ''' periods throw.
  ''' </summary>
  Public Shared Function PeriodicitySeasonalityToDP(ByVal nPeriod As enuSeasonalityPeriodicity) As IPeriod
    Dim sFuncParams As String = String.Empty
    Try

      Select Case nPeriod
        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfDay

          Return New CPeriod(enuPeriodicity.enuPeriodMinutes, 60)

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth, enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek

          Return New CPeriod(enuPeriodicity.enuPeriodDaily, 1)

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear, enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter

          Return New CPeriod(enuPeriodicity.enuPeriodWeekly, 1)

        Case enuSeasonalityPeriodicity.enuSeasonalityMonthly

          Return New CPeriod(enuPeriodicity.enuPeriodMonthly, 1)

        Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly

          Return New CPeriod(enuPeriodicity.enuPeriodQuarterly, 1)

        Case Else
          Throw New ApplicationException("Invalid seasonality period: " & nPeriod)
      End Select

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function
  ''' <summary>
  ''' Parent cycle that holds one full set of keys: a day for hour of day, a week for day or hour of
  ''' week, a month for day of month, a quarter for week of quarter, and a year otherwise.
  ''' SeasonalityPeriodToFloatingPeriod and GetParentPeriodString use the same mapping, so they must
  ''' change together.
  ''' </summary>
  Public Shared Function SeasonalityPeriodToFloatingDPPeriod(ByVal nPeriod As enuSeasonalityPeriodicity) As enuPeriodicity
    Dim sFuncParams As String = String.Empty
    Try

      Select Case nPeriod
        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfDay
          Return enuPeriodicity.enuPeriodDaily

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek
          Return enuPeriodicity.enuPeriodWeekly

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
          Return enuPeriodicity.enuPeriodMonthly

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
          Return enuPeriodicity.enuPeriodQuarterly

        Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly, enuSeasonalityPeriodicity.enuSeasonalityMonthly, enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear
          Return enuPeriodicity.enuPeriodYearly

        Case Else
          Throw New ApplicationException("Invalid seasonality period: " & nPeriod)
      End Select
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function
  ''' <summary>
  ''' The same mapping expressed as enuSeasonalityFloatingPeriod, the form Seasonality2 takes.
  ''' </summary>
  Public Shared Function SeasonalityPeriodToFloatingPeriod(ByVal nPeriod As enuSeasonalityPeriodicity) As enuSeasonalityFloatingPeriod
    Dim sFuncParams As String = String.Empty
    Try

      Select Case nPeriod
        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfDay
          Return enuSeasonalityFloatingPeriod.enuDaily

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek
          Return enuSeasonalityFloatingPeriod.enuWeekly

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
          Return enuSeasonalityFloatingPeriod.enuMonthly

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
          Return enuSeasonalityFloatingPeriod.enuQuarterly

        Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly, enuSeasonalityPeriodicity.enuSeasonalityMonthly, enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear
          Return enuSeasonalityFloatingPeriod.enuYearly

        Case Else
          Throw New ApplicationException("Invalid seasonality period: " & nPeriod)
      End Select
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function

  ''' <summary>
  ''' Header of the table's first column, named after the parent cycle.
  ''' </summary>
  Public Shared Function GetParentPeriodString(ByVal nPeriod As enuSeasonalityPeriodicity) As String
    Dim sFuncParams As String = String.Empty
    Try

      Select Case nPeriod
        Case enuSeasonalityPeriodicity.enuSeasonalityHourOfDay
          Return "Day"

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek, enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek
          Return "Week"

        Case enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
          Return "Month"

        Case enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
          Return "Quarter"

        Case enuSeasonalityPeriodicity.enuSeasonalityQuarterly, enuSeasonalityPeriodicity.enuSeasonalityMonthly, enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear
          Return "Year"

        Case Else
          Throw New ApplicationException("Invalid seasonality period: " & nPeriod)
      End Select
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sFuncParams)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFuncParams, False)
    End Try

  End Function
#End Region

#Region "CSeasonalityYield"
  ''' <summary>
  ''' Adds to each key, Total included, the mean of its dated yields under the stat date of the
  ''' period cast to enuSeasonalityStats; 0.02, -0.01 and 0.05 give 0.02. A key with no yields gets
  ''' 0/0, which is NaN and is skipped by the segment functions. Entries are added with Add, so this
  ''' runs once per freshly built structure.
  ''' </summary>
  Private Shared Sub CalculateStatsAverage(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)), ByVal dStart As Date, ByVal dEnd As Date, ByVal nPeriod As enuSeasonalityPeriodicity)
    Dim fAvg As Single
    Dim fYield As Single
    Dim dtSeasonalityStartDate As Date
    Dim lNumData As Integer

    dtSeasonalityStartDate = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    Dim sSeasonKey As String
    Dim dDateSeasonKeyParent As Date
    Dim fSumPos As Single
    For Each sSeasonKey In colData.Keys

      fSumPos = 0
      lNumData = 0

      For Each dDateSeasonKeyParent In colData(sSeasonKey).Keys
        ' Stat entries sort before every real date and are skipped, so an average never includes
        ' earlier stats.
        If dDateSeasonKeyParent < #1/1/1901# Then Continue For
        fYield = colData(sSeasonKey)(dDateSeasonKeyParent)
        lNumData += 1
        fSumPos += fYield

      Next

      fAvg = fSumPos / lNumData
      colData(sSeasonKey).Add(dtSeasonalityStartDate, fAvg)

    Next sSeasonKey
  End Sub

#End Region
#Region "CSeasonalityStats"
  ''' <summary>
  ''' Maps each stat to a fixed early date, all earlier than the cutoff the loops test, so stats can
  ''' share a date-keyed list with yields and sort before them. Period values are cast to this enum
  ''' to reach the date of the average.
  ''' </summary>
  Private Shared Function SeasonalityStatKey(ByVal nStat As enuSeasonalityStats) As Date
    Select Case nStat
      Case enuSeasonalityStats.enuQuarterly
        Return #1/1/1900#
      Case enuSeasonalityStats.enuMonthly
        Return #1/2/1900#
      Case enuSeasonalityStats.enuWeekOfYear
        Return #1/3/1900#
      Case enuSeasonalityStats.enuWeekOfQuarter
        Return #1/4/1900#
      Case enuSeasonalityStats.enuDayOfMonth
        Return #1/5/1900#
      Case enuSeasonalityStats.enuDayOfWeek
        Return #1/6/1900#
      Case enuSeasonalityStats.enuHourOfDay
        Return #1/7/1900#
      Case enuSeasonalityStats.enuHourOfWeek
        Return #1/8/1900#
      Case enuSeasonalityStats.enuZScore
        Return #1/9/1900#
      Case enuSeasonalityStats.enuNormalized
        Return #1/10/1900#
      Case enuSeasonalityStats.enuDirectional
        Return #1/11/1900#
      Case enuSeasonalityStats.enuStdDev
        Return #1/12/1900#
      Case Else
        Throw New ApplicationException("Invalid seasonality stat: " & nStat)
    End Select

  End Function

  ''' <summary>
  ''' Stores the share of dated yields at or above 0, kept as is when it is at least 0.5 and as
  ''' share minus 1 otherwise; 2 up out of 5 gives 0.4 - 1 = -0.6.
  ''' </summary>
  Private Shared Sub CalculateStatsDirectional(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)), ByVal nPeriod As enuSeasonalityPeriodicity)
    Dim fValue As Single
    Dim fYield As Single
    Dim fSumPositive As Single
    Dim lNumData As Integer

    Dim sSeasonKey As String
    Dim dDateSeasonKey As Date
    For Each sSeasonKey In colData.Keys

      fSumPositive = 0
      lNumData = 0

      For Each dDateSeasonKey In colData(sSeasonKey).Keys
        If dDateSeasonKey < #1/1/1901# Then Continue For
        fYield = colData(sSeasonKey)(dDateSeasonKey)
        lNumData += 1
        fSumPositive += modUtility.TIIf(fYield >= 0, 1, 0)
      Next dDateSeasonKey
      fValue = fSumPositive / lNumData
      fValue = modUtility.TIIf(fValue >= 0.5, fValue, fValue - 1)
      colData(sSeasonKey).Add(SeasonalityStatKey(enuSeasonalityStats.enuDirectional), fValue)

    Next sSeasonKey

  End Sub

  ''' <summary>
  ''' Divides each key's average by Total's average, so 0.01 / 0.04 gives 0.25, and Total itself
  ''' gets 1 when its average is nonzero. The step is skipped when Total's average is 0. The indexer
  ''' assignment either adds or replaces the entry.
  ''' </summary>
  Private Shared Sub CalculateStatsNormalized(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)), ByVal dStart As Date, ByVal dEnd As Date, ByVal nPeriod As enuSeasonalityPeriodicity)
    Dim fNorm As Single
    Dim dtSeasonalityStartDate As Date

    dtSeasonalityStartDate = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))
    Dim sSeasonKey As String

    For Each sSeasonKey In colData.Keys

      If colData.ContainsKey(sSeasonKey) AndAlso colData(sSeasonKey).ContainsKey(dtSeasonalityStartDate) AndAlso colData.Item("Total")(dtSeasonalityStartDate) <> 0 Then
        fNorm = colData(sSeasonKey)(dtSeasonalityStartDate) / colData("Total")(dtSeasonalityStartDate)
        colData(sSeasonKey)(SeasonalityStatKey(enuSeasonalityStats.enuNormalized)) = fNorm
      End If
    Next
  End Sub

  ''' <summary>
  ''' Computes the sample standard deviation of each key's dated yields, skipping NaN and
  ''' infinities, then a z-score equal to the stored average times the square root of the count over
  ''' the deviation. It must run after CalculateStatsAverage, whose entry it reads.
  ''' </summary>
  Private Shared Sub CalculateStatsMath(ByVal colData As Generic.SortedList(Of String, Generic.SortedList(Of Date, Single)), ByVal dStart As Date, ByVal dEnd As Date, ByVal nPeriod As enuSeasonalityPeriodicity)

    Dim iYears() As Single
    Dim fStd() As Single
    Dim fdev As Single
    Dim fZScore As Single
    Dim oMath As New CIndicatorLib
    Dim dSeasonKey As Date

    Dim sSeasonKey As String
    Dim lNumData As Integer
    Dim dDateSeasonKeyParent As Date

    dSeasonKey = SeasonalityStatKey(CType(nPeriod, enuSeasonalityStats))

    For Each sSeasonKey In colData.Keys

      ReDim iYears(100)
      lNumData = 0

      For Each dDateSeasonKeyParent In colData(sSeasonKey).Keys
        If dDateSeasonKeyParent < #1/1/1901# Then Continue For

        If Not Single.IsNaN(colData(sSeasonKey)(dDateSeasonKeyParent)) AndAlso Not Single.IsInfinity(colData(sSeasonKey)(dDateSeasonKeyParent)) Then
          If iYears.Length <= lNumData Then
            ReDim Preserve iYears(lNumData + 100)
          End If
          iYears(lNumData) = colData(sSeasonKey)(dDateSeasonKeyParent)
          lNumData += 1
        End If
      Next

      ReDim Preserve iYears(lNumData - 1)

      If oMath.indStdDevSample(0, lNumData, iYears, lNumData, fStd) Then
        fdev = fStd(lNumData - 1)
        colData(sSeasonKey).Add(SeasonalityStatKey(enuSeasonalityStats.enuStdDev), fdev)
        fZScore = colData(sSeasonKey).Item(dSeasonKey) * Math.Sqrt(lNumData) / fdev
        colData(sSeasonKey).Add(SeasonalityStatKey(enuSeasonalityStats.enuZScore), fZScore)
      End If

    Next sSeasonKey
  End Sub
#End Region
#End Region
#End Region
End Class
