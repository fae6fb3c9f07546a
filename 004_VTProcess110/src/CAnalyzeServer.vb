' Keeps a shared, reference-counted cache of per-symbol CAnalyze objects, sends bulk commands to
' every cached analysis, and passes vote and pattern results from an analysis to every subscribed
' INSAnalyzeNotify. Vote and signal-refresh work can run on the caller's thread or be queued in
' moVoteInfo. A worker loop (WorkIt calling WorkItEx) takes the smallest key from that queue, runs
' VoteSynch or RefreshSignalsAsynch, and records the symbol in msKeyCurrentAnalysis while the task
' runs. moVoteLock guards the queue, the current key and the pause counter, and moSignalEvent
' tells the worker that items are waiting. Each GetReference call must be paired with
' FreeReference, because a cached analysis is disposed once its reference count drops below one.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTExchangeMgr110
Imports VelnoMex
Imports VTGateway110
Imports VTRTManager110

<Microsoft.VisualBasic.ComClass("B3A6FA72-19D3-47EA-9229-8E1AF7AE13E1", "427015FC-E907-413A-8EB0-8FAE2363687C")> _
Partial Public Class CAnalyzeServer
    Implements IOTAnalyzeNotify

    'local variable(s) to hold property value(s)
    Private mcolNotify As SortedList(Of String, INSAnalyzeNotify)
    ''' <summary>
    ''' Recordset handed in and returned through rsFocusList exactly as given.
    ''' </summary>
    Private mrsFocusList As dao.Recordset
    ''' <summary>
    ''' Option flags set and read by callers through the matching properties. Of these, only
    ''' mbAnalyzeDisabled is read by code in this file: VoteASynch returns early while it is True.
    ''' </summary>
    Private mbAnalyze As Boolean
    Private mbAnalyzeDisabled As Boolean
    Private mbAnalyzePatterns As Boolean
    Private mbAnalyzeSignals As Boolean
    Private mbAnalyzeUpdateOrders As Boolean
    Private mbForceAnalyzeDaily As Boolean
    ''' <summary>
    ''' Value stored and returned by AnalyzeDailyInterval. No unit or range is enforced here.
    ''' </summary>
    Private mnAnalyzeDailyInterval As Integer

    ''' <summary>
    ''' Milliseconds each ReaderWriterLock acquire waits. If the lock is not obtained within that
    ''' time, the acquire throws ApplicationException instead of blocking forever.
    ''' </summary>
    Const TIMEOUT As Integer = 30000
    ''' <summary>
    ''' Guards moVoteInfo, msKeyCurrentAnalysis and mnThreadPaused. Every access in this file takes
    ''' the writer lock, except the ThreadPaused getter. WorkItEx reads ThreadPaused while already
    ''' holding the writer lock, and ReaderWriterLock allows that nesting on the same thread.
    ''' </summary>
    Private moVoteLock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' One queued unit of work for the worker. VoteASynch fills every field except bUseOffset and
    ''' dOffset. RefreshSignalsAsynch fills the task, list, group, symbol identity, both time
    ''' frames, sTFParam, scan server, offset pair and the two run flags. Fields a caller does not
    ''' fill keep their default values.
    ''' </summary>
    Private Structure TypeVoteInformation
        Dim nTask As enuASynchTask
        Dim sList As String
        Dim sGroup As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nBasePeriodicity As enuPeriodicity
        Dim nBaseCompression As Short
        Dim sTFParam As String
        Dim nPatternPower As enuPatternPower
        Dim bRunStrategies As Boolean
        Dim bRunPatterns As Boolean
        Dim oServerScans As CGeometryServer
        ''' <summary>
        ''' Holds the caller's array reference, not a copy of its elements, so the queued task sees
        ''' the same CGeometry objects the caller passed.
        ''' </summary>
        Dim aoGeometry() As CGeometry
        Dim tSettings As TypeAnalyzeSettings
        Dim nMinPeriodicity As enuPeriodicity
        Dim nMinCompression As Short
        Dim sProfileName As String
        Dim bUseOffset As Boolean
        Dim dOffset As DateTime
    End Structure
    ''' <summary>
    ''' Pending tasks, keyed as 'TT_&lt;symbol key&gt;_&lt;periodicity&gt;_&lt;compression&gt;',
    ''' where TT is the task number padded to two digits. SortedList keeps the keys ordered, so the
    ''' Keys(0) that WorkItEx takes is always the smallest. Every queued refresh ('01_...')
    ''' therefore runs before any queued vote ('02_...'). Within one task type, the order follows
    ''' the symbol key, not the arrival time.
    ''' </summary>
    Private moVoteInfo As SortedList(Of String, TypeVoteInformation)
    ''' <summary>
    ''' Key of the symbol the worker is processing; it is empty while the worker is idle.
    ''' RefreshSignalsAsynch compares against it to decide whether to queue a refresh or run it at
    ''' once.
    ''' </summary>
    Private msKeyCurrentAnalysis As String
    ''' <summary>
    ''' Pause counter changed by the ThreadPaused setter. While it is above zero, WorkItEx takes no
    ''' new task; items already queued stay in moVoteInfo until every pause is released.
    ''' </summary>
    Private mnThreadPaused As Integer

    ''' <summary>
    ''' Kind of work stored in each queued task. Its numeric value becomes the two-digit prefix of
    ''' the queue key, which fixes the run order between task types. The worker accepts enuNOP but
    ''' does nothing for it.
    ''' </summary>
    Private Enum enuASynchTask
        enuNOP = 0
        enuRefreshSignals = 1
        enuVote = 2
    End Enum

#Region "Threading Helper Subs"
    ''' <summary>
    ''' Guards mnBusy. It is a separate lock from moVoteLock, so reading Busy never waits on queue
    ''' operations.
    ''' </summary>
    Private moBusyLock As System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Number of worker tasks in progress; Busy reports True while it is above zero. Every
    ''' increment made through the setter must be matched by a decrement, which WorkItEx does in its
    ''' Finally block.
    ''' </summary>
    Private mnBusy As Integer
#End Region

    Private moThread As System.Threading.Thread
    ''' <summary>
    ''' Manual-reset event that the queuing methods set after adding a task. It stays signaled until
    ''' WorkItEx takes the last item and calls Reset under moVoteLock.
    ''' </summary>
    Private moSignalEvent As System.Threading.ManualResetEvent

    ''' <summary>
    ''' Disposes the symbol object, then clears both mcolAnalysis and moSymbolObject. The Nothing
    ''' check lets Terminate run even when no symbol object was ever assigned.
    ''' </summary>
    Public Sub Terminate()
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            If Not moSymbolObject Is Nothing Then
                moSymbolObject.Dispose()
            End If

            mcolAnalysis = Nothing
            moSymbolObject = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

#Region "IOTAnalyzeNotify"
    ''' <summary>
    ''' Name reported through IOTAnalyzeNotify. The same fixed string is returned on every call.
    ''' </summary>
    Private ReadOnly Property sName() As String Implements IOTAnalyzeNotify.Name
        Get
            sName = "CAnalyserver"
        End Get
    End Property

    ''' <summary>
    ''' Change notifications are accepted and ignored. Only the two vote notifications are passed on
    ''' to subscribers.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyChange(ByVal oAnalysis As IAnalyze, ByVal eMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyChange
    End Sub

    Private Sub IOTAnalyzeNotify_NotifyChangeDSS(ByVal oAnalysis As IAnalyze, ByVal eMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyChangeDSS
    End Sub

    ''' <summary>
    ''' Reads the signal and pattern results for one time frame once, then passes the same values to
    ''' every subscriber in mcolNotify. A subscriber whose call throws is removed, and the index is
    ''' not advanced, because RemoveAt shifts the next subscriber into that slot. For example, with
    ''' three subscribers where the second throws: index 1 is removed, Count becomes 2, and the loop
    ''' next calls the former third subscriber at index 1.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyVote
        Dim nCount As Integer

        ' With no subscribers, the signal and pattern queries are skipped entirely.
        If mcolNotify.Count <= 0 Then Exit Sub


        Dim tPatternInfo() As TypePatternInfo
        Dim nPOS As Integer
        Dim nContext As Short
        Dim nHistory As Short
        Dim nSignal As Integer
        Dim nBaseSignal As Integer
        Dim nPriceObjective As Integer
        Dim nTimeObjective As Integer
        Dim nEvidence As enuSignals
        Dim nBaseEvidence As enuSignals

        Dim oNotify As INSAnalyzeNotify
        Dim sWorldID As String

        Dim sGroups As String
        ' Fills all the output variables in one call. The third argument is False here and True in
        ' NotifyVoteDSS, which is the only difference between the two handlers.
        oAnalysis.GetSignalInfo(nPeriodicity, nCompression, False, False, DateTime.MinValue, nSignal, nContext, nPOS, nPriceObjective, nHistory, nBaseSignal, nTimeObjective, sGroups, nEvidence, nBaseEvidence)
        ' tPatternInfo may come back as Nothing or as an empty array. Either case skips
        ' NotifyPattern below, while NotifyVote is still sent.
        oAnalysis.GetPatternInfo(nPeriodicity, nCompression, tPatternInfo)
        nCount = 0
        While nCount < mcolNotify.Count
            oNotify = mcolNotify.Values(nCount)
            ' The world name is read on every pass, so each subscriber gets the name as it is at
            ' the moment of its own call.
            sWorldID = goWorld.Name
            Try
                oNotify.NotifyVote(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType, nPeriodicity, nCompression, sWorldID, sGroups, nSignal, nContext, nPriceObjective, nHistory, nBaseSignal, nTimeObjective, nEvidence, nBaseEvidence)
                If Not tPatternInfo Is Nothing Then
                    If tPatternInfo.Length > 0 Then
                        oNotify.NotifyPattern(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType, nPeriodicity, nCompression, sWorldID, tPatternInfo)
                    End If
                End If
                nCount += 1
            Catch ex As Exception
                ' Any exception from NotifyVote or NotifyPattern removes the subscriber for good.
                ' A subscriber that already received NotifyVote but then failed in NotifyPattern
                ' is removed too.
                mcolNotify.RemoveAt(nCount)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Same loop as IOTAnalyzeNotify_NotifyVote, including the removal of failing subscribers. Only
    ''' the signal query differs, passing True as its third argument. Subscribers receive the
    ''' results through the same NotifyVote and NotifyPattern calls, so they cannot tell which
    ''' handler sent them.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyVoteDSS(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyVoteDSS
        Dim nCount As Integer

        If mcolNotify.Count <= 0 Then Exit Sub


        Dim tPatternInfo() As TypePatternInfo
        Dim nPOS As Integer
        Dim nContext As Short
        Dim nHistory As Short
        Dim nSignal As Integer
        Dim nBaseSignal As Integer
        Dim nPriceObjective As Integer
        Dim nTimeObjective As Integer
        Dim nEvidence As enuSignals
        Dim nBaseEvidence As enuSignals

        Dim oNotify As INSAnalyzeNotify
        Dim sWorldID As String

        Dim sGroups As String
        oAnalysis.GetSignalInfo(nPeriodicity, nCompression, True, False, DateTime.MinValue, nSignal, nContext, nPOS, nPriceObjective, nHistory, nBaseSignal, nTimeObjective, sGroups, nEvidence, nBaseEvidence)
        oAnalysis.GetPatternInfo(nPeriodicity, nCompression, tPatternInfo)
        nCount = 0
        While nCount < mcolNotify.Count
            oNotify = mcolNotify.Values(nCount)
            sWorldID = goWorld.Name
            Try
                oNotify.NotifyVote(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType, nPeriodicity, nCompression, sWorldID, sGroups, nSignal, nContext, nPriceObjective, nHistory, nBaseSignal, nTimeObjective, nEvidence, nBaseEvidence)
                If Not tPatternInfo Is Nothing Then
                    If tPatternInfo.Length > 0 Then
                        oNotify.NotifyPattern(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType, nPeriodicity, nCompression, sWorldID, tPatternInfo)
                    End If
                End If
                nCount += 1
            Catch ex As Exception
                mcolNotify.RemoveAt(nCount)
            End Try
        End While
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Reports whether any worker task is in progress. Setting True increments the counter and
    ''' setting False decrements it, so calls nest: two True sets and one False set still read True.
    ''' The setter has no catch, so a lock timeout reaches the caller.
    ''' </summary>
    <ComVisible(False)> Public Property Busy() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                moBusyLock.AcquireReaderLock(TIMEOUT)
                Try
                    Busy = (mnBusy > 0)
                Finally
                    moBusyLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bBusy As Boolean)
            moBusyLock.AcquireWriterLock(TIMEOUT)
            Try
                If bBusy Then
                    mnBusy += 1
                Else
                    mnBusy -= 1
                End If
            Finally
                moBusyLock.ReleaseWriterLock()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Setting a value disposes the object held before it. This class therefore owns whatever
    ''' symbol object it holds, and callers must not keep using an object after it has been
    ''' replaced.
    ''' </summary>
    <ComVisible(False)> Public Property SymbolObject() As CSymbol
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                SymbolObject = moSymbolObject
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal vData As CSymbol)
            If Not moSymbolObject Is Nothing Then moSymbolObject.Dispose()
            moSymbolObject = vData
        End Set
    End Property
    <ComVisible(False)> Public Property rsFocusList() As dao.Recordset
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                rsFocusList = mrsFocusList
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal vData As dao.Recordset)
            mrsFocusList = vData
        End Set
    End Property
    ''' <summary>
    ''' Lets callers walk the cached analyses with For Each. The enumerator comes directly from
    ''' mcolAnalysis.
    ''' </summary>
    <ComVisible(False)> Public ReadOnly Property NewEnum() As System.Collections.IEnumerator
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                NewEnum = mcolAnalysis.GetEnumerator
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared CAnalyze for one symbol identity, creating it on the first request. On
    ''' every call, new or cached, it records a reference for oNotify. Each call must be balanced by
    ''' FreeReference. VoteSynch and RefreshSignalsAsynch pass Nothing as the notifier. If a
    ''' filtered exception is caught before the result is assigned, the function returns Nothing.
    ''' </summary>
    <ComVisible(False)> Public Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTAnalyzeNotify) As CAnalyze
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim sKey As String
            Dim oAnalysis As CAnalyze

            ' The same key builder feeds the vote queue keys and msKeyCurrentAnalysis, so one
            ' symbol identity maps to exactly one cache entry.
            sKey = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolAnalysis.ContainsKey(sKey) Then
                oAnalysis = mcolAnalysis.Item(sKey)
            Else
                ' Setup runs in this order: identity properties, then InitForSymbol, Initialize
                ' and GetDataObject. The object is added to the cache only after all of these
                ' return, so a failure part-way leaves no partly built entry behind.
                oAnalysis = New CAnalyze
                oAnalysis.Symbol = sSymbol
                oAnalysis.Country = sCountry
                oAnalysis.Exchange = sExchange
                oAnalysis.SymbolType = nSymbolType
                oAnalysis.InitForSymbol()
                oAnalysis.Initialize(sSymbol, sCountry, sExchange, nSymbolType)
                oAnalysis.GetDataObject(String.Empty)
                mcolAnalysis.Add(sKey, oAnalysis)
            End If
            GetReference = oAnalysis
            oAnalysis.AddReference(oNotify)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Releases one reference. When the count falls below one, the method rebuilds the key from the
    ''' analysis's own identity properties, removes the entry from the cache and disposes the
    ''' object. The next GetReference for that symbol then builds a fresh instance.
    ''' </summary>
    <ComVisible(False)> Public Sub FreeReference(ByVal oAnalysis As CAnalyze, ByVal oNotify As IOTAnalyzeNotify)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim sKey As String
            oAnalysis.FreeReference(oNotify)
            If oAnalysis.ReferenceCount < 1 Then
                sKey = CProcessUtils.Key(oAnalysis.Symbol, oAnalysis.Country, oAnalysis.Exchange, oAnalysis.SymbolType)
                mcolAnalysis.Remove(sKey)
                oAnalysis.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Ignores all three arguments, including dDefault, and always returns the current local time.
    ''' </summary>
    Friend Function GetDateField(ByVal sField As String, ByVal sSymbol As String, ByVal dDefault As Date) As Date

        GetDateField = Now
    End Function
#End Region
#Region "Notification of changes"
    ''' <summary>
    ''' Registers a subscriber and returns its handle through sHandle, built from the subscriber's
    ''' Name and a counter. For example, two subscribers both named Grid get 'Grid_1' and 'Grid_2'.
    ''' The Static counter belongs to this instance and never resets, so a handle is not reused
    ''' after its subscriber unsubscribes.
    ''' </summary>
    Public Sub SubscribeAnalyzeNotification(ByVal oNotifee As INSAnalyzeNotify, ByRef sHandle As String)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Static nKey As Integer
            nKey += 1
            sHandle = oNotifee.Name & "_" & nKey
            mcolNotify.Add(sHandle, oNotifee)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Handles that are unknown or already removed are ignored, so unsubscribing twice does nothing
    ''' the second time.
    ''' </summary>
    Public Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            If mcolNotify.ContainsKey(sHandle) Then
                mcolNotify.Remove(sHandle)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region
#Region "Order Persistence"
    ''' <summary>
    ''' Passes the same time frame and settings to each cached analysis in turn. As in the other
    ''' broadcast methods below, an exception from one analysis ends the loop, so the analyses after
    ''' it are skipped.
    ''' </summary>
    Public Sub SaveOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim oAnalyze As CAnalyze
            For Each oAnalyze In mcolAnalysis.Values
                oAnalyze.SaveOrders(nPeriodicity, nCompression, tSettings)
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region
#Region "Partial Bar Completion"
    ''' <summary>
    ''' Does nothing unless the profile enables AnalyzePriorBarCompletion. When it is enabled, every
    ''' cached analysis checks its own status for the given time frame.
    ''' </summary>
    Public Sub CheckAnalyzeStatus(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim oAnalyze As CAnalyze
            If Not goProfile.AnalyzePriorBarCompletion Then Exit Sub
            For Each oAnalyze In mcolAnalysis.Values
                oAnalyze.CheckAnalyzeStatus(nPeriodicity, nCompression)
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region
#Region "Analysis"
    ''' <summary>
    ''' Runs the enuAnalyze pass directly on the calling thread for every cached symbol, one after
    ''' another, so the call returns only when all of them have finished.
    ''' </summary>
    Public Sub RunAllAnalysis()
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim oAnalyze As CAnalyze

            For Each oAnalyze In mcolAnalysis.Values
                oAnalyze.RunAnalysis(False, False, enuNeuralNetworkPass.enuAnalyze, True)
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs no analysis here. Instead, each cached symbol is submitted to goOTProcessCallback as a
    ''' request carrying nAnalysisCommand, with bulk priority, the NotInAnalysisEvent requirement
    ''' and empty list and group arguments.
    ''' </summary>
    Public Sub RunAllAnalysisQueued(ByVal nAnalysisCommand As enuSymbolCommand)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim nCurrentSignal As Integer
            Dim nAnalysisPriority As enuSymbolTestPriority
            Dim oAnalyze As CAnalyze

            For Each oAnalyze In mcolAnalysis.Values
                nCurrentSignal = oAnalyze.CurrentSignal(goGlobals.MainPeriodicity, goGlobals.MainCompression)
                nAnalysisPriority = goOTProcessCallback.DetermineAnalysisPriority(oAnalyze)
                goOTProcessCallback.CmdRequestAddSymbolToAnalyze("", "", oAnalyze.Symbol, oAnalyze.Country, oAnalyze.Exchange, oAnalyze.SymbolType, nAnalysisCommand, enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.NotInAnalysisEvent, enuNeuralNetworkPass.enuAnalyze)
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Resets pattern statistics for one time frame on every cached analysis.
    ''' </summary>
    Public Sub ResetPatternStats(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim oAnalyze As CAnalyze

            For Each oAnalyze In mcolAnalysis.Values
                oAnalyze.ResetPatternStats(nPeriodicity, nCompression)
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region
#Region "Clear Signals"
    ''' <summary>
    ''' Clears signals for every time frame on every cached analysis; ClearTimeFrameSignals limits
    ''' this to one time frame.
    ''' </summary>
    Public Sub ClearAllSignals()
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim oAnalyze As CAnalyze

            For Each oAnalyze In mcolAnalysis.Values
                oAnalyze.ClearAllSignals()
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
    Public Sub ClearTimeFrameSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim oAnalyze As CAnalyze

            For Each oAnalyze In mcolAnalysis.Values
                oAnalyze.ClearTimeFrameSignals(nPeriodicity, nCompression)
            Next oAnalyze
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region

    <ComVisible(False)> Public Property AnalyzeDailyInterval() As Integer
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                AnalyzeDailyInterval = mnAnalyzeDailyInterval
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal nAnalyzeDailyInterval As Integer)
            mnAnalyzeDailyInterval = nAnalyzeDailyInterval
        End Set
    End Property
    <ComVisible(False)> Public Property Analyze() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                Analyze = mbAnalyze
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            mbAnalyze = bAnalyze
        End Set
    End Property
    ''' <summary>
    ''' Read by VoteASynch, which drops vote requests while this is True. RefreshSignalsAsynch does
    ''' not check it.
    ''' </summary>
    <ComVisible(False)> Public Property AnalyzeDisabled() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                AnalyzeDisabled = mbAnalyzeDisabled
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzeDisabled As Boolean)

                mbAnalyzeDisabled = bAnalyzeDisabled

        End Set
    End Property
    <ComVisible(False)> Public Property ForceAnalyzeDaily() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                ForceAnalyzeDaily = mbForceAnalyzeDaily
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bForceAnalyzeDaily As Boolean)
            mbForceAnalyzeDaily = bForceAnalyzeDaily
        End Set
    End Property
    <ComVisible(False)> Public Property AnalyzeSignals() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                AnalyzeSignals = mbAnalyzeSignals
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzeSignals As Boolean)
            mbAnalyzeSignals = bAnalyzeSignals
        End Set
    End Property
    <ComVisible(False)> Public Property AnalyzePatterns() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                AnalyzePatterns = mbAnalyzePatterns
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzePatterns As Boolean)
            mbAnalyzePatterns = bAnalyzePatterns
        End Set
    End Property
    <ComVisible(False)> Public Property AnalyzeUpdateOrders() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                AnalyzeUpdateOrders = mbAnalyzeUpdateOrders
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bAnalyzeUpdateOrders As Boolean)

                mbAnalyzeUpdateOrders = bAnalyzeUpdateOrders

        End Set
    End Property

    ''' <summary>
    ''' Returns True only when no cached analysis is behind its data and the world's analysis queue
    ''' is empty. An analysis counts as behind when the bar date it last analyzed is earlier than
    ''' its last bar date for the time frame. For example, if one analysis ran to the 10:00 bar
    ''' while its last bar is 10:05, nCount becomes 1 and the result is False without consulting the
    ''' queue. With no cached analyses, only the queue decides. A caught exception leaves the
    ''' default False.
    ''' </summary>
    Public Function AnalysisComplete(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            'revised 6/27/2008. was going thru all of the cppc and if one was not completed, the value of nCount would be incremented.
            Dim nCount As Integer
            Dim dAnalysisTime As DateTime
            Dim dLastDataBarTime As DateTime
            Dim oAnalyze As CAnalyze


            dAnalysisTime = goGlobals.OT_Now()
            dLastDataBarTime = goDataServer.DataLastBar(nPeriodicity, nCompression)
            nCount = 0

            For Each oAnalyze In mcolAnalysis.Values

                If oAnalyze.BarDateAnalysisRun(nPeriodicity, nCompression) < oAnalyze.LastBarDate(nPeriodicity, nCompression) Then
                    nCount += 1
                End If

            Next oAnalyze

            If nCount = 0 Then
                AnalysisComplete = goWorld.AnalysisQueueIsEmpty
            Else
                AnalysisComplete = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ''' <summary>
    ''' Repeats WorkItEx until goGlobals.gbExit is set. Exceptions from a single pass, including
    ''' those VoteSynch does not handle, are logged here and the loop continues, so one failing task
    ''' does not end processing.
    ''' </summary>
    Public Sub WorkIt()
        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Do
                Try
                    WorkItEx()
                Catch ex As Exception
                    LogError(ex, Err.Number, Err.Description, True)
                End Try
            Loop Until goGlobals.gbExit
            Log("Analysis thread terminated.")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' One pass of the worker. It waits up to 1 ms for the event and takes at most one task under
    ''' the writer lock. It runs that task after releasing the lock, so callers can keep queuing
    ''' meanwhile, then clears msKeyCurrentAnalysis. Busy is raised only for a task with a non-empty
    ''' symbol, and the Finally block lowers it again even when the task throws.
    ''' </summary>
    Private Sub WorkItEx()
        Dim bBusy As Boolean = False
        Try
            ' The event is manual-reset, so it stays signaled while items remain. While a pause is
            ' held with items queued, WaitOne returns at once on each pass and nothing is taken.
            If moSignalEvent.WaitOne(1, False) Then
                '-----------------------------------------------------------------------------------
                'Get signal task from stack
                '-----------------------------------------------------------------------------------
                moVoteLock.AcquireWriterLock(TIMEOUT)
                Dim sKey As String
                Dim tVote As TypeVoteInformation
                Try
                    ' Cleared before dequeuing, so the key names a symbol only while a task has
                    ' actually been taken.
                    msKeyCurrentAnalysis = ""
                    tVote = New TypeVoteInformation

                    ' A task is taken only if the queue has one and no pause is held. And
                    ' evaluates both sides, so ThreadPaused is read even when the queue is empty.
                    If (moVoteInfo.Count > 0) And Not Me.ThreadPaused Then
                        sKey = moVoteInfo.Keys(0)
                        tVote = moVoteInfo.Item(sKey)
                        ' Removed before processing, so a new request for the same symbol and time
                        ' frame can be queued again while this one runs.
                        moVoteInfo.Remove(sKey)
                        If Not tVote.sSymbol Is Nothing Then
                            If tVote.sSymbol.Length > 0 Then
                                Me.Busy = True
                                bBusy = True
                            End If
                        End If
                        ' Set under the same lock as the dequeue, so RefreshSignalsAsynch never
                        ' sees a moment where a taken task has no current key.
                        msKeyCurrentAnalysis = CProcessUtils.Key(tVote.sSymbol, tVote.sCountry, tVote.sExchange, tVote.nSymbolType)
                        ' Reset happens only here, inside the lock, after the last item is taken.
                        ' A producer adds its item under the lock and sets the event after
                        ' releasing it, so a task queued later always signals the worker again.
                        If moVoteInfo.Count = 0 Then
                            moSignalEvent.Reset()
                        End If
                    End If
                Finally
                    moVoteLock.ReleaseWriterLock()
                End Try

                '-----------------------------------------------------------------------------------
                'Process signal task
                '-----------------------------------------------------------------------------------
                If Not tVote.sSymbol Is Nothing Then
                    If tVote.sSymbol.Length > 0 Then
                        ' The refresh task calls RefreshSignalsAsynch with False, so it runs at
                        ' once on this thread and is never queued a second time.
                        Select Case tVote.nTask
                            Case enuASynchTask.enuNOP
                            Case enuASynchTask.enuVote : Call VoteSynch(tVote.sList, tVote.sGroup, tVote.sSymbol, tVote.sCountry, tVote.sExchange, tVote.nSymbolType, tVote.nPeriodicity, tVote.nCompression, tVote.nPatternPower, tVote.bRunStrategies, tVote.bRunPatterns, tVote.oServerScans, tVote.aoGeometry, tVote.tSettings, tVote.nMinPeriodicity, tVote.nMinCompression, tVote.sProfileName)
                            Case enuASynchTask.enuRefreshSignals : Call RefreshSignalsAsynch(False, tVote.oServerScans, tVote.sList, tVote.sGroup, tVote.sSymbol, tVote.sCountry, tVote.sExchange, tVote.nSymbolType, tVote.nPeriodicity, tVote.nCompression, tVote.nBasePeriodicity, tVote.nBaseCompression, tVote.sTFParam, tVote.nPatternPower, tVote.bUseOffset, tVote.dOffset, tVote.bRunStrategies, tVote.bRunPatterns)
                        End Select
                        moVoteLock.AcquireWriterLock(TIMEOUT)
                        Try
                            msKeyCurrentAnalysis = ""
                        Finally
                            moVoteLock.ReleaseWriterLock()
                        End Try
                        ' Yields the processor briefly between tasks.
                        Threading.Thread.Sleep(1)
                    End If
                End If
            End If
        Finally
            If bBusy Then
                bBusy = False
                Me.Busy = False
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Counting pause: each True set must be matched by a False set, and the worker takes new tasks
    ''' again only when every pause has been released. RefreshSignalsAsynch holds one pause for its
    ''' whole run, so the worker takes no new task while a refresh is in progress.
    ''' </summary>
    <ComVisible(False)> Public Property ThreadPaused() As Boolean
        Get
            'IGNORE ERRORS
            Dim sNativeStack As String = String.Empty
            Try
                moVoteLock.AcquireReaderLock(TIMEOUT)
                Try
                    ThreadPaused = (mnThreadPaused > 0)
                Finally
                    moVoteLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bPause As Boolean)

            moVoteLock.AcquireWriterLock(TIMEOUT)
            Try
                If bPause Then
                    mnThreadPaused += 1
                Else
                    mnThreadPaused -= 1
                End If
            Finally
                moVoteLock.ReleaseWriterLock()
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Dropped entirely while AnalyzeDisabled is True. With bExcuteOnNewThread, the arguments are
    ''' copied into a task and queued for the worker; otherwise VoteSynch runs on the calling
    ''' thread. nBasePeriodicity, nBaseCompression and sTFParam are stored in the queued task, but
    ''' VoteSynch takes none of them.
    ''' </summary>
    Public Sub VoteASynch(ByVal bExcuteOnNewThread As Boolean, ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, ByVal sTFParam As String, ByVal nPatternPower As enuPatternPower, ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean, ByVal oServerScans As CGeometryServer, ByRef aoGeometry() As CGeometry, ByRef tSettings As TypeAnalyzeSettings, ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByVal sProfileName As String)

        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim sKey As String
            Dim tVote As TypeVoteInformation = New TypeVoteInformation
            If Me.AnalyzeDisabled Then
                Exit Sub
            End If
            If bExcuteOnNewThread Then
                tVote.nTask = enuASynchTask.enuVote
                tVote.sList = sList
                tVote.sGroup = sGroup
                tVote.sSymbol = sSymbol
                tVote.sCountry = sCountry
                tVote.sExchange = sExchange
                tVote.nSymbolType = nSymbolType
                tVote.nPeriodicity = nPeriodicity
                tVote.nCompression = nCompression
                tVote.nBasePeriodicity = nBasePeriodicity
                tVote.nBaseCompression = nBaseCompression
                tVote.sTFParam = sTFParam
                tVote.nPatternPower = nPatternPower
                tVote.bRunStrategies = bRunStrategies
                tVote.bRunPatterns = bRunPatterns
                tVote.oServerScans = oServerScans
                tVote.aoGeometry = aoGeometry
                tVote.tSettings = tSettings
                tVote.nMinPeriodicity = nMinPeriodicity
                tVote.nMinCompression = nMinCompression
                tVote.sProfileName = sProfileName

                moVoteLock.AcquireWriterLock(TIMEOUT)
                Try
                    ' For a vote, the key starts with '02_', followed by the symbol key and then
                    ' the periodicity and compression as their numeric values. A key that already
                    ' exists means a vote for the same symbol and time frame is still waiting. In
                    ' that case the new request is dropped, and the waiting task keeps its
                    ' original arguments, including settings and geometry.
                    sKey = Format(CInt(tVote.nTask), "00") & "_" & CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType) & "_" & nPeriodicity & "_" & nCompression
                    If Not moVoteInfo.ContainsKey(sKey) Then
                        moVoteInfo.Add(sKey, tVote)
                    End If
                Finally
                    moVoteLock.ReleaseWriterLock()
                End Try

                'Signal thread
                moSignalEvent.Set()
            Else
                Call VoteSynch(sList, sGroup, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, nPatternPower, bRunStrategies, bRunPatterns, oServerScans, aoGeometry, tSettings, nMinPeriodicity, nMinCompression, sProfileName)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Votes for one symbol and time frame. It borrows the cached analysis and a scan reference,
    ''' votes for the scan's group, updates the vote for each extra geometry in aoGeometry, and then
    ''' releases both references. The offset arguments come from goTransform at call time, not from
    ''' the caller. The method has no handler of its own, so exceptions reach the caller; for queued
    ''' tasks that caller is WorkIt's logging loop.
    ''' </summary>
    Private Sub VoteSynch(ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nPatternPower As enuPatternPower, ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean, ByVal oServerScans As CGeometryServer, ByRef aoGeometry() As CGeometry, ByRef tSettings As TypeAnalyzeSettings, ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByVal sProfileName As String)

        Dim oAnalysis As CAnalyze
        Dim oScanRef As CGeometry
        Dim nIndex As Integer

        oAnalysis = GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)

        oScanRef = oServerScans.GetReference(sList, sSymbol, "", sCountry, sExchange, sGroup, nSymbolType)
        oAnalysis.Vote(goVote, oScanRef, nPeriodicity, nCompression, nPatternPower, bRunStrategies, bRunPatterns, goTransform.OffsetEnabled, goTransform.OffsetDate, tSettings, nMinPeriodicity, nMinCompression, sProfileName)
        ' A Nothing array skips the extra groups, and an empty array runs the loop zero times.
        If Not aoGeometry Is Nothing Then

            For nIndex = 0 To aoGeometry.Length - 1
                oAnalysis.UpdateVoteInOtherGroups(goVote, aoGeometry(nIndex), nPeriodicity, nCompression, nPatternPower, bRunStrategies, bRunPatterns, goTransform.OffsetEnabled, goTransform.OffsetDate)
            Next
        End If
        ' References are released in the reverse order of acquisition.
        oServerScans.FreeReference(oScanRef)
        goAnalyzeServer.FreeReference(oAnalysis, Nothing)


    End Sub

    ''' <summary>
    ''' Recalculates signals for one symbol and time frame. When bExcuteOnNewThreadIfNecessary is
    ''' True and the worker is processing this same symbol right now, the request is queued and runs
    ''' after the current task. In every other case it runs at once on the calling thread. A worker
    ''' pause is held for the whole call and released in the Finally block, including on each early
    ''' exit.
    ''' </summary>
    Public Sub RefreshSignalsAsynch(ByVal bExcuteOnNewThreadIfNecessary As Boolean, ByVal oServerScans As CGeometryServer, ByVal sList As String, ByVal sGroup As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, ByVal sTFParam As String, ByVal nPatternPower As enuPatternPower, ByVal bUseOffset As Boolean, ByVal dOffset As Date, ByVal bRunStrategies As Boolean, ByVal bRunPatterns As Boolean)

        'IGNORE ERRORS
        Dim sNativeStack As String = String.Empty
        Try
            Dim bWaiting As Boolean

            Dim oAnalysis As CAnalyze
            Dim oScanRef As CGeometry

            Dim oPeriod As VelnoMex.CPeriod

            Dim tVote As TypeVoteInformation = New TypeVoteInformation


            Dim oRTData As CRTData
            Try
                ThreadPaused = True
                oPeriod = New VelnoMex.CPeriod(nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression, sTFParam)
                ' Nothing is recalculated unless the data server reports this period as loaded.
                If goDataServer.PCLoaded(oPeriod) = False Then
                    Exit Sub
                End If

                moVoteLock.AcquireWriterLock(TIMEOUT)
                Try
                    ' Compared under the same lock WorkItEx uses to set and clear the key, so the
                    ' test reads a consistent value. The match is on symbol identity only, not on
                    ' time frame.
                    bWaiting = bExcuteOnNewThreadIfNecessary AndAlso (msKeyCurrentAnalysis = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType))
                Finally
                    moVoteLock.ReleaseWriterLock()
                End Try

                ' Queued refreshes use the same duplicate-dropping key scheme as VoteASynch, with
                ' prefix '01_'. A second refresh for the same symbol and time frame is therefore
                ' dropped while the first one is still waiting.
                If bWaiting Then
                    tVote.nTask = enuASynchTask.enuRefreshSignals
                    tVote.sList = sList
                    tVote.sGroup = sGroup
                    tVote.sSymbol = sSymbol
                    tVote.sCountry = sCountry
                    tVote.sExchange = sExchange
                    tVote.nSymbolType = nSymbolType
                    tVote.nPeriodicity = nPeriodicity
                    tVote.nCompression = nCompression
                    tVote.nBasePeriodicity = nBasePeriodicity
                    tVote.nBaseCompression = nBaseCompression
                    tVote.sTFParam = sTFParam
                    tVote.oServerScans = oServerScans
                    tVote.bUseOffset = bUseOffset
                    tVote.dOffset = dOffset
                    tVote.bRunPatterns = bRunPatterns ' recalc patterns
                    tVote.bRunStrategies = bRunStrategies ' run strategies

                    moVoteLock.AcquireWriterLock(TIMEOUT)
                    Try
                        Dim sKey As String
                        sKey = Format(CInt(tVote.nTask), "00") & "_" & CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType) & "_" & nPeriodicity & "_" & nCompression
                        If Not moVoteInfo.ContainsKey(sKey) Then
                            moVoteInfo.Add(sKey, tVote)
                        End If
                    Finally
                        moVoteLock.ReleaseWriterLock()
                    End Try

                    'Signal thread
                    moSignalEvent.Set()
                Else
                    ' The real-time data is borrowed first. If it is unavailable, the method exits
                    ' before taking the analysis and scan references, so nothing needs to be
                    ' released.
                    oRTData = goDataServer.GetReferenceVT(sSymbol, "", "", sCountry, sExchange, sGroup, nSymbolType, False, False, Nothing)
                    If oRTData Is Nothing Then
                        Exit Sub
                    End If

                    oAnalysis = goAnalyzeServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)

                    oScanRef = oServerScans.GetReference(sList, sSymbol, "", sCountry, sExchange, sGroup, nSymbolType)

                    ' RefreshSignals takes bRunPatterns before bRunStrategies, the reverse of
                    ' their order in this method's parameter list.
                    oAnalysis.RefreshSignals(goVote, oRTData, oScanRef, nPeriodicity, nCompression, nPatternPower, bUseOffset, dOffset, bRunPatterns, bRunStrategies)

                    ' All three references are released in the reverse order of acquisition.
                    oServerScans.FreeReference(oScanRef)
                    goAnalyzeServer.FreeReference(oAnalysis, Nothing)
                    goDataServer.FreeReference(oRTData, Nothing)
                End If
            Finally
                ThreadPaused = False
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub


End Class
