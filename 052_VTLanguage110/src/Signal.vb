Imports ZenveLor
Imports Editor

''' <summary>
''' Holds per-thread script context as a stack, so a script run from inside another script gets its
''' own entry and the outer entry returns when the inner one is popped. Push and pop must happen in
''' pairs on the same thread.
''' </summary>
Public Class Signal
    '*************************
    '* Variable Declarations *
    '*************************

    Private Const _NAMESPACE As String = ""

    ''' <summary>
    ''' Lock wait in milliseconds: 10 * 1000 = 10000, i.e. ten seconds. ReaderWriterLock throws
    ''' ApplicationException when the wait runs out.
    ''' </summary>
    Private Const TIMEOUT = 10 * 1000

    Private Shared moDataLock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Keyed by ManagedThreadId. Keys are added on a thread's first push and never removed, so a
    ''' finished thread leaves an empty stack behind.
    ''' </summary>
    Private Shared mcolSignalData As New Generic.SortedList(Of Integer, Generic.Stack(Of TypeSignalData))

    ''' <summary>
    ''' The raw Short arrays come from the scripting engine. The Single arrays are built from them
    ''' on first access.
    ''' </summary>
    Private Structure TypeAdvisor
        Dim anLongAdvisor() As Short    ' VBA array of long advisor values
        Dim anShortAdvisor() As Short   ' VBA array of short advisor values

        Dim bConverted As Boolean       ' Convert to float arrays?
        Dim afLongAdvisor() As Single   ' Long advisor values as float array
        Dim afShortAdvisor() As Single  ' Short advisor values as float array
    End Structure

    ''' <summary>
    ''' Data structure for Script line segments
    ''' </summary>
    Private Structure TypeExitLevel
        Dim afStopLevel() As Single   ' Array of stop loss levels (zero origin)
        Dim afProfitLevel() As Single ' Array of profit target levels (zero origin)
    End Structure
    ''' <summary>
    ''' This is a structure, so PeekSignalData returns a copy. Changing a peeked copy never reaches
    ''' the stack, which is why every writer pops, edits, then pushes. Array fields are references,
    ''' so the copy and the stored entry share the same array contents.
    ''' </summary>
    Private Structure TypeSignalData
        Dim nType As enumVBAScriptType       ' Script or Signal?
        Dim oSignals As CSignalsBase         ' Signal object (signal scripts only - nullptr for studies)
        Dim nSignal As enuSignals            ' Signal type (signal scripts only)

        Dim nTradeEntryRec As Integer        ' First segment of series (zero origin)
        Dim nTradeExitRec As Integer         ' Last segment of series  (zero origin)
        Dim fTradeEntryValue As Single       ' Trade entry price (scripts only)

        Dim tAdvisor As TypeAdvisor          ' Signal advisor values (signal scripts only)
        Dim bExitSet As Boolean              ' Has the Exit been set yet (studies only)
        Dim nExitRecord As Integer           ' Record near which exit was set (studies only)
        Dim tExitLevel As TypeExitLevel      ' Exit structure (studies only)
    End Structure

    '*************************************
    '* Public Constant Data Declarations *
    '*************************************
    <CLSCompliant(False)> Public Const _CATEGORYSIGNALS As String = "Signals"

    '**********************************************************
    '* Area for Constants used as flow control for Exit Setting *
    '**********************************************************
    <COTLanguageFunctions(), CProperty("LongSignal", , _CATEGORYSIGNALS, , , , CProperty.enuLongsShorts.ShortOnly, , Enums.ExcludedUserType.SignalStudyOnly)> _
    Public Const LongSignal As enuSignals = enuSignals.enuSignalsLong

    ''' <summary>
    ''' Signal constants exposed to scripts. Assign them to Type to mark a record.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("ShortSignal", , _CATEGORYSIGNALS, , , , CProperty.enuLongsShorts.ShortOnly, , Enums.ExcludedUserType.SignalStudyOnly)> Public Const ShortSignal As enuSignals = enuSignals.enuSignalsShort
    <COTLanguageFunctions(), CProperty("ExitSignal", , _CATEGORYSIGNALS, , , , CProperty.enuLongsShorts.ShortOnly, , Enums.ExcludedUserType.SignalStudyOnly)> Public Const ExitSignal As enuSignals = enuSignals.enuSignalsExit


    '*****************************
    '* Procedure Implementations *
    '*****************************

    ''' <summary>
    ''' Public Sub to setup data structure parameters
    ''' </summary>
    ''' <param name="nType">Script or Signal</param>
    ''' <param name="oSignals">Signal object pointer for signals or nullptr for studies</param>
    ''' <param name="nSigType">Signal Type Object (Signal only)</param>
    ''' <param name="nTradeEntryRec">TradeEntry Record</param>
    ''' <param name="nTradeExitRec">Trade Exit Record</param>
    ''' <param name="fTradeEntryValue">Trade Entry Value</param>
    ''' <param name="anLongScore">Scripting Engine area Long Score</param>
    ''' <param name="anShortScore">Scripting Engine area Short Score</param>
    Friend Shared Sub PushSignalObject(ByVal nType As enumVBAScriptType, ByVal oSignals As CSignalsBase, ByVal nSigType As enuSignals, ByVal nTradeEntryRec As Integer, ByVal nTradeExitRec As Integer, ByVal fTradeEntryValue As Single, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        ' nExitRecord -1 marks "no exit set yet". Type's study branch sets it when the first exit
        ' arrives.
        Dim tSignalData As New TypeSignalData
        tSignalData.nType = nType
        tSignalData.oSignals = oSignals
        tSignalData.bExitSet = False
        tSignalData.tExitLevel = New TypeExitLevel
        tSignalData.nExitRecord = -1

        ' Default initialization for Exit setting
        If nType = enumVBAScriptType.enuStop Then
            ' ReDim takes an upper bound, so each array holds nTradeExitRec + 2 elements. For
            ' example, nTradeExitRec 99 gives indices 0..100. ExitLevel and ProfitLevel write at
            ' nRec + 1, so index 0 stays 0. For other script types these arrays stay Nothing.
            ReDim tSignalData.tExitLevel.afStopLevel(nTradeExitRec + 1)
            ReDim tSignalData.tExitLevel.afProfitLevel(nTradeExitRec + 1)
        End If

        tSignalData.tAdvisor = New TypeAdvisor
        ' Signal scripts keep Nothing here. ConvertAdvisor then fills -1 for every record.
        If (nType = enumVBAScriptType.enuBoolFunc) Or (nType = enumVBAScriptType.enuStop) Then
            tSignalData.tAdvisor.anLongAdvisor = anLongScore
            tSignalData.tAdvisor.anShortAdvisor = anShortScore
        End If

        tSignalData.nSignal = nSigType
        tSignalData.nTradeEntryRec = nTradeEntryRec
        tSignalData.nTradeExitRec = nTradeExitRec
        tSignalData.fTradeEntryValue = fTradeEntryValue

        ' Becomes the top entry for the calling thread until PopSignalObject is called on that
        ' same thread.
        PushSignalData(tSignalData)
    End Sub

    ''' <summary>
    '''  Push the TypeSignalData object for the current thread 
    ''' </summary>
    ''' <param name="tSignalData">Data to push</param>
    Private Shared Sub PushSignalData(ByVal tSignalData As TypeSignalData)
        ' Acquired before the Try, so a timed-out acquire throws without reaching a release of a
        ' lock it does not hold.
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            ' A thread's first push creates its stack.
            If Not mcolSignalData.ContainsKey(Threading.Thread.CurrentThread.ManagedThreadId) Then
                mcolSignalData.Add(Threading.Thread.CurrentThread.ManagedThreadId, New Stack(Of TypeSignalData))
            End If

            mcolSignalData.Item(Threading.Thread.CurrentThread.ManagedThreadId).Push(tSignalData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Remove the top entry from the TypeSignalData stack for the current thread
    ''' </summary>
    Friend Shared Sub PopSignalObject()
        PopSignalData()
    End Sub

    ''' <summary>
    ''' Removes the top entry from the TypeSignalData stack for the current thread
    ''' </summary>
    Private Shared Function PopSignalData() As TypeSignalData
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            ' Throws KeyNotFoundException if this thread never pushed, and
            ' InvalidOperationException if its stack is empty.
            Return mcolSignalData.Item(Threading.Thread.CurrentThread.ManagedThreadId).Pop
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Function

    ''' <summary>
    ''' Return the top value in the TypeSignalData stack for the current thread
    ''' </summary>
    Private Shared Function PeekSignalData() As TypeSignalData
        ' A reader lock is enough because Peek does not change the stack. Several threads may read
        ' at once.
        moDataLock.AcquireReaderLock(TIMEOUT)
        Try
            Return mcolSignalData.Item(Threading.Thread.CurrentThread.ManagedThreadId).Peek
        Finally
            moDataLock.ReleaseReaderLock()
        End Try
    End Function


    ''' <summary>
    ''' Exit Established
    ''' </summary>
    <CLSCompliant(False)> Public Shared ReadOnly Property _ExitSet() As Boolean
        Get
            Dim bExitSet As Boolean
            Dim sNativeInfo As String = String.Empty

            Try
                ' The When filter decides what is caught. Exceptions it rejects propagate to the
                ' caller. When one is caught, the property returns False.
                bExitSet = PeekSignalData.bExitSet
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try

            Return bExitSet
        End Get
    End Property

    ''' <summary>
    ''' Record number associated with the stop loss setting
    ''' </summary>
    <CLSCompliant(False)> Public Shared ReadOnly Property _StopExitRecord() As Integer
        Get
            Dim nExitRecord As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                ' When an exception is caught, 0 is returned, not the -1 that marks "unset".
                nExitRecord = PeekSignalData.nExitRecord
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try

            Return nExitRecord
        End Get
    End Property


    ''' <summary>
    ''' Retrieve the exact value at a particular record for the stop (exit) loss levels
    ''' </summary>
    ''' <param name="nRec">record to read</param>
    '''<exclude/>
    Public Shared ReadOnly Property _StopLevel(ByVal nRec As Integer) As Single
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()

                ' An out-of-range record returns 0, the same as a level never set, so callers
                ' cannot tell the two apart. Reads use nRec directly while ExitLevel writes at
                ' nRec + 1. A level set with ExitLevel(5) is read back through _StopLevel(6).
                If nRec >= 0 And nRec < tSignalData.tExitLevel.afStopLevel.Length Then

                    ' Return the record's value
                    Return tSignalData.tExitLevel.afStopLevel(nRec)
                End If

                ' Invalid record - return unassigned value
                Return 0

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                ' After a caught exception the Get falls through and returns the default Single,
                ' 0.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Retrieve the exact value at a particular record for the profit (exit) levels
    ''' </summary>
    ''' <param name="nRec">record to read</param>
    ''' <remarks>Topic:Optimization=N</remarks>
    ''' <category>Misc</category>
    ''' <signature>_ProfitLevel(RecNum%) as Single</signature>
    ''' <returns>Single</returns>
    <COTLanguageFunctions()> _
    Public Shared ReadOnly Property _ProfitLevel(ByVal nRec As Integer) As Single
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()

                ' Same rules as _StopLevel: 0 for an out-of-range record, and values written
                ' through ProfitLevel(n) appear at index n + 1.
                If nRec >= 0 And nRec < tSignalData.tExitLevel.afProfitLevel.Length Then

                    ' Return the record's value
                    Return tSignalData.tExitLevel.afProfitLevel(nRec)
                End If

                ' Invalid record - return unassigned value
                Return 0

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Retrieve the entire StopLevel array
    ''' </summary>
    ''' <remarks>Topic:Optimization=N</remarks>
    ''' <category>Data</category>
    ''' <signature>_StopLevels() As Single()</signature>
    ''' <returns>An array of values for StopLevels</returns>
    <CLSCompliant(False)> Public Shared ReadOnly Property _StopLevels() As Single()
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()
                ' Returns the stored array itself, so writes into it change this thread's stop
                ' levels. Nothing is returned for non-study scripts.
                Return tSignalData.tExitLevel.afStopLevel

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Retrieve the entire ProfitLevel array
    ''' </summary>
    ''' <remarks>Topic:Optimization=N</remarks>
    ''' <category>Data</category>
    ''' <signature>_ProfitLevels() As Single()</signature>
    ''' <returns>An array of values for ProfitLevels</returns>
    <CLSCompliant(False)> Public Shared ReadOnly Property _ProfitLevels() As Single()
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()
                ' Same as _StopLevels: the stored array, not a copy.
                Return tSignalData.tExitLevel.afProfitLevel

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Retrieve or set the current type of signal
    ''' </summary>
    ''' <param name="nRec">Record number of line segment (zero origin)</param>
    ''' <remarks>Must be assigned values greater than or equal to LongSignal </remarks>
    ''' <category>Basis</category>
    ''' <signature>Type As enuSignals </signature>
    ''' <returns>enuSignals</returns> 
    Public Shared Property [Type](ByVal nRec As Integer) As enuSignals
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            ' Return requested record's type
            Try
                tSignalData = PeekSignalData()

                ' Only signal scripts report a type. Studies and strategies get 0.
                If tSignalData.nType = enumVBAScriptType.enuSystem Then
                    Return tSignalData.nSignal
                End If

                ' Invalid record - return unassigned value
                Return 0

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nSignalType As enuSignals)
            ' Assign record's type
            Dim tSignalData As TypeSignalData = PeekSignalData()

            If tSignalData.nType = enumVBAScriptType.enuSystem Then  ' signal script
                ' Signals outside the trade's entry..exit record range are dropped without error.
                ' This setter has no exception handling, so failures propagate to the script.
                If (tSignalData.oSignals IsNot Nothing) AndAlso (nRec >= tSignalData.nTradeEntryRec) AndAlso (nRec <= tSignalData.nTradeExitRec) Then
                    tSignalData.oSignals.AddSignal(nSignalType, nRec)
                End If

            ElseIf tSignalData.nType = enumVBAScriptType.enuStop Then  ' Study Script (not a signal) 
                ' Assign stops...exit signal

                If (nSignalType = enuSignals.enuSignalsExit) AndAlso ((Not tSignalData.bExitSet) And (nRec >= EntryRecord)) Then ' Setting the first exit signal only
                    ' The entry must be popped and pushed back, because changing the peeked copy
                    ' would be lost. Only the first Exit at or after EntryRecord is recorded.
                    ' Later ones are ignored because bExitSet is already True.
                    tSignalData = PopSignalData()  ' Pop the data from the top of the stack and add the exit signal flags/record
                    Try
                        tSignalData.bExitSet = True
                        tSignalData.nExitRecord = nRec ' Note that the record exit could equal the bar position so if bar changes look for the record results
                        If (nRec >= tSignalData.nTradeEntryRec) And (nRec <= tSignalData.nTradeExitRec) Then
                            tSignalData.nTradeExitRec = nRec
                        End If
                    Finally
                        ' The push sits in Finally, so the thread's stack depth is restored even
                        ' if an assignment above throws.
                        PushSignalData(tSignalData)
                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set the exit level for stops at this trade
    ''' </summary>
    ''' <param name="nRec">Record number of line segment (zero origin)</param>
    ''' <value>Set the exit level</value>
    ''' <exclude/>
    Public Shared WriteOnly Property ExitLevel(ByVal nRec As Integer) As Single
        Set(ByVal fExitLevel As Single)
            Dim sNativeInfo As String = String.Empty

            ' Pop the TypeSignalData object for the current thread
            Try
                ' Pop, edit, push: the same pattern used for every write to the current entry.
                Dim tSignalData As TypeSignalData = PopSignalData()

                ' Set exit level at current record
                Try
                    ' Requires nRec + 1 < Length, which accepts nRec 0..nTradeExitRec. For
                    ' example, 0..99 when nTradeExitRec is 99. Non-study scripts have Nothing
                    ' here, and the write is skipped.
                    If (tSignalData.tExitLevel.afStopLevel IsNot Nothing) AndAlso ((nRec >= 0) And (nRec + 1 < tSignalData.tExitLevel.afStopLevel.Length)) Then
                        tSignalData.tExitLevel.afStopLevel(nRec + 1) = fExitLevel
                    End If

                Finally
                    ' Push the TypeSignalData object for the current thread
                    PushSignalData(tSignalData)
                End Try

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Set the profit level at this trade
    ''' </summary>
    ''' <param name="nRec">Record number of line segment (zero origin)</param>
    ''' <value>Set the profit level</value>
    ''' <exclude/>
    Public Shared WriteOnly Property ProfitLevel(ByVal nRec As Integer) As Single
        Set(ByVal fProfitLevel As Single)
            Dim sNativeInfo As String = String.Empty

            ' Pop the TypeSignalData object for the current thread
            Try
                Dim tSignalData As TypeSignalData = PopSignalData()

                ' Set profit level at current record
                Try
                    ' Same bounds as ExitLevel. An out-of-range nRec is ignored without error.
                    If (tSignalData.tExitLevel.afProfitLevel IsNot Nothing) AndAlso ((nRec >= 0) And (nRec + 1 < tSignalData.tExitLevel.afProfitLevel.Length)) Then
                        tSignalData.tExitLevel.afProfitLevel(nRec + 1) = fProfitLevel
                    End If

                Finally
                    ' Push the TypeSignalData object for the current thread
                    PushSignalData(tSignalData)
                End Try

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Obtain information about the most recent trade
    ''' </summary>
    ''' <remarks>Obtain the record number at which the most recent trade was entered.Record numbers begin with 0 at the start of the data</remarks>
    ''' <category>Trades</category>
    ''' <signature>EntryRecord as Integer</signature>
    ''' <returns>integer</returns>
    <COTLanguageFunctions()> _
    Public Shared ReadOnly Property EntryRecord() As Integer
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()
                ' Returns 0 if an exception is caught.
                Return tSignalData.nTradeEntryRec

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The most recent trade exit record
    ''' </summary>
    ''' <remarks>Obtain the record number at which the most recent trade was exited.Record numbers begin with 0 at the start of the data</remarks>
    ''' <category>Trades</category>
    ''' <signature>ExitRecord as Integer</signature>
    ''' <returns>integer</returns>
    <COTLanguageFunctions()> _
    Public Shared ReadOnly Property ExitRecord() As Integer
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()
                ' Type's study branch can rewrite this value when an exit is set.
                Return tSignalData.nTradeExitRec

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The most recent trade entry price
    ''' </summary>
    ''' <remarks>Obtain the price at which the most recent trade was entered. Trade price is basically the entry price</remarks>
    ''' <category>Trades</category>
    ''' <signature>EntryPrice As Single</signature>
    ''' <returns>single</returns>
    <COTLanguageFunctions()> _
    Public Shared ReadOnly Property EntryPrice() As Single
        Get
            Dim tSignalData As TypeSignalData
            Dim sNativeInfo As String = String.Empty

            Try
                tSignalData = PeekSignalData()
                Return tSignalData.fTradeEntryValue

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Retrieve an array of long advisor values
    ''' </summary>
    ''' <returns>Float array of the long confidence values between -10.0 (a strong short advisor) And +10.0 (a strong long advisor)</returns>
    Friend Shared Function _LongAdvisor() As Single()
        Dim tSignalData As TypeSignalData

        ' This function has no exception handling, so a missing stack entry throws to the caller.
        tSignalData = PeekSignalData()

        ' Do we have to convert from VBA short advisor array?
        If tSignalData.tAdvisor.bConverted = False Then
            ' Yes.  Convert short arrays to single (floating point) arrays.  We only want to do this once.
            tSignalData = PopSignalData()
            Try
                ' Both arrays are converted together, so a later _ShortAdvisor call finds
                ' bConverted set and skips this.
                ConvertAdvisor(True, tSignalData.tAdvisor)
                ConvertAdvisor(False, tSignalData.tAdvisor)
            Finally
                ' Pushing the converted copy back stores the result. Later calls then return the
                ' same arrays without converting again.
                PushSignalData(tSignalData)
            End Try
        End If

        ' Return the array of normalized long advisor values
        Return tSignalData.tAdvisor.afLongAdvisor
    End Function

    ''' <summary>
    ''' Retrieve an array of short advisor values
    ''' </summary>
    ''' <returns>Float array of the short confidence levels between -10.0 (a strong long advisor) And +10.0 (a strong short advisor).</returns>
    Friend Shared Function _ShortAdvisor() As Single()
        Dim tSignalData As TypeSignalData

        ' Mirrors _LongAdvisor. Whichever runs first converts both arrays.
        tSignalData = PeekSignalData()

        ' Do we have to convert from VBA short advisor array?
        If tSignalData.tAdvisor.bConverted = False Then
            ' Yes.  Convert short arrays to single (floating point) arrays.  We only want to do this once.
            tSignalData = PopSignalData()
            Try
                ConvertAdvisor(True, tSignalData.tAdvisor)
                ConvertAdvisor(False, tSignalData.tAdvisor)
            Finally
                PushSignalData(tSignalData)
            End Try
        End If

        ' Return the array of normalized short advisor values
        Return tSignalData.tAdvisor.afShortAdvisor
    End Function

    ''' <summary>
    ''' Convert an advisor array from VBA short to single (floating point)
    ''' </summary>
    ''' <param name="bLong">Indicates whether to convert long or short advisors</param>
    ''' <param name="tAdvisor">Advisor array</param>
    ''' <remarks>Used to convert VBA advisor arrays</remarks>
    Private Shared Sub ConvertAdvisor(ByVal bLong As Boolean, ByRef tAdvisor As TypeAdvisor)
        Dim nRec As Integer  ' Current record

        ' Convert from signed short to single (floating point)

        If CBool(IIf(bLong, tAdvisor.anLongAdvisor Is Nothing, tAdvisor.anShortAdvisor Is Nothing)) = True Then
            If bLong Then
                ' Length follows the symbol's record count. With NumRec 0, ReDim(-1) gives an
                ' empty array.
                ReDim tAdvisor.afLongAdvisor(_modMain.SymbolData.NumRec - 1)
                For nRec = 0 To tAdvisor.afLongAdvisor.Length - 1
                    tAdvisor.afLongAdvisor(nRec) = -1
                Next
            Else
                ReDim tAdvisor.afShortAdvisor(_modMain.SymbolData.NumRec - 1)
                For nRec = 0 To tAdvisor.afShortAdvisor.Length - 1
                    tAdvisor.afShortAdvisor(nRec) = -1
                Next
            End If
        ElseIf bLong Then  ' Converting long advisor array
            ReDim tAdvisor.afLongAdvisor(tAdvisor.anLongAdvisor.Length - 1)
            For nRec = 0 To tAdvisor.afLongAdvisor.Length - 1
                ' Copied without scaling, so a Short 7 becomes 7.0. Every Short value fits in a
                ' Single exactly.
                tAdvisor.afLongAdvisor(nRec) = tAdvisor.anLongAdvisor(nRec)
            Next
        Else  ' Converting short advisor array
            ReDim tAdvisor.afShortAdvisor(tAdvisor.anShortAdvisor.Length - 1)
            For nRec = 0 To tAdvisor.afShortAdvisor.Length - 1
                tAdvisor.afShortAdvisor(nRec) = tAdvisor.anShortAdvisor(nRec)
            Next
        End If

        ' Set after either branch. A single call marks the pair converted, so callers convert both
        ' sides before relying on it.
        tAdvisor.bConverted = True
    End Sub

    ''' <summary>
    ''' Instance method, but it reads the calling thread's stack, so the result depends on the
    ''' thread, not the instance. Returns Nothing for studies.
    ''' </summary>
    Friend Function SignalObj() As CSignalsBase
        Dim tSignalData As TypeSignalData

        ' Read SignalObj record's pointer from the TypeSignalData stack
        tSignalData = PeekSignalData()
        Return tSignalData.oSignals
    End Function

End Class
