' Stores alerts in the Alerts table of a Jet database through one OleDbConnection, which the
' constructor opens and Dispose closes. Each query and command in the class runs on that shared
' connection, so it must stay open between construction and Dispose. All reads go through
' ReadAlertData, which turns the current reader row into a new CVTAlert; LoadAlerts fills a
' caller's list and LoadAlert returns a single row. Updates and deletes run hand-built SQL.
' AddAlert inserts through a DataAdapter, and its RowUpdated handler fetches the new AutoNumber
' with SELECT @@IDENTITY so the id can be copied back onto the alert.
Imports OleDb
Imports ZenveLor
Imports VelnoMex
Friend Class CAlertData
    Implements IDisposable

    ''' <summary>
    ''' Shared by every query below; it is set to Nothing in Dispose, but only UpdateAlert and
    ''' AddAlert check for Nothing before using it.
    ''' </summary>
    Private moConn As OleDbConnection

    Public Sub New(sDBPath As String)
        Dim sConnString As String
        ' Jet 4.0 OLE DB settings; Mode=Share Deny None leaves the file open to other connections,
        ' and the database path is appended last as Data Source.
        sConnString = "Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & _
                      "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                      "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;" & _
                      "Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & _
                      "Persist Security Info=False;Data Source=" & sDBPath
        moConn = New OleDbConnection(sConnString)
        ' Opening here means a bad path or locked file fails in the constructor rather than at the
        ' first query.
        moConn.Open()

    End Sub

    ''' <summary>
    ''' A second call finds moConn already Nothing and only repeats SuppressFinalize.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moConn IsNot Nothing Then
            moConn.Close()
            moConn.Dispose()
        End If
        moConn = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub CleanupAlerts()
        Dim sCommand As String
        Dim OleDbCommand As OleDbCommand

        ' The enum is converted to its integer value because it is concatenated into the SQL text;
        ' every row with that status is removed.
        sCommand = "Delete From Alerts Where [Status] = " & CInt(IAlertManager.enuAlertStatus.Alert_Expired)
        OleDbCommand = New OleDbCommand(sCommand, moConn)
        OleDbCommand.ExecuteNonQuery()
        OleDbCommand.Dispose()

    End Sub

    ''' <summary>
    ''' Because the list is passed ByRef, a Nothing argument is replaced by a new list and an
    ''' existing one is cleared, so the caller never keeps stale entries. It returns True after
    ''' reading rows, but an empty table exits early with the default False and an empty list.
    ''' </summary>
    Public Function LoadAlerts(ByRef colAlerts As System.Collections.ArrayList) As Boolean
        Dim sCommand As String
        Dim OleDbCommand As OleDbCommand
        Dim OleDbDataReader As OleDbDataReader
        Dim oAlert As ZenveLor.IAlert

        If colAlerts Is Nothing Then
            colAlerts = New System.Collections.ArrayList
        Else
            colAlerts.Clear()
        End If

        sCommand = "SELECT * FROM Alerts"
        OleDbCommand = New OleDbCommand(sCommand, moConn)
        OleDbDataReader = OleDbCommand.ExecuteReader(CommandBehavior.Default)

        If OleDbDataReader.HasRows = False Then
            OleDbDataReader.Close()
            Exit Function
        End If

        Try
            ' Each row becomes an alert through ReadAlertData; the Finally block closes the reader
            ' and disposes the command even if a conversion throws.
            Do While OleDbDataReader.Read
                oAlert = ReadAlertData(OleDbDataReader)
                colAlerts.Add(oAlert)
            Loop
        Finally
            OleDbDataReader.Close()
            OleDbCommand.Dispose()
        End Try
        Return True

    End Function

    Public Function LoadAlert(ByVal nAlertID As Integer) As ZenveLor.IAlert
        Dim sCommand As String
        Dim OleDbCommand As OleDbCommand
        Dim OleDbDataReader As OleDbDataReader
        Dim oAlert As ZenveLor.IAlert

        ' Returns Nothing when no row matches; otherwise only the first matching row is read and
        ' mapped.
        sCommand = "SELECT * FROM Alerts WHERE [AlertID] = " & nAlertID
        OleDbCommand = New OleDbCommand(sCommand, moConn)
        OleDbDataReader = OleDbCommand.ExecuteReader(CommandBehavior.Default)

        If OleDbDataReader.HasRows = False Then
            OleDbDataReader.Close()
            Return Nothing
        End If

        OleDbDataReader.Read()
        oAlert = ReadAlertData(OleDbDataReader)
        OleDbDataReader.Close()
        OleDbCommand.Dispose()
        Return oAlert

    End Function

    Public Function UpdateAlert(ByVal oAlert As ZenveLor.IAlert) As Boolean
        Dim OleDbCommand As OleDbCommand
        Dim sCommand As String

        If moConn Is Nothing Then Return False

        ' The four text columns use positional ? placeholders. Numbers, booleans and dates are
        ' written as literals through modDBUtils so they match the formats the SQL expects, and
        ' dates are wrapped in # as Jet date literals.
        sCommand = "Update [Alerts] Set [Symbol] = ?, " & _
                                        "  [Country] = ?, " & _
                                        "  [Exchange] = ?, " & _
                                        "  [SymbolType] = " & CInt(oAlert.SymbolType) & ", " & _
                                        "  [Limit] = " & modDBUtils.NumericToUS(oAlert.Limit) & ", " & _
                                        "  [Direction_Below] = " & CStr(oAlert.DirectionBelow) & ", " & _
                                        "  [RTField] = " & CInt(oAlert.RTField) & ", " & _
                                        "  [Status] = " & CInt(oAlert.Status) & ", " & _
                                        "  [GTC] = " & CStr(oAlert.GTC) & ", " & _
                                        "  [DateCreated] = #" & modDBUtils.DateFormatToUS(oAlert.DateCreated) & "#, " & _
                                        "  [AlertType] = " & oAlert.AlertType & ", " & _
                                        "  [WAVPath] = ?, " & _
                                        "  [DateHit] = #" & modDBUtils.DateFormatToUS(oAlert.DateHit) & "#, " & _
                                        "  [RTValueHit] = " & modDBUtils.NumericToUS(oAlert.RTValueHit) & ", " & _
                                        "  [Periodicity] = " & CInt(oAlert.Periodicity) & ", " & _
                                        "  [Compression] = " & CInt(oAlert.Compression) & ", " & _
                                        "  [Trendline] = " & CStr(oAlert.Trendline) & ", " & _
                                        "  [TrendlineDate1] = #" & modDBUtils.DateFormatToUS(oAlert.TrendlineDate1) & "#, " & _
                                        "  [TrendlineDate2] = #" & modDBUtils.DateFormatToUS(oAlert.TrendlineDate2) & "#, " & _
                                        "  [TrendlinePrice1] = " & modDBUtils.NumericToUS(oAlert.TrendlinePrice1) & ", " & _
                                        "  [TrendlinePrice2] = " & modDBUtils.NumericToUS(oAlert.TrendlinePrice2) & ", " & _
                                        "   [AlertSignalType] = " & modDBUtils.NumericToUS(oAlert.AlertSignalType) & ", " & _
                                        "  [AlertSignalDirection] = " & modDBUtils.NumericToUS(CInt(oAlert.AlertSignalDirection)) & ", " & _
                                        "  [AlertAlwaysActive] = " & modDBUtils.BooleanToUS(oAlert.AlertAlwaysActive) & _
                                        " Where [AlertID] = " & oAlert.AlertID
        OleDbCommand = New OleDbCommand(sCommand, moConn)
        ' OLE DB binds parameters by position, not by name, so these four calls must stay in the
        ' order of the ? marks: Symbol, Country, Exchange, WAVPath. A Nothing string is sent as an
        ' empty string.
        OleDbCommand.Parameters.AddWithValue("@Symbol", If(oAlert.Symbol, String.Empty))
        OleDbCommand.Parameters.AddWithValue("@Country", If(oAlert.Country, String.Empty))
        OleDbCommand.Parameters.AddWithValue("@Exchange", If(oAlert.Exchange, String.Empty))
        OleDbCommand.Parameters.AddWithValue("@WAVPath", If(oAlert.WAVPath, String.Empty))
        OleDbCommand.ExecuteNonQuery()
        OleDbCommand.Dispose()
        ' The result does not depend on rows affected, so an AlertID with no matching row still
        ' returns True.
        Return True

    End Function

    Public Function RemoveAlert(nAlertID As Integer) As Boolean
        Dim OleDbCommand As OleDbCommand
        Dim sCommand As String
        ' Returns True whether or not a row with this id existed.
        sCommand = "Delete From [Alerts] Where [AlertID] = " & nAlertID
        OleDbCommand = New OleDbCommand(sCommand, moConn)
        OleDbCommand.ExecuteNonQuery()
        OleDbCommand.Dispose()
        Return True

    End Function


    Public Function AddAlert(ByVal oAlert As ZenveLor.IAlert) As Boolean
        Dim sMsg As String = String.Empty
        Dim dt As DataTable
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim dr As DataRow
        Dim rowsaffected As Integer

        Try

            'Setup a event handler for the RowUpdated Event
            Dim rowUpdatedEvent As New OleDbRowUpdatedEventHandler(AddressOf HandleAlertIDUpdated)
            dt = New DataTable

            If moConn Is Nothing Then Return False

            ' AlertID = -1 selects no rows; the query only gives the adapter and command builder
            ' the table's columns, from which GetInsertCommand is generated.
            da = New OleDbDataAdapter("Select * From [Alerts] Where [AlertID] = -1", moConn)
            cb = New OleDbCommandBuilder(da)
            ' Brackets make the generated INSERT quote each column name, the same way the
            ' hand-written statements do.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"

            'Capture the rowupdated event so we can interrogate the AutoIncrement Value
            AddHandler da.RowUpdated, rowUpdatedEvent

            ' FillSchema loads column types and keys, and Fill adds no rows, so the row added
            ' below is the only one in dt and later sits at Rows(0).
            da.FillSchema(dt, SchemaType.Source)
            da.Fill(dt)
            ' A step of -1 gives the new row a temporary local value counting down from the seed;
            ' the handler overwrites it with the id the database assigns.
            dt.Columns("AlertID").AutoIncrement = True 'This has to be done for OleDB
            dt.Columns("AlertID").AutoIncrementStep = -1 'This has to be done for OleDB

            'Add new
            dr = dt.NewRow
            dr("Symbol") = oAlert.Symbol
            dr("Country") = oAlert.Country
            dr("Exchange") = oAlert.Exchange
            dr("SymbolType") = oAlert.SymbolType
            dr("Limit") = oAlert.Limit
            dr("Direction_Below") = oAlert.DirectionBelow
            dr("RTField") = oAlert.RTField
            dr("Status") = oAlert.Status
            dr("GTC") = oAlert.GTC
            dr("DateCreated") = oAlert.DateCreated
            dr("AlertType") = oAlert.AlertType
            dr("WAVPath") = oAlert.WAVPath
            dr("DateHit") = oAlert.DateHit
            dr("RTValueHit") = oAlert.RTValueHit
            dr("Periodicity") = oAlert.Periodicity
            dr("Compression") = oAlert.Compression
            dr("Trendline") = oAlert.Trendline
            dr("TrendlineDate1") = oAlert.TrendlineDate1
            dr("TrendlineDate2") = oAlert.TrendlineDate2
            dr("TrendlinePrice1") = oAlert.TrendlinePrice1
            dr("TrendlinePrice2") = oAlert.TrendlinePrice2
            dr("AlertSignalType") = oAlert.AlertSignalType
            dr("AlertSignalDirection") = oAlert.AlertSignalDirection
            dr("AlertAlwaysActive") = oAlert.AlertAlwaysActive
            dt.Rows.Add(dr)

            ' Perform the insert to the database
            da.InsertCommand = cb.GetInsertCommand
            ' During Update the adapter raises RowUpdated for the inserted row, and
            ' HandleAlertIDUpdated stores the real AlertID in that row before Update returns.
            rowsaffected = da.Update(dt)

            ' Detach the RowUpdated Event
            RemoveHandler da.RowUpdated, rowUpdatedEvent
            ' This reads the database-assigned id, which is valid only because the table held just
            ' this one row.
            oAlert.AlertID = CInt(dt.Rows(0)("AlertID"))
            da.Dispose()
            dt.Dispose()
            ' Update returns the number of rows written, so one inserted row gives True.
            Return rowsaffected > 0 'Successful add will affect 1 record

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)

        End Try

    End Function

    Private Sub HandleAlertIDUpdated(ByVal sender As Object, ByVal e As OleDbRowUpdatedEventArgs)
        Dim sMsg As String = String.Empty

        'Get the auto increment value (AlertID) from the server
        ' and load it into the dataset
        Try

            If e.StatementType = StatementType.Insert Then
                Dim cmdNewID As New OleDbCommand("SELECT @@IDENTITY", moConn)
                ' Writing into e.Row puts the real id into dt, where AddAlert reads it after
                ' Update.
                e.Row("AlertID") = cmdNewID.ExecuteScalar()
                cmdNewID.Dispose()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)

        End Try

    End Sub

    ''' <summary>
    ''' Maps the row the reader is currently on, so callers must call Read first and close the
    ''' reader themselves. Each column passes through modDBUtils.ScreenForNull with its own fallback
    ''' before conversion; for example Status falls back to Alert_Expired and the date columns to
    ''' 1/1/1970.
    ''' </summary>
    Private Function ReadAlertData(ByVal drAlert As OleDbDataReader) As ZenveLor.IAlert

        'This will load an Alert object from the database based on
        ' the status of the datareader

        Dim oAlert As IAlert = New CVTAlert

        oAlert.AlertID = CInt(modDBUtils.ScreenForNull(drAlert("AlertID"), 0))
        oAlert.Symbol = CStr(modDBUtils.ScreenForNull(drAlert("Symbol"), String.Empty))
        oAlert.Country = CStr(modDBUtils.ScreenForNull(drAlert("Country"), String.Empty))
        oAlert.Exchange = CStr(modDBUtils.ScreenForNull(drAlert("Exchange"), String.Empty))
        ' The stored integer is cast back to the enum, with a fund symbol type as the fallback.
        oAlert.SymbolType = CType(modDBUtils.ScreenForNull(drAlert("SymbolType"), enuSymbolType.enuSymbolTypeFund), enuSymbolType)
        oAlert.Limit = CSng(modDBUtils.ScreenForNull(drAlert("Limit"), 0F))
        oAlert.DirectionBelow = CBool(modDBUtils.ScreenForNull(drAlert("Direction_Below"), False))
        oAlert.RTField = CType(modDBUtils.ScreenForNull(drAlert("RTField"), ZenveLor.IAlertManager.enuAlertType.ALERT_Undefined), ZenveLor.IAlertManager.enuAlertType)
        oAlert.Status = CType(modDBUtils.ScreenForNull(drAlert("Status"), ZenveLor.IAlertManager.enuAlertStatus.Alert_Expired), IAlertManager.enuAlertStatus)
        oAlert.GTC = CBool(modDBUtils.ScreenForNull(drAlert("GTC"), False))
        oAlert.DateCreated = CDate(modDBUtils.ScreenForNull(drAlert("DateCreated"), #1/1/1970#))
        oAlert.AlertType = CInt(modDBUtils.ScreenForNull(drAlert("AlertType"), 0))
        oAlert.WAVPath = CStr(modDBUtils.ScreenForNull(drAlert("WAVPath"), ""))
        oAlert.DateHit = CDate(modDBUtils.ScreenForNull(drAlert("DateHit"), #1/1/1970#))
        oAlert.RTValueHit = CSng(modDBUtils.ScreenForNull(drAlert("RTValueHit"), 0.0F))
        oAlert.Periodicity = CType(modDBUtils.ScreenForNull(drAlert("Periodicity"), ZenveLor.enuPeriodicity.enuPeriodInvalid), ZenveLor.enuPeriodicity)
        ' Compression is read as a Short here, while UpdateAlert writes it with CInt.
        oAlert.Compression = CShort(modDBUtils.ScreenForNull(drAlert("Compression"), 0S))
        oAlert.Trendline = CBool(modDBUtils.ScreenForNull(drAlert("Trendline"), False))
        oAlert.TrendlineDate1 = CDate(modDBUtils.ScreenForNull(drAlert("TrendlineDate1"), #1/1/1970#))
        oAlert.TrendlineDate2 = CDate(modDBUtils.ScreenForNull(drAlert("TrendlineDate2"), #1/1/1970#))
        oAlert.TrendlinePrice1 = CSng(modDBUtils.ScreenForNull(drAlert("TrendlinePrice1"), 0.0!))
        oAlert.TrendlinePrice2 = CSng(modDBUtils.ScreenForNull(drAlert("TrendlinePrice2"), 0.0!))
        oAlert.AlertSignalType = CInt(modDBUtils.ScreenForNull(drAlert("AlertSignalType"), 0))
        ' The fallback 0 is cast to enuSignalAlertDirections, matching UpdateAlert, which stores
        ' this field as its integer value.
        oAlert.AlertSignalDirection = CType(modDBUtils.ScreenForNull(drAlert("AlertSignalDirection"), 0), ZenveLor.enuSignalAlertDirections)
        oAlert.AlertAlwaysActive = CBool(modDBUtils.ScreenForNull(drAlert("AlertAlwaysActive"), False))
        Return oAlert

    End Function


End Class
