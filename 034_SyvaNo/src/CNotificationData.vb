' Stores order notifications for one brokerage in a DAO database, keeping open and historical
' notifications in two tables with the same columns. The constructor rebuilds six stored
' parameterised delete queries, a single-row, a whole-brokerage and a by-account query for each
' table, and every removal path runs one of them, so they must exist before any Remove or Insert
' call. Loading, inserting and editing go through recordsets opened from SQL text filtered on the
' brokerage held in msBroker. Public methods pick the table from bHistorical; an exception for
' which FilterNativeException returns True is logged through LogError and not rethrown. A row is
' identified by brokerage, account, symbol, country, exchange, symbol type and date.
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VelnoMex

Public Class CNotificationData
    Implements IDisposable

    ''' <summary>
    ''' Table names are also used as prefixes of the stored query names, so renaming one changes
    ''' which QueryDefs SetupQueryDefs and ClearQueryDefs look for.
    ''' </summary>
    Private Const OPEN_NOTIFICATIONS_TABLE As String = "OpenNotifications"
    Private Const HIST_NOTIFICATIONS_TABLE As String = "HistoricalNotifications"
    ''' <summary>
    ''' Suffixes appended to a table name to form a stored query name, for example
    ''' "OpenNotifications" &amp; "_DELETE" gives "OpenNotifications_DELETE".
    ''' </summary>
    Private Const QUERYDEF_DELETE As String = "_DELETE"
    Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"
    Private Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT"

    ''' <summary>
    ''' Brokerage name that scopes every select, insert and delete, so instances for different
    ''' brokerages share the tables without touching each other's rows.
    ''' </summary>
    Private msBroker As String
    ''' <summary>
    ''' Database owned by the caller; Dispose only drops this reference, and the public methods that
    ''' check it return early once it is Nothing.
    ''' </summary>
    Private moBrokerageDB As dao.Database

    ''' <summary>
    ''' The tables of sBroker in oBrokerageDB; the stored delete queries are made again.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As dao.Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        ' Must run after moBrokerageDB is assigned, because SetupQueryDefs and ClearQueryDefs use
        ' the field directly without a Nothing check.
        SetupQueryDefs()
    End Sub

    ''' <summary>
    ''' Releases the reference without closing the database, so the caller's connection stays usable
    ''' after this object is disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty

        Try
            moBrokerageDB = Nothing

            GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the collection's contents with every row of the chosen table that belongs to
    ''' msBroker, in the order the recordset returns them.
    ''' </summary>
    Public Sub LoadNotifications(ByVal colNotifications As IOrderNotificationCollection, _
                                 ByVal bHistorical As Boolean)
        Dim oNotification As IOrderNotification
        Dim oRS As dao.Recordset = Nothing
        Dim sSQL As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' Returning here leaves the collection untouched, not cleared, when there is no
            ' database or no collection.
            If moBrokerageDB Is Nothing Then Return
            If colNotifications Is Nothing Then Return

            ' The collection is cleared before the query runs, so if reading fails partway it
            ' holds only the rows read so far.
            colNotifications.ClearNotifications()

            ' IIf picks the table name; the brokerage value is embedded as a quoted literal after
            ' passing through SQLFixup, while the table name is a fixed constant.
            sSQL = "Select [AccountName], [Symbol], [Country], [Exchange], [SymbolType], " & _
                   "       [Periodicity], [Compression], [Date], [ProfitStopLevel], [LossStopLevel], " & _
                   "       [Acknowledged] From [" & _
                   IIf(bHistorical, HIST_NOTIFICATIONS_TABLE, OPEN_NOTIFICATIONS_TABLE) & _
                   "] Where [Brokerage] = '" & _
                   SQLFixup(msBroker) & "'"

            ' A forward-only recordset suffices because the rows are read once from first to last
            ' and never edited here.
            oRS = moBrokerageDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenForwardOnly)

            ' Each row becomes a new COrderNotification; the Brokerage column is not copied, since
            ' every row read already matches msBroker.
            Do While Not oRS.EOF
                oNotification = New COrderNotification
                oNotification.AccountName = oRS.Fields("AccountName").Value
                oNotification.Symbol = oRS.Fields("Symbol").Value
                oNotification.Country = oRS.Fields("Country").Value
                oNotification.Exchange = oRS.Fields("Exchange").Value
                oNotification.SymbolType = oRS.Fields("SymbolType").Value
                oNotification.Periodicity = oRS.Fields("Periodicity").Value
                oNotification.Compression = oRS.Fields("Compression").Value
                oNotification.Date = oRS.Fields("Date").Value
                oNotification.LossStopLevel = oRS.Fields("LossStopLevel").Value
                oNotification.ProfitStopLevel = oRS.Fields("ProfitStopLevel").Value
                oNotification.Acknowledged = oRS.Fields("Acknowledged").Value
                colNotifications.AddNotification(oNotification)
                oRS.MoveNext()
            Loop

            ' Setting oRS to Nothing after closing keeps the Finally block from closing the
            ' recordset a second time on the normal path.
            oRS.Close()
            oRS = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            ' Covers the exception path, where the recordset is still open because the close above
            ' was skipped.
            If oRS IsNot Nothing Then
                oRS.Close()
                oRS = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one notification; the private insert methods first delete any row with the same key,
    ''' so calling this for an existing notification replaces it rather than adding a duplicate.
    ''' </summary>
    Public Sub Insert(ByVal oNotification As IOrderNotification, ByVal bHistorical As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Return

            If bHistorical Then
                InsertHistoricalNotification(oNotification)
            Else
                InsertOpenNotification(oNotification)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites an existing row in place; when no row with the notification's key exists, nothing
    ''' is written.
    ''' </summary>
    Public Sub Update(ByVal oNotification As IOrderNotification, ByVal bHistorical As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Return

            If bHistorical Then
                UpdateHistoricalNotification(oNotification)
            Else
                UpdateOpenNotification(oNotification)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' No database check is made here; the private remove methods do it themselves and return early
    ''' when moBrokerageDB is Nothing.
    ''' </summary>
    Public Sub Remove(ByVal oNotification As IOrderNotification, ByVal bHistorical As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            If bHistorical Then
                RemoveHistoricalNotification(oNotification)
            Else
                RemoveOpenNotification(oNotification)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes an account's notifications for this brokerage from both tables, for example
    ''' brokerage "X" and account "A" removes every open and historical row with both values.
    ''' </summary>
    Public Sub RemoveAllByAccount(ByVal sAccountName As String)
        Dim oQuery As dao.QueryDef
        Dim sNativeInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Return

            ' Parameter names must match those declared in the query's Parameters clause built by
            ' SetupQueryDefs; if the first Execute throws, the historical table is left unchanged.
            oQuery = moBrokerageDB.QueryDefs(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            oQuery.Parameters("parBrokerage").Value = msBroker
            oQuery.Parameters("parAccountName").Value = sAccountName
            oQuery.Execute()

            oQuery = moBrokerageDB.QueryDefs(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            oQuery.Parameters("parBrokerage").Value = msBroker
            oQuery.Parameters("parAccountName").Value = sAccountName
            oQuery.Execute()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears both tables of this brokerage's rows only; rows of other brokerages stay in place.
    ''' </summary>
    Public Sub RemoveAll()
        Dim oQuery As dao.QueryDef
        Dim sNativeInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Return

            oQuery = moBrokerageDB.QueryDefs(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL)
            oQuery.Parameters("parBrokerage").Value = msBroker
            oQuery.Execute()

            oQuery = moBrokerageDB.QueryDefs(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL)
            oQuery.Parameters("parBrokerage").Value = msBroker
            oQuery.Execute()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the six delete statements as DAO parameter queries and saves them in the database
    ''' under fixed names, so each later delete binds values instead of concatenating them.
    ''' </summary>
    Private Sub SetupQueryDefs()
        Dim sSQLOpenDelete As String
        Dim sSQLOpenDeleteAll As String
        Dim sSQLHistDelete As String
        Dim sSQLHistDeleteAll As String
        Dim sSQLOpenDeleteByAcct As String
        Dim sSQLHistDeleteByAcct As String

        ' Existing definitions with the same names are removed first, so creating them again does
        ' not collide with ones saved by an earlier instance.
        ClearQueryDefs()

        ' The Parameters clause declares each parameter's type, SymbolType as Int and the date as
        ' Date, so bound values are compared by type and not as text.
        sSQLOpenDelete = "Parameters [parBrokerage] Text, [parAccountName] Text, " & _
                         "           [parSymbol] Text, [parCountry] Text, " & _
                         "           [parExchange] Text, [parSymbolType] Int, " & _
                         "           [parDate] Date; Delete From [" & _
                         SQLFixup(OPEN_NOTIFICATIONS_TABLE) & _
                         "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND" & _
                         "       [Symbol] = [parSymbol] AND [Country] = [parCountry] AND" & _
                         "       [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] AND" & _
                         "       [Date] = [parDate];"

        sSQLHistDelete = "Parameters [parBrokerage] Text, [parAccountName] Text, " & _
                         "           [parSymbol] Text, [parCountry] Text, " & _
                         "           [parExchange] Text, [parSymbolType] Int, " & _
                         "           [parDate] Date; Delete From [" & _
                         SQLFixup(HIST_NOTIFICATIONS_TABLE) & _
                         "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND" & _
                         "       [Symbol] = [parSymbol] AND [Country] = [parCountry] AND" & _
                         "       [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] AND" & _
                         "       [Date] = [parDate];"

        sSQLOpenDeleteAll = "Parameters [parBrokerage] Text; Delete From [" & _
                            SQLFixup(OPEN_NOTIFICATIONS_TABLE) & _
                            "] Where [Brokerage] = [parBrokerage];"

        sSQLHistDeleteAll = "Parameters [parBrokerage] Text; Delete From [" & _
                            SQLFixup(HIST_NOTIFICATIONS_TABLE) & _
                            "] Where [Brokerage] = [parBrokerage];"

        sSQLOpenDeleteByAcct = "Parameters [parBrokerage] Text, [parAccountName] Text; Delete From [" & _
                               SQLFixup(OPEN_NOTIFICATIONS_TABLE) & _
                               "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"

        sSQLHistDeleteByAcct = "Parameters [parBrokerage] Text, [parAccountName] Text; Delete From [" & _
                               SQLFixup(HIST_NOTIFICATIONS_TABLE) & _
                               "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"

        ' CreateQueryDef with a name adds the definition to the database's QueryDefs collection,
        ' which is why it persists beyond this object and must be cleared next time.
        moBrokerageDB.CreateQueryDef(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, sSQLOpenDelete)
        moBrokerageDB.CreateQueryDef(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, sSQLHistDelete)
        moBrokerageDB.CreateQueryDef(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, sSQLOpenDeleteAll)
        moBrokerageDB.CreateQueryDef(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, sSQLHistDeleteAll)
        moBrokerageDB.CreateQueryDef(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                                     sSQLOpenDeleteByAcct)
        moBrokerageDB.CreateQueryDef(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                                     sSQLHistDeleteByAcct)
    End Sub

    ''' <summary>
    ''' Deletes any saved query whose name matches one of the six names this class creates,
    ''' comparing without regard to case.
    ''' </summary>
    Private Sub ClearQueryDefs()
        Dim i As Integer

        ' The index advances only when nothing is deleted, because deleting shifts later
        ' definitions down one place; advancing after a delete would skip the next definition.
        Do While i < moBrokerageDB.QueryDefs.Count
            ' Or, not OrElse, is used, so all six comparisons run for each definition; the result
            ' is the same, only the comparison count differs.
            If StrComp(moBrokerageDB.QueryDefs(i).Name, OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, _
                       CompareMethod.Text) = 0 Or _
               StrComp(moBrokerageDB.QueryDefs(i).Name, HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, _
                       CompareMethod.Text) = 0 Or _
               StrComp(moBrokerageDB.QueryDefs(i).Name, OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, _
                       CompareMethod.Text) = 0 Or _
               StrComp(moBrokerageDB.QueryDefs(i).Name, HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, _
                       CompareMethod.Text) = 0 Or _
               StrComp(moBrokerageDB.QueryDefs(i).Name, OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                       CompareMethod.Text) = 0 Or _
               StrComp(moBrokerageDB.QueryDefs(i).Name, HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                       CompareMethod.Text) = 0 Then
                moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(i).Name)
            Else
                i += 1
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs the stored single-row delete first, so the select below normally finds no row and the
    ''' new one is added as the only match for its key.
    ''' </summary>
    Private Sub InsertOpenNotification(ByVal oNotification As IOrderNotification)
        Dim oRS As dao.Recordset
        Dim sSQL As String

        RemoveOpenNotification(oNotification)

        ' Text keys are quoted after SQLFixup, SymbolType is concatenated as a bare number, and
        ' the date goes between # signs in the form DateFormatToUS returns.
        sSQL = "Select * From [OpenNotifications] Where [Brokerage] = '" & _
               SQLFixup(msBroker) & "' AND" & _
               "       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "' AND" & _
               "       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "' AND" & _
               "       [Country] = '" & SQLFixup(oNotification.Country) & "' AND" & _
               "       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "' AND" & _
               "       [SymbolType] = " & oNotification.SymbolType & " AND" & _
               "       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        ' A dynaset recordset is needed because rows are deleted from it and added through it.
        oRS = moBrokerageDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        ' Deletes one leftover matching row, if any, before adding the new one.
        If Not oRS.EOF Then oRS.Delete()
        oRS.AddNew()
        oRS.Fields("Brokerage").Value = msBroker
        oRS.Fields("AccountName").Value = oNotification.AccountName
        oRS.Fields("Symbol").Value = oNotification.Symbol
        oRS.Fields("Country").Value = oNotification.Country
        oRS.Fields("Exchange").Value = oNotification.Exchange
        oRS.Fields("SymbolType").Value = oNotification.SymbolType
        oRS.Fields("Periodicity").Value = oNotification.Periodicity
        oRS.Fields("Compression").Value = oNotification.Compression
        oRS.Fields("Date").Value = oNotification.Date
        oRS.Fields("LossStopLevel").Value = oNotification.LossStopLevel
        oRS.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
        oRS.Fields("Acknowledged").Value = oNotification.Acknowledged
        ' Update with type 1 and Force False commits the buffer started by AddNew as a new row.
        oRS.Update(1, False)
        Finally
            ' The recordset is closed even if a field assignment or the update fails; the
            ' exception then reaches the handler of the public Insert.
            oRS.Close()
        End Try
        oRS = Nothing
    End Sub

    ''' <summary>
    ''' Same sequence as InsertOpenNotification, applied to the historical table and its stored
    ''' delete query.
    ''' </summary>
    Private Sub InsertHistoricalNotification(ByVal oNotification As IOrderNotification)
        Dim oRS As dao.Recordset
        Dim sSQL As String

        ' Clears any row with the same key so the notification ends up stored once.
        RemoveHistoricalNotification(oNotification)

        sSQL = "Select * From [HistoricalNotifications] Where [Brokerage] = '" & _
               SQLFixup(msBroker) & "' AND" & _
               "       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "' AND" & _
               "       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "' AND" & _
               "       [Country] = '" & SQLFixup(oNotification.Country) & "' AND" & _
               "       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "' AND" & _
               "       [SymbolType] = " & oNotification.SymbolType & " AND" & _
               "       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        ' Dynaset mode allows the delete and AddNew below.
        oRS = moBrokerageDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If Not oRS.EOF Then oRS.Delete()
        oRS.AddNew()
        oRS.Fields("Brokerage").Value = msBroker
        oRS.Fields("AccountName").Value = oNotification.AccountName
        oRS.Fields("Symbol").Value = oNotification.Symbol
        oRS.Fields("Country").Value = oNotification.Country
        oRS.Fields("Exchange").Value = oNotification.Exchange
        oRS.Fields("SymbolType").Value = oNotification.SymbolType
        oRS.Fields("Periodicity").Value = oNotification.Periodicity
        oRS.Fields("Compression").Value = oNotification.Compression
        oRS.Fields("Date").Value = oNotification.Date
        oRS.Fields("LossStopLevel").Value = oNotification.LossStopLevel
        oRS.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
        oRS.Fields("Acknowledged").Value = oNotification.Acknowledged
        oRS.Update(1, False)
        Finally
            oRS.Close()
        End Try
        oRS = Nothing
    End Sub

    ''' <summary>
    ''' Edits the matching row in place; if any key field of oNotification changed since it was
    ''' stored, the select finds no row and the method does nothing.
    ''' </summary>
    Private Sub UpdateOpenNotification(ByVal oNotification As IOrderNotification)
        Dim oRS As dao.Recordset
        Dim sSQL As String

        sSQL = "Select * From [OpenNotifications] Where [Brokerage] = '" & _
               SQLFixup(msBroker) & "' AND" & _
               "       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "' AND" & _
               "       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "' AND" & _
               "       [Country] = '" & SQLFixup(oNotification.Country) & "' AND" & _
               "       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "' AND" & _
               "       [SymbolType] = " & oNotification.SymbolType & " AND" & _
               "       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        oRS = moBrokerageDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        ' Key fields are written back with the values that matched the select, so only the
        ' periodicity, compression, stop levels and acknowledged flag actually change.
        If Not oRS.EOF Then
            oRS.Edit()
            oRS.Fields("Brokerage").Value = msBroker
            oRS.Fields("AccountName").Value = oNotification.AccountName
            oRS.Fields("Symbol").Value = oNotification.Symbol
            oRS.Fields("Country").Value = oNotification.Country
            oRS.Fields("Exchange").Value = oNotification.Exchange
            oRS.Fields("SymbolType").Value = oNotification.SymbolType
            oRS.Fields("Periodicity").Value = oNotification.Periodicity
            oRS.Fields("Compression").Value = oNotification.Compression
            oRS.Fields("Date").Value = oNotification.Date
            oRS.Fields("LossStopLevel").Value = oNotification.LossStopLevel
            oRS.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
            oRS.Fields("Acknowledged").Value = oNotification.Acknowledged
            oRS.Update(1, False)
        End If

        Finally
            ' Closing in Finally releases the recordset whether or not a row was found or the edit
            ' succeeded.
            oRS.Close()
        End Try
        oRS = Nothing
    End Sub

    ''' <summary>
    ''' Same in-place edit as UpdateOpenNotification, applied to the historical table.
    ''' </summary>
    Private Sub UpdateHistoricalNotification(ByVal oNotification As IOrderNotification)
        Dim oRS As dao.Recordset
        Dim sSQL As String

        sSQL = "Select * From [HistoricalNotifications] Where [Brokerage] = '" & _
               SQLFixup(msBroker) & "' AND" & _
               "       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "' AND" & _
               "       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "' AND" & _
               "       [Country] = '" & SQLFixup(oNotification.Country) & "' AND" & _
               "       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "' AND" & _
               "       [SymbolType] = " & oNotification.SymbolType & " AND" & _
               "       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        oRS = moBrokerageDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        ' No row is inserted when the key is not found; Insert is the path that creates rows.
        If Not oRS.EOF Then
            oRS.Edit()
            oRS.Fields("Brokerage").Value = msBroker
            oRS.Fields("AccountName").Value = oNotification.AccountName
            oRS.Fields("Symbol").Value = oNotification.Symbol
            oRS.Fields("Country").Value = oNotification.Country
            oRS.Fields("Exchange").Value = oNotification.Exchange
            oRS.Fields("SymbolType").Value = oNotification.SymbolType
            oRS.Fields("Periodicity").Value = oNotification.Periodicity
            oRS.Fields("Compression").Value = oNotification.Compression
            oRS.Fields("Date").Value = oNotification.Date
            oRS.Fields("LossStopLevel").Value = oNotification.LossStopLevel
            oRS.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
            oRS.Fields("Acknowledged").Value = oNotification.Acknowledged
            oRS.Update(1, False)
        End If

        Finally
            oRS.Close()
        End Try
        oRS = Nothing
    End Sub

    ''' <summary>
    ''' Binds the notification's key values to the stored single-row delete, so no quoting or date
    ''' formatting is needed here, and the date must match the stored value exactly.
    ''' </summary>
    Private Sub RemoveOpenNotification(ByVal oNotification As IOrderNotification)
        Dim oQuery As dao.QueryDef

        If moBrokerageDB Is Nothing Then Return

        oQuery = moBrokerageDB.QueryDefs(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE)
        oQuery.Parameters("parBrokerage").Value = msBroker
        oQuery.Parameters("parAccountName").Value = oNotification.AccountName
        oQuery.Parameters("parSymbol").Value = oNotification.Symbol
        oQuery.Parameters("parCountry").Value = oNotification.Country
        oQuery.Parameters("parExchange").Value = oNotification.Exchange
        oQuery.Parameters("parSymbolType").Value = oNotification.SymbolType
        oQuery.Parameters("parDate").Value = oNotification.Date
        ' Execute deletes every row matching all seven values; deleting zero rows is not an error.
        oQuery.Execute()
    End Sub

    ''' <summary>
    ''' Historical counterpart of RemoveOpenNotification, called by Remove and before each
    ''' historical insert.
    ''' </summary>
    Private Sub RemoveHistoricalNotification(ByVal oNotification As IOrderNotification)
        Dim oQuery As dao.QueryDef

        If moBrokerageDB Is Nothing Then Return

        oQuery = moBrokerageDB.QueryDefs(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE)
        oQuery.Parameters("parBrokerage").Value = msBroker
        oQuery.Parameters("parAccountName").Value = oNotification.AccountName
        oQuery.Parameters("parSymbol").Value = oNotification.Symbol
        oQuery.Parameters("parCountry").Value = oNotification.Country
        oQuery.Parameters("parExchange").Value = oNotification.Exchange
        oQuery.Parameters("parSymbolType").Value = oNotification.SymbolType
        oQuery.Parameters("parDate").Value = oNotification.Date
        ' Runs the stored historical single-row delete with the values bound above; if the query
        ' has been removed from the database, looking it up fails and the caller's handler
        ' receives the error.
        oQuery.Execute()
    End Sub

End Class
