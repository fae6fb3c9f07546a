Imports OmniDataServer
Imports QuariVex
Imports VelnoMex
Imports VTVBA110
Imports ZenveLor

''' <summary>
''' A technical scan rule as a scan list runs it: the rule's formula written in the list's script
''' folder, compiled by the script IDE, and evaluated by the technical scans on each symbol's
''' history in the scans' cache (built from the history downloaded from the stand-in).
''' </summary>
<Collection(COmniDataFolder.COLLECTION)>
Public Class ScanTests

    Private ReadOnly moFolder As COmniDataFolder

    Public Sub New(ByVal oFolder As COmniDataFolder)
        moFolder = oFolder
    End Sub

    ''' <summary>Whether the made history's last close is above the average of its last 10.</summary>
    Private Shared Function CloseAboveAverage(ByVal sSymbol As String) As Boolean
        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing
        Dim afClose() As Single = Nothing, afVolume() As Single = Nothing
        Assert.True(COmniDataServer.MadeHistory(sSymbol, Date.MinValue, Date.MaxValue, adDate, afOpen, afHigh, afLow, afClose, afVolume))
        Return afClose.Last() > afClose.Skip(afClose.Length - 10).Average()
    End Function

    <Fact>
    Public Sub TechnicalRuleIsEvaluatedOnTheDownloadedHistory()
        goGlobals.DownloadFLSymbolsOnly = True
        For Each sSymbol As String In {"ACME", "BOLT", "CRUX"}
            Assert.True(moFolder.BatchDownload.DownloadSymbol(sSymbol, "US", "NYSE", enuSymbolType.enuSymbolTypeStock))
        Next
        moFolder.InitializeOmniScans()
        ' The symbols database as an OmniData install leaves it: the symbols listed, and the last
        ' day the user's scans may run on (the made history's last day of 2023).
        Dim oSymbols As CClientDatabase = modDataGlobal.goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeStock)
        For Each sSymbol As String In {"ACME", "BOLT", "CRUX"}
            oSymbols.CheckAddSymbol(New TypeSymbol(sSymbol, "US", "NYSE", enuSymbolType.enuSymbolTypeStock), True, sSymbol & " Corp")
        Next
        modDataGlobal.goDBCD.LastOmniScanEntitledDate("US", enuSymbolType.enuSymbolTypeStock) = #12/29/2023#

        Assert.True(moFolder.GlobalCompiled, moFolder.GlobalErrors)
        Dim oScans As New CTechnicalScans(enuSymbolType.enuSymbolTypeStock)
        Assert.True(oScans.SaveFormulaToVBAPath("MadeScan", CTechnicalScans.enuScanFormulaType.enuTechnicalFormula, "MadeScan_1", "Close > Average(Close, 10)"))
        Dim sErrors As String = ""
        oScans.Compile("MadeScan", sErrors)
        Assert.Equal("", sErrors)

        Dim oFormula As New CVBATechnicalFormula("MadeScan_1")
        Try
            Assert.True(oFormula.Compiled)
            ' On the made history: ACME's and CRUX's last closes are above their 10-bar average,
            ' BOLT's below.
            Dim abExpected() As Boolean = {CloseAboveAverage("ACME"), CloseAboveAverage("BOLT"), CloseAboveAverage("CRUX")}
            Assert.Equal({True, False, True}, abExpected)
            Dim abEvaluated() As Boolean = New String() {"ACME", "BOLT", "CRUX"}.Select(Function(s) oScans.Evaluate(New TypeSymbol(s, "US", "NYSE", enuSymbolType.enuSymbolTypeStock), oFormula)).ToArray()
            Assert.Equal(abExpected, abEvaluated)

            ' The evaluations read the scans' cache (built at the first one): the last 250 bars of
            ' each symbol's history.
            Dim oDP As COTDPBase = Nothing
            Assert.True(oScans.LoadDPData(New TypeSymbol("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock), 250, False, oDP))
            Assert.Equal(250, oDP.NumRec)
            Assert.Equal(#12/29/2023#, oDP.Date(oDP.NumRec - 1).Date)
        Finally
            oFormula.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A fundamental field's range as the fundamentals update stores it and the range finder reads
    ''' it: 101 points, point n at n percent of the values, also for a count that is no multiple of 100.
    ''' </summary>
    <Fact>
    Public Sub FundamentalDataPointsSpanTheValues()
        moFolder.InitializeOmniScans()
        Dim oSymbols As CClientDatabase = modDataGlobal.goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeStock)
        Try
            For n As Integer = 1 To 199
                oSymbols.CheckAddSymbol(New TypeSymbol("PE" & n, "US", "NYSE", enuSymbolType.enuSymbolTypeStock), True, "PE" & n)
                Using oCommand As New OleDb.OleDbCommand("UPDATE Symbols SET PE = ? WHERE Symbol = ?", goSymbolListManager.DBSystemLists.Connection)
                    oCommand.Parameters.AddWithValue("PE", n)
                    oCommand.Parameters.AddWithValue("Symbol", "PE" & n)
                    oCommand.ExecuteNonQuery()
                End Using
            Next
            Dim oScans As New CFundamentalScans(enuSymbolType.enuSymbolTypeStock)
            Dim atFields() As TypeOmniField = Nothing
            oScans.GetFields(atFields)
            oScans.UpdateFieldDataPoints(atFields.First(Function(t) t.sAbbreviation = "PE"))
            oScans.RaiseFieldsUpdatedEvent()
            oScans.GetFields(atFields)
            Dim adPoints() As Double = atFields.First(Function(t) t.sAbbreviation = "PE").adPointValues
            Assert.Equal(101, adPoints.Length)
            Assert.Equal(100.0, goSymbolListManager.GetDataPointValue(adPoints, 50))
            Assert.Equal(199.0, adPoints(100))
        Finally
            ' The other tests' symbol lists hold only the made symbols.
            Using oCommand As New OleDb.OleDbCommand("DELETE FROM Symbols WHERE PE IS NOT NULL", goSymbolListManager.DBSystemLists.Connection)
                oCommand.ExecuteNonQuery()
            End Using
        End Try
    End Sub

End Class
