Option Strict Off
Option Explicit On

''' <summary>
''' The OmniData settings and the feature flags of the gateway login that the data parts read:
''' 092's download, history and scans, 089's options dialog (which sets most of them), 087, 088,
''' 004 and 044. All off until the start or the login sets them.
''' </summary>
Partial Public Class CGlobals

    ''' <summary>A batch download runs now (092 CBatchDownload stops the single-symbol ones).</summary>
    Public BatchDownload As Boolean
    Public DownloadPremiumSubscriptions As Boolean
    Public DownloadCurrentFundamentals As Boolean
    Public DownloadHistoricalFundamentals As Boolean
    Public DownloadOptionsModelingData As Boolean

    ''' <summary>The adjustments applied to OmniData history as it loads.</summary>
    Public OmniDataSplitAdjustment As Boolean
    Public OmniDataDividendsAdjustment As Boolean
    Public OmniDataDistributionsAdjustment As Boolean

    ''' <summary>
    ''' How many trading days back a scanned symbol's last bar may lie; -1 scans all symbols.
    ''' </summary>
    Public OmniScanFilterTradingDays As Integer = -1
    ''' <summary>Seconds an option chain refreshed today stays current.</summary>
    Public OptionChainUpdateInterval As Integer
    Public ShowOmniVestAccounts As Boolean
    ''' <summary>The date the earnings calendar was last posted and downloaded.</summary>
    Public EarningsPostDate As Date

    ''' <summary>The OmniData history provider (092 CLSNSData) once the start has loaded it.</summary>
    Public goLSNSData As ZenveLor.INSLoadSave

    ''' <summary>Features the gateway login grants (006 CGatewayConn sets them).</summary>
    Public EntitledForOptions As Boolean
    Public EntitledForOmniDataDelayed As Boolean
    Public TradeViewFeature As Boolean

    ''' <summary>The OmniData batch download the program runs (modUtilityMain's).</summary>
    Public ReadOnly Property goOmniDataBatchDownload() As ZenveLor.IOmniDataBatchDownload
        Get
            Return modUtilityMain.goOmniDataBatchDownload
        End Get
    End Property
End Class
