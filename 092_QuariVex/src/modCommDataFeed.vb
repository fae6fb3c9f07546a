' Defines the numeric codes the client and the data servers must agree on: command bytes, data
' modes, server types, service bit flags, per-command field numbers, and the protocol and scan
' version values. A member's number matters more than its name. Most enums count up implicitly
' from one explicit start, so inserting or reordering members shifts every later code. The version
' fields are plain Version objects that compare by Major, then Minor.
Option Strict On
#Region "USAGE HISTORY"
'MODIFICATIONS: mm/dd/yyyy   (developer, reason for change)
'****************
' 97  - Initial Build
' 98  - Added new messages to enuDataUpdate for downleveling the ODC
'       Added enuRequestPremiumSubscriptionsUpdate
'       Added enuRequestFundamentalsCurrentUpdate
'       Added enuRequestFundamentalsHistoryUpdate
'       Added enuRequestOptionsModelingDataUpdate
'       8/13/2009 8:42:03 PM
'       Added OMNIDATA_PROTOCOL_VERSION_8
' 98  - Added OMNIDATA_PROTOCOL_VERSION_9
'       Added OmniScan version constants
' 98  - Added OMNIDATA_PROTOCOL_VERSION_10
' 98  - Added OMNIDATA_PROTOCOL_VERSION_11
' 100  Added new OMNIDATA_PROTOCOL_VERSION_15
' 110: Added new Protocol Version
#End Region
Public Module modCommDataFeed


    ' 97
    Public Enum enuDataCommand As Byte
        ''' <summary>
        ''' The count starts at 13, so enuNoop lands on 24.
        ''' </summary>
        enuHistory = 13
        enuQuote        '14
        enuGetServerTime '15
        enuDataUpdate    '16
        enuSubscriptionsUpdate '17
        enuMultiQuote '18	//Request quotes for multiple symbols
        enuOptionChain '19	//Request option chain
        enuOptionableHistory '20
        ''' <summary>
        ''' The distribution server's session: the logon (as the gateway's login packet), the
        ''' logout, the keep-alive query and its answer. A refused request is answered with the
        ''' connection layer's error packet (1: error code, 2: description).
        ''' </summary>
        enuLogon '21
        enuLogout '22
        enuQuery '23
        enuNoop '24
        ''' <summary>
        ''' The explicit 1 sits outside the 13 to 24 run, so a member appended after this one would
        ''' get 2, not 25.
        ''' </summary>
        enuReply = 1
    End Enum

    ' 97
    Public Enum enuDataMode As Byte
        ''' <summary>
        ''' From enuEODBatch the values run 1 to 8, and the aliases below reuse them: dmCharts is 5,
        ''' and dmAuto and dmFreeForm are both 7.
        ''' </summary>
        enuInvalid = 0 '10/2/2003 12:52:58 PM
        enuEODBatch = 1
        enuEODSymbol
        enuRTScans
        enuOmniVest
        enuAnalytics
        enuSignals
        enuOmniVestPublisher
        enuTradingGame
        ' The names the service clients log in with, by the servers their replies list: 035's
        ' analytics, 094's OmniVest, 098's signals and trading game, 101's trading simulator, and
        ' the strategy runner's (004 through 098) automatic and uploaded strategies.
        dmCharts = enuAnalytics
        gdmDeltas = enuOmniVest
        enuFTQuotes = enuSignals
        enuVFTrade = enuTradingGame
        eVTNuggets = enuTradingGame
        dmAuto = enuOmniVestPublisher
        dmFreeForm = enuOmniVestPublisher
    End Enum

    ' 97
    Public Enum enuServerType As Integer
        ''' <summary>
        ''' No member is 0, so an uninitialized field of this type holds an unnamed value; the named
        ''' members are -1 and then 1 to 15.
        ''' </summary>
        enuInvalid = -1
        enuGateway = 1
        enuDistribution
        enuDataStream
        enuCalculation
        enuHistory
        enuComposite
        enuRTScans
        enuOmniVest
        enuMarketScansEOD
        enuAnalyticsRT
        enuAnalyticsEOD
        enuSignals
        enuTradeProcessorV2
        enuOmniVestPublisher
        enuTradingGame
    End Enum

    ''' <summary>
    ''' Each service is one bit, so sets combine with Or and are tested with And; for example,
    ''' enuRealTime Or enuAnalytics is 10.
    ''' </summary>
    Public Enum enuDataService As Integer
        enuEndOfDay = 1
        enuRealTime = 2
        enuOmniScanRT = 4
        enuAnalytics = 8
        enuOmniVest = 16
        enuSignals = 32
        enuOmniVestPublisher = 64
        enuTradingGame = 128
        ''' <summary>
        ''' The sum is 255, all eight bits; a service added at 256 belongs to enuAll only if it is
        ''' also added to this sum.
        ''' </summary>
        enuAll = enuEndOfDay + enuRealTime + enuOmniScanRT + enuAnalytics + enuOmniVest + enuSignals + enuOmniVestPublisher + enuTradingGame
    End Enum

    ' Subscriptions Update Command

    Public Enum enuDataUpdate As Byte
        ''' <summary>
        ''' Starts at 0, unlike the field enums below, and ends at 31; members added at the end
        ''' leave the earlier codes intact.
        ''' </summary>
        enuCountry = 0
        enuSymbolType
        enuLastCompleteDate
        enuLastUpdatedDate
        enuNumFilesRequest
        enuListDateRecorded
        enuListFileName
        enuListFileData
        enuListFileType
        enuListReason
        enuNumFiles
        enuNumBytes
        enuStatus
        enuFundamentalsDate
        enuFundamentalsLastUpdated
        enuDatabaseVersion
        enuOmniScanDbVersion
        enuDataCDDate
        enuSubscriptionsDate
        enuSubscriptionsLastUpdated
        enuNumSubscriptions
        enuSubscriptionsList
        enuSubscriptionsDateList
        enuSubscriptionsLastUpdatedList
        enuOmniDataCDInstalled
        enuOmniDataFeedSelected
        enuDownloadSplitsDate '6/15/2005 5:26:29 PM
        enuFundamentalsHistoryLastUpdated
        enuRequestPremiumSubscriptionsUpdate '8/13/2009 7:46:43 PM
        enuRequestFundamentalsCurrentUpdate
        enuRequestFundamentalsHistoryUpdate
        enuRequestOptionsModelingDataUpdate
    End Enum

    'History Command Fields
    Public Enum enuHistory As Byte
        ''' <summary>
        ''' Field numbers run from 1 to 15 at enuStatus.
        ''' </summary>
        enuSymbol = 1 '2/7/2003 4:15:52 PM
        enuCountry '= 2
        enuExchange '= 3
        enuType
        enuReload
        enuStartDate
        enuEndDate
        enuNumRecs
        enuArrDate
        enuArrOpen
        enuArrHigh
        enuArrLow
        enuArrClose
        enuArrVolume
        enuStatus
    End Enum

    'GetQuotes Command Fields
    Public Enum enuMultiQuote As Byte
        ''' <summary>
        ''' enuBid and enuAsk follow enuStatus, which keeps enuStatus at 13 and gives them 14 and
        ''' 15.
        ''' </summary>
        enuNumSymbols = 1
        enuArraySymbol
        enuArrayCountry
        enuArrayExchange
        enuArraySymbolType
        enuQuoteDate
        enuArrayResult
        enuArrayOpen
        enuArrayHigh
        enuArrayLow
        enuArrayClose
        enuArrayVolume
        enuStatus
        enuArrayBid
        enuArrayAsk
    End Enum

    ' 97
    Public Enum enuOptionChain As Byte
        ''' <summary>
        ''' enuStatus is 25, and the fields after it take 26 to 31.
        ''' </summary>
        enuSymbol = 1 '2/7/2003 4:18:31 PM
        enuCountry
        enuExchange
        enuSymbolType
        enuChainDate
        enuLastUpdated
        enuNumOptions
        enuArraySymbols
        enuArrayOldSymbols '10/2/2003 3:43:22 PM
        enuArrayUnit
        enuArrayBid
        enuArrayAsk
        enuArrayOpen
        enuArrayHigh
        enuArrayLow
        enuArrayLast
        enuArrayPrevClose
        enuArrayVolume
        enuArrayOpenInt
        enuArrayIV
        enuArrayDelta
        enuArrayGamma
        enuArrayTheta
        enuArrayVega
        enuStatus '2/7/2003 12:17:24 PM v2:2.0:1.0.0
        enuArrayPriceDate
        enuArrayPrevVolume
        enuArrayCallParams
        enuArrayPutParams
        enuUnderlyingPrice
        enuInterestRate '5/23/2006 7:28:51 PM
    End Enum

    ' 97
    Public Enum enuOptionableHistory As Byte
        ''' <summary>
        ''' The call series takes 11 to 16 and the put series 17 to 22, so enuStatus is 23 and the
        ''' volume and open-interest arrays are 24 to 27.
        ''' </summary>
        enuSymbol = 1 '3/7/2003 10:35:01 AM
        enuCountry '= 2
        enuExchange '= 3
        enuType
        enuReload
        enuStartDate
        enuEndDate
        enuNumRecs
        enuArrDate
        enuArrInterestRate
        enuArrIVACalls
        enuArrIVBCalls
        enuArrIVCCalls
        enuArrIVDCalls
        enuArrIVECalls
        enuArrIVAvgCalls
        enuArrIVAPuts
        enuArrIVBPuts
        enuArrIVCPuts
        enuArrIVDPuts
        enuArrIVEPuts
        enuArrIVAvgPuts
        enuStatus
        enuArrVolCalls
        enuArrVolPuts
        enuArrOICalls
        enuArrOIPuts
    End Enum

    'GetQuote Command Fields
    Public Enum enuQuote As Byte
        ''' <summary>
        ''' enuStatus is 11, and enuOpenInt, enuBid and enuAsk follow it at 12 to 14.
        ''' </summary>
        enuSymbol = 1
        enuCountry '= 2
        enuExchange '= 3
        enuType
        enuQuoteDate
        enuOpen
        enuHigh
        enuLow
        enuClose
        enuVolume
        enuStatus
        enuOpenInt
        enuBid
        enuAsk
    End Enum

    ''' <summary>
    ''' Version("2005.1") parses to Major 2005 and Minor 1, and minors compare as numbers, so 2012.3
    ''' sorts below 2012.10. These are public fields, not constants, and can be reassigned at run
    ''' time.
    ''' </summary>
    Public OMNIDATA_PROTOCOL_VERSION_1 As New Version("2005.1")
    Public OMNIDATA_PROTOCOL_VERSION_2 As New Version("2005.2")
    Public OMNIDATA_PROTOCOL_VERSION_3 As New Version("2005.3")
    Public OMNIDATA_PROTOCOL_VERSION_4 As New Version("2005.4")
    Public OMNIDATA_PROTOCOL_VERSION_5 As New Version("2006.1")
    Public OMNIDATA_PROTOCOL_VERSION_6 As New Version("2006.2")
    Public OMNIDATA_PROTOCOL_VERSION_7 As New Version("2008.1")
    Public OMNIDATA_PROTOCOL_VERSION_8 As New Version("2009.1")
    Public OMNIDATA_PROTOCOL_VERSION_9 As New Version("2010.1")
    Public OMNIDATA_PROTOCOL_VERSION_10 As New Version("2010.2")
    Public OMNIDATA_PROTOCOL_VERSION_11 As New Version("2010.3")
    Public OMNIDATA_PROTOCOL_VERSION_12 As New Version("2011.1")
    Public OMNIDATA_PROTOCOL_VERSION_13 As New Version("2012.1")
    Public OMNIDATA_PROTOCOL_VERSION_14 As New Version("2012.2")
    Public OMNIDATA_PROTOCOL_VERSION_15 As New Version("2012.3")
    Public OMNIDATA_PROTOCOL_VERSION_16 As New Version("2015.1")
    ''' <summary>
    ''' Module fields initialize in textual order, so this line must stay after VERSION_16 or it
    ''' would capture Nothing; it refers to the same object, not a copy.
    ''' </summary>
    Public OMNIDATA_PROTOCOL_VERSION As Version = OMNIDATA_PROTOCOL_VERSION_16

    'OMNISCAN VERSIONING

    '11/9/2006 8:39:26 PM
    Public OMNISCAN_VERSION_1 As New Version("2006.1")
    ''' <summary>
    ''' The same ordering rule holds here with OMNISCAN_VERSION_1.
    ''' </summary>
    Public OMNISCAN_VERSION As Version = OMNISCAN_VERSION_1
End Module
