' Relays analyzer notifications to any number of registered listeners. On construction it
' subscribes itself to the IOTUtility with the msHandle field, and Dispose unsubscribes with that
' same field. Listeners are added and removed through Notify and UnNotify and stored in a
' SortedList keyed by Name. Each NotifyVote or NotifyPattern call is forwarded to every listener
' in key order.
Option Explicit On
Option Strict On

Imports ZenveLor

Friend Class CAnalyzeManager
    Implements IAnalyzeManager
    Implements INSAnalyzeNotify
    Implements IDisposable

    ''' <summary>
    ''' Keyed by listener Name, so two listeners with the same name cannot both be registered.
    ''' Dispose sets this to Nothing, after which no other member may be called.
    ''' </summary>
    Private mcolNotifees As New SortedList
    Private moOTUtility As IOTUtility
    Private msHandle As String

    Friend Sub New(ByVal oOTUtility As IOTUtility)
        MyBase.New()
        moOTUtility = oOTUtility
        moOTUtility.SubscribeAnalyzeNotification(Me, msHandle)
    End Sub

    Private Sub Dispose() Implements System.IDisposable.Dispose
        Dim oNotify As INSAnalyzeNotify

        moOTUtility.UnSubscribeAnalyzeNotification(msHandle)
        For Each oNotify In mcolNotifees.Values
            oNotify = Nothing
        Next oNotify
        moOTUtility = Nothing
        mcolNotifees = Nothing

        GC.SuppressFinalize(Me)
    End Sub

    ' Perform notifying
    Private Sub Notify(ByVal oNotify As INSAnalyzeNotify) Implements IAnalyzeManager.Notify
        ' A second listener with a name that is already registered is ignored, and the first one
        ' is kept.
        If Not mcolNotifees.Contains(oNotify.Name) Then
            mcolNotifees.Add(oNotify.Name, oNotify)
        End If
    End Sub

    ' Perform unnotifying
    Private Sub UnNotify(ByVal oNotify As INSAnalyzeNotify) Implements IAnalyzeManager.UnNotify
        ' A Nothing listener, an unnamed listener, or a name that was never registered is ignored
        ' instead of raising an error.
        If oNotify Is Nothing Then Exit Sub
        If oNotify.Name Is Nothing Then Exit Sub
        If mcolNotifees.Contains(oNotify.Name) Then
            mcolNotifees.Remove(oNotify.Name)
        End If
    End Sub

    ' The Analyzer notifies us with this function
    Private Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPrevSignalEnum As enuSignals) Implements INSAnalyzeNotify.NotifyVote
        Dim oNotify As INSAnalyzeNotify

        ' Forwarding is synchronous, so an exception from one listener stops delivery to the
        ' listeners after it.
        For Each oNotify In mcolNotifees.Values
            oNotify.NotifyVote(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sProfile, sStrategy, nCurrentSignal, nCurrentAdv, nPreviousSignal, nPreviousAdv, nCurrentSignalUnMasked, nPreviousSignalUnMasked, nCurrentSignalEnum, nPrevSignalEnum)
        Next oNotify
    End Sub

    ''' <summary>
    ''' tPatternInfo is passed ByRef down the chain, so a listener that replaces the array changes
    ''' what later listeners and the original caller receive.
    ''' </summary>
    Private Sub NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef tPatternInfo() As TypePatternInfo) Implements INSAnalyzeNotify.NotifyPattern
        Dim oNotify As INSAnalyzeNotify

        For Each oNotify In mcolNotifees.Values
            oNotify.NotifyPattern(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sProfile, tPatternInfo)
        Next oNotify
    End Sub


    ''' <summary>
    ''' Throttle notices are not forwarded to listeners.
    ''' </summary>
    Private Sub NotifyThrottle() Implements INSAnalyzeNotify.NotifyThrottle
        ' nothing
    End Sub

#Region "IName Implementation"
    Public ReadOnly Property Name() As String Implements INSAnalyzeNotify.Name
        Get
            Name = "BrokerEngine.CAnalysisManager"
        End Get
    End Property
#End Region

End Class
