Option Strict Off
Option Explicit On

Imports System.Collections.Specialized

''' <summary>
''' The state the download and history update routines of the other CBatchDownload files share.
''' </summary>
Partial Public Class CBatchDownload

    ''' <summary>
    ''' The stages of a download and history update, in the order the history update thread steps
    ''' through them (mnCurProcess); madProcessPercent holds each stage's share of the run.
    ''' </summary>
    Private Enum enuBatchDownloadProcess
        enuConnectDalriza
        enuLoginFTP
        enuLoadSymbology
        enuLoadPortfolio
        enuLoadCountryList
        enuDownloadData
        enuProcessOmniScans
        enuDownloadFinancials
        enuLoadMarketWatch
        enuSplitsDividends
        enuUpdateHistory
        enuPostProcessing
    End Enum

    Private Delegate Sub DelegateAbortCloseForm()

    Private Const INISECTIONPROXY As String = "Proxy"

    Private msDataPath As String = ""
    Private msUser As String = ""
    Private msPassword As String = ""
    ''' <summary>When set, the update applies the downloaded data of this symbol alone.</summary>
    Private msDebugSymbol As String = ""
    Private mbMaintenance As Boolean
    Private mbForceUpdate As Boolean
    Private mbInDataUpdated As Boolean
    Private mbOmniDataFeedCurrent As Boolean
    Private mbDataNotInstalledShown As Boolean

    Private moActiveDownload As CASyncStateDownloadDalriza
    Private moUpdateHistState As CASyncStateHistUpdate
    Private moUpdateHistThread As CThread
    Private mdelAbortCloseForm As DelegateAbortCloseForm
    Private madProcessPercent(enuBatchDownloadProcess.enuPostProcessing) As Double
    Private mnCurProcess As Integer

    Private mbSymbolsDBUpdated As Boolean
    Private mbFundamentalsUpdated As Boolean
    Private mbListsUpdated As Boolean
    Private mbFieldsUpdated As Boolean
    Private mbSubscriptionsUpdated As Boolean
    Private mcolFieldsUpdated As New StringCollection

    ''' <summary>The highest version of a file commands file this program carries out.</summary>
    Private moVersionFCM As New Version("2005.1")

End Class
