Imports System.IO
Imports VTProcess110

' The data server, the trade periods and the other globals are the program's single instances.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own for a test, set up as the program's start sets up the process
''' layer: the error log and the progress object, the globals, the exchanges' trade periods, and the
''' data server with the timeframes to load.
''' </summary>
Friend Module ProcessFolder
    Friend msDir As String
    Friend ReadOnly moGlobals As New CProcessGlobals

    Friend Function NewFolder(ByVal ParamArray aoPeriods() As CPeriod) As String
        msDir = Path.Combine(Path.GetTempPath(), "process-" & Guid.NewGuid().ToString("N"))
        Dim sOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        Directory.CreateDirectory(Path.Combine(msDir, "Dlls"))
        File.Copy(Path.Combine(sOut, "Database", "ExchangeInfo.otd"), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        File.Copy(Path.Combine(sOut, "Dlls", "Vendors.otd"), Path.Combine(msDir, "Dlls", "Vendors.otd"))
        Directory.CreateDirectory(Path.Combine(msDir, "Lists", "US"))
        File.Copy(Path.Combine(sOut, "Lists", "US", "Symbols32.vtd"), Path.Combine(msDir, "Lists", "US", "Symbols32.vtd"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Process.log", oBusy, oBusy)
        modUtility.InitError(msDir, "Process.log")
        goGlobals = New CGlobals
        goGlobals.Utility = New CUtility
        goGlobals.gdbSymbols = modUtility.goDBEngine().OpenDatabase(Path.Combine(msDir, "Lists", "US", "Symbols32.vtd"))
        Dim oTradePeriodMgr As New VTExchangeMgr110.CTradePeriodMgr
        oTradePeriodMgr.DefaultCountry = "US"
        oTradePeriodMgr.DefaultExchange = "NASDAQ"
        oTradePeriodMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oTradePeriodMgr
        goEventProcessingManager = New CEventProcessingManager
        ' The profile (an end-of-day stocks profile, made from the empty one new profiles start
        ' from), which is also the analysis' world; the
        ' globals handed over as the launcher does, through CProcessGlobals.
        Directory.CreateDirectory(Path.Combine(msDir, "PROFILES"))
        File.Copy(Path.Combine(sOut, "Database", "Profile_Install.vtp"), Path.Combine(msDir, "PROFILES", "Stocks.vtp"))
        Dim oProfile As New CProfile
        oProfile.Name = "Stocks"
        moGlobals.goProfile = oProfile
        goProfileIni = New CIni(oProfile.ProfileDatabase, "Ini")
        goGlobals.gdbProfile = modUtility.goDBEngine().OpenDatabase(oProfile.ProfileDatabase)
        Call New CProcessLib().Init()
        ' The data library (092): the option chains' manager and the symbols' data managers.
        Call New QuariVex.CNSDataLib().Initialize(msDir, msDir, New CDPMgr, New VTIndi110.CIndicatorLib, Nothing)
        moGlobals.goDataServer = New CDataServer
        For Each oPeriod As CPeriod In aoPeriods
            modMain.goDataServer.AddPCToLoad(oPeriod, False)
        Next
        Return msDir
    End Function

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Process.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function
End Module
