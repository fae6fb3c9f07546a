Option Strict Off
Option Explicit On

Partial Public Class CGlobals

    ''' <summary>
    ''' The symbols database (its Commodities table gives the futures' trading months and roll
    ''' rules: 091 RTUtils.GetCommodityInfo, 092 CBatchDownload); the start opens it.
    ''' </summary>
    Public gdbSymbols As DAO.Database

    ''' <summary>
    ''' OmniData's delayed mode: the feed takes history only and opens no stream (091
    ''' RTNanexx.InitializeInternal); off until the start sets it.
    ''' </summary>
    Public OmniDataDelayedMode As Boolean
End Class
