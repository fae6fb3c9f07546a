' Records trading signals in parallel arrays, in the order they arrive, and turns them into entry
' and exit trades. Each AddSignal and AddSignalToPlot overload goes through AddSignal_Private,
' which filters by AcceptableSignals, grows the arrays and stores the signal, record number, plot
' value, execution value, zone and positions at index mnNumSignals. The Arr* properties first trim
' capacity to the count and then hand out the internal arrays themselves. GetNextTrade walks the
' stored signals using cursors the caller keeps, so repeated calls step through the trades in
' order. Most public members log exceptions that pass the native-exception filter and do not
' rethrow them.
Option Strict Off
Option Explicit On

Imports ZenveLor

<ComClass("ED0F0890-0B9F-4E42-BA21-B795F3021A4F", "0595A7EA-9967-4ECB-81BA-0169F96C697C")> Public Class CSignals
	Inherits CSignalsExBase 'cannot just use CSignalsBase because of last signal interface

    ''' <summary>
    ''' Count of stored signals; indices 0 to mnNumSignals-1 of each array below hold the stored
    ''' data.
    ''' </summary>
    Private mnNumSignals As Integer
    ''' <summary>
    ''' Capacity of the parallel arrays. AddSignal_Private grows it ahead of the count and
    ''' FixArraySize trims it back to the count.
    ''' </summary>
    Private mnNumAlloc As Integer
	''' <summary>
	''' Stored signal for each index. It is masked unless it reverses direction or is an exit (see
	''' AddSignal_Private).
	''' </summary>
	Private manSignals() As enuSignals
	Private manRecordNumbers() As Integer
    Private manZone() As enuPCDChartZone
    Private mafPlotAtValues() As Single
    ''' <summary>
    ''' Holds the value passed to the fValue overloads; GetNextTrade returns it as fEntryValue for
    ''' an entry signal.
    ''' </summary>
    Private mafExecutionValues() As Single
    ''' <summary>
    ''' Positions array for each signal, kept as the reference passed in; Nothing for the overloads
    ''' that take no positions.
    ''' </summary>
    Private maoPositions()() As CPositionInfo
    ''' <summary>
    ''' Defaults to both directions, so no signal is filtered until the property is set.
    ''' </summary>
    Private mnAcceptableSignals As enumAcceptableSignals = enumAcceptableSignals.enuBoth

    ''' <summary>
    ''' Adds a signal with no positions, zero plot and execution values and no zone; enuSignalsNone
    ''' is dropped here, unlike in the other AddSignal overloads.
    ''' </summary>
    Public Overrides Sub AddSignal(ByVal nSignal As enuSignals, ByVal nRecordNumber As Integer)
        Dim sExtInfo As String = String.Empty
        Try
            If (nSignal = enuSignals.enuSignalsNone) Then Exit Sub

            AddSignal_Private(nSignal, nRecordNumber, 0.0!, 0.0!, enuPCDChartZone.enuChartZoneNone, Nothing)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            ' Exceptions that pass FilterNativeException are logged with sExtInfo appended and are
            ' not rethrown, so the caller is not told when an add fails.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try
    End Sub

    Public Overrides Sub AddSignal(ByVal nSignal As enuSignals, ByVal nRecordNumber As Integer, ByVal aoPositions() As CPositionInfo)
        Dim sExtInfo As String = String.Empty
        Try
            AddSignal_Private(nSignal, nRecordNumber, 0.0!, 0.0!, enuPCDChartZone.enuChartZoneNone, aoPositions)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' fValue becomes the execution value, which GetNextTrade later reports as the entry value for
    ''' this signal.
    ''' </summary>
    Public Overrides Sub AddSignal(ByVal nSignal As enuSignals, ByVal fValue As Single, ByVal nRecordNumber As Integer)
        Dim sExtInfo As String = String.Empty
        Try
            AddSignal_Private(nSignal, nRecordNumber, 0.0!, fValue, enuPCDChartZone.enuChartZoneNone, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try

    End Sub

    Public Overrides Sub AddSignal(ByVal nSignal As enuSignals, ByVal fValue As Single, ByVal nRecordNumber As Integer, ByVal aoPositions() As CPositionInfo)
        Dim sExtInfo As String = String.Empty
        Try
            AddSignal_Private(nSignal, nRecordNumber, 0.0!, fValue, enuPCDChartZone.enuChartZoneNone, aoPositions)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try

    End Sub

    Public Overrides Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal nRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone)
        Dim sExtInfo As String = String.Empty
        Try
            ' enuSignalsSRLevel is skipped here but not by the AddSignal overloads. Signals added
            ' through this overload get an execution value of 0.
            If (nSignal = enuSignals.enuSignalsNone Or nSignal = enuSignals.enuSignalsSRLevel) Then Exit Sub
            AddSignal_Private(nSignal, nRec, fPlotAtValue, 0.0!, nZone, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try
    End Sub

    Public Overloads Overrides ReadOnly Property LastSignal() As enuSignals
        Get
            Dim sExtInfo As String = String.Empty
            Try
                ' When no signals are stored, this reports enuSignalsNone.
                If (mnNumSignals = 0) Then
                    LastSignal = enuSignals.enuSignalsNone
                Else
                    ' Returns the stored value, which may carry bits outside SIG_SIG_MASK if it
                    ' was stored as a reversal or an exit.
                    LastSignal = manSignals(mnNumSignals - 1)
                End If
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Sub Reset()
        Dim sExtInfo As String = String.Empty
        Try
            mnNumSignals = 0
            ' Leaves one-element arrays with capacity 1. The first add fits, and the second grows
            ' capacity to 2*1+10 = 12.
            mnNumAlloc = 1
            ReDim manSignals(0)
            ReDim manRecordNumbers(0)
            ReDim manZone(0)
            ReDim mafPlotAtValues(0)
            ReDim mafExecutionValues(0)
            ReDim maoPositions(0)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property NumberOfSignals() As Integer
        Get
            Dim sExtInfo As String = String.Empty
            Try
                NumberOfSignals = mnNumSignals
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
    End Property


    Public Overrides Function GetNextTrade(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, _
     ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean

        Dim sExtInfo As String = String.Empty
        Try
            ' Runs the same search as the positions overload and discards the positions; after a
            ' logged exception it returns False.
            GetNextTrade = GetNextTradeInternal(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try

    End Function

    ''' <summary>The trade search of IOTSignals: GetNextTrade without positions.</summary>
    Public Overrides Function GetNextTradeEx(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, _
     ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
        ' Has no exception filter, so errors reach the caller instead of being logged.
        Return GetNextTradeInternal(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong, Nothing)
    End Function

    Public Overrides Function GetNextTrade(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, _
     ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean, ByRef aoPositions() As CPositionInfo) As Boolean

        Dim sExtInfo As String = String.Empty
        Try
            ' aoPositions receives the stored array reference for the entry signal, or Nothing if
            ' that signal was added without positions.
            GetNextTrade = GetNextTradeInternal(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong, aoPositions)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try

    End Function

    Public Overrides ReadOnly Property ArrRecordNumbers() As Integer()
        Get
            Dim sExtInfo As String = String.Empty
            Try
                ' Trims every array to exactly NumberOfSignals elements before handing it out;
                ' with zero signals the result is an empty array.
                FixArraySize()
                ' Returns the internal array itself, so caller edits change the stored data until
                ' the next AddSignal reallocates. Because capacity now equals the count, that next
                ' add always reallocates.
                ArrRecordNumbers = manRecordNumbers
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property ArrSignals() As enuSignals()
        Get
            Dim sExtInfo As String = String.Empty
            Try
                ' Uses the same trimming and shared reference as ArrRecordNumbers.
                FixArraySize()
                ArrSignals = manSignals
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property ArrZone() As enuPCDChartZone()
        Get
            Dim sExtInfo As String = String.Empty
            Try
                FixArraySize()
                ArrZone = manZone
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property ArrPlotAtValues() As Single()
        Get
            Dim sExtInfo As String = String.Empty
            Try
                FixArraySize()
                ArrPlotAtValues = mafPlotAtValues
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property AcceptableSignals() As enumAcceptableSignals
        Get
            Dim sExtInfo As String = String.Empty
            Try
                AcceptableSignals = mnAcceptableSignals

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
            End Try
        End Get
        Set(ByVal nAcceptableSignals As enumAcceptableSignals)
            ' The new setting applies only to signals added later; signals already stored are
            ' kept.
            mnAcceptableSignals = nAcceptableSignals
        End Set
    End Property

	''' <summary>
	''' Replaces the zone array with a copy of anZones and reallocates only when the lengths differ.
	''' The signal count, capacity and other arrays are not changed.
	''' </summary>
	Public Sub SetPCDChartZone(ByVal anZones() As enuPCDChartZone)
		Dim sExtInfo As String = String.Empty
		Try
			If manZone Is Nothing Then
				ReDim manZone(anZones.Length - 1)
			ElseIf manZone.Length <> anZones.Length Then
				ReDim manZone(anZones.Length - 1)
			End If
			Array.Copy(anZones, manZone, anZones.Length)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
		End Try
	End Sub

    Private Sub AddSignal_Private(ByVal nSignal As enuSignals, ByVal nRecordNumber As Integer, ByVal fPlotAtValue As Single, ByVal fExecutionValue As Single, ByVal nZone As enuPCDChartZone, _
           ByVal aoPositions() As CPositionInfo)
        Dim nCurrentSignal As enuSignals
        Dim nActualSignal As enuSignals

        ' The check compares the full value, so only an exact enuSignalsShort or enuSignalsLong of
        ' the rejected direction is dropped. Exits always pass.
        If mnAcceptableSignals = enumAcceptableSignals.enuLongs AndAlso nSignal = enuSignals.enuSignalsShort Then
            Exit Sub
        End If
        If mnAcceptableSignals = enumAcceptableSignals.enuShorts AndAlso nSignal = enuSignals.enuSignalsLong Then
            Exit Sub
        End If

        ' Grows capacity to 2n+10 when the next slot is past the end, for example 12, then 34,
        ' then 78. ReDim Preserve keeps the existing entries.
        If (mnNumSignals + 1 > mnNumAlloc) Then
            'time to resize the arrays
            mnNumAlloc = 2 * mnNumAlloc + 10
            ReDim Preserve manSignals(mnNumAlloc - 1)
            ReDim Preserve manRecordNumbers(mnNumAlloc - 1)
            ReDim Preserve manZone(mnNumAlloc - 1)
            ReDim Preserve mafPlotAtValues(mnNumAlloc - 1)
            ReDim Preserve mafExecutionValues(mnNumAlloc - 1)
            ReDim Preserve maoPositions(mnNumAlloc - 1)

        End If

        ' The new signal and the previous one are compared only on their SIG_SIG_MASK bits.
        nActualSignal = nSignal And SIG_SIG_MASK
        ' LastSignal is read before the count is incremented, so it gives the previously stored
        ' signal.
        nCurrentSignal = LastSignal And SIG_SIG_MASK

        ' A long/short flip or an exit keeps the full value passed in, while a repeat of the same
        ' direction or any other signal is stored masked. For example, after Long a new Long is
        ' stored masked, and after Long a new Short is stored as given.
        If (nCurrentSignal = enuSignals.enuSignalsShort And nActualSignal = enuSignals.enuSignalsLong) Or (nCurrentSignal = enuSignals.enuSignalsLong And nActualSignal = enuSignals.enuSignalsShort) _
           Or nSignal = enuSignals.enuSignalsExit Then
            manSignals(mnNumSignals) = nSignal
        Else
            manSignals(mnNumSignals) = nActualSignal
        End If

        manRecordNumbers(mnNumSignals) = nRecordNumber
        mafPlotAtValues(mnNumSignals) = fPlotAtValue
        mafExecutionValues(mnNumSignals) = fExecutionValue
        manZone(mnNumSignals) = nZone
        maoPositions(mnNumSignals) = aoPositions

        ' The count is incremented last, so an exception above leaves it unchanged.
        mnNumSignals = mnNumSignals + 1
    End Sub

    ''' <summary>
    ''' Trims capacity to exactly the count and does nothing when they are already equal; each Arr*
    ''' getter calls it.
    ''' </summary>
    Private Sub FixArraySize()
        If mnNumSignals <> mnNumAlloc Then
            mnNumAlloc = mnNumSignals

            ReDim Preserve manSignals(mnNumAlloc - 1)
            ReDim Preserve manRecordNumbers(mnNumAlloc - 1)
            ReDim Preserve manZone(mnNumAlloc - 1)
            ReDim Preserve mafPlotAtValues(mnNumAlloc - 1)
            ReDim Preserve mafExecutionValues(mnNumAlloc - 1)

            ReDim Preserve maoPositions(mnNumAlloc - 1)
        End If
    End Sub

    ''' <summary>
    ''' nNextEntryRec and nLastExitRec are cursors that the caller passes back on each call. The
    ''' search takes the first Long or Short at or after nNextEntryRec, then the first exit later in
    ''' the list whose record is beyond nLastExitRec. Each call scans again from index 0.
    ''' </summary>
    Private Function GetNextTradeInternal(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, _
    ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean, ByRef aoPositions() As CPositionInfo) As Boolean

        Dim n As Integer

        'Function moves through records, returning the next trade it finds which occurs at or after the next entry record
        'If it finds a trade, return True. Otherwise return False.

        For n = 0 To mnNumSignals - 1
            'ignore too early signals and exit signals
            If manRecordNumbers(n) >= nNextEntryRec AndAlso (manSignals(n) = enuSignals.enuSignalsLong Or manSignals(n) = enuSignals.enuSignalsShort) Then
                ' Entries are matched by exact stored value, so a signal kept with extra bits as a
                ' reversal is not treated as an entry here.
                bLong = manSignals(n) = enuSignals.enuSignalsLong
                nEntryRec = manRecordNumbers(n)
                ' Moving past the entry record makes the next call find a later entry. Example:
                ' with Long@5, Exit@9, Short@12, Exit@15 and both cursors at 0, the first call
                ' gives entry 5 and exit 9 and leaves the cursors at 6 and 9. The second call
                ' gives entry 12 and exit 15, and a third returns False.
                nNextEntryRec = nEntryRec + 1
                fEntryValue = mafExecutionValues(n)
                aoPositions = maoPositions(n)
                For m As Integer = n + 1 To mnNumSignals - 1
                    'look for next exit signal after the last one found
                    If manRecordNumbers(m) > nLastExitRec And manSignals(m) = enuSignals.enuSignalsExit Then
                        ' The exit may share the entry's record; all that matters is that it comes
                        ' later in the list and is beyond nLastExitRec.
                        nExitRec = manRecordNumbers(m)
                        nLastExitRec = nExitRec
                        GetNextTradeInternal = True
                        Exit Function
                    End If
                Next m

                'loop ended, so must be that no exit signal was found after the last one considered
                If nEntryRec = manRecordNumbers(mnNumSignals - 1) Then
                    nExitRec = nEntryRec
                Else
                    nExitRec = nEntryRec + 1
                End If
                GetNextTradeInternal = False
                Exit Function
            End If
        Next
        ' No entry was found at or after nNextEntryRec, so the outputs are left as they were
        ' passed in.
        GetNextTradeInternal = False
    End Function

End Class
