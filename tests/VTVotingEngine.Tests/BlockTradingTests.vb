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

    ''' <summary>
    ''' A long signal with stops placed on bar 3 of a chart of MADE takes the settings of one placed
    ''' on bar 6 (as a saved signal's settings are set on it): it stands on bar 6 from then on.
    ''' </summary>
    <Fact>
    Public Sub SignalWithStopsMovesToTheSettingsSetOnIt()
        NewFolder()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        modSDK.InitializeStops(msDir, New SortedList)
        Dim oDP As New CChartSymbol()
        Dim oPlaced = Function(nBar As Integer) As CSignalWithStops
                          Dim oNew As New CSignalWithStops
                          oNew.Initialize(MadeObject(Of IOTPicture).Make(), Nothing, oDP)
                          oNew.SetProperties(CSignalWithStops.enuSignalProp.enuSignal, enuSignals.enuSignalsLong)
                          oNew.SetProperties(CSignalWithStops.enuSignalProp.enuDate1, oDP.Date(nBar))
                          oNew.SetProperties(CSignalWithStops.enuSignalProp.enuPrice1, oDP.Low(nBar))
                          oNew.SetProperties(CSignalWithStops.enuSignalProp.enuWidth, 1)
                          oNew.SetProperties(CSignalWithStops.enuSignalProp.enuReal, True)
                          oNew.Initialize(MadeObject(Of IOTPicture).Make(), Nothing, oDP)
                          Return oNew
                      End Function

        Dim oSignal As CSignalWithStops = oPlaced(3)
        oSignal.SetSettings(oPlaced(6).GetSettings())
        oSignal.GetSettings()
        Assert.Equal(oDP.Date(6), CDate(oSignal.GetProperties(CSignalWithStops.enuSignalProp.enuDate1)))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>Ten daily bars of MADE, its dates converted as a chart converts them: its TBOs are its bar numbers.</summary>
    Private Class CChartSymbol
        Inherits CMadeSymbol
        Public Sub New()
            MyBase.New(Enumerable.Range(0, 10).Select(Function(i) New Single() {100 + i, 101 + i, 99 + i, 100 + i}).ToArray())
        End Sub
        Public Overrides Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
            Return TBO(FindRecordByDate(dDate))
        End Function
        Public Overrides Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
            Return [Date](FindRecordByTBO(lTBO))
        End Function
        Public Overrides Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
            Return Array.IndexOf(ArrTBO, lTBO)
        End Function
    End Class

End Class
