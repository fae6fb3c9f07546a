Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("81AC10B4-B52F-44AB-B001-48AD71A0CD95")> _
Public Interface IOTDP

	''' <summary>
	''' Initialize wires in the timeframe, trade period, manager, commodity and seasonality objects
	''' together with the symbol key and tick size.
	''' </summary>
	Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oTimeframe As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As IOTCOTCommodityData, ByVal oSeasonalityData As IOTSeasonalityData)

    'Symbol
    ReadOnly Property Symbol() As String

    'CountryCode
    ReadOnly Property Country() As String

    'Exchange Symbol (from vendor data)
    ReadOnly Property Exchange() As String

    'Symbol type
    ReadOnly Property SymbolType() As enuSymbolType

    'Timeframe periodicity
    ReadOnly Property Periodicity() As enuPeriodicity

    'Timeframe compression
    ReadOnly Property Compression() As Short

    'TickSize
    ReadOnly Property TickSize() As Double

    'Status
    ReadOnly Property LastUpdated() As Date

    'InitialSize
    Property InitialSize() As Integer

    'TradePeriodPC
    ReadOnly Property TradePeriodPC() As INSTradePeriodPC

    'Num Records
    ReadOnly Property NumRec() As Integer

    'Number of Prie Records Array
    ReadOnly Property ArrOpen() As Single()
    ''' <summary>
    ''' These return whole arrays that use the same record index as the per-record properties below.
    ''' </summary>
    ReadOnly Property ArrHigh() As Single()
    ReadOnly Property ArrLow() As Single()
    ReadOnly Property ArrClose() As Single()
    ReadOnly Property ArrVolume() As Single()
    ReadOnly Property ArrDate() As Date()
    ReadOnly Property ArrTBO() As Integer()
    ReadOnly Property ArrOpenInt() As Single()

	'ReadOnly Price Fields
    Default ReadOnly Property Open(ByVal lRec As Integer) As Single
    ''' <summary>
    ''' As the default property, dp(lRec) returns the open of record lRec.
    ''' </summary>
    ReadOnly Property High(ByVal lRec As Integer) As Single
    ReadOnly Property Low(ByVal lRec As Integer) As Single
    ReadOnly Property Close(ByVal lRec As Integer) As Single
    ReadOnly Property Volume(ByVal lRec As Integer) As Single
    ReadOnly Property [Date](ByVal lRec As Integer) As Date
    ''' <summary>
    ''' TBO is read-write, unlike the other per-record fields.
    ''' </summary>
    Property TBO(ByVal lRec As Integer) As Integer
    ReadOnly Property OpenInt(ByVal lRec As Integer) As Single

	'ProfitData
    Property ProfitData() As IProfitData

    'Check if OHLCV Fields are out of sync
    ReadOnly Property Dirty() As Boolean

    'Returns the record numeber for a given date (front record preferable if multiple records found).
    Function FindRecordByDate(ByVal dDate As Date) As Integer

    'Returns the record numeber for a given TBO (front record preferable if multiple records found).
    Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
    ''' <summary>
    ''' These take an explicit timeframe, unlike the INSTradePeriodPC versions that use the period's
    ''' own timeframe.
    ''' </summary>
    Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
    Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date

    'Release's all the calculation objects.
    Sub RemoveCalculations(ByVal bIncludeNative As Boolean)

    'Adds a calculation object to the data probe.
    Sub AddCalculation(ByVal oCalculations As INSCalculations)

    'Quarry's if a calculation is present.
    Function CalculationExist(ByVal sIdentifier As String) As Boolean

    'Get the calculation object
    Function GetCalculation(ByVal sIdentifier As String) As INSCalculations

    'Deletes and removes a calaculation from the list.
    Sub RemoveCalculation(ByVal oCalculations As INSCalculations)

    'Update all calculations from a given point
    Sub UpdateCalculations(ByVal lStartRec As Integer)

    'Get the common calculation object
    Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As INSCalculations

    'Copies the current OHLCV Fields to a new contract.
    Function Copy() As IOTDP
    ''' <summary>
    ''' This overload copies only nNumRec records.
    ''' </summary>
    Function Copy(ByVal nNumRec As Integer) As IOTDP

    'Add a bar and calculate it.
    Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)

    'Adds new Data bars to the Data Probe and returns the total number of records.
    Function AddBarsToDP(ByVal nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single, ByVal bAdjustDailyData As Boolean, ByVal bUseRawData As Boolean) As Integer

    'Get a DP
    Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP

    Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP
    ''' <summary>
    ''' This matches GetDPEx apart from the extra bKeepReference flag.
    ''' </summary>
    Function GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As IOTDP

    'Used to set the data buffer directly...(Do not free the arr buffers until done.)
    Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)
    ''' <summary>
    ''' TBO values are set separately from SetPriceArr, so set both when replacing buffers.
    ''' </summary>
    Sub SetArrTBO(ByRef alTBO() As Integer)

    ''' <summary>
    ''' This sets the record count without supplying any data.
    ''' </summary>
    Sub SetNumRec(ByVal lNumRec As Integer)
    Sub SetPrice(ByVal lNumRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
    ''' <summary>
    ''' dDate is passed ByRef even though it is the value being stored.
    ''' </summary>
    Sub SetDate(ByVal lNumRec As Integer, ByRef dDate As Date)

    'Symbol functions
    Function GetSymbolObject() As INSSymbol
    ''' <summary>
    ''' This changes the symbol key without re-running Initialize.
    ''' </summary>
    Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

    'Returns the pivot point for a given market date (may not exist)
    Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer

End Interface
