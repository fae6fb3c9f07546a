Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110

''' <summary>The exchange database: its upgrades from older layouts and the repairs made at start.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' A 2007 database goes through every upgrade step: the bullion exchanges (index 143 to 169)
    ''' and the US exchanges the later steps drop go, with their sessions and the US holidays, and
    ''' every exchange gets a price modifier of 1.
    ''' </summary>
    <Fact>
    Public Sub OldDatabasesAreUpgraded()
        Dim oMgr As New CTradePeriodMgr
        Dim sOld As String = Path.Combine(NewFolder(), "Database", "Old.otd")
        Dim oDB As DAO.Database = New DAO.DBEngine().CreateDatabase(sOld, "")
        For Each sSQL As String In {
                "CREATE TABLE ExchangeInfo (IndexOfTradeSession SHORT, Country TEXT(2), Name TEXT(50), TimeZoneId SHORT, [Time Zone] SHORT, FenveLio BIT)",
                "CREATE TABLE Exchanges (Country TEXT(2), Name TEXT(50), IndexOfTradeSession SHORT, [Start Time] DATETIME, [End Time] DATETIME)",
                "CREATE TABLE Holidays (Country TEXT(2), Exchange TEXT(50), [Start Time] DATETIME, [End Time] DATETIME, FenveLio BIT)",
                "CREATE TABLE Version (Number TEXT(50), Content LONG)",
                "INSERT INTO Version VALUES ('OT2007 PR4D', 1)",
                "INSERT INTO ExchangeInfo VALUES (1, 'US', 'NASDAQ', 12, -5, False)",
                "INSERT INTO ExchangeInfo VALUES (10, 'US', 'CBOT', 9, -6, False)",
                "INSERT INTO ExchangeInfo VALUES (150, 'US', 'GOLD', 12, -5, False)",
                "INSERT INTO ExchangeInfo VALUES (200, 'DE', 'XETRA', 30, 1, False)"}
            oDB.Execute(sSQL)
        Next
        For Each sExchange As String In {"US', 'NASDAQ', 1", "US', 'CBOT', 10", "US', 'GOLD', 150", "DE', 'XETRA', 200"}
            oDB.Execute("INSERT INTO Exchanges VALUES ('" & sExchange & ", #1/5/1998 14:30#, #1/5/1998 21:00#)")
        Next
        oDB.Execute("INSERT INTO Holidays VALUES ('US', '*', #7/4/2024 05:00#, #7/5/2024 04:59#, False)")
        oDB.Execute("INSERT INTO Holidays VALUES ('US', 'GOLD', #7/5/2024 05:00#, #7/6/2024 04:59#, False)")
        oDB.Execute("INSERT INTO Holidays VALUES ('DE', 'XETRA', #12/24/2024 00:00#, #12/24/2024 23:59#, False)")
        oDB.Close()

        Assert.True(oMgr.CheckDatabaseVersion(sOld, ShippedDatabase()))

        oDB = New DAO.DBEngine().OpenDatabase(sOld)
        Assert.Equal("OT2008 PR3E", modDBUtils.GetVersionNumber(oDB))
        Assert.Equal({"NASDAQ|1", "XETRA|1"}, Rows(oDB, "SELECT Name, PriceModifier FROM ExchangeInfo ORDER BY Name"))
        Assert.Equal({"NASDAQ", "XETRA"}, Rows(oDB, "SELECT Name FROM Exchanges ORDER BY Name"))
        Assert.Equal({"XETRA"}, Rows(oDB, "SELECT Exchange FROM Holidays"))
        oDB.Close()
    End Sub

    ''' <summary>
    ''' A database of the present layout is out of date only when the one installed with the
    ''' program holds newer content.
    ''' </summary>
    <Fact>
    Public Sub PresentDatabasesAreComparedByTheirContent()
        Dim oMgr As New CTradePeriodMgr
        Dim sUser As String = Path.Combine(NewFolder(), "Database", "ExchangeInfo.otd")
        Dim sInstall As String = Path.Combine(msDir, "Database", "ExchangeInfo_Install.otd")
        File.Copy(sUser, sInstall)
        Assert.False(oMgr.CheckDatabaseVersion(sUser, sInstall))
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(sInstall)
        oDB.Execute("UPDATE Version SET Content = 2")
        oDB.Close()
        Assert.True(oMgr.CheckDatabaseVersion(sUser, sInstall))
    End Sub

    ''' <summary>
    ''' At start, sessions and holidays of an exchange the database doesn't hold are deleted (the
    ''' user is told of the sessions), and an exchange without a time zone id gets the one of its
    ''' old hour offset (-6: Central).
    ''' </summary>
    <Fact>
    Public Sub StartRepairsTheDatabase()
        Dim sDB As String = Path.Combine(NewFolder(), "Database", "ExchangeInfo.otd")
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(sDB)
        oDB.Execute("INSERT INTO Exchanges (Country, Name, IndexOfTradeSession, [Start Time], [End Time]) VALUES ('US', 'GONE', 9, #1/5/1998 14:30#, #1/5/1998 21:00#)")
        oDB.Execute("INSERT INTO Holidays VALUES ('US', 'GONE', #7/5/2024 05:00#, #7/6/2024 04:59#, False)")
        oDB.Execute("UPDATE ExchangeInfo SET TimeZoneId = Null, [Time Zone] = -6 WHERE Name = 'AMEX'")
        oDB.Close()

        WhenShown("Exchange Manager", Sub(f) f.Close())
        OpenManager()
        Assert.Null(moStepError)

        oDB = New DAO.DBEngine().OpenDatabase(sDB)
        Assert.Empty(Rows(oDB, "SELECT Name FROM Exchanges WHERE Name = 'GONE'"))
        Assert.Empty(Rows(oDB, "SELECT Exchange FROM Holidays WHERE Exchange = 'GONE'"))
        Assert.Equal({"9"}, Rows(oDB, "SELECT TimeZoneId FROM ExchangeInfo WHERE Name = 'AMEX'"))
        oDB.Close()
    End Sub

    ''' <summary>
    ''' The start's repair gives only the exchanges without a time zone id one: a zone chosen for
    ''' another exchange of the same hour offset (NYSE: Indiana, -5) stays, and an exchange without
    ''' an offset gets the one of -5 (Eastern).
    ''' </summary>
    <Fact>
    Public Sub StartKeepsTheTimeZonesChosen()
        Dim sDB As String = Path.Combine(NewFolder(), "Database", "ExchangeInfo.otd")
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(sDB)
        oDB.Execute("UPDATE ExchangeInfo SET TimeZoneId = 14 WHERE Name = 'NYSE'")
        oDB.Execute("UPDATE ExchangeInfo SET TimeZoneId = Null WHERE Name = 'NASDAQ'")
        oDB.Execute("UPDATE ExchangeInfo SET TimeZoneId = Null, [Time Zone] = Null WHERE Name = 'AMEX'")
        oDB.Close()

        OpenManager()

        oDB = New DAO.DBEngine().OpenDatabase(sDB)
        Assert.Empty(Rows(oDB, "SELECT Name FROM ExchangeInfo WHERE TimeZoneId IS NULL"))
        Assert.Equal({"AMEX|12", "NASDAQ|12", "NYSE|14"}, Rows(oDB, "SELECT Name, TimeZoneId FROM ExchangeInfo ORDER BY Name"))
        oDB.Close()
    End Sub

    ''' <summary>
    ''' An exchange whose sessions overlap is left out (the user is told), so its symbols get the
    ''' default exchange's calendar; its session count is set to the rows it has.
    ''' </summary>
    <Fact>
    Public Sub ExchangesWithOverlappingSessionsAreLeftOut()
        Dim sDB As String = Path.Combine(NewFolder(), "Database", "ExchangeInfo.otd")
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(sDB)
        oDB.Execute("INSERT INTO Exchanges (Country, Name, IndexOfTradeSession, [Start Time], [End Time]) VALUES ('US', 'NYSE', 2, #1/5/1998 20:00#, #1/5/1998 22:00#)")
        oDB.Close()

        WhenShown("Exchange Manager", Sub(f) f.Close())
        Dim oMgr As CTradePeriodMgr = OpenManager()
        Assert.Null(moStepError)

        Assert.Equal("NASDAQ", oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1).Exchange)
        Assert.DoesNotContain("US|NYSE", oMgr.ExchangesCountriesList)
        oDB = New DAO.DBEngine().OpenDatabase(sDB)
        Assert.Equal({"6"}, Rows(oDB, "SELECT NumberOfSessions FROM ExchangeInfo WHERE Name = 'NYSE'"))
        oDB.Close()
    End Sub

    ''' <summary>The rows of a query, their fields joined by "|".</summary>
    Private Function Rows(ByVal oDB As DAO.Database, ByVal sSQL As String) As String()
        Dim oRS As DAO.Recordset = oDB.OpenRecordset(sSQL)
        Dim asRows As New List(Of String)
        Do While Not oRS.EOF
            Dim asFields As New List(Of String)
            For i As Integer = 0 To oRS.Fields.Count - 1
                asFields.Add(CStr(oRS.Fields(i).Value))
            Next
            asRows.Add(String.Join("|", asFields))
            oRS.MoveNext()
        Loop
        oRS.Close()
        Return asRows.ToArray()
    End Function
End Class
