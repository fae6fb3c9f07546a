' Keeps per-period voting data in mcolSignals, one TypeSignals entry per CPeriod key built from a
' periodicity and compression, and exposes that entry's tracks, filters, orders, sources and
' statistics. AddSystem and AddSystemRange are the only methods here that create an entry; every
' other method looks up the same key and exits, or returns zero, Nothing or a marker value, when
' the entry is absent, so an AddSystem call for a period must come before anything else has data
' to work on. Public methods catch exceptions through modOTError and log them instead of
' rethrowing.
#Region "Imports..."

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTReportingEngine110
Imports VTVBA110
#End Region

Partial Public Class CVotingSignals : Inherits CVotingSignalsBase : Implements IComparable

#Region " Member Variables "

#End Region

#Region " Create and Update Signals "

    ''' <summary>
    ''' Finds or creates the TypeSignals entry for this period, then either appends a new track for
    ''' sSystem or passes the new signal and record arrays to the existing track's Update. Because
    ''' the entry is created on demand, this is the call that makes a period known to all the read
    ''' methods below.
    ''' </summary>
    Public Overrides Sub AddSystem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nColor As Integer, ByVal nNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod, nTrack As Integer, tTrack As TypeTrack
            Dim tSignal As TypeSignals, sKey As String

            ' The CPeriod is built only to get a key and the Periodicity and Compression values
            ' stored on a new track, so every method that builds a CPeriod from the same pair
            ' reaches the same entry.
            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Find the signal to attach the track to
            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                tSignal = CType(mcolSignals(sKey), TypeSignals)
            Else
                tSignal = New TypeSignals(nPeriodicity, nCompression)
                ' A new entry is stored before any track is added, so a later failure while adding
                ' the track still leaves the period registered with its previous track count.
                mcolSignals.Add(sKey, tSignal)
            End If

            ' Itterate through the periodicities and look for new tracks
            nTrack = tSignal.FindTrack(sSystem, nPeriodicity, nCompression)
            ' A negative result from FindTrack means no track matched sSystem for this period, so
            ' a new track is appended rather than an existing one updated.
            If nTrack < 0 Then
                ' Add the new track to the end of the array
                tSignal.nNumTracks += 1
                ' nNumTracks is raised first and the array is then sized to it, keeping the count
                ' equal to the array length; with two tracks the count becomes 3 and the upper
                ' bound 2, and that slot receives the new track.
                ReDim Preserve tSignal.atTracks(tSignal.nNumTracks - 1)
                tTrack = New TypeTrack(sSystem, bPassed, bForced, oPeriod.Periodicity, oPeriod.Compression, nNumSignals, anSig, anRec, nColor)
                tSignal.atTracks(tSignal.nNumTracks - 1) = tTrack
            Else
                ' Add the signal to the end of the track's signals
                tSignal.atTracks(nTrack).Update(bPassed, bForced, nNumSignals, anSig, anRec, nColor)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same path as AddSystem, but the track receives a starting record and a record
    ''' count with one signal array, instead of a signal count with parallel signal and record
    ''' arrays.
    ''' </summary>
    Public Overrides Sub AddSystemRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nColor As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod, nTrack As Integer, tTrack As TypeTrack
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Find the signal to attach the track to
            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                tSignal = CType(mcolSignals(sKey), TypeSignals)
            Else
                tSignal = New TypeSignals(nPeriodicity, nCompression)
                mcolSignals.Add(sKey, tSignal)
            End If

            ' Itterate through the periodicities and look for new tracks
            nTrack = tSignal.FindTrack(sSystem, nPeriodicity, nCompression)
            If nTrack < 0 Then
                ' Add the new track to the end of the array
                tSignal.nNumTracks += 1
                ReDim Preserve tSignal.atTracks(tSignal.nNumTracks - 1)
                ' This TypeTrack constructor and the Update call below take nStartRec and nNumRec,
                ' so the range form and the per-record form of AddSystem differ only in what the
                ' track is given.
                tTrack = New TypeTrack(sSystem, bPassed, bForced, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anSig, nColor)
                tSignal.atTracks(tSignal.nNumTracks - 1) = tTrack
            Else
                ' Add the signal to the end of the track's signals
                tSignal.atTracks(nTrack).Update(bPassed, bForced, nStartRec, nNumRec, anSig, nColor)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the track named sSystem to position nIndex by swapping it with the track already
    ''' there, after updating its passed and forced flags. With tracks [A, B, C], sSystem C and
    ''' nIndex 0, the result is [C, B, A].
    ''' </summary>
    Public Overrides Sub UpdateTrackIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal nIndex As Integer, ByVal bPassed As Boolean, ByVal bForced As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod, nTrack As Integer, tTrack As TypeTrack
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Find the signal to attach the track to
            sKey = oPeriod.Key
            ' An unknown period has no tracks to reorder, so nothing is created here.
            If mcolSignals.ContainsKey(sKey) = False Then Exit Sub
            tSignal = CType(mcolSignals(sKey), TypeSignals)

            ' Ensure that we are not asking to move to an invalid track
            If nIndex >= tSignal.nNumTracks Then Exit Sub

            ' Itterate through the periodicities and look for the track name
            nTrack = tSignal.FindTrack(sSystem, nPeriodicity, nCompression)
            If nTrack < 0 Then
                Exit Sub
            Else
                ' The flags are written before the swap, so they move with the track to position
                ' nIndex.
                tSignal.atTracks(nTrack).bPassed = bPassed
                tSignal.atTracks(nTrack).bForced = bForced
                ' Switch the records
                tTrack = tSignal.atTracks(nIndex)
                tSignal.atTracks(nIndex) = tSignal.atTracks(nTrack)
                tSignal.atTracks(nTrack) = tTrack
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the track list of one period but keeps its entry in mcolSignals, so its filters,
    ''' orders and statistics survive and later AddSystem calls reuse the entry.
    ''' </summary>
    Public Overrides Sub ClearTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Find the signal to attach the track to
            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) = False Then Exit Sub
            tSignal = CType(mcolSignals(sKey), TypeSignals)

            tSignal.nNumTracks = 0
            ' ReDim to -1 leaves a zero-length array rather than Nothing, so code that loops to
            ' nNumTracks - 1 or reads the length still works.
            ReDim tSignal.atTracks(-1)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
#End Region

#Region " Filters "

    ''' <summary>
    ''' Resets every filter of one period, including the voted filter, while keeping the entry and
    ''' its tracks.
    ''' </summary>
    Public Overrides Sub ClearFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Find the signal to attach the track to
            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) = False Then Exit Sub
            tSignal = CType(mcolSignals(sKey), TypeSignals)

            tSignal.nNumFilters = 0
            ' After this reset the voted filter arrays are empty but not Nothing, so VotedFilter
            ' passes its Nothing check and returns this zero record count.
            tSignal.tVotedFilter.nNumRec = 0
            ReDim tSignal.tVotedFilter.abLongs(-1)
            ReDim tSignal.tVotedFilter.abShorts(-1)
            ReDim tSignal.atFilters(-1)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub


    ''' <summary>
    ''' Hands back the voted long and short filter arrays for a period and returns their record
    ''' count. The caller receives the same array objects that are stored, so writing into them
    ''' changes the stored filter.
    ''' </summary>
    Public Overrides Function VotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                ' Find the signal to attach the track to
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                ' When no voted filter arrays exist, the ByRef outputs are left as the caller
                ' passed them and 0 is returned.
                If tSignal.tVotedFilter.abLongs Is Nothing Then Return 0
                abLong = tSignal.tVotedFilter.abLongs
                abShort = tSignal.tVotedFilter.abShorts
                ' If the period is unknown, or an exception is caught and logged, the function
                ' reaches its end without a Return and yields the Integer default of 0.
                Return tSignal.tVotedFilter.nNumRec
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the name, short name and long and short flag arrays of the filter at nIndex, plus
    ''' its record count. An index at or past nNumFilters returns 0 and leaves every ByRef output
    ''' unchanged.
    ''' </summary>
    Public Overrides Function TrackFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sFilterName As String, ByRef sShortFilterName As String, ByRef abLongs() As Boolean, ByRef abShorts() As Boolean) As Integer
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                ' Find the signal to attach the track to
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                If nIndex >= tSignal.nNumFilters Then Return 0
                With tSignal.atFilters(nIndex)
                    sFilterName = .sName
                    sShortFilterName = .sShortName
                    abLongs = .abLongs
                    abShorts = .abShorts
                    ' Returning from inside the With block leaves the method at once; the arrays
                    ' are handed out as the stored objects, not copies.
                    Return .nNumRec
                End With
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the filter count for a period, or 0 through the Integer default when the period has
    ''' no entry.
    ''' </summary>
    Public Overrides Function NumFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                ' Find the signal to attach the track to
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                Return tSignal.nNumFilters
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

#End Region

#Region "  Orders  "
    ''' <summary>
    ''' Replaces the stored order list of an existing period with the first nNumOrders entries of
    ''' aoOrders; an unknown period is ignored rather than created.
    ''' </summary>
    Public Overrides Sub SetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumOrders As Integer, ByRef aoOrders() As COrderStrategy)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Find the signal to attach the track to
            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) = False Then Exit Sub
            tSignal = CType(mcolSignals(sKey), TypeSignals)

            ' The stored array is sized to exactly nNumOrders; a count of 0 gives an empty array,
            ' so nNumOrders and the array length stay in step.
            ReDim tSignal.aoOrders(nNumOrders - 1)
            tSignal.nNumOrders = nNumOrders


            ' Array.Copy copies elements into the new stored array, so later resizing or replacing
            ' the caller's array does not affect the stored list. It throws if aoOrders has fewer
            ' than nNumOrders elements.
            Array.Copy(aoOrders, tSignal.aoOrders, nNumOrders)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the given orders. For the last order only, it checks whether the last signal on this
    ''' period's vote line carries the entry flag; for all other orders that flag stays False. The
    ''' function returns True in every case.
    ''' </summary>
    Private Function CheckOrders(ByVal nNumOrders As Integer, ByVal aoOrders() As COrderStrategy, _
                             ByVal nPeriodicity As enuPeriodicity, _
                             ByVal nCompression As Short) As Boolean

        Dim i As Integer
        Dim tOrder As COrderStrategy
        Dim oPeriod As CPeriod
        Dim tSignal As TypeSignals, sKey As String
        Dim bSigIndicatesEntry As Boolean

        For i = 0 To nNumOrders - 1
            tOrder = aoOrders(i)

            ' *** Special check to handle last row
            bSigIndicatesEntry = False
            ' With three orders only i = 2 runs this lookup, so the vote line is read at most once
            ' per call.
            If i = nNumOrders - 1 Then
                oPeriod = New CPeriod(nPeriodicity, nCompression)
                ' Find the signal to attach the track to
                sKey = oPeriod.Key
                If mcolSignals.ContainsKey(sKey) Then
                    tSignal = CType(mcolSignals(sKey), TypeSignals)
                    If tSignal.tVoteLine.nNumSignals > 0 Then
                        ' The test is True only when every bit of SIG_ENTER is set in the last
                        ' vote-line signal; other bits in that value do not affect it.
                        bSigIndicatesEntry = ((tSignal.tVoteLine.anSig(tSignal.tVoteLine.nNumSignals - 1) And modSignals.SIG_ENTER) = modSignals.SIG_ENTER)
                    End If
                End If
            End If
            ' *** End special check

            If tOrder.nEntryRec > 0 AndAlso bSigIndicatesEntry Then
                If tOrder.nExitRec > 0 Then
                End If
                If tOrder.nSigExitRec > 0 Then
                End If
                If tOrder.nExitRec > 0 Then
                End If
            ElseIf tOrder.nEntryRec <= 0 AndAlso tOrder.nSigEntryRec > 0 Then
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' Passes out the stored order array itself together with nNumOrders. An unknown period returns
    ''' 0 and leaves aoOrders as the caller passed it.
    ''' </summary>
    Public Overrides Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef aoOrders() As COrderStrategy) As Integer
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                ' Find the signal to attach the track to
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                ' The caller gets the stored array object, not a copy, so changes made to it show
                ' up in later GetOrders, NumOrders and SaveOrders results.
                aoOrders = tSignal.aoOrders
                Return tSignal.nNumOrders
            End If

            Return 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored source names of a period, or Nothing when the period is unknown.
    ''' </summary>
    Public Overrides Sub GetSignalSources(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSources() As String)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals
            Dim sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            ' Clearing the output first makes an unknown period return Nothing instead of whatever
            ' array the caller passed in.
            asSources = Nothing

            ' Find the signal list
            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                asSources = tSignal.asSources
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses which results database receives the orders, goDBResultsDSS when DSS is enabled in
    ''' the settings and goDBResults otherwise; all other work is done in SaveOrdersInternal.
    ''' </summary>
    Public Overrides Sub SaveOrders(ByVal oDP As CNSDPBase, ByVal sProfileName As String, _
                                ByVal nPeriodicity As enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByRef tAnalyzeSettings As TypeAnalyzeSettings)
        Dim sNativeError As String = String.Empty
        Try
            If tAnalyzeSettings.bDSSEnabled Then
                SaveOrdersInternal(oDP, sProfileName, nPeriodicity, nCompression, tAnalyzeSettings, goDBResultsDSS)
            Else
                SaveOrdersInternal(oDP, sProfileName, nPeriodicity, nCompression, tAnalyzeSettings, goDBResults)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a period's stored orders and statistics through a COrders object bound to oDBResults,
    ''' and shows progress in goProcess.ProcessMajor while doing it. Nothing is written when the
    ''' period is unknown or has no order array.
    ''' </summary>
    Private Sub SaveOrdersInternal(ByVal oDP As CNSDPBase, ByVal sProfileName As String, _
                               ByVal nPeriodicity As enuPeriodicity, _
                               ByVal nCompression As Short, _
                               ByRef tAnalyzeSettings As TypeAnalyzeSettings, _
                               ByVal oDBResults As dao.Database)
        Dim aoOrders() As COrderStrategy
        Dim oOrders As COrders
        Dim oPeriod As CPeriod
        Dim tSignal As TypeSignals
        Dim tStats As TSTATS
        Dim tmpAnalysisSettings As TypeAnalyzeSettings

        oPeriod = New CPeriod(nPeriodicity, nCompression)

        If mcolSignals.ContainsKey(oPeriod.Key) Then
            tSignal = CType(mcolSignals(oPeriod.Key), TypeSignals)
            aoOrders = tSignal.aoOrders
            tStats = tSignal.tStats

            ' An order array exists only after SetOrders has run for this period, so without it
            ' there is nothing to save and no progress text is set.
            If IsNothing(aoOrders) = False Then
                ' In REAL_MODE the progress text leaves out the symbol; in other modes it names
                ' msSymbol. Both carry an extra prefix when DSS is enabled.
                If goGlobals.Mode = enuMode.REAL_MODE Then
                    goProcess.ProcessMajor = TIIf(tAnalyzeSettings.bDSSEnabled, TL("DSS: "), String.Empty) & TL("Saving orders for symbol.")
                Else
                    goProcess.ProcessMajor = TIIf(tAnalyzeSettings.bDSSEnabled, TL("DSS: "), String.Empty) & TL("Saving orders for: %1", msSymbol)
                End If

                oOrders = New COrders(oDBResults)
                Try

                With oOrders
                    ' The COrders object is initialised with this symbol's identity and the period
                    ' before either SaveOrders overload is called.
                    .Initialize(msUniqueId, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, tmpAnalysisSettings, String.Empty)

                    ' The DSS overload receives no data provider; instead it gets the profit data
                    ' from oDP, the begin and length fields read from the stored statistics, and
                    ' the symbol identity. The other overload takes oDP and the orders directly.
                    If tAnalyzeSettings.bDSSEnabled Then
                        ' Calculate DSS orders
                        .SaveOrders(Nothing, msSymbol, msCountry, msExchange, mnSymbolType, oDP.ProfitData, tSignal.tStats.BTBegin, tSignal.tStats.BTLength, tSignal.tStats.FTBegin, tSignal.tStats.FTLength, aoOrders, tStats, tAnalyzeSettings)
                    Else
                        ' Standard non-DSS orders
                        .SaveOrders(oDP, aoOrders, tStats, tAnalyzeSettings)
                    End If

                    ' If SaveOrders throws, Dispose and the reset of ProcessMajor still run, and
                    ' the exception reaches the handler in SaveOrders.
                End With
                Finally
                    ' COrders is created just before this Try, so it always exists when the
                    ' Finally runs and is disposed even if saving fails.
                    oOrders.Dispose()
                    goProcess.ProcessMajor = String.Empty
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the stored order count for a period, or 0 when the period is unknown.
    ''' </summary>
    Public Overrides Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                ' Find the signal to attach the track to
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                Return tSignal.nNumOrders
            End If

            Return 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

#End Region

#Region "  Statistics  "

    ''' <summary>
    ''' Copies the stored voted statistics of a period into t_Stats. For an unknown period t_Stats
    ''' is reset to its default with sig set to -1, so callers can tell a missing period apart from
    ''' a known one.
    ''' </summary>
    Public Overrides Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef t_Stats As TSTATS)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)

            sKey = oPeriod.Key
            If mcolSignals.ContainsKey(sKey) Then
                ' Find the signal to attach the track to
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                t_Stats = tSignal.tStats
            Else
                ' An unknown signal
                t_Stats = Nothing
                t_Stats.sig = -1
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub


    ''' <summary>
    ''' Fills tStats for the record that oDP finds for dDate, through the period's CalcSignalStats.
    ''' For an unknown period tStats is left as the caller passed it.
    ''' </summary>
    Public Overrides Sub SignalStatistics(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS)
        Dim sNativeError As String = String.Empty
        Dim tSigStats As TSTATS
        Try
            Dim oPeriod As CPeriod
            Dim tSignal As TypeSignals, sKey As String

            oPeriod = New CPeriod(nPeriodicity, nCompression)
            sKey = oPeriod.Key

            If mcolSignals.ContainsKey(sKey) Then
                tSignal = CType(mcolSignals(sKey), TypeSignals)
                ' tSigStats is never assigned, so this resets tStats to its default before
                ' CalcSignalStats fills it, and nothing from the caller's earlier value carries
                ' into the result.
                tStats = tSigStats
                tSignal.CalcSignalStats(oDP, oDP.FindRecordByDate(dDate), bAllStrategies, tStats)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Treats nIndex as a single index across the tracks of every entry whose periodicity is
    ''' greater than nPeriodicity, or equal with compression at or above nCompression, and returns
    ''' that track's statistics. Entries are visited in mcolSignals index order. If no track
    ''' matches, t_Stats stays at its default.
    ''' </summary>
    Public Overrides Sub TrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByRef t_Stats As TypeSysStats)
        Dim sNativeError As String = String.Empty
        Dim nSignal As Integer
        Try
            Dim tSignal As TypeSignals

            t_Stats = Nothing

            ' Itterate through the signals in this symbol
            For nSignal = 0 To mcolSignals.Count - 1
                tSignal = CType(mcolSignals.GetByIndex(nSignal), TypeSignals)

                ' Entries below the requested period are skipped and do not use up any of nIndex.
                If CInt(tSignal.nPeriodicity) > nPeriodicity Or (tSignal.nPeriodicity = nPeriodicity And tSignal.nCompression >= nCompression) Then
                    ' Example: two matching entries with 3 and 2 tracks and nIndex 4. The first
                    ' gives 4 - 3 = 1, which is not negative, so nIndex becomes 1; the second
                    ' gives 1 - 2 < 0, so its track 1 is used.
                    If nIndex - tSignal.nNumTracks < 0 Then
                        With tSignal.atTracks(nIndex)
                            ' Statistics stored for the exact dBTEndDate take priority; when the
                            ' date is not in colDynamicStats, the track's fixed tStats is used.
                            If .colDynamicStats.TryGetValue(dBTEndDate, t_Stats) = False Then
                                t_Stats = .tStats
                            End If
                        End With
                        Exit Sub
                    Else
                        nIndex -= tSignal.nNumTracks
                    End If
                End If
            Next nSignal

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
#End Region

#Region " Patch support (VB) "

    ''' <summary>
    ''' Appends a space and sSuffix to the system name of every track in one period. Each call
    ''' appends again, so two calls with X turn a name N into N X X.
    ''' </summary>
    Friend Sub RenameTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSuffix As String)
        Dim oPeriod As CPeriod
        Dim tSignal As TypeSignals, sKey As String

        oPeriod = New CPeriod(nPeriodicity, nCompression)

        'Find the correct signals and system to update
        sKey = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignal = CType(mcolSignals(sKey), TypeSignals)

        Dim nTrack As Integer
        For nTrack = 0 To tSignal.nNumTracks - 1
            tSignal.atTracks(nTrack).sSystem &= " " & sSuffix
        Next
    End Sub

    ''' <summary>
    ''' Appends a space and sSuffix to both the long and the short name of every filter in one
    ''' period. Like RenameTracks, it has no error handling of its own, so any exception reaches the
    ''' caller.
    ''' </summary>
    Friend Sub RenameFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSuffix As String)
        Dim oPeriod As CPeriod
        Dim tSignal As TypeSignals, sKey As String

        oPeriod = New CPeriod(nPeriodicity, nCompression)

        'Find the correct signals and system to update
        sKey = oPeriod.Key
        If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
        tSignal = CType(mcolSignals(sKey), TypeSignals)

        Dim nFilter As Integer
        ' Only the first nNumFilters filters are renamed, which matches the count that TrackFilter
        ' checks against.
        For nFilter = 0 To tSignal.nNumFilters - 1
            tSignal.atFilters(nFilter).sName &= " " & sSuffix
            tSignal.atFilters(nFilter).sShortName &= " " & sSuffix
        Next nFilter
    End Sub

#End Region

End Class
