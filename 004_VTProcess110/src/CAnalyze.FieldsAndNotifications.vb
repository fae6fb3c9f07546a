Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex

Partial Public Class CAnalyze
    Implements IOTDataNotify
    Implements IAnalyze
    Implements IDisposable

#Region "Private and Friend Methods"

#Region "SetFields"

    Private Sub SetFieldsForSignals(ByVal sStrategy As String, _
                              ByVal nPeriodicity As enuPeriodicity, _
                              ByVal nCompression As Short, _
                              ByVal bDSS As Boolean, _
                              ByVal bReset As Boolean, _
                              ByVal bGroupStats As Boolean, _
                              ByRef stats As TSTATS, ByVal qdMasterSignals As dao.QueryDef)

        'beware of error 3366 PARAMETERS declaration is required when accessing access jet form VB.

        'this code advances the signal date based stats every interval.
        'signal stats from non potential trades should all default to null so they won't
        'count toward stats.
        'but if bReset = true, make the stat field null. the idea being that a later intraday
        'information will overwrite this non null stat to reflect the running potential stat.
        'if the status does not change as the day continues, then it may turn out to be
        'a "false" signal and the stat will eventually go null anyway.
        Dim lRow As Integer
        Dim lPtr As Integer
        Dim nErl As Integer
        Dim sSQL As String
        Dim sFocusList As String
        Dim qdSignals As dao.QueryDef
        Dim dtSystem As Date

        Try
            ' Without a data object, no focus list, query or cache is touched.
            If moData Is Nothing Then Exit Sub

            If Len(sStrategy) = 0 Then
                'Equivalent of activate in discovery.  We're making data data window active
                If goProfile.ProfileMode = enuProfileMode.enuTest And nPeriodicity = enuPeriodicity.enuPeriodDaily Then
                    ' A blank strategy in discovery mode on daily bars refreshes price data before
                    ' the stats are written.
                    moData.UpdateSymbolPriceData(moSymbol)
                End If
            Else
                'Make sure symbol is in portfolio.  Update time of last signal
                sFocusList = "FocusList_" & sStrategy & "_" & nPeriodicity & "_" & nCompression
                ' For example, strategy "X" with periodicity value 3 and compression 5 gives table
                ' "FocusList_X_3_5-DSS".
                If bDSS Then sFocusList = sFocusList & "-DSS"
                CreateFocusListTable(sFocusList)
                ' The no-op write "SET Tag=Tag" is only there to count matching rows. Zero
                ' affected rows means the symbol is not yet in this focus list, so the INSERT
                ' below adds it. This keeps one row per symbol, country, exchange and type.
                sSQL = "UPDATE [" & sFocusList & _
                    "] SET Tag=Tag WHERE Symbol='" & SQLFixup(msSymbol) & _
                    "' AND Country='" & SQLFixup(msCountry) & _
                    "' AND ExchangeName='" & SQLFixup(msExchange) & _
                    "' AND Type=" & mnSymbolType
                goGlobals.gdbProfile.Execute(sSQL)
                'did this fail because focuslist is not there?
                If goGlobals.gdbProfile.RecordsAffected = 0 Then
                    'insert symbol into focuslist
                    sSQL = "INSERT INTO [" & sFocusList & _
                        "] (Symbol, Country, ExchangeName, Type) VALUES ('" & SQLFixup(msSymbol) & _
                        "', '" & SQLFixup(msCountry) & _
                        "', '" & SQLFixup(msExchange) & _
                        "', " & mnSymbolType & ")"
                    goGlobals.gdbProfile.Execute(sSQL)
                End If
                ' A non-DSS pass also puts the symbol into the matching "-DSS" list when the
                ' profile processes DSS. A DSS pass never touches the non-DSS list.
                If bDSS = False And goProfile.ProcessDSS Then
                    CreateFocusListTable(sFocusList & "-DSS")
                    'now try the DSS version
                    sSQL = "UPDATE [" & sFocusList & "-DSS" & _
                        "] SET Tag=Tag WHERE Symbol='" & SQLFixup(msSymbol) & _
                        "' AND Country='" & SQLFixup(msCountry) & _
                        "' AND ExchangeName='" & SQLFixup(msExchange) & _
                        "' AND Type=" & mnSymbolType
                    goGlobals.gdbProfile.Execute(sSQL)
                    'did this fail because focuslist is not there?
                    If goGlobals.gdbProfile.RecordsAffected = 0 Then
                        'insert symbol into focuslist
                        sSQL = "INSERT INTO [" & sFocusList & "-DSS" & _
                        "] (Symbol, Country, ExchangeName, Type) VALUES ('" & SQLFixup(msSymbol) & _
                        "', '" & SQLFixup(msCountry) & _
                        "', '" & SQLFixup(msExchange) & _
                        "', " & mnSymbolType & ")"

                        goGlobals.gdbProfile.Execute(sSQL)
                    End If
                End If
            End If

            Dim lSigInRec As Integer = VelnoMex.MaskSignal(stats.sig, stats.DaysInSig)
            'store the current signal in the queryDef.  We re-query it later
            'when we add the signal's stats into the focuslist
            If qdMasterSignals IsNot Nothing Then
                ' The parameter name is built from the strategy, so a blank strategy sets "par".
                ' Nothing is touched when no master query is passed, as in ResetFields.
                qdMasterSignals.Parameters("par" & sStrategy).value = IIf(bReset, DBNull.Value, lSigInRec)
            End If

            'now use stat.bars in sig to do a lookup in tblSignalDefs to see what
            'data should be saved by this combo of strat andpd (eg. signal nr)
            qdSignals = goProfile.Get_SignalStatQuery(sStrategy, nPeriodicity, nCompression, bDSS)
            ' With no stat query for this combination, nothing is written, the cache keeps its
            ' values and no callback fires. Focus-list rows added above remain.
            If qdSignals Is Nothing Then Exit Sub
            nErl = 1

            'use strategy of current signals. NOT the trigger strategy
            If stats.sig Then
                ' A masked signal of -10 blanks the strategy, ADV and bars even when stats.sig is
                ' set and bReset is False.
                If lSigInRec <> -10 Then
                    qdSignals.Parameters("parSTRATEGY").value = stats.sStrategy
                Else
                    qdSignals.Parameters("parSTRATEGY").value = ""
                End If
            Else
                ' parSTRATEGY is never nulled on reset. It depends only on stats, and ResetFields
                ' passes a TSTATS it never fills.
                qdSignals.Parameters("parSTRATEGY").value = ""
            End If

            'signal type parameter
            nErl = 2
            qdSignals.Parameters("parSIGTYPE").value = IIf(bReset, DBNull.Value, stats.SigType)

            If lSigInRec <> -10 Then
                qdSignals.Parameters("parADV").value = IIf(bReset, DBNull.Value, stats.adv)
                qdSignals.Parameters("parBARS").value = IIf(bReset, DBNull.Value, stats.DaysInSig)
            Else
                qdSignals.Parameters("parADV").value = DBNull.Value
                qdSignals.Parameters("parBARS").value = DBNull.Value
            End If

            qdSignals.Parameters("parSIG").value = IIf(bReset, DBNull.Value, lSigInRec)
            nErl = 3
            'set the signal stat params into the querydef and in/out the record
            qdSignals.Parameters("parBTHR").value = IIf(bReset, DBNull.Value, stats.bthr)
            qdSignals.Parameters("parBTAPR").value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.btapr))
            qdSignals.Parameters("parBTPROFPCT").value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.btnp))
            qdSignals.Parameters("parBTNL").value = IIf(bReset, DBNull.Value, stats.btnl)
            qdSignals.Parameters("parBTNS").value = IIf(bReset, DBNull.Value, stats.btns)
            qdSignals.Parameters("parBTNT").value = IIf(bReset, DBNull.Value, stats.btnt)
            qdSignals.Parameters("parBTPL").value = IIf(bReset, DBNull.Value, stats.btpl)
            qdSignals.Parameters("parBTPS").value = IIf(bReset, DBNull.Value, stats.btps)
            qdSignals.Parameters("parBTPT").value = IIf(bReset, DBNull.Value, stats.btpt)
            qdSignals.Parameters("parBTZS").value = IIf(bReset, DBNull.Value, stats.btzs)
            qdSignals.Parameters("parBTTDAYS").value = IIf(bReset, DBNull.Value, stats.bttdays)
            nErl = 4

            qdSignals.Parameters("parFTHR").value = IIf(bReset, DBNull.Value, stats.fthr)
            qdSignals.Parameters("parFTAPR").value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.ftapr))
            qdSignals.Parameters("parFTPROFPCT").value = IIf(bReset, DBNull.Value, ConvertSingleToInteger(stats.ftnp))
            qdSignals.Parameters("parFTNL").value = IIf(bReset, DBNull.Value, stats.ftnl)
            qdSignals.Parameters("parFTNS").value = IIf(bReset, DBNull.Value, stats.ftns)
            qdSignals.Parameters("parFTNT").value = IIf(bReset, DBNull.Value, stats.ftnt)
            qdSignals.Parameters("parFTPL").value = IIf(bReset, DBNull.Value, stats.ftpl)
            qdSignals.Parameters("parFTPS").value = IIf(bReset, DBNull.Value, stats.ftps)
            qdSignals.Parameters("parFTPT").value = IIf(bReset, DBNull.Value, stats.ftpt)
            qdSignals.Parameters("parFTZS").value = IIf(bReset, DBNull.Value, stats.ftzs)
            qdSignals.Parameters("parFTTDAYS").value = IIf(bReset, DBNull.Value, stats.fttdays)
            nErl = 5

            qdSignals.Parameters("parADVISORCUTOFF").value = IIf(bReset, DBNull.Value, stats.nAdvCutoff)
            qdSignals.Parameters("parATR").value = IIf(bReset, DBNull.Value, stats.fATR)
            qdSignals.Parameters("parBPY").value = IIf(bReset, DBNull.Value, stats.BarsPerYear)

            ' The query returned for a DSS combination takes DSSRank, and the other takes fulcrum,
            ' group and pattern parameters. Each name set here must exist in that query's
            ' parameter list, or the DAO lookup throws.
            If bDSS = False Then
                qdSignals.Parameters("parFULCRUM").value = IIf(bReset, DBNull.Value, stats.Fulcrum)
                If bGroupStats Then
                    'Seem there are times when a symbol is reported in a vote/group but it's indicators are not included
                    'in the group.  In those cases bGroupstats may be true when updateTimeFrameSignals is called but
                    'since symbol is not in group it may report neither a potential or actiual signal.
                    'this explains the occasional condition where gstats.ActualSignal() is true but corresponding group
                    'signal in updateTimeFrameSignals is false
                    qdSignals.Parameters("parGSIG").value = IIf(bReset, DBNull.Value, VelnoMex.MaskSignal(stats.lGSig, stats.DaysInSig))
                Else
                    ' Without group stats, the group signal repeats the symbol's own masked
                    ' signal.
                    qdSignals.Parameters("parGSIG").value = IIf(bReset, DBNull.Value, lSigInRec)
                End If

                qdSignals.Parameters("parGSigCount").value = IIf(bReset, DBNull.Value, stats.fGSigCount)

                'we need to add some blank fields to the qd to prevent getting run time 3366
                'when the big fat delete code executes 
                nErl = 6

                qdSignals.Parameters("parPAT").value = ""
                qdSignals.Parameters("parPNAME").value = ""
                qdSignals.Parameters("parSTR").value = 0
                qdSignals.Parameters("parPD").value = enuPatternDirection.enuNone

            Else
                ' A DSS rank of zero is stored as null, just like a reset.
                qdSignals.Parameters("parDSSRANK").value = IIf(bReset OrElse stats.DSSRank = 0, DBNull.Value, stats.DSSRank)
            End If

            nErl = 7

            ' One timestamp feeds both the stored run date and the focus-list date callback, so
            ' the two always match.
            dtSystem = Now
            'parUPDATEDATE no longer needed because date time default to the system automatically parameters
            qdSignals.Parameters("parSIGRUNDATE").value = dtSystem

            qdSignals.Parameters("parSYMBOL").value = msSymbol
            qdSignals.Parameters("parCOUNTRY").value = msCountry
            qdSignals.Parameters("parEXCHANGE").value = msExchange
            qdSignals.Parameters("parSYMBOLTYPE").value = mnSymbolType
            nErl = 8

            ' With dbFailOnError, a failing row raises an error and DAO rolls back that query's
            ' changes instead of partly applying them.
            qdSignals.Execute(dao.RecordsetOptionEnum.dbFailOnError)

            'set the current signal into the period cache
            If Len(sStrategy) = 0 Then
                nErl = 9

                ' Only the blank-strategy call shifts the period cache. So PreviousSignal and
                ' CurrentSignal follow that call alone. On a reset, the cache still receives the
                ' masked value of the stats passed in, not a null.
                lPtr = PCRecord(nPeriodicity, nCompression, False)
                If lPtr >= 0 Then
                    matPCS(lPtr).nPreviousSignal = matPCS(lPtr).nCurrentSignal
                    matPCS(lPtr).nCurrentSignal = lSigInRec
                End If

                'Have to update in notification before firing analysischanged to Form
                goOTProcessCallback.frmFocusListUpdateSymbolFilter(msSymbol, msCountry, msExchange, mnSymbolType)
                goOTProcessCallback.frmFocusListDateOfSignals(dtSystem)
            End If

            ' This fires on every successful write, for each strategy and on resets. The symbol
            ' filter and date callbacks above fire only for the blank strategy.
            goOTProcessCallback.frmFocusListUpdateTimeframeSignals()

        Catch ex As Exception
            Log("SetFieldsForSignals Label: " & nErl)
            ' nErl becomes nonzero only after qdSignals is known to be non-Nothing. Dumping its
            ' SQL and parameters before then would itself throw inside the handler.
            If nErl > 0 Then
                Log(qdSignals.SQL)
                Log("NumParam: " & qdSignals.Parameters.Count)
                For lRow = 0 To qdSignals.Parameters.Count - 1
                    Log("Param " & lRow & ": " & qdSignals.Parameters(lRow).Name & "; " & qdSignals.Parameters(lRow).Type & "; " & IIf(qdSignals.Parameters(lRow).Value Is Nothing, "[NOTHING]", IIf(qdSignals.Parameters(lRow).Value Is DBNull.Value, "[NULL]", qdSignals.Parameters(lRow).Value)).ToString() & "; " & qdSignals.Parameters(lRow).Direction.ToString)
                Next
            End If
            ' Callers always see a CException wrapping the original error, after the failing stage
            ' and parameters are logged.
            Throw New CException(ex.Message, ex)
        End Try
    End Sub

    Private Sub ResetFields(ByVal bDSS As Boolean)
        'this code resets the signal date based stats every interval.
        'signal stats from non potential trades should all default to null so they won't
        'count toward stats.
        Dim i As Integer
        Dim lPtr As Integer
        Dim iPd As Integer
        Dim lNumStrats As Integer

        ' The stats passed below are never assigned, so every reset write and cache record gets a
        ' default TSTATS.
        Dim astrStrats() As String
        Dim oPeriod As CPeriod
        Dim stats As TSTATS

        lNumStrats = goVote.GetStrategyNames(astrStrats)

        For iPd = 0 To goVote.NumPeriods - 1
            oPeriod = goVote.Period(iPd)

            'pass a querydef object that was built to handle all strategies:
            'setfields does not know (or care) whether the caller is doing
            'all strategies or just one or two

            'reset All-strategies in focuslist
            SetFieldsForSignals("", oPeriod.Periodicity, oPeriod.Compression, bDSS, True, False, stats, Nothing)
            ' Each period is reset for the blank strategy, "All Strategies" and every named
            ' strategy. The blank call also shifts the period cache and fires the form callbacks.
            SetFieldsForSignals("All Strategies", oPeriod.Periodicity, oPeriod.Compression, bDSS, True, False, stats, Nothing)

            'reset current strategy bars
            For i = 0 To lNumStrats - 1
                SetFieldsForSignals(astrStrats(i), oPeriod.Periodicity, oPeriod.Compression, bDSS, True, False, stats, Nothing)
            Next
        Next

        'last, reset the period cache records
        For lPtr = 0 To mnPCCount - 1
            matPCS(lPtr).stats = stats
            matPCS(lPtr).colStats = New System.Collections.Generic.SortedList(Of String, TSTATS)
            ' The numbers are only starting capacities; the lists still grow.
            matPCS(lPtr).colSetupData = New System.Collections.Generic.SortedList(Of String, CSetupData)(3)
            matPCS(lPtr).colDynamicTrendData = New System.Collections.Generic.SortedList(Of String, CDynamicTrendData)(0)
        Next
    End Sub

#End Region

#End Region

#Region " Public/Friend Methods"

    ''' <summary>
    ''' Returns 0 when the timeframe has no cache record. The same holds after a filtered exception
    ''' is logged. Exceptions the filter rejects propagate to the caller.
    ''' </summary>
    Public Function PreviousSignal(ByVal nPeriodicity As enuPeriodicity, _
                                   ByVal nCompression As Short) As Integer
        Dim sErrDat As String = String.Empty
        Try
            Dim lPtr As Integer

            'get the current signal from the period cache and show them user
            lPtr = PCRecord(nPeriodicity, nCompression, False)
            If lPtr >= 0 Then
                PreviousSignal = matPCS(lPtr).nPreviousSignal
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDat)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDat, False)
        End Try
    End Function

    Public Function CurrentSignal(ByVal nPeriodicity As enuPeriodicity, _
                                   ByVal nCompression As Short) As Integer
        Dim sErrDat As String = String.Empty
        Try
            Dim lPtr As Integer

            'get the current signal from the period cache and show them user
            lPtr = PCRecord(nPeriodicity, nCompression, False)
            If lPtr >= 0 Then
                CurrentSignal = matPCS(lPtr).nCurrentSignal
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDat)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDat, False)
        End Try
    End Function

#Region "Notifications"
    'Start reacting to events
    Private Sub OnNotifyChange(ByVal oData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        ' Static means this flag lives for the instance across calls. A RecordAdd arriving while
        ' an earlier one is still analysing is dropped, not queued. RecordAddComplete has no such
        ' guard.
        Static bInRecordAdd As Boolean

        Select Case nMessage
            Case enuDataChangedType.Edit
                'NOTHING
            Case enuDataChangedType.EditComplete

            Case enuDataChangedType.RecordAdd
                If bInRecordAdd Then Exit Sub
                bInRecordAdd = True
                Try
                    RunAnalysis(False, False, enuNeuralNetworkPass.enuAnalyze, True)
                Finally
                    bInRecordAdd = False
                End Try
            Case enuDataChangedType.RecordAddComplete
                RunAnalysis(False, False, enuNeuralNetworkPass.enuAnalyze, True)
            Case enuDataChangedType.NewRecord
                Initialize()
                ' In backtest mode the updated-backtest date returns to the same default
                ' Initialize uses for a missing or future date before NeedToTest runs.
                If goProfile.ProfileMode = enuProfileMode.enuTest Then
                    mdUpdatedBackTest = #1/1/1998#
                    NeedToTest()
                End If
        End Select
    End Sub

#Region "IAnalyze Notifications"

    Friend Sub NotifyFreeStorage()
        ' Invoke blocks until the marshalled call ends. The Exit Sub keeps the body from running a
        ' second time on the calling thread.
        If gfrmThreadSynch.InvokeRequired Then
            gfrmThreadSynch.Invoke(New modDelegates.DelegateThreadSynchSub(AddressOf NotifyFreeStorage), New Object() {})
            Exit Sub
        End If

        SyncLock mcolNotify
            For Each oItem As IOTAnalyzeNotify In mcolNotify
                If oItem IsNot Nothing Then
                    ' Every listener gets both the normal and the DSS free-storage notice, and
                    ' only before the cache is emptied.
                    Call oItem.NotifyChange(Me, IOTAnalyzeNotify.enuAnalysisChangedType.enuAnalysis_SeizePtrUsage, enuPeriodicity.enuPeriodInvalid, 0S)
                    Call oItem.NotifyChangeDSS(Me, IOTAnalyzeNotify.enuAnalysisChangedType.enuAnalysis_SeizePtrUsage, enuPeriodicity.enuPeriodInvalid, 0S)
                End If
            Next
        End SyncLock

        ' A count of zero marks the cache empty. The single element ReDim leaves is not counted.
        ReDim matPCS(0)
        mnPCCount = 0
    End Sub

#End Region

    Public Sub Destroy()
        Dim sErrDat As String = String.Empty
        Try
            ' Listeners are told about the free storage before the data object is released. Then
            ' all of them are dropped by replacing the collection.
            NotifyFreeStorage()

            ReleaseDataObject()

            moIndicatorColObjects.Clear()
            mcolNotify = New Collection

            mbInitialized = False
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDat)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDat, False)
        End Try
    End Sub

    Friend Sub InitForSymbol()
        Initialize()
    End Sub

    Private Function Initialize() As Boolean
        ' A nested call returns True at once and leaves state alone. A full pass falls through and
        ' returns the default False.
        Static bInnerInitialize As Boolean
        Dim lCount As Integer
        Dim oPeriod As CPeriod
        Dim nBasicPeriodicity As enuPeriodicity
        Dim nBasicCompression As Short

        If bInnerInitialize Then Return True
        Try
            bInnerInitialize = True

            ' A second initialisation frees the old cache and notifies listeners before
            ' rebuilding.
            If mbInitialized Then NotifyFreeStorage()

            'we need to clear any old favorite data in the data object (in
            'case the collection has changed)
            mbInitialized = True
            ''Get this symbol's last BT date  (symbol data but price data is shared)
            mdBackTestDate = goAnalyzeServer.GetDateField("BTRunDate", msSymbol, #1/1/1998#)
            ' A stored date later than now falls back to the default date.
            If mdBackTestDate > Now Then mdBackTestDate = #1/1/1998#    'default if future date

            mdUpdatedBackTest = mdBackTestDate

            'Get date thru which test was run.  If backtest not run thru current date,wecan get away with just testing new signals
            '(but signals for strategy, etc., may have to be retested back again if strat, ipo, abbotment etc., changed)
            mdDateBTEnd = goAnalyzeServer.GetDateField("BTEnd", msSymbol, #1/1/1998#)
            If mdDateBTEnd > Now Then mdDateBTEnd = #1/1/1998#    'default if future date

            'loop thru votes, find the minimum analyzed pd and compression
            'and build the period cache
            mnMinPeriodicity = CType(99, enuPeriodicity)
            mnMinCompression = 999

            ReDim matPCS(goVote.NumPeriods - 1)
            mnPCCount = 0

            For lCount = 0 To goVote.NumPeriods - 1
                oPeriod = goVote.Period(lCount)
                'set the min pd and compression
                If oPeriod.Analyze Then
                    If oPeriod.TimeBased Then
                        nBasicPeriodicity = oPeriod.Periodicity
                        nBasicCompression = oPeriod.Compression
                    Else
                        nBasicPeriodicity = oPeriod.BasePeriodicity
                        nBasicCompression = oPeriod.BaseCompression
                        ' A non-time-based period with no base periodicity is measured on 1-minute
                        ' bars.
                        If nBasicPeriodicity = enuPeriodicity.enuPeriodInvalid Then nBasicPeriodicity = enuPeriodicity.enuPeriodMinutes : nBasicCompression = 1
                    End If

                    If nBasicPeriodicity = enuPeriodicity.enuPeriodInvalid Then nBasicPeriodicity = enuPeriodicity.enuPeriodMinutes : nBasicCompression = 1
                    ' Ties on periodicity keep the smaller or equal compression. Minute 5 followed
                    ' by Minute 1 leaves Minute 1 as the minimum.
                    If nBasicPeriodicity < mnMinPeriodicity Or _
                        (nBasicPeriodicity = mnMinPeriodicity And nBasicCompression <= mnMinCompression) Then
                        'Minimum needs to analyze when a Basic Periodicity is changed else
                        mnMinPeriodicity = nBasicPeriodicity
                        mnMinCompression = nBasicCompression
                    End If
                End If
                'build the period cache record
                With matPCS(mnPCCount)
                    .nPeriodicity = oPeriod.Periodicity
                    .nCompression = oPeriod.Compression
                    .colStats = New System.Collections.Generic.SortedList(Of String, TSTATS)
                    .colSetupData = New System.Collections.Generic.SortedList(Of String, CSetupData)(3)
                    .colDynamicTrendData = New System.Collections.Generic.SortedList(Of String, CDynamicTrendData)(0)
                    ' ADV starts at -1 here. ResetFields later leaves the default value instead.
                    .stats.adv = -1
                End With
                mnPCCount = mnPCCount + 1
            Next lCount
        Finally
            bInnerInitialize = False
        End Try

    End Function

#End Region

#End Region

End Class
