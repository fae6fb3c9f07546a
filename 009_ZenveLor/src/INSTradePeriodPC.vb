<System.Runtime.InteropServices.Guid("B198DD90-C957-4336-9D25-3169A4F1B0BA")> _
Public Interface INSTradePeriodPC
    ''' <summary>
    ''' This takes the concrete COTDPBase, not an interface, so only that class hierarchy can be
    ''' attached.
    ''' </summary>
    Sub SetDP(ByVal oDP As COTDPBase)

    ReadOnly Property Country() As String
    ReadOnly Property Symbol() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property Periodicity() As enuPeriodicity
    ReadOnly Property Compression() As Short

    'Base resolution timeframe
    ReadOnly Property BasePeriodicity() As enuPeriodicity
    ReadOnly Property BaseCompression() As Short

    ReadOnly Property Offset() As Integer 'in minutes

    ReadOnly Property TickSize() As Double
    ReadOnly Property PriceModifier() As Double
    ''' <summary>
    ''' NumSessions and NumDailySessions are separate counts. Do not use one in place of the other.
    ''' </summary>
    ReadOnly Property NumSessions() As Short

    'Modification for multiple sessions...WatchIng sessions which span midnight...so
    'two derived classes are created...one for single day session and the other for
    'multiday session
    ReadOnly Property NumDailySessions() As Short
    ''' <summary>
    ''' As the default property, period(date, n) gives the open of session n for that week date.
    ''' </summary>
    Default ReadOnly Property SessionOpen(ByVal dWeekDate As Date, ByVal nSession As Short) As Date
    ReadOnly Property SessionClose(ByVal dWeekDate As Date, ByVal nSession As Short) As Date
    ReadOnly Property SessionNumber(ByVal dDate As Date) As Short
    ReadOnly Property AllSessions() As Boolean

    'When calculating optimal expectences, this needs to be multiplied by this amt
    ReadOnly Property NumBarsPerYear() As Integer

    'Used to assign trade date for local management of cash-fx data.
    ReadOnly Property TimeZone() As enuNSTimeZone

    'Make a trade date
    Function MakeTradeDate(ByVal dDate As Date) As Date


    'TBO referenced to the next/prev market event in the correct time zone
    Function ConvertTBOToDate(ByVal lTBO As Integer) As Date
    ''' <summary>
    ''' ConvertTBOToDate and ConvertDateToTBO are an inverse pair for this trade period.
    ''' </summary>
    Function ConvertDateToTBO(ByVal dDate As Date) As Integer
    Function DateBarsAfter(ByVal dDate As Date, ByVal lNumBars As Integer) As Date
    Function PrevTradeDate(ByVal dDate As Date) As Date
    Function NextTradeDate(ByVal dDate As Date) As Date
    Function NumTradeBarsBetween(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer

    'validate a date
    Overloads Function ValidateDate(ByVal dDate As Date, ByVal nRec As Integer, ByRef dValidDate As Date, ByRef lTBO As Integer) As Boolean

    Function InSession(ByVal dDate As Date) As Boolean

    'Alignment functions....maps date to bar open/close
    Function MakeOpenDate(ByVal dDate As Date) As Date
    Function MakeCloseDate(ByVal dDate As Date) As Date
    Function MakeBarOpenDate(ByVal dDate As Date) As Date
    Function MakeBarCloseDate(ByVal dDate As Date) As Date

    Function DateTZLocalToExchange(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date
    Function DateTZExchangeToLocal(ByVal dDate As Date, ByVal bUseDST As Boolean) As Date

    'Is daylight savings time
    Function IsDuringDST(ByVal dDate As Date) As Boolean

    'Validate a daily/weekly/monthly date
    Function AdjustDailyDate(ByVal dDate As Date, ByVal bLocalTime As Boolean, ByRef dAdjustDate As Date) As Boolean

    'Calculation functions.
    Function IsValidDate(ByVal dDate As Date) As Boolean   'Validates trading days first, and holidays
    Function IsHoliday(ByVal dDate As Date) As Boolean     'Validates holidays

    ''' <summary>
    ''' Both bounds come back ByRef in a single call.
    ''' </summary>
    Sub GetDateBounds(ByRef pdMinDate As Date, ByRef pdMaxDate As Date)

    ''' <summary>
    ''' bReverse selects the direction of the DST adjustment.
    ''' </summary>
    Function AdjustDateDST(ByVal dDate As Date, ByVal bReverse As Boolean) As Date

    ReadOnly Property HasOvernightSessions() As Boolean

    ''' <summary>
    ''' The start and end arrays are filled ByRef together. Entry i of each describes the same
    ''' holiday range.
    ''' </summary>
    Function GetHolidays(ByRef adHolidayStart() As Date, ByRef adHolidayEnd() As Date) As Integer
End Interface
