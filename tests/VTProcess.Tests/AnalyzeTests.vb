Imports System.IO
Imports VTProcess110
Imports VTVotingEngine110

''' <summary>
''' The analysis of a symbol (CAnalyze, from the analysis server): the profile's strategy Run (its
''' systems block with only the parabolic SAR on) runs over the symbol's made daily bars, and the
''' strategy's signals are those SAR gives on the same bars.
''' </summary>
Public Class AnalyzeTests

    <Fact>
    Public Sub AnalysisRunsTheStrategysSystemOverTheBars()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        ' The voting engine as the start makes it, with the built-in indicators and systems of Dlls\.
        Dim sOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))
        For Each sDll As String In {"QuareRo.dll", "VTIndicators110.dll", "VTVotingEngine110.dll"}
            File.Copy(Path.Combine(sOut, "Dlls", sDll), Path.Combine(msDir, "Dlls", sDll))
        Next
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "Process.log")
        oLib.Initialize()
        Dim colPaths As New SortedList
        modSDK.InitializeIndicators(msDir, colPaths)
        modSDK.InitializeSystems(msDir, colPaths)
        modSDK.InitializeStrategyBlocks(msDir, colPaths)
        goGlobals.Utility.InitializeResults("Stocks")
        ' The pattern manager, as the start makes it (its patterns stay unlicensed here).
        Call New VTPatternEngine110.CPatternManager().Initialize()
        Directory.CreateDirectory(Path.Combine(msDir, "VBA"))
        If VTVBA110.CIDE.GetInstance() Is Nothing Then
            Dim oIDE As New VTVBA110.CIDE()
            oIDE.InitCompileGlobals()
        End If
        ' The strategy Run as the editor saves it: voting over the systems block, SAR alone on.
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies"))
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Run.ots")
        Dim oIni As New CIni(sStrategy, "Voter")
        oIni.SaveData("General", "VotingTolerance", 0)
        oIni.Dispose()
        Dim oTree As New CVotingTree(New CBlockVoting, "Voter", 1)
        oTree.maoTree(0) = New CVotingTree(New CBlockSystemTesting, "Systems", 0)
        For Each oBlock As CStrategyBlockBase In oTree.GetStrategies().Values
            oBlock.LoadSettings(sStrategy, "", "", "")
            oBlock.SaveSettings(sStrategy, False)
        Next
        oTree.Save(sStrategy, "_VotingTree")
        Using oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=" & sStrategy)
            oConn.Open()
            oConn.ExecuteNonQuery("UPDATE [Systems_Systems] SET [Enabled] = ([Name] = 'SAR'), [Force] = ([Name] = 'SAR'), [Optimize] = False")
        End Using
        Dim oVote As New CStrategyManager
        oVote.EnableStrategy("Run")
        oVote.LoadStrategies(goProfile.ProfileDatabase, enuProfileMode.enuEOD, Nothing, False)
#Disable Warning BC40000
        moGlobals.goVote = oVote
        moGlobals.goAnalyzeServer = New CAnalyzeServer
#Enable Warning BC40000
        ' The profile's timeframes, as the start loads them into the strategy manager.
        goProfile.LoadPeriods(True)
        goGlobals.gdbSymbols.Execute("INSERT INTO Stocks (Symbol, Country, Exchange, SymbolType, Name) VALUES ('IBM', 'US', 'NASDAQ', 1, 'IBM')")
        ' The symbol is in the focus list (the main window answers it).
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("frmFocusListSymbolExists", True)

        ' 200 made bars of a sine wave, as the feed hands them over.
        Dim adDate As New List(Of Date), afClose As New List(Of Single)
        Dim dDay As Date = #1/2/2023#
        Do While adDate.Count < 200
            If dDay.DayOfWeek <> DayOfWeek.Saturday AndAlso dDay.DayOfWeek <> DayOfWeek.Sunday Then
                adDate.Add(dDay)
                afClose.Add(CSng(100 + 10 * Math.Sin(adDate.Count / 8.0)))
            End If
            dDay = dDay.AddDays(1)
        Loop
        Dim afC() As Single = afClose.ToArray(), afOpenInt(199) As Single
        Dim oData As CRTData = modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, 200, adDate.ToArray(), afC.Select(Function(f) f - 0.5!).ToArray(), afC.Select(Function(f) f + 1).ToArray(), afC.Select(Function(f) f - 1).ToArray(), afC, afC.Select(Function(f) 1000.0!).ToArray(), afOpenInt, True, False)

        Dim oAnalysis As CAnalyze = modMain.goAnalyzeServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Assert.True(oAnalysis IsNot Nothing, ErrorLog())
        oAnalysis.RunAnalysis(True, True, enuNeuralNetworkPass.enuAnalyze, False)
        Dim oSignals As CVotingSignalsBase = oAnalysis.SignalsPC("Run", enuPeriodicity.enuPeriodDaily, 1)
        Assert.True(oSignals IsNot Nothing, ErrorLog())

        ' SAR with its default parameters on the same bars.
        Dim oDP As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodDaily, 1)
        Dim oSAR As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("SAR")))
        Dim oExpected As New CSignals
        oSAR.CreateSignals(0, oDP.NumRec - 1, CType(oDP, COTDPBase), oExpected, New VTIndi110.CIndicatorLib)
        Dim asExpected As New List(Of String)
        For i As Integer = 0 To oExpected.NumberOfSignals - 1
            asExpected.Add(CType(oExpected.ArrSignals(i) And &HF, enuSignals).ToString() & "@" & oExpected.ArrRecordNumbers(i))
        Next
        Dim anSig(), anRec() As Integer
        Dim anLong(), anShort() As Short
        Dim n As Integer = oSignals.VotedSignals(enuPeriodicity.enuPeriodDaily, 1, anSig, anRec, anLong, anShort)
        Dim asVoted As New List(Of String)
        For i As Integer = 0 To n - 1
            asVoted.Add(CType(anSig(i) And &HF, enuSignals).ToString() & "@" & anRec(i))
        Next
        Assert.True(asExpected.Count > 0)
        Assert.Equal(String.Join(" ", asExpected), String.Join(" ", asVoted))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

End Class
