' Stand-in for the geometry market-scan servers that 077's CServerScanAPI talks to: the gateway,
' which logs the user in and names the server for updates and history, and that scan server, which
' takes the registrations, transform settings and history requests and sends geometry and clock
' updates. It runs on the project's own socket framework (067) and packets (038), on the address of
' the appSettings key ListenHost (127.0.0.1). The analysis engine behind the real servers is not
' rebuilt: a measure of a symbol is a smooth synthetic value of the symbol's id and the time, and
' each update passes the measures the client chose in its transform settings into the geometry.

Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports MelvaVik
Imports ObviRia
Imports VTMWAPI110

Public Class CGeometryServer

    Private moCommManager As CCommManager
    Private moScans As CScanProtocol

    ''' <summary>
    ''' Starts the gateway on nGatewayPort and the scan server on nScanPort; nUpdateInterval is the
    ''' time between two updates, in milliseconds.
    ''' </summary>
    Public Sub Start(ByVal nGatewayPort As Integer, ByVal nScanPort As Integer, ByVal nUpdateInterval As Integer)
        CThreadPool.Initialize("", 15000)
        moCommManager = New CCommManager
        moCommManager.Initialize()
        moScans = New CScanProtocol(moCommManager)
        moCommManager.AddServerProtocol(New CGatewayProtocol(moCommManager, moScans, nScanPort), New Integer() {1}, New Integer()() {New Integer() {nGatewayPort}}, 1, 50)
        moCommManager.AddServerProtocol(moScans, New Integer() {1}, New Integer()() {New Integer() {nScanPort}}, 1, 50).StartTimer(nUpdateInterval)
    End Sub

    Public Sub [Stop]()
        moCommManager.Terminate()
        CThreadPool.Terminate()
    End Sub

    ''' <summary>
    ''' Every geometry sent so far for the symbol of this server id, oldest first.
    ''' </summary>
    Public Function SentGeometry(ByVal nSrvId As Integer) As tGeometry()
        Return moScans.SentGeometry(nSrvId)
    End Function

    Public Shared Sub Main()
        Dim oServer As New CGeometryServer

        CFileLog.Initialize("", "GeometryServer.log")
        oServer.Start(CAppConfig.GetInt("appSettings", "GatewayPort", 7700), CAppConfig.GetInt("appSettings", "ScanPort", 7701), CAppConfig.GetInt("appSettings", "UpdateInterval", 1000))
        Console.WriteLine("Geometry server: gateway on {0}:{1}, scans on port {2}.", CScanProtocol.ListenHost, CAppConfig.GetInt("appSettings", "GatewayPort", 7700), CAppConfig.GetInt("appSettings", "ScanPort", 7701))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class

''' <summary>
''' The gateway: a login with a user name and the geometry service is answered with a session cookie,
''' the scan server's address and port, and the cookie the scan server then accepts.
''' </summary>
Friend Class CGatewayProtocol
    Inherits CProtocolBase

    Private moScans As CScanProtocol
    Private mnScanPort As Integer
    Private mnLastCookie As Integer

    Public Sub New(ByVal oCommManager As CCommManager, ByVal oScans As CScanProtocol, ByVal nScanPort As Integer)
        MyBase.New(oCommManager, "", "Gateway")
        moScans = oScans
        mnScanPort = nScanPort
    End Sub

    Public Overrides Sub OnNewServerConnection(ByVal oConnection As CConnection)
        oConnection.MustSendTimeUpdate = True
    End Sub

    Public Overrides Sub ProcessServerData(ByVal oConnection As CConnection)
        Dim oData As CBinaryData = Nothing
        Dim oReply As CBinaryData

        Do While oConnection.GetInput(oData, True)
            If oData.Type = enuNSPacketType.Login2_Req Then
                oReply = New CBinaryData
                oReply.Type = enuNSPacketType.Login2_Resp
                If oData.GetString(enuNSFields.Login_User).Length = 0 Then
                    oReply.SetByte(enuNSFields.Login_ErrorIndicator, enuNSError.enuInvalidUserPassword)
                ElseIf (oData.GetShort(enuNSFields.Login_RequestedScanServices) And enuScanService.enuGeometry) = 0 Then
                    oReply.SetByte(enuNSFields.Login_ErrorIndicator, enuNSError.enuNotEntitled)
                Else
                    oReply.SetByte(enuNSFields.Login_ErrorIndicator, enuNSError.enuNoError)
                    oReply.SetInt(enuNSFields.Login_Cookie, Threading.Interlocked.Increment(mnLastCookie))
                    oReply.SetString(enuNSFields.Login_ActiveServerAddress, CScanProtocol.ListenHost)
                    oReply.SetIntArray(enuNSFields.Login_ActivePortsList, New Integer() {mnScanPort})
                    oReply.SetInt(enuNSFields.Login_FilterCookie, moScans.IssueCookie())
                End If
                oConnection.QueueOutput(oReply)
            End If
        Loop
    End Sub

End Class

''' <summary>
''' The scan server. A connection that logs in with a cookie of the gateway is a session: its
''' registered symbols (by server id, the Key of symbol, country and type), transform settings and
''' active periodicity/compression. At each timer tick every session with symbols gets a geometry
''' update (27) and a symbol clock update (28). A history request (25) with such a cookie is answered
''' with one bar a day: 32, then 34 for each day, then 33.
''' </summary>
Friend Class CScanProtocol
    Inherits CProtocolBase

    Private Class CSession
        Public Cookie As Integer
        Public Symbols As New SortedList
        Public Transform(enuMeasuredItem.enuCount - 1) As Byte
        Public Periodicity As Byte
        Public Compression As Byte
    End Class

    Private moCookies As New List(Of Integer)
    Private moSessions As New Dictionary(Of CConnection, CSession)
    Private moSent As New Dictionary(Of Integer, List(Of tGeometry))
    Private mnLastCookie As Integer

    Public Sub New(ByVal oCommManager As CCommManager)
        MyBase.New(oCommManager, "", "Scans")
    End Sub

    Public Shared ReadOnly Property ListenHost() As String
        Get
            Return CAppConfig.GetString("appSettings", "ListenHost", Net.Dns.GetHostName)
        End Get
    End Property

    Public Function IssueCookie() As Integer
        SyncLock moSessions
            mnLastCookie += 1
            moCookies.Add(mnLastCookie)
            Return mnLastCookie
        End SyncLock
    End Function

    Public Function SentGeometry(ByVal nSrvId As Integer) As tGeometry()
        SyncLock moSessions
            If Not moSent.ContainsKey(nSrvId) Then Return New tGeometry() {}
            Return moSent(nSrvId).ToArray()
        End SyncLock
    End Function

    Public Overrides Sub OnNewServerConnection(ByVal oConnection As CConnection)
        oConnection.MustSendTimeUpdate = True
        SyncLock moSessions
            moSessions(oConnection) = New CSession
        End SyncLock
    End Sub

    Public Overrides Sub OnServerConnectionDisconnected(ByVal oConnection As CConnection)
        SyncLock moSessions
            moSessions.Remove(oConnection)
        End SyncLock
    End Sub

    Public Overrides Sub ProcessServerData(ByVal oConnection As CConnection)
        Dim oData As CBinaryData = Nothing
        Dim oSession As CSession
        Dim i As Integer

        Do While oConnection.GetInput(oData, True)
            SyncLock moSessions
                If Not moSessions.TryGetValue(oConnection, oSession) Then Exit Do
                Select Case oData.Type
                    Case enuNSPacketType.Login2_Req
                        Dim oReply As New CBinaryData
                        oReply.Type = enuNSPacketType.Login2_Resp
                        If moCookies.Contains(oData.GetInt(enuNSFields.Login_FilterCookie)) Then
                            mnLastCookie += 1
                            oSession.Cookie = mnLastCookie
                            oReply.SetByte(enuNSFields.Login_ErrorIndicator, enuNSError.enuNoError)
                            oReply.SetInt(enuNSFields.Login_Cookie, oSession.Cookie)
                        Else
                            oReply.SetByte(enuNSFields.Login_ErrorIndicator, enuNSError.enuInvalidCookie)
                        End If
                        oConnection.QueueOutput(oReply)

                    Case enuNSPacketType.Ex_Logoff
                        oSession.Cookie = 0

                    Case enuScanData.enuRegSymbols
                        Dim asSymbols() As String = oData.GetStringArray(enuRegUnregSymbols.enuListSymbol)
                        Dim asCountries() As String = oData.GetStringArray(enuRegUnregSymbols.enuListCountry)
                        Dim abyTypes() As Byte = oData.GetByteArray(enuRegUnregSymbols.enuListSymbolType)
                        For i = 0 To oData.GetShort(enuRegUnregSymbols.enuCount) - 1
                            oSession.Symbols(tSymbol.Key(asSymbols(i), asCountries(i), abyTypes(i))) = asSymbols(i)
                        Next

                    Case enuScanData.enuUnregSymbols
                        For Each nId As Integer In oData.GetIntArray(enuRegUnregSymbols.enuListSymbolId)
                            oSession.Symbols.Remove(nId)
                        Next

                    Case enuScanData.enuSetActivePC
                        oSession.Periodicity = oData.GetByte(enuAddRemPC.enuPeriodicity)
                        oSession.Compression = oData.GetByte(enuAddRemPC.enuCompression)

                    Case enuScanData.enuSetTransform
                        For i = 0 To oSession.Transform.Length - 1
                            oSession.Transform(i) = oData.GetByte(CByte(enuSetTransform.enuHeight + i))
                        Next

                    Case enuScanData.enuGetHistory
                        SendHistory(oConnection, oData)
                End Select
            End SyncLock
        Loop
    End Sub

    Public Overrides Sub DoEvents(ByVal oThread As CThread)
        Dim dNow As Date = Now

        SyncLock moSessions
            For Each oPair As KeyValuePair(Of CConnection, CSession) In moSessions
                If oPair.Value.Cookie <> 0 AndAlso oPair.Value.Symbols.Count > 0 Then SendUpdates(oPair.Key, oPair.Value, dNow)
            Next
        End SyncLock
    End Sub

    Private Sub SendUpdates(ByVal oConnection As CConnection, ByVal oSession As CSession, ByVal dNow As Date)
        Dim nCount As Integer = oSession.Symbols.Count
        Dim anIds(nCount - 1) As Integer
        Dim abyGeometry(nCount * 4 - 1) As Byte
        Dim afLeading(nCount - 1) As Single
        Dim afTrend(nCount - 1) As Single
        Dim oData As CBinaryData
        Dim i As Integer

        For i = 0 To nCount - 1
            anIds(i) = CInt(oSession.Symbols.GetKey(i))
            Dim tGeo As tGeometry = Geometry(anIds(i), dNow, oSession.Transform)
            tGeo.Pack(abyGeometry, i * 4)
            afLeading(i) = Measure(anIds(i), dNow, oSession.Transform(enuMeasuredItem.enuClockLeading))
            afTrend(i) = Measure(anIds(i), dNow, oSession.Transform(enuMeasuredItem.enuClockTrend))
            If Not moSent.ContainsKey(anIds(i)) Then moSent(anIds(i)) = New List(Of tGeometry)
            moSent(anIds(i)).Add(tGeo)
        Next

        oData = New CBinaryData
        oData.Type = enuScanData.enuSymbolGeometryUpdate
        oData.SetIntArray(enuSymbolGeometryUpdate.enuListSymbolId, anIds)
        oData.SetShort(enuSymbolGeometryUpdate.enuNumSymbols, CShort(nCount))
        oData.SetByte(enuSymbolGeometryUpdate.enuPeriodicity, oSession.Periodicity)
        oData.SetByte(enuSymbolGeometryUpdate.enuCompression, oSession.Compression)
        oData.SetByteArray(enuSymbolGeometryUpdate.enuGeometryData, abyGeometry)
        oConnection.QueueOutput(oData)

        oData = New CBinaryData
        oData.Type = enuScanData.enuSymbolClockUpdate
        oData.SetIntArray(enuSymbolClockUpdate.enuListSymbolId, anIds)
        oData.SetShort(enuSymbolClockUpdate.enuNumSymbols, CShort(nCount))
        oData.SetByte(enuSymbolClockUpdate.enuPeriodicity, oSession.Periodicity)
        oData.SetByte(enuSymbolClockUpdate.enuCompression, oSession.Compression)
        oData.SetSingleArray(enuSymbolClockUpdate.enuClockLeadingArray, afLeading)
        oData.SetSingleArray(enuSymbolClockUpdate.enuClockTrendArray, afTrend)
        oConnection.QueueOutput(oData)
    End Sub

    ''' <summary>
    ''' The fields the history client reads: 2 periodicity, 3 compression, 9 mask (one bit per
    ''' requested symbol), 11 count, 12 date (UTC), 16 geometry, 17 and 18 clocks, 19 last of the day.
    ''' </summary>
    Private Sub SendHistory(ByVal oConnection As CConnection, ByVal oRequest As CBinaryData)
        Dim anIds() As Integer = oRequest.GetIntArray(enuGetHistory.enuListSymbolId)
        Dim byPeriodicity As Byte = oRequest.GetByte(enuGetHistory.enuPeriodicity)
        Dim byCompression As Byte = oRequest.GetByte(enuGetHistory.enuCompression)
        Dim abyTransform() As Byte = New Byte() {oRequest.GetByte(enuGetHistory.enuTrHeight), oRequest.GetByte(enuGetHistory.enuTrRadius), _
            oRequest.GetByte(enuGetHistory.enuTrBodyColor), oRequest.GetByte(enuGetHistory.enuTrRoofColor), _
            oRequest.GetByte(enuGetHistory.enuTrClockLeading), oRequest.GetByte(enuGetHistory.enuTrClockTrend)}
        Dim dDate As Date = oRequest.GetDate(enuGetHistory.enuBeginDate).ToLocalTime.Date
        Dim dEnd As Date = oRequest.GetDate(enuGetHistory.enuEndDate).ToLocalTime
        Dim abMask(anIds.Length - 1) As Boolean
        Dim abyGeometry(anIds.Length * 4 - 1) As Byte
        Dim afLeading(anIds.Length - 1) As Single
        Dim afTrend(anIds.Length - 1) As Single
        Dim oData As CBinaryData
        Dim i As Integer

        If Not moCookies.Contains(oRequest.GetInt(enuGetHistory.enuCookie)) Then
            oConnection.SendError(enuNSError.enuInvalidCookie, "Invalid cookie")
            Exit Sub
        End If

        oData = New CBinaryData
        oData.Type = enuScanData.enuSymbolHistStarted
        oData.SetByte(2, byPeriodicity)
        oData.SetByte(3, byCompression)
        oConnection.QueueOutput(oData)

        Do While dDate <= dEnd
            For i = 0 To anIds.Length - 1
                abMask(i) = True
                Geometry(anIds(i), dDate, abyTransform).Pack(abyGeometry, i * 4)
                afLeading(i) = Measure(anIds(i), dDate, abyTransform(enuMeasuredItem.enuClockLeading))
                afTrend(i) = Measure(anIds(i), dDate, abyTransform(enuMeasuredItem.enuClockTrend))
            Next
            oData = New CBinaryData
            oData.Type = enuScanData.enuSymbolHistUpdate
            oData.SetByte(2, byPeriodicity)
            oData.SetByte(3, byCompression)
            oData.SetBitArray(enuSymbolHistUpdate.enuUpdateMask, abMask)
            oData.SetShort(enuSymbolHistUpdate.enuCount, CShort(anIds.Length))
            oData.SetDate(enuSymbolHistUpdate.enuDate, dDate.ToUniversalTime)
            oData.SetByteArray(enuSymbolHistUpdate.enuArrGeometry, abyGeometry)
            oData.SetSingleArray(enuSymbolHistUpdate.enuArrClockLeading, afLeading)
            oData.SetSingleArray(enuSymbolHistUpdate.enuArrClockTrend, afTrend)
            oData.SetByte(enuSymbolHistUpdate.enuDateCompleted, 1)
            oConnection.QueueOutput(oData)
            dDate = dDate.AddDays(1)
        Loop

        oData = New CBinaryData
        oData.Type = enuScanData.enuSymbolHistCompleted
        oData.SetByte(2, byPeriodicity)
        oData.SetByte(3, byCompression)
        oConnection.QueueOutput(oData)
    End Sub

    ''' <summary>
    ''' One measure (enuMeasure) of a symbol at a time, between -1 and 1, moving by the minute.
    ''' </summary>
    Private Shared Function Measure(ByVal nSrvId As Integer, ByVal dTime As Date, ByVal byMeasure As Byte) As Single
        Return CSng(Math.Sin((nSrvId Mod 997) + byMeasure * 0.7 + dTime.ToOADate * 1440.0 / 10.0))
    End Function

    ''' <summary>
    ''' The transform settings name the measure behind each item: height and trail height (the height
    ''' a minute before) in -255..255, radius 0..15, body and roof colour 0..31.
    ''' </summary>
    Private Shared Function Geometry(ByVal nSrvId As Integer, ByVal dTime As Date, ByVal abyTransform() As Byte) As tGeometry
        Dim tGeo As tGeometry

        tGeo.lSymbolId = nSrvId
        tGeo.nHeight = CShort(Measure(nSrvId, dTime, abyTransform(enuMeasuredItem.enuHeight)) * 255)
        tGeo.nTrailHeight = CShort(Measure(nSrvId, dTime.AddMinutes(-1), abyTransform(enuMeasuredItem.enuHeight)) * 255)
        tGeo.byRadius = CByte((Measure(nSrvId, dTime, abyTransform(enuMeasuredItem.enuRadius)) + 1) * 7.5)
        tGeo.byBodyColor = CByte((Measure(nSrvId, dTime, abyTransform(enuMeasuredItem.enuBodyColor)) + 1) * 15.5)
        tGeo.byRoofColor = CByte((Measure(nSrvId, dTime, abyTransform(enuMeasuredItem.enuRoofColor)) + 1) * 15.5)
        Return tGeo
    End Function

End Class
