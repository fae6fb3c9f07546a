Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

Public Class BlockTradingTests

    ''' <summary>
    ''' The ranking block "Rank" (rated by name, no filter) over four child blocks: a voting block
    ''' V1, a systems block with the tracks A and B, and two blocks N1 and N2 with neither vote nor
    ''' tracks. The ranking keeps every child: the systems block stays in its slot, the others are
    ''' written back in rank order (V1 passes, N1 and N2 fail), and nothing is logged.
    ''' </summary>
    <Fact>
    Public Sub RankingKeepsEveryChildBlock()
        NewFolder()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Rank.ots")
        Dim oIni As New CIni(sStrategy, "Rank")
        oIni.SaveData("General", "RateSystemsBy", 5)     ' by name
        oIni.SaveData("General", "FilterSystemsBy", 0)
        oIni.Dispose()
        Dim oRank As New CBlockSystemRanking
        oRank.UniqueID = "Rank"
        oRank.LoadSettings(sStrategy, "", "", "")

        Dim oV1 As New CVotingSignals("V1", True, False, False, 0)
        Dim oSystems As CVotingSignals = StrategyTests.SystemsSignals()
        Dim oN1 As New CVotingSignals("N1", False, False, False, 0)
        Dim oN2 As New CVotingSignals("N2", False, False, False, 0)
        Dim oSignals As CVotingSignalsBase = New CVotingSignals("Rank", True, True, False, 4)
        oSignals.ChildSignals(0) = oV1
        oSignals.ChildSignals(1) = oSystems
        oSignals.ChildSignals(2) = oN1
        oSignals.ChildSignals(3) = oN2

        Dim tSettings As New TypeAnalyzeSettings
        tSettings.nPass = enuNeuralNetworkPass.enuAnalyze
        oRank.Analyze(Nothing, enuPeriodicity.enuPeriodDaily, 1, 0, 10, False, tSettings, Nothing, Nothing, oSignals, Nothing, Nothing)

        Assert.Same(oV1, oSignals.ChildSignals(0))
        Assert.Same(oSystems, oSignals.ChildSignals(1))
        Assert.Equal({"N1", "N2"}, {oSignals.ChildSignals(2).UniqueID, oSignals.ChildSignals(3).UniqueID}.OrderBy(Function(s) s))
        Assert.True(oSignals.ChildSignals(0).VotedPassed)
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

End Class
