Imports System.Runtime.InteropServices
Imports System.Xml

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Holds one optionable's live call and put chains, its historical and synthetic contracts, and its
''' dated history of volatility model records. The live chains and everything derived from them
''' share the lock on moCallChain. The historical chains share the lock on moHistCallChain. History
''' records and the call and put parameters share the lock on moHistoryLock.
''' </summary>
Public Class COptionable
   Implements IOptionable

   ''' <summary>
   ''' When this is above zero, ClearTempCache leaves the caches in place unless it is forced.
   ''' </summary>
   Friend RefCount As Integer

   Private msSymbol As String
   Private msCountry As String
   Private msExchange As String
   Private mbSupportOptions As Boolean
   Private mbHasWeeklyOptions As Boolean

   Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String)
      msSymbol = sSymbol
      msCountry = sCountry
      msExchange = sExchange
      moCallChain = New SortedList(Of String, IOptionContract)
      moPutChain = New SortedList(Of String, IOptionContract)
      moHistCallChain = New SortedList(Of String, IOptionContract)
      moHistPutChain = New SortedList(Of String, IOptionContract)
      mcolContracts = New Dictionary(Of String, IOptionContract)
      matHistory = New TypeOptionableHistoryRecord() {}
      mnSortField = IOptionable.enuSortingField.[Default]
   End Sub

   ''' <summary>
   ''' Must stay sorted by ascending date, because every lookup binary-searches it by date. Between
   ''' BeginAddHistory and EndAddHistory, the slots past mnNumRecords hold default records.
   ''' </summary>
   Private matHistory() As TypeOptionableHistoryRecord
   Private mnNumRecords As Integer
   Private mbHistoryLoaded As Boolean
   Private ReadOnly moHistoryLock As New Object

   ''' <summary>
   ''' A non-zero VolSum in these parameters makes OptionPriceEx use them in place of the dated
   ''' history record.
   ''' </summary>
   Private mtCallParams As TypeIVParamsDouble
   Private mtPutParams As TypeIVParamsDouble

   ''' <summary>
   ''' Keyed by contract symbol, so the enumeration order is symbol order and not strike or date
   ''' order. A second Add with the same symbol throws.
   ''' </summary>
   Private moCallChain As SortedList(Of String, IOptionContract)
   Private moPutChain As SortedList(Of String, IOptionContract)
   Private mfUnderlyingPrice As Single
   Private mfInterestRate As Single

   Private mdUpdated As Date

   Private mdMostRecentQuoteTime As Date

   ''' <summary>
   ''' A sorted copy of the call chain that holds the same contract objects. It counts as current
   ''' only while its length equals moCallChain.Count.
   ''' </summary>
   Private moSortedCall() As IOptionContract
   Private moSortedPut() As IOptionContract

   ''' <summary>
   ''' Expiration groups built on first request and reused until ClearChain sets them to Nothing.
   ''' </summary>
   Private moSortedCallByDate As SortedList(Of Date, IOptionContract())
   Private moSortedPutByDate As SortedList(Of Date, IOptionContract())

   ''' <summary>
   ''' Caches GetContractsByInTheMoney results by a text key of their arguments. Nothing results are
   ''' cached too.
   ''' </summary>
   Private mcolContracts As Dictionary(Of String, IOptionContract)

   Private mnSortField As IOptionable.enuSortingField
   Private moComparer As IComparer
   ''' <summary>
   ''' Set when the sort field changes or the sorted arrays are rebuilt. Cleared once a sort with a
   ''' known comparer has run.
   ''' </summary>
   Private mbResort As Boolean

   ''' <summary>
   ''' Historical and synthetic contracts, keyed by symbol. When a symbol repeats, the first entry
   ''' is kept.
   ''' </summary>
   Private moHistCallChain As SortedList(Of String, IOptionContract)
   Private moHistPutChain As SortedList(Of String, IOptionContract)

   Private moHistSortedCall() As IOptionContract
   Private moHistSortedPut() As IOptionContract

   ''' <summary>
   ''' Returns, for each requested date, the call or put volume sum from the latest history record
   ''' on or before that date. Dates before the first record give 0. With no records, or no dates,
   ''' the array is all zeros or empty.
   ''' </summary>
   Public Function VolumeSum(ByVal bCall As Boolean, ByVal adDates As Date()) As Single() Implements IOptionable.VolumeSum

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer
      Dim anSum() As Single
      Dim nDate As Integer

      Try

         ' History is loaded on demand only when the module is authorized. Otherwise the sums come
         ' from whatever history is already held.
         If goSecurity.AuthorizedOptionsModule2 Then
            If mbHistoryLoaded = False Then
               COptionsDataManager.LoadOptionableHistory(Me)
            End If
         End If

         SyncLock (moHistoryLock)

            ReDim anSum(adDates.Length - 1)

            ' This returns the zero-filled array rather than Nothing, so callers can always index
            ' it by date position.
            If mnNumRecords = 0 Then
               Return anSum
            End If

            For nDate = 0 To adDates.Length - 1

               ' Array.BinarySearch compares each record with the Date, so it gives correct
               ' results only while the records are in ascending date order.
               nWhere = Array.BinarySearch(matHistory, adDates(nDate))
               If nWhere < 0 Then
                  ' A miss returns the complement of the next later record's index. Not turns that
                  ' into the insertion point, and minus one gives the last record dated before the
                  ' request. For records dated the 1st, 3rd and 5th, searching the 4th returns Not
                  ' 2, which gives index 1, the record for the 3rd.
                  nWhere = (Not nWhere) - 1
               End If

               ' The request is earlier than the first record, so there is no sum to report.
               If nWhere < 0 Then
                  anSum(nDate) = 0.0!
               Else
                  If bCall Then
                     anSum(nDate) = matHistory(nWhere).tParamsCalls.VolSum
                  Else
                     anSum(nDate) = matHistory(nWhere).tParamsPuts.VolSum
                  End If
               End If

            Next nDate

         End SyncLock

         Return anSum

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         ' The function then returns Nothing. Exceptions that the filter rejects propagate to the
         ' caller.
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   ''' Same lookup as VolumeSum, but it reads the open-interest sums. Dates before the first record
   ''' give 0.
   ''' </summary>
   Public Function OpenInterestSum(ByVal bCall As Boolean, ByVal adDates As Date()) As Single() Implements IOptionable.OpenInterestSum

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer
      Dim anSum() As Single
      Dim nDate As Integer

      Try

         If goSecurity.AuthorizedOptionsModule2 Then
            If mbHistoryLoaded = False Then
               COptionsDataManager.LoadOptionableHistory(Me)
            End If
         End If

         SyncLock (moHistoryLock)

            ReDim anSum(adDates.Length - 1)

            If mnNumRecords = 0 Then
               Return anSum
            End If

            For nDate = 0 To adDates.Length - 1

               nWhere = Array.BinarySearch(matHistory, adDates(nDate))
               If nWhere < 0 Then
                  nWhere = (Not nWhere) - 1
               End If

               If nWhere < 0 Then
                  anSum(nDate) = 0.0!
               Else
                  If bCall Then
                     anSum(nDate) = matHistory(nWhere).tParamsCalls.OISum
                  Else
                     anSum(nDate) = matHistory(nWhere).tParamsPuts.OISum
                  End If
               End If

            Next nDate

         End SyncLock

         Return anSum

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   '''   Returns the first date (earliest) for which this optionable has data.
   ''' </summary>
   Public ReadOnly Property HistoryStartDate As Date Implements IOptionable.HistoryStartDate

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            SyncLock (moHistoryLock)
               ' With no records, this returns Nothing, which for a Date is its default value and
               ' not a real trading date.
               If mnNumRecords <= 0 Then
                  Return Nothing
               End If

               Return matHistory(0).Date
            End SyncLock

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get
   End Property

   ''' <summary>
   ''' Copies into tModeledData the latest history record on or before dDate. Passing Nothing for
   ''' dDate selects the newest record. Returns False and leaves tModeledData unchanged when there
   ''' are no records or the date is earlier than the first record.
   ''' </summary>
   Public Function GetModeledDataRecord(ByVal dDate As Date, ByRef tModeledData As TypeOptionableHistoryRecord) As Boolean Implements IOptionable.GetModeledDataRecord

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer

      Try
         ' ***********************************************************
         ' * Locate the closest history record with the right date.
         ' * This assumes that the history records are in sorted
         ' * ascending order.
         ' ***********************************************************
         SyncLock (moHistoryLock)

            ' A default Date selects the last record instead of searching.
            If dDate = Nothing Then
               nWhere = mnNumRecords - 1
            Else
               nWhere = Array.BinarySearch(matHistory, dDate)
               If nWhere < 0 Then
                  nWhere = (Not nWhere) - 1
               End If
            End If

            ' This covers an empty history, where nWhere is -1, and a date before the first
            ' record.
            If nWhere < 0 OrElse nWhere >= mnNumRecords Then
               Return False
            End If

            tModeledData = matHistory(nWhere)
            Return True

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   ''' Returns the position of the matching contract in the symbol-ordered chain, not in the sorted
   ''' arrays, or -1 when there is none.
   ''' </summary>
   Public Function GetIndexOf( _
      ByVal fStrike As Single, _
      ByVal dExpDate As Date, _
      ByVal bCall As Boolean) As Integer Implements IOptionable.GetIndexOf

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moCallChain)

            If bCall Then
               Return GetIndexOfInChain(moCallChain, fStrike, dExpDate, bCall)
            Else
               Return GetIndexOfInChain(moPutChain, fStrike, dExpDate, bCall)
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   Private Function GetIndexOfInChain( _
      ByVal oChain As SortedList(Of String, IOptionContract), _
      ByVal fStrike As Single, _
      ByVal dExpDate As Date, _
      ByVal bCall As Boolean) As Integer

      Dim nLoop As Integer

      If oChain Is Nothing Then
         Return (-1) ' not available
      End If

      ' This is a linear scan. The strike must match exactly, as a Single value, and only the date
      ' part of the expiration is compared.
      For nLoop = 0 To oChain.Count - 1
         Dim oContract As IOptionContract = oChain(oChain.Keys(nLoop))
         If oContract.Contract.StrikePrice = fStrike AndAlso _
            oContract.Contract.Call = bCall Then

            If oContract.Contract.ExpirationDate.Date = dExpDate.Date Then
               Return nLoop
            End If

         End If
         oContract = Nothing
      Next

      Return (-1)

   End Function


#Region " Optionable Interface "

   Public Property SupportsOptions() As Boolean Implements IOptionable.SupportsOptions

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            Return mbSupportOptions

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

      Set(ByVal Value As Boolean)
         mbSupportOptions = Value
      End Set

   End Property

   Public ReadOnly Property HasWeeklyOptions() As Boolean Implements IOptionable.HasWeeklyOptions

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            Return mbHasWeeklyOptions

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

   End Property

   Public ReadOnly Property Symbol() As String

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            Return msSymbol

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

   End Property

   Public ReadOnly Property Country() As String

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            Return msCountry

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

   End Property

   Public ReadOnly Property Exchange() As String

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            Return msExchange

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

   End Property

   ''' <summary>
   ''' Returns the sorted array only while its length still matches the chain. Otherwise it returns
   ''' the chain's values in symbol order. Either result is the internal collection and not a copy.
   ''' After a caught exception the result is Nothing.
   ''' </summary>
   Public ReadOnly Property Chain( _
      ByVal bCall As Boolean) As System.Collections.Generic.IList(Of IOptionContract) _
      Implements IOptionable.Chain

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim oRet As System.Collections.Generic.IList(Of IOptionContract)
         Try

            SyncLock (moCallChain)

               If bCall Then
                  If Not (moSortedCall Is Nothing) AndAlso _
                     moSortedCall.Length = moCallChain.Count Then
                     oRet = moSortedCall
                  Else
                     oRet = moCallChain.Values
                  End If
               Else
                  If Not (moSortedCall Is Nothing) AndAlso _
                     moSortedPut.Length = moPutChain.Count Then
                     oRet = moSortedPut
                  Else
                     oRet = moPutChain.Values
                  End If
               End If

            End SyncLock

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return oRet

      End Get
   End Property

   ''' <summary>
   ''' Both sides must hold at least one contract. A chain with only calls or only puts counts as no
   ''' chain.
   ''' </summary>
   Public ReadOnly Property HasChain() As Boolean Implements IOptionable.HasChain

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim bRet As Boolean
         Try

            SyncLock (moCallChain)

               bRet = moPutChain.Count > 0 AndAlso moCallChain.Count > 0

            End SyncLock

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return bRet

      End Get
   End Property

   ''' <summary>
   ''' Replaces the destination's live chain with this one's contracts. The contract objects are
   ''' shared by reference, not cloned.
   ''' </summary>
   Public Sub CopyChainTo(ByVal oDestination As COptionable)

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oContract As IOptionContract

      Try

         oDestination.ClearChain()

         ' This lock is held while the destination takes its own lock, so two optionables must not
         ' copy into each other at the same time.
         SyncLock (moCallChain)

            For Each oContract In moCallChain.Values
               oDestination.AddContract(oContract)
            Next

            For Each oContract In moPutChain.Values
               oDestination.AddContract(oContract)
            Next

            ' The quote time is copied so that the destination reports the same freshness as the
            ' source.
            oDestination.mdMostRecentQuoteTime = mdMostRecentQuoteTime

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Replaces the destination's history with this one's records.
   ''' </summary>
   Public Sub CopyHistoryTo(ByVal oDestination As COptionable)

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nLoop As Integer

      Try

         SyncLock (moHistoryLock)

            oDestination.BeginAddHistory()
            ' This copies matHistory.Length entries, which equals mnNumRecords only after
            ' EndAddHistory has trimmed the array.
            For nLoop = 0 To matHistory.Length - 1
               oDestination.AddHistoryRecord(matHistory(nLoop))
            Next nLoop
            oDestination.EndAddHistory()

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   Public Property MostRecentQuoteTime() As Date Implements IOptionable.MostRecentQuoteTime

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim dRet As Date
         Try

            dRet = mdMostRecentQuoteTime

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return dRet

      End Get

      Set(ByVal Value As Date)
         mdMostRecentQuoteTime = Value
      End Set

   End Property

   Public Property LastUpdated() As Date Implements IOptionable.LastUpdated

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim dRet As Date
         Try

            dRet = mdUpdated

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return dRet

      End Get
      Set(ByVal value As Date)
         mdUpdated = value
      End Set
   End Property

   Public Property CallParams() As TypeIVParamsDouble

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            SyncLock (moHistoryLock)
               Return mtCallParams
            End SyncLock

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

      Set(ByVal value As TypeIVParamsDouble)
         SyncLock (moHistoryLock)
            mtCallParams = value
         End SyncLock
      End Set

   End Property

   Public Property PutParams() As TypeIVParamsDouble

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Try

            SyncLock (moHistoryLock)
               Return mtPutParams
            End SyncLock

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

      End Get

      Set(ByVal value As TypeIVParamsDouble)
         SyncLock (moHistoryLock)
            mtPutParams = value
         End SyncLock
      End Set

   End Property

   Public Property UnderlyingPrice() As Single

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim fRet As Single
         Try

            fRet = mfUnderlyingPrice

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return fRet

      End Get

      Set(ByVal Value As Single)
         mfUnderlyingPrice = Value
      End Set

   End Property

   Public Property InterestRate() As Single

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim fRet As Single
         Try

            fRet = mfInterestRate

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return fRet

      End Get

      Set(ByVal Value As Single)
         mfInterestRate = Value
      End Set

   End Property

   ''' <summary>
   ''' Builds a synthetic contract whose call/put side, strike, expiration and underlying all come
   ''' from parsing the symbol. Returns Nothing when the symbol does not parse.
   ''' </summary>
   Public Function BuildHistContractFromOptionSymbol(ByVal sOptionSymbol As String) As IOptionContract Implements IOptionable.BuildHistContractFromOptionSymbol

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oRet As IOptionContract
      Dim oContract As COptionContract
      Dim bCall As Boolean
      Dim dExpirationDate As Date
      Dim fStrikePrice As Single
      Dim sUnderlyingSymbol As String

      Try

         oContract = New COptionContract

         If ParseOptionSymbol(sOptionSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice) Then
            With oContract.Contract
               .Call = bCall
               .Symbol = sOptionSymbol
               .StrikePrice = fStrikePrice
               .ExpirationDate = dExpirationDate
               .UnderlyingSymbol = sUnderlyingSymbol
               ' The unit is fixed at 100 here, whatever the parsed symbol holds.
               .Unit = 100
               .IsFromRealChain = False ' Synthetic contract (virtual).
            End With
            ' If the symbol is already in a historical chain, that entry is kept. The new object
            ' is returned but not stored.
            AddHistContract(oContract)
         Else
            ' Something went wrong parsing the symbol.
            oContract = Nothing
         End If

         oRet = oContract

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

      Return oRet

   End Function

   ''' <summary>
   ''' Memoized front end for GetContractsByInTheMoneyEx. It serializes the call under the
   ''' live-chain lock.
   ''' </summary>
   Private Function GetContractsByInTheMoney( _
         ByVal fAmount As Single, _
         ByVal bITM As Boolean, _
         ByVal nMoneyOffsetUnit As IOptionable.enuMoneyOffset, _
         ByVal nOffsetToCurrentExpDate As Integer, _
         ByVal nMonthIncrement As Integer, _
         ByVal bCall As Boolean, _
         ByVal fStockPrice As Single, _
         ByVal dDate As Date, _
         ByVal sUnderlyerSymbol As String, _
         ByVal bUseWeeklyOptions As Boolean, _
         ByVal bRightEdge As Boolean _
      ) As IOptionContract Implements IOptionable.GetContractsByInTheMoney
      '   RETURNS:   The contract at the requested money offset and expiration,
      '              from the option chain of this optionable (current chain).
      '   PARAMETERS:
      '     fAmount:
      '       In absolute (strike price) terms, if nMoneyOffsetUnit is
      '       absolute.
      '       In percentage terms ("1"="100%", "-1.0"="-100%", "0.4"="0.4%;
      '       0.40%=0.004), if nMoneyOffsetUnit is a percentage.

      Dim sKey As String
      Dim sbKey As New Text.StringBuilder(50)

      SyncLock (moCallChain)

         ' Example: with 40 calls and 40 puts, the cache is dropped once it holds more than 400
         ' keys.
         If Not mcolContracts Is Nothing AndAlso _
            mcolContracts.Count > 5 * (moPutChain.Count + moCallChain.Count) Then
            ' While we reset the call cache at the beginning of every pass,
            ' we need to watch out for into cases where only the actual
            ' security is scanned (real-time) or only one option is being
            ' watched or charted with no algorithm running, in which case
            ' the Reset verb isn't enough and we need this to prevent
            ' memory hoarding in those cases.
            mcolContracts = Nothing
         End If

         If mcolContracts Is Nothing Then
            ' Keys compare case-insensitively under the current culture. The numbers and dates in
            ' them are also formatted with the current culture.
            mcolContracts = New Dictionary(Of String, IOptionContract)(System.StringComparer.CurrentCultureIgnoreCase)
         End If

         With sbKey
            .Append(bCall)
            .Append("; ")
            .Append(nMonthIncrement)
            .Append("; ")
            .Append(bITM)
            .Append("; ")
            .Append(fAmount)
            .Append("; ")
            .Append(nMoneyOffsetUnit)
            .Append("; ")
            .Append(nOffsetToCurrentExpDate)
            .Append("; ")
            .Append(fStockPrice)
            .Append("; ")
            .Append(dDate)
            .Append("; ")
            ' This flag lets the same date produce a new key after midnight. That matters because
            ' the past-date path builds synthetic contracts instead of reading the live chain.
            .Append(dDate.Date < Now.Date)
            .Append("; ")
            .Append(sUnderlyerSymbol)
            .Append("; ")
            .Append(bUseWeeklyOptions)
            .Append("; ")
            .Append(bRightEdge)
            sKey = .ToString()
         End With

         ' A Nothing result is cached as well, so a miss is not retried until the cache is
         ' cleared.
         If Not mcolContracts.ContainsKey(sKey) Then
            mcolContracts.Add(sKey, GetContractsByInTheMoneyEx( _
               fAmount, _
               bITM, _
               nMoneyOffsetUnit, _
               nOffsetToCurrentExpDate, _
               nMonthIncrement, _
               bCall, _
               fStockPrice, _
               dDate, _
               sUnderlyerSymbol, _
               bUseWeeklyOptions, _
               bRightEdge _
            ))
         End If

         Return mcolContracts(sKey)

      End SyncLock

   End Function

   ''' <summary>
   ''' Picks, from the live chain or from a synthetic build, the contract that sits nOffset strike
   ''' positions away from the base strike in the chosen expiration group. Returns Nothing whenever
   ''' a step cannot be satisfied.
   ''' </summary>
   Private Function GetContractsByInTheMoneyEx( _
         ByVal fAmount As Single, _
         ByVal bITM As Boolean, _
         ByVal nMoneyOffsetUnit As IOptionable.enuMoneyOffset, _
         ByVal nOffsetToCurrentExpDate As Integer, _
         ByVal nMonthIncrement As Integer, _
         ByVal bCall As Boolean, _
         ByVal fStockPrice As Single, _
         ByVal dDate As Date, _
         ByVal sUnderlyerSymbol As String, _
         ByVal bUseWeeklyOptions As Boolean, _
         ByVal bRightEdge As Boolean _
      ) As IOptionContract
      '   RETURNS:   The contract at the requested money offset and expiration,
      '              from the option chain of this optionable (current chain).
      '   PARAMETERS:
      '     fAmount:
      '       In absolute (strike price) terms, if nMoneyOffsetUnit is
      '       absolute.
      '       In percentage terms ("1"="100%", "-1.0"="-100%", "0.4"="0.4%;
      '       0.40%=0.004), if nMoneyOffsetUnit is a percentage.

      Dim nBaseStockIndex As Integer
      Dim aoChain() As IOptionContract
      Dim oSortedChain As SortedList(Of Date, IOptionContract())
      Dim nBaseOptionIndex As Integer
      Dim bIsAtMoney As Boolean
      Dim oOptionChain As IOptionContract
      Dim nOffset As Integer
      Dim oBaseContract As COptionContract
      Dim asAllOptions As New System.Collections.Generic.List(Of IOptionContract)()

      ' ***********************************************************
      ' * We'll start off with the ideal stock price; then we'll look around,
      ' * narrowing our search until an option strike is found that exists
      ' * in many months' worth of option chains. The filtered option chain
      ' * of this optionable for Put or Call (as passed-in) will contain
      ' * only those that satisfy the user-specified In/Out of the money
      ' * criterion.
      '
      '    Stock:              IMB
      '    Current price:      122
      '    Current chain
      '       Dates:           Jan-2000 ... Dec-2004
      '       Calls/unfiltered:105 ... 140
      '    Scanner            ITM by 3 (USD)
      '
      '    AtMoney #2
      '    Filtered call chain for Jan-2000:       CHN000CA118, CHN000CA120, CHN000CA122
      '    Filtered call chain for next months:    CHN000CA115, CHN000CA120, CHN000CA125 (assumed)
      '
      '    In The Money month increment 2
      '    ITMArray for Jan-2000:       CHN000CA115 CHN000CA117 CHN000CA119 CHN000CA123
      '    ITMArray for Jan-2000:       CHN000CA120 CHN000CA122 CHN000CA124 CHN000CA118
      ' ***********************************************************

      ' ***********************************************************
      ' * Convert amount of out the money to an appropriate corresponding
      ' * stock amount. E.g, the current stock price changes by $3, use
      ' * OTM = $1,$2, $3.
      ' ***********************************************************
      If nMoneyOffsetUnit = IOptionable.enuMoneyOffset.enuPoints Then
         ' * Move grid to the right by the increment-by value.
         nOffset = TIIf(bITM, fAmount, -fAmount)
      ElseIf nMoneyOffsetUnit = IOptionable.enuMoneyOffset.enuStrike OrElse _
         nMoneyOffsetUnit = IOptionable.enuMoneyOffset.enuATR Then

         ' * Move grid by percentage step below stock price.
         fStockPrice = fStockPrice + (TIIf(bCall, (-1), 1) * CInt(TIIf(bITM, fAmount, -fAmount)))
         ' * Now the ideal (theoretical) option strike to use will be the
         ' * current stock price + 1. i.e nBaseOptionIndex.
         nOffset = TIIf(bITM, 1, (-1))
      End If

      ' Past dates and the data-building modes never read the live chain. They always get a
      ' synthetic contract, or Nothing if it cannot be built.
      If dDate.Date < Now.Date OrElse _
         goGlobals.Mode = enuMode.AUTO_MODE OrElse _
         goGlobals.Mode = enuMode.AUTO_MODE Then

         oBaseContract = New COptionContract
         If BuildHistoricalContract( _
               bCall:=bCall, _
               bITM:=bITM, _
               nOffsetToCurrentMonth:=nOffsetToCurrentExpDate, _
               nInTheMoney:=nOffset, _
               nMonthIncrement:=nMonthIncrement, _
               fStockPrice:=fStockPrice, _
               dDate:=dDate, _
               sUnderlerSymbol:=sUnderlyerSymbol, _
               oContract:=oBaseContract) Then
            ' The contract is registered in the historical chain before it is returned, so
            ' GetHistOptionContract can find it by symbol later.
            AddHistContract(oBaseContract)
            oBaseContract.Contract.IsFromRealChain = False ' Synthetic contract (virtual).
            Return oBaseContract
         Else
            Return Nothing
         End If

      End If

      ' Without both calls and puts there is nothing to pick from.
      If Not HasChain Then
         Return Nothing
      End If

      ' ***********************************************************
      ' * Don't bother with Volume or OI sorting. Everything comes
      ' * down to Date, then Strike or distance from underlying.
      ' ***********************************************************
      If mnSortField <> IOptionable.enuSortingField.InTheMoney AndAlso _
         mnSortField <> IOptionable.enuSortingField.[Default] Then
         Return Nothing
      End If

      ' ***********************************************************
      ' * GROUP by date. Get chain for specified Put or Call.
      ' ***********************************************************
      oSortedChain = GetSortedChainGroupedByDate(bCall, dDate)
      ' Grouping skips expired contracts, so this also returns Nothing when every contract has
      ' expired.
      If oSortedChain Is Nothing OrElse oSortedChain.Count = 0 Then
         Return Nothing
      Else

         ' The right-edge mode counts nMonthIncrement from the first group far enough from today.
         ' The other mode counts it from the nearest unexpired group.
         If bRightEdge Then
            ' ***********************************************************
            ' * Left edge = first strictly complete option chain. We
            ' * must begin with that as a grid. All trading is done at
            ' * month-end.
            '    Jan - OK
            '    Feb - OK with two expirations 1st and 3rd
            '    Mar - OK
            '    Apr - Partial, only one expiration - skip.
            ' * This leftmost date is the delimiter for all option contracts
            ' * that may be considered to use as the base. Basically, if we
            ' * overlap to the back month at this point, then the trade is
            ' * impractical because the headroom is not there.
            ' *
            ' * NOTE: If the user decides to include weeklies (nMonthIncrement > 1)
            ' *       then that's on him. It could be cool or it could be the
            ' *       end of days (nMonthIncrement > 1). If weeklies is false
            ' *       then the first (leftmost) month is either closer or
            ' *       outside the ten day window.
            ' ***********************************************************

            nBaseStockIndex = 0
            ' This skips groups that expire within nOffsetToCurrentExpDate days of today's clock
            ' date. For example, with an offset of 10 and groups 5 and 12 days out, the base index
            ' becomes 1.
            Do While nBaseStockIndex < oSortedChain.Count AndAlso _
               (oSortedChain.Keys(nBaseStockIndex) - Now.Date).Days <= nOffsetToCurrentExpDate
               nBaseStockIndex = nBaseStockIndex + 1
            Loop
            ' At this point nBaseStockIndex is the [months] left edge index basis.

            ' ***********************************************************
            ' * If not including weekly expirations then increase the
            ' * base by all those non-standards. If we move out to Feb
            ' * in the example above, increasing by 2, we reach the other
            ' * useless Mar partial. Hence May is 3 left edge increments.
            ' ***********************************************************
            If Not bUseWeeklyOptions Then
               ' A group counts as weekly when its first contract is weekly. Leading weekly groups
               ' are skipped until a standard group is found or the groups run out.
               Do
                  If nBaseStockIndex >= oSortedChain.Count Then Exit Do
                  aoChain = oSortedChain.Values(nBaseStockIndex)
                  If aoChain Is Nothing OrElse aoChain.Length = 0 Then Exit Do
                  If Not aoChain(0).Contract.IsWeekly Then Exit Do
                  nBaseStockIndex = nBaseStockIndex + 1
               Loop While Not aoChain Is Nothing AndAlso aoChain.Length > 0
            End If

            ' The target group must exist. With 6 groups, base index 2 and an increment of 3,
            ' index 5 is the last valid one.
            If nBaseStockIndex + nMonthIncrement >= oSortedChain.Count Then
               Return Nothing
            End If

            ' * If the sort field is not Date before Strike (e.g. OI) and this
            ' * is a Put option chain then the list in the group must be reversed
            ' * because it wouldd not have been flipped in sort field changes.
            If mnSortField = IOptionable.enuSortingField.[Default] AndAlso Not bCall Then
               ' The group is copied before it is reversed, because reversing in place would flip
               ' the cached group that every later caller reads.
               ReDim aoChain(oSortedChain.Values(nBaseStockIndex + nMonthIncrement).Length - 1)
               Array.Copy(oSortedChain.Values(nBaseStockIndex + nMonthIncrement), aoChain, aoChain.Length)
               Array.Reverse(aoChain)
            Else
               aoChain = oSortedChain.Values(nBaseStockIndex + nMonthIncrement)
            End If

         Else

            ' With no right edge, nMonthIncrement indexes the unexpired groups directly, so 0 is
            ' the nearest expiration.
            If nMonthIncrement >= oSortedChain.Count Then
               Return Nothing
            End If

            ' * If the sort field is not Date before Strike (e.g. OI) and this
            ' * is a Put option chain then the list in the group must be reversed
            ' * because it wouldd not have been flipped in sort field changes.
            If mnSortField = IOptionable.enuSortingField.[Default] AndAlso Not bCall Then
               ReDim aoChain(oSortedChain.Values(nMonthIncrement).Length - 1)
               Array.Copy(oSortedChain.Values(nMonthIncrement), aoChain, aoChain.Length)
               Array.Reverse(aoChain)
            Else
               aoChain = oSortedChain.Values(nMonthIncrement)
            End If

         End If

      End If

      ' ***********************************************************
      ' * [All Options in the filtered [Put/Call] chain]
      ' * => [sorted by expiration]
      ' * => [ony options in the Yth expiration]
      ' * => [sorted by (Stock - distance from Strike)]
      ' ***********************************************************

      nBaseOptionIndex = FindBaseContractIndex(aoChain, bITM, fStockPrice, bIsAtMoney)
      ' nOffset moves toward lower indexes for in-the-money picks. Any move past either end of the
      ' group yields Nothing instead of clamping.
      If nBaseOptionIndex - nOffset < 0 OrElse _
         nBaseOptionIndex - nOffset > aoChain.Length - 1 Then
         Return Nothing
      End If

      ' Example: calls at 115, 120 and 125 with the price at 122. The in-the-money base is 120 at
      ' index 1, and an offset of 1 selects 115 at index 0.
      oOptionChain = aoChain(nBaseOptionIndex - nOffset)

      ' * Don't return a live contract, but a historical shell.
      Return GetOptionContract(oOptionChain.Contract.Symbol)

   End Function

   ''' <summary>
   ''' Returns the unexpired live contracts of one side, grouped by expiration date in ascending
   ''' order. The grouping is cached per side.
   ''' </summary>
   Public Function GetSortedChainGroupedByDate( _
      ByVal bCall As Boolean, _
      ByVal dCurrentDate As Date _
   ) As SortedList(Of Date, IOptionContract()) Implements IOptionable.GetSortedChainGroupedByDate

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moCallChain)

            ' The forced sort uses the comparer for the current sort field, with a stock price of
            ' 0.
            If moSortedCall Is Nothing OrElse moSortedCall.Length = 0 Then
               ' * This guarantees that the unfiltered sorted chains are always
               ' * available when requested.
               Sort(0.0!, Nothing, True)
            End If

            ' The expiry cut-off comes from the date passed on the first request after ClearChain.
            ' Later requests reuse that grouping whatever date they pass.
            If bCall Then
               ' * Get non-expired contracts, those which are still tradable.
               If moSortedCallByDate Is Nothing Then
                  moSortedCallByDate = GetSortedChainGroupedByDate(moSortedCall, dCurrentDate)
               End If
               Return moSortedCallByDate
            Else
               ' * Get non-expired contracts, those which are still tradable.
               If moSortedPutByDate Is Nothing Then
                  moSortedPutByDate = GetSortedChainGroupedByDate(moSortedPut, dCurrentDate)
               End If
               Return moSortedPutByDate
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   ''' Same grouping for the historical chains, cut off at goGlobals.OT_Now. Unlike the live
   ''' version, it is rebuilt on every call.
   ''' </summary>
   Public Function GetSortedHistChainGroupedByDate( _
      ByVal bCall As Boolean _
   ) As SortedList(Of Date, IOptionContract()) Implements IOptionable.GetSortedHistChainGroupedByDate

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moHistCallChain)

            ' The historical arrays are built only when the call array is empty. Growth in the
            ' historical chains after that is not picked up here.
            If moHistSortedCall Is Nothing OrElse _
               moHistSortedCall.Length = 0 Then
               SortHistorical()
            End If

            If bCall Then
               ' * Get non-expired contracts, those which are still tradable.
               Return GetSortedChainGroupedByDate(moHistSortedCall, goGlobals.OT_Now)
            Else
               ' * Get non-expired contracts, those which are still tradable.
               Return GetSortedChainGroupedByDate(moHistSortedPut, goGlobals.OT_Now)
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   '''   PURPOSE: Get an option contract, either from the live chain or the complete historical chain, given its contract symbol.
   '''   PARAMETERS:   sOptionContractSymbol - Full symbol of the contract to retrieve.
   '''   RETURNS: IOptionContract object (empty shell).
   ''' </summary>
   Public Function GetOptionContract(ByVal sOptionContractSymbol As String) As IOptionContract Implements IOptionable.GetOptionContract

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         ' Real-time mode reads only the live chains. The build modes read the historical chains
         ' and synthesize on a miss. Every other mode gets Nothing.
         If goGlobals.Mode = enuMode.REAL_MODE Then

            ' *********************************************************
            ' * Check the live or last live chains. If it isn't in there, then
            ' * no synthetic/virtual contract shell can be created for it.
            ' *********************************************************
            SyncLock (moCallChain)

               If moCallChain.ContainsKey(sOptionContractSymbol) Then
                  Return moCallChain(sOptionContractSymbol)
               ElseIf moPutChain.ContainsKey(sOptionContractSymbol) Then
                  Return moPutChain(sOptionContractSymbol)
               End If

            End SyncLock

         ElseIf goGlobals.Mode = enuMode.AUTO_MODE OrElse _
            goGlobals.Mode = enuMode.AUTO_MODE Then

            Return GetHistOptionContract(sOptionContractSymbol)

         End If

         Return Nothing

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   Public Function GetHistOptionContract(ByVal sOptionContractSymbol As String) As IOptionContract Implements IOptionable.GetHistOptionContract

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         Dim oCacheContract As IOptionContract = Nothing

         SyncLock (moHistCallChain)

            ' A hit is returned as the stored object, marked as not from a real chain.
            If Not moHistCallChain Is Nothing AndAlso _
               moHistCallChain.ContainsKey(sOptionContractSymbol) Then
               oCacheContract = moHistCallChain(sOptionContractSymbol)
               oCacheContract.Contract.IsFromRealChain = False
               Return oCacheContract
            ElseIf Not moHistPutChain Is Nothing AndAlso _
               moHistPutChain.ContainsKey(sOptionContractSymbol) Then
               oCacheContract = moHistPutChain(sOptionContractSymbol)
               oCacheContract.Contract.IsFromRealChain = False
               Return oCacheContract

            End If

         End SyncLock

         ' *********************************************************
         ' * If the Option is synthetic (virtual contract like a user
         ' * defined vertical at or out of the money), then unlike
         ' * standard real contract symbols the strike and expiration
         ' * are woven into the symbol (first 3 letters/numbers for
         ' * strike and last year (last MMM-YYYY for expiration).
         ' * JPMY.CB/20H502.4/3/05/LEG1/L0/L2 where LEG1 is JPMY.CB
         ' * expiring 3/2005, strike 20.
         ' *********************************************************
         oCacheContract = BuildHistContractFromOptionSymbol(sOptionContractSymbol)

         Return oCacheContract

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   Public Sub Load(ByVal sFile As String)

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oContract As COptionContract
      Dim sVersion As String
      Dim oNodes As XmlNodeList
      Dim oDocument As XmlDocument
      Dim oNode As XmlNode
      Dim oNodeCall As XmlNode
      Dim oNodePut As XmlNode


      Try

         oDocument = New XmlDocument()
         ' With no resolver, the document cannot pull in external DTDs or entities while it loads.
         oDocument.XmlResolver = Nothing

         Try

            ' The inner Catch logs any failure. A file that breaks partway through leaves the
            ' chains holding only the contracts read so far.
            SyncLock (moCallChain)

               ' * Clean up chains.
               moPutChain.Clear()
               ' The chains are emptied before the file check, so a missing or empty file leaves
               ' this optionable with no live chain.
               moCallChain.Clear()

               ' * File exists? If not then it's not an error, but a miss.
               If Not System.IO.File.Exists(sFile) Then
                  Return
               End If

               oDocument.Load(sFile)
               If oDocument.InnerXml.Length = 0 Then
                  Return
               End If

               oNode = oDocument.SelectSingleNode("/Info")
               sVersion = GetXMLValue(oNode, "@Version")
               ' Anything below version 3, or a missing version, is deleted and treated as a miss.
               ' Save always writes version 3.
               If sVersion.Length = 0 OrElse _
                  StringToIntegerUS(sVersion) < 3 Then
                  '  * Version 1 and 2 files are no good. Binary serializations are a no go.
                  '  * Delete the old file if it exists, clean as you go!
                  System.IO.File.Delete(sFile)
                  Return
               End If

               msSymbol = GetXMLValue(oNode, "@Symbol")

               mdMostRecentQuoteTime = DateStringToUS(GetXMLValue(oNode, "@MostRecentQuoteTime"))

               mdUpdated = DateStringToUS(GetXMLValue(oNode, "@LastUpdated"))

               oNodes = oDocument.SelectNodes("/Info/Calls/Contract")
               ' Contracts that fail to load, expired more than a week ago, or belong to another
               ' underlying are dropped without logging. A repeated symbol makes Add throw, which
               ' ends the load.
               For Each oNodeCall In oNodes
                  oContract = New COptionContract()
                  If oContract.Load(oNodeCall, msSymbol) AndAlso _
                     IsValidOption(oContract.Contract) Then
                     ' The weekly flag is sticky: once any contract is weekly it stays True. Only
                     ' ClearChain resets it.
                     If Not mbHasWeeklyOptions AndAlso _
                        Not oContract.Contract.IsWeekly Then
                        mbHasWeeklyOptions = False
                     Else
                        mbHasWeeklyOptions = True
                     End If
                     moCallChain.Add(oContract.Contract.Symbol, oContract)
                  End If
               Next

               oNodes = oDocument.SelectNodes("/Info/Puts/Contract")
               For Each oNodePut In oNodes
                  oContract = New COptionContract()
                  If oContract.Load(oNodePut, msSymbol) AndAlso _
                     IsValidOption(oContract.Contract) Then
                     If Not mbHasWeeklyOptions AndAlso _
                        Not oContract.Contract.IsWeekly Then
                        mbHasWeeklyOptions = False
                     Else
                        mbHasWeeklyOptions = True
                     End If
                     moPutChain.Add(oContract.Contract.Symbol, oContract)
                  End If
               Next

            End SyncLock

         Catch ex As Exception

            Call LogError(ex, Err.Number, Err.Description, True)

         End Try

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Writes the live chain to sFile &amp; "tmp" first, then swaps that temp file in place of
   ''' sFile.
   ''' </summary>
   Public Sub Save(ByVal sFile As String)

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oContract As IOptionContract
      Dim sTempFile As String
      Dim oWriter As XmlTextWriter

      Try

         sTempFile = sFile & "tmp"

         ' When a file already exists but the chain is empty, the file is still rewritten, and it
         ' ends up with empty Calls and Puts.
         If Not System.IO.File.Exists(sFile) AndAlso _
            Not Me.HasChain Then
            ' * No history and no chain. No file created at the end of the day
            ' * for this option.
            Return
         End If

         ' * Delete temp file if it exists.
         If System.IO.File.Exists(sTempFile) Then
            System.IO.File.Delete(sTempFile)
         End If

         ' Any leftover temp file has already been deleted, so this writer always starts from an
         ' empty file.
         oWriter = New XmlTextWriter(sTempFile, System.Text.Encoding.UTF8)

         Try

            ' * Just in case. Order or Call and Put chains is important.
            SyncLock (moCallChain)

               With oWriter

                  .WriteStartDocument()
                  XMLNewLine(oWriter, 0)

                  .WriteStartElement("Info")

                  .WriteAttributeString("Symbol", msSymbol)

                  .WriteAttributeString("MostRecentQuoteTime", DateFormatToUS(mdMostRecentQuoteTime))

                  .WriteAttributeString("LastUpdated", DateFormatToUS(mdUpdated))

                  .WriteAttributeString("Version", NumericToUS(3))
                  XMLNewLine(oWriter, 1)

                  .WriteStartElement("Calls")
                  For Each oContract In moCallChain.Values
                     ' Every contract in the chain must be a COptionContract. Any other
                     ' implementation throws here, and the exception is logged with the temp file
                     ' left behind.
                     DirectCast(oContract, COptionContract).Save(oWriter)
                  Next
                  XMLNewLine(oWriter, 1)
                  .WriteEndElement()

                  XMLNewLine(oWriter, 1)
                  XMLNewLine(oWriter, 1)

                  .WriteStartElement("Puts")
                  For Each oContract In moPutChain.Values
                     DirectCast(oContract, COptionContract).Save(oWriter)
                  Next
                  XMLNewLine(oWriter, 1)
                  .WriteEndElement()

                  XMLNewLine(oWriter, 0)
                  .WriteEndElement()

                  .WriteEndDocument()

               End With

            End SyncLock

            ' * Replace the existing file.
            If System.IO.File.Exists(sFile) Then
               ' Rename fails when the target exists, so the old file is deleted first. Until the
               ' rename finishes, no file exists under sFile.
               System.IO.File.Delete(sFile)
            End If

            ' The writer must be closed before the rename, or the temp file is still held open.
            oWriter.Close()
            oWriter = Nothing

            Rename(sTempFile, sFile)

         Catch ex As Exception

            Call LogError(ex, Err.Number, Err.Description, True)

         Finally

            ' This runs only after a failure, because on success the writer was already closed and
            ' set to Nothing.
            If Not (oWriter Is Nothing) Then
               oWriter.Close()
            End If

         End Try

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Empties the live chains and drops every structure derived from them, so the next Sort or
   ''' grouping starts fresh.
   ''' </summary>
   Public Sub ClearChain()

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moCallChain)

            moCallChain.Clear()
            moPutChain.Clear()
            moSortedCall = Nothing
            moSortedPut = Nothing
            moSortedCallByDate = Nothing
            moSortedPutByDate = Nothing
            mcolContracts = Nothing
            mbHasWeeklyOptions = False

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' The historical sorted arrays are kept here, and SortHistorical rebuilds them only when their
   ''' length differs from the chains.
   ''' </summary>
   Public Sub ClearHistChain() Implements IOptionable.ClearHistChain

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moHistCallChain)

            moHistCallChain.Clear()
            moHistPutChain.Clear()

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Releases the historical chains and the lookup cache, unless the optionable is referenced and
   ''' bForce is False.
   ''' </summary>
   Public Sub ClearTempCache(ByVal bForce As Boolean) Implements IOptionable.ClearTempCache

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         If Not bForce AndAlso RefCount > 0 Then
            Return
         End If

         ' * This is the live or full synthetic blob, released from memory here as needed.
         ClearHistChain()

         ' * This is a map of option contract real and symbols for the contracts in the
         ' * live chain of this optionable; one of these exist for every joint combination
         ' * of the drop down parameters below.
         SyncLock (moCallChain)
            If Not mcolContracts Is Nothing Then
               mcolContracts.Clear()
            End If
         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' The sorted arrays are left as they are. Sort and Chain notice the new contract only because
   ''' the counts no longer match.
   ''' </summary>
   Public Sub AddContract(ByVal oContract As IOptionContract)

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moCallChain)

            ' Once set, the flag stays True. Adding a standard contract never clears it.
            If Not mbHasWeeklyOptions AndAlso _
               Not oContract.Contract.IsWeekly Then
               mbHasWeeklyOptions = False
            Else
               mbHasWeeklyOptions = True
            End If

            ' The chain is chosen by the contract's own call flag. A duplicate symbol makes Add
            ' throw.
            If oContract.Contract.Call Then
               moCallChain.Add(oContract.Contract.Symbol, oContract)
            Else
               moPutChain.Add(oContract.Contract.Symbol, oContract)
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Unknown symbols are added as given. For a known symbol, the object already in the chain keeps
   ''' its identity and takes the new values through SetData. The incoming object is not stored.
   ''' </summary>
   Public Sub UpdateContract(ByVal oUpdatedContract As IOptionContract)

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oContract As IOptionContract

      Try

         SyncLock (moCallChain)

            If Not mbHasWeeklyOptions AndAlso _
               Not oUpdatedContract.Contract.IsWeekly Then
               mbHasWeeklyOptions = False
            Else
               mbHasWeeklyOptions = True
            End If

            ' * Entirely new contract, no existing option.
            If oUpdatedContract.Contract.Call Then
               ' TryGetValue fills oContract, which SetData needs once the symbol turns out to be
               ' present already.
               If Not moCallChain.TryGetValue(oUpdatedContract.Contract.Symbol,
                  oContract) Then
                  moCallChain.Add(oUpdatedContract.Contract.Symbol,
                     oUpdatedContract)
                  Return
               End If
            Else
               If Not moPutChain.TryGetValue(oUpdatedContract.Contract.Symbol,
                  oContract) Then
                  moPutChain.Add(oUpdatedContract.Contract.Symbol,
                     oUpdatedContract)
                  Return
               End If
            End If

            ' * The dillema: oContract is copied in from the chain. It has pertinent last minute
            ' * data but is not bound as usual by the SetData verb (see below) since that is called
            ' * on a shell contract (new) within the chain. The oUpdatedContract, however, is trapped by
            ' * the verb and ends up with weirdness like zero bid, increasing ask when the real deal
            ' * in the chain has a level spread. Responsiveness requirement.
            ' *
            ' * SOLUTION: In this case the filter calls SetData with the chain value, not the
            ' *           incoming values.
            ' *
            DirectCast(oContract, COptionContract).SetData( _
               oUpdatedContract.Contract.Unit, _
               oUpdatedContract.Bid, _
               oUpdatedContract.Ask, _
               oUpdatedContract.Open, _
               oUpdatedContract.High, _
               oUpdatedContract.Low, _
               oUpdatedContract.Last, _
               oUpdatedContract.PrevClose, _
               oUpdatedContract.Volume, _
               oUpdatedContract.PrevClose, _
               oUpdatedContract.OpenInterest, _
               oUpdatedContract.IV, _
               oUpdatedContract.Delta, _
               oUpdatedContract.Gamma, _
               oUpdatedContract.Theta, _
               oUpdatedContract.Vega, _
               oUpdatedContract.Date)

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   '''   A valid option has not expired more than a week ago and
   '''   its symbol parses to the underlying security of this
   '''   optionable (ignoring a leading $ and any dots).
   ''' </summary>
   Public Function IsValidOption(ByVal oOption As IOption) As Boolean

      ' Expiry is measured against goGlobals.OT_Now, or against the system clock before goGlobals
      ' exists. An option that expired 6 days ago still passes, and one that expired 8 days ago
      ' does not.
      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim sUnderlyingSymbol As String
      Dim sSymbolToCheckAgainst As String

      Dim bCall As Boolean
      Dim fStrike As Single
      Dim dExpDate As Date

      Try

         ' Only this optionable's symbol is normalized. The parsed underlying is compared as it
         ' comes back.
         sSymbolToCheckAgainst = FixUnderlyingSymbol(msSymbol)

         If goGlobals Is Nothing Then
            If oOption.ExpirationDate < Now.AddDays(-7) Then
               Return False
            End If
         Else
            If oOption.ExpirationDate < goGlobals.OT_Now.AddDays(-7) Then
               Return False
            End If
         End If

         ' The underlying must match ignoring case. For example, an optionable "$BRK.B" matches an
         ' underlying of "brkb".
         If Not ParseOptionSymbol(oOption.Symbol, bCall, sUnderlyingSymbol, dExpDate, fStrike) Then
            Return False

         ElseIf String.Compare(sSymbolToCheckAgainst, sUnderlyingSymbol, True) <> 0 Then
            Return False

         Else
            Return True

         End If

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   ''' Marks the contract as synthetic and files it by side. When a symbol is already present, the
   ''' existing entry wins and the new one is discarded.
   ''' </summary>
   Public Sub AddHistContract(ByVal oContract As IOptionContract)

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moHistCallChain)

            oContract.Contract.IsFromRealChain = False

            If oContract.Contract.Call Then
               If Not moHistCallChain.ContainsKey(oContract.Contract.Symbol) Then
                  moHistCallChain.Add(oContract.Contract.Symbol, oContract)
               End If
            Else
               If Not moHistPutChain.ContainsKey(oContract.Contract.Symbol) Then
                  moHistPutChain.Add(oContract.Contract.Symbol, oContract)
               End If
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Calls are searched before puts. On a miss, oContract is left as Nothing by TryGetValue.
   ''' </summary>
   Public Function TryGetContract( _
      ByVal sSymbol As String, _
      ByRef oContract As IOptionContract _
   ) As Boolean
      '   RETURNS:    True if the contract was found in the chain, false if
      '               missing; in which case, oContract will be nothing.
      '   PARAMETERS: sSymbol - the Contract's symbol to find.
      '               oContract - the found contract object.

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moCallChain)

            If moCallChain.TryGetValue(sSymbol, oContract) Then
               Return True
            Else
               Return moPutChain.TryGetValue(sSymbol, oContract)
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   ''' Starts a fresh history with 101 empty slots. Readers running before EndAddHistory see those
   ''' default slots as well.
   ''' </summary>
   Public Sub BeginAddHistory()

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moHistoryLock)

            mnNumRecords = 0
            ReDim matHistory(100)

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   Public Sub AddHistoryRecord(ByVal tRecord As TypeOptionableHistoryRecord)

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moHistoryLock)

            ' Growth adds 100 slots at a time. When full at 101 records, the array becomes 202
            ' slots long.
            If mnNumRecords >= matHistory.Length Then
               ReDim Preserve matHistory(mnNumRecords + 100)
            End If

            ' Records must arrive in ascending date order. Nothing here sorts them, and the binary
            ' searches depend on that order.
            matHistory(mnNumRecords) = tRecord
            mnNumRecords = mnNumRecords + 1

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   Public Sub EndAddHistory()

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         SyncLock (moHistoryLock)

            ' This trims the array to the exact record count. With zero records, ReDim to -1
            ' leaves an empty array.
            ReDim Preserve matHistory(mnNumRecords - 1)
            mbHistoryLoaded = True

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   '''   Used to prepare the chain for update; empties
   '''   the dictionary of contract objects. Allows the
   '''   new live chain for this optionable to be applied
   '''   using new batch calls to QSAddContract.
   ''' </summary>
   Public Sub BeginChainUpdate()

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

         ' Clearing also drops the sorted arrays and lookup cache, so they cannot refer to
         ' contracts of the old chain.
         ClearChain()

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   '''   Called after a new live chain is applied to this
   '''   optionable. Higher level code will want to sort
   '''   the newly imported chain later in sequence, so
   '''   a sort may be invoked to prepare for that.
   ''' </summary>
   Public Sub EndChainUpdate()

      Dim sErrDesc As String = String.Empty   ' Native error description.

      Try

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   Public Property SortField() As IOptionable.enuSortingField Implements IOptionable.SortField

      Get
         Dim sErrDesc As String = String.Empty   ' Native error description.
         Dim nRet As IOptionable.enuSortingField
         Try

            nRet = mnSortField

         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
         End Try

         Return nRet

      End Get

      Set(ByVal value As IOptionable.enuSortingField)
         ' Assigning the current value again leaves any pending resort request in place.
         If mnSortField <> value Then
            mbResort = True
         End If
         mnSortField = value
      End Set

   End Property

   ''' <summary>
   ''' Rebuilds the sorted arrays when their length no longer matches the chains, then sorts them.
   ''' An explicit comparer is used only when it differs from the last one. Otherwise the comparer
   ''' for the sort field is used, but only when a resort is pending or forced.
   ''' </summary>
   Public Sub Sort( _
      ByVal fStockPrice As Single, _
      ByVal oComparer As IComparer, _
      ByVal bForceSort As Boolean _
   ) Implements IOptionable.Sort
      '   PURPOSE: Sort the internal sorted chains so that the calls
      '            and puts appear ordered properly according to the
      '            sort field set on this optionable.

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oContract As IOptionContract
      Dim nLoop As Integer
      Dim oSortComparer As IComparer

      Try

         SyncLock (moCallChain)

            ' An empty chain gives a zero-length array. Because the length is 0, the array is
            ' rebuilt on every call.
            If moSortedCall Is Nothing OrElse _
               moSortedCall.Length = 0 OrElse _
               moSortedCall.Length <> moCallChain.Count Then
               ReDim moSortedCall(moCallChain.Count - 1)
               nLoop = 0
               For Each oContract In moCallChain.Values
                  moSortedCall(nLoop) = oContract
                  nLoop = nLoop + 1
               Next
               mbResort = True
            End If

            If moSortedPut Is Nothing OrElse _
               moSortedPut.Length = 0 OrElse _
               moSortedPut.Length <> moPutChain.Count Then
               ReDim moSortedPut(moPutChain.Count - 1)
               nLoop = 0
               For Each oContract In moPutChain.Values
                  moSortedPut(nLoop) = oContract
                  nLoop = nLoop + 1
               Next
               mbResort = True
            End If

            If Not oComparer Is Nothing Then
               If Not moComparer.Equals(oComparer) Then
                  Array.Sort(moSortedCall, oComparer)
                  Array.Sort(moSortedPut, oComparer)
                  moComparer = oComparer
                  mbResort = False
               End If
            ElseIf mbResort OrElse bForceSort Then
               ' Sort fields other than date/strike and distance have no comparer. Those arrays
               ' stay in symbol order, and mbResort stays True.
               oSortComparer = GetComparer(fStockPrice)
               If Not oSortComparer Is Nothing Then
                  Array.Sort(moSortedCall, oSortComparer)
                  Array.Sort(moSortedPut, oSortComparer)
                  mbResort = False
               End If
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Historical arrays are always ordered by date, then strike, whatever the live sort field is.
   ''' </summary>
   Public Sub SortHistorical() Implements IOptionable.SortHistorical

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim oContract As IOptionContract
      Dim nLoop As Integer
      Dim oSortComparer As IComparer
      Dim bSort As Boolean

      Try

         SyncLock (moHistCallChain)

            If moHistCallChain.Count > 0 AndAlso _
               (moHistSortedCall Is Nothing OrElse _
               moHistSortedCall.Length = 0 OrElse _
               moHistSortedCall.Length <> moHistCallChain.Count) Then
               ReDim moHistSortedCall(moHistCallChain.Count - 1)
               nLoop = 0
               For Each oContract In moHistCallChain.Values
                  moHistSortedCall(nLoop) = oContract
                  nLoop = nLoop + 1
               Next
               bSort = True
            End If

            If moHistPutChain.Count > 0 AndAlso _
               (moHistSortedPut Is Nothing OrElse _
               moHistSortedPut.Length = 0 OrElse _
               moHistSortedPut.Length <> moHistPutChain.Count) Then
               ReDim moHistSortedPut(moHistPutChain.Count - 1)
               nLoop = 0
               For Each oContract In moHistPutChain.Values
                  moHistSortedPut(nLoop) = oContract
                  nLoop = nLoop + 1
               Next
               bSort = True
            End If

            If bSort Then
               oSortComparer = New COptionContractDateStrikeComparer
               If Not (oSortComparer Is Nothing) Then
                  If Not moHistSortedCall Is Nothing AndAlso _
                     moHistSortedCall.Count > 0 Then
                     Array.Sort(moHistSortedCall, oSortComparer)
                  End If
                  If Not moHistSortedPut Is Nothing AndAlso _
                     moHistSortedPut.Count > 0 Then
                     Array.Sort(moHistSortedPut, oSortComparer)
                  End If
               End If
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

   ''' <summary>
   ''' Returns Nothing for sort fields that have no comparer, which Sort treats as "leave the order
   ''' as it is".
   ''' </summary>
   Private Function GetComparer(ByVal fStock As Single) As IComparer

      Select Case mnSortField
         Case IOptionable.enuSortingField.[Default]
            Return New COptionContractDateStrikeComparer
         Case IOptionable.enuSortingField.InTheMoney
            Return New COptionContractITMComparer(fStock)
         Case Else
            Return Nothing
      End Select

   End Function

   ''' <summary>
   ''' Returns the mean of the call and put IVC terms from the latest record on or before dOnDate.
   ''' Returns 0 when the date is before the first record or there is no history.
   ''' </summary>
   Public Function ImpliedVolatilityUnderlier( _
         ByVal dOnDate As Date _
      ) As Single Implements IOptionable.ImpliedVolatilityUnderlier

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer

      Try
         ' ***********************************************************
         ' * Locate the closest history record with the right date.
         ' * This assumes that the history records are in sorted
         ' * ascending order.
         ' ***********************************************************
         SyncLock (moHistoryLock)

            ' History is loaded here whatever the authorization. VolumeSum loads it only when
            ' authorized.
            If mbHistoryLoaded = False Then
               COptionsDataManager.LoadOptionableHistory(Me)
            End If

            nWhere = Array.BinarySearch(matHistory, dOnDate)
            If nWhere < 0 Then
               nWhere = (Not nWhere) - 1
               If nWhere < 0 Then      ' earlier than the first record
                  Return 0    ' failure
               End If
            End If

            Return (matHistory(nWhere).tParamsCalls.IVC + matHistory(nWhere).tParamsPuts.IVC) / 2

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   Public Function ImpliedVolatility( _
         ByVal dOnDate As Date, _
         ByVal bCall As Boolean, _
         ByVal fStrikePrice As Single, _
         ByVal dExpirationDate As Date, _
         ByVal fStockPrice As Single _
      ) As Single Implements IOptionable.ImpliedVolatility

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer

      Try
         ' ***********************************************************
         ' * Locate the closest history record with the right date.
         ' * This assumes that the history records are in sorted
         ' * ascending order.
         ' ***********************************************************
         If mnNumRecords = 0 Then
            ' With no history, the result is 0 rather than a value from the model.
            Return 0
         End If

         ' The time of day is kept, and the Integer conversion rounds halves to even. 2.5 days
         ' becomes 2 and 3.5 days becomes 4. OptionPrice truncates both dates first.
         Dim nNumDaysToExp As Integer = CType(dExpirationDate.Subtract(dOnDate).TotalDays, Integer)
         If (nNumDaysToExp <= 0) Then      ' expired
            Return 0
         End If

         SyncLock (moHistoryLock)

            nWhere = Array.BinarySearch(matHistory, dOnDate)
            If nWhere < 0 Then
               nWhere = (Not nWhere) - 1
               If nWhere < 0 Then      ' earlier than the first record
                  Return 0    ' failure
               End If
            End If

            Return ImpliedVolatility( _
               bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
               matHistory(nWhere))

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   '''   Returns the day's option price, defaults to the open price.
   ''' </summary>
   ''' <param name="fStockPrice">Default price value to use in the absence of market data for the underlying.</param>
   Public Function OptionPrice( _
         ByVal dOnDate As Date, _
         ByVal bCall As Boolean, _
         ByVal fStrikePrice As Single, _
         ByVal dExpirationDate As Date, _
         ByVal fStockPrice As Single _
      ) As Single Implements IOptionable.OptionPrice

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer
      Dim fOptionPrice As Single
      Dim fImpliedVolatility As Single

      Try
         ' ***********************************************************
         ' * Locate the closest history record with the right date.
         ' * This assumes that the history records are in sorted
         ' * ascending order.
         ' ***********************************************************
         dExpirationDate = dExpirationDate.Date
         ' Both dates are cut to midnight so the day count is a whole number. An expiration later
         ' on the same day therefore counts as expired.
         dOnDate = dOnDate.Date
         ' Example: an expiration on the 20th priced on the 17th gives 3 days.
         Dim nNumDaysToExp As Integer = CType(dExpirationDate.Subtract(dOnDate).TotalDays, Integer)
         If (nNumDaysToExp <= 0) Then      ' expired
            Return 0
         End If

         SyncLock (moHistoryLock)

            nWhere = Array.BinarySearch(matHistory, dOnDate)
            If nWhere < 0 Then
               nWhere = (Not nWhere) - 1
               If nWhere < 0 Then      ' earlier than the first record
                  Return 0    ' failure
               End If
            End If

            fImpliedVolatility = ImpliedVolatility(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
               matHistory(nWhere))
            If (fImpliedVolatility = 0) Then
               Return 0
            End If

            If Not CalculateOptionValue(bCall, fStockPrice, fStrikePrice, _
                  matHistory(nWhere).fInterestRate, _
                  fImpliedVolatility, nNumDaysToExp, fOptionPrice) Then
               Return 0
            Else
               ' Math.Round rounds halves to even, so 1.125 becomes 1.12.
               Return Math.Round(fOptionPrice, 2)
            End If

         End SyncLock

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   ''' <summary>
   ''' Like OptionPrice, but live settings take priority. A non-zero underlying price and interest
   ''' rate together replace fStockPrice and the history's rate. Call or put parameters with a
   ''' non-zero VolSum replace the history record's volatility model.
   ''' </summary>
   Public Function OptionPriceEx( _
         ByVal dOnDate As Date, _
         ByVal bCall As Boolean, _
         ByVal fStrikePrice As Single, _
         ByVal dExpirationDate As Date, _
         ByVal fStockPrice As Single _
      ) As Single Implements IOptionable.OptionPriceEx

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nWhere As Integer
      Dim fOptionPrice As Single
      Dim dOptionPrice As Double
      Dim fInterestRate As Single
      Dim fImpliedVolatility As Double
      Dim ivparam As TypeIVParamsDouble
      Dim bOverride As Boolean


      Try
         ' ***********************************************************
         ' * Locate the closest history record with the right date.
         ' * This assumes that the history records are in sorted
         ' * ascending order.
         ' ***********************************************************
         dExpirationDate = dExpirationDate.Date
         dOnDate = dOnDate.Date
         Dim nNumDaysToExp As Integer = CType(dExpirationDate.Subtract(dOnDate).TotalDays, Integer)
         If (nNumDaysToExp <= 0) Then      ' expired
            Return 0
         End If

         SyncLock (moHistoryLock)

            nWhere = Array.BinarySearch(matHistory, dOnDate)
            If nWhere < 0 Then
               nWhere = (Not nWhere) - 1
            End If
            ' The live price and rate are used only together. If either one is 0, both come from
            ' the history record.
            If mfUnderlyingPrice <> 0 AndAlso mfInterestRate <> 0 Then
               fStockPrice = mfUnderlyingPrice
               fInterestRate = mfInterestRate
            Else
               If nWhere < 0 Then      ' earlier than the first record
                  Return 0    ' failure
               End If
               fInterestRate = matHistory(nWhere).fInterestRate
            End If

            ' A VolSum of 0 marks the parameters as unset.
            If bCall Then
               If mtCallParams.VolSum <> 0.0 Then
                  ivparam = mtCallParams
                  bOverride = True
               End If
            Else
               If mtPutParams.VolSum <> 0.0 Then
                  ivparam = mtPutParams
                  bOverride = True
               End If
            End If

            If bOverride Then
               fImpliedVolatility = ImpliedVolatilityDouble(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, ivparam)
               If (fImpliedVolatility = 0) Then
                  Return 0
               End If

               If Not CalculateOptionValueDouble(bCall, fStockPrice, fStrikePrice, _
                     fInterestRate, _
                     fImpliedVolatility, nNumDaysToExp, dOptionPrice) Then
                  Return 0
               Else
                  Return Math.Round(dOptionPrice, 2)
               End If
            Else
               If nWhere < 0 Then      ' earlier than the first record
                  Return 0    ' failure
               End If
               fImpliedVolatility = ImpliedVolatility(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
                  matHistory(nWhere))
               If (fImpliedVolatility = 0) Then
                  Return 0
               End If

               If Not CalculateOptionValue(bCall, fStockPrice, fStrikePrice, _
                     fInterestRate, _
                     fImpliedVolatility, nNumDaysToExp, fOptionPrice) Then
                  Return 0
               Else
                  Return Math.Round(fOptionPrice, 2)
               End If
            End If

         End SyncLock


      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Function

   Private Function ImpliedVolatility( _
         ByVal bCall As Boolean, _
         ByVal fStrikePrice As Single, _
         ByVal nNumDaysToExp As Integer, _
         ByVal fStockPrice As Single, _
         ByVal tRec As TypeOptionableHistoryRecord _
      ) As Single

      If bCall Then
         Return modOptionsUtils.ImpliedVolatility(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
            tRec.tParamsCalls.IVA, tRec.tParamsCalls.IVB, tRec.tParamsCalls.IVC, _
            tRec.tParamsCalls.IVD, tRec.tParamsCalls.IVE, tRec.tParamsCalls.IVAvg)
      Else
         Return modOptionsUtils.ImpliedVolatility(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
            tRec.tParamsPuts.IVA, tRec.tParamsPuts.IVB, tRec.tParamsPuts.IVC, _
            tRec.tParamsPuts.IVD, tRec.tParamsPuts.IVE, tRec.tParamsPuts.IVAvg)
      End If

   End Function

   Private Function ImpliedVolatilityDouble( _
         ByVal bCall As Boolean, _
         ByVal fStrikePrice As Double, _
         ByVal nNumDaysToExp As Integer, _
         ByVal fStockPrice As Double, _
         ByVal tParams As TypeIVParamsDouble _
      ) As Double

      Return modOptionsUtils.ImpliedVolatilityDouble(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
         tParams.IVA, tParams.IVB, tParams.IVC, _
         tParams.IVD, tParams.IVE, tParams.IVAvg)

   End Function

   ''' <summary>
   ''' On False, meaning no history, expired, or a date before the first record, both ByRef outputs
   ''' are left unchanged.
   ''' </summary>
   Private Function GetOptionStats( _
         ByVal dForDate As Date, _
         ByVal bCall As Boolean, _
         ByVal fStrikePrice As Single, _
         ByVal dExpirationDate As Date, _
         ByVal fStockPrice As Single, _
         ByRef fInterestRate As Single, _
         ByRef fImpliedVolatility As Single _
      ) As Boolean Implements IOptionable.GetOptionStats

      Dim nWhere As Integer
      Dim nNumDaysToExp As Integer

      If mnNumRecords = 0 Then
         Return False
      End If

      ' * make sure we compare dates only; otherwise optionprice will give a 0 value to the #s below

      dExpirationDate = dExpirationDate.Date
      dForDate = dForDate.Date

      ' Both dates were cut to midnight, so this is a whole count of days. An expiration on
      ' dForDate gives 0 and returns False.
      nNumDaysToExp = CType(dExpirationDate.Subtract(dForDate).TotalDays, Integer)
      If (nNumDaysToExp <= 0) Then      ' expired
         Return False
      End If

      SyncLock (moHistoryLock)

         nWhere = Array.BinarySearch(matHistory, dForDate)
         If nWhere < 0 Then
            nWhere = (Not nWhere) - 1
            If nWhere < 0 Then      ' earlier than the first record
               Return False       ' failure
            End If
         End If

         fInterestRate = matHistory(nWhere).fInterestRate
         fImpliedVolatility = ImpliedVolatility(bCall, fStrikePrice, nNumDaysToExp, fStockPrice, _
            matHistory(nWhere))

      End SyncLock

      Return True

   End Function


   ''' <summary>
   ''' Replaces the historical chains with the supplied options. Each option is wrapped in a new
   ''' contract, and within a side only the first contract with a given symbol is kept.
   ''' </summary>
   Public Sub LoadHistChain( _
      ByVal oHistCall As SortedList(Of Date, IOption()), _
      ByVal oHistPut As SortedList(Of Date, IOption()) _
   ) Implements IOptionable.LoadHistChain

      Dim sErrDesc As String = String.Empty   ' Native error description.
      Dim nOption As Integer
      Dim oContract As IOptionContract
      Dim aoOptions() As IOption

      ' *********************************************************
      ' * NOTE CAREFULLY: Condition variables for revised efficient
      ' * option price data cache in VTOTAL. This matters only for
      ' * the custom backtest and Trade Tester runs that pickup all
      ' * historical data via a function call rather than READ the
      ' * data from disk.
      ' * 1> The inner Options in the transfer containers MUST HAVE the
      ' *    stock Price field set also. It comes from, kind of, the day's
      ' *    open price = StockBar close price. The price is over-ridden for
      ' *    use in O.Price() verb calls and is modeled on this field.
      ' * 2> The Date (timestamp) is key. For performance reasons, and due
      ' *    to the fact that the user had to evaluate an option on the
      ' *    current expiration (including today at Backtest startup) prior
      ' *    to it expiring we now allow TODAY's date to be used for
      ' *    options expiring TODAY (date = time zero). i.e. today's day on
      ' *    the optionable in the transfer may indeed indicate 0 Days To
      ' *    Expiration, but before app startup (pre-market) Date = yesterday
      ' *    and at this point Date is moved up to TODAY, a new day, when
      ' *    YESTERDAY's better known as EXPIRED.
      ' *
      ' *       As from previous days the Options' expirations and strikes
      ' *       have to match up in order to be recognized in the Option
      ' *       price calculation in the optionable serverside through .Price().
      ' *    3> The generated pricing data has to be accurate within the
      ' *       currently executing BACKTEST or RUN, Category, Strategy.
      ' *       Score data will not be.
      ' *
      ' *       Currently the historical price changes that can occur for
      ' *       WEEKLY contracts that like the MONTHLY ones used for
      ' *       modeling trade here:
      ' *          On 4-8 Weekly expires on 4-22
      ' *          By moving the key needed date up to 4-15 we can recognize
      ' *          a new modelled contract on which we will need to know
      ' *          whether the pricing model is efficient or not......
      ' *********************************************************

      Try

         ' The historical sorted arrays are not reset here. They are rebuilt only when
         ' SortHistorical finds their length changed.
         ClearHistChain()

         For Each aoOptions In oHistCall.Values
            For nOption = 0 To aoOptions.Length - 1
               oContract = New COptionContract
               oContract.Contract = aoOptions(nOption)
               AddHistContract(oContract)
            Next
         Next

         For Each aoOptions In oHistPut.Values
            For nOption = 0 To aoOptions.Length - 1
               oContract = New COptionContract
               oContract.Contract = aoOptions(nOption)
               AddHistContract(oContract)
            Next
         Next

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
         Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDesc, False)
      End Try

   End Sub

#End Region

   ''' <summary>
   ''' Returns the index of the strike equal to the price, or the boundary where strikes cross the
   ''' price. In-the-money picks take the index before the boundary, and out-of-the-money picks take
   ''' the boundary itself. Returns -1 when the crossing is never found.
   ''' </summary>
   Private Function FindBaseContractIndex( _
      ByVal oChain() As IOptionContract, _
      ByVal bITM As Boolean, _
      ByVal fStockPrice As Single, _
      ByRef bAtMoney As Boolean _
   ) As Integer

      Dim nLoop As Integer
      Dim nIndex As Integer = (-1)

      bAtMoney = False

      ' Calls are expected in ascending strike order and puts in descending order, so the first
      ' strike past the price marks the boundary.
      For nLoop = 0 To oChain.Length - 1
         Dim oContract As IOptionContract = oChain(nLoop)

         ' This is an exact Single comparison, so a price that falls between strikes never sets
         ' bAtMoney.
         If oContract.Contract.StrikePrice = fStockPrice Then
            bAtMoney = True
            Return nLoop
         End If

         ' Example: calls at 115, 120 and 125 with the price at 122. The crossing is at index 2
         ' (125), so in the money returns 1 (120). If the first strike is already past the price,
         ' the result is -1.
         If bITM Then
            If oContract.Contract.Call AndAlso fStockPrice - oContract.Contract.StrikePrice < 0 Then
               nIndex = nLoop - 1
               Exit For
            ElseIf Not oContract.Contract.Call AndAlso fStockPrice - oContract.Contract.StrikePrice > 0 Then
               nIndex = nLoop - 1
               Exit For
            End If
         Else
            If oContract.Contract.Call AndAlso fStockPrice - oContract.Contract.StrikePrice < 0 Then
               nIndex = nLoop
               Exit For
            ElseIf Not oContract.Contract.Call AndAlso fStockPrice - oContract.Contract.StrikePrice > 0 Then
               nIndex = nLoop
               Exit For
            End If
         End If

         oContract = Nothing
      Next

      ' When no strike crosses the price, the result is -1 for both modes.
      Return nIndex

   End Function

   ''' <summary>
   ''' Groups contracts by exact expiration, time included, and keeps their input order within each
   ''' group. Contracts expiring before dCurrentDate's day are left out. Returns Nothing rather than
   ''' an empty list when nothing is left.
   ''' </summary>
   Private Function GetSortedChainGroupedByDate( _
      ByVal oChain() As IOptionContract, _
      ByVal dCurrentDate As Date _
   ) As SortedList(Of Date, IOptionContract())

      Dim aoContracts() As IOptionContract
      Dim nLoop As Integer
      Dim colGroup As ArrayList
      Dim oGroups As New SortedList(Of Date, ArrayList)()
      Dim oRet As New SortedList(Of Date, IOptionContract())()

      If oChain Is Nothing OrElse oChain.Length = 0 Then
         Return Nothing
      End If

      For nLoop = 0 To oChain.Length - 1
         Dim oContract As IOptionContract = oChain(nLoop)

         ' * Skip expired contracts.
         If oContract.Contract.ExpirationDate.Date < dCurrentDate.Date Then
            ' The cut-off is by day only, so a contract that expires today is kept.
            Continue For
         End If

         ' Two expirations on the same day with different times form separate groups.
         If oGroups.ContainsKey(oContract.Contract.ExpirationDate) Then
            colGroup = oGroups(oContract.Contract.ExpirationDate)
            colGroup.Add(oChain(nLoop))
         Else
            colGroup = New ArrayList()
            colGroup.Add(oChain(nLoop))
            oGroups.Add(oContract.Contract.ExpirationDate, colGroup)
         End If

         oContract = Nothing
      Next

      If oGroups.Count = 0 Then
         Return Nothing
      End If

      For nLoop = 0 To oGroups.Count - 1
         aoContracts = DirectCast(oGroups.Values(nLoop).ToArray(GetType(IOptionContract)), IOptionContract())
         oRet.Add(oGroups.Keys(nLoop), aoContracts)
      Next

      Return oRet

   End Function

   ' * Strips a leading $ and any dots from the symbol.
   Private Function FixUnderlyingSymbol(ByVal sSymbol As String) As String

      Dim sFixedSymbol As String

      ' Example: "$BRK.B" becomes "BRKB".
      If sSymbol.StartsWith("$") Then
         sFixedSymbol = sSymbol.Substring(1)
      Else
         sFixedSymbol = sSymbol
      End If

      If sFixedSymbol.Contains(".") Then
         sFixedSymbol = sFixedSymbol.Replace(".", "")
      End If

      Return sFixedSymbol

   End Function


End Class
