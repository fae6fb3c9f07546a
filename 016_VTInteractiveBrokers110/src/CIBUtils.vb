' Translates between the broker's text codes and the platform's enumerations for time in force,
' order type, order action, order status and security type. It also turns a broker symbol plus
' expiry into the internal symbol, looking futures up in the Commodities table. UpdateAccountField
' copies named account values onto an IAccount. All members are Shared; the only shared state is
' PrimaryExchange and DefaultCurrency, which stay Nothing until set. Conversions to broker text
' fall back to an "Unknown ..." string, and unmatched broker text yields a default or catch-all
' enumeration value.
Imports System.Globalization
Imports dao
Imports SyvaNo
Imports VelnoMex.COrderUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modFuturesUtils
Imports VelnoMex.modUtilityMain
Imports ZenveLor

Friend Class CIBUtils

#Region "Internal Constant Declarations"
    'InteractiveBrokers Error codes
    Friend Const IB_CODE_ORDER_NOT_FOUND = 135
    Friend Const IB_CODE_ORDER_INVALID_SECURITY = 200
    Friend Const IB_CODE_ORDER_REJECTED = 201
    Friend Const IB_CODE_ORDER_CANCELLED = 202
    Friend Const IB_CODE_ORDER_NOT_AUTHORIZED = 203
    Friend Const IB_CODE_ORDER_INVALID_SYMBOL = 321
    Friend Const IB_CODE_ORDER_WARNING = 399
    Friend Const IB_CODE_ORDER_NO_QUANTITY = 434
    Friend Const IB_CODE_TWS_NOT_RUNNING = 502
    Friend Const IB_CODE_TWS_LOST_CONNECTION = 1100
    Friend Const IB_CODE_TWS_RESTORED_CONNECTION = 1102
    Friend Const IB_CODE_MARKET_DATA_DISCONNECTED = 2103
    Friend Const IB_CODE_MARKET_DATA_CONNECTED = 2104
    Friend Const IB_ERROR_ID_INVALID_EXCHANGE = 2000

    Friend Const IB_MSG_USFARM_UP As String = "Market data farm connection is OK:usfarm"

    'InteractiveBrokers Order status strings
    Friend Const ORDER_PENDING_SUBMIT As String = "PENDINGSUBMIT"
    ''' <summary>
    ''' Status strings are all upper case because IBOrderEventToDalriza upper-cases its input before
    ''' an exact Select Case match. A mixed-case constant in this group would never match.
    ''' </summary>
    Friend Const ORDER_PENDING_API As String = "APIPENDING" 'Assigned manually
    Friend Const ORDER_PENDING_CANCEL As String = "PENDINGCANCEL"
    Friend Const ORDER_PRESUBMITTED As String = "PRESUBMITTED"
    Friend Const ORDER_SUBMITTED As String = "SUBMITTED"
    Friend Const ORDER_CANCELLED As String = "CANCELLED"
    Friend Const ORDER_CANCELLED_API As String = "APICANCELLED"
    Friend Const ORDER_FILLED As String = "FILLED"
    Friend Const ORDER_INACTIVE As String = "INACTIVE"
    Friend Const ORDER_CANCELLED_REASON As String = "Order Canceled - reason:"

    'IB Order TIME IN FORCE strings: 
    Const ORDER_TIF_DAY As String = "DAY"
    ''' <summary>
    ''' Time-in-force codes, matched case-insensitively by IBOrderTIFToDalriza through StrComp with
    ''' CompareMethod.Text.
    ''' </summary>
    Const ORDER_TIF_GTC As String = "GTC"
    Const ORDER_TIF_IOC As String = "IOC"
    Const ORDER_TIF_OPG As String = "OPG"

    'IB Order STOP strings. 
    'NOTE--IB uses single strings from ALL order types-
    'not like other Brokerages (Shadow, Ameritrade, etc)
    Const ORDER_MARKET As String = "MKT"
    ''' <summary>
    ''' Order type codes. IBOrderTypeToDalriza matches them ignoring case, while
    ''' DalrizaOrderTypeToIB maps several internal types onto one code.
    ''' </summary>
    Const ORDER_MARKET_CLOSE As String = "MOC"
    Const ORDER_LIMIT As String = "LMT"
    Const ORDER_LIMIT_CLOSE As String = "LMTCLS"
    Const ORDER_PEG_MARKET As String = "PEGMKT"
    Const ORDER_STOP_MARKET As String = "STP"
    Const ORDER_STOP_LIMIT As String = "STP LMT"
    Const ORDER_TRAILING As String = "TRAIL"

    'IB Order ACTION strings.
    Const ORDER_ACTION_BUY As String = "BUY"
    Const ORDER_ACTION_SELL As String = "SELL"

    'InteractiveBrokers security types
    Const SYMBOL_TYPE_STOCK As String = "STK"
    Const SYMBOL_TYPE_FUTURE As String = "FUT"
    Const SYMBOL_TYPE_OPTION As String = "OPT"
    Const SYMBOL_TYPE_FOREX As String = "CASH"

    'Interactive Brokers field names
    Const FIELD_CASH_BALANCE As String = "CashBalance"
    ''' <summary>
    ''' Account field names matched by UpdateAccountField. ExchangeRate and UnRealizedPnL have no
    ''' case there, so updates for them return False.
    ''' </summary>
    Const FIELD_EQUITY As String = "NetLiquidation"
	Const FIELD_EXCHANGE_RATE As String = "ExchangeRate"
	Const FIELD_GROSS_POS_VALUE As String = "GrossPositionValue"
	Const FIELD_BUYING_POWER As String = "BuyingPower"
    Const FIELD_UNREALIZEDPNL As String = "UnRealizedPnL"
    Const FIELD_REALIZEDPNL As String = "RealizedPnL"
    Const FIELD_INITIAL_MARGIN As String = "FullInitMarginReq"

    'Interactive Brokers kludges
    Const FIELD_POSITION_VALUE As String = "GrossPositionValue"
    Const FUTURES_MONTHS As String = "FGHJKMNQUVXZ"

#Region "Symbol Exchange Constants"
    'IB symbol exchange strings
    Const SYMBOL_EXCHANGE_CBOT As String = "CBOT"
    Const SYMBOL_EXCHANGE_CME As String = "CME"
    Const SYMBOL_EXCHANGE_NYMEX As String = "NYMEX"
    Const SYMBOL_EXCHANGE_NYBOT As String = "NYBOT"
#End Region

#Region "Order Exchange Constants"
    'IB Order EXCHANGE strings
    Const ORDER_EXCHANGE_CBOT As String = "ECBOT"
    ''' <summary>
    ''' Exchange codes for orders; GLOBEX doubles as DefaultFuturesRoute.
    ''' </summary>
    Const ORDER_EXCHANGE_CME As String = "GLOBEX"
    Const ORDER_EXCHANGE_NYMEX As String = "NYMEX"
#End Region

    'Data filing constants

#Region "Vendors_File Constants"
    ''' <summary>
    ''' Translation ids for vendor symbol lookup, exposed through IndexTranslationID and
    ''' FuturesTranslationID.
    ''' </summary>
    Private Const VENDORS_INDEXTRANSLATIONID As String = "InteractiveBrokers"
    Private Const VENDORS_FUTURESTRANSLATIONID As String = "13"
#End Region

	''' <summary>
	''' GetOTSymbol keeps only this many leading characters of a longer expiry, so a yyyyMMdd value
	''' becomes yyyyMM before it is appended to the symbol.
	''' </summary>
	Private Const EXPIRY_LENGTH As Integer = 6          'Yes, IB monthly futures expiry format==yyyyMM

#End Region

#Region "Miscellaneous Internal Properties"

    ''' <summary>
    ''' Shared by every caller in the process rather than held per instance; Nothing until the
    ''' matching property setter runs.
    ''' </summary>
    Private Shared msPrimaryExchange As String
	Private Shared msDefaultCurrency As String
#End Region

#Region "Internal Conversion Methods"
    ''' <summary>
    ''' Case-insensitive text match. A string other than DAY, GTC, IOC or OPG leaves the Select
    ''' without a Return and yields the enumeration's default value.
    ''' </summary>
    Friend Shared Function IBOrderTIFToDalriza(ByVal sTIF As String) As IOrder.enuTimeInForce
        Select Case True
            Case StrComp(sTIF, ORDER_TIF_DAY, CompareMethod.Text) = 0 : Return IOrder.enuTimeInForce.enuDay
            Case StrComp(sTIF, ORDER_TIF_GTC, CompareMethod.Text) = 0 : Return IOrder.enuTimeInForce.enuGTC
            Case StrComp(sTIF, ORDER_TIF_IOC, CompareMethod.Text) = 0 : Return IOrder.enuTimeInForce.enuIOC
            Case StrComp(sTIF, ORDER_TIF_OPG, CompareMethod.Text) = 0 : Return IOrder.enuTimeInForce.enuOPG
        End Select
    End Function

    ''' <summary>
    ''' Inverse of IBOrderTIFToDalriza for its four values. Any other value, such as DayNB, produces
    ''' "Unknown TIF(n)" with the numeric enum value instead of a broker code.
    ''' </summary>
    Friend Shared Function DalrizaOrderTIFToIB(ByVal nOrderTIF As IOrder.enuTimeInForce) As String

        Select Case nOrderTIF
            Case IOrder.enuTimeInForce.enuDay : Return (ORDER_TIF_DAY)
            Case IOrder.enuTimeInForce.enuGTC : Return (ORDER_TIF_GTC)
            Case IOrder.enuTimeInForce.enuIOC : Return (ORDER_TIF_IOC)
            Case IOrder.enuTimeInForce.enuOPG : Return (ORDER_TIF_OPG)
            Case Else
                Return "Unknown TIF(" & CStr(nOrderTIF) & ")"
        End Select

    End Function

    ''' <summary>
    ''' Text is matched ignoring case, and the first matching Case wins. Any unlisted code returns
    ''' the enumeration's default value.
    ''' </summary>
    Friend Shared Function IBOrderTypeToDalriza(ByVal sOrderType As String) As IOrder.enuOrderType
        Select Case True
            Case StrComp(sOrderType, ORDER_MARKET, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuMarket
            Case StrComp(sOrderType, ORDER_MARKET_CLOSE, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuMarketClose
            Case StrComp(sOrderType, ORDER_LIMIT, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuLimit
            Case StrComp(sOrderType, ORDER_LIMIT_CLOSE, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuLimitClose
            Case StrComp(sOrderType, ORDER_STOP_MARKET, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuStopMarket
            Case StrComp(sOrderType, ORDER_STOP_LIMIT, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuStopLimit
            Case StrComp(sOrderType, ORDER_STOP_LIMIT, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuStopLimit
            Case StrComp(sOrderType, ORDER_TRAILING, CompareMethod.Text) = 0 : Return IOrder.enuOrderType.enuTrailingStop
        End Select
    End Function

    ''' <summary>
    ''' Several internal types share one code, so the round trip is lossy. enuMarketOpen goes out as
    ''' MKT and comes back from IBOrderTypeToDalriza as enuMarket; enuDiscretionary goes out as LMT
    ''' and comes back as enuLimit.
    ''' </summary>
    Friend Shared Function DalrizaOrderTypeToIB(ByVal nOrderType As IOrder.enuOrderType) As String

		Select Case nOrderType
			Case IOrder.enuOrderType.enuMarket : Return (ORDER_MARKET)
            Case IOrder.enuOrderType.enuMarketOpen : Return (ORDER_MARKET)
            Case IOrder.enuOrderType.enuMarketClose : Return (ORDER_MARKET_CLOSE)
            Case IOrder.enuOrderType.enuLimit : Return (ORDER_LIMIT)
            Case IOrder.enuOrderType.enuLimitClose : Return (ORDER_LIMIT_CLOSE)
            Case IOrder.enuOrderType.enuDiscretionary : Return (ORDER_LIMIT)
            Case IOrder.enuOrderType.enuStopMarket : Return (ORDER_STOP_MARKET)
            Case IOrder.enuOrderType.enuStopLimit : Return (ORDER_STOP_LIMIT)
            Case IOrder.enuOrderType.enuTrailingStop : Return (ORDER_TRAILING)
            Case Else
                Return "Unknown OrderType(" & CStr(nOrderType) & ")"
        End Select
    End Function

    ''' <summary>
    ''' Only BUY and SELL are recognised, ignoring case; other text returns the enumeration's
    ''' default value.
    ''' </summary>
    Friend Shared Function IBOrderActionToDalriza(ByVal sOrderAction As String) As IOrder.enuOrderAction
        Select Case True
            Case StrComp(sOrderAction, ORDER_ACTION_BUY, CompareMethod.Text) = 0 : Return IOrder.enuOrderAction.enuBuy
            Case StrComp(sOrderAction, ORDER_ACTION_SELL, CompareMethod.Text) = 0 : Return IOrder.enuOrderAction.enuSell
        End Select
    End Function

	''' <summary>
	''' Cover is sent as BUY and SellShort as SELL. Converting back with IBOrderActionToDalriza
	''' gives only enuBuy or enuSell, so the short or cover meaning is lost.
	''' </summary>
	Friend Shared Function DalrizaOrderActionToIB(ByVal nOrderAction As IOrder.enuOrderAction) As String

		Select Case nOrderAction
			Case IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuCover : Return (ORDER_ACTION_BUY)
            Case IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuSellShort : Return (ORDER_ACTION_SELL)
            Case Else
                Return "Unknown Order Action(" & CStr(nOrderAction) & ")"
        End Select
    End Function

    Friend Shared Function IBOrderEventToDalriza(ByVal sOrderEvent As String) As IOrder.enuOrderEvent
        
        ' Input is upper-cased before an exact match against the upper-case status constants, so
        ' "Submitted" matches. A Nothing argument throws NullReferenceException at this call.
        Select Case sOrderEvent.ToUpper()
            ' SUBMITTED and PENDINGSUBMIT both count as acknowledged, FILLED as executing, and the
            ' two cancel statuses as canceled. Every other status, known or not, counts as live.
            Case ORDER_PENDING_SUBMIT : Return IOrder.enuOrderEvent.enuOrderAcknowleged
            Case ORDER_PENDING_API : Return IOrder.enuOrderEvent.enuOrderLive
            Case ORDER_PENDING_CANCEL : Return IOrder.enuOrderEvent.enuOrderLive
            Case ORDER_PRESUBMITTED : Return IOrder.enuOrderEvent.enuOrderLive
            Case ORDER_SUBMITTED : Return IOrder.enuOrderEvent.enuOrderAcknowleged
            Case ORDER_CANCELLED : Return IOrder.enuOrderEvent.enuOrderCanceled
            Case ORDER_CANCELLED_API : Return IOrder.enuOrderEvent.enuOrderCanceled
            Case ORDER_FILLED : Return IOrder.enuOrderEvent.enuOrderExecuting
            Case ORDER_INACTIVE : Return IOrder.enuOrderEvent.enuOrderLive
            Case Else
                Return IOrder.enuOrderEvent.enuOrderLive
        End Select
    End Function

    ''' <summary>
    ''' Case-insensitive match of security-type codes; unknown text gives enuSymbolTypeInvalid
    ''' rather than throwing.
    ''' </summary>
    Friend Shared Function IBSymbolTypeToDalriza(ByVal sSecurityType As String) As enuSymbolType
        Select Case True
            Case StrComp(sSecurityType, SYMBOL_TYPE_STOCK, CompareMethod.Text) = 0
                Return enuSymbolType.enuSymbolTypeStock

            Case StrComp(sSecurityType, SYMBOL_TYPE_FUTURE, CompareMethod.Text) = 0
                Return enuSymbolType.enuSymbolTypeFuture

            Case StrComp(sSecurityType, SYMBOL_TYPE_OPTION, CompareMethod.Text) = 0
                Return enuSymbolType.enuSymbolTypeOption

            Case StrComp(sSecurityType, SYMBOL_TYPE_FOREX, CompareMethod.Text) = 0
                Return enuSymbolType.enuSymbolTypeForex
            Case Else
                Return enuSymbolType.enuSymbolTypeInvalid
        End Select
    End Function

    ''' <summary>
    ''' Used for Portfolio update from TWS, but not used for order placement.
    ''' </summary>
    Friend Shared Function DalrizaSecurityTypeToIB(ByVal nSymbolType As enuSymbolType) As String
        ' Inverse of IBSymbolTypeToDalriza. enuSymbolTypeInvalid or any other value yields an
        ' "Unknown Symbol Type (n)" string.
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                Return SYMBOL_TYPE_STOCK
            Case enuSymbolType.enuSymbolTypeFuture
                Return SYMBOL_TYPE_FUTURE
            Case enuSymbolType.enuSymbolTypeOption
                Return SYMBOL_TYPE_OPTION
            Case enuSymbolType.enuSymbolTypeForex
                Return SYMBOL_TYPE_FOREX
            Case Else
                Return "Unknown Symbol Type (" & CStr(nSymbolType) & ")"
        End Select
    End Function

    ''' <summary>
    ''' For futures: builds symbol plus yyyyMM expiry, translates it through the vendor table and
    ''' keeps its first two characters. It then asks CurrentFutureContract for the contract, using
    ''' the commodity's Months and LastTrading columns. For forex, the currency is appended, so EUR
    ''' with USD gives EURUSD. Any other type goes straight through NirvSymbol.
    ''' </summary>
    Friend Shared Function GetOTSymbol(ByVal sIBSymbol As String, _
                            ByVal sIBExpiry As String, ByVal sCountry As String, _
                            ByVal nSymbolType As ZenveLor.enuSymbolType, _
                            ByVal sCurrency As String, ByVal oVendorUtils As CVendorUtils) As String

        Dim sViewSymbol As String
        Dim sQuoteCode As String
        Dim dtCurrentFuture As Date
        Dim dtExpiration As Date
        Dim oTP As INSTradePeriodPC
        Dim rsCommod As Recordset

        If nSymbolType = enuSymbolType.enuSymbolTypeFuture Then

            ' An expiry shorter than six characters, including an empty one, returns the broker
            ' symbol unchanged, with no translation.
            If sIBExpiry.Length < EXPIRY_LENGTH Then Return sIBSymbol

            ' Longer expiries are cut to six characters, so only year and month reach the vendor
            ' lookup.
            If sIBExpiry.Length > EXPIRY_LENGTH Then
                sViewSymbol = sIBSymbol & sIBExpiry.Substring(0, EXPIRY_LENGTH)
            Else
                sViewSymbol = sIBSymbol & sIBExpiry
            End If

            'Convert to the internal equivalent
            sIBSymbol = Left(oVendorUtils.NirvSymbol(FuturesTranslationID, sViewSymbol, sCountry, nSymbolType, "", ""), 2)

            'We must have mo/expiry to find the next valid expiry. If this is not a prob with
            'the IB symbol/expiry pair, we need a new table view of mo/expiry with nirv symbol...visiting IB each time
            'is time consuming. OTOH, if we can just maintain local futures table in this format, data overhead is v
            'minimal, and it can be arranged by hand to be VERY current.
            Dim sSql As String = "SELECT * FROM Commodities WHERE [Commodity] = '" & SQLFixup(sIBSymbol) & "'"

            'Should only be one hit, if any...
            rsCommod = goGlobals.gdbSymbols.OpenRecordset(sSql, RecordsetTypeEnum.dbOpenDynaset)
            ' Only the first matching row is read. With no row, sQuoteCode stays Nothing, so the
            ' test below fails and the two-character translated symbol is returned as is.
            If Not rsCommod.EOF Then
                sQuoteCode = CType(ScreenForNull(rsCommod.Fields("Months").Value, ""), String)
                sViewSymbol = CType(ScreenForNull(rsCommod.Fields("LastTrading").Value, ""), String)
            End If
            ' The recordset is closed whether or not a row was found.
            rsCommod.Close()

            ' Inside this block the original, untruncated expiry is parsed as yyyyMMdd or yyyyMM
            ' with en-US formats. Any other length or text makes ParseExact throw FormatException.
            If sQuoteCode IsNot Nothing AndAlso sViewSymbol IsNot Nothing Then
                'Reassignment is safe, as we use the passed in IB symbol throughout the importer
                'even though we stuff it to find field contents only in the above code segment.
                dtExpiration = Date.ParseExact(sIBExpiry, New String() {"yyyyMMdd", "yyyyMM"}, New CultureInfo("en-US").DateTimeFormat, DateTimeStyles.None)

                ' oTP stays Nothing when goTradePeriodMgr is Nothing and is passed on that way.
                ' The date handed to CurrentFutureContract moves back Day+1 days. Day 15 minus 16
                ' days and day 1 minus 2 days both land on the second-to-last day of the previous
                ' month.
                If goTradePeriodMgr IsNot Nothing Then oTP = goTradePeriodMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1)
                sIBSymbol = CurrentFutureContract(sIBSymbol, sQuoteCode, sViewSymbol, _
                                dtExpiration.AddDays(-dtExpiration.Day - 1), oTP, dtCurrentFuture)
            End If
            ' Returns the contract symbol from CurrentFutureContract, or the two-character
            ' translated symbol when no commodity row was found.
            Return sIBSymbol

        ElseIf nSymbolType = enuSymbolType.enuSymbolTypeForex Then
            'map pair to the base currency
            Return sIBSymbol & sCurrency

		Else
			' Stocks and other types are translated with the futures translation id as well, with
			' the symbol passed in unchanged.
			Return oVendorUtils.NirvSymbol(FuturesTranslationID, sIBSymbol, sCountry, nSymbolType, "", "")

		End If
	End Function

    ''' <summary>
    ''' Returns True when the field name is handled and False for any other name. A value that is
    ''' not a number in goUSCulture format makes Double.Parse throw instead of returning False.
    ''' </summary>
    Friend Shared Function UpdateAccountField(ByVal oAccount As IAccount, ByVal sField As String, ByVal sValue As String, ByVal sCurrency As String) As Boolean
        Select Case sField
            Case FIELD_CASH_BALANCE
                oAccount.CurrentCash = Double.Parse(sValue, goUSCulture)
            Case FIELD_BUYING_POWER
                oAccount.CurrentBP = Double.Parse(sValue, goUSCulture)
            Case FIELD_REALIZEDPNL
                oAccount.RealizedPL = Double.Parse(sValue, goUSCulture)
            Case FIELD_GROSS_POS_VALUE
                oAccount.TotalPositionsValue = Double.Parse(sValue, goUSCulture)
            Case FIELD_EQUITY
                oAccount.CurrentEquity = Double.Parse(sValue, goUSCulture)
            Case FIELD_INITIAL_MARGIN        'IB passes in %ages!!!
                ' The margin arrives as a percentage and is stored as a fraction, so "25" becomes
                ' 0.25.
                oAccount.Margin = Double.Parse(sValue, goUSCulture) / 100
            Case Else
                Return False
        End Select
        Return True
    End Function

#End Region

#Region "Internal Properties"

    ''' <summary>
    ''' Used by GetOTSymbol for every NirvSymbol lookup, not only for futures.
    ''' </summary>
    Friend Shared ReadOnly Property FuturesTranslationID() As String
        Get
            Return VENDORS_FUTURESTRANSLATIONID
        End Get
    End Property

    Friend Shared ReadOnly Property IndexTranslationID() As String
        Get
            Return VENDORS_INDEXTRANSLATIONID
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultCountry() As String
        Get
            Return "US"
        End Get
    End Property

	''' <summary>
	''' Fixed route names per asset class; the futures default reuses the GLOBEX order exchange
	''' code.
	''' </summary>
	Friend Shared ReadOnly Property DefaultStocksRoute() As String
		Get
			Return "SMART"
		End Get
	End Property

    Friend Shared ReadOnly Property DefaultFuturesRoute() As String
        Get
            Return ORDER_EXCHANGE_CME
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultForexRoute() As String
        Get
            Return "IDEALPRO"
        End Get
    End Property

    ''' <summary>
    ''' Shared read/write value. The getter returns Nothing until a caller assigns one, and a later
    ''' assignment replaces it for every caller.
    ''' </summary>
    Friend Shared Property PrimaryExchange() As String
        Get
            Return msPrimaryExchange
        End Get
        Set(ByVal Value As String)
            msPrimaryExchange = Value
        End Set
    End Property

	Friend Shared Property DefaultCurrency() As String
		Get
			Return msDefaultCurrency
		End Get
		Set(ByVal Value As String)
			msDefaultCurrency = Value
		End Set
	End Property

#End Region

End Class
