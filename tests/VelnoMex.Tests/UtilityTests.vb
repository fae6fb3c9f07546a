Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VelnoMex

Public Class PeriodTests

    <Fact>
    Public Sub TimeframesAreWrittenInEachForm()
        Dim oMinutes As New CPeriod(enuPeriodicity.enuPeriodMinutes, 5)
        Assert.Equal("5 MINUTES", oMinutes.Description)
        Assert.Equal("5 Minutes", oMinutes.DescriptionNiceCase)
        Assert.Equal("5 M", oMinutes.ShortDescription)
        Dim oDaily As New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
        Assert.Equal("DAILY", oDaily.Description)
        Assert.Equal("D", oDaily.XShortDescription)
    End Sub

    ''' <summary>A timeframe typed by the user is read as its periodicity and compression.</summary>
    <Theory>
    <InlineData("15 min", enuPeriodicity.enuPeriodMinutes, 15)>
    <InlineData("5 MINUTES", enuPeriodicity.enuPeriodMinutes, 5)>
    <InlineData("d", enuPeriodicity.enuPeriodDaily, 1)>
    <InlineData("Weekly", enuPeriodicity.enuPeriodWeekly, 1)>
    Public Sub TypedTimeframesAreParsed(ByVal sText As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim oPeriod As New CPeriod()
        oPeriod.SetPCFromFuzzyDescription(sText)
        Assert.Equal(nPeriodicity, oPeriod.Periodicity)
        Assert.Equal(nCompression, oPeriod.Compression)
    End Sub

    ''' <summary>
    ''' A chart type that is its own base, as the fuzzy setter makes it ("HA", "3L"), reads back
    ''' from its own description ("HEIKINASHI", "3LINE BREAK") as that type on itself.
    ''' </summary>
    <Theory>
    <InlineData("HA", enuPeriodicity.enuPeriodHeikinAshi)>
    <InlineData("3L", enuPeriodicity.enuPeriodThreeLineBreak)>
    Public Sub OwnBaseChartTypesReadTheirDescriptionBack(ByVal sText As String, ByVal nPeriodicity As enuPeriodicity)
        Dim oPeriod As New CPeriod()
        oPeriod.SetPCFromFuzzyDescription(sText)
        Dim oRead As New CPeriod()
        oRead.Description = oPeriod.Description
        Assert.Equal(nPeriodicity, oRead.Periodicity)
        Assert.Equal(nPeriodicity, oRead.BasePeriodicity)
    End Sub
End Class

Public Class IniTests

    ''' <summary>
    ''' Settings saved through CIni into the Ini table of a new settings database (created on first
    ''' use) are read back, with their types, by another CIni on the same file.
    ''' </summary>
    <Fact>
    Public Sub SettingsSurviveInTheIniTable()
        Dim sPath As String = Path.Combine(NewProgramFolder(), "VelmeVik.otd")
        Using oIni As New CIni(sPath)
            oIni.SaveData("Data Settings", "RTService_BatchDownload", True)
            oIni.SaveData("Data Settings", "Bars", 250)
            oIni.SaveData("Data Settings", "Feed", "OmniData")
        End Using

        Using oIni As New CIni(sPath, "Ini")
            Assert.True(oIni.LoadData("Data Settings", "RTService_BatchDownload", False))
            Assert.Equal(250, oIni.LoadData("Data Settings", "Bars", 0))
            Assert.Equal("OmniData", oIni.LoadData("data settings", "feed", ""))
            Assert.Equal(7, oIni.LoadData("Data Settings", "Missing", 7))
        End Using
    End Sub

    <Fact>
    Public Sub DeletedItemFallsBackToTheDefault()
        Dim sPath As String = Path.Combine(NewProgramFolder(), "VelmeVik.otd")
        Using oIni As New CIni(sPath)
            oIni.SaveData("Layout", "Width", 640)
            oIni.DeleteItem("Layout", "Width")
        End Using
        Using oIni As New CIni(sPath)
            Assert.Equal(100, oIni.LoadData("Layout", "Width", 100))
        End Using
    End Sub
End Class

Public Class OrderUtilsTests

    <Fact>
    Public Sub PricesRoundToWholeTicks()
        Assert.Equal(100.0, COrderUtils.RoundPrice(100.1, 0.25), 6)
        Assert.Equal(100.5, COrderUtils.RoundPrice(100.375, 0.25), 6)
        Assert.Equal(0.0, COrderUtils.RoundPrice(0, 0.25), 6)
    End Sub

    <Fact>
    Public Sub OrderTypesAreNamedForTheUser()
        Assert.Equal("Limit on Close", COrderUtils.OrderTypeToString(IOrder.enuOrderType.enuLimitClose))
        Assert.Equal("Market", COrderUtils.OrderTypeToString(IOrder.enuOrderType.enuMarket))
    End Sub

    ''' <summary>The utility's OSI builder writes the 21-character OSI symbol.</summary>
    <Fact>
    Public Sub OptionSymbolsAreBuiltInOSIFormat()
        NewProgramFolder()
        Assert.Equal("XYZ   230317C00047500", New CUtility().BuildOptionSymbolOSI(True, "XYZ", #3/17/2023#, 47.5F))
    End Sub

    <Fact>
    Public Sub PercentOffsetsCountAwayFromTheBasis()
        Assert.Equal(10.0, COrderUtils.CalculatePercentOffset(IOrder.enuOffsetDirection.enuAboveClose, 110, 100), 6)
        Assert.Equal(10.0, COrderUtils.CalculatePercentOffset(IOrder.enuOffsetDirection.enuBelowClose, 90, 100), 6)
    End Sub
End Class

Public Class DatabaseTests

    ''' <summary>A Jet database is queried through CADOConnection with a Jet OLE DB connection string.</summary>
    <Fact>
    Public Sub JetConnectionAnswersAQuery()
        Dim sPath As String = Path.Combine(NewProgramFolder(), "Query.otd")
        Using oIni As New CIni(sPath)
            oIni.SaveData("Web", "PingTimeout", 12)
        End Using

        Dim oConnection As New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath)
        oConnection.Open()
        Try
            Assert.True(oConnection.TableExists("Ini"))
            Dim oTable As DataTable = oConnection.GetDataTable("SELECT [Item], [DataLong] FROM [Ini] WHERE [Section] = 'Web'", "Ini")
            Assert.Equal(1, oTable.Rows.Count)
            Assert.Equal(12, CInt(oTable.Rows(0)("DataLong")))
        Finally
            oConnection.Close()
        End Try
    End Sub

    ''' <summary>A database upgrade script's create line without a primary key makes its table.</summary>
    <Fact>
    Public Sub UpgradeScriptCreatesATableWithoutAKey()
        Dim sPath As String = Path.Combine(NewProgramFolder(), "Upgrade.otd")
        Using oIni As New CIni(sPath)
            oIni.SaveData("Web", "PingTimeout", 12)
        End Using

        Dim oConnection As New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath)
        oConnection.Open()
        Try
            oConnection.UpdateDatabaseDef(New StringReader("Upgrade" & vbLf & "C|Notes||1|Note|T|50|"), "|"c)
            Assert.True(oConnection.TableExists("Notes"))
        Finally
            oConnection.Close()
        End Try
    End Sub

    ''' <summary>CUtility creates a profile's results database with its tables when it is missing.</summary>
    <Fact>
    Public Sub ResultsDatabaseIsCreatedForAProfile()
        Dim sDir As String = NewProgramFolder()
        Dim oUtility As New CUtility()
        oUtility.InitializeResults("Stocks")

        Assert.True(File.Exists(Path.Combine(sDir, "Results", "Stocks.otr")))
        Dim oDB As DAO.Database = modUtility.goDBResults()
        Assert.NotNull(oDB)
        Assert.True(modDBUtils.DAOTableExists(oDB, "ConditionInfo"))
        oUtility.SetDBResults(Nothing)
    End Sub
End Class
