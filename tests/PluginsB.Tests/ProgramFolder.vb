Imports System.Collections.Generic
Imports System.IO
Imports ZenveLor
Imports VelnoMex

' The program keeps its globals (error log, goGlobals, the trade period manager) in modules, as it
' has one of each: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program folder the build lays out (out\Dlls, out\Plugins), the voting engine's way of
''' finding and creating plug-ins in it, and the globals the program's start sets up: an error log
''' and goGlobals in a folder of the test's own, and the trade period manager on a copy of the
''' exchange database the build ships.
''' </summary>
Friend Module ProgramFolder
    Friend ReadOnly msOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))
    Private msDir As String

    Friend Function PluginPath(ByVal sFolder As String, ByVal sFile As String) As String
        Return Path.Combine(msOut, sFolder, sFile)
    End Function

    ''' <summary>Sets the globals up once: a log, goGlobals and goTradePeriodMgr.</summary>
    Friend Sub Start()
        If msDir IsNot Nothing Then Exit Sub
        msDir = Path.Combine(Path.GetTempPath(), "pluginsb-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.Copy(Path.Combine(msOut, "Database", "ExchangeInfo.otd"), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "PluginsB.log", oBusy, oBusy)
        modUtilityMain.goGlobals = New CGlobals
        Dim oMgr As New VTExchangeMgr110.CTradePeriodMgr
        oMgr.DefaultCountry = "US"
        oMgr.DefaultExchange = "NYSE"
        oMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        modUtilityMain.goTradePeriodMgr = oMgr
    End Sub

    ''' <summary>
    ''' As the loader finds plug-ins in a file: the public concrete classes with tBase in their base
    ''' chain, by Namespace.Name.
    ''' </summary>
    Friend Function ProgIDs(ByVal sPath As String, ByVal tBase As Type) As List(Of String)
        Dim asNames As New List(Of String)
        For Each ty As Type In Reflection.Assembly.LoadFrom(sPath).GetTypes()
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
    Friend Function Create(Of T)(ByVal sPath As String, ByVal sProgID As String) As T
        Return CType(Activator.CreateInstanceFrom(sPath, sProgID).Unwrap(), T)
    End Function

    ''' <summary>
    ''' The file's plug-ins of one base type by the name the loader keys them by (ShortName for
    ''' systems, Name for the others); a second plug-in of the same name would throw here as it is
    ''' refused there.
    ''' </summary>
    Friend Function Registered(ByVal sPath As String, ByVal tBase As Type) As SortedList(Of String, String)
        Dim colNames As New SortedList(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each sProgID As String In ProgIDs(sPath, tBase)
            Dim oPlugin As CPlottableBase = Create(Of CPlottableBase)(sPath, sProgID)
            colNames.Add(If(tBase Is GetType(CSystemBase), oPlugin.ShortName, oPlugin.Name), sProgID)
        Next
        Return colNames
    End Function

    ''' <summary>The built-in indicator library, Dlls\VTIndicators110.dll.</summary>
    Friend Function IndicatorLib() As CIndicatorLibBase
        Return Create(Of CIndicatorLibBase)(PluginPath("Dlls", "VTIndicators110.dll"), "VTIndi110.CIndicatorLib")
    End Function

    ''' <summary>{open, high, low, close, volume}</summary>
    Friend Function Bar(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, Optional ByVal fVolume As Single = 1000) As Single()
        Return New Single() {fOpen, fHigh, fLow, fClose, fVolume}
    End Function

    ''' <summary>A bar opening at the close before it, one point above and below the close.</summary>
    Friend Function Step1(ByVal fPrevClose As Single, ByVal fClose As Single) As Single()
        Return Bar(fPrevClose, Math.Max(fPrevClose, fClose + 1), Math.Min(fPrevClose, fClose - 1), fClose)
    End Function

    ''' <summary>The signals a system added, as (signal, bar) pairs.</summary>
    Friend Function SignalsOf(ByVal oSignals As CSignalsExBase) As List(Of Tuple(Of enuSignals, Integer))
        Dim aoSignals As New List(Of Tuple(Of enuSignals, Integer))
        For i As Integer = 0 To oSignals.NumberOfSignals - 1
            aoSignals.Add(Tuple.Create(CType(oSignals.ArrSignals(i), enuSignals), oSignals.ArrRecordNumbers(i)))
        Next
        Return aoSignals
    End Function
End Module
