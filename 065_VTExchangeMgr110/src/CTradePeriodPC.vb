' Maps dates to trade bar offsets (TBOs) and back for one trade period at a given periodicity and
' compression, and passes the trade period's session, holiday and time-zone answers through
' INSTradePeriodPC. Bar dates are kept in the ascending array madDate, where index i stands for
' TBO mlFirstTBO + i. The first lookup fills the array through CalculateTBOInitial, and
' CreateDateFromOffset and CreateOffsetFromDate grow it forward or backward through CalculateTBO.
' UpdateDateBounds sets the accepted range mdMinDate..mdMaxDate, which most entry points check
' first. Initialize must run before any lookup, because it binds moTradePeriod and sizes the
' array; Refresh and Reset rebuild from the stored settings, and Terminate releases the array
' after notifying registered clients.
Option Strict On
Imports ZenveLor
Imports VelnoMex

Friend Class CTradePeriodPC
    Inherits CTradePeriodPCBase
    Implements INSTradePeriodPC

    ''' <summary>
    ''' Trade period that every calendar, session, holiday and time-zone question is passed to; set
    ''' by Initialize, Refresh and the TradePeriod setter, and set to Nothing by Terminate.
    ''' </summary>
    Dim moTradePeriod As CTradePeriod
    ''' <summary>
    ''' Number of slots in madDate, kept equal to the array length by Initialize,
    ''' CalculateTBOForward and CalculateTBOBackward; 0 after Terminate.
    ''' </summary>
    Dim mlCount As Integer
    ''' <summary>
    ''' Bar dates in strictly ascending order and in FixDateDST form, so callers compare them with
    ''' fixed dates; Array.BinarySearch depends on the ordering.
    ''' </summary>
    Dim madDate() As Date
    ''' <summary>
    ''' While False, the contents of madDate are not used for lookups, and the first lookup runs
    ''' CalculateTBOInitial.
    ''' </summary>
    Dim mbTBOInitialized As Boolean
    ''' <summary>
    ''' Earliest bar date reached by CalculateTBO, held without offset or DST fix, and the seed for
    ''' the next backward growth.
    ''' </summary>
    Dim mdStartDate As Date
    ''' <summary>
    ''' Latest bar date reached by CalculateTBO, held without offset or DST fix, and the seed and
    ''' counting start for the next forward growth.
    ''' </summary>
    Dim mdEndDate As Date
    ''' <summary>
    ''' TBO of madDate(0); CalculateTBOBackward lowers it by the number of bars it adds at the
    ''' bottom, so existing TBOs keep their dates.
    ''' </summary>
    Dim mlFirstTBO As Integer
    ''' <summary>
    ''' Index of the last bar found by ConvertDateToTBO's quick path, read and written under
    ''' SyncLock.
    ''' </summary>
    Dim mlLastIndex As Integer
    ''' <summary>
    ''' Lowest date the lookups accept, set by UpdateDateBounds in FixDateDST form.
    ''' </summary>
    Dim mdMinDate As Date
    ''' <summary>
    ''' Highest date for which bars are calculated, recomputed from the current time by
    ''' UpdateDateBounds.
    ''' </summary>
    Dim mdMaxDate As Date
    ''' <summary>
    ''' Cached result of CalcNumBarsPerYear; 0 means not yet computed.
    ''' </summary>
    Dim mlNumBarsPerYear As Integer

    ''' <summary>
    ''' Slot 0 starts at TBO 500000; bounds and bars stay empty until Initialize supplies a trade
    ''' period.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mlLastIndex = 0
        mdStartDate = New Date

        mdEndDate = New Date
        mdMinDate = New Date
        mdMaxDate = New Date
        mlFirstTBO = 500000
    End Sub

    ''' <summary>
    ''' Rebuilds through Refresh first and then empties the bounds; with mdMinDate back at the empty
    ''' date, the next UpdateDateBounds call recomputes the minimum instead of taking its early
    ''' exit, and until then the below-minimum checks pass every date.
    ''' </summary>
    Friend Overrides Sub Reset()
        Refresh(moTradePeriod)
        mbTBOInitialized = False
        mlLastIndex = 0
        mdStartDate = New Date

        mdEndDate = New Date
        mdMinDate = New Date
        mdMaxDate = New Date
        mlFirstTBO = 500000
    End Sub


    Public ReadOnly Property Periodicity() As ZenveLor.enuPeriodicity
        Get
            Periodicity = mnPeriodicity
        End Get
    End Property

    Public ReadOnly Property Compression() As Short
        Get
            Compression = mnCompression
        End Get
    End Property

    ''' <summary>
    ''' Base periodicity and compression are stored by Initialize and handed back to Initialize
    ''' unchanged by Refresh.
    ''' </summary>
    Public ReadOnly Property BasePeriodicity() As ZenveLor.enuPeriodicity Implements INSTradePeriodPC.BasePeriodicity
        Get
            BasePeriodicity = mnBasePeriodicity
        End Get
    End Property
    Public ReadOnly Property BaseCompression() As Short Implements INSTradePeriodPC.BaseCompression
        Get
            BaseCompression = mnBaseCompression
        End Get
    End Property

    ''' <summary>
    ''' These forwarding properties read moTradePeriod directly, so after Terminate sets it to
    ''' Nothing they raise a NullReferenceException.
    ''' </summary>
    Friend Overrides ReadOnly Property Country() As String
        Get
            Country = moTradePeriod.Country
        End Get
    End Property

    Friend Overrides ReadOnly Property Exchange() As String
        Get
            Exchange = moTradePeriod.Exchange
        End Get
    End Property

    Friend Overrides ReadOnly Property CalculatedTimeZone() As ZenveLor.enuNSTimeZone
        Get
            CalculatedTimeZone = moTradePeriod.CalculatedTimeZone
        End Get
    End Property
    Public ReadOnly Property HasOvernightSessions() As Boolean Implements INSTradePeriodPC.HasOvernightSessions
        Get
            HasOvernightSessions = moTradePeriod.HasOvernightSessions
        End Get
    End Property

    ''' <summary>
    ''' Setting this only swaps the reference; the bars and bounds keep the values computed for the
    ''' previous trade period until Refresh or Reset runs.
    ''' </summary>
    Public Property TradePeriod() As CTradePeriod
        Get
            TradePeriod = moTradePeriod
        End Get
        Set(ByVal Value As CTradePeriod)
            moTradePeriod = Value
        End Set
    End Property

    Public WriteOnly Property AllSessions() As Boolean
        Set(ByVal Value As Boolean)
            If moTradePeriod.AllSessions <> Value Then
            End If
        End Set

    End Property

    ''' <summary>
    ''' Used as the prefix of CalculateTBOInitial's log line; the numbers are the enum values, so a
    ''' periodicity value of 1 with compression 5 ends the text in " 1/5".
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            If moTradePeriod Is Nothing Then
                Description = "N/A"
            Else
                Description = moTradePeriod.Country & ";" & moTradePeriod.Exchange & " " & CStr(mnPeriodicity) & "/" & CStr(mnCompression)
            End If
        End Get
    End Property

    Public ReadOnly Property TickSize() As Double Implements INSTradePeriodPC.TickSize
        Get
            TickSize = moTradePeriod.TickSize
        End Get
    End Property

    Public ReadOnly Property PriceModifier() As Double Implements INSTradePeriodPC.PriceModifier
        Get
            PriceModifier = moTradePeriod.PriceModifier
        End Get
    End Property

    'NSTradePeriodPC interface
    Private ReadOnly Property AllSessions1() As Boolean Implements INSTradePeriodPC.AllSessions
        Get
            ' The interface members from here on are Private, so they can be reached only through
            ' an INSTradePeriodPC reference.
            AllSessions1 = moTradePeriod.AllSessions
        End Get
    End Property

    Private ReadOnly Property NumSessions() As Short Implements INSTradePeriodPC.NumSessions
        Get
            ' CShort raises an OverflowException if the trade period reports more sessions than a
            ' Short can hold.
            NumSessions = CShort(moTradePeriod.NumSessions)
        End Get
    End Property

    Private ReadOnly Property NumDailySessions() As Short Implements INSTradePeriodPC.NumDailySessions
        Get
            NumDailySessions = CShort(moTradePeriod.NumDailySessions)
        End Get
    End Property

    ''' <summary>
    ''' Raises vbObjectError + 1001 for dates below mdMinDate; otherwise the trade period finds
    ''' session nSession's opening at this periodicity for the given date.
    ''' </summary>
    Private ReadOnly Property INSTradePeriodPC_SessionOpen(ByVal dWeekDate As Date, ByVal nSession As Short) As Date Implements INSTradePeriodPC.SessionOpen
        Get
            'The input date must be in the trade period's timezone.  Also it
            'must not be earlier than the minimum date of the time series.
            If dWeekDate < mdMinDate Then
                Err.Raise(vbObjectError + 1001, _
                    "INSTradePeriodPC_SessionOpen", _
                    moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                    " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                    ": Invalid date: " & Format(dWeekDate))
            End If
            ' The trade period works on dates without the DST fix, so the input is unfixed first
            ' and the answer is fixed again to match the form stored in madDate.
            dWeekDate = moTradePeriod.UnfixDateDST(dWeekDate)
            INSTradePeriodPC_SessionOpen = moTradePeriod.SessionOpenDate(dWeekDate, nSession, mnPeriodicity)
            INSTradePeriodPC_SessionOpen = moTradePeriod.FixDateDST(INSTradePeriodPC_SessionOpen)
        End Get
    End Property

    ''' <summary>
    ''' Same steps as SessionOpen, asking the trade period for the session's closing date instead.
    ''' </summary>
    Private ReadOnly Property INSTradePeriodPC_SessionClose(ByVal dWeekDate As Date, ByVal nSession As Short) As Date Implements INSTradePeriodPC.SessionClose
        Get
            'The input date must be in the trade period's timezone.  Also it
            'must not be earlier than the minimum date of the time series.
            If dWeekDate < mdMinDate Then
                Err.Raise(vbObjectError + 1001, _
                        "INSTradePeriodPC_SessionClose", _
                        moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                        " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                        ": Invalid date: " & Format(dWeekDate))
            End If
            dWeekDate = moTradePeriod.UnfixDateDST(dWeekDate)
            INSTradePeriodPC_SessionClose = moTradePeriod.SessionCloseDate(dWeekDate, nSession, mnPeriodicity)
            INSTradePeriodPC_SessionClose = moTradePeriod.FixDateDST(INSTradePeriodPC_SessionClose)
        End Get
    End Property

    Private ReadOnly Property INSTradePeriodPC_SessionNumber(ByVal dDate As Date) As Short Implements INSTradePeriodPC.SessionNumber
        Get
            'The input date must be in the trade period's timezone.  Also it
            'must not be earlier than the minimum date of the time series.
            Dim bDateValid As Boolean
            Dim dDateZero As Date
            Dim dTime As Date
            Dim nSessionNum As Short

            If dDate < mdMinDate Then
                Err.Raise(vbObjectError + 1001, _
                    "INSTradePeriodPC_SessionNumber", _
                    moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                    " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                    ": Invalid date: " & Format(dDate))
            End If
            dDate = moTradePeriod.UnfixDateDST(dDate)
            dDateZero = GetDateZero(dDate, dTime)
            nSessionNum = CShort(moTradePeriod.GetTradeSessionNumber(dTime, mnPeriodicity, bDateValid))
            ' A negative number means the time lies outside every session; such times are reported
            ' as the last session, e.g. with three sessions the result is 2. Intraday series count
            ' all sessions, others only daily sessions.
            If nSessionNum < 0 Then
                nSessionNum = CShort( _
                        IIf(IsIntradayPeriodicity(mnPeriodicity), _
                        moTradePeriod.NumSessions - 1, moTradePeriod.NumDailySessions - 1))
            End If
            INSTradePeriodPC_SessionNumber = nSessionNum

        End Get
    End Property

    Private ReadOnly Property Periodicity1() As ZenveLor.enuPeriodicity Implements INSTradePeriodPC.Periodicity
        Get
            Periodicity1 = mnPeriodicity
        End Get
    End Property

    Private ReadOnly Property Compression1() As Short Implements INSTradePeriodPC.Compression
        Get
            Compression1 = mnCompression
        End Get
    End Property

    Private Sub SetDP(ByVal oDP As COTDPBase) Implements INSTradePeriodPC.SetDP

    End Sub

    Private ReadOnly Property Symbol() As String Implements INSTradePeriodPC.Symbol
        Get
            Symbol = moTradePeriod.Symbol
        End Get
    End Property

    Private ReadOnly Property Country1() As String Implements INSTradePeriodPC.Country
        Get
            Country1 = moTradePeriod.Country
        End Get
    End Property

    Private ReadOnly Property Exchange1() As String Implements INSTradePeriodPC.Exchange
        Get
            Exchange1 = moTradePeriod.Exchange
        End Get
    End Property

    ''' <summary>
    ''' Offset held by the base class; AddDateOffset shifts every generated bar by it, and
    ''' ValidateDate treats offset series differently.
    ''' </summary>
    Private ReadOnly Property Offset() As Integer Implements INSTradePeriodPC.Offset
        Get
            Offset = mnOffset
        End Get
    End Property

    ''' <summary>
    ''' Computed on the first read and cached; a computed result of 0 is recomputed on every read.
    ''' </summary>
    Private ReadOnly Property NumBarsPerYear() As Integer Implements INSTradePeriodPC.NumBarsPerYear
        Get
            If mlNumBarsPerYear = 0 Then
                CalcNumBarsPerYear()
            End If
            NumBarsPerYear = mlNumBarsPerYear
        End Get
    End Property

    ''' <summary>
    ''' Returns the Id of the trade period's time-zone object.
    ''' </summary>
    Private ReadOnly Property TimeZone() As enuNSTimeZone Implements INSTradePeriodPC.TimeZone
        Get
            TimeZone = moTradePeriod.TimeZone.Id
        End Get
    End Property

    'Local Functions
    Friend Overloads Overrides Sub Initialize(ByVal oTradePeriod As CTradePeriod, _
                ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                ByVal nBasePeriodicity As ZenveLor.enuPeriodicity, ByVal nBaseCompression As Short)
        ' Binds the trade period and settings, sizes madDate with a starting capacity for the
        ' periodicity, refreshes the bounds and then tells clients the instance is initialized.
        ' Initialize does not clear mbTBOInitialized itself; Refresh clears it before calling.
        moTradePeriod = oTradePeriod
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        mnBasePeriodicity = nBasePeriodicity
        mnBaseCompression = nBaseCompression


        ' Compressed series size the array to cover everything since the fixed anchor date that
        ' CalculateTBOInitial builds forward from: elapsed days divided by a rough period length
        ' and by the compression, plus a margin; e.g. 7000 elapsed days at weekly compression 2
        ' give 7000 / 7 / 2 + 50 = 550 slots.
        Select Case nPeriodicity 'periodicity
            'number of trading days will expand to accomodate incoming data.
            Case enuPeriodicity.enuPeriodMinutes
                ' Intraday series start with 350 slots and grow by GetGrowSize steps when a lookup
                ' passes either end.
                mlCount = 350
            Case enuPeriodicity.enuPeriodDaily
                If nCompression <> 1 Then
                    mlCount = CInt(MyNow().Subtract(New Date(1989, 10, 23)).TotalDays / 7 / Me.Compression) + 50
                Else
                    'Make the daily date array good for about 2 years worth
                    'of prices.  Calc TBO will grow to bigger later.
                    mlCount = 510
                End If
            Case enuPeriodicity.enuPeriodWeekly
                If nCompression <> 1 Then
                    mlCount = CInt(MyNow().Subtract(New Date(1989, 10, 23)).TotalDays / 7 / Me.Compression) + 50
                Else
                    mlCount = 110
                End If
            Case enuPeriodicity.enuPeriodMonthly
                If nCompression <> 1 Then
                    mlCount = CInt(MyNow().Subtract(New Date(1989, 10, 23)).TotalDays / 31 / Me.Compression) + 25
                Else
                    ' 32 monthly slots, about two years and eight months.
                    mlCount = 12 * 2 + 8
                End If
            Case enuPeriodicity.enuPeriodQuarterly
                If nCompression <> 1 Then
                    mlCount = CInt(MyNow().Subtract(New Date(1989, 10, 23)).TotalDays / 93 / Me.Compression) + 25
                Else
                    mlCount = 4 * 2
                End If
            Case enuPeriodicity.enuPeriodYearly
                If nCompression <> 1 Then
                    mlCount = CInt(MyNow().Subtract(New Date(1989, 10, 23)).TotalDays / 360 / Me.Compression) + 10
                Else
                    ' Two yearly slots; later lookups grow the array as needed.
                    mlCount = 2
                End If
            Case Else
                ' Other periodicities raise vbObjectError + 1000 before the array is reallocated,
                ' so madDate keeps its previous contents.
                Err.Raise(vbObjectError + 1000, "CTradePeriodPC.Initialize", "Invalid PC: " & CStr(nPeriodicity) & "/" & CStr(nCompression))
        End Select

        ' BinarySearchDate searches the whole array, so its length must match mlCount from here
        ' on.
        ReDim madDate(0 To mlCount - 1)
        ' Bounds come after the trade period and settings are stored, because UpdateDateBounds
        ' reads both.
        UpdateDateBounds()
        NotifyClients(VelnoMex.ITradePeriodNotify.enuTradePeriodChangedType.initialized)
    End Sub

    ''' <summary>
    ''' Clearing mbTBOInitialized makes the next lookup rebuild madDate from scratch for the given
    ''' trade period.
    ''' </summary>
    Friend Overrides Sub Refresh(ByVal oTradePeriod As CTradePeriod)
        moTradePeriod = oTradePeriod
        mbTBOInitialized = False
        Initialize(moTradePeriod, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression)
    End Sub

    ''' <summary>
    ''' Clients are notified first, while moTradePeriod and the array are still in place.
    ''' </summary>
    Friend Overrides Sub Terminate()
        NotifyClients(VelnoMex.ITradePeriodNotify.enuTradePeriodChangedType.terminated)
        'Array of dates is now of no use (freed from memory)
        mlCount = 0
        ' ReDim madDate(0) leaves one empty slot instead of no array.
        ReDim madDate(0)
        mbTBOInitialized = False
        moTradePeriod = Nothing
    End Sub

    ''' <summary>
    ''' After Terminate, the notify collection and reference count are dropped; a later
    ''' NotifyClients call would then fail in its For Each over Nothing.
    ''' </summary>
    Friend Overrides Sub Destroy()
        Terminate()
        mcolNotify = Nothing
        mlRefCount = 0
    End Sub

    ''' <summary>
    ''' Skips Nothing entries; each client receives this instance, the message and the current
    ''' periodicity and compression.
    ''' </summary>
    Friend Sub NotifyClients(ByVal nMessage As VelnoMex.ITradePeriodNotify.enuTradePeriodChangedType)
        Dim oNotify As VelnoMex.ITradePeriodNotify
        For Each oNotify In mcolNotify
            If Not oNotify Is Nothing Then
                oNotify.NotifyChange(Me, nMessage, mnPeriodicity, mnCompression)
            End If
        Next
    End Sub

    '============================================================
    'Name:  INSTradePeriodPC_MakeTradeDate
    '
    'Parameters: dDate (Date)
    '           The incoming date
    '
    'Returns: Date
    '           The trade bar date that dDate falls in, or an empty date
    '           if dDate has no trade bar
    '
    Private Function INSTradePeriodPC_MakeTradeDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeTradeDate 'validate date
        ' Moves dDate to the start of the bar that contains it by a round trip through its TBO: a
        ' date between two stored bars maps to the earlier one. A date without a TBO leaves the
        ' result as the empty date.
        Dim lTBO As Integer

        lTBO = INSTradePeriodPC_ConvertDateToTBO(dDate)
        If lTBO > 0 Then
            INSTradePeriodPC_MakeTradeDate = INSTradePeriodPC_ConvertTBOToDate(lTBO)
        End If

    End Function

    ''' <summary>
    ''' TBOs of zero or less return the empty date. Inside the built range the lookup is a direct
    ''' index; e.g. with mlFirstTBO 500000 and 510 slots, TBO 500100 reads madDate(100), while TBO
    ''' 500600 or any TBO before the first build goes through CreateDateFromOffset, which builds or
    ''' grows the array first.
    ''' </summary>
    Private Function INSTradePeriodPC_ConvertTBOToDate(ByVal lTBO As Integer) As Date Implements INSTradePeriodPC.ConvertTBOToDate
        Dim lIndex As Integer
        'make sure TBO falls in the time series bounds.  If not, the TBO array
        'is calculated or grown first, which is slower.  Else the array is
        'initialized and we have quick lookup
        If lTBO <= 0 Then
            Exit Function
        ElseIf ((lTBO - mlFirstTBO) >= mlCount) Or ((lTBO - mlFirstTBO) < 0) Or Not mbTBOInitialized Then
            INSTradePeriodPC_ConvertTBOToDate = CreateDateFromOffset(lTBO)
        Else
            INSTradePeriodPC_ConvertTBOToDate = madDate(lTBO - mlFirstTBO)
        End If

    End Function

    Private Function INSTradePeriodPC_ConvertDateToTBO(ByVal dDate As Date) As Integer Implements INSTradePeriodPC.ConvertDateToTBO 'validate date
        Dim lIndex As Integer

        'if the date is less than the low of the time boundary
        If dDate < mdMinDate Then Return -1
        'Make sure TBO array is updated for this date (or grow array if necessary)
        If Not mbTBOInitialized Then
            ' The first lookup builds the array through CreateOffsetFromDate, which raises
            ' vbObjectError + 1003 for dates past mdMaxDate.
            lIndex = CreateOffsetFromDate(dDate)
            'If not in the time series bounds, then
            'the TBO has to be updated first.
        ElseIf (dDate < madDate(0)) Or (dDate > madDate(mlCount - 1)) Then
            ' Dates outside the stored bars grow the array in the needed direction before the
            ' index is found.
            lIndex = CreateOffsetFromDate(dDate)
        Else
            'The array is initialized and we have quick lookup.
            'We store the last index found and assume the next one
            'will be the next index. For example, a batch
            'program accessing sequential dates.
            SyncLock Me
                ' The guess is the slot after the previous hit, which holds when madDate(last + 1)
                ' <= dDate < madDate(last + 2), as with callers reading consecutive bars.
                ' Otherwise, or at the top of the array where last + 2 would be out of range, a
                ' binary search finds the bar at or before dDate.
                If (mlLastIndex + 2) < mlCount Then
                    If (dDate >= madDate(mlLastIndex + 1)) And (dDate < madDate(mlLastIndex + 2)) Then
                        lIndex = (mlLastIndex + 1)
                    Else
                        lIndex = BinarySearchDate(madDate, mlCount, dDate)
                    End If
                Else
                    lIndex = BinarySearchDate(madDate, mlCount, dDate)
                End If
                mlLastIndex = lIndex
            End SyncLock
        End If
        '
        '  If still not in our array,
        '       -must be too low.
        '
        If lIndex < 0 Then
            ' A negative index means the date lies below the first stored bar; every other result
            ' is the array index shifted by mlFirstTBO.
            Return -1
        Else
            Return lIndex + mlFirstTBO
        End If

    End Function

    ''' <summary>
    ''' Moves lNumBars bars from the bar containing dDate, backward when negative; e.g. dDate in TBO
    ''' 500020 with lNumBars -3 returns the date stored for TBO 500017, growing the array if needed.
    ''' A count of zero returns dDate unchanged, not moved to its bar start.
    ''' </summary>
    Private Function INSTradePeriodPC_DateBarsAfter(ByVal dDate As Date, ByVal lNumBars As Integer) As Date Implements INSTradePeriodPC.DateBarsAfter
        Dim lTBO As Integer
        Dim dNewDate As Date

        If dDate < mdMinDate Then
            Err.Raise(vbObjectError + 1001, _
                    "INSTradePeriodPC_DateBarsAfter", _
                    moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                    " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                    ": Invalid date: " & Format(dDate))
        End If
        If lNumBars = 0 Then
            INSTradePeriodPC_DateBarsAfter = dDate
        Else
            'Assume we are already in the timezone (and daylight savings time) of the exchange
            lTBO = INSTradePeriodPC_ConvertDateToTBO(dDate)
            ' A date with no TBO returns the empty date.
            If lTBO <= 0 Then
                Exit Function
            End If
            dNewDate = INSTradePeriodPC_ConvertTBOToDate(lTBO + lNumBars)
            INSTradePeriodPC_DateBarsAfter = dNewDate
        End If
    End Function

    ''' <summary>
    ''' Returns the start of the bar before the one containing dDate; DateBarsAfter repeats the same
    ''' minimum check.
    ''' </summary>
    Private Function INSTradePeriodPC_PrevTradeDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.PrevTradeDate
        If dDate < mdMinDate Then
            Err.Raise(vbObjectError + 1001, _
                   "INSTradePeriodPC_PrevTradeDate", _
                   moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                   " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                   ": Invalid date: " & Format(dDate))
        End If

        INSTradePeriodPC_PrevTradeDate = INSTradePeriodPC_DateBarsAfter(dDate, -1)
    End Function

    Private Function INSTradePeriodPC_NextTradeDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.NextTradeDate
        If dDate < mdMinDate Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_NextTradeDate", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        INSTradePeriodPC_NextTradeDate = INSTradePeriodPC_DateBarsAfter(dDate, 1)
    End Function

    ''' <summary>
    ''' Result is TBO2 - TBO1, so it is negative when dDate2 is earlier; e.g. TBOs 500010 and 500015
    ''' give 5. Both dates are first mapped to their containing bars, so two dates inside one bar
    ''' give 0.
    ''' </summary>
    Private Function INSTradePeriodPC_NumTradeBarsBetween(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer Implements INSTradePeriodPC.NumTradeBarsBetween
        Dim lTBO1 As Integer
        Dim lTBO2 As Integer

        'The input dates must be in the trade period's timezone
        If dDate1 < mdMinDate Or dDate2 < mdMinDate Then
            Err.Raise(vbObjectError + 1002, "INSTradePeriodPC_NumTradeBarsBetween", _
                   "Invalid dates: " & Format(dDate1) & ", " & Format(dDate2))
        End If
        lTBO1 = INSTradePeriodPC_ConvertDateToTBO(dDate1)
        lTBO2 = INSTradePeriodPC_ConvertDateToTBO(dDate2)
        INSTradePeriodPC_NumTradeBarsBetween = lTBO2 - lTBO1
    End Function

    Private Function INSTradePeriodPC_ValidateDate(ByVal dDate As Date, ByVal nRec As Integer, ByRef dValidDate As Date, ByRef lTBO As Integer) As Boolean Implements INSTradePeriodPC.ValidateDate
        ' Static local, kept per instance between calls: the array index that the fast path below
        ' compares the next date against.
        Static lLastIndex As Integer
        Dim dDateZero As Date
        Dim dDateTime As Date
        Dim dNewDate As Date
        Dim nSessionNum As Integer
        Dim bDateValid As Boolean


        'Doubt that prices recorded before 1970 are valid
        If dDate < #1/1/1970# Then
            Return False
        End If

        ' Dates below the fixed floor date or below mdMinDate are rejected with False instead of
        ' raising an error as most other entry points do.
        If dDate < mdMinDate Then
            Return False
        End If

        'rough guess at avoiding binary search
        If lLastIndex + 1 < mlCount AndAlso dDate = madDate(lLastIndex + 1) Then
            ' Fast path for feeds arriving in bar order: a date exactly equal to the bar after the
            ' last one handled is accepted without a search, and the cached index advances.
            dValidDate = madDate(lLastIndex + 1)
            lTBO = mlFirstTBO + lLastIndex + 1
            lLastIndex = lLastIndex + 1
            Return True
        End If

        lTBO = INSTradePeriodPC_ConvertDateToTBO(dDate)
        If lTBO <= 0 Then
            Return False
        End If
        ' Keeps the fast path in step with the index ConvertDateToTBO last recorded.
        lLastIndex = mlLastIndex

        ' A date less than one second after the start of its bar is accepted as that bar;
        ' periodicities other than minutes and daily are accepted as the containing bar with no
        ' further checks.
        dValidDate = INSTradePeriodPC_ConvertTBOToDate(lTBO)
        'Close enough to the bar date, or no further check for this periodicity
        If dDate.Ticks - dValidDate.Ticks < DATE_SECOND.Ticks Or (mnPeriodicity <> enuPeriodicity.enuPeriodMinutes And mnPeriodicity <> enuPeriodicity.enuPeriodDaily) Then
            Return True
        End If
        'check if the trade period is defined as all sessions
        If moTradePeriod.AllSessions Then
            ' When the trade period covers all sessions, dDate itself is returned as the valid
            ' date together with its bar's TBO.
            dValidDate = dDate
            Return True
        End If


        ' For an offset series the bar found by TBO is the candidate, and only the final search
        ' below confirms it.
        If mnOffset <> 0 Then   'period is offset
            dNewDate = dValidDate
        Else
            Select Case mnPeriodicity 'periodicity
                ' Daily dates must fall in a session of a valid trade date; otherwise the result
                ' is False with TBO -1 and an empty valid date.
                Case enuPeriodicity.enuPeriodDaily 'daily
                    'also verify that day being asked for falls on a session
                    dDate = moTradePeriod.UnfixDateDST(dDate)
                    dDateZero = GetDateZero(dDate, dDateTime)
                    nSessionNum = moTradePeriod.GetTradeSessionNumber(dDateTime, mnPeriodicity, bDateValid)
                    If nSessionNum < 0 Or Not bDateValid Then
                        lTBO = -1
                        dValidDate = Nothing
                        Return False
                    End If

                    'Sessions that cross midnight are accepted as they are
                    If moTradePeriod.HasOvernightSessions Then
                        ' With sessions that cross midnight, the bar found by the TBO lookup is
                        ' kept and no exact search is made.
                        Return True
                    End If

                    ' Candidate is dDate's calendar day at the bar's time of day; e.g. dDate at
                    ' 15:20 and a bar stamped 09:30 give 09:30 of dDate's day, which the exact
                    ' search must find in madDate.
                    dNewDate = dDate.Date.Add(dValidDate.TimeOfDay)

                ' Intraday dates must lie in a session; the candidate is the start of the
                ' compression-minute slot containing dDate, counted from the bar's time of day on
                ' dDate's calendar day.
                Case enuPeriodicity.enuPeriodMinutes
                    If InSessionInternal(dDate) Then
                        Dim dDateVar As Date = dDate.Date
                        Dim dFirstSessionOpen As Date = dDateVar.Add(dValidDate.TimeOfDay)

                        'Test to see if dDate falls exactly on a bar boundary
                        Dim lMinutes As Integer = CInt(DateDiff(DateInterval.Minute, dFirstSessionOpen, dDate))
                        ' Integer \ truncates toward zero, so a negative, unaligned minute count
                        ' is lowered by one to reach the earlier boundary. E.g. compression 5, bar
                        ' 23:55 on day D, dDate 00:03 on day D+1: the anchor is 23:55 of D+1,
                        ' lMinutes = -1432, \ gives -286, the decrement gives -287, and -1435
                        ' minutes yields 00:00 of D+1.
                        Dim lCount As Integer = lMinutes \ mnCompression
                        If lMinutes Mod mnCompression <> 0 Then
                            If dFirstSessionOpen > dValidDate Then
                                lCount -= 1
                            End If
                        End If
                        dNewDate = DateAdd(DateInterval.Minute, lCount * mnCompression, dFirstSessionOpen)
                    Else
                        'Not in sessions
                        lTBO = -1
                        dValidDate = Nothing
                        Return False
                    End If

                Case Else
                    Return False
            End Select
        End If

        Dim lSearchLimit As Integer
        ' Minute bars and compression 1 need an exact hit in madDate; other compressions accept
        ' the stored bar at or before the candidate.
        If mnPeriodicity = enuPeriodicity.enuPeriodMinutes OrElse mnCompression = 1 Then
            lSearchLimit = BinarySearchDate(madDate, mlCount, dNewDate, True)
        Else
            lSearchLimit = BinarySearchDate(madDate, mlCount, dNewDate)
        End If
        ' No match is rejected.
        If lSearchLimit < 0 Then
            lTBO = -1
            dValidDate = Nothing
            Return False
        End If

        dValidDate = madDate(lSearchLimit)
        lTBO = lSearchLimit + mlFirstTBO

        Return True

    End Function

    Private Function INSTradePeriodPC_AdjustDailyDate(ByVal dDate As Date, ByVal bLocalTZ As Boolean, ByRef dAdjustDate As Date) As Boolean Implements INSTradePeriodPC.AdjustDailyDate
        Dim bDateValid As Boolean
        Dim dTime As Date

        If dDate < mdMinDate Then
            Return False
        End If
        ' When bLocalTZ is False, the date is first converted from the trade period's zone to
        ' goSystemTimeZone, without DST.
        If Not bLocalTZ Then
            dDate = moTradePeriod.TimeZone.ConvertDateTo(dDate, goSystemTimeZone, False)
        End If
        GetDateZero(dDate, dTime)
        ' Only bDateValid is used: it tells whether dDate falls on a valid daily trade date.
        moTradePeriod.GetTradeSessionNumber(dTime, enuPeriodicity.enuPeriodDaily, bDateValid)
        ' A daily series answers from its own bar array: the bar containing dDate, or the next bar
        ' when the day is not a trade date.
        If mnPeriodicity = enuPeriodicity.enuPeriodDaily Then
            If bDateValid Then
                dAdjustDate = INSTradePeriodPC_MakeTradeDate(dDate)
            Else
                dAdjustDate = INSTradePeriodPC_NextTradeDate(dDate)
            End If
        Else
            ' Other periodicities ask the trade period directly for the daily bar, ignoring this
            ' series' compression, and then step past holidays unless mbIgnoreHolidays is set.
            If bDateValid Then
                dAdjustDate = moTradePeriod.MakeTradeDate(dDate, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
            Else
                dAdjustDate = moTradePeriod.MakeNextTradeDate(dDate, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
            End If
            If Not mbIgnoreHolidays Then
                Do While moTradePeriod.IsHoliday(dAdjustDate)
                    dAdjustDate = moTradePeriod.MakeNextTradeDate(dAdjustDate, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
                Loop
            End If
        End If
        ' True whenever the minimum check passes, even when the daily-series path found no TBO and
        ' dAdjustDate holds the empty date.
        Return True
    End Function

    ''' <summary>
    ''' Checks against a fixed floor date rather than mdMinDate; the trade period computes the
    ''' period close in exchange time, and the result is returned in FixDateDST form.
    ''' </summary>
    Private Function INSTradePeriodPC_MakeCloseDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeCloseDate
        Dim dCloseDate As Date
        Dim dExchangeDate As Date

        If dDate < #1/2/1970# Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_MakeCloseDate", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        dExchangeDate = moTradePeriod.UnfixDateDST(dDate)
        dCloseDate = moTradePeriod.MakeCloseDate(dExchangeDate, mnPeriodicity)
        Return moTradePeriod.FixDateDST(dCloseDate)
    End Function

    Private Function INSTradePeriodPC_MakeOpenDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeOpenDate
        Dim dOpenDate As Date
        Dim dExchangeDate As Date

        If dDate < #1/2/1970# Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_MakeOpenDate", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        dExchangeDate = moTradePeriod.UnfixDateDST(dDate)
        dOpenDate = moTradePeriod.MakeOpenDate(dExchangeDate, mnPeriodicity)
        Return moTradePeriod.FixDateDST(dOpenDate)
    End Function

    ''' <summary>
    ''' Same result as MakeTradeDate: the start of the stored bar containing dDate.
    ''' </summary>
    Private Function INSTradePeriodPC_MakeBarOpenDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeBarOpenDate
        Return INSTradePeriodPC_MakeTradeDate(dDate)
    End Function

    ''' <summary>
    ''' An intraday bar closes one second before the next bar starts; e.g. compression 5 and a bar
    ''' at 10:05:00 give 10:09:59. Other periodicities use the period close from MakeCloseDate.
    ''' </summary>
    Private Function INSTradePeriodPC_MakeBarCloseDate(ByVal dDate As Date) As Date Implements INSTradePeriodPC.MakeBarCloseDate
        If IsIntradayPeriodicity(mnPeriodicity) Then
            Return INSTradePeriodPC_MakeTradeDate(dDate).AddSeconds(mnCompression * 60 - 1)
        Else
            Return INSTradePeriodPC_MakeCloseDate(dDate)
        End If
    End Function

    ''' <summary>
    ''' True only when the time falls in a session of a valid trade date and, unless
    ''' mbIgnoreHolidays is set, that session on that date is not a holiday; in every other case the
    ''' default False is returned.
    ''' </summary>
    Private Function INSTradePeriodPC_InSession(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.InSession
        Dim bDateValid As Boolean
        Dim dDateZero As Date
        Dim dTime As Date
        Dim dSessionDate As Date
        Dim nSessionNum As Integer

        If dDate < #1/2/1970# Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_InSession", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        dDate = moTradePeriod.UnfixDateDST(dDate)
        dDateZero = GetDateZero(dDate, dTime)
        nSessionNum = moTradePeriod.GetTradeSessionNumber(dTime, mnPeriodicity, bDateValid)
        If nSessionNum >= 0 And bDateValid Then
            If mbIgnoreHolidays Then
                INSTradePeriodPC_InSession = True
            Else
                ' The trade period's default indexer gives a tick offset for the session, which is
                ' added to dDateZero to build the timestamp checked for a holiday.
                dSessionDate = dDateZero.AddTicks(moTradePeriod(nSessionNum).Ticks)
                INSTradePeriodPC_InSession = Not moTradePeriod.IsHoliday(dSessionDate)
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts from the trade period's zone to goSystemTimeZone; dates below a fixed floor date
    ''' raise vbObjectError + 1001.
    ''' </summary>
    Private Function INSTradePeriodPC_DateTZExchangeToLocal(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date Implements INSTradePeriodPC.DateTZExchangeToLocal
        If dDate < #1/1/1900# Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_DateTZExchangeToLocal", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        Return moTradePeriod.TimeZone.ConvertDateTo(dDate, goSystemTimeZone, bUseDST)
    End Function

    ''' <summary>
    ''' The reverse of DateTZExchangeToLocal, from goSystemTimeZone into the trade period's zone.
    ''' </summary>
    Private Function INSTradePeriodPC_DateTZLocalToExchange(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date Implements INSTradePeriodPC.DateTZLocalToExchange
        If dDate < #1/1/1900# Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_DateTZLocalToExchange", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        Return goSystemTimeZone.ConvertDateTo(dDate, moTradePeriod.TimeZone, bUseDST)
    End Function

    ''' <summary>
    ''' Asks the trade period's time zone whether dDate lies in its daylight range.
    ''' </summary>
    Private Function INSTradePeriodPC_IsDuringDST(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.IsDuringDST
        If dDate < #1/1/1900# Then
            Err.Raise(vbObjectError + 1001, _
                  "INSTradePeriodPC_IsDuringDST", _
                  moTradePeriod.Country & ";" & moTradePeriod.Exchange & _
                  " PC=" & CStr(mnPeriodicity) & "/" & CStr(mnCompression) & _
                  ": Invalid date: " & Format(dDate))
        End If
        Return moTradePeriod.TimeZone.DateInDaylightRange(dDate)
    End Function

    Private Function INSTradePeriodPC_IsValidDate(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.IsValidDate
        Dim dStartDate As Date
        Dim dEndDate As Date
        Dim lNumBars As Integer

        ' Before the first build, the bounds may not reflect the current time, so they are
        ' refreshed here.
        If Not mbTBOInitialized Then
            UpdateDateBounds()
        End If
        If dDate < mdMinDate Or dDate > mdMaxDate Then
            Return False
        End If
        ' CreateOffsetFromDate builds or grows madDate toward dDate; a failed build gives -1 and
        ' rejects the date.
        If CreateOffsetFromDate(dDate) < 0 Then
            Return False
        End If
        ' If dDate still lies outside the stored bars, the bars between the nearest array end and
        ' dDate are counted, and the date is rejected when that span reaches MaxTBOSize for this
        ' periodicity and compression.
        If dDate > madDate(mlCount - 1) Then
            dStartDate = madDate(mlCount - 1)
            dEndDate = dDate
        ElseIf dDate < madDate(0) Then
            dStartDate = dDate
            dEndDate = madDate(0)
        Else
            Return True
        End If
        lNumBars = moTradePeriod.NumTradeBarsBetween(dStartDate, dEndDate, mnPeriodicity, mnCompression, mbIgnoreHolidays)
        If Math.Abs(lNumBars) >= MaxTBOSize(mnPeriodicity, mnCompression) Then
            Return False
        End If
        Return True
    End Function

    Public Function IsHoliday(ByVal dDate As Date) As Boolean Implements INSTradePeriodPC.IsHoliday
        Return moTradePeriod.IsHoliday(dDate)
    End Function

    Public Function GetHolidays(ByRef adHolidayStart() As Date, ByRef adHolidayEnd() As Date) As Integer Implements INSTradePeriodPC.GetHolidays
        Return moTradePeriod.GetHolidays(adHolidayStart, adHolidayEnd)
    End Function

    ''' <summary>
    ''' bReverse True undoes FixDateDST; False applies it.
    ''' </summary>
    Public Function AdjustDateDST(ByVal dDate As Date, ByVal bReverse As Boolean) As Date Implements INSTradePeriodPC.AdjustDateDST
        If bReverse Then
            AdjustDateDST = moTradePeriod.UnfixDateDST(dDate)
        Else
            AdjustDateDST = moTradePeriod.FixDateDST(dDate)
        End If
    End Function

    ''' <summary>
    ''' Recomputes the bounds on each call: the maximum moves with the current time, while the
    ''' minimum is reused once set.
    ''' </summary>
    Private Sub INSTradePeriodPC_GetDateBounds(ByRef dMinDate As Date, ByRef dMaxDate As Date) Implements INSTradePeriodPC.GetDateBounds
        Debug.Assert(Not (moTradePeriod Is Nothing))
        UpdateDateBounds()

        dMinDate = mdMinDate
        dMaxDate = mdMaxDate
    End Sub


    '===========================================================================
    ' Create period date from offset
    ' Find a pricing period's date, given the offset. If the date has not been
    ' calculated yet, it and all periods between this date and the requested date
    ' will be calculated and stored in the array
    '

    Private Function CreateDateFromOffset(ByVal lTBO As Integer) As Date
        Dim lGrowSize As Integer
        Dim lIndex As Integer
        Debug.Assert(Not (moTradePeriod Is Nothing))

        ' Bounds are refreshed first because CalculateTBO and the initial build stop at them.
        UpdateDateBounds()

        ' A failed first build returns the empty date and leaves mbTBOInitialized False, so the
        ' next call tries again.
        If Not mbTBOInitialized Then
            If Not CalculateTBOInitial() Then Return Nothing
            mbTBOInitialized = True
        End If

        ' Growth past the top adds the shortfall plus the forward margin; e.g. daily bars,
        ' mlFirstTBO 500000, 510 slots and TBO 500600 ask for 600 - 510 + 100 = 190 new slots.
        If (lTBO - mlFirstTBO) >= mlCount Then ' Verify date is within array bounds for the top of the existing array
            lGrowSize = (lTBO - mlFirstTBO) - mlCount + GetGrowSize(True)
            If Not CalculateTBOForward(lGrowSize) Then Return Nothing
        End If

        lIndex = lTBO - mlFirstTBO
        ' Growth below the bottom adds the shortfall plus the backward margin, e.g. lIndex -50 for
        ' daily bars asks for 50 + 500 = 550; mlFirstTBO drops by the bars actually built, so the
        ' index is recomputed afterwards.
        If lIndex < 0 Then ' Verify date is within array bounds for the bottom of the existing array
            lGrowSize = 0 - lIndex + GetGrowSize(False)
            If Not CalculateTBOBackward(lGrowSize) Then Return Nothing
            lIndex = lTBO - mlFirstTBO
        End If

        'The above code should prevent this from occuring, but keep in just in case...
        If lIndex < 0 Or lIndex > mlCount - 1 Then Return Nothing

        'The date is in the array, return it
        CreateDateFromOffset = madDate(lIndex)
    End Function
    ' =============================================================================
    ' Create period offset from date
    ' Find a pricing period's offset, given the date. If the date has not been
    ' calculated yet, it and all periods between this date and the
    ' ends of the time series will be calculated and stored
    ' in the array
    '


    Private Function CreateOffsetFromDate(ByVal dDate As Date) As Integer
        Dim lIndex As Integer
        Dim dDate2 As Date
        Dim lNumBarsToGo As Integer
        Debug.Assert(Not (moTradePeriod Is Nothing))

        UpdateDateBounds()

        ' Dates outside mdMinDate..mdMaxDate raise vbObjectError + 1003 instead of returning -1.
        If (dDate < mdMinDate) Or (dDate > mdMaxDate) Then
            Err.Raise(vbObjectError + 1003, _
                    "CalculateTBO", moTradePeriod.Country & ":" & _
                    moTradePeriod.Exchange & " PC=" & Format(mnPeriodicity) & "/" & _
                    Format(mnCompression) & ": Invalid date for TBO calculation." & _
                    "  Date=" & Format(dDate))

        End If

        '
        '  Initialize the TBO the first time we do this...
        '
        If Not mbTBOInitialized Then
            If Not CalculateTBOInitial() Then Return -1
            mbTBOInitialized = True
        End If
        ' To reach a later date, the bars from mdEndDate to dDate are counted in unfixed exchange
        ' time and the forward margin is added; e.g. 30 daily bars past the end give 30 + 100 =
        ' 130 new slots.
        If dDate > madDate(mlCount - 1) Then  ' Verify date is within array bounds for the top of the existing array
            dDate2 = moTradePeriod.UnfixDateDST(dDate)
            lNumBarsToGo = moTradePeriod.NumTradeBarsBetween(mdEndDate, dDate2, mnPeriodicity, mnCompression, mbIgnoreHolidays)
            lNumBarsToGo = lNumBarsToGo + GetGrowSize(True)
            If Not CalculateTBOForward(lNumBarsToGo) Then Return -1
        End If


        ' Same for earlier dates, counting from dDate up to mdStartDate and adding the larger
        ' backward margin.
        If dDate < madDate(0) Then  ' Verify date is within array bounds for the bottom of the existing array
            dDate2 = moTradePeriod.UnfixDateDST(dDate)
            lNumBarsToGo = moTradePeriod.NumTradeBarsBetween(dDate2, mdStartDate, mnPeriodicity, mnCompression, mbIgnoreHolidays)
            lNumBarsToGo = lNumBarsToGo + GetGrowSize(False)
            If Not CalculateTBOBackward(lNumBarsToGo) Then Return -1
        End If


        ' Backward building stops near mdMinDate, so a date can still precede the first stored
        ' bar; that case returns -1.
        If dDate < madDate(0) Then
            Return -1
        End If

        ' A date between two stored bars returns the index of the earlier one.
        lIndex = BinarySearchDate(madDate, mlCount, dDate)
        If lIndex < 0 Then Return -1

        CreateOffsetFromDate = lIndex

    End Function


    '============================================================================
    ' Calculate Trade Bar Offsets
    ' Given a start date and index range, will calculate the pricing
    ' periods as dates and store them in the array
    '= Return =============================================================================
    'Number of trade bars actually calculated
    Private Function CalculateTBO(ByVal dDate As Date, ByVal lStartIndex As Integer, _
            ByVal lEndIndex As Integer, ByVal bBackWards As Boolean) As Integer
        Dim dToday As Date
        Dim lIndex As Integer
        Dim dPrevDate As Date

        Dim sMessage As String
        ' dPrevDate starts at the seed bar in stored form, with the offset applied. Each new bar
        ' must be strictly later going forward, or strictly earlier going backward; equal dates
        ' are skipped quietly and out-of-order dates are logged and skipped, so madDate stays
        ' strictly ascending.
        dPrevDate = moTradePeriod.FixDateDST(dDate)
        AddDateOffset(dPrevDate)
        If bBackWards Then
            ' Backward filling writes from lEndIndex - 1 down to lStartIndex, leaving slot
            ' lEndIndex to the bars already there.
            lIndex = lEndIndex - 1
            ' Adding bars earlier than the earliest bar
            Do While lIndex >= lStartIndex
                ' One second before the current bar lies in the previous bar, so MakeTradeDate
                ' returns that bar; a Date.MinValue answer ends the loop.
                dDate = dDate.AddSeconds(-1)
                dDate = FixDate(dDate)
                dDate = moTradePeriod.MakeTradeDate(dDate, mnPeriodicity, mnCompression, mbIgnoreHolidays)
                If dDate = Date.MinValue Then Exit Do
                ' Records the earliest bar reached, before offset and DST fix, as the seed for the
                ' next backward growth.
                mdStartDate = dDate ' Set to the start of the time series

                ' Bars other than uncompressed daily and minute bars are offset and then moved
                ' forward past holidays to the next daily trade date; uncompressed daily and
                ' minute bars that fall on a holiday are dropped instead.
                If ((mnPeriodicity <> enuPeriodicity.enuPeriodDaily) Or ((mnPeriodicity = enuPeriodicity.enuPeriodDaily) And mnCompression > 1)) _
                        And (mnPeriodicity <> enuPeriodicity.enuPeriodMinutes) Then
                    dToday = dDate
                    AddDateOffset(dToday)
                    If Not mbIgnoreHolidays Then
                        Do While moTradePeriod.IsHoliday(dToday)
                            dToday = moTradePeriod.MakeNextTradeDate(dToday, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
                        Loop
                    End If

                    dToday = moTradePeriod.FixDateDST(dToday)
                    ' A bar that is not earlier than the last stored one is not written and lIndex
                    ' does not move, so the next step tries the same slot again.
                    If dToday >= dPrevDate Then
                        If dToday > dPrevDate Then
                            sMessage = moTradePeriod.Country & ":" & moTradePeriod.Exchange & ", Duplicate/invalid TBOs calculated; CurrentDate=" & Format(dDate) & _
                            ", PrevDate=" & Format(dPrevDate)
                            ZenveLor.modOTError.Log(sMessage)
                        End If
                    Else
                        madDate(lIndex) = dToday
                        lIndex = lIndex - 1
                        CalculateTBO = CalculateTBO + 1
                        dPrevDate = dToday
                    End If
                Else
                    dToday = dDate
                    AddDateOffset(dToday)
                    If mbIgnoreHolidays OrElse (Not moTradePeriod.IsHoliday(dDate)) Then
                        dToday = moTradePeriod.FixDateDST(dToday)
                        If dToday >= dPrevDate Then
                            If dToday > dPrevDate Then
                                sMessage = moTradePeriod.Country & ":" & moTradePeriod.Exchange & ", Duplicate/invalid TBOs calculated; CurrentDate=" & Format(dDate) & _
                                ", PrevDate=" & Format(dPrevDate)
                                ZenveLor.modOTError.Log(sMessage)
                            End If
                        Else
                            madDate(lIndex) = dToday
                            lIndex = lIndex - 1
                            CalculateTBO = CalculateTBO + 1
                            dPrevDate = dToday
                        End If
                    End If
                End If

                ' The loop ends after the first bar below mdMinDate, which may already have been
                ' stored.
                If dToday < mdMinDate Then   'No more are needed/can be calculated
                    Exit Do
                End If
            Loop

        Else   'If bBackwards

            ' Slot lStartIndex already holds the seed bar when growing forward; starting from 0,
            ' as CalculateTBOInitial does for compressed series, fills slot 0 itself.
            If lStartIndex > 0 Then
                lIndex = lStartIndex + 1   'The start index is already calculated
            Else
                lIndex = lStartIndex
            End If
            Do While lIndex <= lEndIndex
                dDate = moTradePeriod.MakeNextTradeDate(dDate, mnPeriodicity, mnCompression, mbIgnoreHolidays)
                If dDate = Date.MinValue Then Exit Do
                ' Records the latest bar reached, before offset and DST fix, as the seed for the
                ' next forward growth; a bar written to slot 0 also sets mdStartDate.
                mdEndDate = dDate ' FOR NEXT DAY CALC
                If lIndex = 0 Then   ' Set to the start of the time series
                    mdStartDate = dDate
                End If

                If ((mnPeriodicity <> enuPeriodicity.enuPeriodDaily) Or ((mnPeriodicity = enuPeriodicity.enuPeriodDaily) And mnCompression > 1)) _
                        And (mnPeriodicity <> enuPeriodicity.enuPeriodMinutes) Then
                    dToday = dDate
                    AddDateOffset(dToday)
                    If Not mbIgnoreHolidays Then
                        Do While moTradePeriod.IsHoliday(dToday)
                            dToday = moTradePeriod.MakeNextTradeDate(dToday, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
                        Loop
                    End If

                    dToday = moTradePeriod.FixDateDST(dToday)
                    If dToday <= dPrevDate Then
                        If dToday < dPrevDate Then
                            sMessage = moTradePeriod.Country & ":" & moTradePeriod.Exchange & ", Duplicate/invalid TBOs calculated; CurrentDate=" & Format(dDate) & _
                            ", PrevDate=" & Format(dPrevDate)

                            ZenveLor.modOTError.Log(sMessage)
                        End If
                    Else
                        madDate(lIndex) = dToday
                        lIndex = lIndex + 1
                        CalculateTBO = CalculateTBO + 1
                        dPrevDate = dToday
                    End If
                Else
                    dToday = dDate
                    AddDateOffset(dToday)
                    If mbIgnoreHolidays OrElse (Not moTradePeriod.IsHoliday(dDate)) Then
                        dToday = moTradePeriod.FixDateDST(dToday)
                        If dToday <= dPrevDate Then
                            If dToday < dPrevDate Then
                                sMessage = moTradePeriod.Country & ":" & moTradePeriod.Exchange & ", Duplicate/invalid TBOs calculated; CurrentDate=" & Format(dDate) & _
                                ", PrevDate=" & Format(dPrevDate)
                                ZenveLor.modOTError.Log(sMessage)
                            End If
                        Else
                            madDate(lIndex) = dToday
                            lIndex = lIndex + 1
                            CalculateTBO = CalculateTBO + 1
                            dPrevDate = dToday
                        End If
                    End If
                End If

                '           Adding bars after the latest bar
                If (mnPeriodicity <= enuPeriodicity.enuPeriodDaily) And (dToday > mdMaxDate) Then    ' No more are needed/can be calculated
                    ' Reached for periodicities whose enum value is at or below daily once a bar
                    ' passes mdMaxDate; the others fill every requested slot unless the trade
                    ' period returns Date.MinValue.
                    Exit Do
                End If

            Loop
        End If
    End Function


    '=========================================================================
    ' Binary Search
    ' Will perform a binary search in the passed array for the search value
    ' and return the index. Returns -1 if not found
    '= Param =================================================================
    ' adVals   Array to search
    ' lNumVals   Number of valid elements in the array
    ' dSearchVal The value we're searching for
    ' bExactMatch   If true, exact match, else allow the bar before
    '= Return ================================================================
    ' Index, -1 if no match

    Private Function BinarySearchDate(ByRef adVals() As Date, ByVal lNumVals As Integer, _
                        ByVal dSearchVal As Date, Optional ByVal bExactMatch As Boolean = False) As Integer
        Dim lIndex As Integer
        ' The search covers the full array rather than lNumVals entries, which works because
        ' madDate's length equals mlCount.
        lIndex = Array.BinarySearch(adVals, dSearchVal) 'perform binary search, which searches the whole array
        If lIndex < 0 Then
            If bExactMatch Then Return -1
            ' A miss returns the bitwise complement of the index of the next larger element; Not
            ' undoes that and -1 steps to the bar before. E.g. in [A, B, C] a value between B and
            ' C gives -3, Not gives 2, result 1 (B); a value below A gives -1 and is rejected; a
            ' value above C gives 2 (C).
            lIndex = (Not lIndex) - 1  'Callers expect either exact match or bar before
            If lIndex < 0 Or lIndex > lNumVals Then Return -1
        End If
        Return lIndex
    End Function


    '***************************************************************************
    ' MoveDateArray
    ' Purpose: Moves a block of elements within the date array
    ' Parameters: Array
    '             Destination index, source index,
    '             number of items being moved.
    '***************************************************************************
    Private Sub MoveDateArray(ByRef adDate() As Date, _
                    ByVal lTo As Integer, ByVal lFrom As Integer, ByVal lCount As Integer)
        Dim lIndex As Integer

        ' Copying through a temporary buffer keeps overlapping moves correct in either direction,
        ' as when CalculateTBOBackward shifts the existing bars upward within the same array.
        If lTo = lFrom Then Exit Sub
        Dim adMoveArray(lCount - 1) As Date
        'Save off the current element values of the block.
        For lIndex = 0 To lCount - 1
            adMoveArray(lIndex) = adDate(lFrom + lIndex)
        Next lIndex

        'Now move the block to its new location.
        For lIndex = 0 To lCount - 1
            adDate(lTo + lIndex) = adMoveArray(lIndex)
        Next lIndex


    End Sub

    Private Function CalculateTBOInitial() As Boolean
        Dim nStep As Short

        'nStep is defined so that errors can indicate where TBO calc failed
        Try
            'Calculate trade bar offsets for the newest/current array of dates requested
            nStep = 1 'last
            ' The newest bar is derived from the current time and shifted by the offset; it seeds
            ' the top slot.
            mdEndDate = DetermineInitialDate()
            AddDateOffset(mdEndDate)
            nStep = 2
            ' Every build restarts the numbering, so slot 0 is TBO 500000 until backward growth
            ' lowers it.
            mlFirstTBO = 500000
            nStep = 3
            madDate(mlCount - 1) = moTradePeriod.FixDateDST(mdEndDate)

            nStep = 5
            ' Compressed series at or above daily by enum value are generated forward from a fixed
            ' anchor date across all slots; all other series are generated backward from mdEndDate
            ' into the slots below the top one.
            If mnPeriodicity >= enuPeriodicity.enuPeriodDaily And mnCompression <> 1 Then
                If CalculateTBO(New Date(1989, 10, 23), 0, mlCount - 1, False) < 0 Then
                    Return False
                End If
            Else
                If CalculateTBO(mdEndDate, 0, mlCount - 1, True) < 0 Then
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception

            'Display step and count, which are the only things
            'certain to accompany logged errors
            ZenveLor.modOTError.Log(Description & ": CalculateTBOInitial failed. Err=" & CStr(Err.Number) & ", " & Err.Description & ", Step=" & CStr(nStep) & ", mlCount=" & CStr(mlCount))
            ' The exception itself also goes to LogError; returning False makes callers return -1
            ' or the empty date instead of raising.
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, False)

            'Allow caller to handle situation.
            Return False
        End Try

    End Function

    '----------------------------------------------------------------------------
    ' Forward Calculate Trade Bar Offsets
    ' Calculate a full array of trade bar offsets moving forward in time
    '----------------------------------------------------------------------------
    Private Function CalculateTBOForward(ByVal lGrowSize As Integer) As Boolean
        Dim lSize As Integer
        Dim lRet As Integer

        'Increase the size of the array to allow for lGrowSize period dates
        lSize = mlCount + lGrowSize
        ' The array is enlarged first so CalculateTBO can write up to lSize - 1, filling from the
        ' slot after the current top, mlCount - 1.
        ReDim Preserve madDate(lSize - 1)

        'Add lGrowSize portion of the array
        lRet = CalculateTBO(mdEndDate, mlCount - 1, lSize - 1, False)
        If lRet < 0 Then Return False

        'Shorten the array if we didn't use all the bars we had
        If lRet < lGrowSize Then
            ' Unfilled slots are cut off so mlCount keeps matching the array length; e.g. 190
            ' requested and 120 built leave mlCount + 120 slots.
            ReDim Preserve madDate(mlCount + lRet - 1)
        End If
        mlCount = mlCount + lRet

        Return True

    End Function

    '----------------------------------------------------------------------------
    ' Backward Calculate Trade Bar Offsets
    ' Calculate a partial array of trade bar offsets moving backwards in time
    '----------------------------------------------------------------------------
    Private Function CalculateTBOBackward(ByVal lGrowSize As Integer) As Boolean
        Dim lSize As Integer
        Dim lRet As Integer

        'Increase the size of the array to allow for lGrowSize period dates
        lSize = mlCount + lGrowSize
        ' After enlarging, the existing bars are shifted up by lGrowSize so the new earlier bars
        ' can be written below them.
        ReDim Preserve madDate(lSize - 1)

        'Move the currently calculated data upwards to make room for an lGrowSize size
        'portion of the array
        MoveDateArray(madDate, lGrowSize, 0, mlCount)

        'Add lGrowSize element portion of the array
        lRet = CalculateTBO(mdStartDate, 0, lGrowSize, True)
        If lRet < 0 Then Return False

        'Shorten the array if we didn't use all the bars we had and move
        'existing data to the bottom of the array
        If lRet < lGrowSize Then
            ' With fewer bars than requested, the built bars start at lGrowSize - lRet, so that
            ' block and the old bars are moved down to index 0 before trimming; e.g. 550 requested
            ' and 300 built move mlCount + 300 entries from index 250 to 0.
            MoveDateArray(madDate, 0, lGrowSize - lRet, mlCount + lRet)
            ReDim Preserve madDate(mlCount + lRet - 1)
        End If
        mlCount = mlCount + lRet

        'Set our new bounds
        mlFirstTBO = mlFirstTBO - lRet

        Return True

    End Function

    Private Function GetGrowSize(ByVal bForward As Boolean) As Integer
        ' Backward steps are larger than forward ones for daily and longer periods, e.g. daily
        ' grows by 100 bars forward and 500 backward; minute bars and other periodicities use 500
        ' both ways.
        Select Case mnPeriodicity  'periodicity
            Case enuPeriodicity.enuPeriodMinutes
                Return 500
            Case enuPeriodicity.enuPeriodDaily
                Return CInt(IIf(bForward, 100, 500))
            Case enuPeriodicity.enuPeriodWeekly
                Return CInt(IIf(bForward, 50, 200))
            Case enuPeriodicity.enuPeriodMonthly
                Return CInt(IIf(bForward, 30, 100))
            Case enuPeriodicity.enuPeriodQuarterly
                Return CInt(IIf(bForward, 10, 50))
            Case enuPeriodicity.enuPeriodYearly
                Return CInt(IIf(bForward, 10, 30))
            Case Else
                Return 500
        End Select
    End Function

    '---------------------------------------------------------------------------
    '   Update Date Bounds
    '   Purpose: Update the minimum and maximum dates for the array given
    '   the specified period and compression
    '---------------------------------------------------------------------------
    Private Sub UpdateDateBounds()
        'set up the maximum date
        Select Case CInt(mnPeriodicity) 'periodicity
            ' The maximum is the current time plus a horizon per periodicity, e.g. 3650 days for
            ' minute bars, so it moves forward with each call.
            Case enuPeriodicity.enuPeriodMinutes
                mdMaxDate = DateAdd(DateInterval.Day, 3650, MyNow())
            Case enuPeriodicity.enuPeriodDaily 'daily
                mdMaxDate = DateAdd(DateInterval.Day, 10000, MyNow())
            Case enuPeriodicity.enuPeriodWeekly 'weekly
                mdMaxDate = DateAdd(DateInterval.WeekOfYear, 1000, MyNow())
            Case enuPeriodicity.enuPeriodMonthly
                mdMaxDate = DateAdd(DateInterval.Month, 1000, MyNow())
            Case enuPeriodicity.enuPeriodQuarterly
                mdMaxDate = DateAdd(DateInterval.Quarter, 500, MyNow())
            Case enuPeriodicity.enuPeriodYearly
                mdMaxDate = DateAdd(DateInterval.Year, 100, MyNow())
            Case Else
                mdMaxDate = DateAdd(DateInterval.Day, 100, MyNow())
        End Select

        'Never try to calculate past 1/18/2038.
        If mdMaxDate > #1/18/2038# Then
            mdMaxDate = #1/18/2038#
        End If
        ' The capped maximum is rolled to this series' next trade date, then past holidays, and
        ' stored in FixDateDST form like madDate.
        mdMaxDate = moTradePeriod.MakeNextTradeDate(mdMaxDate, mnPeriodicity, mnCompression, mbIgnoreHolidays)
        If Not mbIgnoreHolidays Then
            Do While moTradePeriod.IsHoliday(mdMaxDate)
                mdMaxDate = moTradePeriod.MakeNextTradeDate(mdMaxDate, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
            Loop
        End If


        mdMaxDate = moTradePeriod.FixDateDST(mdMaxDate)
        ' The minimum is computed only once: once set and below the maximum it is reused, so only
        ' Reset, which empties mdMinDate, makes it recompute.
        If mdMinDate <> Date.MinValue AndAlso mdMinDate < mdMaxDate Then Exit Sub

        If (mnPeriodicity = enuPeriodicity.enuPeriodMinutes) Then 'for intraday--calculate on a session basis
            Dim dDateZero As Date
            Dim dTime As Date
            Dim lMinutes As Integer
            Dim lTotalSec As Integer
            Dim lNumBars As Integer
            Dim i As Integer

            'Count the bars of all sessions in a week
            dDateZero = GetDateZero(mdMaxDate, dTime)
            With moTradePeriod
                ' Each session's bar count is rounded up to include a partial last bar. E.g. five
                ' sessions of 390 minutes at compression 5 give 5 times 78 = 390 bars, and
                ' lNumBars = 390 / 7 + 1 = 56.7, which CInt rounds to 57.
                For i = 0 To .NumSessions - 1

                    lMinutes = CInt(DateDiff(DateInterval.Minute, _
                            dDateZero.AddTicks(moTradePeriod(i).Ticks), _
                            dDateZero.AddTicks(.SessionClose(i).Ticks)))
                    lTotalSec = lTotalSec + lMinutes \ mnCompression
                    If lMinutes Mod mnCompression > 0 Then
                        lTotalSec = lTotalSec + 1  'count the partial bar at the end of the session
                    End If
                Next i
            End With
            lNumBars = CInt(lTotalSec / 7 + 1)

            ' The walk back starts from the first stored bar once the array is built, otherwise
            ' from the current time.
            If mbTBOInitialized And mlCount > 0 Then
                mdMinDate = madDate(0)
            Else
                mdMinDate = MyNow()
            End If
            i = mlFirstTBO
            ' Steps back one day for every lNumBars TBO numbers below mlFirstTBO, leaving about
            ' two days' worth unused, and never past the fixed floor date.
            Do While i > 2 * lNumBars
                mdMinDate = DateAdd(DateInterval.Day, -1, mdMinDate)
                If mdMinDate < #1/1/1970# Then
                    mdMinDate = #1/1/1970#
                    Exit Do
                End If
                i = i - lNumBars
            Loop


        Else
            ' Non-minute series use the fixed floor date directly.
            mdMinDate = #1/1/1970#
        End If
        ' The minimum is moved to its bar start and then forward until it is strictly after the
        ' floor and, unless holidays are ignored, not a holiday; intraday series advance one day
        ' at a time, others one uncompressed period.
        mdMinDate = moTradePeriod.MakeTradeDate(mdMinDate, mnPeriodicity, mnCompression, mbIgnoreHolidays)
        Do Until mdMinDate > #1/1/1970# AndAlso (mbIgnoreHolidays OrElse Not moTradePeriod.IsHoliday(mdMinDate))
            If IsIntradayPeriodicity(mnPeriodicity) Then
                mdMinDate = moTradePeriod.MakeNextTradeDate(mdMinDate, enuPeriodicity.enuPeriodDaily, 1, mbIgnoreHolidays)
            Else
                mdMinDate = moTradePeriod.MakeNextTradeDate(mdMinDate, mnPeriodicity, 1, mbIgnoreHolidays)
            End If
        Loop

        mdMinDate = moTradePeriod.FixDateDST(mdMinDate)

    End Sub

    Private Sub CalcNumBarsPerYear()
        Select Case CInt(mnPeriodicity)
            Case enuPeriodicity.enuPeriodDaily
                ' Daily assumes 52 weeks of 5 days, 260 bars.
                mlNumBarsPerYear = 52 * 5
            Case enuPeriodicity.enuPeriodWeekly
                mlNumBarsPerYear = 52
            Case enuPeriodicity.enuPeriodMinutes
                ' Intraday scales 260 days by the number of bars in session 0 on the current date;
                ' e.g. a 390-minute session at compression 5 gives 260 times 78 = 20280. Those
                ' session lookups raise an error if the current time is below mdMinDate.
                Dim dTimeNow As Date = MyNow()
                Dim dStartTime As Date = INSTradePeriodPC_SessionOpen(dTimeNow, 0)
                Dim dEndTime As Date = INSTradePeriodPC_SessionClose(dTimeNow, 0)
                mlNumBarsPerYear = CInt(52 * 5 * (CDbl(Math.Abs(dEndTime.Ticks - dStartTime.Ticks)) / (mnCompression * DATE_MINUTE.Ticks)))
            Case enuPeriodicity.enuPeriodMonthly
                mlNumBarsPerYear = 12
            Case enuPeriodicity.enuPeriodQuarterly
                mlNumBarsPerYear = 4
            Case Else
                ' Periodicities other than daily, weekly, monthly, quarterly and intraday report 1.
                mlNumBarsPerYear = 1
        End Select
    End Sub

    Private Function InSessionInternal(ByVal dDate As Date) As Boolean
        Dim bDateValid As Boolean
        Dim dDateZero As Date
        Dim dTime As Date
        Dim nSessionNum As Integer

        ' Like InSession, but with no holiday check and no floor-date error; ValidateDate uses it
        ' for minute bars.
        dDate = moTradePeriod.UnfixDateDST(dDate)
        dDateZero = GetDateZero(dDate, dTime)

        'Check if the date falls in a session on a valid trade date
        nSessionNum = moTradePeriod.GetTradeSessionNumber(dTime, mnPeriodicity, bDateValid)
        If bDateValid AndAlso nSessionNum >= 0 Then
            InSessionInternal = True
        End If
    End Function

    Private Function DetermineInitialDate() As Date
        Dim dNow As Date = MyNow()
        Dim dInitialDate As Date
        Dim nPeriodicity As enuPeriodicity = mnPeriodicity
        Dim nCompression As Short = mnCompression

        ' Compressed non-intraday series place their newest bar on the next larger period at
        ' compression 1, e.g. daily compression 3 uses weekly bars and quarterly uses yearly;
        ' yearly stays yearly.
        If Not IsIntradayPeriodicity(mnPeriodicity) AndAlso mnCompression > 1 Then
            Select Case mnPeriodicity
                Case enuPeriodicity.enuPeriodDaily 'daily
                    nPeriodicity = enuPeriodicity.enuPeriodWeekly
                Case enuPeriodicity.enuPeriodWeekly 'weekly
                    nPeriodicity = enuPeriodicity.enuPeriodMonthly
                Case enuPeriodicity.enuPeriodMonthly
                    nPeriodicity = enuPeriodicity.enuPeriodQuarterly
                Case enuPeriodicity.enuPeriodQuarterly
                    nPeriodicity = enuPeriodicity.enuPeriodYearly
                Case enuPeriodicity.enuPeriodYearly
                    'Do nothing
                Case Else
                    Throw New ApplicationException("Invalid periodicity: " & mnPeriodicity.ToString)
            End Select
            nCompression = 1
        End If

        'Calculate the next date for this period/compression
        dInitialDate = moTradePeriod.MakeNextTradeDate(dNow.AddHours(1), nPeriodicity, nCompression, mbIgnoreHolidays)
        If Not mbIgnoreHolidays Then
            ' A holiday bar is replaced by the bar containing the second before it, repeating
            ' until a non-holiday bar is found.
            Do While moTradePeriod.IsHoliday(dInitialDate)
                'Go back to the previous trade date.
                dInitialDate = dInitialDate.AddSeconds(-1)
                dInitialDate = moTradePeriod.MakeTradeDate(dInitialDate, nPeriodicity, nCompression, mbIgnoreHolidays)
            Loop
        End If

        Return dInitialDate

    End Function

    Private Sub AddDateOffset(ByRef dDate As Date)
        ' Shifts the date in place by mnOffset units of mnOffsetPeriodicity, with a week counted
        ' as 5 days, so an offset of 2 weekly units adds 10 days; other periodicities throw
        ' NotSupportedException, which CalculateTBOInitial catches and logs.
        If mnOffset = 0 Then Exit Sub
        Select Case mnOffsetPeriodicity 'periodicity
            Case enuPeriodicity.enuPeriodMinutes 'echo 1 Minute
                dDate = dDate.AddMinutes(mnOffset)
            Case enuPeriodicity.enuPeriodDaily 'echo 1 Day
                dDate = dDate.AddDays(mnOffset)
            Case enuPeriodicity.enuPeriodWeekly 'Echo 1 week
                dDate = dDate.AddDays(mnOffset * 5)
            Case enuPeriodicity.enuPeriodMonthly 'echo 1 Month
                dDate = dDate.AddMonths(mnOffset)
            Case enuPeriodicity.enuPeriodQuarterly 'echo 1 Quarter
                dDate = dDate.AddMonths(mnOffset * 3)
            Case enuPeriodicity.enuPeriodYearly
                dDate = dDate.AddYears(mnOffset)
            Case Else
                Throw New NotSupportedException(String.Format("{0} not suported as trade period offset", mnOffsetPeriodicity))
        End Select

    End Sub

End Class
