Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VTVotingEngine110

Public Class LoaderTests

    ''' <summary>
    ''' The loader lists the built-in indicators of Dlls\VTIndicators110.dll and the made plug-in's
    ''' indicator of Plugins\MadePlugin.nsl.dll by name, with the file it comes from, and creates it
    ''' by that name. Nobody is licensed for the plug-in's library: the licence stays refused.
    ''' </summary>
    <Fact>
    Public Sub LoaderFindsTheMadePluginsIndicatorByName()
        NewFolder()
        File.Copy(MadePlugin(), Path.Combine(msDir, "Plugins", "MadePlugin.nsl.dll"))

        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        Dim colPaths As New SortedList
        modSDK.InitializeIndicators(msDir, colPaths)

        Assert.True(modSDK.gcolAllIndicators.Count > 1, ErrorLog())
        Assert.True(modSDK.gcolAllIndicators.Contains("MadeLine"), ErrorLog())
        Dim sProgID As String = CStr(modSDK.gcolAllIndicators("MadeLine"))
        Assert.Equal("MadePlugin.CMadeLine", sProgID)
        Assert.Equal(1, CInt(colPaths("MadePlugin.nsl.dll")))

        Dim oIndicator As CIndicatorBase = CVotingEngineLib.CreateIndicatorObject(sProgID)
        Assert.Equal("MadeLine", oIndicator.Name)
        Assert.Equal(Path.Combine(msDir, "Plugins", "MadePlugin.nsl.dll"), Path.GetFullPath(oIndicator.GetType().Assembly.Location))
        ' The engine's licence object (its module's goSecurity) refuses the plug-in's library.
        Dim oSecurity As VTIndi110.CSecurity = CType(GetType(CVotingEngineLib).Assembly.GetType("VTVotingEngine110.modMain").GetField("goSecurity").GetValue(Nothing), VTIndi110.CSecurity)
        Assert.False(oSecurity.AuthorizedSystem(4242))
    End Sub

    ''' <summary>
    ''' The whole loader on the program's plug-ins (copies of out\Plugins): each kind is listed
    ''' from the built-ins of Dlls\ and from the plug-in files, the strategy blocks with this
    ''' part's own, and nothing is logged as an error.
    ''' </summary>
    <Fact>
    Public Sub LoaderLoadsTheBuiltInsAndTheProgramsPlugins()
        NewFolder()
        For Each sFile As String In Directory.GetFiles(Shipped("out", "Plugins"), "*.nsl.dll")
            File.Copy(sFile, Path.Combine(msDir, "Plugins", Path.GetFileName(sFile)))
        Next

        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        Dim colPaths As New SortedList
        modSDK.InitializeIndicators(msDir, colPaths)
        modSDK.InitializeStops(msDir, colPaths)
        modSDK.InitializeSystems(msDir, colPaths)
        modSDK.InitializeStrategyBlocks(msDir, colPaths)
        modSDK.InitializeMeasurements(msDir, colPaths)

        Assert.DoesNotContain("Error", ErrorLog())
        Assert.True(modSDK.gcolAllIndicators.Count > 100, ErrorLog())
        Assert.True(modSDK.gcolAllStops.Count > 0, ErrorLog())
        Assert.True(modSDK.gcolAllSystems.Count > 0, ErrorLog())
        Assert.True(modSDK.gcolAllMeasurements.Count > 0, ErrorLog())
        For Each sBlock As String In New String() {"GA Signals", "Consensus", "Scoring"}
            Assert.True(modSDK.gcolAllStrategyBlocks.ContainsKey(sBlock), sBlock & ": " & String.Join(", ", modSDK.gcolAllStrategyBlocks.Keys))
        Next
        ' Plug-in files that brought something.
        Dim nPluginFiles As Integer
        For Each sFile As String In colPaths.Keys
            If CInt(colPaths(sFile)) > 0 Then nPluginFiles += 1
        Next
        Assert.True(nPluginFiles > 10, String.Join(", ", colPaths.Keys.Cast(Of String)()))
    End Sub

End Class
