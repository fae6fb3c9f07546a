Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VTVotingEngine110

Public Class SelfTests

    ''' <summary>
    ''' The program's self-test of each strategy block the loader lists (CTesting.TestStrategyBlock,
    ''' which its full test runs for every block): created, loaded, saved, deleted twice and
    ''' serialized on a strategy made from the shipped template, leaving no table behind. Left
    ''' out: the trade-plan blocks (Fulcrum, TradePlans, TradeScope), which need the brokerage
    ''' engine's trade plan manager.
    ''' </summary>
    <Fact>
    Public Sub EachStrategyBlockPassesItsSelfTest()
        FormsTests.MadeProfile()
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies", "Template"))
        File.Copy(Shipped("out", "Strategies", "Template", "Default.ots"), Path.Combine(msDir, "Strategies", "Template", "Default.ots"))
        Dim asFailed As New List(Of String)
        For Each sProgID As String In modSDK.gcolAllStrategyBlocks.Values
            If sProgID.EndsWith("CStrategyMain") OrElse sProgID.EndsWith("CStrategyManager") OrElse sProgID.EndsWith("CBlockFulcrum") OrElse sProgID.EndsWith("CBlockTradePlans") OrElse sProgID.EndsWith("CBlockTradeScope") Then Continue For
            Dim nTests As Integer = 0, nFailed As Integer = 0
            Dim sResults As String = String.Empty
            Try
                Call New CTesting().TestStrategyBlock(sProgID, False, nTests, nFailed, Nothing, sResults)
            Catch ex As Exception
                sResults &= ex.Message
                nFailed += 1
            End Try
            If nFailed > 0 Then asFailed.Add(sProgID & ": " & sResults)
        Next
        Assert.True(asFailed.Count = 0, String.Join(", ", asFailed))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The self-test of the settings files the program's full test runs (CTesting.TestINI):
    ''' two readers of one file, saved and loaded values of each type, and the list functions.
    ''' </summary>
    <Fact>
    Public Sub SettingsFileSelfTestPasses()
        NewFolder()
        Call New CVotingEngineLib().InitError(msDir, "VotingEngine.log")
        Dim nTests, nFailed As Integer
        Call New CTesting().TestINI(True, nTests, nFailed)
        Assert.True(nTests > 0)
        Assert.Equal(0, nFailed)
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

End Class
