' Keeps an in-memory, reference-counted cache of COptionable objects keyed by symbol, filling each
' one from the local chain file, stored modeled history and a symbols database, and refreshing it
' from a pooled distribution-server connection. LoadOptionable and UnloadOptionable raise and
' lower an entry's count. UpdateOptionable refreshes synchronously, while BeginUpdateOptionable
' folds concurrent requests for the same key into one thread-pool work item whose completion
' signals every waiting result. Each refresh builds a fresh COptionable from the download, merges
' it into the cached one under moOptionDataLock (on moThreadSynch's thread when that control needs
' Invoke), then saves the chain and the optionable flag. Exceptions accepted by
' FilterNativeException are logged, and the member then returns its type's default.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modDBUtils
Imports VelnoMex.modOptionsUtils
Imports ZenveLor.modDateDeclarations
Imports ZenveLor.modTypeDeclarations
Imports ZenveLor.modIQAccess
Imports System.Diagnostics
Imports ZenveLor.modLocalize

Public Class COptionsDataManager
    Implements IOptionsDataManager

    ''' <summary>
    ''' Gathers every async result waiting on one queued update. BeginUpdateOptionable adds to
    ''' AsyncResults while holding a SyncLock on this instance, and UpdateOptionableThread completes
    ''' them all under the same lock.
    ''' </summary>
    Private Class OptionableRequestInfo
        Public AsyncResults As List(Of CUpdateOptionableAsyncResult)
        Public Sub New()
            AsyncResults = New List(Of CUpdateOptionableAsyncResult)
        End Sub
    End Class

    'contains cached COptionable objects
    Private maoOptionData As Dictionary(Of String, COptionable)
    ''' <summary>
    ''' Guards maoOptionData and the contents of the cached objects. Every use in this class takes
    ''' the write lock, even for plain lookups, so all cache access is serialized.
    ''' </summary>
    Private moOptionDataLock As ReaderWriterLockSlim

    'busy state
    Private mbBusy As Boolean

    'database version
    Private moDbVersionPrevVolume As Version
    ''' <summary>
    ''' Minimum version IsValidOptionableV2DB accepts before it queries the UnderlyingSymbols table.
    ''' </summary>
    Private moDbVersionUnderlying As Version
    ''' <summary>
    ''' Minimum version Initialize checks the symbols database against. A lower version is only
    ''' logged and does not block later calls.
    ''' </summary>
    Private moDbVersionRequired As Version

    'data for asynch invocation of the delegate
    Private moThreadSynch As Windows.Forms.UserControl
    ''' <summary>
    ''' Passed to moThreadSynch.Invoke so the cache merge in UpdateOptionableInCache runs on the
    ''' control's thread instead of the worker's.
    ''' </summary>
    Private moUpdateOptionableInCache As DelegateUpdateOptionable

    'queued requests
    Private moQueuedRequests As Dictionary(Of String, OptionableRequestInfo)

    ''' <summary>
    ''' Checks entitlement and that the symbols database in use is installed at moDbVersionRequired
    ''' or later, and logs when it is not. It assigns no fields and returns quietly in every failing
    ''' case.
    ''' </summary>
    Public Sub Initialize(sDatabasePath As String)

        Dim sNativeError As String = ""

        Try
            'If not entitled then exit right here. But first clean up
            If goSecurity Is Nothing OrElse Not (goSecurity.AuthorizedOptionsModule() _
                    Or goSecurity.AuthorizedOptionsModule2()) Then
                Exit Sub
            End If
            If goDBCD Is Nothing Then Exit Sub

            Dim oDBOptionV1 As CClientDatabase
            ' With the V2 entitlement a missing V2 database is logged. For the plain options
            ' database only an old version is logged, and a missing one passes silently.
            If goSecurity.AuthorizedOptionsModule2() Then

                oDBOptionV1 = goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeOptionableEquityV2)

                If oDBOptionV1 Is Nothing Then
                    modOTError.Log("Optionable V2 database not installed")
                    Exit Sub
                End If
                If oDBOptionV1.DatabaseVersion < moDbVersionRequired Then
                    modOTError.Log("Incorrent version for Optionable V2 database: installed={0}, required={1}", oDBOptionV1.DatabaseVersion.ToString, moDbVersionRequired.ToString)
                    Exit Sub
                End If
            Else
                oDBOptionV1 = goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeOption)

                If oDBOptionV1 IsNot Nothing AndAlso oDBOptionV1.DatabaseVersion < moDbVersionRequired Then
                    modOTError.Log("Incorrent version for options database: installed={0}, required={1}", oDBOptionV1.DatabaseVersion.ToString, moDbVersionRequired.ToString)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes moThreadSynch and clears it. From then on UpdateOptionableInternal merges on the
    ''' calling thread, because its Invoke path needs a live control.
    ''' </summary>
    Public Sub Terminate()

        Dim sNativeError As String = ""

        Try
            'Terminate was running before initialize
            If moThreadSynch Is Nothing Then
                Exit Sub
            End If
            moThreadSynch.Dispose()
            moThreadSynch = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' mbBusy is set only by UpdateOptionable around its synchronous call. Updates started through
    ''' BeginUpdateOptionable do not change it.
    ''' </summary>
    Public ReadOnly Property Busy() As Boolean Implements IOptionsDataManager.Busy
        Get
            Dim sNativeError As String = ""

            Try
                Busy = mbBusy
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached COptionable for sSymbol with its RefCount raised. Otherwise it builds one
    ''' from the local chain file, stored history and symbols database, and caches it with RefCount
    ''' 1. Without entitlement or goDBCD it returns an uncached, uncounted object. Callers pair each
    ''' call with UnloadOptionable.
    ''' </summary>
    Public Function LoadOptionable(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As IOptionable Implements IOptionsDataManager.LoadOptionable

        Dim sNativeError As String = ""

        Try

            Dim oDB As CClientDatabase
            Dim oOptionable As COptionable
            Dim uSymbol As TypeSymbol

            If Not IsEntitledForOptions() Then
                Return New COptionable(sSymbol, sCountry, sExchange)
            End If
            If goDBCD Is Nothing Then Return New COptionable(sSymbol, sCountry, sExchange)

            ' The lock is released during the slow load below, so two callers can each build an
            ' object for the same symbol. The second lookup further down settles which one is
            ' kept.
            moOptionDataLock.EnterWriteLock()
            Try

                ' The cache key is the symbol alone. Country, exchange and symbol type play no
                ' part, so one symbol on two exchanges shares a single entry.
                If maoOptionData.TryGetValue(sSymbol, oOptionable) Then
                    oOptionable.RefCount += 1
                    Return oOptionable
                End If
            Finally
                moOptionDataLock.ExitWriteLock()
            End Try
            oOptionable = New COptionable(sSymbol, sCountry, sExchange)
            oOptionable.RefCount = 1

            'determine if optionable symbol

            If goSecurity.AuthorizedOptionsModule2() Then 'get from symbols database

                ' With the V2 entitlement the US V2 database is preferred. If it lacks
                ' UnderlyingSymbols or is too old, the country's options database is used instead.
                oDB = goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeOptionableEquityV2)
                If Not IsValidOptionableV2DB(oDB) Then

                    oDB = goDBCD.GetSymbolsDatabase(sCountry, enuSymbolType.enuSymbolTypeOption)

                End If
            Else

                oDB = goDBCD.GetSymbolsDatabase(sCountry, enuSymbolType.enuSymbolTypeOption)
            End If

            ' The database that was picked counts only if it also has UnderlyingSymbols at
            ' moDbVersionUnderlying or later. Otherwise SupportsOptions stays False until the
            ' fallback below.
            If IsValidOptionableV2DB(oDB) Then

                oOptionable.SupportsOptions = IsOptionableSymbol(oDB, sSymbol, sCountry, sExchange, nSymbolType)

            End If

            ' IIf returns Object. Option Strict Off lets it convert to the enum at run time.
            uSymbol = New TypeSymbol(sSymbol, sCountry, sExchange, IIf(goSecurity.AuthorizedOptionsModule2(), enuSymbolType.enuSymbolTypeOptionableEquityV2, enuSymbolType.enuSymbolTypeOptionableEquity))

            ' The chain and the history must be loaded before the fallback below, because it reads
            ' HasChain and HistoryStartDate.
            LoadOptionableChain(oOptionable, uSymbol)
            LoadOptionableHistory(oOptionable)

            'choose the default for the supportsoptions option
            If oOptionable.SupportsOptions = False Then
                ' SupportsOptions becomes True if a chain was loaded or the history has a start
                ' date. Example: no chain and HistoryStartDate = Date.MinValue gives False; no
                ' chain but any loaded history start date gives True.
                oOptionable.SupportsOptions = Not (oOptionable.HasChain = False _
                    AndAlso oOptionable.HistoryStartDate = Date.MinValue)
            End If

            Dim oCachedOptionable As COptionable
            moOptionDataLock.EnterWriteLock()
            Try

                ' Another caller may have cached the symbol while the lock was released. In that
                ' case the object just built is dropped and the cached one is returned with its
                ' count raised, so the cache never holds two instances for a symbol.
                If maoOptionData.TryGetValue(sSymbol, oCachedOptionable) Then
                    oCachedOptionable.RefCount += 1
                    Return oCachedOptionable
                End If
                maoOptionData.Add(sSymbol, oOptionable)
            Finally
                moOptionDataLock.ExitWriteLock()
            End Try
            Return oOptionable
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Lowers RefCount and returns the new value while it is still positive. At zero or below it
    ''' removes the cache entry and returns 0. Example: after two LoadOptionable calls, two unloads
    ''' return 1 and then 0. The entry is removed by Symbol, not by instance.
    ''' </summary>
    Public Function UnloadOptionable(oOptionable As IOptionable) As Integer Implements IOptionsDataManager.UnloadOptionable

        Dim sNativeError As String = ""

        Try

            ' Option Strict Off allows this implicit narrowing. It fails at run time for any
            ' IOptionable that is not a COptionable.
            Dim oRealOptionable As COptionable = oOptionable

            moOptionDataLock.EnterWriteLock()
            Try
                oRealOptionable.RefCount -= 1
                If oRealOptionable.RefCount > 0 Then

                    Return oRealOptionable.RefCount
                End If

                If maoOptionData.ContainsKey(oRealOptionable.Symbol) Then

                    maoOptionData.Remove(oRealOptionable.Symbol)
                End If
            Finally
                moOptionDataLock.ExitWriteLock()
            End Try

            Return 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs one update on the caller's thread. The inner Finally clears mbBusy even when the update
    ''' throws.
    ''' </summary>
    Public Function UpdateOptionable(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, bChain As Boolean, bModeledData As Boolean, bForce As Boolean) As Boolean Implements IOptionsDataManager.UpdateOptionable

        Dim sNativeError As String = ""

        Try
            mbBusy = True
            Try
                Return UpdateOptionableInternal(sSymbol, sCountry, sExchange, nSymbolType, bChain, bModeledData, bForce)
            Finally
                mbBusy = False
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    Public Function UpdateOptionablePartial(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, oRefContracts As List(Of ZenveLor.IOption), nMinusStrikes As Integer, nPlusStrikes As Integer, nMinusMonths As Integer, nPlusMonths As Integer, bIncludeWeekly As Boolean, bForce As Boolean) As Boolean Implements IOptionsDataManager.UpdateOptionablePartial

        Dim sNativeError As String = ""

        Try
            Throw New NotImplementedException("UpdateOptionablePartial is not implemented")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    'PARTIAL COPY RATING PHASE 2
    'retrieve the existing COptionable object matching the symbol information,
    'or created a new one if such a symbol is not present in the cache
    'WITHOUT increasing its reference count

    Friend Function GetOptionable(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As IOptionable

        Dim oOptionable As COptionable

        ' Unlike LoadOptionable, it returns Nothing here instead of an uncached object.
        If Not IsEntitledForOptions() Then Return Nothing
        If goDBCD Is Nothing Then Return Nothing

        moOptionDataLock.EnterWriteLock()
        Try

            ' A missing symbol gets a bare object, added with whatever RefCount COptionable starts
            ' with. A later LoadOptionable finds this entry and counts up from that value.
            If Not maoOptionData.TryGetValue(sSymbol, oOptionable) Then

                oOptionable = New COptionable(sSymbol, sCountry, sExchange)

                maoOptionData.Add(sSymbol, oOptionable)
            End If

            Return oOptionable
        Finally

            moOptionDataLock.ExitWriteLock()
        End Try
    End Function

    ''' <summary>
    ''' Update optionable in cache from the OA server (synchronous)
    ''' </summary>
    ''' <param name="sSymbol">symbol</param>
    ''' <param name="sCountry">country</param>
    ''' <param name="sExchange">exchange</param>
    ''' <param name="nSymbolType">symbol type</param>
    ''' <param name="bChain">true to download the chain</param>
    ''' <param name="bModeledData">true to download the modeled data</param>
    ''' <param name="bForce">true to update even if the chain was updated within the update interval</param>
    ''' <returns>true on success, false on failure</returns>
    ''' <remarks>This function blocks until the download is complete.</remarks>

    Private Function UpdateOptionableInternal(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, bChain As Boolean, bModeledData As Boolean, bForce As Boolean) As Boolean
        ' Becomes True only when the cached entry was last updated on another day.
        ' UpdateOptionableInCache then clears the cached chain before merging.
        Dim bForceUpdate As Boolean
        ' Stays at the Date default unless the cached entry was updated on the same day. It is
        ' handed to DownloadOptionChain and then stored as the new MostRecentQuoteTime.
        Dim dtQuote As Date
        Dim sngIR As Single
        Dim sngCurrent As Single
        Dim tParamsCalls As TypeIVParamsDouble
        Dim tParamsPuts As TypeIVParamsDouble
        Dim oContracts As IList(Of IOptionContract)
        Dim oOptionable As COptionable
        Dim oConnection As CDistributionConn
        Dim oContract As COptionContract
        Dim oRealOptionable As COptionable
        Dim oConnInfo As COmniDataConnection
        Dim oStopwatch As Stopwatch
        Dim tSymbol As TypeSymbol
        Dim bSuccess As Boolean

        If Not IsEntitledForOptions() Then Return False

        'get the option chain of coming from server or cache

        moOptionDataLock.EnterWriteLock()
        Try

            If maoOptionData.TryGetValue(sSymbol, oOptionable) Then

                'Check the LastUpdate time to ensure we update when
                'the chain is outdated. This was never done before

                'Adding forced update flag even when LastUpdate is 
                'more recent than pre-determined refresh rate

                If Now.DayOfYear = oOptionable.LastUpdated.DayOfYear Then

                    If Not bForce Then
                        Dim ts As TimeSpan = Now.Subtract(oOptionable.LastUpdated)
                        ' Example: with an interval of 300 seconds, a chain updated 120 seconds
                        ' ago returns True with no download, while one updated 400 seconds ago is
                        ' downloaded again. bForce skips this check.
                        If ts.TotalSeconds < goGlobals.OptionChainUpdateInterval Then
                            goOptionsDataTracing.TraceVerbose("{0}: Option chain not updated, already updated at {1}.",
                                sSymbol, oOptionable.LastUpdated)
                            ' Returning inside the Try still runs the Finally, so the lock is
                            ' released.
                            Return True
                        End If
                    End If

                    'Part of the agenda now -- get the latest known quote time from
                    'the cached optionable if we are not updating the chain
                    dtQuote = oOptionable.MostRecentQuoteTime

                Else

                    'Force the chain update if the last update was in the previous
                    'day
                    bForceUpdate = True
                End If
            End If
        Finally

            ' No lock is held during the download below, so other cache calls are not blocked by
            ' network time.
            moOptionDataLock.ExitWriteLock()
        End Try

        'get server connection
        oConnInfo = COmniDataConnectionPool.Instance.GetConnection(60)
        ' Without a pooled connection the update fails before any object is built or any download
        ' starts.
        If oConnInfo Is Nothing Then

            goOptionsDataTracing.TraceVerbose("{0}: Option chain not updated, server connection not available.", sSymbol)
            Return False
        End If
        oConnection = oConnInfo.Connection

        ' Marks the pooled connection as in use. The Finally below clears the flag on every exit,
        ' including the early Return False.
        oConnInfo.Busy = True

        oStopwatch = Stopwatch.StartNew

        Try
            'create new optionable object
            oRealOptionable = New COptionable(sSymbol, sCountry, sExchange)

            tSymbol = New TypeSymbol(sSymbol, sCountry, sExchange, IIf(goSecurity.AuthorizedOptionsModule2(), enuSymbolType.enuSymbolTypeOptionableEquityV2, enuSymbolType.enuSymbolTypeOptionableEquity))

            If bChain Then
                'download the option chain
                oStopwatch.Restart()

                oContracts = oConnection.DownloadOptionChain(sSymbol, sCountry, sExchange, tSymbol.nType, Now.Date, dtQuote, _
                                                            tParamsCalls, tParamsPuts, sngCurrent, sngIR)

                ' A failed chain download ends the whole update: no history is downloaded and the
                ' cache is not touched.
                If oContracts Is Nothing Then
                    goOptionsDataTracing.TraceVerbose("{0}: DownloadOptionChain returned nothing.", sSymbol)
                    Return False
                End If

                oStopwatch.Stop()

                goOptionsDataTracing.TraceVerbose("{0}: DownloadOptionChain from the server took {1} ms.", sSymbol, oStopwatch.ElapsedMilliseconds)

                oStopwatch.Restart()

                For Each oContract In oContracts
                    ' The option type is recomputed from the expiration date before validation, so
                    ' IsValidOption sees the derived type. Contracts it rejects are dropped.
                    oContract.Contract.Type = DetermineOptionType(oContract.Contract.ExpirationDate)
                    If oRealOptionable.IsValidOption(oContract.Contract) Then

                        oRealOptionable.AddContract(oContract)
                    End If

                Next

                oStopwatch.Stop()
                goOptionsDataTracing.TraceVerbose("{0}: Updating Optionable took {1} ms.", sSymbol, oStopwatch.ElapsedMilliseconds)

                ' The guard avoids building the call and put chains for their counts when verbose
                ' tracing is off.
                If goOptionsDataTracing.TraceVerboseEnabled Then

                    goOptionsDataTracing.TraceVerbose("{0}: Option chain updated, {1} calls, {2} puts.", sSymbol, oRealOptionable.Chain(True).Count, oRealOptionable.Chain(False).Count)
                End If

                oRealOptionable.MostRecentQuoteTime = dtQuote
                oRealOptionable.CallParams = tParamsCalls
                oRealOptionable.PutParams = tParamsPuts
                oRealOptionable.UnderlyingPrice = sngCurrent
                oRealOptionable.InterestRate = sngIR
            End If

            ' A failed history download only clears bModeledData. The chain is still merged into
            ' the cache, but it is not saved and no history is copied.
            If bModeledData Then
                oStopwatch.Restart()
                'download and update history
                bSuccess = DownloadOptionableHistory(oConnection, tSymbol)
                If Not bSuccess Then

                    oStopwatch.Stop()
                    goOptionsDataTracing.TraceVerbose("{0}: DownloadOptionableHistory failed.", sSymbol)
                    bModeledData = False

                Else

                    oStopwatch.Stop()
                    goOptionsDataTracing.TraceVerbose("{0}:DownloadOptionableHistory took {1} ms.", sSymbol, oStopwatch.ElapsedMilliseconds)
                    oStopwatch.Restart()

                    LoadOptionableHistory(oRealOptionable)

                    oStopwatch.Stop()
                    goOptionsDataTracing.TraceVerbose("{0}:LoadOptionableHistory took {1} ms.", sSymbol, oStopwatch.ElapsedMilliseconds)
                End If
            End If

        Finally
            ' The connection is released before the cache merge, so it is held only for the
            ' downloads.
            oConnInfo.Busy = False
        End Try

        'write to cache
        oStopwatch.Restart()

        ' While moThreadSynch exists, the cache merge runs on the thread that owns it, so calls
        ' from thread-pool workers go through Invoke, which blocks until the merge finishes.
        ' bModeledData is passed as both bSaveChain and bHistory, so the chain is written to
        ' disk and the optionable flag stored only when modeled history was also downloaded
        ' successfully.
        Dim oThreadSynch As Windows.Forms.UserControl = moThreadSynch
        ' Copying the field to a local keeps the Nothing check and the Invoke on the same
        ' reference, even if Terminate clears the field in between.
        If oThreadSynch IsNot Nothing AndAlso Not oThreadSynch.IsDisposed AndAlso oThreadSynch.InvokeRequired Then
            'we need to update the cache optionable through the delegate call
            oThreadSynch.Invoke(moUpdateOptionableInCache, tSymbol, oRealOptionable, bChain, bModeledData, bModeledData, bForceUpdate)
            oStopwatch.Stop()
            goOptionsDataTracing.TraceVerbose("{0}: Updating Option Chain Data in cache INVOKE took {1} ms.", sSymbol, oStopwatch.ElapsedMilliseconds)

        Else
            UpdateOptionableInCache(tSymbol, oRealOptionable, bChain, bModeledData, bModeledData, bForceUpdate)
            oStopwatch.Stop()
            goOptionsDataTracing.TraceVerbose("{0}: Updating Option Chain Data in cache DIRECT took {1} ms.", sSymbol, oStopwatch.ElapsedMilliseconds)
        End If

        ' Returns True even when neither a chain nor a history was requested, or when the history
        ' download failed.
        Return True

    End Function

    ''' <summary>
    ''' The signature must match UpdateOptionableInCache, because Invoke passes the six arguments
    ''' positionally.
    ''' </summary>
    Private Delegate Sub DelegateUpdateOptionable(tSymbol As TypeSymbol, oOptionable As COptionable, bChain As Boolean, bSaveChain As Boolean, bHistory As Boolean, bForceUpdate As Boolean)

    ''' <summary>
    ''' Merges a freshly downloaded object into the cached one under the lock. If the symbol is not
    ''' cached, the fresh object itself becomes the entry. After the lock is released it stamps
    ''' LastUpdated, sets SupportsOptions from HasChain and, if asked, writes the optionable flag
    ''' and the chain file.
    ''' </summary>
    Private Sub UpdateOptionableInCache(tSymbol As TypeSymbol, oOptionable As COptionable, bChain As Boolean, bSaveChain As Boolean, bHistory As Boolean, bForceUpdate As Boolean)
        Dim oContract As IOptionContract
        Dim oDB As CClientDatabase
        Dim oOptionableInCache As COptionable
        Dim bExists As Boolean

        moOptionDataLock.EnterWriteLock()
        Try

            'get the current optionable in the cache
            bExists = maoOptionData.TryGetValue(oOptionable.Symbol, oOptionableInCache)

            If bExists Then

                'update all important type things from the new optionable
                'note the copying of collections is restricted to just the option contract
                'collection
                If bChain Then

                    ' On a new day the cached chain is cleared, so contracts missing from today's
                    ' download disappear. Otherwise UpdateContract merges, and contracts absent
                    ' from the download stay.
                    If bForceUpdate Then oOptionableInCache.ClearChain()
                    For Each oContract In oOptionable.Chain(True)
                        oOptionableInCache.UpdateContract(oContract)

                    Next oContract

                    For Each oContract In oOptionable.Chain(False)
                        oOptionableInCache.UpdateContract(oContract)
                    Next

                    'maintain the latest quote time
                    If oOptionable.MostRecentQuoteTime > oOptionableInCache.MostRecentQuoteTime Then

                        oOptionableInCache.MostRecentQuoteTime = oOptionable.MostRecentQuoteTime
                    End If

                    ' The model parameters, underlying price and rate are replaced from the
                    ' download without comparison.
                    oOptionableInCache.CallParams = oOptionable.CallParams
                    oOptionableInCache.PutParams = oOptionable.PutParams
                    oOptionableInCache.UnderlyingPrice = oOptionable.UnderlyingPrice
                    oOptionableInCache.InterestRate = oOptionable.InterestRate
                End If

                ' CopyHistoryTo overwrites the cached object's history only when bHistory is set,
                ' which happens only after a successful history download.
                If bHistory Then
                    'update the history too
                    oOptionable.CopyHistoryTo(oOptionableInCache)
                End If

            Else

                ' A new entry is added even when bChain is False.
                maoOptionData.Add(oOptionable.Symbol, oOptionable)
                oOptionableInCache = oOptionable
            End If

        Finally
            moOptionDataLock.ExitWriteLock()
        End Try

        ' These steps change the cached object after the write lock has been released.
        If bChain Then

            'the cache has the update time corresponding to the chain
            oOptionableInCache.LastUpdated = Now

            'Set the SupportsOptions flag
            oOptionableInCache.SupportsOptions = oOptionableInCache.HasChain

            If goOptionsDataTracing.TraceVerboseEnabled Then

                goOptionsDataTracing.TraceVerbose("{0}: Option chain CACHE updated, {1} calls, {2} puts.", oOptionableInCache.Symbol, _
                    oOptionableInCache.Chain(True).Count, oOptionableInCache.Chain(False).Count)
            End If

            'save the option chain
            If bSaveChain Then

                ' The database is chosen as in LoadOptionable, except that the country comes from
                ' tSymbol rather than being fixed to US.
                If goSecurity.AuthorizedOptionsModule2() Then
                    oDB = goDBCD.GetSymbolsDatabase(tSymbol.sCountry, enuSymbolType.enuSymbolTypeOptionableEquityV2)

                    If Not IsValidOptionableV2DB(oDB) Then
                        'Fall back to the options database

                        oDB = goDBCD.GetSymbolsDatabase(tSymbol.sCountry, enuSymbolType.enuSymbolTypeOption)

                    End If
                Else

                    oDB = goDBCD.GetSymbolsDatabase(tSymbol.sCountry, enuSymbolType.enuSymbolTypeOption)
                End If


                ' The flag is written only to a database that has UnderlyingSymbols at a valid
                ' version. The chain file below is saved in any case.
                If IsValidOptionableV2DB(oDB) Then

                    UpdateOptionableFlag(oDB, tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nType, oOptionableInCache.SupportsOptions)
                End If

                SaveOptionableChain(oOptionableInCache, tSymbol)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks the symbol up in the cache only. Returning Nothing from a Date function yields
    ''' Date.MinValue, so uncached symbols report MinValue.
    ''' </summary>
    Public Function OptionableLastUpdated(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As Date Implements IOptionsDataManager.OptionableLastUpdated

        Dim sNativeError As String = ""

        Try
            Dim oOptionable As COptionable

            moOptionDataLock.EnterWriteLock()
            Try

                If maoOptionData.TryGetValue(sSymbol, oOptionable) Then

                    Return oOptionable.LastUpdated

                Else

                    Return Nothing
                End If

            Finally
                moOptionDataLock.ExitWriteLock()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Folds requests that share a symbol, country, exchange and type into one download. The first
    ''' request queues a thread-pool work item, and later ones only add their own result to the
    ''' pending list. Their bChain and bModeledData values are ignored. Returns Nothing without
    ''' entitlement.
    ''' </summary>
    Public Function BeginUpdateOptionable(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, bChain As Boolean, bModeledData As Boolean, oState As Object, oCallback As IOptionsDataManager.UpdateOptionableAsyncCallback) As CUpdateOptionableAsyncResult Implements IOptionsDataManager.BeginUpdateOptionable

        Dim sNativeError As String = ""

        Try

            Dim oRequestInfo As OptionableRequestInfo
            Dim bRequestExists As Boolean
            Dim sKey As String
            Dim oAsyncResult As CUpdateOptionableAsyncResult

            If Not IsEntitledForOptions() Then Return Nothing

            'queue the request
            SyncLock moQueuedRequests

                ' The queue key covers all four fields, while the cache itself is keyed by symbol
                ' alone.
                sKey = Key(sSymbol, sCountry, sExchange, nSymbolType)
                If Not moQueuedRequests.TryGetValue(sKey, oRequestInfo) Then

                    oRequestInfo = New OptionableRequestInfo()
                    moQueuedRequests.Add(sKey, oRequestInfo)

                Else

                    bRequestExists = True
                End If

                oAsyncResult = New CUpdateOptionableAsyncResult(sSymbol, sCountry, sExchange, nSymbolType, oState, oCallback)

                ' The worker walks AsyncResults under this same lock, so adding here cannot
                ' overlap its loop. Because the worker also removes the key under moQueuedRequests
                ' before completing results, each result added here is either completed by the
                ' running worker or starts a new one.
                SyncLock oRequestInfo
                    oRequestInfo.AsyncResults.Add(oAsyncResult)
                End SyncLock

                ' The last parameter, True, becomes bForce in the worker, so queued updates always
                ' skip the update-interval check.
                If Not bRequestExists Then
                    'queue a thread to update optionable

                    Dim oParams() As Object = {oRequestInfo, sSymbol, sCountry, sExchange, nSymbolType, bChain, bModeledData, True}
                    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf UpdateOptionableThread), oParams)
                End If

            End SyncLock

            Return oAsyncResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Blocks until the worker signals the result. It does not rethrow the exception the worker
    ''' stores on the result, so callers must read that themselves.
    ''' </summary>
    Public Sub EndUpdateOptionable(oResult As IAsyncResult) Implements IOptionsDataManager.EndUpdateOptionable

        Dim sNativeError As String = ""

        Try

            If Not oResult.IsCompleted Then

                oResult.AsyncWaitHandle.WaitOne()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the parameter array in the order BeginUpdateOptionable built it. The indexes must
    ''' match that order.
    ''' </summary>
    Private Sub UpdateOptionableThread(oState As Object)

        Dim oParamsArray() As Object = oState
        Dim oRequestInfo As OptionableRequestInfo = oParamsArray(0)
        Dim sSymbol As String = oParamsArray(1)
        Dim sCountry As String = oParamsArray(2)
        Dim sExchange As String = oParamsArray(3)
        Dim nSymbolType As enuSymbolType = oParamsArray(4)
        Dim bChain As Boolean = oParamsArray(5)
        Dim bHistory As Boolean = oParamsArray(6)
        Dim bForce As Boolean = oParamsArray(7)
        Dim sKey As String

        Try

            Try

                ' A False return is turned into an exception, so both failure kinds follow the
                ' same path and record the error on every waiting result.
                If Not UpdateOptionableInternal(sSymbol, sCountry, sExchange, nSymbolType, bChain, bHistory, bForce) Then Throw New ApplicationException(sSymbol & ": failed to update the optionable data. Unknown error.")

            Catch ex As Exception

                goOptionsDataTracing.TraceError(sSymbol & ": Update option data error - " & ex.Message)

                'mark all waiting results as complete with error
                SyncLock oRequestInfo

                    For Each oAsyncResult As CUpdateOptionableAsyncResult In oRequestInfo.AsyncResults
                        oAsyncResult.Exception = ex
                    Next
                End SyncLock

            End Try

            'remove from queue 
            SyncLock moQueuedRequests

                ' The key is removed before the results are completed. A request arriving after
                ' this point therefore starts a new download instead of joining one that has
                ' finished.
                sKey = Key(sSymbol, sCountry, sExchange, nSymbolType)
                If moQueuedRequests.ContainsKey(sKey) Then

                    moQueuedRequests.Remove(sKey)
                End If
            End SyncLock

            'complete and invoke callback for each of the results corresponding to this request

            SyncLock oRequestInfo

                ' Completion is signalled before each callback, so a callback that calls
                ' EndUpdateOptionable returns at once. Callbacks run on the pool thread while this
                ' lock is held.
                For Each oAsyncResult As CUpdateOptionableAsyncResult In oRequestInfo.AsyncResults
                    oAsyncResult.SignalCompletion()
                    oAsyncResult.InvokeCallback()
                Next
            End SyncLock

        Catch ex As Exception

            ' This outer catch keeps a failure in the bookkeeping from escaping the thread-pool
            ' thread, which in .NET would end the process.
            goOptionsDataTracing.TraceError(sSymbol & ": Update option data thread exception - " & ex.Message)
            LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' sort the option data
    ''' </summary>
    ''' <param name="sSymbol">symbol to sort data for</param>
    ''' <param name="fStock">latest stock price</param>
    ''' <param name="oComparer">optional comparer client can provide to sort by</param>
    ''' <param name="bForceSort">set to true to force resorting when stock price is
    '''        the same as before but the client wants to apply a different sort</param>
    Public Sub Sort(sSymbol As String, fStock As Single, oComparer As IComparer, bForceSort As Boolean) Implements IOptionsDataManager.Sort

        ' Only a cached symbol is sorted. A missing one is ignored without an error.
        Dim sNativeError As String = ""

        Try

            Dim oOptionable As COptionable

            moOptionDataLock.EnterWriteLock()
            Try

                If maoOptionData.TryGetValue(sSymbol, oOptionable) Then

                    oOptionable.Sort(fStock, oComparer, bForceSort)
                End If

            Finally

                moOptionDataLock.ExitWriteLock()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the batch download of modeled data once per instance, then reloads history into every
    ''' cached object. The Static locals keep their values between calls on this instance: one
    ''' blocks overlapping calls, the other makes later calls return False unless bForce is set.
    ''' </summary>
    Public Function UpdateOptionsData(hWndParent As Integer, bShowProgress As Boolean, bForce As Boolean) As Boolean Implements IOptionsDataManager.UpdateOptionsData

        Static mbUpdatedOptionsData As Boolean
        Static mbUpdatingOptionsData As Boolean
        Dim sNativeError As String = ""

        Try

            ' A call made while another is still running returns False at once.
            If mbUpdatingOptionsData Then Return False

            mbUpdatingOptionsData = True
            Try
                'check user credentials
                If Not goSecurity.AuthorizedOptionsModule() And Not goSecurity.AuthorizedOptionsModule2() Then
                    Return False
                End If

                ' Example: after the first completed run, a call with bForce False returns False
                ' and downloads nothing.
                If mbUpdatedOptionsData And Not bForce Then Return False
                'Part of the IV agenda: figure out modeled IV update using batch download
                ' and we have the interface to request it selectively. Right now it's daily only.
                'Ultimately should be a threshold-controlled periodic event per the agenda.

                Dim nDataTypes(0) As enuSymbolType
                Dim bVolumes(0) As Boolean
                Dim bSymbols(0) As Boolean

                If goSecurity.AuthorizedOptionsModule2() Then
                    nDataTypes(0) = enuSymbolType.enuSymbolTypeOptionableEquityV2
                Else
                    nDataTypes(0) = enuSymbolType.enuSymbolTypeOptionableEquity
                End If

                ' Exit Function leaves the default False as the result and does not set
                ' mbUpdatedOptionsData. The Finally still resets the flags.
                If Not goGlobals.goLSNSData.IsInstalled(nDataTypes(0), False) Then Exit Function

                goProcess.ProcessIsCancelable = True
                goProcess.ProcessMajor = TL("Downloading options modeled data...")

                'Need to refresh web.ini file before attempting these downloads
                goSignalWatch.GetWebINIFile(True)

                ' The batch result is returned as is. ReloadHistory and the done flag run even if
                ' the download failed.
                Dim Result As Boolean = goGlobals.goOmniDataBatchDownload.DownloadBatch(hWndParent, _
                    Not bShowProgress, nDataTypes, 1, True, True, True, bVolumes, bSymbols)

                goProcess.ProcessMajor = TL("Reloading cached data...")

                ReloadHistory()

                goProcess.ProcessMajor = TL("Options modeled data update done.")

                mbUpdatedOptionsData = True

                Return Result

            Finally
                goProcess.ProcessIsCancelable = False
                mbUpdatingOptionsData = False
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Loads the saved chain from the symbol's info file only when its history directory exists.
    ''' Otherwise it returns False and leaves the object unchanged.
    ''' </summary>
    Private Function LoadOptionableChain(oOptionable As COptionable, tSymbol As TypeSymbol) As Boolean

        If Not IsEntitledForOptions() Then Return False
        If goDBUpdates Is Nothing Then Return False

        Dim sPathHistory As String = goDBUpdates.GetHistoryPath(tSymbol)

        If Not IO.Directory.Exists(sPathHistory) Then Return False

        oOptionable.Load(goDBUpdates.GetInfoFileName(tSymbol))

        Return True
    End Function

    ''' <summary>
    ''' Creates the history directory when needed, so the info file can always be written there.
    ''' </summary>
    Private Function SaveOptionableChain(oOptionable As COptionable, tSymbol As TypeSymbol) As Boolean

        If Not IsEntitledForOptions() Then Return False
        If goDBUpdates Is Nothing Then Return False

        Dim sPathHistory As String = goDBUpdates.GetHistoryPath(tSymbol)

        If Not IO.Directory.Exists(sPathHistory) Then
            IO.Directory.CreateDirectory(sPathHistory)
        End If

        oOptionable.Save(goDBUpdates.GetInfoFileName(tSymbol))
        Return True
    End Function

    ''' <summary>
    ''' Shared, so it works without an instance. It always reads history stored under the V2 symbol
    ''' type, whatever the entitlement. Asking for Date.MaxValue and Integer.MaxValue bars loads the
    ''' full history, which is copied field by field between BeginAddHistory and EndAddHistory. It
    ''' returns False without touching the object when nothing loads.
    ''' </summary>
    Friend Shared Function LoadOptionableHistory(oOptionable As COptionable) As Boolean
        Dim tSymbol As New TypeSymbol(oOptionable.Symbol, oOptionable.Country, oOptionable.Exchange, enuSymbolType.enuSymbolTypeOptionableEquityV2)
        Dim tHistory() As TypeBar
        Dim nIndex As Integer
        Dim nCount As Integer
        Dim oRecord As TypeOptionableHistoryRecord

        If Not LoadHistory(tSymbol, Date.MaxValue, Integer.MaxValue, tHistory, nCount) Then Return False

        oOptionable.BeginAddHistory()

        For nIndex = 0 To nCount - 1

            oRecord.Date = tHistory(nIndex).dDate
            oRecord.fInterestRate = tHistory(nIndex).tQuote.fIR

            oRecord.tParamsCalls.IVA = tHistory(nIndex).tQuote.tIVCalls.fIVA
            oRecord.tParamsCalls.IVB = tHistory(nIndex).tQuote.tIVCalls.fIVB
            oRecord.tParamsCalls.IVC = tHistory(nIndex).tQuote.tIVCalls.fIVC
            oRecord.tParamsCalls.IVD = tHistory(nIndex).tQuote.tIVCalls.fIVD
            oRecord.tParamsCalls.IVE = tHistory(nIndex).tQuote.tIVCalls.fIVE
            oRecord.tParamsCalls.IVAvg = tHistory(nIndex).tQuote.tIVCalls.fIVAvg
            oRecord.tParamsCalls.VolSum = tHistory(nIndex).tQuote.tIVCalls.fVolSum
            oRecord.tParamsCalls.OISum = tHistory(nIndex).tQuote.tIVCalls.fOISum

            oRecord.tParamsPuts.IVA = tHistory(nIndex).tQuote.tIVPuts.fIVA
            oRecord.tParamsPuts.IVB = tHistory(nIndex).tQuote.tIVPuts.fIVB
            oRecord.tParamsPuts.IVC = tHistory(nIndex).tQuote.tIVPuts.fIVC
            oRecord.tParamsPuts.IVD = tHistory(nIndex).tQuote.tIVPuts.fIVD
            oRecord.tParamsPuts.IVE = tHistory(nIndex).tQuote.tIVPuts.fIVE
            oRecord.tParamsPuts.IVAvg = tHistory(nIndex).tQuote.tIVPuts.fIVAvg
            oRecord.tParamsPuts.VolSum = tHistory(nIndex).tQuote.tIVPuts.fVolSum
            oRecord.tParamsPuts.OISum = tHistory(nIndex).tQuote.tIVPuts.fOISum

            oOptionable.AddHistoryRecord(oRecord)
        Next

        oOptionable.EndAddHistory()
        Return True
    End Function

    ''' <summary>
    ''' Finds where the local history ends, downloads records from that date up to Now, converts
    ''' them to bars, then creates or extends the stored history. After that it refreshes cached
    ''' quotes and corrections and deletes the file request for the symbol.
    ''' </summary>
    Private Function DownloadOptionableHistory(oConnection As CDistributionConn, tSymbol As TypeSymbol) As Boolean

        Dim tHistory() As TypeBar
        Dim tOptionableHistory() As TypeOptionableHistoryRecord
        Dim nIndex As Integer
        Dim nCount As Integer
        Dim bCached As Boolean
        Dim dtEndDate As Date

        If Not goDBCD.HistoryExists(tSymbol) AndAlso Not goDBUpdates.HistoryExists(tSymbol) Then

            ' 1900-01-01 marks "no history anywhere". It is tested again after the download to
            ' choose between creating and updating.
            dtEndDate = New Date(1900, 1, 1)
        Else

            ' DetermineSymbolEndDate can return Date.MinValue. That is not the 1900 marker, so
            ' that case takes the update path.
            If Not DetermineSymbolEndDate(tSymbol, dtEndDate, bCached) Then Return False
        End If

        If Not oConnection.DownloadOptionableHistory(tSymbol.sSymbol, tSymbol.sCountry, _
            tSymbol.sExchange, tSymbol.nType, dtEndDate, Now, nCount, tOptionableHistory) Then

            Return False
        End If

        ' With nCount 0 this gives an empty array, the loop is skipped, and an empty history is
        ' still saved or merged.
        ReDim tHistory(nCount - 1)
        For nIndex = 0 To nCount - 1

            'PARTIAL COPY RATING PHASE: fix the record conversion from arrays by
            'just writing it out explicitly each field

            tHistory(nIndex).dDate = tOptionableHistory(nIndex).Date
            tHistory(nIndex).tQuote.fIR = tOptionableHistory(nIndex).fInterestRate

            tHistory(nIndex).tQuote.tIVCalls.fIVA = tOptionableHistory(nIndex).tParamsCalls.IVA
            tHistory(nIndex).tQuote.tIVCalls.fIVB = tOptionableHistory(nIndex).tParamsCalls.IVB
            tHistory(nIndex).tQuote.tIVCalls.fIVC = tOptionableHistory(nIndex).tParamsCalls.IVC
            tHistory(nIndex).tQuote.tIVCalls.fIVD = tOptionableHistory(nIndex).tParamsCalls.IVD
            tHistory(nIndex).tQuote.tIVCalls.fIVE = tOptionableHistory(nIndex).tParamsCalls.IVE
            tHistory(nIndex).tQuote.tIVCalls.fIVAvg = tOptionableHistory(nIndex).tParamsCalls.IVAvg
            tHistory(nIndex).tQuote.tIVCalls.fVolSum = tOptionableHistory(nIndex).tParamsCalls.VolSum
            tHistory(nIndex).tQuote.tIVCalls.fOISum = tOptionableHistory(nIndex).tParamsCalls.OISum

            tHistory(nIndex).tQuote.tIVPuts.fIVA = tOptionableHistory(nIndex).tParamsPuts.IVA
            tHistory(nIndex).tQuote.tIVPuts.fIVB = tOptionableHistory(nIndex).tParamsPuts.IVB
            tHistory(nIndex).tQuote.tIVPuts.fIVC = tOptionableHistory(nIndex).tParamsPuts.IVC
            tHistory(nIndex).tQuote.tIVPuts.fIVD = tOptionableHistory(nIndex).tParamsPuts.IVD
            tHistory(nIndex).tQuote.tIVPuts.fIVE = tOptionableHistory(nIndex).tParamsPuts.IVE
            tHistory(nIndex).tQuote.tIVPuts.fIVAvg = tOptionableHistory(nIndex).tParamsPuts.IVAvg
            tHistory(nIndex).tQuote.tIVPuts.fVolSum = tOptionableHistory(nIndex).tParamsPuts.VolSum
            tHistory(nIndex).tQuote.tIVPuts.fOISum = tOptionableHistory(nIndex).tParamsPuts.OISum
        Next

        If dtEndDate = New Date(1900, 1, 1) Then

            'we are creating a new stub history here
            SaveNewHistory(tSymbol, tHistory, nCount, False)
        Else
            'we have an existing history, update it
            goDBUpdates.UpdateHistory(tSymbol, tHistory, nCount, False)
        End If

        ' The cached quotes and corrections are refreshed after the stored history changes, so
        ' they reflect the new bars.
        UpdateCachedQuotes(tSymbol, tHistory, nCount)
        UpdateCachedCorrections(tSymbol, False, tHistory, nCount)
        goDBCD.DeleteFileRequest(tSymbol)


        Return True

    End Function

    ''' <summary>
    ''' Reloads history into every cached object under the write lock. Objects without stored
    ''' history keep their old records, because LoadOptionableHistory returns before changing them.
    ''' </summary>
    Private Sub ReloadHistory()

        Dim oOptionable As COptionable

        moOptionDataLock.EnterWriteLock()
        Try

            For Each oOptionable In maoOptionData.Values

                LoadOptionableHistory(oOptionable)
            Next
        Finally

            moOptionDataLock.ExitWriteLock()
        End Try

    End Sub

    'Moved here from CBatchDownload to support both endofday and IV
    'update using the same underlying MerlinData date range data type logic
    'utilizing end date and cached history if any. Code restructured code a
    'little by setting the end date as a ref parameter because specifying an
    'end date via a HistoryExists() call is not correct; need to get actual latest
    'history date from the correct database vs. having a non-zero update or CD
    'database corresponding to the data type

    Private Function DetermineSymbolEndDate(ByRef tSymbol As TypeSymbol, ByRef dEndDate As Date, ByRef bSymbolCached As Boolean) As Boolean

        Dim tHistory() As TypeBar
        Dim nCount As Integer
        Dim sHistoryFileName As String

        ' The sources are tried in order: cached history, then the updates database, then the CD
        ' database. Each asks for one bar ending at Date.MaxValue and takes the last element.
        ' bSymbolCached is True only when the first source answers.
        bSymbolCached = False
        If LoadCachedHistory(tSymbol, Date.MaxValue, 1, tHistory, nCount) Then

            dEndDate = tHistory(nCount - 1).dDate
            bSymbolCached = True

        Else

            Try

                If goDBUpdates.LoadHistory(tSymbol, Date.MaxValue, 1, tHistory, nCount) Then

                    ' Only the updates-database result is sorted before its last element is taken.
                    Array.Sort(tHistory)
                    dEndDate = tHistory(nCount - 1).dDate

                Else

                    If goDBCD.LoadHistory(tSymbol, Date.MaxValue, 1, tHistory, nCount) Then

                        dEndDate = tHistory(nCount - 1).dDate

                    Else

                        ' Date.MinValue is still a success, so the caller goes on to download.
                        dEndDate = Date.MinValue
                    End If
                End If

            Catch ex As Exception

                sHistoryFileName = goDBUpdates.GetHistoryFileName(tSymbol)
                ' A decoding failure is passed to the shared handler. The False return then stops
                ' DownloadOptionableHistory.
                goDBCD.HandleDecodingException("CBatchDownload.DownloadSymbol", ex, _
                    tSymbol.sCountry, tSymbol.nType, sHistoryFileName, enuFileType.enuHistory)

                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' True only when UnderlyingSymbols has a row for the symbol with Optionable set. Country,
    ''' exchange and type are not used in the query. The symbol goes through SQLFixup before it is
    ''' embedded.
    ''' </summary>
    Private Function IsOptionableSymbol(oDB As CClientDatabase, sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As Boolean
        If Not IsValidOptionableV2DB(oDB) Then Return False

        Dim oResult As Object
        Dim sSql As String = String.Format("SELECT [Symbol] FROM [UnderlyingSymbols] WHERE [Symbol] = '{0}' AND [Optionable] = True", SQLFixup(sSymbol))

        oResult = oDB.ExecuteScalar(sSql)
        If oResult Is Nothing OrElse IsDBNull(oResult) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Reads the stored flag first. A row whose value differs is updated. A missing row is inserted
    ''' only when bOptionable is True. Example: no row and False writes nothing; a row holding True
    ''' with False requested runs an UPDATE to False.
    ''' </summary>
    Private Sub UpdateOptionableFlag(oDB As CClientDatabase, sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, bOptionable As Boolean)

        Dim oResult As Object
        Dim sSql As String = String.Empty

        If Not IsValidOptionableV2DB(oDB) Then Exit Sub
        sSql = String.Format("SELECT [Optionable] FROM [UnderlyingSymbols] WHERE [Symbol] = '{0}'", SQLFixup(sSymbol))
        oResult = oDB.ExecuteScalar(sSql)

        sSql = String.Empty
        If oResult IsNot Nothing AndAlso Not IsDBNull(oResult) Then
            If bOptionable <> CBool(oResult) Then

                sSql = String.Format("UPDATE [UnderlyingSymbols] SET [Optionable] = {0} WHERE [Symbol] = '{1}'", IIf(bOptionable, "True", "False"), SQLFixup(sSymbol))
            End If
        Else
            If bOptionable Then

                sSql = String.Format("INSERT INTO [UnderlyingSymbols] ([Symbol],[Country],[Exchange],[Type],[Optionable]) VALUES('{0}','{1}','{2}',{3},True)", _
                    SQLFixup(sSymbol), SQLFixup(sCountry), SQLFixup(sExchange), CInt(nSymbolType))
            End If
        End If

        If sSql <> String.Empty Then oDB.ExecuteNonQuery(sSql)

    End Sub

    ''' <summary>
    ''' Example: symbol ABC, country US, exchange X gives "ABC;US;X;" followed by the type.
    ''' Concatenation turns the enum into its numeric value.
    ''' </summary>
    Private Function Key(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As String
        Return sSymbol & ";" & sCountry & ";" & sExchange & ";" & nSymbolType
    End Function

    ''' <summary>
    ''' A database passes only when it exists, is at moDbVersionUnderlying or later, and has the
    ''' UnderlyingSymbols table. Both the V2 and the plain options database are tested this way.
    ''' </summary>
    Private Function IsValidOptionableV2DB(oDB As CClientDatabase) As Boolean

        If oDB Is Nothing OrElse oDB.DatabaseVersion < moDbVersionUnderlying OrElse
           Not oDB.TableExists("UnderlyingSymbols") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the global entitlement flag under the shared goCheckEntitlementsLock. Returning inside
    ''' the Try still releases the lock in the Finally.
    ''' </summary>
    Private Function IsEntitledForOptions() As Boolean

        goCheckEntitlementsLock.EnterWriteLock()
        Try

            Return goGlobals.EntitledForOptions
        Finally

            goCheckEntitlementsLock.ExitWriteLock()
        End Try
    End Function
End Class
