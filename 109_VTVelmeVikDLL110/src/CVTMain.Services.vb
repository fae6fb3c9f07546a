Option Strict Off
Option Explicit On

Imports VTProcess110

''' <summary>
''' The vendor's services the menus reach, each through its own client library, signed in with the
''' user of the data settings (the OmniData user, whom the gateway signs in): the trading
''' simulator's server (101), where an instructor runs a game session and students join it; the
''' OmniVest server (094), whose account the focus list's OmniVest columns show; the geometry scan
''' servers (077), whose clocks its leading indicator column shows.
''' </summary>
Partial Public Class CVTMain

    Private WithEvents moSimulator As TradingSimulator.TradingSimulatorAPI

    ''' <summary>
    ''' The trading simulator's client, signed in with the user of the data settings; Nothing when
    ''' the sign-in fails (the client says why).
    ''' </summary>
    Private Function Simulator() As TradingSimulator.TradingSimulatorAPI
        If moSimulator Is Nothing Then moSimulator = New TradingSimulator.TradingSimulatorAPI
        If Not moSimulator.IsConnected Then
            Dim sUser As String = String.Empty, sPassword As String = String.Empty
            CDBUtils.GetNSLogin(sUser, sPassword)
            moSimulator.Initialize(sUser, sPassword, Application.ProductName, Application.ProductVersion, 30)
            If Not moSimulator.Connect() Then Return Nothing
        End If
        Return moSimulator
    End Function

    ''' <summary>
    ''' The instructor's game: the session's settings asked for, the profile sent to the simulator's
    ''' server as the session's data, then the game on the paper account from the session's date.
    ''' </summary>
    Private Sub StartInstructorGame()
        Dim sSession As String = goProfile.Name, dStart As Date = If(goGlobals.LabModeStartDate = Date.MinValue, goTradePeriodMgr.MarketDate, goGlobals.LabModeStartDate)
        Dim bStrategies, bTransform, bIndexes, bSymbols, bGroups, bAccount As Boolean
        Dim oSimulator As TradingSimulator.TradingSimulatorAPI = Simulator()
        If oSimulator Is Nothing OrElse Not oSimulator.GetGameSettingsInstructor(sSession, goProfile.IsRTProfile, dStart, sSession, dStart, bStrategies, bTransform, bIndexes, bSymbols, bGroups, bAccount) Then Exit Sub
        If Not oSimulator.StartTradingSimulationSession(sSession, goProfile.ProfileDatabase, enuPeriodicity.enuPeriodDaily, 1, dStart, bStrategies, bTransform, bIndexes, bSymbols, bGroups, bAccount) Then Exit Sub
        StartGame(dStart)
    End Sub

    ''' <summary>A student joins the session named: its profile opens and the game starts at the session's date.</summary>
    Private Sub StartStudentGame()
        Dim sSession As String = String.Empty, bInstructorSettings As Boolean
        Dim oSimulator As TradingSimulator.TradingSimulatorAPI = Simulator()
        If oSimulator Is Nothing OrElse Not oSimulator.GetGameSettingsStudent(sSession, bInstructorSettings) Then Exit Sub
        Dim sProfilePath As String = String.Empty, sProfileName As String = String.Empty, nPeriodicity As enuPeriodicity, nCompression As Short, dStart As Date
        If Not oSimulator.SubscribeToTradingSimulationSession(sSession, String.Empty, False, sProfilePath, sProfileName, nPeriodicity, nCompression, dStart) Then Exit Sub
        CType(moLaunch, IOTProcessCallback).UpdateProfile(sProfilePath)
        StartGame(dStart)
    End Sub

    ''' <summary>
    ''' The game runs on the game account of the paper broker's game mode (made by the first game),
    ''' from dDate.
    ''' </summary>
    Private Sub StartGame(ByVal dDate As Date)
        Dim oGame As IGameControl = goBrokerManager.GameControl
        Dim oClient As IBrokerClient = goBrokerManager.BrokerClients.Client("Paper-GameMode")
        Dim bUnrecoverable As Boolean, sError As String = String.Empty
        goGlobals.ServerGameMode = True
        goGlobals.Mode = enuMode.GAME_MODE
        If Not oClient.Connected Then oClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", "", "", bUnrecoverable, sError)
        oClient.AddAccount(oGame.GameModeAccountName, oGame.GameModeAccountName, 100000, New CCommissions, 0.01, True, dDate, sError)
        oGame.StartGameSession(dDate, 100000, 100, True)
        MsgBox(TL("The game session %1 has started at %2.", moSimulator.EliteTraderSystemName, dDate.ToShortDateString()), MsgBoxStyle.Information, TL("Trading Simulator"))
    End Sub

    ''' <summary>The instructor moved the session's date: the student's charts follow (on the window's thread).</summary>
    Private Sub moSimulator_SetTradingDateEvent(ByVal dTradingDate As Date) Handles moSimulator.SetTradingDateEvent
        MainForm().BeginInvoke(Sub()
                                   CType(moLaunch, IOTProcessCallback).ChartDate = dTradingDate
                                   CType(moLaunch, IOTProcessCallback).UpdateChartDate()
                               End Sub)
    End Sub

    Private moOmniVest As OmniVest.OmniVestAPI
    Private mbOmniVestTried As Boolean
    Private moOmniVestPositions As List(Of OmniVest.PositionInfo)
    Private moOmniVestOrders As List(Of OmniVest.OrderInfo)

    ''' <summary>
    ''' A value of the focus list's OmniVest columns for the symbol, from the OmniVest account of the
    ''' user of the data settings (signed in on first use, and again at each reload of the focus list's
    ''' values until signed in; its positions and orders read again at each reload): its open
    ''' position's shares (OVShares)
    ''' and side, else its open order's action (OVSignal, the menu's OVPos), the strategy of either
    ''' (OVStrategy).
    ''' </summary>
    Friend Function OmniVestValue(ByVal sColumn As String, ByVal sSymbol As String) As Object
        If moOmniVest Is Nothing AndAlso Not mbOmniVestTried Then ConnectOmniVest()
        If moOmniVest Is Nothing Then Return String.Empty
        ' While the client signs in again (the server was restarted), the account is unknown.
        If moOmniVestPositions Is Nothing AndAlso Not moOmniVest.Connected Then Return String.Empty
        If moOmniVestPositions Is Nothing Then ReadOmniVestAccount()
        Dim oPosition As OmniVest.PositionInfo = moOmniVestPositions.FirstOrDefault(Function(o) String.Compare(o.Symbol.Symbol, sSymbol, True) = 0)
        Dim oOrder As OmniVest.OrderInfo = moOmniVestOrders.FirstOrDefault(Function(o) String.Compare(o.Symbol.Symbol, sSymbol, True) = 0)
        Select Case sColumn
            Case "OVShares" : Return If(oPosition Is Nothing, String.Empty, CObj(oPosition.Quantity))
            Case "OVSignal" : Return If(Not oPosition Is Nothing, If(oPosition.Quantity < 0, TL("Short"), TL("Long")), If(oOrder Is Nothing, String.Empty, Mid(oOrder.Action.ToString(), 4)))
        End Select
        Dim nStrategy As Integer = If(oPosition Is Nothing, If(oOrder Is Nothing, -1, oOrder.StrategyId), oPosition.StrategyId)
        Dim oStrategy As OmniVest.StrategyInfo = moOmniVest.Accounts.SelectMany(Function(o) o.Strategies).FirstOrDefault(Function(o) o.Id = nStrategy)
        Return If(oStrategy Is Nothing, String.Empty, oStrategy.Name)
    End Function

    ''' <summary>The sign-in to the OmniVest server (the gateway names the server).</summary>
    Private Sub ConnectOmniVest()
        Dim sUser As String = String.Empty, sPassword As String = String.Empty
        mbOmniVestTried = True
        CDBUtils.GetNSLogin(sUser, sPassword)
        Dim oOmniVest As New OmniVest.OmniVestAPI
        oOmniVest.Initialize(sUser, sPassword, Application.ProductName, Application.ProductVersion, 30, String.Empty, True, False, False)
        Try
            oOmniVest.Connect()
        Catch ex As Exception
            ' The server is not there (yet): nothing is known until the list's next reload signs in again.
            Log("OmniVest: {0}", ex.Message)
            Exit Sub
        End Try
        moOmniVest = oOmniVest
    End Sub

    ''' <summary>The OmniVest account's open positions and orders, as the server has them now.</summary>
    Private Sub ReadOmniVestAccount()
        Try
            moOmniVestPositions = If(moOmniVest.GetOpenPositions(), New List(Of OmniVest.PositionInfo))
            moOmniVestOrders = If(moOmniVest.GetOpenOrders(), New List(Of OmniVest.OrderInfo))
        Catch ex As Exception
            ' The server went away (the client signs in again by itself): nothing is known until the next reload.
            Log("OmniVest: {0}", ex.Message)
            moOmniVestPositions = New List(Of OmniVest.PositionInfo)
            moOmniVestOrders = New List(Of OmniVest.OrderInfo)
        End Try
    End Sub

    ''' <summary>The focus list reloads its values: the OmniVest account is read again (signed in again when not signed in) at its next value.</summary>
    Friend Sub ForgetOmniVestAccount()
        mbOmniVestTried = False
        moOmniVestPositions = Nothing
        moOmniVestOrders = Nothing
    End Sub

    ''' <summary>The OmniVest connection ended (its keep-alive thread would keep the program running).</summary>
    Private Sub DisconnectOmniVest()
        If moOmniVest Is Nothing Then Exit Sub
        moOmniVest.Dispose()
        moOmniVest = Nothing
    End Sub

    Private WithEvents moGeometryTimer As New Timer With {.Interval = 2000}
    Private ReadOnly mcolGeometry As New List(Of CGeometry)

    ''' <summary>
    ''' The leading indicator's popup (on the focus list's leading indicator column): it offers to
    ''' enable the geometry servers while they are off, to disable them while on.
    ''' </summary>
    Friend Sub PopupLeadingIndicatorMenu()
        Dim oPopup As IVTMDIMainUIPopup = CType(moUI, IVTMDIMainUIPopup)
        oPopup.mnuPopupLeadingIndicatorEnableGeometryServerVisible = modMain.goServerScans Is Nothing
        oPopup.mnuPopupLeadingIndicatorDisableGeometryServerVisible = Not modMain.goServerScans Is Nothing
        oPopup.PopupLeadingIndicatorMenu()
    End Sub

    ''' <summary>
    ''' The geometry scan servers (004's CGeometryServer over 077's client), at the server settings'
    ''' address (Database\VTWeb.INI [ServerScans]) with their user, else the data settings' user: the
    ''' focus list's symbols registered, the transform's measures measured, the leading indicator's
    ''' column brought up to date as their clocks arrive.
    ''' </summary>
    Private Sub ConnectGeometryServer()
        If Not modMain.goServerScans Is Nothing Then Exit Sub
        Dim oSettings As CyraLia.frmServerSettings = CType(modMain.goDataServer.UIObject, CyraLia.frmServerSettings)
        Dim asServers() As String = Nothing, lPort As Long, sUser As String = String.Empty, sPassword As String = String.Empty, nTimeout As Integer
        oSettings.GetLoginInfo(asServers, lPort, sUser, sPassword, nTimeout)
        If asServers Is Nothing Then Exit Sub
        If Len(sUser) = 0 Then CDBUtils.GetNSLogin(sUser, sPassword)
        ' 077's library: its log (the socket framework's trace).
        Call New VTMWAPI110.CMWAPILib().InitError("ServerScans.log")
        Dim oServer As New CGeometryServer With {.UIObject = oSettings}
        oServer.PeriodicityCompression(enuPeriodicity.enuPeriodDaily, 1)
        If Not oServer.Initialize(asServers, CInt(lPort), nTimeout, sUser, sPassword) Then Exit Sub
        modMain.goServerScans = oServer
        modMain.goTransform.LoadTransform()
        ReferenceGeometry()
        moGeometryTimer.Start()
    End Sub

    ''' <summary>The focus list's symbols (those added meanwhile too) registered with the geometry servers.</summary>
    Private Sub ReferenceGeometry()
        For Each tSymbol As tSymbol In AllSymbols()
            If mcolGeometry.Any(Function(o) String.Compare(o.Symbol, tSymbol.sSymbol, True) = 0) Then Continue For
            mcolGeometry.Add(modMain.goServerScans.GetReference(String.Empty, tSymbol.sSymbol, tSymbol.sName, tSymbol.sCountry, tSymbol.sExchange, tSymbol.sGroup, tSymbol.nSymbolType))
        Next
    End Sub

    Private Sub DisconnectGeometryServer()
        moGeometryTimer.Stop()
        If modMain.goServerScans Is Nothing Then Exit Sub
        For Each oGeometry As CGeometry In mcolGeometry : modMain.goServerScans.FreeReference(oGeometry) : Next
        mcolGeometry.Clear()
        modMain.goServerScans.Terminate()
        modMain.goServerScans = Nothing
    End Sub

    ''' <summary>The symbol's leading indicator (its composite clock) as the geometry servers measure it.</summary>
    Friend Function LeadingIndicatorValue(ByVal sSymbol As String) As Object
        Dim oGeometry As CGeometry = mcolGeometry.FirstOrDefault(Function(o) String.Compare(o.Symbol, sSymbol, True) = 0)
        Dim fLeading, fTrend As Single, nColor As Integer
        If oGeometry Is Nothing Then Return String.Empty
        oGeometry.GetCompClockData(fLeading, fTrend, nColor)
        Return Math.Round(fLeading, 3)
    End Function

    Private Sub moGeometryTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moGeometryTimer.Tick
        If modMain.goServerScans Is Nothing Then Exit Sub
        ReferenceGeometry()
        FocusList.RefreshColumn("Comp")
    End Sub

End Class
