' Gives locked access to one symbol's bar series and builds cleaned copies of it. The series is
' kept in parallel arrays: date, close date, open, high, low, close, volume, open interest and a
' per-bar TBO value. The array accessors take moDataLock as a reader, and code that rewrites the
' arrays takes it as a writer, so a reader never sees them half-shifted. ProcessDP is the main
' path: it re-checks dates through moTradePeriodPC, drops invalid or out-of-order bars by shifting
' every array together, trims the arrays and then calls UpdateCalculations. Copy and
' CopyLastNumRec take a prefix or suffix of the arrays under the reader lock and load it into a
' new CDP after the lock is released.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTConsensusMatrixSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTVBA110
Imports VTNeuralNetworkSolver110
Imports VTIndicators110
Imports VTLanguage110
Imports VTReportingEngine110
Imports VelnoMex
Imports System.Runtime.InteropServices.Marshal
Imports System.Threading
Imports VTStops110
Imports VTVotingEngineResource110


Partial Public Class CDP
    Inherits COTDPBase
#Region "Privates"
#End Region
#Region " Multiple-Symbol/Pair trader support "

#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Reads open interest for bar nRec under the reader lock, and the Finally releases the lock
    ''' even on the Return path. The index is not range-checked here, so a bad index raises inside
    ''' the Try. If FilterNativeException accepts that exception, it is logged and the property
    ''' returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property OpenInt(ByVal nRec As Integer) As Single
        Get
            Dim sSource As String = String.Empty

            Try
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Return mafOpenInt(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                ' Only exceptions the filter accepts are logged here; any it rejects propagate to
                ' the caller. The text gathered in sSource is appended to the stack trace in the
                ' log entry.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
    End Property
    ''' <summary>
    ''' Uses the same locking and logging pattern as OpenInt. A logged failure yields the default
    ''' Date, and a bar that ProcessDP rejected and that is still present holds that same default
    ''' value.
    ''' </summary>
    Public Overrides ReadOnly Property [Date](ByVal nRec As Integer) As Date
        Get
            Dim sSource As String = String.Empty

            Try
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Return madDate(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
    End Property
    ''' <summary>
    ''' Close dates are kept only for non-time-based periods, so a time-based period is rejected
    ''' before the lock is taken. The thrown exception goes through the same filter, and when it is
    ''' logged the property returns the default Date.
    ''' </summary>
    Public Overrides ReadOnly Property CloseDate(ByVal nRec As Integer) As Date
        Get
            Dim sSource As String = String.Empty
            Try
                If moPeriod.TimeBased Then
                    Throw New ApplicationException("CloseDate: Close bar date not valid for time-based timeframes.")
                End If

                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Return madCloseDate(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
    End Property
    ''' <summary>
    ''' Holds profit data as a plain reference; neither the getter nor the setter takes the data
    ''' lock.
    ''' </summary>
    Public Overrides Property ProfitData() As IProfitData
        Get
            Dim sSource As String = String.Empty

            Try
                Return moProfitData
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
        Set(ByVal oProfitData As IProfitData)
            moProfitData = oProfitData
        End Set
    End Property
    ''' <summary>
    ''' Holds option data as a plain reference with no locking. Copy hands the same object to its
    ''' copy, and CopyLastNumRec does not.
    ''' </summary>
    Public Overrides Property OptionData() As IOptionable
        Get
            Dim sSource As String = String.Empty

            Try
                Return moOptionData
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
        Set(ByVal Value As IOptionable)
            moOptionData = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns False when no option data is attached; otherwise it returns whatever the attached
    ''' object reports.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsOptions() As Boolean
        Get
            Dim sSource As String = String.Empty

            Try
                If moOptionData Is Nothing Then Return False
                Return moOptionData.SupportsOptions
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Reads straight from moPeriod, so access fails when no period is set. A logged failure
    ''' returns the enum's default value.
    ''' </summary>
    Public Overrides ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sSource As String = String.Empty

            Try
                Return moPeriod.Periodicity
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
    End Property
    Public Overrides ReadOnly Property Period() As IPeriod
        Get
            Dim sSource As String = String.Empty

            Try
                Return moPeriod
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try


        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Re-validates bars from lStartRec onward and rebuilds derived state. With bCalcTBO,
    ''' ValidateDate checks each date, may correct it and supplies the bar's TBO; a failed check
    ''' blanks the date and forces validation. With bValidate, blanked leading bars are dropped,
    ''' time-based series lose every bar not later than its predecessor, non-calculated periods go
    ''' through FilterData, and the arrays are resized to mlNumRec. UpdateCalculations(lStartRec)
    ''' runs whichever flags are set.
    ''' </summary>
    Public Overrides Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)
        Dim sSource As String = String.Empty
        Dim dCorrectedDate As Date
        Dim iCorrectedTBO As Integer
        Dim iFrom As Integer
        Dim iTo As Integer
        Dim iIndex As Integer

        Try

            ' The writer lock is held for the whole method because the passes shift every array in
            ' place and change mlNumRec. CalculateOHLC takes the same writer lock again on this
            ' thread.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mbDirty = True

                ' A negative start is treated as a full reprocess from the first bar.
                If lStartRec < 0 Then lStartRec = 0

                ' The array is allocated lazily to the current count. An existing array is reused
                ' as it is, so it must already cover mlNumRec bars.
                If malTBO Is Nothing Then
                    ReDim malTBO(mlNumRec - 1)
                End If

                If bCalcTBO Then
                    For iIndex = lStartRec To mlNumRec - 1
                        ' Each bar's TBO is seeded from the previous bar's, so TBOs are built in
                        ' order. For bar 0 the seed is the variable's initial value, 0.
                        If iIndex > 0 Then iCorrectedTBO = malTBO(iIndex - 1)
                        ' dCorrectedDate and iCorrectedTBO are read back after the call as its
                        ' outputs.
                        If moTradePeriodPC.ValidateDate(madDate(iIndex), iIndex, dCorrectedDate, iCorrectedTBO) Then
                            madDate(iIndex) = dCorrectedDate
                            If Not moPeriod Is Nothing AndAlso _
                                    Not moPeriod.TimeBased Then
                                ' For non-time-based bars the close date may not precede the
                                ' corrected date, so it is raised to match. For example, a bar
                                ' corrected to the 5th with a close date of the 3rd gets a close
                                ' date of the 5th.
                                If madCloseDate(iIndex) < dCorrectedDate Then
                                    madCloseDate(iIndex) = dCorrectedDate
                                End If
                            End If
                            malTBO(iIndex) = iCorrectedTBO
                        Else
                            If bTraceData Then _
                                Log("ProcessDP: " & msSymbol & " " & Format(moPeriod.Periodicity) & "/" & Format(moPeriod.Compression) & ", Received out of session/invalid date (" & Format(madDate(iIndex)) & ")")
                            ' Any rejected date forces the validation pass, so the blanked bar is
                            ' dealt with below.
                            bValidate = True
                            ' CDate(Nothing) is the default Date, and the passes below use it as
                            ' the marker of an invalid bar.
                            madDate(iIndex) = CDate(Nothing)
                            If Not moPeriod Is Nothing AndAlso _
                                    Not moPeriod.TimeBased Then
                                madCloseDate(iIndex) = CDate(Nothing)
                            End If
                        End If
                    Next

                    ' Recomputed over all bars, not only those from lStartRec.
                    CalculateOHLC()
                End If

                'Reprocess changed TBO values or calculated ohlc to find bad or duplicated
                'bar data due to out of sequence data or bar time boundary violation
                If bValidate Then

                    ' Remove leading records with invalid dates
                    While mlNumRec > lStartRec
                        ' Only a run of invalid bars starting exactly at lStartRec is removed
                        ' here. An invalid bar that follows a valid one is left to the checks
                        ' below.
                        If madDate(lStartRec) <> CDate(Nothing) Then Exit While
                        ' Shifts every parallel array down one slot so the bar at lStartRec is
                        ' overwritten. The last slot keeps a stale duplicate beyond the new count.
                        For iIndex = lStartRec To mlNumRec - 2
                            madDate(iIndex) = madDate(iIndex + 1)
                            If Not moPeriod Is Nothing AndAlso _
                                    Not moPeriod.TimeBased Then
                                madCloseDate(iIndex) = madCloseDate(iIndex + 1)
                            End If
                            mafOpen(iIndex) = mafOpen(iIndex + 1)
                            mafHigh(iIndex) = mafHigh(iIndex + 1)
                            mafLow(iIndex) = mafLow(iIndex + 1)
                            mafClose(iIndex) = mafClose(iIndex + 1)
                            mafVolume(iIndex) = mafVolume(iIndex + 1)
                            malTBO(iIndex) = malTBO(iIndex + 1)
                            mafOpenInt(iIndex) = mafOpenInt(iIndex + 1)
                        Next

                        ' One bar is removed per pass, and the While re-checks whichever bar now
                        ' sits at lStartRec.
                        mlNumRec = mlNumRec - 1
                    End While


                    ' Begins at 1 at least, because each bar is compared with the one before it.
                    iFrom = IIf(lStartRec > 0, lStartRec, 1)

                    ' For time-based periods, dates must strictly increase. For example, 10:00,
                    ' 10:05, 10:05, 10:03, 10:10 first loses the second 10:05 and then the 10:03
                    ' that slides into its place, leaving 10:00, 10:05, 10:10. A default-dated bar
                    ' is removed too, since it is never later than its predecessor.
                    If CPeriod.IsTimeBased(moPeriod.Periodicity) Then
                        While iFrom < mlNumRec
                            If madDate(iFrom) <= madDate(iFrom - 1) Then
                                For iTo = iFrom To mlNumRec - 2
                                    madDate(iTo) = madDate(iTo + 1)
                                    If Not moPeriod Is Nothing AndAlso _
                                            Not moPeriod.TimeBased Then
                                        madCloseDate(iTo) = madCloseDate(iTo + 1)
                                    End If
                                    mafOpen(iTo) = mafOpen(iTo + 1)
                                    mafHigh(iTo) = mafHigh(iTo + 1)
                                    mafLow(iTo) = mafLow(iTo + 1)
                                    mafClose(iTo) = mafClose(iTo + 1)
                                    mafVolume(iTo) = mafVolume(iTo + 1)
                                    malTBO(iTo) = malTBO(iTo + 1)
                                    mafOpenInt(iTo) = mafOpenInt(iTo + 1)
                                Next
                                mlNumRec = mlNumRec - 1

                                ' Steps back so the loop's increment lands on the same index, and
                                ' the bar that moved in is compared with the same predecessor.
                                iFrom = iFrom - 1
                            End If
                            iFrom = iFrom + 1
                        End While
                    End If

                    ' Non-calculated periods get further cleaning from FilterData, starting at
                    ' lStartRec.
                    If Not moPeriod.Calculated Then FilterData(lStartRec)

                    ' Called with the reduced mlNumRec so the arrays match the bars that remain
                    ' after the shifts.
                    ResizeArrays(True, mlNumRec)
                End If
                ' Always runs, from lStartRec, once the data is final and while the writer lock is
                ' still held.
                UpdateCalculations(lStartRec)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Sub
    ''' <summary>
    ''' Decides whether the series has real OHLC bars or flat single-price bars by counting bars
    ''' whose open, high, low and close are all equal. mbOHLC is True only when fewer than 95% are
    ''' flat: with 100 bars, 94 flat gives 0.94 and True, while 96 flat gives 0.96 and False. With
    ''' no bars, 0/0 under the / operator is NaN, so the comparison is False and so is mbOHLC.
    ''' </summary>
    Private Sub CalculateOHLC()
        Dim nNumMatching As Integer
        Dim iIndex As Integer

        ' Re-entered from ProcessDP, which already holds the writer lock. The same thread acquires
        ' it again, and each acquire is paired with its own release.
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            For iIndex = 0 To mlNumRec - 1
                If mafOpen(iIndex) = mafHigh(iIndex) AndAlso mafOpen(iIndex) = mafLow(iIndex) AndAlso mafOpen(iIndex) = mafClose(iIndex) Then
                    nNumMatching += 1
                End If
            Next
            mbOHLC = ((nNumMatching / mlNumRec) < 0.95)
            mbOHLCCalculated = True
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' Copies every bar. mlNumRec is read under the reader lock so the count matches the arrays at
    ''' that moment, and Copy(nNumRec) takes the lock again, nested on this thread.
    ''' </summary>
    Public Overrides Function Copy() As IOTDP
        Dim sSource As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                Return Copy(mlNumRec)
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Function
    ''' <summary>
    ''' Builds a separate CDP holding the first nNumRec bars, the oldest ones, with the same symbol
    ''' settings, profit and option data, and option-chain sort state. The option chain is re-sorted
    ''' first so the sort state handed over is current. A count above mlNumRec is clamped, and a
    ''' count of 0 gives empty arrays. The arrays are filled under this instance's reader lock, and
    ''' the new object is loaded after that lock is released.
    ''' </summary>
    Public Overrides Function Copy(ByVal nNumRec As Integer) As IOTDP
        Dim sSource As String = String.Empty
        Dim dNewDate() As Date
        Dim dNewCloseDate() As Date
        Dim fNewOpen() As Single
        Dim fNewHigh() As Single
        Dim fNewLow() As Single
        Dim fNewClose() As Single
        Dim fNewVolume() As Single
        Dim fNewOpenInt() As Single
        Dim fArrPairRatio() As Single
        Dim oData As CDP
        Dim nNewTBO() As Integer
        Dim dLastOptionChainSort As Date

        Try
            oData = New CDP
            moDataLock.AcquireReaderLock(TIMEOUT)

            Try
                ' Recalc last sort on original and copy last sort params to the copy.
                SortOptionChain(False)
                oData.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, mdTickSize, moPeriod, moTradePeriodPC, moDPMgr, moCOTCmdtyData, moSeasonalityData, False)
                oData.InitialSize = mnInitialSize
                oData.ProfitData = moProfitData
                oData.OptionData = moOptionData
                oData.mdLastOptionChainSorted = mdLastOptionChainSorted
                oData.mfLastOptionSortPrice = mfLastOptionSortPrice
                oData.mfOptionStrikeIncrement = mfOptionStrikeIncrement

                If nNumRec > mlNumRec Then
                    nNumRec = mlNumRec
                End If

                ' These are new arrays, so later changes to this instance's bars do not reach the
                ' copy. The close-date array is created only for non-time-based periods, matching
                ' the source.
                ReDim dNewDate(nNumRec - 1)
                If Not moPeriod Is Nothing AndAlso _
                        Not moPeriod.TimeBased Then
                    ReDim dNewCloseDate(nNumRec - 1)
                End If
                ReDim nNewTBO(nNumRec - 1)
                ReDim fNewOpen(nNumRec - 1)
                ReDim fNewHigh(nNumRec - 1)
                ReDim fNewLow(nNumRec - 1)
                ReDim fNewClose(nNumRec - 1)
                ReDim fNewVolume(nNumRec - 1)
                ReDim fNewOpenInt(nNumRec - 1)
                ReDim fArrPairRatio(nNumRec - 1)

                ' If any listed source array is missing, the copy keeps zero prices and default
                ' dates instead of copying.
                If Not madDate Is Nothing AndAlso _
                        Not malTBO Is Nothing AndAlso _
                        Not mafOpen Is Nothing AndAlso _
                        Not mafHigh Is Nothing AndAlso _
                        Not mafLow Is Nothing AndAlso _
                        Not mafClose Is Nothing AndAlso _
                        Not mafVolume Is Nothing AndAlso _
                        Not mafOpenInt Is Nothing Then

                    Array.Copy(madDate, dNewDate, nNumRec)
                    If Not moPeriod Is Nothing AndAlso _
                            Not moPeriod.TimeBased Then
                        Array.Copy(madCloseDate, dNewCloseDate, nNumRec)
                    End If
                    Array.Copy(malTBO, nNewTBO, nNumRec)
                    Array.Copy(mafOpen, fNewOpen, nNumRec)
                    Array.Copy(mafHigh, fNewHigh, nNumRec)
                    Array.Copy(mafLow, fNewLow, nNumRec)
                    Array.Copy(mafClose, fNewClose, nNumRec)
                    Array.Copy(mafVolume, fNewVolume, nNumRec)
                    Array.Copy(mafOpenInt, fNewOpenInt, nNumRec)
                End If
                ' Pair and spread settings are carried only for stock spreads. The two component
                ' data objects and the weights are passed as they stand. The ratios are copied
                ' into a new array cut to nNumRec.
                If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then
                    oData.PairDP1 = moDp1
                    oData.PairDP2 = moDP2
                    oData.RightEdgePairWeight1 = mfPairWt1
                    oData.RightEdgePairWeight2 = mfPairWt2
                    oData.IsPairTrader = mbPairTrader

                    oData.SpreadOperation = mnSpreadoperator


                    If Not mafRatios Is Nothing Then
                        Array.Copy(mafRatios, fArrPairRatio, nNumRec)
                        oData.SetArrPairRatio(fArrPairRatio)
                    End If

                End If
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
            ' The sort time is saved before SetPriceArr and restored after it, so the copy keeps
            ' the value taken from the source whatever loading the prices does to it.
            dLastOptionChainSort = oData.mdLastOptionChainSorted
            oData.SetPriceArr(nNumRec, fNewOpen, fNewHigh, fNewLow, fNewClose, fNewVolume, dNewDate, fNewOpenInt)
            oData.mdLastOptionChainSorted = dLastOptionChainSort

            If Not moPeriod Is Nothing AndAlso _
                    Not moPeriod.TimeBased Then
                ' Assigned straight to the field, because SetPriceArr takes no close dates.
                oData.madCloseDate = dNewCloseDate
            End If
            ' The copy's TBO array is set after the prices so it pairs with the bars just loaded.
            oData.SetArrTBO(nNewTBO)
            ' The copy's derived values are computed from bar 0 across the whole copied range.
            oData.UpdateCalculations(0)
            Return oData
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Function
    ''' <summary>
    ''' Works like Copy(nNumRec) but takes the newest nNumRec bars. With 500 bars and nNumRec 100,
    ''' it copies source indices 400 to 499 into 0 to 99. It does not re-sort the option chain or
    ''' copy option data, sort settings or pair and spread data. It also passes True as the last
    ''' Initialize argument, where Copy passes False.
    ''' </summary>
    Public Function CopyLastNumRec(ByVal nNumRec As Integer) As IOTDP
        Dim sSource As String = String.Empty
        Dim dNewDate() As Date
        Dim dNewCloseDate() As Date
        Dim fNewOpen() As Single
        Dim fNewHigh() As Single
        Dim fNewLow() As Single
        Dim fNewClose() As Single
        Dim fNewVolume() As Single
        Dim fNewOpenInt() As Single
        Dim oData As CDP
        Dim nNewTBO() As Integer
        Dim dLastOptionChainSort As Date

        Try
            oData = New CDP
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                oData.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, mdTickSize, moPeriod, moTradePeriodPC, moDPMgr, moCOTCmdtyData, moSeasonalityData, True)
                oData.InitialSize = mnInitialSize
                oData.ProfitData = moProfitData

                If nNumRec > mlNumRec Then
                    nNumRec = mlNumRec
                End If

                ReDim dNewDate(nNumRec - 1)
                If Not moPeriod Is Nothing AndAlso _
                        Not moPeriod.TimeBased Then
                    ReDim dNewCloseDate(nNumRec - 1)
                End If
                ReDim nNewTBO(nNumRec - 1)
                ReDim fNewOpen(nNumRec - 1)
                ReDim fNewHigh(nNumRec - 1)
                ReDim fNewLow(nNumRec - 1)
                ReDim fNewClose(nNumRec - 1)
                ReDim fNewVolume(nNumRec - 1)
                ReDim fNewOpenInt(nNumRec - 1)

                If Not madDate Is Nothing AndAlso _
                        Not malTBO Is Nothing AndAlso _
                        Not mafOpen Is Nothing AndAlso _
                        Not mafHigh Is Nothing AndAlso _
                        Not mafLow Is Nothing AndAlso _
                        Not mafClose Is Nothing AndAlso _
                        Not mafVolume Is Nothing AndAlso _
                        Not mafOpenInt Is Nothing Then

                    ' The offset mlNumRec - nNumRec cannot exceed the source length, because
                    ' nNumRec was clamped to mlNumRec above.
                    Array.Copy(madDate, mlNumRec - nNumRec, dNewDate, 0, nNumRec)
                    If Not moPeriod Is Nothing AndAlso _
                            Not moPeriod.TimeBased Then
                        Array.Copy(madCloseDate, mlNumRec - nNumRec, dNewCloseDate, 0, nNumRec)
                    End If
                    Array.Copy(malTBO, mlNumRec - nNumRec, nNewTBO, 0, nNumRec)
                    Array.Copy(mafOpen, mlNumRec - nNumRec, fNewOpen, 0, nNumRec)
                    Array.Copy(mafHigh, mlNumRec - nNumRec, fNewHigh, 0, nNumRec)
                    Array.Copy(mafLow, mlNumRec - nNumRec, fNewLow, 0, nNumRec)
                    Array.Copy(mafClose, mlNumRec - nNumRec, fNewClose, 0, nNumRec)
                    Array.Copy(mafVolume, mlNumRec - nNumRec, fNewVolume, 0, nNumRec)
                    Array.Copy(mafOpenInt, mlNumRec - nNumRec, fNewOpenInt, 0, nNumRec)
                End If
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
            ' Uses the same save-and-restore of the sort time around SetPriceArr as Copy. Here the
            ' value comes from the new object's own initialization.
            dLastOptionChainSort = oData.mdLastOptionChainSorted
            oData.SetPriceArr(nNumRec, fNewOpen, fNewHigh, fNewLow, fNewClose, fNewVolume, dNewDate, fNewOpenInt)
            oData.mdLastOptionChainSorted = dLastOptionChainSort


            If Not moPeriod Is Nothing AndAlso _
                    Not moPeriod.TimeBased Then
                oData.madCloseDate = dNewCloseDate
            End If
            oData.SetArrTBO(nNewTBO)
            oData.UpdateCalculations(0)
            Return oData
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Function
    ''' <summary>
    ''' A plain accessor with no lock. Both copy methods pass this same object to Initialize.
    ''' </summary>
    Public Overrides Function COTCmdtyData() As CCOTCommodityDataBase
        Dim sSource As String = String.Empty

        Try
            Return moCOTCmdtyData
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Function
    ''' <summary>
    ''' Replaces the reference without taking the data lock.
    ''' </summary>
    Public Sub SetCOTCmdtyData(ByVal oData As CCOTCommodityDataBase)
        Dim sSource As String = String.Empty

        Try
            moCOTCmdtyData = oData
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Sub
    ''' <summary>
    ''' Removes the calculation keyed by its UniqueID under the writer lock, so removal cannot
    ''' interleave with ProcessDP or other writers.
    ''' </summary>
    Public Overrides Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)
        Dim sSource As String = String.Empty

        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mcolCalculations.Remove(oCalculation.UniqueID)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub
    Public Overrides Function SeasonalityData() As CSeasonalityBase
        Dim sSource As String = String.Empty

        Try
            Return moSeasonalityData
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Function
    ''' <summary>
    ''' Stores the seasonality object by reference without taking the data lock.
    ''' </summary>
    Public Sub SetSeasonalityData(ByVal oData As IOTSeasonalityData)
        Dim sSource As String = String.Empty

        Try
            moSeasonalityData = oData
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try


    End Sub
    ''' <summary>
    ''' Adopts the caller's array itself rather than a copy, so later writes through either
    ''' reference affect this instance. The change is recorded by setting the dirty flag and
    ''' stamping mdLastUpdated with the current time.
    ''' </summary>
    Public Overrides Sub SetArrTBO(ByRef alTBO() As Integer)
        Dim sSource As String = String.Empty

        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                malTBO = alTBO
                mbDirty = True
                mdLastUpdated = Date.Now
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub
#End Region
End Class
