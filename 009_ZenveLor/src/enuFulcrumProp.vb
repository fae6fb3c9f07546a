Imports System.Runtime.InteropServices

''' <summary>
''' Specifies property parameters for Line objects. 
''' </summary>
<Guid("B4DA5FCF-BA86-463F-92FE-7EEF40D14216")>
Public Enum enuFulcrumProp
    ''' <summary>
    ''' Numbering starts at 200 and runs without gaps to 228; stored values depend on these exact
    ''' numbers, so a new property goes after 228.
    ''' </summary>
    enuLinePropTradingCushionWidth = 200
    enuLinePropTradingCushionColor = 201
    enuLinePropTradingCushionStyle = 202
    enuLinePropFulcrumCushionWidth = 203
    enuLinePropFulcrumCushionColor = 204
    enuLinePropFulcrumCushionStyle = 205
    enuLinePropFulcrumWidth = 206
    enuLinePropFulcrumColor = 207
    enuLinePropFulcrumStyle = 208

    enuLinePropDate1 = 209
    enuLinePropDate2 = 210
    enuLinePropDateMid = 211
    enuLinePropPrice1 = 212
    enuLinePropPrice2 = 213
    enuLinePropPriceMid = 214
    enuLinePropTag = 215

    enuLinePropTradingCushion = 216        'do not use these values; they are only for backward compatibility
    enuLinePropFulcrumCushion = 217        '  with Elite versions that used CobaDraw.Prop instead of CobaDraw.TBO

    ''' <summary>
    ''' Unit and Active (218 to 221) follow the same Trading and Fulcrum cushion pairing as 200 to
    ''' 205.
    ''' </summary>
    enuLinePropTradingCushionUnit = 218
    enuLinePropFulcrumCushionUnit = 219
    enuLinePropTradingCushionActive = 220
    enuLinePropFulcrumCushionActive = 221
    enuLinePropATRPeriods = 222
    enuLinePropTradeCondition = 223

    enuLinePropDateActivated = 224      'date when trading cushion is activated (a successful bounce off this line occurred)
    enuLinePropDateExpired = 225       'date when fulcrum should no longer be considered (Broken fulcrum + flatline of NP cushion for ATR_PERIODS bars)
    enuLinePropExpired = 226           'line is no longer considered active because it has expired
    enuLinePropEditingTradingParams = 227 'If Fulcrum is being edited in the Trading Parameters dialog
    enuLinePropEndTBO = 228        'not needed anymore, kept only for backward compatibility
End Enum
