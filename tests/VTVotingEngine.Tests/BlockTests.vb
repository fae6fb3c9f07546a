Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

Public Class BlockTests

    ''' <summary>A voted line of its own on MADE: a long on each of the given bars.</summary>
    Private Shared Function LongsOn(ByVal sName As String, ByVal ParamArray anBars() As Integer) As CVotingSignals
        Dim oSignals As New CVotingSignals(sName, True, False, False, 0)
        Dim anSig(9) As Integer
        For Each nBar As Integer In anBars
            anSig(nBar) = enuSignals.enuSignalsLong
        Next
        oSignals.SetVoteLineRange(enuPeriodicity.enuPeriodDaily, 1, 0, 10, anSig, Nothing, Nothing)
        Return oSignals
    End Function

    ''' <summary>
    ''' The confirmation block "Confirm" with the percentage method at its default 60 percent, as
    ''' the editor saves it, confirms the long on bar 5 of the main line with five confirming
    ''' lines: three are long on bar 5, two have no signal. Three of five is 60 percent, which
    ''' reaches the threshold (the block's own example), so the long on bar 5 stays.
    ''' </summary>
    <Fact>
    Public Sub ConfirmationKeepsASignalAtExactlyThePercentage()
        NewFolder()
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Confirm.ots")
        Dim oIni As New CIni(sStrategy, "Confirm")
        oIni.SaveData("General", "ConfirmMethod", CInt(CBlockConfirmation.enuConfirmationMethod.enuPercentage))
        oIni.Dispose()
        Dim oConfirm As New CBlockConfirmation
        oConfirm.UniqueID = "Confirm"
        oConfirm.LoadSettings(sStrategy, "", "", "")

        Dim oDP As CMadeSymbol = StrategyTests.MadeStock()
        Dim oSignals As CVotingSignalsBase = New CVotingSignals("Confirm", True, False, False, 6)
        oSignals.ChildSignals(0) = LongsOn("Main", 5)
        For n As Integer = 1 To 5
            oSignals.ChildSignals(n) = If(n <= 3, LongsOn("Line" & n, 5), LongsOn("Line" & n))
        Next
        Dim tSettings As New TypeAnalyzeSettings
        tSettings.dBTEndDate = oDP.Date(oDP.NumRec - 1)
        oConfirm.Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, oDP.NumRec, False, tSettings, Nothing, Nothing, oSignals, Nothing, Nothing)

        Assert.Equal("enuSignalsLong@5", StrategyTests.Voted(oSignals))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The ARM2R2 filter block on a made daily series of 40,000 bars (longer than 32767, as
    ''' intraday data often is), voted long on its last bar: the analysis of the whole series runs
    ''' on to the block's own checks (here its licence, which nobody holds) and logs no error.
    ''' </summary>
    <Fact>
    Public Sub ARM2R2AnalyzesASeriesOfMoreThan32767Bars()
        NewFolder()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        Dim aafBars(39999)() As Single
        For i As Integer = 0 To 39999
            aafBars(i) = New Single() {100, 101, 99, 100}
        Next
        Dim oDP As New CMadeSymbol(aafBars)
        Dim oSignals As CVotingSignalsBase = New CVotingSignals("ARM2R2", True, False, False, 0)
        oSignals.SetVoteLine(enuPeriodicity.enuPeriodDaily, 1, oDP.NumRec, 1, {enuSignals.enuSignalsLong}, {oDP.NumRec - 1})
        Dim tSettings As New TypeAnalyzeSettings
        tSettings.dBTEndDate = oDP.Date(oDP.NumRec - 1)
        Call New CBlockARM2R2().Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, oDP.NumRec, False, tSettings, Nothing, Nothing, oSignals, Nothing, Nothing)

        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The Orders block "Orders" with the market-range entry, as the editor saves it: a left click
    ''' on its vote in the chart opens its assistant, which lists the entry parameters (Bars and
    ''' Time Limit, here at their defaults) and then its stops' parameters.
    ''' </summary>
    <Fact>
    Public Sub OrdersAssistantShowsTheEntryParameters()
        Call FormsTests.MadeProfile()
        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Orders.ots")
        Dim oIni As New CIni(sStrategy, "Orders")
        oIni.SaveData("Execution", "EntryExecution", 3)   ' market range
        oIni.Dispose()
        Dim oStops As New CBlockStops
        oStops.UniqueID = "Orders"
        oStops.LoadSettings(sStrategy, "", "", "")
        oStops.SaveSettings(sStrategy, False)
        Dim oResult As CVotingResultBase = New VTDataStoreAPI110.CResultsMgr(msDir & "\Results\Made.otr", "Orders", modUtility.goDBResults).GetResult("Orders", "MADE", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)

        Dim sShown As String = Nothing
        ' The assistant, built in code, bears no name.
        WhenShown("", Sub(oForm)
                          For Each oPanel As Control In oForm.Controls
                              For Each oText As TextBox In oPanel.Controls.OfType(Of TextBox)()
                                  sShown = oText.Text
                              Next
                          Next
                          oForm.Close()
                      End Sub)
        Dim oDP As CMadeSymbol = StrategyTests.MadeStock()
        Dim tSettings As New TypeAnalyzeSettings
        tSettings.dBTEndDate = oDP.Date(oDP.NumRec - 1)
        oStops.ClickVote(1, 0, "Orders", "Orders", oDP, oResult, Nothing, tSettings, Nothing, enuPeriodicity.enuPeriodDaily, 1, 5, sStrategy)

        Assert.Null(moShownError)
        Assert.Contains("Parameters (entry):", sShown)
        ' The entry's Time Limit, then the stops' parameters, though re-entry is off.
        Assert.Matches("Time Limit +0\s+Parameters \(", sShown)
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

End Class
