' Stores the per-timeframe signal results of one voting system for one symbol and hands them out
' by timeframe. Timeframe entries (TypeSignals) are kept in mcolSignals, keyed by the string Key
' of a CPeriod built from a periodicity and a compression. Most methods rebuild that key, look the
' entry up, and then either copy its data into ByRef arguments or forward the call to it. Track
' queries instead walk every entry whose timeframe is at or above the requested one and number
' their tracks as one continuous sequence. Most members wrap their body in a Try whose exception
' filter lets modOTError.FilterNativeException decide whether an error is caught and logged.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.CVotingSolver.OptimizationParams
Imports VelnoMex
Imports ZenveLor.CVotingSignalsBase

Partial Public Class CVotingSignals
    Inherits CVotingSignalsBase
    Implements IComparable

    ''' <summary>
    ''' Each of the three values is a single bit (8 is bit 3, 16384 is bit 14, 32768 is bit 15), so
    ''' they can be combined in, or tested against, one signal flag word without overlapping.
    ''' </summary>
    Const SIG_NONETRIGGERED As Integer = 8
    Const SIG_TRADING_LONG As Integer = 1024 * 16
    Const SIG_TRADING_SHORT As Integer = 1024 * 32

    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType      'symbol type
    Private mbVotePassed As Boolean
    Private msUniqueId As String                    'sVotingSystem used to initialize the system
    Private mbHasTracks As Boolean
    Private mbHasVote As Boolean
    Private mbHasFilters As Boolean

    ''' <summary>
    ''' Holds CVotingSignalsBase objects as an array; its size and contents are managed outside the
    ''' members in this file.
    ''' </summary>
    Private maoTree() As CVotingSignalsBase 'a list of opened SystemTrackingObjects (sharedready timeframe object)
    ''' <summary>
    ''' Keys are CPeriod.Key strings and values are TypeSignals entries. GetByIndex walks them in
    ''' sorted key order, and that order sets how TrackSignals numbers tracks across several
    ''' timeframes.
    ''' </summary>
    Private mcolSignals As SortedList 'contains all the timeframes
    ''' <summary>
    ''' A second keyed collection of CVotingSignalsBase objects, indexed by string.
    ''' </summary>
    Private mcolAlignSignals As SortedDictionary(Of String, CVotingSignalsBase)

    Private mdLastBackTestDate As DateTime        'last backtest date
    Private moDPLastBackTest As CNSDPBase        'DP time frame with the last backtest end date

    ''' <summary>
    ''' Plain backing-field accessor. An exception is caught only when FilterNativeException returns
    ''' True; it is then logged and swallowed, so the getter would return Nothing. Country, Exchange
    ''' and SymbolType follow the same pattern.
    ''' </summary>
    Public Overrides Property Symbol() As String
        Get
            Dim sNativeException As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
        Set(sSymbol As String)
            Dim sNativeException As String = String.Empty
            Try
                msSymbol = sSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Set
    End Property

    Public Overrides Property Country() As String
        Get
            Dim sNativeException As String = String.Empty
            Try
                Country = msCountry
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
        Set(sCountry As String)
            Dim sNativeException As String = String.Empty
            Try
                msCountry = sCountry
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Set
    End Property

    Public Overrides Property Exchange() As String
        Get
            Dim sNativeException As String = String.Empty
            Try
                Exchange = msExchange
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
        Set(sExchange As String)
            Dim sNativeException As String = String.Empty
            Try
                msExchange = sExchange
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Set
    End Property

    Public Overrides Property SymbolType() As enuSymbolType
        Get
            Dim sNativeException As String = String.Empty
            Try
                SymbolType = mnSymbolType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
        Set(nSymbolType As enuSymbolType)
            Dim sNativeException As String = String.Empty
            Try
                mnSymbolType = nSymbolType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reports the backtest (BT) and forward-test (FT) windows stored in the timeframe's tStats.
    ''' Callers must check for -1, which marks a timeframe with no entry.
    ''' </summary>
    Public Sub GetOptimizationIntervals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef nBegBT As Integer, ByRef nLenBT As Integer, ByRef nBegFT As Integer, ByRef nLenFT As Integer)
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            ' The CPeriod exists only to produce the lookup key. Every timeframe lookup in this
            ' class builds its key the same way, so all of them must agree on periodicity and
            ' compression.
            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                nBegBT = oTimeFrame.tStats.BTBegin
                nLenBT = oTimeFrame.tStats.BTLength
                nBegFT = oTimeFrame.tStats.FTBegin
                nLenFT = oTimeFrame.tStats.FTLength
            Else
                ' All four outputs get -1 together, so a caller can test any one of them. If an
                ' exception is caught before this point, the ByRef arguments keep whatever values
                ' the caller passed in.
                nBegBT = -1
                nLenBT = -1
                nBegFT = -1
                nLenFT = -1
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Tick count of one timeframe. When no entry exists for the key, the getter returns 0 (the
    ''' Integer default) and the setter does nothing.
    ''' </summary>
    Public Overrides Property TickCount(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Get
            Dim sNativeException As String = String.Empty
            Try
                Dim oPeriod As CPeriod
                Dim oTimeFrame As TypeSignals
                Dim sKey As String

                oPeriod = New CPeriod(nPeriodicity, nCompression)

                sKey = oPeriod.Key
                If mcolSignals.ContainsKey(sKey) Then
                    oTimeFrame = mcolSignals(sKey)
                    TickCount = oTimeFrame.nTickCount
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
        Set(nTickCount As Integer)
            ' Unlike the getter, the setter has no Try block, so any exception from the key lookup
            ' reaches the caller directly.
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                oTimeFrame.nTickCount = nTickCount
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts tracks across every stored timeframe at or above the requested one. This total is the
    ''' valid index range for TrackSignals and TrackSignalsRange when they are called with the same
    ''' periodicity and compression.
    ''' </summary>
    Public Overrides Function NumTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim sNativeException As String = String.Empty
        Dim i As Integer
        Dim nNumTracks As Short '# of tracks available
        Try
            Dim oTimeFrame As CVotingSignals.TypeSignals

            For i = 0 To mcolSignals.Count - 1
                oTimeFrame = mcolSignals.GetByIndex(i)
                ' A timeframe qualifies when its periodicity is greater, or when the periodicity
                ' is equal and the compression is at least the requested one. For example, asking
                ' for a given periodicity with compression 5 includes that periodicity at 5 and at
                ' 15, and every higher periodicity at any compression, but not that periodicity at
                ' 1.
                If (oTimeFrame.nPeriodicity > nPeriodicity) Or ((oTimeFrame.nPeriodicity = nPeriodicity) And (oTimeFrame.nCompression >= nCompression)) Then
                    nNumTracks = nNumTracks + oTimeFrame.nNumTracks
                End If
            Next i
            ' Returns 0 when no timeframe qualifies. The running sum is held in a Short.
            NumTracks = nNumTracks
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps a flat track index onto one track inside one qualifying timeframe and copies that
    ''' track's name, flags, timeframe and signal/record arrays into the ByRef arguments. The
    ''' function returns the track's signal count. If nIndex is at or beyond NumTracks, no branch
    ''' matches, the outputs stay untouched and the result is 0.
    ''' </summary>
    Public Overrides Function TrackSignals( _
        ByVal nPeriodicity As enuPeriodicity, _
        ByVal nCompression As Short, _
        ByVal nIndex As Integer, _
        ByRef sSystemName As String, _
        ByRef bPassed As Boolean, _
        ByRef bForced As Boolean, _
        ByRef nSystemPeriodicity As enuPeriodicity, _
        ByRef nSystemCompression As Short, _
        ByRef anSig() As Integer, _
        ByRef anRec() As Integer, _
        ByRef lColor As Integer) As Integer
        Dim sNativeException As String = String.Empty
        Try
            Dim oTimeFrame As TypeSignals
            Dim i As Integer

            For i = 0 To mcolSignals.Count - 1
                oTimeFrame = mcolSignals.GetByIndex(i)
                If (oTimeFrame.nPeriodicity > nPeriodicity) Or ((oTimeFrame.nPeriodicity = nPeriodicity) And (oTimeFrame.nCompression >= nCompression)) Then
                    ' The index falls inside this timeframe when it is below the timeframe's track
                    ' count; otherwise that count is subtracted and the search moves on. Example:
                    ' two qualifying timeframes with 3 and 2 tracks and nIndex 4. The first gives
                    ' 4 - 3 = 1, which is not negative, so nIndex becomes 1; in the second, 1 - 2
                    ' < 0, so track 1 of that timeframe is returned.
                    If (nIndex - oTimeFrame.nNumTracks) < 0 Then
                        With oTimeFrame.atTracks(nIndex)
                            sSystemName = .sSystem
                            bPassed = .bPassed
                            bForced = .bForced
                            nSystemPeriodicity = .nPeriodicity
                            nSystemCompression = .nCompression
                            ' The track's anSig and anRec arrays are assigned directly to the
                            ' ByRef parameters; no element-by-element copy is made here.
                            anSig = .anSig
                            anRec = .anRec
                            TrackSignals = .nNumSignals
                        End With
                        Exit For
                    Else
                        nIndex = nIndex - oTimeFrame.nNumTracks
                    End If
                End If
            Next i
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same flat-index walk as TrackSignals, but returns only a window of nNumRec signals
    ''' starting at record nStartRec. The window is obtained from the track's own GetSignalsRange.
    ''' Record arrays are not returned here.
    ''' </summary>
    Public Overrides Function TrackSignalsRange( _
        ByVal nPeriodicity As enuPeriodicity, _
        ByVal nCompression As Short, _
        ByVal nIndex As Integer, _
        ByVal nStartRec As Integer, _
        ByVal nNumRec As Integer, _
        ByRef sSystemName As String, _
        ByRef bPassed As Boolean, _
        ByRef bForced As Boolean, _
        ByRef nSystemPeriodicity As enuPeriodicity, _
        ByRef nSystemCompression As Short, _
        ByRef anSig() As Integer, _
        ByRef lColor As Integer) As Integer
        Dim sNativeException As String = String.Empty
        Try
            Dim oTimeFrame As TypeSignals
            Dim i As Integer

            For i = 0 To mcolSignals.Count - 1
                oTimeFrame = mcolSignals.GetByIndex(i)
                If (oTimeFrame.nPeriodicity > nPeriodicity) Or ((oTimeFrame.nPeriodicity = nPeriodicity) And (oTimeFrame.nCompression >= nCompression)) Then
                    If (nIndex - oTimeFrame.nNumTracks) < 0 Then
                        With oTimeFrame.atTracks(nIndex)
                            sSystemName = .sSystem
                            bPassed = .bPassed
                            bForced = .bForced
                            nSystemPeriodicity = .nPeriodicity
                            nSystemCompression = .nCompression
                            ' The result is whatever count the track's GetSignalsRange reports for
                            ' the window it filled into anSig. The Return exits both the With
                            ' block and the loop.
                            Return oTimeFrame.atTracks(nIndex).GetSignalsRange(nStartRec, nNumRec, anSig)
                        End With
                    Else
                        nIndex = nIndex - oTimeFrame.nNumTracks
                    End If
                End If
            Next i
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the data timeframe that a track was computed on. nIndex here is local to the single
    ''' timeframe matching the requested periodicity and compression; it does not use the
    ''' cross-timeframe numbering of TrackSignals.
    ''' </summary>
    Public Function TrackSignalsDataTimeframe _
                (ByVal nPeriodicity As enuPeriodicity, _
                ByVal nCompression As Short, _
                ByVal nIndex As Integer) As CPeriod
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                ' When the timeframe or the index is not found, the period built from the
                ' arguments is returned unchanged, so callers get the requested timeframe back
                ' rather than Nothing.
                If nIndex < oTimeFrame.nNumTracks Then
                    ' The track's data periodicity and compression are passed for both pairs of
                    ' Initialize arguments, with an empty string as the last argument.
                    oPeriod.Initialize(oTimeFrame.atTracks(nIndex).nDataPeriodicity, oTimeFrame.atTracks(nIndex).nDataCompression, oTimeFrame.atTracks(nIndex).nDataPeriodicity, oTimeFrame.atTracks(nIndex).nDataCompression, "")
                End If
            End If

            TrackSignalsDataTimeframe = oPeriod
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Pass/fail result of the overall vote. The setter has no Try block and only stores the flag.
    ''' </summary>
    Public Overrides Property VotedPassed() As Boolean
        Get
            Dim sNativeException As String = String.Empty
            Try
                VotedPassed = mbVotePassed
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
        Set(bVotePassed As Boolean)
            mbVotePassed = bVotePassed
        End Set
    End Property

    ''' <summary>
    ''' Gives an explicit 0 for an unknown timeframe, which lets callers size buffers before calling
    ''' VotedSignals.
    ''' </summary>
    Public Overrides Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                NumVotedSignals = oTimeFrame.tVoteLine.nNumSignals
            Else
                NumVotedSignals = 0
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the combined vote line for one timeframe: signals and record arrays from tVoteLine,
    ''' plus the long and short score arrays stored on the timeframe itself. The return value is the
    ''' vote-line signal count.
    ''' </summary>
    Public Overrides Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                ' The four arrays are handed over by reference assignment. For an unknown
                ' timeframe none of them is touched and the function returns 0.
                anSig = oTimeFrame.tVoteLine.anSig
                anRec = oTimeFrame.tVoteLine.anRec
                anLongScore = oTimeFrame.anLongScore
                anShortScore = oTimeFrame.anShortScore
                VotedSignals = oTimeFrame.tVoteLine.nNumSignals
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Windowed form of VotedSignals. The start/count interpretation and the filling of the signal
    ''' and score arrays are done by the timeframe's GetSignalsRange, whose count is returned.
    ''' </summary>
    Public Overrides Function VotedSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                VotedSignalsRange = oTimeFrame.GetSignalsRange(nStartRec, nNumRec, anSig, anLongScore, anShortScore)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the source names that contributed to the vote line and their count. For an unknown
    ''' timeframe, asSource is left as passed and the result is 0.
    ''' </summary>
    Public Overrides Function VotedSignalsSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSource() As String) As Integer
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                asSource = oTimeFrame.asSources
                VotedSignalsSource = oTimeFrame.nNumSources
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as TrackSignalsDataTimeframe, but reads the data timeframe of the vote line. It falls
    ''' back to the requested period when the timeframe has no entry.
    ''' </summary>
    Public Function VotedSignalsDataTimeframe _
                (ByVal nPeriodicity As enuPeriodicity, _
                ByVal nCompression As Short) As CPeriod
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                oTimeFrame = mcolSignals(sKey)
                oPeriod.Initialize(oTimeFrame.tVoteLine.nDataPeriodicity, oTimeFrame.tVoteLine.nDataCompression, oTimeFrame.tVoteLine.nDataPeriodicity, oTimeFrame.tVoteLine.nDataCompression, "")
            End If

            VotedSignalsDataTimeframe = oPeriod
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores the vote-line source names on an existing timeframe. It silently does nothing when
    ''' the timeframe has no entry, so it never creates one.
    ''' </summary>
    Public Overrides Sub SetVoteLineSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumSignalsSource As Integer, ByRef asSource() As String)
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
            oTimeFrame = mcolSignals(sKey)
            ' The argument order is reversed relative to this method's own signature: the array
            ' goes first and the count second.
            oTimeFrame.SetSignalsSource(asSource, nNumSignalsSource)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the order removal to the matching timeframe entry. An unknown timeframe is ignored
    ''' without error.
    ''' </summary>
    Public Sub RemoveOrder(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOrder As COrderStrategy)
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
            oTimeFrame = mcolSignals(sKey)
            oTimeFrame.RemoveOrder(oOrder)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the matching timeframe entry to clean up its signals. An unknown timeframe is ignored,
    ''' so calling this before the timeframe has been added has no effect.
    ''' </summary>
    Public Sub CleanupSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sNativeException As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim oTimeFrame As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
            oTimeFrame = mcolSignals(sKey)
            oTimeFrame.CleanupSignals()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

End Class
