Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VTVotingEngine110
Imports VelnoMex

''' <summary>View > Trade Throttle: the engine's trade plans show the "Throttle" PrivoTra method that 084's loader found.</summary>
Public Class TradeThrottleTests

    Private Shared Function ThrottleWindows() As Form()
        Return Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().FullName = "VTTradeThrottle110.frmTradeThrottle" AndAlso f.Visible).ToArray()
    End Function

    <Fact>
    Public Sub TheMenuOpensTheThrottleWindowOnceAndTheBrokersChangeClosesIt()
        Dim oEngine As IBrokerManager = EngineStartTests.StartedEngine()
        ' The program's start: the methods of its Dlls\VTTradeThrottle110.dll (as the build lays it out).
        Directory.CreateDirectory(Path.Combine(msDir, "Dlls"))
        File.Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Dlls", "VTTradeThrottle110.dll")), Path.Combine(msDir, "Dlls", "VTTradeThrottle110.dll"))
        modOTError.SilentReport = True
        Dim oVotingEngine As New CVotingEngineLib
        oVotingEngine.InitError(msDir, "Brokerage.log")
        oVotingEngine.Initialize()
        modSDK.InitializePrivoTraMethods(msDir, New SortedList)
        ' The program's settings the throttle's window keeps (the global and the profile's ini).
        VelnoMex.modUtilityMain.goMainWindow = MadeObject(Of IWindowInfo).Make()
        goGlobals.goIni = New CIni(Path.Combine(msDir, "VelmeVik.otd"), "Ini")
        goProfileIni = New CIni(Path.Combine(msDir, "Profile.otd"), "Ini")
        ' The exchanges' trade periods (the throttle counts the bars until it switches).
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.Copy(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Database", "ExchangeInfo.otd")), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        Dim oTradePeriods As New VTExchangeMgr110.CTradePeriodMgr With {.DefaultCountry = "US", .DefaultExchange = "NASDAQ"}
        oTradePeriods.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oTradePeriods

        oEngine.GlobalTradePlanManager.ShowTradeThrottle(Today, True, False)
        Assert.Single(ThrottleWindows())
        ' Again from the menu: the open window is brought forward, not a second one made.
        oEngine.GlobalTradePlanManager.ShowTradeThrottle(Today, True, False)
        Dim oWindow As Form = ThrottleWindows().Single()
        ' The default account's change refreshes it through the current broker's plans, and a new broker closes it.
        oEngine.TradePlanManager.RefreshTradeThrottle(False)
        oEngine.TradePlanManager.CloseTradeThrottle(False)
        Assert.Empty(ThrottleWindows())
        Assert.True(oWindow.IsDisposed)
        Assert.Equal("", ErrorLog())
    End Sub

End Class
