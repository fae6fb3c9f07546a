' Gives scripts a per-thread view of the chart data they run against, plus a set of language
' functions that work over it. A caller pushes a data provider and record range with one of the
' _PushObjects overloads, which also hand plot and signal objects to _modPlot and Signal. Script
' code then reads SymbolData, Symbol, TickSize and similar members from the top of the calling
' thread's stack, and the caller finishes with _PopObjects; each read needs an earlier push on the
' same thread. GetOpen, GetHigh, GetLow, GetClose and GetVolume fetch another symbol's series
' through the current provider and realign it to the current provider's dates in AlignFloatData.
' They keep results in a three-level cache shared across threads under one ReaderWriterLock.
' _Initialize must run first, because it creates that lock and the collections.
Imports ZenveLor
Imports System.Threading
Imports ZenveLor.CTimers
Imports VelnoMex
Imports Editor
Imports oCNSDP = ZenveLor.CNSDPBase
Imports oCSignals = ZenveLor.CSignalsBase

''' <summary>
''' Module members are shared process-wide. The per-thread separation comes only from keying mcolDP
''' by managed thread id, while the data cache is common to all threads.
''' </summary>
<System.CLSCompliant(False)> Public Module _modMain
    'Project Status Constants
    Friend Const PROJECT_NAME As String = "Language Constructs"   'Project Name (Full)
    Friend Const PROJECT_NAME_SHORT As String = "Language"           'Project Name (Shortened)
    Friend Const PROJECT_NAMESPACE As String = "VTLanguage110"   'Project Name (Namespace)
    Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\Language.snk"

    ''' <summary>
    ''' _CATEGORY groups DebugMsg and TickSize in their CProperty attributes, and _CATEGORYDATA does
    ''' the same for the single-argument GetOpen, GetHigh, GetLow, GetClose and GetVolume overloads.
    ''' </summary>
    Private Const _CATEGORY As String = "OmniLanguage"
    Public Const _CATEGORYDATA As String = "Pricing Data"
    Private Const _NAMESPACE As String = ""

    ''' <summary>
    ''' Milliseconds that each Acquire*Lock call on moDataLock will wait. ReaderWriterLock throws an
    ''' ApplicationException if the lock is not obtained in that time, so a thread blocked for more
    ''' than 10 seconds fails instead of waiting forever.
    ''' </summary>
    Private Const TIMEOUT As Integer = 10000 'mSec
    ''' <summary>
    ''' One lock guards both mcolDP and mcolDataArrays. Pushes, pops, failure-flag writes and cache
    ''' changes take the writer lock, while peeks and the out-of-date cache check take the reader
    ''' lock.
    ''' </summary>
    Private moDataLock As ReaderWriterLock
    ''' <summary>
    ''' Maps a managed thread id to that thread's stack of contexts. Nested push/pop pairs on one
    ''' thread therefore restore the outer context on pop, and concurrent threads never see each
    ''' other's top entry.
    ''' </summary>
    Private mcolDP As Dictionary(Of Integer, Stack(Of CStackData))
    ''' <summary>
    ''' Data cache with three key levels. The outer key is the main provider's identity, the middle
    ''' key is the requested symbol plus the main provider's periodicity and compression, and the
    ''' inner key is the main provider's first and last date ticks; GetData creates, reuses and
    ''' resets the entries.
    ''' </summary>
    Private mcolDataArrays As Dictionary(Of String, SortedList(Of String, DataArraysPC))
    ''' <summary>
    ''' Set by _Initialize and cleared by _Terminate; DebugMsg writes nothing while it is Nothing.
    ''' </summary>
    Private moListener As Diagnostics.TraceListener
    ''' <summary>
    ''' GetSignalObj is the only reader here. The field initializer creates one instance, and
    ''' _Initialize replaces it with a new one.
    ''' </summary>
    Private moSig As New Signal 'Signal for Current Thread Context

    ''' <summary>
    ''' One execution context: the provider that scripts read from, the record range they cover, and
    ''' a failure flag that _SetVBAFailure and _GetVBAFailure write and read for the top context
    ''' only.
    ''' </summary>
    Private Class CStackData
        Public oDP As CNSDPBase
        Public nStartRec As Integer
        Public nEndRec As Integer
        Public bFailure As Boolean
    End Class

    ''' <summary>
    ''' Creates the shared lock and collections. It must run before any push, peek or data call,
    ''' because those use moDataLock, mcolDP and mcolDataArrays without checking for Nothing.
    ''' Calling it again replaces the collections, which drops every thread's stack and all cached
    ''' arrays.
    ''' </summary>
    <CLSCompliant(False)> Public Sub _Initialize(ByVal oListener As Diagnostics.TraceListener)
        Dim sNativeStack As String = String.Empty
        ' Errors are logged only when FilterNativeException accepts them, and that call also fills
        ' sNativeStack for the log; anything it rejects propagates to the caller. Most members
        ' below use the same pattern, and a Function whose error is logged falls through and
        ' returns its type's default value.
        Try
            'Initialize Declarations
            moDataLock = New ReaderWriterLock
            ' 1000 is only the initial capacity; the dictionary grows past it as more threads
            ' push.
            mcolDP = New Dictionary(Of Integer, Stack(Of CStackData))(1000)
            moListener = oListener
            moSig = New Signal
            ' Outer cache keys compare case-insensitively under the current culture, so keys that
            ' differ only in letter case share an entry. The middle-level SortedList created in
            ' GetData is given no comparer, so it uses the default string comparer.
            mcolDataArrays = New Dictionary(Of String, SortedList(Of String, DataArraysPC))(StringComparer.CurrentCultureIgnoreCase)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' Releases what the module holds. mcolDP is cleared but kept, while mcolDataArrays is cleared
    ''' and then set to Nothing, so GetData cannot run again until _Initialize has run.
    ''' </summary>
    Public Sub _Terminate()
        Dim sNativeStack As String = String.Empty
        Try
            moListener = Nothing
            mcolDP.Clear()
            mcolDataArrays.Clear()
            ' moSig is recreated by _Initialize.
            moSig = Nothing
            mcolDataArrays = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    Public Enum enumPlotSignalArea
        FullArea    'Plot on formPrice & formVolume
        PriceArea   'Plot on formPrice
        VolArea     'Plot on formVolume
    End Enum

    ''' <summary>
    ''' Each _PushObjects overload makes the same three calls in the same order: data context, then
    ''' _modPlot.PushPlotObject, then Signal.PushSignalObject. This overload covers the whole
    ''' provider and also passes a plottable object to the plot side. If a later call throws, the
    ''' entries already pushed stay on their stacks.
    ''' </summary>
    Public Sub _PushObjects(ByVal nScriptType As ZenveLor.enumVBAScriptType, ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal oSignals As CSignalsBase, ByVal nSigType As enuSignals, ByVal nTradeEntryRec As Integer, ByVal nTradeExitRec As Integer, ByVal fTradeEntryValue As Single, ByVal oPlotBase As CPlottableBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        'PushDP
        Dim sNativeStack As String = String.Empty
        Try
            ' oDP.NumRec is read before anything is pushed, so a Nothing provider throws here and
            ' nothing is pushed. With NumRec = 0 the range becomes 0 to -1.
            Call PushStackData(oDP, 0, oDP.NumRec - 1, False)
            'PushPlot
            Call _modPlot.PushPlotObject(oPlot, oPlotBase)
            'PushSignals
            Call Signal.PushSignalObject(nScriptType, oSignals, nSigType, nTradeEntryRec, nTradeExitRec, fTradeEntryValue, anLongScore, anShortScore)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the first overload, except that no plottable object is taken and Nothing goes to the
    ''' plot push.
    ''' </summary>
    Public Sub _PushObjects(ByVal nScriptType As ZenveLor.enumVBAScriptType, ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal oSignals As CSignalsBase, ByVal nSigType As enuSignals, ByVal nTradeEntryRec As Integer, ByVal nTradeExitRec As Integer, ByVal fTradeEntryValue As Single, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        'PushDP
        Dim sNativeStack As String = String.Empty
        Try
            Call PushStackData(oDP, 0, oDP.NumRec - 1, False)
            'PushPlot
            Call _modPlot.PushPlotObject(oPlot, Nothing)
            'PushSignals
            Call Signal.PushSignalObject(nScriptType, oSignals, nSigType, nTradeEntryRec, nTradeExitRec, fTradeEntryValue, anLongScore, anShortScore)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' The only overload that takes an explicit record range. nStartRec and nEndRec go onto the
    ''' stack unchecked and come back unchanged through StartRec and EndRec.
    ''' </summary>
    Public Sub _PushObjects(ByVal nScriptType As ZenveLor.enumVBAScriptType, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oPlot As CSystemPlotBase, ByVal oSignals As CSignalsBase, ByVal nSigType As enuSignals, ByVal nTradeEntryRec As Integer, ByVal nTradeExitRec As Integer, ByVal fTradeEntryValue As Single, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        'PushDP
        Dim sNativeStack As String = String.Empty
        Try
            Call PushStackData(oDP, nStartRec, nEndRec, False)
            'PushPlot
            Call _modPlot.PushPlotObject(oPlot, Nothing)
            'PushSignals
            Call Signal.PushSignalObject(nScriptType, oSignals, nSigType, nTradeEntryRec, nTradeExitRec, fTradeEntryValue, anLongScore, anShortScore)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes a data-only context for the whole provider. It passes Nothing for the plot and signal
    ''' objects, -1 for both trade records and 0 as the entry value.
    ''' </summary>
    Public Sub _PushObjects(ByVal nScriptType As ZenveLor.enumVBAScriptType, ByVal oDP As CNSDPBase)
        'PushDP
        Dim sNativeStack As String = String.Empty
        Try
            Call PushStackData(oDP, 0, oDP.NumRec - 1, False)
            'PushPlot
            Call _modPlot.PushPlotObject(Nothing, Nothing)
            'PushSignals
            Call Signal.PushSignalObject(nScriptType, Nothing, Nothing, -1, -1, 0, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes one _PushObjects call by popping the data, plot and signal sides in the order they
    ''' were pushed. Each push must be matched by one pop on the same thread so that the three
    ''' stacks stay in step.
    ''' </summary>
    Public Sub _PopObjects()
        'PopDP
        Dim sNativeStack As String = String.Empty
        Try
            ' With no earlier push on this thread, this throws from the dictionary lookup (no key)
            ' or from Stack.Pop (empty stack).
            Call PopStackData()
            'PopPlot
            Call _modPlot.PopPlotObject()
            'PopSignals
            Call Signal.PopSignalObject()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the flag on the calling thread's top context only. Outer contexts on the same stack
    ''' keep their own flags, and every new push starts with False.
    ''' </summary>
    Public Sub _SetVBAFailure(ByVal bFailure As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
            ' The writer lock is taken because the entry is reached through the shared dictionary.
            ' The Peek inside throws if this thread has nothing pushed.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                'Set Failure Object 
                mcolDP(System.Threading.Thread.CurrentThread.ManagedThreadId).Peek.bFailure = bFailure
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the flag of the top context through PeekStackData; if the lookup throws and is logged,
    ''' the result is False.
    ''' </summary>
    <CLSCompliant(False)> Public Function _GetVBAFailure() As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            'Get Failure Object
            Return PeekStackData.bFailure
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    '###################################################
    Friend Sub PushStackData(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal bFailureFlag As Boolean)
        ' Friend entry point used by the _PushObjects overloads. It packs the values into a new
        ' CStackData, so every push gets its own record and a later flag change touches only that
        ' record.
        Dim oData As New CStackData
        oData.oDP = oDP
        oData.nStartRec = nStartRec
        oData.nEndRec = nEndRec
        oData.bFailure = bFailureFlag
        Call PushStackData(oData)
    End Sub

    ''' <summary>
    ''' Creates the thread's stack on first use and then pushes onto it. Both steps run under the
    ''' writer lock, because adding a key changes the shared dictionary.
    ''' </summary>
    Private Sub PushStackData(ByVal oData As CStackData)
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            ' A stack left behind by a thread that has exited stays in mcolDP until _Terminate
            ' clears the dictionary or _Initialize replaces it.
            If Not mcolDP.ContainsKey(System.Threading.Thread.CurrentThread.ManagedThreadId) Then Call mcolDP.Add(System.Threading.Thread.CurrentThread.ManagedThreadId, New Stack(Of CStackData))
            Call mcolDP(System.Threading.Thread.CurrentThread.ManagedThreadId).Push(oData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Removes and returns the top context. The emptied stack stays under the thread id, so the
    ''' next push on that thread reuses it.
    ''' </summary>
    Private Function PopStackData() As CStackData
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            Return mcolDP(System.Threading.Thread.CurrentThread.ManagedThreadId).Pop
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Function

    ''' <summary>
    ''' Several threads may peek at once under the reader lock, but not while any thread holds the
    ''' writer lock. The context properties, InList and GetData all read the current context through
    ''' here.
    ''' </summary>
    Private Function PeekStackData() As CStackData
        moDataLock.AcquireReaderLock(TIMEOUT)
        Try
            Return mcolDP(System.Threading.Thread.CurrentThread.ManagedThreadId).Peek
        Finally
            moDataLock.ReleaseReaderLock()
        End Try
    End Function

    '###################################################
    <COTLanguageFunctions, CProperty("DebugMsg", "", _CATEGORY, "Message", "", "", CProperty.enuLongsShorts.Shorts, "", CType(246, Enums.ExcludedUserType))> Public Sub DebugMsg(ByVal sMessage As String)
        Dim sNativeStack As String = String.Empty
        Try
            ' The call to moListener.WriteLine is queued through gfrmThreadSynch.BeginInvoke
            ' rather than made on the script's thread, so DebugMsg returns without waiting for the
            ' write. With no listener set, the message is dropped.
            If moListener IsNot Nothing Then Call gfrmThreadSynch.BeginInvoke(New modDelegates.DelegateThreadSynchSubString(AddressOf moListener.WriteLine), sMessage)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    '###################################################
    Public ReadOnly Property SymbolData() As ZenveLor.CNSDPBase
        Get
            ' SymbolData, StartRec and EndRec have no exception handling, so a missing context
            ' reaches the caller as the exception thrown by PeekStackData.
            Return PeekStackData.oDP
        End Get
    End Property

    ''' <summary>
    ''' Returns whatever value was pushed. Every overload except the range one pushes 0 here and
    ''' NumRec - 1 for EndRec.
    ''' </summary>
    Public ReadOnly Property StartRec() As Integer
        Get
            Return PeekStackData.nStartRec
        End Get
    End Property

    Public ReadOnly Property EndRec() As Integer
        Get
            Return PeekStackData.nEndRec
        End Get
    End Property

    Public ReadOnly Property IndicatorLib() As CIndicatorLibBase
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' A new library instance is created on every read, so state held in one instance
                ' is not seen through a later read.
                Return New VTIndi110.CIndicatorLib
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public ReadOnly Property Symbol() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Symbol, Country, Exchange, SymbolType, Periodicity, Compression and TickSize all
                ' read from the top context's provider. If the lookup throws and is logged, each
                ' returns its type's default: Nothing for strings, 0 for numbers and enums.
                Return PeekStackData.oDP.Symbol
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public ReadOnly Property Country() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return PeekStackData.oDP.Country
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public ReadOnly Property Exchange() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return PeekStackData.oDP.Exchange
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public ReadOnly Property SymbolType() As enuSymbolType
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return PeekStackData.oDP.SymbolType
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return PeekStackData.oDP.Periodicity
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public ReadOnly Property Compression() As Short
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return PeekStackData.oDP.Compression
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions, CProperty("TickSize", "", _CATEGORY, "", "", "", CProperty.enuLongsShorts.Shorts, "", Enums.ExcludedUserType.BuySellScript)> Public ReadOnly Property TickSize() As Single
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return PeekStackData.oDP.TickSize
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    <COTLanguageFunctions> Public Function InList(ByVal sList As String, ByVal sSymbol As String) As Single()
        'Calls with DPManager will utilize defaults for Country and Exchange later...
        'ex. Debug.Print(CStr(moDPMgr.OpenDP("PC").Exchange))
        Dim sNativeStack As String = String.Empty
        Try
            ' Delegates to the four-argument overload with empty country and exchange.
            Return InList(sList, sSymbol, "", "")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function InList(ByVal sList As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try

            Dim fNAN() As Single
            Dim oDP As CNSDPBase = PeekStackData.oDP
            ' Builds a flag series with one element per record of the current provider. Every
            ' element becomes -1 when the provider manager reports the symbol as being in sList,
            ' and otherwise stays 0; for example, NumRec = 3 gives {-1, -1, -1} on a match and {0,
            ' 0, 0} without one.
            ReDim fNAN(oDP.NumRec - 1)

            ' The current provider must be a COTDPBase for this cast to succeed. The trailing -1
            ' is passed to GetDPMgr.InList unchanged.
            If CType(oDP, COTDPBase).GetDPMgr.InList(sList, sSymbol, sCountry, sExchange, -1) Then
                For i As Integer = 0 To fNAN.Length - 1
                    fNAN(i) = -1
                Next
            End If

            Return fNAN

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <CProperty("GetOpen", "", _CATEGORYDATA, "Symbol", "", "", CProperty.enuLongsShorts.Shorts, "", Enums.ExcludedUserType.BuySellScript), COTLanguageFunctions> Public Function GetOpen(ByVal sSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            ' Each single-argument Get* overload forwards with empty country and exchange. Each
            ' three-argument overload calls GetData with symbol type -1 and its own field, so all
            ' five share one cache and one alignment path.
            Return GetOpen(sSymbol, "", "")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function GetOpen(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            ' The result has one value per record of the current provider, aligned to that
            ' provider's dates.
            Return GetData(sSymbol, sCountry, sExchange, -1, enuField.enuFieldOpen)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions, CProperty("GetHigh", "", _CATEGORYDATA, "Symbol", "", "", CProperty.enuLongsShorts.Shorts, "", Enums.ExcludedUserType.BuySellScript)> Public Function GetHigh(ByVal sSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetHigh(sSymbol, "", "")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function GetHigh(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetData(sSymbol, sCountry, sExchange, -1, enuField.enuFieldHigh)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions, CProperty("GetLow", "", _CATEGORYDATA, "Symbol", "", "", CProperty.enuLongsShorts.Shorts, "", Enums.ExcludedUserType.BuySellScript)> Public Function GetLow(ByVal sSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetLow(sSymbol, "", "")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function GetLow(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetData(sSymbol, sCountry, sExchange, -1, enuField.enuFieldLow)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions, CProperty("GetClose", "", _CATEGORYDATA, "Symbol", "", "", CProperty.enuLongsShorts.Shorts, "", Enums.ExcludedUserType.BuySellScript)> Public Function GetClose(ByVal sSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetClose(sSymbol, "", "")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function GetClose(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetData(sSymbol, sCountry, sExchange, -1, enuField.enuFieldClose)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <CProperty("GetVolume", "", _CATEGORYDATA, "Symbol", "", "", CProperty.enuLongsShorts.Shorts, "", Enums.ExcludedUserType.BuySellScript), COTLanguageFunctions> Public Function GetVolume(ByVal sSymbol As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetVolume(sSymbol, "", "")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function GetVolume(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return GetData(sSymbol, sCountry, sExchange, -1, enuField.enuFieldVolume)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function LongAdvisor() As Single()
        Dim sNativeStack As String = String.Empty
        Try
            ' LongAdvisor and ShortAdvisor return whatever Signal produces for the current signal
            ' context, adding only error logging.
            Return Signal._LongAdvisor()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function ShortAdvisor() As Single()
        Dim sNativeStack As String = String.Empty
        Try
            Return Signal._ShortAdvisor()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

#Region "Portfolio Positions Functions"
    <COTLanguageFunctions> Public Function PositionsTotal() As Integer
        Dim sNativeStack As String = String.Empty
        Try
            ' Counts the default account's open sub-positions, long and short together. Every
            ' position function queries SubPositionsByAccount again, so an index is only
            ' meaningful while that list does not change between calls.
            Return goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName).Count
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionsLong() As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Dim nReturn As Integer = 0

            Dim oPositions As List(Of IPosition) = goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)
            For Each oPosition As IPosition In oPositions
                ' Only a strictly positive quantity counts as long, and PositionsShort counts only
                ' a strictly negative one. Zero-quantity entries count as neither, so with 5
                ' positions of which one is flat, PositionsLong + PositionsShort is 4 while
                ' PositionsTotal is 5.
                If oPosition.AggregateQuantity > 0 Then
                    nReturn += 1
                End If
            Next

            Return nReturn
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionsShort() As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Dim nReturn As Integer = 0

            Dim oPositions As List(Of IPosition) = goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)
            For Each oPosition As IPosition In oPositions
                If oPosition.AggregateQuantity < 0 Then
                    nReturn += 1
                End If
            Next

            Return nReturn
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionsSymbol(ByVal nPositionIndex As Integer) As String
        Dim sNativeStack As String = String.Empty
        Try
            ' nPositionIndex is zero-based into the list that SubPositionsByAccount returns. An
            ' index outside 0 to Count - 1 throws ArgumentOutOfRangeException from the list
            ' indexer.
            Return goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)(nPositionIndex).Symbol
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionQuantity(ByVal nPositionIndex As Integer) As Single
        Dim sNativeStack As String = String.Empty
        Try
            Return goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)(nPositionIndex).AggregateQuantity
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionEntryPrice(ByVal nPositionIndex As Integer) As Double
        Dim sNativeStack As String = String.Empty
        Try
            Return goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)(nPositionIndex).EntryPrice
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionCurrentPL(ByVal nPositionIndex As Integer) As Double
        Dim sNativeStack As String = String.Empty
        Try
            Return goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)(nPositionIndex).CurrentPL
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionCurrentPLPerc(ByVal nPositionIndex As Integer) As Double
        Dim sNativeStack As String = String.Empty
        Try
            Dim dblReturn As Double = 0.0#

            'get the position object requested
            Dim oPos As IPosition = goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)(nPositionIndex)

            'get the position capital (entry price * unit for options, otherwise the entry price or the margin)
            Dim dCapital As Double
            ' Capital per unit is chosen in this order: the entry price times the contract unit
            ' for an option; otherwise the entry price when PriceFactor is exactly 1; otherwise
            ' the position's margin.
            If oPos.OptionContract IsNot Nothing Then
                dCapital = oPos.EntryPrice * oPos.OptionContract.Unit
            Else
                If oPos.PriceFactor = 1.0# Then
                    dCapital = oPos.EntryPrice
                Else
                    dCapital = oPos.Margin
                End If
            End If

            'make sure these are not zero to avoid a divide-by-zero error
            If oPos.AggregateQuantity <> 0 And dCapital <> 0 Then
                'return the current P&L percentage on this open position
                dblReturn = (oPos.CurrentPL / oPos.AggregateQuantity) / dCapital
            End If

            'if qty is negative then this is reversed
            If oPos.AggregateQuantity < 0 Then
                ' Dividing by a negative quantity flips the sign, so negating it here makes the
                ' result follow the sign of CurrentPL. For example, CurrentPL 200, quantity -100
                ' and capital 50 give 200 / -100 / 50 = -0.04, negated to 0.04, which is 4 percent
                ' as a fraction; zero quantity or zero capital leaves 0.
                dblReturn = -1.0# * dblReturn
            End If

            'return
            Return dblReturn
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    <COTLanguageFunctions> Public Function PositionLastPrice(ByVal nPositionIndex As Integer) As Double
        Dim sNativeStack As String = String.Empty
        Try
            Return goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositionsByAccount(goBrokerManager.DefaultBroker.DefaultAccount.AccountName)(nPositionIndex).LastPrice
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function
#End Region

    '##################################################################################
#Region "Data Array Classes"

    ''' <summary>
    ''' Middle-level cache entry that maps a date-range key to that range's arrays. GetData empties
    ''' it once it holds three or more ranges.
    ''' </summary>
    Private Class DataArraysPC

        ''' <summary>
        ''' Keys are the main provider's first and last date ticks, compared case-insensitively.
        ''' </summary>
        Public Data As New Dictionary(Of String, DataArrays)(StringComparer.CurrentCultureIgnoreCase)

    End Class

    ''' <summary>
    ''' Per-range cache record holding one array per price field. Each array carries two timestamps:
    ''' when it was stored by the local clock, and the requested provider's LastUpdated at that
    ''' time. The first drives the five-second timeout in GetData, and the second decides whether a
    ''' timed-out array can still be reused.
    ''' </summary>
    Private Class DataArrays

        'Arrays
        Friend afClose() As Single
        ''' <summary>
        ''' A field that was never stored keeps DateTime's default value, so its age always exceeds
        ''' the timeout.
        ''' </summary>
        Friend dCloseUpdated As DateTime
        Friend dCloseDPUpdated As DateTime
        Friend afHigh() As Single
        Friend dHighUpdated As DateTime
        Friend dHighDPUpdated As DateTime
        Friend afLow() As Single
        Friend dLowUpdated As DateTime
        Friend dLowDPUpdated As DateTime
        Friend afOpen() As Single
        Friend dOpenUpdated As DateTime
        Friend dOpenDPUpdated As DateTime
        Friend afVolume() As Single
        Friend dVolumeUpdated As DateTime
        Friend dVolumeDPUpdated As DateTime

        ''' <summary>
        ''' Returns Nothing for a field not yet stored and, because there is no Case Else, for any
        ''' other enuField value.
        ''' </summary>
        Friend Function GetDataArray(ByVal nField As enuField) As Single()
            Select Case nField
                Case enuField.enuFieldOpen
                    Return Me.afOpen
                Case enuField.enuFieldHigh
                    Return Me.afHigh
                Case enuField.enuFieldLow
                    Return Me.afLow
                Case enuField.enuFieldClose
                    Return Me.afClose
                Case enuField.enuFieldVolume
                    Return Me.afVolume
            End Select
        End Function

        ''' <summary>
        ''' Returns DateTime's default value for a field outside the five cases.
        ''' </summary>
        Friend Function GetDataArrayLastUpdated(ByVal nField As enuField) As DateTime
            Select Case nField
                Case enuField.enuFieldOpen
                    Return Me.dOpenUpdated
                Case enuField.enuFieldHigh
                    Return Me.dHighUpdated
                Case enuField.enuFieldLow
                    Return Me.dLowUpdated
                Case enuField.enuFieldClose
                    Return Me.dCloseUpdated
                Case enuField.enuFieldVolume
                    Return Me.dVolumeUpdated
            End Select
        End Function

        ''' <summary>
        ''' Holds the requested provider's LastUpdated as it was when the array was stored; GetData
        ''' compares it with the provider's current value.
        ''' </summary>
        Friend Function GetDataArrayDPLastUpdated(ByVal nField As enuField) As DateTime
            Select Case nField
                Case enuField.enuFieldOpen
                    Return Me.dOpenDPUpdated
                Case enuField.enuFieldHigh
                    Return Me.dHighDPUpdated
                Case enuField.enuFieldLow
                    Return Me.dLowDPUpdated
                Case enuField.enuFieldClose
                    Return Me.dCloseDPUpdated
                Case enuField.enuFieldVolume
                    Return Me.dVolumeDPUpdated
            End Select
        End Function

        ''' <summary>
        ''' Stores the array reference itself, so every caller served from the cache later gets this
        ''' same array instance. A field outside the five cases is ignored, and neither timestamp
        ''' changes.
        ''' </summary>
        Friend Sub SetDataArray(ByVal nField As enuField, ByRef afData() As Single, ByVal dDPUpdated As DateTime)
            Select Case nField
                Case enuField.enuFieldOpen
                    Me.afOpen = afData
                    Me.dOpenUpdated = Date.Now
                    Me.dOpenDPUpdated = dDPUpdated
                Case enuField.enuFieldHigh
                    Me.afHigh = afData
                    Me.dHighUpdated = Date.Now
                    Me.dHighDPUpdated = dDPUpdated
                Case enuField.enuFieldLow
                    Me.afLow = afData
                    Me.dLowUpdated = Date.Now
                    Me.dLowDPUpdated = dDPUpdated
                Case enuField.enuFieldClose
                    Me.afClose = afData
                    Me.dCloseUpdated = Date.Now
                    Me.dCloseDPUpdated = dDPUpdated
                Case enuField.enuFieldVolume
                    Me.afVolume = afData
                    Me.dVolumeUpdated = Date.Now
                    Me.dVolumeDPUpdated = dDPUpdated
            End Select
        End Sub

    End Class

#End Region

#Region "Data Translator"
    ''' <summary>
    ''' Arrays younger than this are reused without consulting the requested provider. Older ones
    ''' are reused only if that provider's LastUpdated has not changed since they were stored.
    ''' </summary>
    Private DATA_CACHE_TIMEOUT As TimeSpan = TimeSpan.FromSeconds(5)

    ''' <summary>
    ''' Returns another symbol's field as one value per record of the current provider. The steps
    ''' are: find or create the cache entries under the writer lock, release the lock, resolve the
    ''' symbol's provider through the current one, and reuse a cached array if it is still valid.
    ''' Otherwise the raw field is read, aligned with AlignFloatData and stored. A symbol with no
    ''' provider or no records yields a zero-filled array of the main length, and that array is
    ''' cached as well.
    ''' </summary>
    Private Function GetData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nField As enuField) As Single()
        Dim bOutOfDate As Boolean = False
        Dim afData As Single()
        Dim dictSecondary As SortedList(Of String, DataArraysPC)
        Dim afReturn As Single()
        Dim oCache As DataArrays
        Dim oCachePC As DataArraysPC

        'Get Main DP
        Dim oDP As CNSDPBase = PeekStackData.oDP
        ' With no main records there is no date range to key on, so an empty array is returned
        ' before the lock or the cache is touched.
        If oDP.NumRec = 0 Then Return New Single() {}

        'Generate Cache Ids
        Dim sCacheId1, sCacheId2, sCacheId3 As String

        ' The provider's symbol, country, exchange and symbol type are joined with hyphens; CStr
        ' turns the enum into its numeric text.
        sCacheId1 = oDP.Symbol & "-" & oDP.Country & "-" & oDP.Exchange & "-" & CStr(oDP.SymbolType)
        ' Periodicity and compression come from the main provider, because the result is laid out
        ' on its records. The same symbol requested against different bar settings therefore gets
        ' separate entries.
        sCacheId2 = sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType) & "-" & CStr(oDP.Periodicity) & "-" & CStr(oDP.Compression)
        ' The range key changes whenever the main provider gains, loses or shifts records, and
        ' that forces a fresh array. Date(NumRec - 1) is valid here because NumRec > 0.
        sCacheId3 = CStr(oDP.Date(0).Ticks) & "-" & CStr(oDP.Date(oDP.NumRec - 1).Ticks)

        'Thread Safety
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            If mcolDataArrays.TryGetValue(sCacheId1, dictSecondary) Then
                If dictSecondary.TryGetValue(sCacheId2, oCachePC) Then
                    ' Once a symbol entry holds three or more date ranges, it is emptied and
                    ' restarted with only the current range. This happens even when the current
                    ' range was one of those already stored.
                    If oCachePC.Data.Count > 2 Then
                        oCachePC.Data.Clear()
                        oCache = New DataArrays
                        oCachePC.Data.Add(sCacheId3, oCache)
                    Else
                        'Check if Last Updated Date of Cache is not up to date with another Graph's DataSource
                        If oCachePC.Data.TryGetValue(sCacheId3, oCache) Then
                            'Check for Timeout (Ex. Last Quote Updated)
                            If DateTime.Now.Subtract(oCache.GetDataArrayLastUpdated(nField)) > DATA_CACHE_TIMEOUT Then
                                ' An array that has aged out is not returned here. It can still be
                                ' reused after the provider check below.
                                bOutOfDate = True
                            Else
                                ' The cached array instance itself is returned, so every caller
                                ' within the timeout shares it.
                                afData = oCache.GetDataArray(nField)
                                ' A cached array is used only while its length still equals the
                                ' main record count. Otherwise execution falls through to reload
                                ' it, and the Finally releases the lock on either path.
                                If afData IsNot Nothing AndAlso afData.Length = oDP.NumRec Then
                                    'Return DataArray
                                    Return afData
                                End If
                            End If
                        Else
                            ' First request for this date range: an empty record is added so that
                            ' SetDataArray below has somewhere to store.
                            oCache = New DataArrays
                            oCachePC.Data.Add(sCacheId3, oCache)
                        End If
                    End If
                Else
                    ' A new requested symbol under a main provider that is already known.
                    oCachePC = New DataArraysPC
                    oCache = New DataArrays
                    oCachePC.Data.Add(sCacheId3, oCache)
                    dictSecondary.Add(sCacheId2, oCachePC)
                End If
            Else
                ' A main provider seen for the first time, so all three levels are created
                ' together.
                dictSecondary = New SortedList(Of String, DataArraysPC)
                oCachePC = New DataArraysPC
                oCache = New DataArrays
                oCachePC.Data.Add(sCacheId3, oCache)
                dictSecondary.Add(sCacheId2, oCachePC)
                mcolDataArrays.Add(sCacheId1, dictSecondary)
            End If
        Finally
            ' The lock is released before the provider lookup and alignment. Those steps run
            ' without holding moDataLock; cache reads and SetDataArray below take it again.
            moDataLock.ReleaseWriterLock()
        End Try

        'Find Correct DP
        Dim oDPSymbol As COTDPBase = CType(oDP.GetDPExEx(sSymbol, sCountry, sExchange, nSymbolType, Periodicity, Compression, True), COTDPBase)

        ' NumRec is converted to Boolean here, so any nonzero record count passes. The Periodicity
        ' and Compression handed to GetDPExEx on the line above are this module's properties, read
        ' from the top context.
        If oDPSymbol IsNot Nothing AndAlso oDPSymbol.NumRec Then
            ' A reader lock is enough because this only reads oCache. A timed-out array is revived
            ' only if the provider's LastUpdated equals the value stored with it. An entry that
            ' was not out of date but was missing or the wrong length skips this check and is
            ' reloaded.
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                If bOutOfDate AndAlso oDPSymbol.LastUpdated = oCache.GetDataArrayDPLastUpdated(nField) Then
                    afData = oCache.GetDataArray(nField)
                    If afData IsNot Nothing AndAlso afData.Length = oDP.NumRec Then
                        'Return DataArray
                        Return afData
                    End If
                End If
            Finally
                moDataLock.ReleaseReaderLock()
            End Try

            'Get Data from this DP
            Select Case nField
                Case enuField.enuFieldOpen
                    afData = oDPSymbol.ArrOpen
                Case enuField.enuFieldHigh
                    afData = oDPSymbol.ArrHigh
                Case enuField.enuFieldLow
                    afData = oDPSymbol.ArrLow
                Case enuField.enuFieldClose
                    afData = oDPSymbol.ArrClose
                Case enuField.enuFieldVolume
                    afData = oDPSymbol.ArrVolume
                Case Else
                    ' Any other field value gets a zero array of the main length in place of
                    ' provider data, and AlignFloatData then copies those zeros.
                    ReDim afData(oDP.NumRec - 1)
            End Select

            'Make sure arrays are alligned
            afReturn = AlignFloatData(oDP, oDPSymbol, afData)
        Else
            'No new data...return missing data
            ReDim afReturn(oDP.NumRec - 1)
        End If

        'Save DataArray to Cache
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            ' When no provider was found, a fixed early date literal is stored as the provider
            ' timestamp. The zero array from the no-data branch is cached too, so a repeat request
            ' for an unknown symbol within five seconds returns it without another lookup.
            oCache.SetDataArray(nField, afReturn, If(oDPSymbol Is Nothing, #1/1/1900#, oDPSymbol.LastUpdated))
        Finally
            moDataLock.ReleaseWriterLock()
        End Try

        'Return DataArray
        Return afReturn
    End Function

    ''' <summary>
    ''' Maps each main record i to a record p of the other provider and copies afData(p), so the
    ''' result has the main provider's length and date order. p is tried at the same index first.
    ''' Failing that, it is found by date search when base periodicity and compression match, and
    ''' otherwise through CStrategyBlockUtils.ConvertRecord. An unmatched record repeats the
    ''' previous result.
    ''' </summary>
    Private Function AlignFloatData(ByVal oDPMainSymbol As CNSDPBase, ByVal oDPSymbol As CNSDPBase, ByVal afData() As Single) As Single()
        Dim oDPEx As COTDPBase = oDPMainSymbol
        Dim oDPSym As COTDPBase = oDPSymbol
        Dim oSymbolDates() As DateTime = Nothing
        ' True only when both base periodicity and base compression are equal, and only then is
        ' the binary date search used.
        Dim bMatchingPriodicities As Boolean = If(oDPMainSymbol.Period.BasePeriodicity <> oDPSymbol.Period.BasePeriodicity OrElse oDPMainSymbol.Period.BaseCompression <> oDPSymbol.Period.BaseCompression, False, True)
        Dim i, p As Integer
        Dim afReturn() As Single
        ' Zero-filled, and returned as it is when the other provider has no records.
        ReDim afReturn(oDPMainSymbol.NumRec - 1)

        'Validate
        If oDPSymbol.NumRec = 0 Then Return afReturn

        'Get Symbol Dates
        If bMatchingPriodicities Then
            ' The date array is taken only when date search is possible. Array.BinarySearch
            ' expects it in ascending order.
            oSymbolDates = oDPSymbol.ArrDate
        End If

        'Find each Symbol Index for the Main Symbol Date
        For i = 0 To oDPMainSymbol.NumRec - 1
            ' Fast path where the same index holds the same date. If both providers start on the
            ' same bar and have no gaps, p = i for every record and no search runs.
            If i < oDPSymbol.NumRec AndAlso oDPEx.Date(i) = oDPSym.Date(i) Then
                p = i
            Else
                If bMatchingPriodicities Then
                    p = Array.BinarySearch(oSymbolDates, 0, oSymbolDates.Length, oDPEx.Date(i))
                    ' A negative BinarySearch result is the bitwise complement of the insertion
                    ' point, so -p - 2 is the index of the last earlier date. With dates {10, 20,
                    ' 30}, a target of 25 returns -3, giving p = 1 (date 20), and a target of 35
                    ' gives p = 2. A target of 5 returns -1, giving p = -1, which falls to the
                    ' hold-previous branch.
                    If p < 0 Then p = (-p) - 2 'Does not match, so lookback
                Else
                    'Find overlapping record
                    p = CStrategyBlockUtils.ConvertRecord(oDPEx, oDPSym, i, True, False)
                End If
            End If

            ' p is checked against afData's length, not oDPSymbol.NumRec, so a field array shorter
            ' than the record count also falls back to holding the previous value.
            If p >= 0 AndAlso p < afData.Length Then
                afReturn(i) = afData(p)
            Else
                ' At i = 0 there is no previous value, so an unmatched first record keeps its 0
                ' from ReDim.
                If i > 0 Then
                    'Cannot find index (value requested out of bounds), so hold value of previous recrod
                    afReturn(i) = afReturn(i - 1)
                End If
            End If
        Next

        Return afReturn
    End Function

#End Region

    Friend Function GetSignalObj() As CSignalsBase
        ' Reads moSig directly rather than the per-thread stack. After _Terminate, moSig is
        ' Nothing, so this throws a NullReferenceException until _Initialize runs again.
        Return moSig.SignalObj()
    End Function

End Module
