' Tests saving, reading back and deleting per-symbol strategy results in a fresh results database.
' OpenResults points the app path and error log at a new temp folder, has CUtility set up the
' Stocks results there, and returns that database and the file path. Save writes a "Systems" item
' set and a "Vote" float for one symbol on the fixed date. Vote reads the float back through its
' own CResultsMgr. The tests check overwriting, deleting one symbol, dropping the whole strategy's
' table, shortening an array and deleting one date's item.
Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110

''' <summary>
''' A strategy's results as the voting engine keeps them: a profile's results database opened by
''' CUtility, a CResultsMgr made on it for the strategy, one result per symbol (on the Jet stand-in).
''' </summary>
Public Class ResultsTests

    ''' <summary>
    ''' Every manager and result here uses this strategy, and DeleteAllResults is expected to drop
    ''' the table "Results_" &amp; STRATEGY.
    ''' </summary>
    Private Const STRATEGY As String = "Trend Follower"
    ''' <summary>
    ''' All values are keyed on this date, so a read at mdDate finds what Save wrote;
    ''' mdDate.AddDays(1) serves as a second, separate key.
    ''' </summary>
    Private Shared ReadOnly mdDate As Date = #3/14/2025#

    ''' <summary>
    ''' Each call makes its own GUID-named folder, so no test sees another's results; the app path
    ''' and log are set there before the results are initialised.
    ''' </summary>
    Private Shared Function OpenResults(ByRef sResultsPath As String) As DAO.Database
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "datastore-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        modAppUtils.AppPath = sDir
        modOTError.InitError(sDir, "DataStore.log")
        Dim oUtility As New CUtility()
        oUtility.InitializeResults("Stocks")
        sResultsPath = Path.Combine(sDir, "Results", "Stocks.otr")
        Return modUtility.goDBResults()
    End Function

    Private Shared Sub Save(ByVal oMgr As CResultsMgr, ByVal sSymbol As String, ByVal fVote As Single)
        Dim oResult As CVotingResultBase = oMgr.GetResult(STRATEGY, sSymbol, "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        ' Two items are saved, the second with two values. For fVote -0.5 this gives Net Profit
        ' {-50} and Trades {-0.5, -1}, as the MSFT checks expect.
        Dim atResults(1) As TypeResult
        atResults(0).sItem = "Net Profit" : atResults(0).afValues = {fVote * 100}
        atResults(1).sItem = "Trades" : atResults(1).afValues = {fVote, 2 * fVote}
        oResult.SaveResults(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Systems", 2, atResults)
        oResult.SaveFloat(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Vote", fVote)
        oResult.Dispose()
    End Sub

    ''' <summary>The vote of a symbol, read by a new manager (nothing cached); NaN when there is none.</summary>
    Private Shared Function Vote(ByVal oDB As DAO.Database, ByVal sResultsPath As String, ByVal sSymbol As String) As Single
        Dim oMgr As New CResultsMgr(sResultsPath, STRATEGY, oDB)
        Dim oResult As CVotingResultBase = oMgr.GetResult(STRATEGY, sSymbol, "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        ' NaN is taken as "no vote stored", so callers rely on LoadFloat leaving the value alone
        ' when it finds nothing.
        Dim fVote As Single = Single.NaN
        oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Vote", fVote)
        oResult.Dispose()
        oMgr.Dispose()
        Return fVote
    End Function

    <Fact>
    Public Sub ResultsAreSavedPerSymbolAndDeleted()
        Dim sResultsPath As String = Nothing
        Dim oDB As DAO.Database = OpenResults(sResultsPath)
        Dim oMgr As New CResultsMgr(sResultsPath, STRATEGY, oDB)
        Save(oMgr, "IBM", 1.5F)
        Save(oMgr, "MSFT", -0.5F)
        ' A second save for IBM replaces the first, so the read-back gives 2.5, not 1.5.
        Save(oMgr, "IBM", 2.5F)

        ' Read back from the database by another manager of the same strategy.
        Assert.Equal(2.5F, Vote(oDB, sResultsPath, "IBM"))
        Assert.Equal(-0.5F, Vote(oDB, sResultsPath, "MSFT"))
        Dim oReader As New CResultsMgr(sResultsPath, STRATEGY, oDB)
        Dim atResults() As TypeResult = Nothing
        Dim oResult As CVotingResultBase = oReader.GetResult(STRATEGY, "MSFT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.Equal(2, oResult.LoadResults(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Systems", atResults))
        Assert.Equal("Net Profit", atResults(0).sItem)
        Assert.Equal({-50.0F}, atResults(0).afValues)
        Assert.Equal({-0.5F, -1.0F}, atResults(1).afValues)
        oResult.Dispose()

        ' Only IBM's rows go; MSFT's vote must still read -0.5.
        oMgr.DeleteSymbolResults("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.True(Single.IsNaN(Vote(oDB, sResultsPath, "IBM")))
        Assert.Equal(-0.5F, Vote(oDB, sResultsPath, "MSFT"))

        ' The writing manager is disposed before the whole strategy is dropped, and TableDefs is
        ' refreshed so oDB's table list reflects the drop.
        oMgr.Dispose()
        CResultsMgr.DeleteAllResults(sResultsPath, STRATEGY)
        oDB.TableDefs.Refresh()
        Assert.False(modDBUtils.DAOTableExists(oDB, "Results_" & STRATEGY))
        Assert.True(Single.IsNaN(Vote(oDB, sResultsPath, "MSFT")))
    End Sub

    ''' <summary>
    ''' A float array saved again shorter is read back, by a new manager, at its new length; deleting
    ''' an item at one date leaves the item at another date.
    ''' </summary>
    <Fact>
    Public Sub AShorterArrayAndADeletedDateLeaveNoOtherValues()
        Dim sResultsPath As String = Nothing
        Dim oDB As DAO.Database = OpenResults(sResultsPath)
        Dim oMgr As New CResultsMgr(sResultsPath, STRATEGY, oDB)
        Dim oResult As CVotingResultBase = oMgr.GetResult(STRATEGY, "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        oResult.SaveFloatArray(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Equity", New Single() {1, 2, 3})
        ' The two-element save replaces the three-element one: the reader gets length 2 and {4,
        ' 5}, with no 3 left over.
        oResult.SaveFloatArray(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Equity", New Single() {4, 5})
        oResult.SaveFloat(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Vote", 1.5F)
        oResult.SaveFloat(enuPeriodicity.enuPeriodDaily, 1, mdDate.AddDays(1), "Vote", 3.5F)
        ' Only the vote at mdDate is deleted; the vote saved a day later must still read 3.5.
        oResult.DeleteItem(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Vote")
        oResult.Dispose()

        Dim oReader As New CResultsMgr(sResultsPath, STRATEGY, oDB)
        oResult = oReader.GetResult(STRATEGY, "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Dim afValues() As Single = Nothing
        Assert.Equal(2, oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, mdDate, "Equity", afValues))
        Assert.Equal({4.0F, 5.0F}, afValues)
        Dim fVote As Single = Single.NaN
        oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, mdDate.AddDays(1), "Vote", fVote)
        Assert.Equal(3.5F, fVote)
        oResult.Dispose()
    End Sub

End Class
