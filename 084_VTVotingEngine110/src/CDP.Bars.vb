' Builds and maintains the parallel bar arrays of CDP: open, high, low, close, volume, dates,
' close dates, TBO offsets and the open-interest slot. Ticks priced in point-and-figure mode pass
' through ProcessTickPointAndFigure, which asks GetNumPointAndFigureBoxes for a box size and count
' and then extends the last column with UpdateExistingBar or opens a reversal column with
' CreateNewBar. Bulk bars enter through AddBarsToDP, which compacts and re-dates them in
' AdjustData and runs Calculate, then replaces or merges the stored arrays under the writer lock.
' mlNumRec is the count of valid entries in every array, which may be longer. Public members log
' native exceptions through modOTError instead of rethrowing.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenveLor
Imports VTReportingEngine110
Imports VelnoMex
Imports VTVotingEngineResource110
Imports VTVotingEngine110.modVotingEnginePublic
Imports VTVotingEngine110.modVotingEngine


Partial Public Class CDP
    Inherits COTDPBase
    Implements IDisposable

    ' Timeout constant Readerlock and Writerlock

    Private Sub ProcessTickPointAndFigure(ByVal dTime As Date, ByVal fPrice As Single, ByVal fVolume As Single, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)
        ' Handles one tick for a point-and-figure series. Each bar is one column: a column whose
        ' close is above its open rises, and any other column falls. Ticks that move less than one
        ' box change nothing. When such a tick is seen, its time is kept in mdOpenCalcDate so that
        ' a later reversal column is dated from when the move began.
        Dim fBoxSize As Single
        Dim nNumBoxes As Integer
        ' Defaults to the tick time. It is replaced by mdOpenCalcDate only when a reversal creates
        ' a new column.
        Dim dOpenCalcDateEx As Date = dTime ' If open calc date exists, it will be used

        ' No column exists yet, so one single-price bar is created and its box size is stored in
        ' the open-interest slot.
        If mlNumRec = 0 Then
            If mnCalcParamUnit = enuPriceUnit.enuPriceUnitPoints Then
                ' The first bar is floored to a multiple of the box size, but never below 0.01.
                ' Example: price 103.7 with 5 gives 100.
                Call CreateNewBar(CSng(Math.Max(Math.Floor(fPrice / mfCalcParam) * mfCalcParam, 0.01)), fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
                ' In points mode the box size is the fixed parameter. It is kept on the bar so
                ' later ticks in the same direction reuse it.
                mafOpenInt(0) = mfCalcParam
            Else
                ' Receives the box count, which is not used; on the first tick both prices are
                ' equal, so the count is always 0.
                Dim nOutNumBoxes As Integer = 0
                ' The reversing path is used to get a box size from the configured unit. With no
                ' bars yet, percent mode uses this tick's price: price 200 and parameter 2 gives a
                ' box of 4. The return value is False here anyway, because the two prices match.
                Call GetNumPointAndFigureBoxes(dTime, fPrice, fPrice, True, fBoxSize, nOutNumBoxes)
                ' fBoxSize stays 0 when the ATR lookup fails, because GetNumPointAndFigureBoxes
                ' returns before assigning it. In that case no bar is made.
                If fBoxSize = 0 Then GoTo NoNewBar
                Call CreateNewBar(fPrice, fVolume, dTime, dTime, bProcessDP, nNumBarsAdded)
                mafOpenInt(0) = fBoxSize
            End If
        Else
            ' The last column's close is the reference level for both extension and reversal.
            Dim fPrevClose As Single = mafClose(mlNumRec - 1)
            Dim fNewPrice As Single
            ' A first bar has open equal to close, so it is handled as a falling column.
            If mafClose(mlNumRec - 1) > mafOpen(mlNumRec - 1) Then
                If fPrice > fPrevClose Then ' UP day
                    ' bReversing False reuses the box size stored on the last bar. The call
                    ' returns False when the move is under one whole box.
                    If Not GetNumPointAndFigureBoxes(dTime, fPrice, fPrevClose, False, fBoxSize, nNumBoxes) Then
                        ' Price hasn't changed enough for the next box
                        If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                        Exit Sub
                    End If
                    ' The close advances by whole boxes only. With a previous close of 100, box 5
                    ' and price 113, the count is 2 and the new close is 110.
                    UpdateExistingBar(dTime, mafClose(mlNumRec - 1) + nNumBoxes * fBoxSize, fVolume)
                    ' The move completed, so no pending start time remains.
                    Me.mdOpenCalcDate = Nothing
                ElseIf fPrice < fPrevClose Then ' Down reversal day
                    ' bReversing True recomputes the box size. In percent mode it is based on the
                    ' last close rather than on the stored size.
                    If Not GetNumPointAndFigureBoxes(dTime, fPrice, fPrevClose, True, fBoxSize, nNumBoxes) Then
                        ' Price hasn't changed enough for the reversal box
                        If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                        Exit Sub
                    End If
                    ' mfUserParam1 is the reversal threshold in boxes. With a threshold of 3, box
                    ' 5 and a close of 110, price 97 gives floor(13/5) = 2 boxes and no column,
                    ' while price 95 gives 3.
                    If nNumBoxes < Me.mfUserParam1 Then
                        ' We've already changed direction but haven't reversed above the threshold
                        If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                        Exit Sub
                    Else
                        ' The new falling column starts one box below the prior close. With close
                        ' 110, box 5 and 3 boxes: open and high are 105, low and close are 90.
                        fNewPrice = mafClose(mlNumRec - 1) - fBoxSize
                        ' Dates the new column from the first tick that started the pending move,
                        ' if one was recorded.
                        If mdOpenCalcDate <> Nothing Then dOpenCalcDateEx = mdOpenCalcDate ' If open calc date exists, it will be used
                        ' Open above close makes the next tick treat this column as falling.
                        Call CreateNewBar(fNewPrice, fNewPrice, fNewPrice - nNumBoxes * fBoxSize, fNewPrice - nNumBoxes * fBoxSize, fVolume, dOpenCalcDateEx, dTime, bProcessDP, nNumBarsAdded)
                        Me.mdOpenCalcDate = Nothing
                    End If
                Else ' NEVER change direction on the close price
                    ' A tick equal to the previous close changes no bar. It only starts the
                    ' pending time if none is set.
                    If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                    Exit Sub
                End If
            Else
                If fPrice < fPrevClose Then ' DOWN day
                    If Not GetNumPointAndFigureBoxes(dTime, fPrice, fPrevClose, False, fBoxSize, nNumBoxes) Then
                        ' Price hasn't changed enough for the next box
                        If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                        Exit Sub
                    End If
                    ' A falling column moves its close down by whole boxes. UpdateExistingBar
                    ' lowers the low to match.
                    UpdateExistingBar(dTime, mafClose(mlNumRec - 1) - nNumBoxes * fBoxSize, fVolume)
                    Me.mdOpenCalcDate = Nothing
                ElseIf fPrice > fPrevClose Then ' Up reversal day
                    If Not GetNumPointAndFigureBoxes(dTime, fPrice, fPrevClose, True, fBoxSize, nNumBoxes) Then
                        ' Price hasn't changed enough for the reversal box
                        If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                        Exit Sub
                    End If
                    ' Same threshold rule as for a falling reversal, mirrored for a rise.
                    If nNumBoxes < Me.mfUserParam1 Then
                        ' We've already changed direction but haven't reversed above the threshold
                        If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                        Exit Sub
                    Else
                        ' The new rising column starts one box above the prior close. With close
                        ' 90, box 5 and 3 boxes: open and low are 95, high and close are 110.
                        fNewPrice = mafClose(mlNumRec - 1) + fBoxSize
                        If mdOpenCalcDate <> Nothing Then dOpenCalcDateEx = mdOpenCalcDate ' If open calc date exists, it will be used
                        Call CreateNewBar(fNewPrice, fNewPrice + nNumBoxes * fBoxSize, fNewPrice, fNewPrice + nNumBoxes * fBoxSize, fVolume, dOpenCalcDateEx, dTime, bProcessDP, nNumBarsAdded)
                        Me.mdOpenCalcDate = Nothing
                    End If
                Else ' NEVER change direction on the close price
                    ' A tick equal to the previous close is ignored apart from the pending start
                    ' time.
                    If Me.mdOpenCalcDate = Nothing Then mdOpenCalcDate = dTime
                    Exit Sub
                End If
            End If
            ' CreateNewBar zeroes the open-interest slot, so the box size is written back here.
            ' The next call with bReversing False depends on this value.
            mafOpenInt(mlNumRec - 1) = fBoxSize
        End If

' Reached only when the first tick yields no usable box size; nothing is stored.
NoNewBar:

    End Sub

    ''' <summary>
    ''' Returns True when the distance between the two prices spans at least one whole box, and
    ''' gives back the box size and count. The reversing or first-bar path derives the size from the
    ''' unit (points, percent or ATR times mfCalcParam). Any other call reads the size stored in the
    ''' last bar's open-interest slot, so it needs mlNumRec &gt; 0.
    ''' </summary>
    Private Function GetNumPointAndFigureBoxes(ByVal dTime As Date, ByVal fClose As Single, ByVal fPrevClose As Single, ByVal bReversing As Boolean, ByRef fBoxSize As Single, ByRef nNumBoxes As Integer) As Boolean

        If bReversing Then
            Select Case Me.mnCalcParamUnit
                Case enuPriceUnit.enuPriceUnitPoints
                    fBoxSize = Me.mfCalcParam
                Case enuPriceUnit.enuPriceUnitPercent
                    ' With no bars yet, percent mode scales the current price instead of a prior
                    ' close.
                    If mlNumRec = 0 Then
                        fBoxSize = fClose * Me.mfCalcParam / 100.0!
                    Else
                        fBoxSize = mafClose(mlNumRec - 1) * Me.mfCalcParam / 100.0!
                    End If
                Case enuPriceUnit.enuPriceUnitATR
                    Dim fATR As Single
                    Dim nBarNum As Integer
                    Dim oBaseDP As CNSDPBase
                    ' ATR is read from a related series. Tick-based periods use a 1-minute series;
                    ' other periods use their own base periodicity and compression.
                    If Me.moPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
                        oBaseDP = Me.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodMinutes, 1)
                    Else
                        oBaseDP = Me.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, Me.moPeriod.BasePeriodicity, Me.moPeriod.BaseCompression)
                    End If
                    ' A missing series, a date outside it, or an unusable ATR returns False
                    ' without setting fBoxSize.
                    If oBaseDP Is Nothing Then Return False
                    nBarNum = oBaseDP.FindRecordByDate(dTime)
                    If (nBarNum < 0) Or (nBarNum >= oBaseDP.NumRec) Then Return False
                    fATR = oBaseDP.ATREx(nBarNum, Me.mnCalcATRPeriods)
                    ' Single.MinValue is treated as "no ATR available", like zero or negative
                    ' values.
                    If (fATR <= 0) Or (fATR = Single.MinValue) Then Return False
                    ' Example: parameter 2 and an ATR of 1.5 give a box of 3.
                    fBoxSize = Me.mfCalcParam * fATR

                Case Else
                    ' Any unit other than the three handled ones throws.
                    Throw New ApplicationException("Invalid period parameter: Unit=" & Me.mnCalcParamUnit.ToString)
            End Select
        Else : fBoxSize = mafOpenInt(mlNumRec - 1)
        End If
        ' A zero or negative box size would divide by zero in the next step, so it counts as no
        ' box.
        If fBoxSize <= 0 Then Return False
        ' Only whole boxes count, and direction is ignored: a gap of 13 with box 5 gives 2.
        nNumBoxes = CInt(Math.Floor(Math.Abs(fClose - fPrevClose) / fBoxSize))
        Return (nNumBoxes > 0)
    End Function

    ''' <summary>
    ''' Appends a bar whose open, high, low and close are all one price. It grows the arrays when
    ''' needed and, if asked, runs ProcessDP on the new data.
    ''' </summary>
    Private Sub CreateNewBar(ByVal fPrice As Single, ByVal fVolume As Single, ByVal dOpenTime As Date, ByVal dCloseTime As Date, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)

        ' Check that a bar doesn't already exist for the same time
        If mlNumRec > 0 Then
            ' Only the last bar is compared. A repeated open time is moved 1 ms later so
            ' consecutive bars keep distinct dates.
            If Me.madDate(mlNumRec - 1) = dOpenTime Then
                dOpenTime = dOpenTime.AddMilliseconds(1)
            End If
        End If

        ' The arrays grow to mlNumRec + 32 entries when they are empty or when at most one free
        ' slot remains. For example, length 32 with 31 bars triggers growth.
        If (mlNumRec <= 0) OrElse (mlNumRec + 1 >= mafOpen.Length) Then
            ResizeArrays(True, mlNumRec + 32)
        End If

        mlNumRec += 1
        nNumBarsAdded += 1
        mafOpen(mlNumRec - 1) = fPrice
        mafHigh(mlNumRec - 1) = fPrice
        mafLow(mlNumRec - 1) = fPrice
        mafClose(mlNumRec - 1) = fPrice
        mafVolume(mlNumRec - 1) = fVolume
        madDate(mlNumRec - 1) = dOpenTime
        If Me.moPeriod IsNot Nothing Then
            ' Close dates are stored only for periods that are not time-based.
            If Not Me.moPeriod.TimeBased Then Me.madCloseDate(mlNumRec - 1) = dCloseTime
        End If
        ' Starts at zero; the point-and-figure caller writes the box size here afterwards.
        mafOpenInt(mlNumRec - 1) = 0
        If bProcessDP Then
            ' Processing starts at the bar before the new one, clamped to index 0 when this is the
            ' first bar.
            Call ProcessDP(True, True, Math.Max(0, mlNumRec - 2), False)
        End If

    End Sub

    ''' <summary>
    ''' Same as the single-price overload, but it takes full open, high, low and close values; the
    ''' growth, date and ProcessDP rules are the same.
    ''' </summary>
    Private Sub CreateNewBar(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal dOpenTime As Date, ByVal dCloseTime As Date, ByVal bProcessDP As Boolean, ByRef nNumBarsAdded As Integer)

        ' Check that a bar doesn't already exist for the same time
        If mlNumRec > 0 Then
            If Me.madDate(mlNumRec - 1) = dOpenTime Then
                dOpenTime = dOpenTime.AddMilliseconds(1)
            End If
        End If

        If (mlNumRec <= 0) OrElse (mlNumRec + 1 >= mafOpen.Length) Then
            ResizeArrays(True, mlNumRec + 32)
        End If

        mlNumRec += 1
        nNumBarsAdded += 1
        mafOpen(mlNumRec - 1) = fOpen
        mafHigh(mlNumRec - 1) = fHigh
        mafLow(mlNumRec - 1) = fLow
        mafClose(mlNumRec - 1) = fClose
        mafVolume(mlNumRec - 1) = fVolume
        madDate(mlNumRec - 1) = dOpenTime
        If Me.moPeriod IsNot Nothing Then
            If Not Me.moPeriod.TimeBased Then Me.madCloseDate(mlNumRec - 1) = dCloseTime
        End If
        mafOpenInt(mlNumRec - 1) = 0
        If bProcessDP Then
            Call ProcessDP(True, True, Math.Max(0, mlNumRec - 2), False)
        End If

    End Sub

    ''' <summary>
    ''' Folds a tick into the last bar: it widens high and low, sets the close, adds the volume and
    ''' updates the close date. It requires mlNumRec &gt; 0.
    ''' </summary>
    Private Sub UpdateExistingBar(ByVal dTime As Date, ByVal fPrice As Single, ByVal fVolume As Single)
        ' Bad-tick filtering applies only when the period is not calculated. FilterTick may
        ' replace fPrice with the last close before it is applied.
        If (mbFilterBadTicks) AndAlso (Not Me.moPeriod.Calculated) Then Me.FilterTick(fPrice)
        If fPrice > mafHigh(mlNumRec - 1) Then mafHigh(mlNumRec - 1) = fPrice
        If fPrice < mafLow(mlNumRec - 1) Then mafLow(mlNumRec - 1) = fPrice
        mafClose(mlNumRec - 1) = fPrice
        mafVolume(mlNumRec - 1) += fVolume
        If Me.moPeriod IsNot Nothing Then
            If Not Me.moPeriod.TimeBased Then Me.madCloseDate(mlNumRec - 1) = dTime
        End If
    End Sub

    ''' <summary>
    ''' Overwrites every field of the last bar. Volume is replaced, not added.
    ''' </summary>
    Private Sub UpdateExistingBar(ByVal dTime As Date, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single)
        mafOpen(mlNumRec - 1) = fOpen
        mafHigh(mlNumRec - 1) = fHigh
        mafLow(mlNumRec - 1) = fLow
        mafClose(mlNumRec - 1) = fClose
        mafVolume(mlNumRec - 1) = fVolume
        If Me.moPeriod IsNot Nothing Then
            If Not Me.moPeriod.TimeBased Then Me.madCloseDate(mlNumRec - 1) = dTime
        End If
    End Sub

    ''' <summary>
    ''' Replaces a price that lies outside a band around the last bar with that bar's close. The
    ''' band runs from half the low to one and a half times the high. For negative values the
    ''' factors are swapped so the band still widens. Example: high 100 and low 80 give 40 to 150,
    ''' so a tick of 160 becomes the last close.
    ''' </summary>
    Private Sub FilterTick(ByRef fPrice As Single)
        moDataLock.AcquireReaderLock(TIMEOUT)
        Try
            Dim fHigh, fLow As Single

            If mafHigh(mlNumRec - 1) < 0 Then
                fHigh = mafHigh(mlNumRec - 1) * 0.5!
            Else
                fHigh = mafHigh(mlNumRec - 1) * 1.5!
            End If
            If mafLow(mlNumRec - 1) < 0 Then
                fLow = mafLow(mlNumRec - 1) * 1.5!
            Else
                fLow = mafLow(mlNumRec - 1) * 0.5!
            End If
            ' fPrice is ByRef, so the caller sees the substituted close.
            If (fPrice > fHigh) Or (fPrice < fLow) Then fPrice = mafClose(mlNumRec - 1)
        Finally
            moDataLock.ReleaseReaderLock()
        End Try
    End Sub


#Region " Interface methods "

    ''' <summary>
    ''' Returns the stored name. If a native exception is filtered and logged, the getter falls
    ''' through and returns Nothing.
    ''' </summary>
    Public Overloads Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msName
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as Name, for the group string.
    ''' </summary>
    Public Overloads Property Group() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msGroup
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msGroup = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps only the newest lNumRec bars by shifting them to the front of every array. Example:
    ''' with 10 bars and lNumRec 4, nDelta is 6 and bars 6 to 9 move to 0 to 3. It returns False
    ''' when nothing would be removed.
    ''' </summary>
    Public Overloads Function ReduceData(ByVal lNumRec As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try

                If lNumRec >= mlNumRec Then Return False

                Dim nDelta As Integer = mlNumRec - lNumRec
                Dim k As Integer
                For k = 0 To (lNumRec - 1)
                    mafOpen(k) = mafOpen(k + nDelta)
                    mafHigh(k) = mafHigh(k + nDelta)
                    mafLow(k) = mafLow(k + nDelta)
                    mafClose(k) = mafClose(k + nDelta)
                    mafVolume(k) = mafVolume(k + nDelta)
                    madDate(k) = madDate(k + nDelta)
                    ' For periods that are not time-based, TBO values become plain indexes and
                    ' close dates move with the bars. Otherwise the TBO values are shifted
                    ' unchanged.
                    If Me.moPeriod IsNot Nothing AndAlso Not Me.moPeriod.TimeBased Then
                        malTBO(k) = k
                        madCloseDate(k) = madCloseDate(k + nDelta)
                    Else
                        malTBO(k) = malTBO(k + nDelta)
                    End If
                    mafOpenInt(k) = mafOpenInt(k + nDelta)
                Next k
                mlNumRec = lNumRec
                ResizeArrays(True, lNumRec)
                mdLastUpdated = Date.Now
                Return True

            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds loaded bars and returns the net change in bar count. That can be 0 when only the last
    ''' bar was replaced, or when it exits early or an exception is logged.
    ''' </summary>
    Public Overloads Overrides Function AddBarsToDP(ByVal nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single, ByVal bAdjustDailyData As Boolean, ByVal bUseRawData As Boolean) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer

        Try
            ' Stored before the lock is taken, so it is set even when the call exits early.
            mbAdjustDailyData = bAdjustDailyData
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If nNumBars <= 0 Or Me.moPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Or Me.moPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Or Me.moPeriod.Compression <= 0 Then Exit Function

                ' Filled by AdjustData with one offset per kept bar.
                Dim alTBO(nNumBars - 1) As Integer
                AdjustData(nNumBars, afOpen, afHigh, afLow, afClose, afVolume, adDate, alTBO, bAdjustDailyData, bUseRawData)
                ' AdjustData lowers nNumBars to the bars it kept; if none survive, nothing is
                ' stored.
                If nNumBars <= 0 Then Exit Function

                Dim adCloseDate() As Date
                If Not Calculate(Me.moPeriod.NumBarsToLoad, nNumBars, afOpen, afHigh, afLow, afClose, afVolume, _
                                 afOpenInt, adDate, adCloseDate, alTBO) Then Exit Function

                Dim nOldNumRec As Integer = mlNumRec 'original NumRec
                Dim bAppend As Boolean
                Dim nNumReplacements As Integer
                ' bAppend is True when there is no data yet, or when the new data starts before
                ' the stored first bar. In both cases the stored arrays are replaced wholesale.
                If mlNumRec <= 0 Then
                    bAppend = True
                Else
                    If adDate(0) < madDate(0) Then bAppend = True
                End If

                If bAppend Then

                    ' The DP is empty, or the new bar is before our first bar
                    nNumReplacements = nNumBars
                    If nNumBars < mlNumRec Then mlNumRec = nNumBars

                    ' Arrays are reference types, so the caller's arrays become this object's
                    ' storage. Their length may exceed nNumBars, and mlNumRec bounds the valid
                    ' range.
                    mafOpen = afOpen
                    mafHigh = afHigh
                    mafLow = afLow
                    mafClose = afClose
                    mafVolume = afVolume
                    madDate = adDate
                    madCloseDate = adCloseDate
                    malTBO = alTBO
                    mafOpenInt = afOpenInt
                    mlNumRec = nNumBars

                Else
                    Dim k As Integer
                    ' Makes room for every incoming bar before merging.
                    ResizeArrays(True, mlNumRec + nNumBars)

                    For k = 0 To nNumBars - 1

                        ' mlNumRec + nNumReplacements - 1 is the current last bar, counting bars
                        ' appended in this loop. Example: 5 stored bars ending at D5, with
                        ' incoming D5, D6, D7. D5 overwrites index 4, D6 and D7 go to 5 and 6,
                        ' nNumReplacements ends at 2 and mlNumRec becomes 7.
                        If adDate(k) = madDate(mlNumRec + nNumReplacements - 1) Then
                            ' New bar is for the same period as the last bar in the DP. Replace the last
                            ' DP bar with the last bar in our array.
                            mafOpen(mlNumRec + nNumReplacements - 1) = afOpen(k)
                            mafHigh(mlNumRec + nNumReplacements - 1) = afHigh(k)
                            mafLow(mlNumRec + nNumReplacements - 1) = afLow(k)
                            mafClose(mlNumRec + nNumReplacements - 1) = afClose(k)
                            mafVolume(mlNumRec + nNumReplacements - 1) = afVolume(k)
                            If Me.moPeriod IsNot Nothing AndAlso Not Me.moPeriod.TimeBased Then madCloseDate(mlNumRec + nNumReplacements - 1) = adCloseDate(k)
                            mafOpenInt(mlNumRec + nNumReplacements - 1) = afOpenInt(k)
                            malTBO(mlNumRec + nNumReplacements - 1) = alTBO(k)
                        ElseIf adDate(k) > madDate(mlNumRec + nNumReplacements - 1) Then
                            ' New bar comes after last bar in DP
                            mafOpen(mlNumRec + nNumReplacements) = afOpen(k)
                            mafHigh(mlNumRec + nNumReplacements) = afHigh(k)
                            mafLow(mlNumRec + nNumReplacements) = afLow(k)
                            mafClose(mlNumRec + nNumReplacements) = afClose(k)
                            mafVolume(mlNumRec + nNumReplacements) = afVolume(k)
                            madDate(mlNumRec + nNumReplacements) = adDate(k)
                            If Me.moPeriod IsNot Nothing Then
                                If Not Me.moPeriod.TimeBased Then madCloseDate(mlNumRec + nNumReplacements) = adCloseDate(k)
                            End If
                            mafOpenInt(mlNumRec + nNumReplacements) = afOpenInt(k)
                            malTBO(mlNumRec + nNumReplacements) = alTBO(k)
                            nNumReplacements += 1
                        Else
                            ' The new bar is a bar already in the DP for a bar that has already completed. Ignore it.
                            goRTTracing.TraceVerbose("{0}: Date already exists in DP (past date), data ignored (DateReceived={1}, LastDPDate={2})", msSymbol, adDate(k), madDate(mlNumRec + nNumReplacements - 1))
                        End If
                    Next k


                    ' Only appended bars raise the count; a replacement reuses the last slot.
                    mlNumRec += nNumReplacements
                End If

                mdLastOptionChainSorted = Nothing ' Reset the SortOptionChain flag to false, the option chain data will need to be resorted on next read

                ' Calculate OptionBaseStrike and OptionStrikeIncrement
                If mlNumRec > 0 Then
                    ' Strike values are derived from the latest close.
                    Call CalculateBaseStrikeAndIncrement(mafClose(mlNumRec - 1), True, True, Nothing, mfOptionStrikeIncrement)
                Else : mfOptionStrikeIncrement = Nothing
                End If

                ' Processing starts at the first appended bar. A call that only replaced the last
                ' bar gives 0 and skips it, and raw data is never processed here.
                If (nNumReplacements > 0) And (Not bUseRawData) Then Call ProcessDP(False, True, mlNumRec - nNumReplacements, False)

                ' Trade period patterns removed daily date gaps, so we may have to renumber the transaction bar offsets
                If CPeriod.IsNonTimeBased(Me.moPeriod.Periodicity) Then
                    For i = 0 To mlNumRec - 1
                        malTBO(i) = i
                    Next i
                End If

                mdLastUpdated = Date.Now
                Return mlNumRec - nOldNumRec

            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Compacts the input arrays in place. Each bar's date is checked against a trade-period
    ''' object, and midnight daily dates are optionally moved. Bars that map to the same TBO as the
    ''' previous kept bar are merged, and bars whose TBO goes backwards are dropped. Survivors are
    ''' written to the front, and nNumBars returns how many were kept.
    ''' </summary>
    Public Sub AdjustData(ByRef nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef alTBO() As Integer, ByVal bAdjustDailyData As Boolean, ByVal bUseRawData As Boolean)
        Dim sNativeInfo As String = String.Empty
        Dim bAdd As Boolean
        Dim dDate As Date
        Dim dAdjustedDate As Date
        Dim nNumRec As Integer
        Dim nOut As Integer
        Dim oTradePeriodPC As INSTradePeriodPC

        Try
            ' The object's own moTradePeriodPC is used when the period is time-based or matches
            ' its base. Otherwise a reference is fetched for the base periodicity, or for 1-minute
            ' bars when the base is ticks.
            If Me.moPeriod.TimeBased OrElse (Me.moPeriod.Periodicity = Me.moPeriod.BasePeriodicity AndAlso _
                Me.moPeriod.Compression = Me.moPeriod.BaseCompression) Then
                oTradePeriodPC = moTradePeriodPC
            ElseIf Me.moPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
                oTradePeriodPC = goTradePeriodMgr.GetReference("", Me.msCountry, Me.msExchange, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, Nothing)
            Else
                oTradePeriodPC = goTradePeriodMgr.GetReference( _
                    "", Me.msCountry, Me.msExchange, Me.moPeriod.BasePeriodicity, Me.moPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, Nothing)
            End If

            For i As Integer = 0 To nNumBars - 1
                bAdd = True

                If Not bUseRawData Then

                    ' For RTPADS, we sometimes get closes.  In these cases skip the next part of code which determines the TBO and date

                    If bAdjustDailyData Then
                        ' Adjust the daily data to the correct dates based on the trade patterns of the contract
                        ' The checks in here shouldn't be also done in DeterminePeriodCodes
                        If Not CPeriod.IsIntradayPeriodicity(Me.moPeriod.BasePeriodicity) Then

                            ' Only dates exactly at midnight on a non-intraday base are moved. A
                            ' date the trade period rejects is dropped.
                            If adDate(i).TimeOfDay.Ticks = 0 Then ' Always adjust date to close of day (for daily dates only)
                                If oTradePeriodPC.AdjustDailyDate(adDate(i), False, dAdjustedDate) Then
                                    adDate(i) = dAdjustedDate
                                Else
                                    bAdd = False
                                End If
                            End If

                        End If
                    End If
                End If

                If bAdd Then
                    ' Raw data skips validation; the TBO is the 1-based input index and the date
                    ' is kept.
                    If bUseRawData Then
                        nOut = i + 1
                        dDate = adDate(i)
                    End If
                    ' ValidateDate supplies the normalised date in dDate and the offset in nOut. A
                    ' False result drops the bar.
                    If (Not bUseRawData) AndAlso (Not oTradePeriodPC.ValidateDate(adDate(i), -1, dDate, nOut)) Then
                        bAdd = False
                    Else
                        If nNumRec > 0 Then
                            ' A bar with the same offset as the previous kept bar is merged into
                            ' it. That bar keeps its open, takes the new date and close, widens
                            ' high and low, and adds the volume.
                            If nOut = alTBO(nNumRec - 1) Then
                                ' If there are both a sibling and daily close then we replace the daily date with the sibling date
                                ' The code in DeterminePeriodCodes actually has to check for this because sometimes we only have
                                ' a sibling without a preceding daily date.  In this case, we must change the date to the sibling
                                adDate(nNumRec - 1) = dDate
                                If afHigh(i) > afHigh(nNumRec - 1) Then afHigh(nNumRec - 1) = afHigh(i)
                                If afLow(i) < afLow(nNumRec - 1) Then afLow(nNumRec - 1) = afLow(i)
                                afVolume(nNumRec - 1) += afVolume(i)
                                afClose(nNumRec - 1) = afClose(i)
                                bAdd = False
                            ElseIf nOut <= alTBO(nNumRec - 1) Then
                                ' alTBO should be strictly increasing.  Otherwise there's a problem
                                bAdd = False
                            End If
                        End If
                        If bAdd Then
                            ' nNumRec never exceeds i, so each source bar is read before its slot
                            ' can be overwritten. With bar 1 dropped, bar 2 is copied to index 1.
                            adDate(nNumRec) = dDate
                            alTBO(nNumRec) = nOut
                            afOpen(nNumRec) = afOpen(i)
                            afHigh(nNumRec) = afHigh(i)
                            afLow(nNumRec) = afLow(i)
                            afClose(nNumRec) = afClose(i)
                            afVolume(nNumRec) = afVolume(i)
                            nNumRec += 1
                        End If
                    End If
                End If
            Next i
            ' The caller's count is lowered to the kept bars.
            nNumBars = nNumRec

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every bar from lStartRec to the end. A negative or out-of-range start does nothing.
    ''' Example: with 10 bars and start 7, 3 are removed and 7 remain.
    ''' </summary>
    Public Overloads Sub DeleteData(ByVal lStartRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim lNumDel As Integer

        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If lStartRec >= mlNumRec Or lStartRec < 0 Then Exit Sub
                lNumDel = mlNumRec - lStartRec
                If lNumDel <= 0 Then Exit Sub
                mlNumRec -= lNumDel
                ResizeArrays(True, mlNumRec)
                ' Runs from the new last bar so that bars derived from the removed data are also
                ' cleared.
                ProcessDP(False, False, mlNumRec - 1, False) ' To delete any derived bars created from this data
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Feeds each tick to ProcessTick in order and returns the highest bar number reported. It
    ''' returns -1 for invalid input and 0 if an exception is logged.
    ''' </summary>
    Public Overloads Function ProcessTicks(ByRef adTimes() As Date, ByRef afPrices() As Single, ByRef afVolume() As Single, ByVal nTicks As Integer) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nBarNum As Integer

        Try
            Dim nLastBarNum As Integer = -1

            If nTicks <= 0 Or Me.moPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Or Me.moPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Or Me.moPeriod.Compression <= 0 Then
                nLastBarNum = -1
                Return nLastBarNum
            End If

            For i As Integer = 0 To nTicks - 1
                ProcessTick(adTimes(i), afPrices(i), afVolume(i), True, False, nBarNum)
                ' Tracks a maximum, so a tick that reports an earlier bar does not lower the
                ' result.
                If nBarNum > nLastBarNum Then nLastBarNum = nBarNum
            Next i

            mdLastUpdated = Date.Now

            Return nLastBarNum

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the trade-period object that AdjustData uses for time-based periods and for periods
    ''' that match their base.
    ''' </summary>
    Public Sub UpdateTradePeriodPC(ByVal oTradePeriodPC As INSTradePeriodPC)
        Dim sNativeInfo As String = String.Empty
        Try
            moTradePeriodPC = oTradePeriodPC
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

End Class
