Option Strict Off
Option Explicit On

''' <summary>
''' The manager's state: the open exchange file, the defaults, and the periods and calendars it
''' has built from that file.
''' </summary>
Partial Public Class CTradePeriodMgr

    ' The ExchangeInfo layouts that CheckDatabaseVersion upgrades from, oldest first ("OT2008 PR3E"
    ' is the present one).
    Private Const DBExInfoVersion2007PR4D As String = "OT2007 PR4D"
    Private Const DBExInfoVersion2008PR2D As String = "OT2008 PR2D"
    Private Const DBExInfoVersion2008PR3C As String = "OT2008 PR3C"

    Private msSymbolsDBCountry As String = String.Empty
    Private msDefCountry As String = String.Empty
    Private msDefExchange As String = String.Empty
    Private msExchageFile As String
    Private mbExchangeTimeZone As Boolean
    Private mbInitialized As Boolean

    ''' <summary>CTradePeriod by "country;exchange".</summary>
    Private mcolTradePeriods As SortedList
    ''' <summary>The calendars handed out, by KeyPC.</summary>
    Private mcolTradePeriodsPC As SortedList(Of String, CTradePeriodPCBase)
    Private mcolCurrencySymbols As VelnoMex.CNSCollection

    Public Sub New()
        goTZManager = New CTimeZonesManager
    End Sub
End Class
