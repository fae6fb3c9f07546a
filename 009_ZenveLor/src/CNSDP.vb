Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' CNSDP is the base class for public data providers ().
''' </summary>
''' <remarks></remarks>
Public MustInherit Class CNSDPBase
    Inherits MarshalByRefObject
    Implements INSDP

    ''' <summary>
    ''' Gets average true range
    ''' </summary>
    ''' <param name="nRec">Index in the array to be used</param>
    Public MustOverride ReadOnly Property ATR(ByVal nRec As Integer) As Single Implements INSDP.ATR
    ''' <summary>
    ''' Gets average true range
    ''' </summary>
    ''' <param name="nrec">Index in the array to be used</param>
    ''' <param name="lPeriods"></param>
    Public MustOverride ReadOnly Property ATREx(ByVal nrec As Integer, ByVal lPeriods As Integer) As Single Implements INSDP.ATREx

    Public MustOverride ReadOnly Property Close(ByVal nRec As Integer) As Single Implements INSDP.Close

    Public MustOverride ReadOnly Property [Date](ByVal nRec As Integer) As Date Implements INSDP.Date

    ''' <summary>
    ''' Gets the closing date for the current record
    ''' </summary>
    ''' <param name="nRec"></param>
    Public MustOverride ReadOnly Property CloseDate(ByVal nRec As Integer) As Date Implements INSDP.CloseDate

    ''' <summary>
    ''' Indicates whether this is an open-high-low-close instrument or just a tick instrument
    ''' </summary>
    Public MustOverride ReadOnly Property OHLC() As Boolean

    ''' <summary>
    ''' Finds the record index for a specific date
    ''' </summary>
    ''' <param name="dDate">The search date</param>
    Public MustOverride Function FindRecordByDate(ByVal dDate As Date) As Integer Implements INSDP.FindRecordByDate

    ''' <summary>
    ''' Finds the record index for a specific closing date
    ''' </summary>
    ''' <param name="dDate">The search date</param>
    Public MustOverride Function FindRecordByCloseDate(ByVal dDate As Date) As Integer Implements INSDP.FindRecordByCloseDate

    ''' <summary>
    ''' The record of the bar an order was submitted on, -1 when the data has no such bar.
    ''' </summary>
    Public Function RecordForOrder(ByVal oOrder As IOrder) As Integer
        Return FindRecordByDate(oOrder.BarSubmittedDate)
    End Function

    ''' <summary>
    ''' Get a data provider with a different time frame
    ''' </summary>
    ''' <param name="nType"></param>
    ''' <param name="nPeriodicity"></param>
    ''' <param name="nCompression"></param>
    Public MustOverride Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase

    ''' <summary>
    ''' Get a data provider with a given symbol and different time frame
    ''' </summary>
    ''' <param name="sSymbol">Trade symbol</param>
    ''' <param name="sCountry">Country (2 letters plus null terminator)</param>
    ''' <param name="sExchange">Exchange code (7 letters plus null terminator)</param>
    ''' <param name="nSymbolType">Type of trading instrument</param>
    ''' <param name="nPeriodicity">Bar periodicity</param>
    ''' <param name="nCompression">New periodicity multiple</param>
    Public MustOverride Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                                 ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase

    ''' <summary>
    ''' Get a data provider with a given symbol and different time frame
    ''' </summary>
    ''' <param name="sSymbol">Trade symbol</param>
    ''' <param name="sCountry">Country (2 letters plus null terminator)</param>
    ''' <param name="sExchange">Exchange code (7 letters plus null terminator)</param>
    ''' <param name="nSymbolType">Type of trading instrument</param>
    ''' <param name="nPeriodicity">Bar periodicity</param>
    ''' <param name="nCompression">New periodicity multiple</param>
    ''' <param name="bKeepReference"></param>
    Public MustOverride Function GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                                 ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As CNSDPBase

    ''' <summary>
    ''' Gets a trade period object for different time frames
    ''' </summary>
    ''' <param name="nPeriodicity">Bar periodicity</param>
    ''' <param name="nCompression">New periodicity multiple</param>
    Public MustOverride ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC Implements INSDP.TradePeriod

    Public MustOverride ReadOnly Property High(ByVal nRec As Integer) As Single Implements INSDP.High

    Public MustOverride ReadOnly Property Low(ByVal nRec As Integer) As Single Implements INSDP.Low

    Public MustOverride ReadOnly Property Period() As IPeriod Implements INSDP.Period

    Public MustOverride ReadOnly Property Volume(ByVal nRec As Integer) As Single Implements INSDP.Volume

    Public MustOverride ReadOnly Property OpenInt(ByVal nRec As Integer) As Single Implements INSDP.OpenInt

    ''' <summary>
    ''' Optionable object associated with this instrument
    ''' </summary>
    Public MustOverride Property OptionData() As IOptionable Implements INSDP.OptionData

    ''' <summary>
    '''  Returns True if we support options   
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property SupportsOptions() As Boolean Implements INSDP.SupportsOptions

    Public MustOverride ReadOnly Property Symbol() As String Implements INSDP.Symbol
    Public MustOverride ReadOnly Property Country() As String Implements INSDP.Country
    Public MustOverride ReadOnly Property Exchange() As String Implements INSDP.Exchange
    Public MustOverride ReadOnly Property SymbolType() As enuSymbolType Implements INSDP.SymbolType
    Public MustOverride ReadOnly Property Periodicity() As enuPeriodicity Implements INSDP.Periodicity
    Public MustOverride ReadOnly Property Compression() As Short Implements INSDP.Compression
    Public MustOverride ReadOnly Property TickSize() As Double Implements INSDP.TickSize
    Public MustOverride ReadOnly Property NumRec() As Integer Implements INSDP.NumRec
    Public MustOverride ReadOnly Property Open(ByVal nRec As Integer) As Single Implements INSDP.Open
    Public MustOverride Property ProfitData() As IProfitData

    ''' <summary>
    ''' Gets an array of closing prices (as single)
    ''' </summary>
    Public MustOverride Function ArrClose() As Single()

    ''' <summary>
    ''' Gets an array of dates (as date objects)
    ''' </summary>
    Public MustOverride Function ArrDate() As Date()

    ''' <summary>
    ''' Gets an array of high prices (as single)
    ''' </summary>
    Public MustOverride Function ArrHigh() As Single()

    ''' <summary>
    ''' Gets an array of low prices (as single)
    ''' </summary>
    Public MustOverride Function ArrLow() As Single()

    ''' <summary>
    ''' Gets an array of open prices (as single)
    ''' </summary>
    Public MustOverride Function ArrOpen() As Single()

    ''' <summary>
    ''' Get an array of volumes (as single)
    ''' </summary>
    Public MustOverride Function ArrVolume() As Single()

    ''' <summary>
    ''' Get an array of open interests (as single)
    ''' </summary>
    Public MustOverride ReadOnly Property ArrOpenInt() As Single()

    ''' <summary>
    ''' Gets an array of values for one of the fundamentals defined in cnsymbols.bas
    ''' </summary>
    ''' <param name="nFundamental">Fundamental type</param>
    Public MustOverride Function ArrFundamentalsSingle(ByVal nFundamental As enuFundamentalHistoricalField) As Single()

    ''' <summary>
    ''' Get an array of dates when the fundamental values are available
    ''' </summary>
    ''' <param name="nFundamental">Fundamental type</param>
    Public MustOverride Function ArrFundamentalsDate(ByVal nFundamental As enuFundamentalHistoricalField) As Date()

    ''' <summary>
    ''' Gets the price for the first instrument in the pairtrading DP
    ''' </summary>
    ''' <param name="nPriceTYpe">Price type</param>
    ''' <param name="dDate">Bar date</param>
    Public MustOverride ReadOnly Property PairPrice1(ByVal nPriceTYpe As enuPrice, ByVal dDate As Date) As Single

    ''' <summary>
    ''' The price for the second instrument in the pairtrading DP
    ''' </summary>
    ''' <param name="nPriceTYpe">Price type</param>
    ''' <param name="dDate">Bar date</param>
    Public MustOverride ReadOnly Property PairPrice2(ByVal nPriceTYpe As enuPrice, ByVal dDate As Date) As Single

    ''' <summary>
    ''' The DP for the first instrument in the pairtrading DP
    ''' </summary>
    Public MustOverride Property PairDP1() As IOTDP
    ''' <summary>
    ''' The DP for the second instrument in the pairtrading DP
    ''' </summary>
    Public MustOverride Property PairDP2() As IOTDP

    ''' <summary>
    ''' The weight for the first instrument in the pairtrading DP
    ''' </summary>
    ''' <param name="nRec"></param>
    Public MustOverride ReadOnly Property PairWeight1(ByVal nRec As Integer) As Single

    ''' <summary>
    ''' The weight for the second instrument in the pairtrading DP
    ''' </summary>
    Public MustOverride ReadOnly Property PairWeight2(ByVal nRec As Integer) As Single

    ''' <summary>
    ''' Get an array of the current Ratios/Spread Prices  
    ''' </summary>
    Public MustOverride Function ArrPairRatio() As Single()

    ''' <summary>
    ''' Spread Operation to do when FIVL is using DP1/DP2 
    ''' </summary>
    Public MustOverride Property SpreadOperation() As enuSpreadOperation

    ''' <summary>
    ''' Is this DP a Pair Trader.
    ''' </summary>
    Public MustOverride Property IsPairTrader() As Boolean

    ''' <summary>
    ''' INSDP exposes the arrays as read-only properties, while this class declares them as
    ''' functions. These private members forward to the overridable versions, so derived classes
    ''' implement each array only once.
    ''' </summary>
    Private ReadOnly Property INSDP_ArrClose() As Single() Implements INSDP.ArrClose
        Get
            Return ArrClose()
        End Get
    End Property

    Private ReadOnly Property INSDP_ArrDate() As Date() Implements INSDP.ArrDate
        Get
            Return ArrDate()
        End Get
    End Property

    Private ReadOnly Property INSDP_ArrHigh() As Single() Implements INSDP.ArrHigh
        Get
            Return ArrHigh()
        End Get
    End Property

    Private ReadOnly Property INSDP_ArrLow() As Single() Implements INSDP.ArrLow
        Get
            Return ArrLow()
        End Get
    End Property

    Private ReadOnly Property INSDP_ArrOpen() As Single() Implements INSDP.ArrOpen
        Get
            Return ArrOpen()
        End Get
    End Property

    Private ReadOnly Property INSDP_ArrVolume() As Single() Implements INSDP.ArrVolume
        Get
            Return ArrVolume()
        End Get
    End Property

    Private ReadOnly Property INSDP_ArrOpenInt() As Single() Implements INSDP.ArrOpenInt
        Get
            ' ArrOpenInt is already a property in this class, so it is forwarded without
            ' parentheses.
            Return ArrOpenInt
        End Get
    End Property

    Private Function INSDP_GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP Implements INSDP.GetDP
        ' No cast is needed here, because CNSDPBase implements INSDP.
        Return GetDP(nType, nPeriodicity, nCompression)
    End Function

    Private Function INSDP_GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                   ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSDP Implements INSDP.GetDPEx
        Return GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
    End Function

    Private Function INSDP_GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                     ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As INSDP Implements INSDP.GetDPExEx
        Return GetDPExEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, bKeepReference)
    End Function
End Class

''' <summary>
''' COTDPBase is the base class for "Option" data providers ().
''' </summary>
''' <remarks></remarks>
Partial Public MustInherit Class COTDPBase
    Inherits CNSDPBase
    Implements IOTDP

    Public MustOverride Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, _
                                   ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean) Implements IOTDP.AddBar

    ''' <summary>
    ''' The arrays are passed ByRef, so an override may replace the caller's arrays rather than
    ''' only read them.
    ''' </summary>
    Public MustOverride Function AddBarsToDP(ByVal nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single, ByVal bAdjustDailyData As Boolean, ByVal bUseRawData As Boolean) As Integer Implements IOTDP.AddBarsToDP
    Public MustOverride Sub AddCalculation(ByVal oCalculation As CCalculationsBase)
    Public MustOverride Function CalculationExist(ByVal sIdentifier As String) As Boolean Implements IOTDP.CalculationExist
    Public MustOverride Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements IOTDP.ConvertDateToTBO
    Public MustOverride Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date Implements IOTDP.ConvertTBOToDate
    Public MustOverride ReadOnly Property Dirty() As Boolean Implements IOTDP.Dirty

    Public MustOverride Function Copy() As IOTDP
    Public MustOverride Function Copy(ByVal nNumRec As Integer) As IOTDP

    Public MustOverride ReadOnly Property ArrTBO() As Integer() Implements IOTDP.ArrTBO
    Public MustOverride Function FindRecordByTBO(ByVal lTBO As Integer) As Integer Implements IOTDP.FindRecordByTBO
    Public MustOverride Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase
    Public MustOverride Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase

    ''' <summary>
    ''' Only a direct call to this overload can pass False for bSetTradePeriodDP; the
    ''' IOTDP.Initialize route always passes True.
    ''' </summary>
    Public MustOverride Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, _
                                 ByVal oTimeframe As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, _
                                 ByVal oSeasonalityData As CSeasonalityBase, ByVal bSetTradePeriodDP As Boolean)

    Public MustOverride Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)
    Public MustOverride Sub RemoveCalculations(ByVal bIncludeNative As Boolean) Implements IOTDP.RemoveCalculations
    Public MustOverride Property TBO(ByVal nRec As Integer) As Integer Implements IOTDP.TBO
    Public MustOverride ReadOnly Property TradePeriodPC() As INSTradePeriodPC Implements IOTDP.TradePeriodPC
    Public MustOverride Sub UpdateCalculations(ByVal lStartRec As Integer) Implements IOTDP.UpdateCalculations
    ''' <summary>
    ''' alTBO is passed ByRef, so an override may replace the caller's array.
    ''' </summary>
    Public MustOverride Sub SetArrTBO(ByRef alTBO() As Integer) Implements IOTDP.SetArrTBO
    Public MustOverride Sub SetDate(ByVal nRec As Integer, ByRef dDate As Date) Implements IOTDP.SetDate
    Public MustOverride Sub SetPrice(ByVal nRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, _
                                ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single) Implements IOTDP.SetPrice
    ''' <summary>
    ''' The arrays are passed ByRef, so an override may replace the caller's arrays.
    ''' </summary>
    Public MustOverride Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, _
                                ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single) Implements IOTDP.SetPriceArr
    Public MustOverride Sub SetNumRec(ByVal lNumRec As Integer) Implements IOTDP.SetNumRec
    Public MustOverride Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)
    Public MustOverride Function COTCmdtyData() As CCOTCommodityDataBase
    Public MustOverride Function SeasonalityData() As CSeasonalityBase
    Public MustOverride Function GetSymbolObject() As INSSymbol Implements IOTDP.GetSymbolObject
    Public MustOverride Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IOTDP.SetSymbol
    Public MustOverride Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
    Public MustOverride Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer Implements IOTDP.GetPivotPointForDate

    'and these for backwards compatibility
    Public MustOverride Function GetDPMgr() As IOTDPMgr
    Public MustOverride Sub AdjustDPDataWithPriceModifier(ByVal fPriceModifier As Single)
    Public MustOverride Function ReduceDataByEndDate(ByVal dEndDate As Date) As Boolean
    Public MustOverride Function ReduceDataByStartDate(ByVal dStartDate As Date) As Boolean

    ''' <summary>
    ''' Number of records to be allocated on initialization
    ''' </summary>
    Public MustOverride Property InitialSize() As Integer Implements IOTDP.InitialSize

    Public MustOverride ReadOnly Property LastUpdated() As Date Implements IOTDP.LastUpdated

    ''' <summary>
    ''' IOTDP exposes the same arrays again. These members forward to the single overridable
    ''' implementation, just as the INSDP members do.
    ''' </summary>
    Private ReadOnly Property IOTDP_ArrClose() As Single() Implements IOTDP.ArrClose
        Get
            Return ArrClose()
        End Get
    End Property

    Private ReadOnly Property IOTDP_ArrDate() As Date() Implements IOTDP.ArrDate
        Get
            Return ArrDate()
        End Get
    End Property

    Private ReadOnly Property IOTDP_ArrHigh() As Single() Implements IOTDP.ArrHigh
        Get
            Return ArrHigh()
        End Get
    End Property

    Private ReadOnly Property IOTDP_ArrLow() As Single() Implements IOTDP.ArrLow
        Get
            Return ArrLow()
        End Get
    End Property

    Private ReadOnly Property IOTDP_ArrOpen() As Single() Implements IOTDP.ArrOpen
        Get
            Return ArrOpen()
        End Get
    End Property

    Private ReadOnly Property IOTDP_ArrVolume() As Single() Implements IOTDP.ArrVolume
        Get
            Return ArrVolume()
        End Get
    End Property

    Private ReadOnly Property IOTDP_ArrOpenInt() As Single() Implements IOTDP.ArrOpenInt
        Get
            Return ArrOpenInt
        End Get
    End Property

    Private Property IOTDP_ProfitData() As IProfitData Implements IOTDP.ProfitData
        Get
            Return ProfitData
        End Get
        Set(ByVal Value As IProfitData)
            ProfitData = Value
        End Set
    End Property

    Private ReadOnly Property IOTDP_Close(ByVal nRec As Integer) As Single Implements IOTDP.Close
        Get
            Return Close(nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_Compression() As Short Implements IOTDP.Compression
        Get
            Return Compression
        End Get
    End Property

    Private ReadOnly Property IOTDP_Country() As String Implements IOTDP.Country
        Get
            Return Country
        End Get
    End Property

    Private ReadOnly Property IOTDP_Date(ByVal nRec As Integer) As Date Implements IOTDP.Date
        Get
            Return [Date](nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_Exchange() As String Implements IOTDP.Exchange
        Get
            Return Exchange
        End Get
    End Property

    Private ReadOnly Property IOTDP_TickSize() As Double Implements IOTDP.TickSize
        Get
            Return TickSize
        End Get
    End Property

    Private Function IOTDP_FindRecordByDate(ByVal dDate As Date) As Integer Implements IOTDP.FindRecordByDate
        Return FindRecordByDate(dDate)
    End Function

    Private Function IOTDP_GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IOTDP.GetDP
        ' GetDP is declared to return CNSDPBase. CType throws an InvalidCastException if the
        ' returned provider does not implement IOTDP, and passes Nothing through.
        Return CType(GetDP(nType, nPeriodicity, nCompression), IOTDP)
    End Function

    Private Function IOTDP_GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                   ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IOTDP.GetDPEx
        ' The same cast rule as IOTDP_GetDP applies to the provider returned by GetDPEx.
        Return CType(GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression), IOTDP)
    End Function

    Private Function IOTDP_GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                     ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As IOTDP Implements IOTDP.GetDPExEx
        ' The same cast rule as IOTDP_GetDP applies to the provider returned by GetDPExEx.
        Return CType(GetDPExEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, bKeepReference), IOTDP)
    End Function

    Private ReadOnly Property IOTDP_High(ByVal nRec As Integer) As Single Implements IOTDP.High
        Get
            Return High(nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_Low(ByVal nRec As Integer) As Single Implements IOTDP.Low
        Get
            Return Low(nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_Open(ByVal nRec As Integer) As Single Implements IOTDP.Open
        Get
            Return Open(nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_Periodicity() As enuPeriodicity Implements IOTDP.Periodicity
        Get
            Return Periodicity
        End Get
    End Property

    Private ReadOnly Property IOTDP_Symbol() As String Implements IOTDP.Symbol
        Get
            Return Symbol
        End Get
    End Property

    Private ReadOnly Property IOTDP_SymbolType() As enuSymbolType Implements IOTDP.SymbolType
        Get
            Return SymbolType
        End Get
    End Property

    Private ReadOnly Property IOTDP_Volume(ByVal nRec As Integer) As Single Implements IOTDP.Volume
        Get
            Return Volume(nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_OpenInt(ByVal nRec As Integer) As Single Implements IOTDP.OpenInt
        Get
            Return OpenInt(nRec)
        End Get
    End Property

    Private ReadOnly Property IOTDP_NumRec() As Integer Implements IOTDP.NumRec
        Get
            Return NumRec
        End Get
    End Property

    Private Sub IOTDP_AddCalculation(ByVal oCalculation As INSCalculations) Implements IOTDP.AddCalculation
        ' Only CCalculationsBase instances are accepted. Any other INSCalculations
        ' implementation makes CType throw an InvalidCastException, while Nothing passes
        ' through.
        AddCalculation(CType(oCalculation, CCalculationsBase))
    End Sub

    Private Function IOTDP_GetCalculation(ByVal sIdentifier As String) As INSCalculations Implements IOTDP.GetCalculation
        Return GetCalculation(sIdentifier)
    End Function

    Private Function IOTDP_GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As INSCalculations Implements IOTDP.GetDPCalculation
        Return GetDPCalculation(nType, nTerm, afParam)
    End Function

    Private Sub IOTDP_Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, _
                                 ByVal oTimeframe As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As IOTCOTCommodityData, _
                                 ByVal oSeasonalityData As IOTSeasonalityData) Implements IOTDP.Initialize
        ' Calls through IOTDP always pass True for bSetTradePeriodDP. The COT and seasonality
        ' objects must derive from CCOTCommodityDataBase and CSeasonalityBase, or CType throws
        ' an InvalidCastException. Nothing passes through unchanged.
        Initialize(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, oTimeframe, oTradePeriod, oDPMgr, CType(oCOTCmdtyData, CCOTCommodityDataBase), CType(oSeasonalityData, CSeasonalityBase), True)
    End Sub

    Private Sub IOTDP_RemoveCalculation(ByVal oCalculation As INSCalculations) Implements IOTDP.RemoveCalculation
        ' As in AddCalculation, the argument must derive from CCalculationsBase, or the cast
        ' throws.
        RemoveCalculation(CType(oCalculation, CCalculationsBase))
    End Sub

    Public Function IOTDP_Copy() As IOTDP Implements IOTDP.Copy
        ' sNativeInfo is handed to the filter and then appended to the log text, so it starts
        ' as an empty string rather than Nothing.
        Dim sNativeInfo As String = String.Empty
        Try
            Return Copy()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' After logging, the function returns Nothing, since this path has no Return.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This is public, so it can be called directly as well as through IOTDP. It follows the
    ''' same failure path as the overload without arguments: a logged exception yields Nothing.
    ''' </summary>
    Public Function IOTDP_Copy(ByVal nNumRec As Integer) As IOTDP Implements IOTDP.Copy
        Dim sNativeInfo As String = String.Empty
        Try
            Return Copy(nNumRec)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class

''' <summary>
''' CDrawSettingsBase implements methods and properties for configuring objects on a chart
''' </summary>
''' <remarks></remarks>
Public MustInherit Class CDrawSettingsBase
    ''' <summary>
    ''' Version number
    ''' </summary>
    ''' <remarks></remarks>
    Protected mnVersion As Short

    ''' <summary>
    ''' Type of the object (from enuGraphType) in cndrawsettings.vb. Not all objects have a type
    ''' </summary>
    ''' <remarks></remarks>
    Protected mnGraphType As enuGraphType

    ''' <summary>
    ''' Validates the type against the current version
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected MustOverride Function CheckGraphType() As Boolean

    ''' <summary>
    ''' Writes the configuration to a byte array (since Object.Save is final)
    ''' </summary>
    ''' <returns>Configuration data in binary format</returns>
    ''' <remarks></remarks>
    Public Function WriteToBinary() As Byte()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim abyToReturn() As Byte
            Dim mMemoryStream As New System.IO.MemoryStream()
            Dim mBinWriter As New System.IO.BinaryWriter(mMemoryStream)

            Try
                ToBinary(mBinWriter)

                ' The result is sized to the stream length. If nothing was written, ReDim to
                ' -1 gives a zero-length array.
                ReDim abyToReturn(CInt(mMemoryStream.Length - 1))
                mMemoryStream.ToArray.CopyTo(abyToReturn, 0)
            Finally
                ' Closing the writer also closes the memory stream. The bytes were already
                ' copied out before this runs.
                mBinWriter.Close()
            End Try

            Return abyToReturn
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' This is reached only when the filter accepts the exception. After logging, the
            ' function returns Nothing, since no value is returned on this path.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads all configuration info from a byte array containing binary
    ''' </summary>
    ''' <param name="abyData"></param>
    ''' <returns>True or False depending if the data is valid</returns>
    ''' <remarks></remarks>
    Public Function LoadFromBinary(ByVal abyData As Byte()) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            ' A missing array is reported as False without creating a stream.
            If abyData Is Nothing Then
                Return False
            End If

            Dim mMemoryStream As New System.IO.MemoryStream(abyData)
            Dim mBinReader As New System.IO.BinaryReader(mMemoryStream)

            Try

                ' FromBinary reads the fields in the order ToBinary wrote them. A too-short
                ' array makes BinaryReader throw an EndOfStreamException, so True is returned
                ' only when every field was read. Fields read before a failure keep their new
                ' values. Bytes after the last field are ignored.
                FromBinary(mBinReader)
                Return True
            Finally
                ' Closing the reader also closes the memory stream that wraps abyData.
                mBinReader.Close()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' This is reached only when the filter accepts the exception. After logging, the
            ' function ends without a Return and yields False, the Boolean default.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns periodicity from byte
    ''' </summary>
    ''' <param name="bPeriodicity"></param>
    ''' <returns>Periodicity - enuPeriodicity</returns>
    ''' <remarks></remarks>
    Protected Function ByteToPeriodicity(ByVal bPeriodicity As Byte) As enuPeriodicity
        ' Bytes below 128 are non-negative periodicities written unchanged.
        If bPeriodicity < 128 Then
            Return CType(bPeriodicity, enuPeriodicity)
        Else
            ' Bytes from 128 to 255 stand for negative periodicities and are mapped back by
            ' subtracting 255. For example, 254 gives -1 and 128 gives -127. Together with
            ' PeriodicityToByte, every value from -127 through 127 round-trips.
            Return CType(bPeriodicity - 255, enuPeriodicity)
        End If
    End Function

    ''' <summary>
    ''' Returns byte value from the periodicity
    ''' </summary>
    ''' <param name="nPeriodicity">Periodicity</param>
    ''' <returns>Byte value</returns>
    ''' <remarks></remarks>
    Protected Function PeriodicityToByte(ByVal nPeriodicity As enuPeriodicity) As Byte
        If nPeriodicity >= 0 Then
            ' Non-negative periodicities are stored as they are. Values above 255 make CByte
            ' throw an OverflowException.
            Return CByte(nPeriodicity)
        Else
            ' Negative periodicities are stored as 255 plus the value, so -1 becomes 254 and
            ' -127 becomes 128. Values below -255 make CByte throw an OverflowException.
            Return CByte(255 + nPeriodicity)
        End If
    End Function

    ''' <summary>
    ''' Writes configuration info to a binary stream
    ''' </summary>
    ''' <param name="oWriter">Binary writer</param>
    ''' <remarks></remarks>
    Protected Overridable Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        ' The literal 0 is an Integer, so this writes four zero bytes ahead of the real
        ' fields. FromBinary reads them back with ReadInt32 and discards them. Both sides must
        ' keep the same width, or every later field shifts.
        oWriter.Write(0)
        ' The graph type is stored in a single byte. Values outside 0 to 255 make CByte throw
        ' an OverflowException after the four leading bytes are already written.
        oWriter.Write(CByte(mnGraphType))
        ' mnVersion is a Short, so this writes two bytes. The base header is 4 + 1 + 2 = 7
        ' bytes.
        oWriter.Write(mnVersion)
    End Sub

    ''' <summary>
    ''' Reads the configuration info from a stream
    ''' </summary>
    ''' <param name="oReader">Binary reader</param>
    ''' <remarks></remarks>
    Protected Overridable Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
        ' Reads and drops the four-byte placeholder written first by ToBinary.
        oReader.ReadInt32()
        mnGraphType = CType(oReader.ReadByte(), enuGraphType)
        ' ReadInt16 matches the two-byte Short written for mnVersion.
        mnVersion = oReader.ReadInt16
    End Sub

    ''' <summary>
    ''' Gets/Sets the object type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GraphType() As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnGraphType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As enuGraphType)
            mnGraphType = Value
        End Set
    End Property

End Class

''' <summary>
''' CDrawSettingsLineBase implements methods and properties for configuring lines on a chart
''' </summary>
''' <remarks></remarks>
Public MustInherit Class CDrawSettingsLineBase
    Inherits CDrawSettingsBase

    ''' <summary>
    ''' Start date of the line
    ''' </summary>
    ''' <remarks></remarks>
    Public dX1 As Date

    ''' <summary>
    ''' End date of the line
    ''' </summary>
    ''' <remarks></remarks>
    Public dX2 As Date

    ''' <summary>
    ''' Start y-value (price or volume) of the line
    ''' </summary>
    ''' <remarks></remarks>
    Public fY1 As Single

    ''' <summary>
    ''' End y-value (price or volume) of the line
    ''' </summary>
    ''' <remarks></remarks>
    Public fY2 As Single

    ''' <summary>
    ''' Line style
    ''' </summary>
    ''' <remarks></remarks>
    Public lLineStyle As Integer

    ''' <summary>
    ''' Line width; a new drawing's line is 1 pixel wide.
    ''' </summary>
    ''' <remarks></remarks>
    Public lLineWidth As Integer = 1

    ''' <summary>
    ''' Line color
    ''' </summary>
    ''' <remarks></remarks>
    Public lColor As Integer
    ''' <summary>
    ''' nLenRead is neither written by ToBinary nor read by FromBinary, so its value is not kept
    ''' in the byte format.
    ''' </summary>
    Public nLenRead As Integer

    ''' <summary>
    ''' Writes configuration info to a binary stream
    ''' </summary>
    ''' <param name="oWriter">Binary writer</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        ' The base header must be written first, and the fields below must stay in the order
        ' FromBinary reads them. A line record is 7 header bytes plus 8 + 8 + 4 + 4 + 4 + 4 +
        ' 4 field bytes, which makes 43 bytes in all.
        MyBase.ToBinary(oWriter)

        ' Dates are stored as 8-byte OLE Automation doubles. An unset Date (Date.MinValue) is
        ' written as 0 and reads back as the OLE base date, not as Date.MinValue.
        oWriter.Write(dX1.ToOADate())
        oWriter.Write(dX2.ToOADate())
        oWriter.Write(fY1)
        oWriter.Write(fY2)
        oWriter.Write(lLineStyle)
        oWriter.Write(lLineWidth)
        oWriter.Write(lColor)
    End Sub

    ''' <summary>
    ''' Reads the configuration info from a stream
    ''' </summary>
    ''' <param name="oReader">Binary reader</param>
    ''' <remarks></remarks>
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
        ' The base header is read first, mirroring the write order in ToBinary.
        MyBase.FromBinary(oReader)

        ' FromOADate throws an ArgumentException for a double outside the valid OLE date
        ' range, so corrupt bytes here fail the load.
        dX1 = Date.FromOADate(oReader.ReadDouble())
        dX2 = Date.FromOADate(oReader.ReadDouble())
        fY1 = oReader.ReadSingle()
        fY2 = oReader.ReadSingle()
        lLineStyle = oReader.ReadInt32()
        lLineWidth = oReader.ReadInt32()
        lColor = oReader.ReadInt32()
    End Sub

End Class

''' <summary>
''' CExceptionBase exception descendant class (from COWAExceptionBase).
''' </summary>
Public MustInherit Class CExceptionBase
    Inherits System.ApplicationException

#Region " Public Constants "

    ''' <summary>
    '''   Error Number
    ''' </summary>
    Public Const ERROR_CODE_BASE As Integer = &H80042710

#End Region

#Region " Private Members "

    ''' <summary>
    '''   Error Code 
    ''' </summary>
    Private mnErrorCode As Integer

#End Region

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Protected Sub New(ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(sMessage, oInnerException)
    End Sub

    ''' <summary>nErrorCode: the program's number for the error, given back by ErrorCode.</summary>
    Protected Sub New(ByVal nErrorCode As Integer, ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(sMessage, oInnerException)
        mnErrorCode = nErrorCode
    End Sub

#Region " Public Members "

    ''' <summary>Error Code</summary>
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnErrorCode
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

    ''' <summary>
    '''   Recursively select base exceptions (COT errors located at the bottom of the
    '''   exception stack)
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetInnerException(ByVal e As Exception) As Exception

        Dim sNativeInfo As String = String.Empty

        Try
            ' e must not be Nothing, because reading InnerException on Nothing throws. An
            ' exception with no inner exception is returned as it is.
            If e.InnerException Is Nothing Then
                Return e
            End If
            ' The recursion depth equals the length of the InnerException chain, and the last
            ' exception in that chain is returned.
            Return GetInnerException(e.InnerException)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' After a logged exception, the function returns Nothing.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
