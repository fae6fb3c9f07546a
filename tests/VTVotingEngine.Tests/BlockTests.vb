Imports System.IO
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

End Class
