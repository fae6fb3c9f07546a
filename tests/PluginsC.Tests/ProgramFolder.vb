Imports System.Collections.Generic
Imports System.IO
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtilityMain

' The program keeps its globals (error log, goGlobals, the pattern manager, the trade periods) in
' modules, as it has one of each: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program folder the build lays out (out\Plugins, out\Dlls, the pattern databases), the
''' voting engine's way of finding and creating plug-ins in it, and what the program's start sets
''' up for them: an error log, goGlobals, the trade periods and the pattern manager on a copy of
''' the databases the build ships, in a folder of the test run's own.
''' </summary>
Friend Module ProgramFolder
    Friend ReadOnly msOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))
    Private msDir As String

    Friend Function PluginPath(ByVal sFile As String) As String
        Return Path.Combine(msOut, "Plugins", sFile)
    End Function

    ''' <summary>Sets the globals up once.</summary>
    Friend Sub Start()
        If msDir IsNot Nothing Then Exit Sub
        msDir = Path.Combine(Path.GetTempPath(), "pluginsc-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.Copy(Path.Combine(msOut, "Database", "ExchangeInfo.otd"), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        File.Copy(Path.Combine(msOut, "Database", "Assistants.otd"), Path.Combine(msDir, "Database", "Assistants.otd"))
        File.Copy(Path.Combine(msOut, "Patterns.otd"), Path.Combine(msDir, "Patterns.otd"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "PluginsC.log", oBusy, oBusy)
        goGlobals = New CGlobals
        goGlobals.Utility = New CUtility
        goGlobals.Utility.InitializeResults("Stocks")
        Dim oMgr As New VTExchangeMgr110.CTradePeriodMgr
        oMgr.DefaultCountry = "US"
        oMgr.DefaultExchange = "NYSE"
        oMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oMgr
        ' The pattern systems rate what they find by the pattern manager's statistics.
        Dim oPatterns As New VTPatternEngine110.CPatternManager
        oPatterns.Initialize()
        oPatterns.LoadSettings(Path.Combine(msDir, "Stocks.otp"))
        oPatterns.WaitLoadSettingsDeferred()
    End Sub

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "PluginsC.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>
    ''' As the loader finds plug-ins in a file: the public concrete classes with tBase in their base
    ''' chain, by Namespace.Name.
    ''' </summary>
    Friend Function ProgIDs(ByVal sFile As String, ByVal tBase As Type) As List(Of String)
        Dim asNames As New List(Of String)
        For Each ty As Type In Reflection.Assembly.LoadFrom(PluginPath(sFile)).GetTypes()
            Dim bDerived As Boolean = False
            Dim tyBase As Type = ty.BaseType
            Do While tyBase IsNot Nothing
                bDerived = bDerived Or tyBase Is tBase
                tyBase = tyBase.BaseType
            Loop
            If bDerived AndAlso ty.IsPublic AndAlso Not ty.IsAbstract Then asNames.Add(ty.Namespace & "." & ty.Name)
        Next
        Return asNames
    End Function

    ''' <summary>As CVotingEngineLib.CreatePlottableObject creates a plug-in from its file.</summary>
    Friend Function Create(Of T)(ByVal sFile As String, ByVal sProgID As String) As T
        Return CType(Activator.CreateInstanceFrom(PluginPath(sFile), sProgID).Unwrap(), T)
    End Function

    ''' <summary>
    ''' The file's plug-ins of one base type by the name the loader keys them by (ShortName for
    ''' systems, Name for the others); a second plug-in of the same name would throw here as it is
    ''' refused there.
    ''' </summary>
    Friend Function Registered(ByVal sFile As String, ByVal tBase As Type) As SortedList(Of String, String)
        Dim colNames As New SortedList(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each sProgID As String In ProgIDs(sFile, tBase)
            Dim oPlugin As CPlottableBase = Create(Of CPlottableBase)(sFile, sProgID)
            colNames.Add(If(tBase Is GetType(CSystemBase), oPlugin.ShortName, oPlugin.Name), sProgID)
        Next
        Return colNames
    End Function

    ''' <summary>Rows of open, high, low and close.</summary>
    Friend Function Bars(ByVal ParamArray afOHLC() As Single) As Single()()
        Dim aaf(afOHLC.Length \ 4 - 1)() As Single
        For i As Integer = 0 To aaf.Length - 1
            aaf(i) = New Single() {afOHLC(4 * i), afOHLC(4 * i + 1), afOHLC(4 * i + 2), afOHLC(4 * i + 3)}
        Next
        Return aaf
    End Function

    ''' <summary>Runs a system over bars 0 to nEndRec and returns its signals as (signal, bar).</summary>
    Friend Function Signals(ByVal oSystem As CSystemBase, ByVal oDP As CNSDPBase, Optional ByVal nEndRec As Integer = -1) As List(Of Tuple(Of enuSignals, Integer))
        Dim oSignals As New CSignals
        oSystem.CreateSignals(0, If(nEndRec < 0, oDP.NumRec - 1, nEndRec), oDP, oSignals, New VTIndi110.CIndicatorLib)
        Dim aList As New List(Of Tuple(Of enuSignals, Integer))
        For i As Integer = 0 To oSignals.NumberOfSignals - 1
            aList.Add(Tuple.Create(CType(oSignals.ArrSignals(i), enuSignals), oSignals.ArrRecordNumbers(i)))
        Next
        Return aList
    End Function
End Module
