Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The data server's state: the feed (003's RTManager, which calls back through
''' IRTManagerEvents), the data objects by key and by feed handle, the timeframes to load, the login
''' and pause state, and the login report to the web service.
''' </summary>
Partial Public Class CDataServer

    Private Const INI_SECT_DATA As String = "Data Settings"

    Private moRTProvider As RTManager
    Private moUI As IOTUIDataServer
    Private moOTWeb As VTWeb110.CWebComm

    ''' <summary>
    ''' Every data object by CProcessUtils.Key; mcolHandles maps the feed's symbol handles onto them.
    ''' </summary>
    Private mcolRTData As New SortedList(Of String, CRTData)(StringComparer.CurrentCultureIgnoreCase)
    Private mcolHandles As New SortedList(Of Integer, CRTData)
    Private mcolTimeout As New SortedList(Of String, CRTData)
    Private mcolKeep As New SortedList(Of String, CRTData)(StringComparer.CurrentCultureIgnoreCase)
    Private mcolSymbolTypes As New Dictionary(Of Short, enuSymbolType)
    Private mcolSymbolsToTrace As HashSet(Of String)

    Private moPCS As New SortedList(Of String, CPeriod)
    Private moPCSSortedOnTime As New SortedList(Of CPeriod, CPeriod)
    Private moPaused As New Stack(Of Boolean)

    Private mnLoginStatus As enuErrorCode = enuErrorCode.enuErrorNotInitialized
    Private mnTimeout As Integer
    Private mnMaxBarsSaved As Integer
    Private mnNumSymbols As Integer
    Private mdLoginDate As Date
    Private mdLastDataChange As Double
    Private msUserId As String
    Private msComputerId As String

    Private mbConnected As Boolean
    Private mbRequestsAllowed As Boolean
    Private mbDisconnectReceived As Boolean
    Private mbNonRecoverabeError As Boolean
    Private mbInEvent As Boolean
    Private mbEOD As Boolean
    Private mbPaused As Boolean
    Private mbPauseUIDetector As Boolean
    Private mbIntradayDataFeed As Boolean
    Private mbRequestPrePostMarketData As Boolean
    Private mbLogRTStats As Boolean

    ''' <summary>
    ''' Creates the feed manager and subscribes to its events; the feed itself is loaded by
    ''' CreateObject/InitializeRealtime. The real-time statistics log is a DEBUG.INI setting like the
    ''' other tracing switches.
    ''' </summary>
    Public Sub New()
        moRTProvider = New RTManager
        moRTProvider.EventsSubscribe(Me)
        moOTWeb = New VTWeb110.CWebComm
        mbLogRTStats = CIni.LoadStringBooleanFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "LogRTStats", False)
        mnLogInterval = CInt(Val(CIni.LoadStringFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "LogInterval", "5")))
        If mnLogInterval < 1 Then mnLogInterval = 5
        InitializeSymbolsToTrace()
    End Sub

    ''' <summary>
    ''' The store of the real-time data (the native source), as the program hands it out.
    ''' </summary>
    Private ReadOnly Property moRTLoadSave() As INSLoadSave
        Get
            Return goOTProcessCallback.GetLoadSave(NATIVEDATASOURCE, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' The counterpart of RecordLogin: reports the session's length, symbol count, symbol types and
    ''' timeframes to the web service. Failures are only logged.
    ''' </summary>
    Private Sub RecordLogout()
        Try
            If mdLoginDate = Date.MinValue Then Return
            Dim anSymbolTypes(mcolSymbolTypes.Count - 1) As Short
            mcolSymbolTypes.Keys.CopyTo(anSymbolTypes, 0)
            Dim anPeriodicities(moPCS.Count - 1) As Short
            Dim anCompressions(moPCS.Count - 1) As Short
            Dim i As Integer
            For Each oPeriod As CPeriod In moPCS.Values
                anPeriodicities(i) = CShort(oPeriod.Periodicity)
                anCompressions(i) = oPeriod.Compression
                i += 1
            Next
            moOTWeb.LogoutUser(moRTProvider.VendorName, msUserId, mdLoginDate, mnNumSymbols, anSymbolTypes, anPeriodicities, anCompressions)
            mdLoginDate = Date.MinValue
        Catch ex As Exception
            LogException(ex, False)
        End Try
    End Sub

End Class
