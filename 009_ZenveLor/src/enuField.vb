Imports System.Runtime.InteropServices

''' <summary>
''' Specifies constants that defines bit values 
''' used as the parameter for the indicator or profile read functions
''' </summary>
<Guid("09677F5F-87A5-44CC-B65A-DE143762740C")>
Public Enum enuField
    ''' <summary>
    ''' Each field is one bit, so a request combines them with Or: Open, High, Low and Last together
    ''' are 15.
    ''' </summary>
    enuFieldOpen = 1                                'Open of the trading period
    enuFieldHigh = 2                                'High traded price of the trading period
    enuFieldLow = 4                                 'Low traded price of the trading period
    enuFieldLast = 8                                'Last traded price of the trading period
    enuFieldPrevClose = 16                          'Previous close of the trading period
    enuFieldBid = 32                                'Current bid price
    enuFieldAsk = 64
    enuFieldVolume = 128                            'current volume
    enuFieldOpenInt = 256                           'current open interest (stock futures and options only)
    enuFieldTradeSize = 512                         'last trade size
    enuFieldBidSize = 1024                          'current bid size
    enuFieldAskSize = 2048                          'current ask size
    enuFieldBidExchange = 4096                      'current bid exchage
    enuFieldAskExchange = 8192
    enuFieldTradeTime = 16384                       'last traded time
    enuField52WeekHigh = 32768                      'maximum price within last 52 weeks
    enuField52WeekLow = 65536                       'minimum price within last 52 weeks
    enuFieldNet = 131072                            'Last - Previous Close
    enuFieldNetPct = 262144                         '(Last - Close) / Previous Close
    enuFieldBidIndicator = 524288                   'Bid Indicator
    enuFieldSymbolType = 1048576                    'symbol type indicator
    ''' <summary>
    ''' Hex and shift forms continue the same run: &amp;H200000 is bit 21, &amp;H800000 is bit 23
    ''' and 1 &lt;&lt; 24 is bit 24.
    ''' </summary>
    enuFieldExLast = &H200000
    enuFieldClose = &H400000
    enuFieldBidTime = &H800000
    enuFieldAskTime = 1 << 24
    ''' <summary>
    ''' This is the largest positive Integer; it sets bits 0 to 30, so it also covers bits that no
    ''' field uses yet.
    ''' </summary>
    enuFieldAll = &H7FFFFFFF
End Enum
