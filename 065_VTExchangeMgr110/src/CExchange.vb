Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' One exchange of the exchange database, as the exchange editor changes it: its ExchangeInfo row
''' and its sessions (its Exchanges rows). Nothing is stored before WriteData. The sessions are held
''' in the exchange's standard time, as times of the week of TP_RootDate (Sunday), and stored in
''' the database's zone (the system zone), as the trade periods read them.
''' </summary>
Friend Class CExchange

    Private moDB As CADOConnection
    Private mbNew As Boolean
    Private mnIndex As Integer

    Public Country As String
    Public Name As String
    Public Description As String
    Public ExchangeType As String
    Public ItemsTraded As String
    Public SymbolSuffix As String
    Public TickSize As Double
    Public PriceModifier As Double
    Public TimeZoneId As enuNSTimeZone
    Public DailyBarsInWeekend As enuDailyBarsInWeekend

    Private masSessionName As New List(Of String)
    Private madSessionStart As New List(Of Date)
    Private madSessionEnd As New List(Of Date)

    Public Sub Initialize(ByVal oDB As CADOConnection)
        moDB = oDB
    End Sub

    ''' <summary>
    ''' Starts a new exchange, with no sessions, in the Eastern time zone (Country and Name stay).
    ''' </summary>
    Public Sub AddExchange()
        mbNew = True
        Description = String.Empty
        ExchangeType = String.Empty
        ItemsTraded = String.Empty
        SymbolSuffix = String.Empty
        TickSize = 0.01
        PriceModifier = 1
        TimeZoneId = enuNSTimeZone.enuTZEastern
        DailyBarsInWeekend = enuDailyBarsInWeekend.enuNoDailyBarsInWeekend
        masSessionName.Clear()
        madSessionStart.Clear()
        madSessionEnd.Clear()
    End Sub

    ''' <summary>
    ''' Loads the stored exchange that Country and Name give.
    ''' </summary>
    Public Sub SetNewExchange()
        Dim rs As OleDb.OleDbDataReader

        AddExchange()
        rs = Command("SELECT * FROM ExchangeInfo WHERE Country = ? AND Name = ?").ExecuteReader()
        If rs.Read Then
            mbNew = False
            mnIndex = modDBUtils.Int16ScreenForNull(rs, "IndexOfTradeSession", 0)
            Description = modDBUtils.StringScreenForNull(rs, "Description", "")
            ExchangeType = modDBUtils.StringScreenForNull(rs, "Type", "")
            ItemsTraded = modDBUtils.StringScreenForNull(rs, "ItemsTraded", "")
            SymbolSuffix = modDBUtils.StringScreenForNull(rs, "SymbolSuffix", "")
            TickSize = modDBUtils.DoubleScreenForNull(rs, "TickSize", 0)
            PriceModifier = modDBUtils.DoubleScreenForNull(rs, "PriceModifier", 1)
            TimeZoneId = modDBUtils.Int16ScreenForNull(rs, "TimeZoneId", CShort(enuNSTimeZone.enuTZEastern))
            DailyBarsInWeekend = modDBUtils.Int16ScreenForNull(rs, "DailyBarsInWeekend", CShort(enuDailyBarsInWeekend.enuNoDailyBarsInWeekend))
        End If
        rs.Close()

        rs = Command("SELECT * FROM Exchanges WHERE Country = ? AND Name = ? ORDER BY [Start Time] ASC").ExecuteReader()
        Do While rs.Read
            masSessionName.Add(modDBUtils.StringScreenForNull(rs, "Session Name", ""))
            madSessionStart.Add(InRootWeek(goTZManager.ConvertDate(rs.GetDateTime(rs.GetOrdinal("Start Time")), enuNSTimeZone.enuTZSystem, TimeZoneId, False)))
            madSessionEnd.Add(InRootWeek(goTZManager.ConvertDate(rs.GetDateTime(rs.GetOrdinal("End Time")), enuNSTimeZone.enuTZSystem, TimeZoneId, False)))
        Loop
        rs.Close()
    End Sub

    ''' <summary>
    ''' Drops the changes not yet written: the stored exchange again, or an empty new one.
    ''' </summary>
    Public Sub PurgeChanges()
        If mbNew Then AddExchange() Else SetNewExchange()
    End Sub

    ''' <summary>
    ''' Stores the exchange and replaces its sessions. A new exchange takes the next
    ''' IndexOfTradeSession, which its session rows carry too.
    ''' </summary>
    Public Sub WriteData()
        Dim oCmd As OleDb.OleDbCommand, i As Integer

        If mbNew Then
            mnIndex = modDBUtils.ScreenForNull(moDB.ExecuteScalar("SELECT Max(IndexOfTradeSession) FROM ExchangeInfo"), 0) + 1
            oCmd = Command("INSERT INTO ExchangeInfo (Description, Type, ItemsTraded, SymbolSuffix, TickSize, PriceModifier, TimeZoneId, DailyBarsInWeekend, NumberOfSessions, IndexOfTradeSession, Country, Name) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", False)
        Else
            oCmd = Command("UPDATE ExchangeInfo SET Description = ?, Type = ?, ItemsTraded = ?, SymbolSuffix = ?, TickSize = ?, PriceModifier = ?, TimeZoneId = ?, DailyBarsInWeekend = ?, NumberOfSessions = ?, IndexOfTradeSession = ? WHERE Country = ? AND Name = ?", False)
        End If
        For Each oValue As Object In New Object() {Description, ExchangeType, ItemsTraded, SymbolSuffix, TickSize, PriceModifier, CShort(TimeZoneId), CShort(DailyBarsInWeekend), CShort(SessionCount), CShort(mnIndex), Country, Name}
            oCmd.Parameters.AddWithValue("?", oValue)
        Next
        oCmd.ExecuteNonQuery()
        mbNew = False

        Command("DELETE FROM Exchanges WHERE Country = ? AND Name = ?").ExecuteNonQuery()
        For i = 0 To SessionCount - 1
            oCmd = Command("INSERT INTO Exchanges (Country, Name, IndexOfTradeSession, [Session Name], [Start Time], [End Time]) VALUES (?, ?, ?, ?, ?, ?)")
            oCmd.Parameters.AddWithValue("?", CShort(mnIndex))
            oCmd.Parameters.AddWithValue("?", masSessionName(i))
            oCmd.Parameters.AddWithValue("?", goTZManager.ConvertDate(madSessionStart(i), TimeZoneId, enuNSTimeZone.enuTZSystem, False))
            oCmd.Parameters.AddWithValue("?", goTZManager.ConvertDate(madSessionEnd(i), TimeZoneId, enuNSTimeZone.enuTZSystem, False))
            oCmd.ExecuteNonQuery()
        Next i
    End Sub

    ''' <summary>
    ''' A modifier must be above 0 and at most 1,000,000, the range CTradePeriod keeps.
    ''' </summary>
    Public Function IsValidPriceModifier(ByVal fValue As Double) As Boolean
        Return fValue > 0 And fValue <= 1000000
    End Function

    Public ReadOnly Property SessionCount() As Integer
        Get
            SessionCount = madSessionStart.Count
        End Get
    End Property

    ''' <summary>
    ''' Days of the week run 1 (Sunday) to 7 (Saturday).
    ''' </summary>
    Public Sub AddSession(ByVal nStartWDay As Integer, ByVal nStartHour As Integer, ByVal nStartMinute As Integer, ByVal nEndWDay As Integer, ByVal nEndHour As Integer, ByVal nEndMinute As Integer)
        masSessionName.Add(String.Empty)
        madSessionStart.Add(TP_RootDate.AddDays(nStartWDay - 1).AddHours(nStartHour).AddMinutes(nStartMinute))
        madSessionEnd.Add(TP_RootDate.AddDays(nEndWDay - 1).AddHours(nEndHour).AddMinutes(nEndMinute))
    End Sub

    Public Sub DeleteSession(ByVal nSession As Integer)
        masSessionName.RemoveAt(nSession)
        madSessionStart.RemoveAt(nSession)
        madSessionEnd.RemoveAt(nSession)
    End Sub

    Public Function GetSessionName(ByVal nSession As Integer) As String
        Return masSessionName(nSession)
    End Function

    Public Sub SetSessionName(ByVal nSession As Integer, ByVal sName As String)
        masSessionName(nSession) = sName
    End Sub

    Public Function GetSessionStartWDay(ByVal nSession As Integer) As Integer
        Return Weekday(madSessionStart(nSession), FirstDayOfWeek.Sunday)
    End Function

    Public Function GetSessionStartTime(ByVal nSession As Integer) As Date
        Return TimeValueEx(madSessionStart(nSession))
    End Function

    Public Function GetSessionEndWDay(ByVal nSession As Integer) As Integer
        Return Weekday(madSessionEnd(nSession), FirstDayOfWeek.Sunday)
    End Function

    Public Function GetSessionEndTime(ByVal nSession As Integer) As Date
        Return TimeValueEx(madSessionEnd(nSession))
    End Function

    Public Sub SetSessionStartWDay(ByVal nSession As Integer, ByVal nWDay As Integer)
        madSessionStart(nSession) = TP_RootDate.AddDays(nWDay - 1).Add(madSessionStart(nSession).TimeOfDay)
    End Sub

    Public Sub SetSessionStartTime(ByVal nSession As Integer, ByVal dTime As Date)
        madSessionStart(nSession) = madSessionStart(nSession).Date.Add(dTime.TimeOfDay)
    End Sub

    Public Sub SetSessionEndWDay(ByVal nSession As Integer, ByVal nWDay As Integer)
        madSessionEnd(nSession) = TP_RootDate.AddDays(nWDay - 1).Add(madSessionEnd(nSession).TimeOfDay)
    End Sub

    Public Sub SetSessionEndTime(ByVal nSession As Integer, ByVal dTime As Date)
        madSessionEnd(nSession) = madSessionEnd(nSession).Date.Add(dTime.TimeOfDay)
    End Sub

    ''' <summary>
    ''' The same weekday and time in the week of TP_RootDate.
    ''' </summary>
    Private Function InRootWeek(ByVal dDate As Date) As Date
        Dim dTime As Date
        GetDateZero(dDate, dTime)
        Return TP_RootDate.AddTicks(dTime.Ticks)
    End Function

    ''' <summary>
    ''' A command on the exchange database; with bKey its parameters start with Country and Name.
    ''' </summary>
    Private Function Command(ByVal sSQL As String, Optional ByVal bKey As Boolean = True) As OleDb.OleDbCommand
        Command = New OleDb.OleDbCommand(sSQL, moDB.Connection)
        If bKey Then
            Command.Parameters.AddWithValue("?", Country)
            Command.Parameters.AddWithValue("?", Name)
        End If
    End Function
End Class
