Option Strict Off
Option Explicit On

''' <summary>
''' The vendor's services the menus reach, each through its own client library, signed in with the
''' user of the data settings (the OmniData user, whom the gateway signs in): the trading
''' simulator's server (101), where an instructor runs a game session and students join it; the
''' OmniVest server (094), whose account the focus list's OmniVest columns show.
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
    ''' user of the data settings (signed in on first use): the shares of its open position
    ''' (OVShares), the action of its open order (OVSignal), the strategy of either (OVStrategy).
    ''' </summary>
    Friend Function OmniVestValue(ByVal sColumn As String, ByVal sSymbol As String) As Object
        If moOmniVest Is Nothing AndAlso Not mbOmniVestTried Then ConnectOmniVest()
        If moOmniVest Is Nothing Then Return String.Empty
        Dim oPosition As OmniVest.PositionInfo = moOmniVestPositions.FirstOrDefault(Function(o) String.Compare(o.Symbol.Symbol, sSymbol, True) = 0)
        Dim oOrder As OmniVest.OrderInfo = moOmniVestOrders.FirstOrDefault(Function(o) String.Compare(o.Symbol.Symbol, sSymbol, True) = 0)
        Select Case sColumn
            Case "OVShares" : Return If(oPosition Is Nothing, String.Empty, CObj(oPosition.Quantity))
            Case "OVSignal" : Return If(oOrder Is Nothing, String.Empty, Mid(oOrder.Action.ToString(), 4))
        End Select
        Dim nStrategy As Integer = If(oPosition Is Nothing, If(oOrder Is Nothing, -1, oOrder.StrategyId), oPosition.StrategyId)
        Dim oStrategy As OmniVest.StrategyInfo = moOmniVest.Accounts.SelectMany(Function(o) o.Strategies).FirstOrDefault(Function(o) o.Id = nStrategy)
        Return If(oStrategy Is Nothing, String.Empty, oStrategy.Name)
    End Function

    ''' <summary>The OmniVest account's open positions and orders (the gateway names the server).</summary>
    Private Sub ConnectOmniVest()
        Dim sUser As String = String.Empty, sPassword As String = String.Empty
        mbOmniVestTried = True
        CDBUtils.GetNSLogin(sUser, sPassword)
        Dim oOmniVest As New OmniVest.OmniVestAPI
        oOmniVest.Initialize(sUser, sPassword, Application.ProductName, Application.ProductVersion, 30, String.Empty, True, False, False)
        Try
            oOmniVest.Connect()
        Catch ex As Exception
            Log("OmniVest: {0}", ex.Message)
            MsgBox(TL("OmniVest: %1", ex.Message), MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
        moOmniVestPositions = If(oOmniVest.GetOpenPositions(), New List(Of OmniVest.PositionInfo))
        moOmniVestOrders = If(oOmniVest.GetOpenOrders(), New List(Of OmniVest.OrderInfo))
        moOmniVest = oOmniVest
    End Sub

End Class
