Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

Public Class StrategyTests

    ''' <summary>
    ''' Ten daily bars of the made stock MADE: bars 3 and 5 close above their open, bar 8 below.
    ''' </summary>
    Friend Shared Function MadeStock() As CMadeSymbol
        Dim aafBars(9)() As Single
        For i As Integer = 0 To 9
            Dim fOpen As Single = 100 + i
            Dim fClose As Single = fOpen
            If i = 3 OrElse i = 5 Then fClose = fOpen + 1
            If i = 8 Then fClose = fOpen - 1
            aafBars(i) = New Single() {fOpen, Math.Max(fOpen, fClose) + 1, Math.Min(fOpen, fClose) - 1, fClose}
        Next
        Return New CMadeSymbol(aafBars)
    End Function

    ''' <summary>
    ''' The signals of two made systems on MADE, as the systems block hands them on: A goes long
    ''' on bars 2 and 7, B on bars 3 and 8.
    ''' </summary>
    Friend Shared Function SystemsSignals() As CVotingSignals
        Dim oSignals As New CVotingSignals("Systems", False, True, False, 0)
        Dim anSigA() As Integer = {enuSignals.enuSignalsLong, enuSignals.enuSignalsLong}
        Dim anRecA() As Integer = {2, 7}
        Dim anSigB() As Integer = {enuSignals.enuSignalsLong, enuSignals.enuSignalsLong}
        Dim anRecB() As Integer = {3, 8}
        oSignals.AddSystem(enuPeriodicity.enuPeriodDaily, 1, "A", True, False, 0, 2, anSigA, anRecA)
        oSignals.AddSystem(enuPeriodicity.enuPeriodDaily, 1, "B", True, False, 0, 2, anSigB, anRecB)
        Return oSignals
    End Function

    ''' <summary>As the strategy passes a block its child's signals (CStrategyMain.AnalyzeTree).</summary>
    Private Shared Function Above(ByVal oBlock As CStrategyBlockBase, ByVal oChild As CVotingSignals) As CVotingSignals
        Dim oSignals As New CVotingSignals(oBlock.UniqueID, oBlock.HasVote, oBlock.HasTracks, oBlock.HasFilters, 1)
        oChild.CopyTo(oSignals, True, True, True)
        oSignals.ChildSignals(0) = oChild
        Return oSignals
    End Function

    Friend Shared Function Voted(ByVal oSignals As CVotingSignalsBase) As String
        Dim anSig(), anRec() As Integer
        Dim anLong(), anShort() As Short
        Dim n As Integer = oSignals.VotedSignals(enuPeriodicity.enuPeriodDaily, 1, anSig, anRec, anLong, anShort)
        Dim asVotes As New List(Of String)
        For i As Integer = 0 To n - 1
            asVotes.Add(CType(anSig(i) And &HF, enuSignals).ToString() & "@" & anRec(i))
        Next
        Return String.Join(" ", asVotes)
    End Function

    ''' <summary>
    ''' The voting block "Voter" (tolerance 1 bar, all sources must agree) over systems A and B,
    ''' then the filter block "Filter" with the long condition Close > Open, on MADE.
    ''' By hand: A's long on bar 2 counts on bars 2 and 3, on bar 7 on 7 and 8; B's on 3 and 4,
    ''' 8 and 9. Both sources agree on bars 3 and 8: the vote is long on 3 and on 8 (each bar has
    ''' only long counts, so conflict resolution keeps both). Bar 3 closes above its open, bar 8
    ''' below: the filter keeps the long on bar 3.
    ''' </summary>
    <Fact>
    Public Sub VotingThenFilterGivesTheVotesWorkedOutByHand()
        NewFolder()
        ' The engine starts as the program starts it: its log and licence, the filters' scripts
        ' and the script compiler (the rest of its start is the loader's).
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        modSDK.InitializeFilters(msDir, New SortedList)
        If VTVBA110.CIDE.GetInstance() Is Nothing Then
            Dim oIDE As New VTVBA110.CIDE()
            oIDE.InitCompileGlobals()
        End If
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Votes.ots")
        Dim oIni As New CIni(sStrategy, "Voter")
        oIni.SaveData("General", "VotingTolerance", 1)
        oIni.SaveData("General", "FilterMethod", 2)   ' all sources
        oIni.Dispose()

        Dim oDP As CMadeSymbol = MadeStock()
        Dim tSettings As New TypeAnalyzeSettings
        tSettings.nPass = enuNeuralNetworkPass.enuAnalyze
        tSettings.dBTEndDate = oDP.Date(oDP.NumRec - 1)

        Dim oVoter As New CBlockVoting
        oVoter.UniqueID = "Voter"
        oVoter.LoadSettings(sStrategy, "", "", "")
        Dim oVoterSignals As CVotingSignals = Above(oVoter, SystemsSignals())
        oVoter.Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, oDP.NumRec, False, tSettings, Nothing, Nothing, oVoterSignals, Nothing, Nothing)
        Assert.Equal("enuSignalsLong@3 enuSignalsLong@8", Voted(oVoterSignals))

        Dim oFilter As New CBlockFilter
        oFilter.UniqueID = "Filter"
        oFilter.LoadSettings(sStrategy, "", "", "")
        Using oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=" & sStrategy)
            oConn.Open()
            oConn.ExecuteNonQuery("INSERT INTO [Filter_Filters06] ([Name], [Enabled], [Optimize]) VALUES ('Up', True, False)")
            oConn.ExecuteNonQuery("INSERT INTO [Filter_Conditions06] ([Name], [bLong], [Expression]) VALUES ('Up', True, 'Close > Open')")
        End Using
        oFilter.LoadSettings(sStrategy, "", "", "")
        Dim sErrors As String = String.Empty
        VTVBA110.CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileStrategies, "Votes", False, False, False, False, Date.MinValue, sErrors)
        Assert.True(String.IsNullOrEmpty(sErrors), sErrors)

        Dim oFilterSignals As CVotingSignals = Above(oFilter, oVoterSignals)
        oFilter.Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, oDP.NumRec, False, tSettings, Nothing, Nothing, oFilterSignals, Nothing, Nothing)
        Assert.Equal("enuSignalsLong@3", Voted(oFilterSignals))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The strategy Run of the profile Made, as the editor saves it: the voting block Voter
    ''' (tolerance 0) over the systems block Systems with only the Bollinger crossover BOLC on (forced, not
    ''' optimized). Run on 200 made bars of a sine wave, the strategy votes on the bars where BOLC,
    ''' run with its default parameters on the same bars, signals.
    ''' </summary>
    <Fact>
    Public Sub StrategyOfBlocksRunsOnMadeData()
        Call FormsTests.MadeProfile()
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
            oConn.ExecuteNonQuery("UPDATE [Systems_Systems] SET [Enabled] = ([Name] = 'BOLC'), [Force] = ([Name] = 'BOLC'), [Optimize] = False")
        End Using

        Dim aafBars(199)() As Single
        For i As Integer = 0 To 199
            Dim fClose As Single = CSng(100 + 10 * Math.Sin(i / 8.0))
            aafBars(i) = New Single() {fClose - 0.5!, fClose + 1, fClose - 1, fClose}
        Next
        Dim oDP As New CMadeSymbol(aafBars)
        Dim oStrategy As New CStrategyMain
        oStrategy.UniqueID = "Run"
        oStrategy.LoadSettings(sStrategy, modUtilityMain.goProfile.ProfileDatabase, msDir & "\Results\Made.otr", "")
        Dim tSettings As New TypeAnalyzeSettings
        tSettings.nPass = enuNeuralNetworkPass.enuAnalyze
        tSettings.dBTEndDate = oDP.Date(oDP.NumRec - 1)
        tSettings.dStatsDate = oDP.Date(oDP.NumRec - 1)
        tSettings.dMarketDate = oDP.Date(oDP.NumRec - 1)
        Dim oSignals As CVotingSignalsBase = Nothing
        Dim anLong(), anShort() As Short
        Dim oSymbol As INSSymbol = MadeObject(Of INSSymbol).Make("Symbol", "MADE", "Country", "US", "Exchange", "NASDAQ", "SymbolType", enuSymbolType.enuSymbolTypeStock)
        oStrategy.Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, oDP.NumRec, False, tSettings, oSymbol, Nothing, oSignals, anLong, anShort)

        Dim oBOLC As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("BOLC")))
        Dim oExpected As New CSignals
        oBOLC.CreateSignals(0, oDP.NumRec - 1, oDP, oExpected, New VTIndi110.CIndicatorLib)
        Dim asExpected As New List(Of String)
        For i As Integer = 0 To oExpected.NumberOfSignals - 1
            asExpected.Add(CType(oExpected.ArrSignals(i) And &HF, enuSignals).ToString() & "@" & oExpected.ArrRecordNumbers(i))
        Next
        Assert.NotNull(oSignals)
        Assert.True(asExpected.Count > 0)
        Assert.Equal(String.Join(" ", asExpected), Voted(oSignals))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The strategy of StrategyOfBlocksRunsOnMadeData under the Orders block "Orders" with only
    ''' its N-Bar stop on (3 bars): each of BOLC's signals on the made sine wave is voted, its order
    ''' filled the next bar, and the stop's exit (a signal of neither direction) follows it 3 bars
    ''' later.
    ''' </summary>
    <Fact>
    Public Sub OrdersBlockExitsTheVotedTradesByItsStop()
        Call FormsTests.MadeProfile()
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Orders.ots")
        Dim oIni As New CIni(sStrategy, "Voter")
        oIni.SaveData("General", "VotingTolerance", 0)
        oIni.Dispose()
        Dim oTree As New CVotingTree(New CBlockStops, "Orders", 1)
        oTree.maoTree(0) = New CVotingTree(New CBlockVoting, "Voter", 1)
        oTree.maoTree(0).maoTree(0) = New CVotingTree(New CBlockSystemTesting, "Systems", 0)
        For Each oBlock As CStrategyBlockBase In oTree.GetStrategies().Values
            oBlock.LoadSettings(sStrategy, "", "", "")
            oBlock.SaveSettings(sStrategy, False)
        Next
        oTree.Save(sStrategy, "_VotingTree")
        Using oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=" & sStrategy)
            oConn.Open()
            oConn.ExecuteNonQuery("UPDATE [Systems_Systems] SET [Enabled] = ([Name] = 'BOLC'), [Force] = ([Name] = 'BOLC'), [Optimize] = False")
            oConn.ExecuteNonQuery("UPDATE [Orders_Stops] SET [Enabled] = ([Stop] = 'N-Bar'), [Optimize] = False")
            oConn.ExecuteNonQuery("UPDATE [Orders_Parameters] SET [DefaultValue] = 3 WHERE [Stop] = 'N-Bar'")
        End Using

        Dim aafBars(199)() As Single
        For i As Integer = 0 To 199
            Dim fClose As Single = CSng(100 + 10 * Math.Sin(i / 8.0))
            aafBars(i) = New Single() {fClose - 0.5!, fClose + 1, fClose - 1, fClose}
        Next
        Dim oDP As New COrdersSymbol(aafBars)
        Dim oStrategy As New CStrategyMain
        oStrategy.UniqueID = "Orders"
        oStrategy.LoadSettings(sStrategy, modUtilityMain.goProfile.ProfileDatabase, msDir & "\Results\Made.otr", "")
        Dim tSettings As New TypeAnalyzeSettings
        tSettings.nPass = enuNeuralNetworkPass.enuAnalyze
        tSettings.dBTEndDate = oDP.Date(oDP.NumRec - 1)
        tSettings.dStatsDate = oDP.Date(oDP.NumRec - 1)
        tSettings.dMarketDate = oDP.Date(oDP.NumRec - 1)
        Dim oSignals As CVotingSignalsBase = Nothing
        Dim anLong(), anShort() As Short
        Dim oSymbol As INSSymbol = MadeObject(Of INSSymbol).Make("Symbol", "MADE", "Country", "US", "Exchange", "NASDAQ", "SymbolType", enuSymbolType.enuSymbolTypeStock)
        oStrategy.Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, oDP.NumRec, False, tSettings, oSymbol, Nothing, oSignals, anLong, anShort)

        Dim oBOLC As CSystemBase = CVotingEngineLib.CreateSystemObject(CStr(modSDK.gcolAllSystems("BOLC")))
        Dim oExpected As New CSignals
        oBOLC.CreateSignals(0, oDP.NumRec - 1, oDP, oExpected, New VTIndi110.CIndicatorLib)
        Dim asExpected As New List(Of String)
        For i As Integer = 0 To oExpected.NumberOfSignals - 1
            asExpected.Add(CType(oExpected.ArrSignals(i) And &HF, enuSignals).ToString() & "@" & oExpected.ArrRecordNumbers(i))
            ' The order's fill (the next open) carries its order entry bit.
            asExpected.Add("enuSignalsNone@" & (oExpected.ArrRecordNumbers(i) + 1))
            asExpected.Add("enuSignalsNone@" & (oExpected.ArrRecordNumbers(i) + 3))
        Next
        Assert.NotNull(oSignals)
        Assert.True(oExpected.NumberOfSignals > 0)
        Assert.Equal(String.Join(" ", asExpected), Voted(oSignals))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The statistics of a vote line's signal as the analysis reads them (SignalStatistics): a
    ''' non-tradable exit (every exit bit) that carries the order's long entry bit is a long
    ''' signal, its direction long.
    ''' </summary>
    <Fact>
    Public Sub NonTradableExitWithLongEntryIsLong()
        NewFolder()
        Call New CVotingEngineLib().InitError(msDir, "VotingEngine.log")
        Dim oDP As CMadeSymbol = MadeStock()
        Dim oSignals As New CVotingSignals("Voter", True, False, False, 0)
        oSignals.SetVoteLine(enuPeriodicity.enuPeriodDaily, 1, oDP.NumRec, 1, {modSignals.SIG_EXIT_MASK Or modSignals.SIG_ORDER_ENTER_LONG}, {5})
        Dim tStats As TSTATS
        oSignals.SignalStatistics(oDP, enuPeriodicity.enuPeriodDaily, 1, oDP.Date(5), False, tStats)
        Assert.Equal(CInt(modSignals.enuSigSign.enuLong), tStats.sig)
        Assert.Equal(CInt(modSignals.enuSigSign.enuLong), CInt(tStats.SigType))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The scoring block's Hurst exponent target (modAIUtils.HurstExponent, as CBlockScoring's
    ''' training calls it) over the 11 closes after bar 0, rising in a straight line: the
    ''' normalised curve runs from (0,0) to (1,1), length Sqrt(2), so the exponent is
    ''' 1 - Log(Sqrt(2)) / Log(2 * 10), about 0.884.
    ''' </summary>
    <Fact>
    Public Sub HurstExponentOfAStraightRise()
        Dim aafBars(11)() As Single
        For i As Integer = 0 To 11
            aafBars(i) = New Single() {100 + i, 101 + i, 99 + i, 100 + i}
        Next
        Dim fExponent As Single = modAIUtils.HurstExponent(0, 0, New CMadeSymbol(aafBars), 11)
        Assert.Equal(1 - Math.Log(Math.Sqrt(2)) / Math.Log(20), fExponent, 4)
    End Sub

    ''' <summary>
    ''' A scoring block "Score" with one input on the made system MadeSys (Periods, a string
    ''' Reference Symbol, Length) whose parameter rows are missing: the block's check of its inputs
    ''' (modAIUtils.UpdateMeasurements, as CBlockScoring loads its settings) writes back a row for
    ''' each of the three parameters, as InitInputs reads them by position.
    ''' </summary>
    <Fact>
    Public Sub InputParametersAreWrittenBackOneRowEach()
        NewFolder()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        modSDK.InitializeSystems(msDir, New SortedList)
        modSDK.InitializeSystemsByDllPath(GetType(CMadeSystem).Assembly.Location, Nothing, False)
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Score.ots")
        modUtility.goDBEngine().CreateDatabase(sStrategy, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        Using oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Data Source=" & sStrategy)
            oConn.Open()
            oConn.ExecuteNonQuery("CREATE TABLE [Score_NNInputs] ([Number] INT NOT NULL, [Measurement] TEXT(255) NOT NULL)")
            oConn.ExecuteNonQuery("CREATE TABLE [Score_SystemParams] ([Number] INT NOT NULL, [Parameter] INT NOT NULL, [ParameterName] TEXT(255) NOT NULL, [Value] SINGLE NOT NULL)")
            oConn.ExecuteNonQuery("INSERT INTO [Score_NNInputs] VALUES (1, 'MadeSys')")
            Assert.True(modAIUtils.UpdateMeasurements(oConn, "Score", modAITypes.enuAIType.enuNeuralNetwork, False), ErrorLog())
            Dim dtParams As DataTable = oConn.GetDataTable("SELECT [Parameter] FROM [Score_SystemParams] WHERE [Number] = 1 ORDER BY [Parameter]", "Params")
            Assert.Equal("0 1 2", String.Join(" ", dtParams.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))
        End Using
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>The made symbol as the Orders block reads it: one symbol, not a pair.</summary>
    Private Class COrdersSymbol
        Inherits CMadeSymbol
        Public Sub New(ByVal aafOHLC()() As Single)
            MyBase.New(aafOHLC)
        End Sub
        Public Overrides Property IsPairTrader() As Boolean
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property
    End Class

End Class
