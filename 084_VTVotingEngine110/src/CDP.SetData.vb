' Holds one symbol's bar series in parallel arrays (prices, volume, open interest, dates and TBO
' values) and lets callers replace, rescale, trim and recompute it. Writers hold the
' ReaderWriterLock moDataLock exclusively, while TBO reads share it. Writers record mdLastUpdated,
' and several also set mbDirty. UpdateCalculations runs the attached calculations in UpdateOrder
' so later ones can read earlier results, and GetPivotPointForDate reads zigzag turning points
' either from the cached calculation or from one recomputed on a temporarily shortened series.
' Child series live in mcolChildDPs under PCKey keys, and the shared CalcAlignedDateOffset labels
' a bar's position inside a higher period.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor
Imports VTIndi110
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports VTDataStoreAPI110.CDataConnectionBase
Imports VTDataStoreAPI110.modDBStoreResource
Imports VTVotingEngineResource110.modVotingEngineResources

Partial Public Class CDP
    Inherits COTDPBase
    Implements System.IDisposable

#Region "Class Data"


#End Region

#Region "Public Properties and Methods"

    ''' <summary>
    ''' Stores one bar's date at index nRec under the writer lock; nRec must already lie inside
    ''' madDate, otherwise the IndexOutOfRangeException goes through the filter below. dDate is
    ''' ByRef but only read.
    ''' </summary>
    Public Overrides Sub SetDate(ByVal nRec As Integer, ByRef dDate As Date)
        Dim sNativeStack As String = String.Empty
        Try

            ' The lock is taken before the inner Try so that a timeout, which ReaderWriterLock
            ' reports as an ApplicationException, never reaches ReleaseWriterLock for a lock that
            ' was not held; every locked member below follows the same pattern.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                madDate(nRec) = dDate
                mbDirty = True
                mdLastUpdated = Date.Now
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the record count and resizes the arrays to match, all under the writer lock.
    ''' </summary>
    Public Overrides Sub SetNumRec(ByVal lNumRec As Integer)
        Dim sNativeStack As String = String.Empty
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                ' When shrinking, the count is lowered before ResizeArrays runs, so mlNumRec is
                ' never larger than the requested size while the arrays change; when growing, it
                ' is raised only after the resize.
                If lNumRec < mlNumRec Then
                    mlNumRec = lNumRec
                End If
                ResizeArrays(True, lNumRec)
                mlNumRec = lNumRec
                mdLastUpdated = Date.Now
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub
    ''' <summary>
    ''' Overwrites all six price fields of one existing bar; nRec must lie inside every array.
    ''' madDate and malTBO are not touched.
    ''' </summary>
    Public Overrides Sub SetPrice(ByVal nRec As Integer, _
        ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, _
            ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
        Dim sNativeStack As String = String.Empty
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mafOpenInt(nRec) = fOpenInt

                mafHigh(nRec) = fHigh
                mafOpen(nRec) = fOpen
                mafLow(nRec) = fLow
                mafClose(nRec) = fClose
                mafVolume(nRec) = fVolume
                mbDirty = True
                mdLastUpdated = Date.Now
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the whole series in one step. The arrays are stored by reference, not copied, so
    ''' later changes the caller makes to them show up in this object; lNumRec is not checked
    ''' against their lengths.
    ''' </summary>
    Public Overrides Sub SetPriceArr(ByVal lNumRec As Integer, _
        ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, _
        ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)
        Dim sNativeStack As String = String.Empty
        Try
            ' Nothing arrays are rejected only when lNumRec is above zero; with lNumRec 0 or
            ' below, any of them may be Nothing, which leaves an empty series.
            If lNumRec > 0 AndAlso _
               (afOpen Is Nothing Or afHigh Is Nothing Or afLow Is Nothing Or _
                 afClose Is Nothing Or afVolume Is Nothing Or adDate Is Nothing Or afOpenInt Is Nothing) Then
                Throw New ArgumentException("SetPriceArr: arrays cannot be Nothing!")
            End If

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If lNumRec < mlNumRec Then
                    mlNumRec = lNumRec
                End If

                mafClose = afClose
                mafOpen = afOpen
                mafHigh = afHigh
                mafLow = afLow
                mafVolume = afVolume
                madDate = adDate
                mafOpenInt = afOpenInt

                ' malTBO belonged to the previous bars, so it is dropped; until it is assigned
                ' again, TBO reads and writes index Nothing and fail.
                malTBO = Nothing

                mlNumRec = lNumRec
                mdLastUpdated = Date.Now
                ' mdLastOptionChainSorted is reset here and in AdjustDPDataWithPriceModifier,
                ' whenever the prices are replaced or rescaled.
                mdLastOptionChainSorted = Nothing
                mbDirty = True
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)

        End Try

    End Sub
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Dim sNativeStack As String = String.Empty
            Try
                SymbolType = mnSymbolType
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Reads one entry of malTBO under the reader lock, so it runs alongside other readers but
    ''' waits for any writer.
    ''' </summary>
    Public Overrides Property TBO(ByVal nRec As Integer) As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                moDataLock.AcquireReaderLock(TIMEOUT)
                Try
                    TBO = malTBO(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try

        End Get
        Set(ByVal Value As Integer)
            ' Unlike the getter, the setter has no handler, so a lock timeout or a bad index
            ' reaches the caller directly.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                malTBO(nRec) = Value
                mbDirty = True
                mdLastUpdated = Date.Now
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        End Set
    End Property
    Public Overrides ReadOnly Property TradePeriodPC() As INSTradePeriodPC
        Get
            Dim sNativeStack As String = String.Empty
            Try
                TradePeriodPC = moTradePeriodPC
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Runs every attached calculation from lStartRec onward and then sorts the option chain, all
    ''' while holding the writer lock so no reader sees a half-updated set of results.
    ''' </summary>
    Public Overrides Sub UpdateCalculations(ByVal lStartRec As Integer)
        Dim sNativeStack As String = String.Empty
        Try
            Dim oCalc As CCalculationsBase
            Dim colCalcSorted As SortedList
            Dim lCalc As Integer

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                'Update calcs in UpdateOrder to ensure when a calc is updated the ones before it 
                '  have been updated.


                'Add the calculations to a sorted list according to their calc order
                colCalcSorted = New SortedList
                For lCalc = 0 To mcolCalculations.Count - 1
                    oCalc = CType(mcolCalculations.GetByIndex(lCalc), CCalculationsBase)
                    ' The key is a string, so UpdateOrder is zero-padded to make it sort by
                    ' number: "0000000002_..." comes before "0000000010_...". The UniqueID suffix keeps calcs with
                    ' the same UpdateOrder from colliding, because SortedList.Add throws on a
                    ' duplicate key.
                    colCalcSorted.Add(CInt(oCalc.UpdateOrder).ToString("D10") & "_" & oCalc.UniqueID, oCalc)
                Next

                ' Values come out in key order, so a calc with UpdateOrder 3 runs before one with
                ' 12. Calculate runs while this thread holds the writer lock; if a calc calls back
                ' into locked members of Me on the same thread, ReaderWriterLock lets that thread
                ' re-enter.
                For Each oCalc In colCalcSorted.Values
                    oCalc.Calculate(Me, lStartRec)
                Next
                ' Runs after every calc and still inside the writer lock.
                SortOptionChain(False)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub


    Public Overrides Function GetSymbolObject() As INSSymbol
        Dim sNativeStack As String = String.Empty
        Try
            ' Delegates to the manager, passing this CDP so it can resolve the symbol.
            GetSymbolObject = moDPMgr.GetSymbolObject(Me)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Stores the symbol identity and fetches a new moTradePeriodPC only when the current one
    ''' cannot be reused; no lock is taken here.
    ''' </summary>
    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sNativeStack As String = String.Empty
        Try

            ' A new trade period is fetched when none exists yet, when country or exchange differs
            ' from the stored value ignoring case, or, for a non-time-based periodicity, when the
            ' symbol differs. Changing "abc" to "ABC" on the same exchange keeps the existing one.
            ' The comparisons need the old fields, which is why those are assigned afterwards.
            If moTradePeriodPC Is Nothing OrElse _
                    String.Compare(sCountry, msCountry, True) <> 0 OrElse _
                    String.Compare(sExchange, msExchange, True) <> 0 OrElse _
                    (CPeriod.IsNonTimeBased(moPeriod.Periodicity) AndAlso String.Compare(sSymbol, msSymbol, True) <> 0) Then
                'For non time based set symbol with each new symbol
                moTradePeriodPC = moDPMgr.GetTradePeriod(sSymbol, sCountry, sExchange, moPeriod.Periodicity, moPeriod.Compression)
            End If

            msSymbol = sSymbol
            msCountry = sCountry
            msExchange = sExchange
            mnSymbolType = nSymbolType
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub


    Public Overrides Function GetDPMgr() As IOTDPMgr
        Dim sNativeStack As String = String.Empty
        Try
            GetDPMgr = moDPMgr
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    ''' <summary>
    ''' Returns the turning-point value for the bar dated dMarketDate, or -1 when there is no data
    ''' or the date is not found; a logged exception yields 0, the Integer default.
    ''' </summary>
    Public Overrides Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer 'Supports cachine
        Dim sNativeStack As String = String.Empty
        Dim lIndex As Integer
        Dim lNumRec As Integer
        Dim oZZ As CCalculationsBase
        Dim laPoints(0) As Single
        Dim laBounds() As Single = laPoints

        Try
            ' A writer lock rather than a reader lock is needed because the historical path below
            ' temporarily changes mlNumRec.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If mlNumRec = 0 Then
                    Return -1
                'Get the Index by just accessing the last record in date array. 
                '  If date the same then skip the FindRecordByDate for most current case
                ElseIf madDate(mlNumRec - 1).CompareTo(dMarketDate) = 0 Then
                    lIndex = mlNumRec - 1
                Else
                    lIndex = FindRecordByDate(dMarketDate)
                End If


                If lIndex < 0 Then 'we did not find it
                    Return -1
                ElseIf lIndex = mlNumRec - 1 Then

                    ' For the latest bar, the calculation from GetDPCalculation is used, which is
                    ' where caching applies; laBounds is a one-element array that aliases
                    ' laPoints.
                    oZZ = GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermShort, laBounds)
                Else 'Compute and return a pivot points by viewing current data at time of calculation

                    ' For an older bar, a fresh zigzag is computed so the result reflects only the
                    ' data up to that date and not later bars that could move the turning points.
                    oZZ = New CCalc_DPZigZags

                    'call calculate on the zigzag for only up to this point as if
                    ' show future ZZ option if false (don't look forward and assess pivot point)
                    Dim lTempNumRec As Integer = mlNumRec

                    ' Shrinking mlNumRec makes the zigzag see records 0 to lIndex only; for lIndex
                    ' 4 of 20 records, it sees 5. The Finally restores 20 even if Calculate
                    ' throws.
                    mlNumRec = lIndex + 1
                    Try
                        'call calculate on the zigzag for only up to this point
                        oZZ.Calculate(Me, 0)
                    Finally
                        mlNumRec = lTempNumRec
                    End Try
                End If

                ' Peak reads the high turning point and valley the low one; any other type takes
                ' the larger of the two, so low 40 and high 45 gives 45.
                If nPivotPointType = enuPivotPointType.enuPeak Then
                    lNumRec = oZZ.IntegerData(CCalculationsBase.ePoints.HighTurningPoint, lIndex)
                ElseIf nPivotPointType = enuPivotPointType.enuValley Then
                    lNumRec = oZZ.IntegerData(CCalculationsBase.ePoints.LowTurningPoint, lIndex)
                Else
                    lNumRec = Math.Max(oZZ.IntegerData(CCalculationsBase.ePoints.LowTurningPoint, lIndex), oZZ.IntegerData(CCalculationsBase.ePoints.HighTurningPoint, lIndex))
                End If

                GetPivotPointForDate = lNumRec
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    'Modifies the value of the underlying data by a certain factor
    Public Overrides Sub AdjustDPDataWithPriceModifier(ByVal fPriceModifier As Single)
        ' Multiplies open, high, low and close of every current record by fPriceModifier, so 0.5
        ' turns a close of 100 into 50; volume, open interest, dates and TBO are left alone, and
        ' the calculations are not re-run.
        Dim sNativeStack As String = String.Empty
        Dim lIndex As Integer
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If mlNumRec = 0 Then
                    Return
                End If

                For lIndex = 0 To mlNumRec - 1
                    mafClose(lIndex) *= fPriceModifier
                    mafHigh(lIndex) *= fPriceModifier
                    mafLow(lIndex) *= fPriceModifier
                    mafOpen(lIndex) *= fPriceModifier
                Next lIndex
                mdLastUpdated = Date.Now
                mdLastOptionChainSorted = Nothing
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    'Removes all the values past the passed date in the underlying dp
    Public Overrides Function ReduceDataByEndDate(ByVal dEndDate As Date) As Boolean
        ' Trims the series so the record found for dEndDate becomes the last one. Returns False
        ' when the series is empty, when its last date is before dEndDate so nothing lies past it,
        ' or when FindRecordByDate gives a negative index.
        Dim sNativeStack As String = String.Empty
        Dim lIndex As Integer
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If mlNumRec = 0 Then
                    Return False
                End If

                If madDate(mlNumRec - 1) < dEndDate Then
                    Return False
                End If
                lIndex = FindRecordByDate(dEndDate)
                ' False is returned when the date is not found (< 0). In that case nothing is
                ' trimmed.
                If lIndex < 0 Then
                    Return False
                End If


                'Set the next record to be added as the found index record
                If lIndex + 1 = mlNumRec Then
                    ' The series already ends at that record, so True is returned without
                    ' resizing.
                    Return True
                End If

                ' With 10 records and dEndDate at index 6, this leaves mlNumRec 7 and arrays of
                ' length 7.
                mlNumRec = lIndex + 1
                ResizeArrays(True, mlNumRec)
                Return True
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    'Removes all the values starting at the beginning of the underlying data pack to the date (Exclusive) 
    Public Overrides Function ReduceDataByStartDate(ByVal dStartDate As Date) As Boolean
        ' Returns False when the series is empty, when its first date is after dStartDate, or when
        ' the date is not found.
        Dim sNativeStack As String = String.Empty
        Dim lIndex As Integer
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If mlNumRec = 0 Then
                    Return False
                End If

                If madDate(0) > dStartDate Then
                    Return False
                End If
                lIndex = FindRecordByDate(dStartDate)
                ' An index of 0 means dStartDate is already the first record, so there is nothing
                ' before it to remove and False is returned.
                If lIndex <= 0 Then
                    Return False
                End If


                ' The argument is the number of records from the found index to the end, so 10
                ' records with the date at index 3 pass 7; ReduceData's result is returned as is.
                Return ReduceData(mlNumRec - lIndex)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    Public Function TryGetChildDP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer, ByRef oChildDP As CDP) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            ' The key is whatever PCKey builds from periodicity, compression and offset, the same
            ' key AddChildDP and RemoveChildDP use; a logged exception makes this return False.
            Return mcolChildDPs.TryGetValue(PCKey(nPeriodicity, nCompression, nOffset), oChildDP)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    Public Function ContainsChildDP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            Return mcolChildDPs.ContainsKey(PCKey(nPeriodicity, nCompression, nOffset))
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Builds a child with base periodicity enuPeriodInvalid and base compression 1, then stores it
    ''' under its key, replacing any existing entry. If CreateChildDP returns Nothing, the old entry
    ''' is still removed and Nothing is returned.
    ''' </summary>
    Public Function AddChildDP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer, ByVal bLabelUpperInterval As Boolean) As CDP
        Dim sNativeStack As String = String.Empty
        Try
            Dim oChildDP As CDP
            Dim sKey As String = PCKey(nPeriodicity, nCompression, nOffset)

            oChildDP = CreateChildDP(nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1, nOffset, bLabelUpperInterval)

            If mcolChildDPs.ContainsKey(sKey) Then mcolChildDPs.Remove(sKey)
            If Not oChildDP Is Nothing Then mcolChildDPs.Add(sKey, oChildDP)

            Return oChildDP
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    Public Sub RemoveChildDP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer)
        Dim sNativeStack As String = String.Empty
        Try
            Dim sKey As String = PCKey(nPeriodicity, nCompression, nOffset)

            ' An absent key is ignored, so removing a child that was never added does nothing.
            If mcolChildDPs.ContainsKey(sKey) Then mcolChildDPs.Remove(sKey)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

#End Region

#Region "Align a Daily CDP to a higher period end point"

    ''' <summary>
    ''' Shared. Measures how far dAlignToDate lies, in oDP's base units, from the trade date that
    ''' oAlignPeriod's trade period assigns to it, returns that offset, and sets nKey and
    ''' sSignalsName to a label for that position.
    ''' </summary>
    Public Overloads Shared Function CalcAlignedDateOffset(ByVal oDP As CDP, ByVal dAlignToDate As Date, ByVal oAlignPeriod As CPeriod, ByVal bUpperIntervalLabel As Boolean, ByRef nKey As Integer, ByRef sSignalsName As String) As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Dim dAlignedDate As Date
            Dim dPrevAlignedDate As Date
            Dim oDayOfWeek As DayOfWeek
            Dim lOffset As Integer
            Dim iOffset As Integer
            Dim iNewOffset As Integer
            Dim oTradePeriodPC As INSTradePeriodPC
            ' Without a base periodicity, the align period is built on daily bars of compression
            ' 1.
            If oAlignPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(oDP.Symbol, oDP.Country, oDP.Exchange, oAlignPeriod.Periodicity, oAlignPeriod.Compression, enuPeriodicity.enuPeriodDaily, 1, enuNSTimeZone.enuTZInvalid, lOffset, oDP.Periodicity, True, Nothing)
            Else
                oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(oDP.Symbol, oDP.Country, oDP.Exchange, oAlignPeriod.Periodicity, oAlignPeriod.Compression, oAlignPeriod.BasePeriodicity, oAlignPeriod.BaseCompression, enuNSTimeZone.enuTZInvalid, lOffset, oDP.Periodicity, True, Nothing)
            End If
            dPrevAlignedDate = oTradePeriodPC.MakeTradeDate(dAlignToDate)
            ' lOffset is reused here for the bar count; multiplying it by the compression gives
            ' base units, so 3 bars of a 5-minute series give 15.
            lOffset = oDP.TradePeriodPC.NumTradeBarsBetween(dPrevAlignedDate, dAlignToDate)
            iOffset = lOffset * oDP.Compression
            ' For a daily series aligned to single weeks, the key is a weekday: offset 2 gives 1 +
            ' 2 = 3, Wednesday, and sSignalsName "Wed".
            If oAlignPeriod.Periodicity = enuPeriodicity.enuPeriodWeekly AndAlso oAlignPeriod.Compression = 1 AndAlso oDP.Periodicity = enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                'handle Day of Week here
                oDayOfWeek = CType(1 + iOffset, DayOfWeek)

                ' An upper label steps one day back; when that lands on Saturday or Sunday, as
                ' offset 0 does (Monday back to Sunday), Friday is used instead.
                If bUpperIntervalLabel Then
                    oDayOfWeek -= 1
                    If oDayOfWeek = DayOfWeek.Sunday OrElse oDayOfWeek = DayOfWeek.Saturday Then oDayOfWeek = DayOfWeek.Friday
                End If
                nKey = oDayOfWeek
                sSignalsName = oDayOfWeek.ToString().Substring(0, 3)
            ElseIf oAlignPeriod.Periodicity = oDP.Periodicity Then
                ' With the same periodicity, the upper label is one compression step earlier and
                ' wraps at the start of the align bar; align compression 60 with series
                ' compression 5 and offset 0 gives -5, which wraps to 55.
                If bUpperIntervalLabel Then
                    'Determine Upper ID
                    iNewOffset = iOffset - oDP.Compression
                    If iNewOffset < 0 Then
                        iNewOffset = CShort(oAlignPeriod.Compression - oDP.Compression)
                    End If
                Else
                    iNewOffset = iOffset
                End If

                sSignalsName = oAlignPeriod.ShortDescriptionTL & " + " & iNewOffset
                nKey = iNewOffset
            Else
                ' With different periodicities, a negative upper offset is replaced by counting
                ' oDP bars up to the next aligned trade date and taking one compression step less;
                ' an align bar spanning 5 daily bars of compression 1 gives 4.
                If bUpperIntervalLabel Then
                    'Determine Upper ID
                    iNewOffset = iOffset - oDP.Compression
                    If iNewOffset < 0 Then
                        dAlignedDate = oTradePeriodPC.NextTradeDate(dPrevAlignedDate)
                        Dim iDPOffSet As Integer = oDP.TradePeriodPC.NumTradeBarsBetween(dPrevAlignedDate, dAlignedDate) * oDP.Compression
                        iNewOffset = iDPOffSet - oDP.Compression
                    End If
                Else
                    iNewOffset = iOffset
                End If
                sSignalsName = oAlignPeriod.ShortDescriptionTL & " + " & iNewOffset
                nKey = iNewOffset
            End If

            ' The unadjusted iOffset is returned even when an upper label was used, and the
            ' adjusted value lives only in nKey; after a logged exception, 0 is returned and the
            ' ByRef outputs keep whatever was set before the failure.
            CalcAlignedDateOffset = iOffset
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

#End Region


End Class
