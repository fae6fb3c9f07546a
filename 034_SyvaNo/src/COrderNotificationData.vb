' Stores and reads order notifications for one brokerage in a DAO database, keeping them in an
' open table and a historical table that each call picks with a Boolean. The constructor keeps the
' brokerage name and database, then rebuilds six parameterized delete queries: exact key, whole
' brokerage and one account, for each table. The remove paths later run these queries by name.
' Loading fills a caller's collection from one table, inserts delete any matching row before
' adding a fresh one, and updates only edit a row that already exists. Public methods log
' exceptions that pass the modOTError filter and do not rethrow them.
Imports ZenveLor
Imports VelnoMex.modDBUtils

Public Class COrderNotificationData
    Implements IDisposable

    ''' <summary>
    ''' Besides naming the tables, these values prefix the stored query names; RemoveAll and
    ''' RemoveAllByAccount spell the same names as literals, so a rename must change both places.
    ''' </summary>
    Const OPEN_NOTIFICATIONS_TABLE As String = "OpenNotifications"
    Const HIST_NOTIFICATIONS_TABLE As String = "HistoricalNotifications"

    ''' <summary>
    ''' Suffixes appended to a table name to form a stored query name, e.g. "OpenNotifications"
    ''' &amp; "_DELETE_ALL" gives "OpenNotifications_DELETE_ALL", which is the name SetupQueryDefs
    ''' creates and ClearQueryDefs matches.
    ''' </summary>
    Const QUERYDEF_DELETE As String = "_DELETE"
    Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"
    Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT"

    ''' <summary>
    ''' Brokerage that scopes every read, delete and written row, so one database can hold rows for
    ''' several brokerages side by side.
    ''' </summary>
    Private msBroker As String

    ''' <summary>
    ''' Set to Nothing by Dispose; most methods test for Nothing and return without doing anything.
    ''' </summary>
    Private moBrokerageDB As dao.Database

    ''' <summary>
    ''' The tables of sBroker in oBrokerageDB; the stored delete queries are made again.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As dao.Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        ' SetupQueryDefs uses moBrokerageDB without a Nothing check, so the database must be
        ' assigned first and must not be Nothing; it is not inside a Try, so its errors reach
        ' whoever constructs the object.
        SetupQueryDefs()
    End Sub

#Region " IDisposable interface implementation "

    Public Overloads Sub Dispose() _
        Implements IDisposable.Dispose

        Dim sNativeStack As String = String.Empty

        Try
            ' Only the reference is dropped; the database is not closed here, and later calls that
            ' test for Nothing simply do nothing.
            moBrokerageDB = Nothing

            GC.SuppressFinalize(Me)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Replaces the collection's contents with the rows of the chosen table for this brokerage,
    ''' building one COrderNotification per row.
    ''' </summary>
    Public Sub LoadNotifications(ByVal colNotifications As IOrderNotificationCollection, _
                                 ByVal bHistorical As Boolean)

        Dim oNotification As IOrderNotification
        Dim oRs As dao.Recordset
        Dim sSQL As String

        Const sPROC As String = "LoadNotificationsData"
        Dim sNativeStack As String = String.Empty

        Try
            ' With no database or no collection, the method returns and the collection keeps
            ' whatever it held before.
            If moBrokerageDB Is Nothing Then Exit Sub
            If colNotifications Is Nothing Then Exit Sub

            ' The collection is cleared before the query runs, so a failure during reading leaves
            ' it holding only the rows added up to that point.
            colNotifications.ClearNotifications()

            ' Brokerage is not selected because the Where clause fixes it; msBroker is the only
            ' value placed inside quotes and it passes through SQLFixup first.
            sSQL = "Select [AccountName], [Symbol], [Country], [Exchange], " & _
                     "[SymbolType],        [Periodicity], [Compression], [Date], " & _
                     "[ProfitStopLevel], [LossStopLevel],        " & _
                     "[Acknowledged] " & _
                    "From [" & CStr(IIf(bHistorical, _
                                  HIST_NOTIFICATIONS_TABLE, _
                                  OPEN_NOTIFICATIONS_TABLE)) & "] " & _
                     "Where [Brokerage] = '" & _
                            SQLFixup(msBroker) & "'"

            ' A forward-only recordset suits this single pass from first row to EOF, with no
            ' moving back or editing.
            oRs = moBrokerageDB.OpenRecordset(sSQL, _
                                              dao.RecordsetTypeEnum.dbOpenForwardOnly)
            Do Until oRs.EOF
                oNotification = New COrderNotification
                oNotification.AccountName = oRs.Fields("AccountName").Value
                oNotification.Symbol = oRs.Fields("Symbol").Value
                oNotification.Country = oRs.Fields("Country").Value
                oNotification.Exchange = oRs.Fields("Exchange").Value
                ' SymbolType and Periodicity are stored as numbers and cast back to their enums
                ' here; the insert paths write the enum values into the same columns.
                oNotification.SymbolType = CType(oRs.Fields("SymbolType").Value, enuSymbolType)
                oNotification.Periodicity = CType(oRs.Fields("Periodicity").Value, enuPeriodicity)
                oNotification.Compression = oRs.Fields("Compression").Value
                oNotification.Date = oRs.Fields("Date").Value
                oNotification.LossStopLevel = oRs.Fields("LossStopLevel").Value
                oNotification.ProfitStopLevel = oRs.Fields("ProfitStopLevel").Value
                oNotification.Acknowledged = oRs.Fields("Acknowledged").Value

                colNotifications.AddNotification(oNotification)

                oRs.MoveNext()
            Loop

            System.Diagnostics.Debug.Assert(True)
            oRs.Close()
            oRs = Nothing

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        Finally
            ' On the normal path oRs was already closed and set to Nothing, so this close runs
            ' only when an exception left the recordset open.
            If Not oRs Is Nothing Then oRs.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Chooses the table by bHistorical; the private insert removes any row with the same key
    ''' first, so calling this twice for one notification leaves one row.
    ''' </summary>
    Public Overloads Sub Insert(ByVal oNotification As IOrderNotification, _
                                ByVal bHistorical As Boolean)

        Const sPROC As String = "Insert"
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            If bHistorical Then
                InsertHistoricalNotification(oNotification)
            Else
                InsertOpenNotification(oNotification)
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites an existing row in the chosen table; when no row has the notification's key,
    ''' nothing is written and no row is added.
    ''' </summary>
    Public Overloads Sub Update(ByVal oNotification As IOrderNotification, _
                                ByVal bHistorical As Boolean)

        Const sPROC As String = "Update"
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            If bHistorical Then
                UpdateHistoricalNotification(oNotification)
            Else
                UpdateOpenNotification(oNotification)
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        End Try

    End Sub

    ''' <summary>
    ''' There is no database check here; each private remover returns early when moBrokerageDB is
    ''' Nothing.
    ''' </summary>
    Public Overloads Sub Remove(ByVal oNotification As IOrderNotification, _
                                ByVal bHistorical As Boolean)

        Const sPROC As String = "Remove"
        Dim sNativeStack As String = String.Empty

        Try
            If bHistorical Then
                RemoveHistoricalNotification(oNotification)
            Else
                RemoveOpenNotification(oNotification)
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every notification of one account for this brokerage from both tables through the
    ''' stored by-account queries.
    ''' </summary>
    Public Sub RemoveAllByAccount(ByVal sAccountName As String)

        Const sPROC As String = "RemoveAllByAccount()"

        Dim oQD As dao.QueryDef
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            ' The name resolves to "OpenNotifications_DELETE_BY_ACCOUNT", which must match what
            ' SetupQueryDefs created or the lookup throws.
            oQD = moBrokerageDB.QueryDefs("OpenNotifications" & _
                                          QUERYDEF_DELETE_BY_ACCOUNT)
            ' Values are bound as query parameters rather than concatenated into SQL, so no
            ' SQLFixup is needed here.
            oQD.Parameters("parBrokerage").Value = msBroker
            oQD.Parameters("parAccountName").Value = sAccountName
            ' The open table is cleared first; if this Execute throws, control jumps to the Catch
            ' and the historical rows stay untouched.
            oQD.Execute()

            oQD = moBrokerageDB.QueryDefs("HistoricalNotifications" & _
                                          QUERYDEF_DELETE_BY_ACCOUNT)
            oQD.Parameters("parBrokerage").Value = msBroker
            oQD.Parameters("parAccountName").Value = sAccountName
            oQD.Execute()

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        End Try

    End Sub

    ''' <summary>
    ''' Empties both tables for this brokerage only; rows stored under other brokerage names remain.
    ''' </summary>
    Public Sub RemoveAll()

        Const sPROC As String = "RemoveAll()"

        Dim oQD As dao.QueryDef
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            oQD = moBrokerageDB.QueryDefs("OpenNotifications" & _
                                          QUERYDEF_DELETE_ALL)
            oQD.Parameters("parBrokerage").Value = msBroker
            ' Same ordering as RemoveAllByAccount: a failure on the open table stops the
            ' historical delete from running.
            oQD.Execute()

            oQD = moBrokerageDB.QueryDefs("HistoricalNotifications" & _
                                          QUERYDEF_DELETE_ALL)
            oQD.Parameters("parBrokerage").Value = msBroker
            oQD.Execute()

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            Call modOTError.LogError(oEx, _
                                     Err.Number, Err.Description, _
                                     (oEx.StackTrace & ControlChars.NewLine & _
                                      ControlChars.NewLine & _
                                      "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & _
                                      sNativeStack), False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds six delete statements, each opening with a Parameters clause that declares typed
    ''' inputs, and saves them as named QueryDefs in the database.
    ''' </summary>
    Private Sub SetupQueryDefs()

        Dim sSQL As String
        Dim sOpenDel As String
        Dim sHistDel As String
        Dim sClearOpenAll As String
        Dim sClearHistAll As String
        Dim sOpenForAccount As String
        Dim sHistForAccount As String

        ' Any earlier copies are removed first because creating a query under a name that already
        ' exists fails.
        ClearQueryDefs()

        ' The exact-key delete matches seven columns (Brokerage, AccountName, Symbol, Country,
        ' Exchange, SymbolType, Date), the same key the insert and update SELECTs filter on;
        ' Periodicity and the stop levels are not part of it.
        sSQL = _
            "Parameters" & _
                " [parBrokerage] Text, [parAccountName] Text," & _
                "            [parSymbol] Text, [parCountry] Text," & _
                "            [parExchange] Text, [parSymbolType] Int," & _
                "            [parDate] Date; " & _
            "Delete From [" & SQLFixup(OPEN_NOTIFICATIONS_TABLE) & "]" & _
              " Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND" & _
                    "       [Symbol] = [parSymbol] AND [Country] = [parCountry] AND" & _
                    "       [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] AND" & _
                    "       [Date] = [parDate];"

        sOpenDel = sSQL

        sSQL = _
            "Parameters" & _
                " [parBrokerage] Text, [parAccountName] Text," & _
                "            [parSymbol] Text, [parCountry] Text," & _
                "            [parExchange] Text, [parSymbolType] Int," & _
                "            [parDate] Date; " & _
            "Delete From [" & SQLFixup(HIST_NOTIFICATIONS_TABLE) & "]" & _
              " Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND" & _
                    "       [Symbol] = [parSymbol] AND [Country] = [parCountry] AND" & _
                    "       [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] AND" & _
                    "       [Date] = [parDate];"

        sHistDel = sSQL

        ' Brokerage-wide delete: its only parameter is parBrokerage, which RemoveAll binds to
        ' msBroker.
        sSQL = _
            "Parameters" & _
                " [parBrokerage] Text; " & _
            "Delete From [" & SQLFixup(OPEN_NOTIFICATIONS_TABLE) & "]" & _
              " Where [Brokerage] = [parBrokerage];"

        sClearOpenAll = sSQL

        sSQL = _
            "Parameters" & _
                " [parBrokerage] Text; " & _
            "Delete From [" & SQLFixup(HIST_NOTIFICATIONS_TABLE) & "]" & _
              " Where [Brokerage] = [parBrokerage];"

        sClearHistAll = sSQL

        ' By-account delete: two parameters, matching the two that RemoveAllByAccount binds.
        sSQL = _
            "Parameters" & _
                " [parBrokerage] Text," & _
                " [parAccountName] Text; " & _
            "Delete From [" & SQLFixup(OPEN_NOTIFICATIONS_TABLE) & "]" & _
              " Where [Brokerage] = [parBrokerage] AND" & _
                    " [AccountName] = [parAccountName];"


        sOpenForAccount = sSQL

        sSQL = _
            "Parameters" & _
                " [parBrokerage] Text," & _
                " [parAccountName] Text; " & _
            "Delete From [" & SQLFixup(HIST_NOTIFICATIONS_TABLE) & "]" & _
              " Where [Brokerage] = [parBrokerage] AND" & _
                    " [AccountName] = [parAccountName];"

        sHistForAccount = sSQL

        ' Each name is table plus suffix, and all six must stay in step with the list in
        ' ClearQueryDefs and with the names looked up by the remove methods.
        moBrokerageDB.CreateQueryDef(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, _
                                     sOpenDel)
        moBrokerageDB.CreateQueryDef(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, _
                                     sHistDel)
        moBrokerageDB.CreateQueryDef(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, _
                                     sClearOpenAll)
        moBrokerageDB.CreateQueryDef(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, _
                                     sClearHistAll)
        moBrokerageDB.CreateQueryDef(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                                     sOpenForAccount)
        moBrokerageDB.CreateQueryDef(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                                     sHistForAccount)

    End Sub

    ''' <summary>
    ''' Deletes from the database any stored query whose name equals one of the six names this class
    ''' creates, compared without regard to case.
    ''' </summary>
    Private Sub ClearQueryDefs()

        Dim lIdx As Integer

        lIdx = 0

        ' Count is read again on every pass because each delete shrinks the collection.
        Do While lIdx < moBrokerageDB.QueryDefs.Count
            ' Or (not OrElse) evaluates all six comparisons, which only costs time; any single
            ' match is enough to delete.
            If StrComp(moBrokerageDB.QueryDefs(lIdx).Name, _
                       OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, _
                       CompareMethod.Text) = 0 _
              Or StrComp(moBrokerageDB.QueryDefs(lIdx).Name, _
                         HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE, _
                         CompareMethod.Text) = 0 _
              Or StrComp(moBrokerageDB.QueryDefs(lIdx).Name, _
                         OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, _
                         CompareMethod.Text) = 0 _
              Or StrComp(moBrokerageDB.QueryDefs(lIdx).Name, _
                         HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_ALL, _
                         CompareMethod.Text) = 0 _
              Or StrComp(moBrokerageDB.QueryDefs(lIdx).Name, _
                         OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                         CompareMethod.Text) = 0 _
              Or StrComp(moBrokerageDB.QueryDefs(lIdx).Name, _
                         HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, _
                         CompareMethod.Text) = 0 Then
                ' The index is not advanced after a delete because the next query shifts into this
                ' slot; e.g. with three queries where index 0 matches, the former index 1 is
                ' checked next at index 0.
                moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(lIdx).Name)
            Else
                ' Advances only past a query this class does not own.
                lIdx += 1
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Works as an upsert: the stored exact-key delete runs first, then any row still matching the
    ''' key is deleted, and a fresh row is added with every column taken from the notification.
    ''' </summary>
    Private Sub InsertOpenNotification(ByVal oNotification As IOrderNotification)

        Dim oRs As dao.Recordset
        Dim sSQL As String

        Const sPROC As String = "InsertOpenNotification"

        'delete any previous instances of this notification
        RemoveOpenNotification(oNotification)

        ' String values go through SQLFixup inside quotes, SymbolType goes in as a bare number via
        ' CInt, and Date is wrapped in # delimiters using the DateFormatToUS text.
        sSQL = "Select * From [OpenNotifications]" & _
                " Where [Brokerage] = '" & SQLFixup(msBroker) & "'" & _
                " AND       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "'" & _
                " AND       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "'" & _
                " AND       [Country] = '" & SQLFixup(oNotification.Country) & "'" & _
                " AND       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "'" & _
                " AND       [SymbolType] = " & CInt(oNotification.SymbolType) & _
                " AND       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        ' A dynaset is used because Delete and AddNew need an updatable recordset, which a
        ' forward-only one is not.
        oRs = moBrokerageDB.OpenRecordset(sSQL, _
                                          dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        ' After RemoveOpenNotification this usually finds nothing; when it does find a row, only
        ' the current (first) matching row is deleted.
        If Not oRs.EOF Then
            oRs.Delete()
        End If

        ' AddNew starts a new row in the recordset's buffer; its values are written to the table
        ' only by the Update call that follows.
        oRs.AddNew()

        'in case we didn't find an existing record to delete,
        'i.e., we're just adding a new record...
        'add the composite key values to the new record:
        oRs.Fields("Brokerage").Value = msBroker
        ' Key columns are set explicitly, since a row created with AddNew starts with none of the
        ' filter's values.
        oRs.Fields("AccountName").Value = oNotification.AccountName
        oRs.Fields("Symbol").Value = oNotification.Symbol
        oRs.Fields("Country").Value = oNotification.Country
        oRs.Fields("Exchange").Value = oNotification.Exchange
        oRs.Fields("SymbolType").Value = oNotification.SymbolType
        oRs.Fields("Periodicity").Value = oNotification.Periodicity
        oRs.Fields("Compression").Value = oNotification.Compression
        ' The date is stored as the DateFormatToUS result, the same conversion used for matching
        ' in the SELECT and the delete parameter, so a later lookup compares like with like.
        oRs.Fields("Date").Value = DateFormatToUS(oNotification.Date)
        oRs.Fields("LossStopLevel").Value = oNotification.LossStopLevel
        oRs.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
        oRs.Fields("Acknowledged").Value = oNotification.Acknowledged

        ' Commits the added row; an exception here skips to the Finally, leaving the earlier
        ' delete already done.
        oRs.Update(dao.UpdateCriteriaEnum.dbCriteriaKey, False)

        System.Diagnostics.Debug.Assert(True)
        Finally
        ' The recordset is opened outside the Try, so if OpenRecordset throws there is nothing to
        ' close and the error goes to Insert's Catch.
        oRs.Close()
        End Try
        oRs = Nothing

    End Sub

    ''' <summary>
    ''' Mirrors InsertOpenNotification against HistoricalNotifications, including the
    ''' delete-then-add order; changes to one should be made to both.
    ''' </summary>
    Private Sub InsertHistoricalNotification(ByVal oNotification As IOrderNotification)

        Dim oRs As dao.Recordset
        Dim sSQL As String

        Const sPROC As String = "InsertHistoricalNotification"

        'delete any previous instances of this notification
        RemoveHistoricalNotification(oNotification)

        ' Same seven-column key filter as the open-table version, so each key has at most one row
        ' after the insert.
        sSQL = "Select * From [HistoricalNotifications]" & _
                " Where [Brokerage] = '" & SQLFixup(msBroker) & "'" & _
                " AND       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "'" & _
                " AND       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "'" & _
                " AND       [Country] = '" & SQLFixup(oNotification.Country) & "'" & _
                " AND       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "'" & _
                " AND       [SymbolType] = " & CInt(oNotification.SymbolType) & _
                " AND       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        oRs = moBrokerageDB.OpenRecordset(sSQL, _
                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If Not oRs.EOF Then
            oRs.Delete()
        End If

        oRs.AddNew()

        'in case we didn't find an existing record to delete,
        'i.e., we're just adding a new record...
        'add the composite key values to the new record:
        oRs.Fields("Brokerage").Value = msBroker
        oRs.Fields("AccountName").Value = oNotification.AccountName
        oRs.Fields("Symbol").Value = oNotification.Symbol
        oRs.Fields("Country").Value = oNotification.Country
        oRs.Fields("Exchange").Value = oNotification.Exchange
        oRs.Fields("SymbolType").Value = oNotification.SymbolType
        oRs.Fields("Periodicity").Value = oNotification.Periodicity
        oRs.Fields("Compression").Value = oNotification.Compression
        oRs.Fields("Date").Value = DateFormatToUS(oNotification.Date)
        oRs.Fields("LossStopLevel").Value = oNotification.LossStopLevel
        oRs.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
        oRs.Fields("Acknowledged").Value = oNotification.Acknowledged

        ' Commits the new historical row; errors propagate through the Finally to Insert's Catch.
        oRs.Update(dao.UpdateCriteriaEnum.dbCriteriaKey, False)

        System.Diagnostics.Debug.Assert(True)
        Finally
        oRs.Close()
        End Try
        oRs = Nothing

    End Sub

    ''' <summary>
    ''' Edits in place only when a row with the notification's key exists; a missing row is left
    ''' missing rather than inserted.
    ''' </summary>
    Private Sub UpdateOpenNotification(ByVal oNotification As IOrderNotification)

        Dim oRs As dao.Recordset
        Dim sSQL As String

        Const sPROC As String = "UpdateOpenNotification"

        sSQL = "Select * From [OpenNotifications]" & _
                " Where [Brokerage] = '" & SQLFixup(msBroker) & "'" & _
                " AND       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "'" & _
                " AND       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "'" & _
                " AND       [Country] = '" & SQLFixup(oNotification.Country) & "'" & _
                " AND       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "'" & _
                " AND       [SymbolType] = " & CInt(oNotification.SymbolType) & _
                " AND       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        oRs = moBrokerageDB.OpenRecordset(sSQL, _
                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If Not oRs.EOF Then
            ' Edit loads the current row into the edit buffer; the key columns are written back
            ' with the same values they were matched on, so only Periodicity, Compression, the
            ' stop levels and Acknowledged actually change.
            oRs.Edit()

            oRs.Fields("Brokerage").Value = msBroker
            oRs.Fields("AccountName").Value = oNotification.AccountName
            oRs.Fields("Symbol").Value = oNotification.Symbol
            oRs.Fields("Country").Value = oNotification.Country
            oRs.Fields("Exchange").Value = oNotification.Exchange
            oRs.Fields("SymbolType").Value = oNotification.SymbolType
            oRs.Fields("Periodicity").Value = oNotification.Periodicity
            oRs.Fields("Compression").Value = oNotification.Compression
            oRs.Fields("Date").Value = DateFormatToUS(oNotification.Date)
            oRs.Fields("LossStopLevel").Value = oNotification.LossStopLevel
            oRs.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
            oRs.Fields("Acknowledged").Value = oNotification.Acknowledged

            ' Saves the edited row; when the recordset was empty this branch is skipped and the
            ' table is unchanged.
            oRs.Update(dao.UpdateCriteriaEnum.dbCriteriaKey, False)
        End If

        System.Diagnostics.Debug.Assert(True)
        Finally
        ' Closes on both paths, but as in the insert methods an OpenRecordset failure happens
        ' before the Try and skips this.
        oRs.Close()
        End Try
        oRs = Nothing

    End Sub

    ''' <summary>
    ''' Mirrors UpdateOpenNotification against HistoricalNotifications and likewise never adds a
    ''' row.
    ''' </summary>
    Private Sub UpdateHistoricalNotification(ByVal oNotification As IOrderNotification)

        Dim oRs As dao.Recordset
        Dim sSQL As String

        Const sPROC As String = "UpdateHistoricalNotification"

        sSQL = "Select * From [HistoricalNotifications]" & _
                " Where [Brokerage] = '" & SQLFixup(msBroker) & "'" & _
                " AND       [AccountName] = '" & SQLFixup(oNotification.AccountName) & "'" & _
                " AND       [Symbol] = '" & SQLFixup(oNotification.Symbol) & "'" & _
                " AND       [Country] = '" & SQLFixup(oNotification.Country) & "'" & _
                " AND       [Exchange] = '" & SQLFixup(oNotification.Exchange) & "'" & _
                " AND       [SymbolType] = " & CInt(oNotification.SymbolType) & _
                " AND       [Date] = #" & DateFormatToUS(oNotification.Date) & "#"

        oRs = moBrokerageDB.OpenRecordset(sSQL, _
                      dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If Not oRs.EOF Then
            ' Same edit sequence as the open-table version: key columns rewritten unchanged, the
            ' remaining columns replaced from the notification.
            oRs.Edit()

            oRs.Fields("Brokerage").Value = msBroker
            oRs.Fields("AccountName").Value = oNotification.AccountName
            oRs.Fields("Symbol").Value = oNotification.Symbol
            oRs.Fields("Country").Value = oNotification.Country
            oRs.Fields("Exchange").Value = oNotification.Exchange
            oRs.Fields("SymbolType").Value = oNotification.SymbolType
            oRs.Fields("Periodicity").Value = oNotification.Periodicity
            oRs.Fields("Compression").Value = oNotification.Compression
            oRs.Fields("Date").Value = DateFormatToUS(oNotification.Date)
            oRs.Fields("LossStopLevel").Value = oNotification.LossStopLevel
            oRs.Fields("ProfitStopLevel").Value = oNotification.ProfitStopLevel
            oRs.Fields("Acknowledged").Value = oNotification.Acknowledged

            oRs.Update(dao.UpdateCriteriaEnum.dbCriteriaKey, False)
        End If

        System.Diagnostics.Debug.Assert(True)
        Finally
        oRs.Close()
        End Try
        oRs = Nothing

    End Sub

    ''' <summary>
    ''' Runs the stored exact-key delete for the open table; when no row matches, Execute deletes
    ''' nothing and raises no error.
    ''' </summary>
    Private Sub RemoveOpenNotification(ByVal oNotification As IOrderNotification)

        Dim oQD As dao.QueryDef
        Const sPROC As String = "RemoveOpenNotification"

        ' This check is what guards the public Remove, which calls this method without testing the
        ' database itself.
        If moBrokerageDB Is Nothing Then Exit Sub

        ' The QueryDefs lookup throws if SetupQueryDefs did not create this name, for example
        ' after the query was deleted outside this class.
        oQD = moBrokerageDB.QueryDefs(OPEN_NOTIFICATIONS_TABLE & QUERYDEF_DELETE)
        oQD.Parameters("parBrokerage").Value = msBroker
        oQD.Parameters("parAccountName").Value = oNotification.AccountName
        oQD.Parameters("parSymbol").Value = oNotification.Symbol
        oQD.Parameters("parCountry").Value = oNotification.Country
        oQD.Parameters("parExchange").Value = oNotification.Exchange
        ' The enum value is bound to the Int parameter declared for parSymbolType in the stored
        ' query.
        oQD.Parameters("parSymbolType").Value = oNotification.SymbolType
        ' The date is bound in DateFormatToUS form, the same form the insert methods write, so the
        ' delete matches rows this class stored.
        oQD.Parameters("parDate").Value = DateFormatToUS(oNotification.Date)

        oQD.Execute()

    End Sub

    ''' <summary>
    ''' Historical counterpart of RemoveOpenNotification, using the HistoricalNotifications
    ''' exact-key query with the same seven parameters.
    ''' </summary>
    Private Sub RemoveHistoricalNotification(ByVal oNotification As IOrderNotification)

        Dim oQD As dao.QueryDef
        Const sPROC As String = "RemoveHistoricalNotification"

        If moBrokerageDB Is Nothing Then Exit Sub

        oQD = moBrokerageDB.QueryDefs(HIST_NOTIFICATIONS_TABLE & QUERYDEF_DELETE)
        oQD.Parameters("parBrokerage").Value = msBroker
        oQD.Parameters("parAccountName").Value = oNotification.AccountName
        oQD.Parameters("parSymbol").Value = oNotification.Symbol
        oQD.Parameters("parCountry").Value = oNotification.Country
        oQD.Parameters("parExchange").Value = oNotification.Exchange
        oQD.Parameters("parSymbolType").Value = oNotification.SymbolType
        oQD.Parameters("parDate").Value = DateFormatToUS(oNotification.Date)

        oQD.Execute()

    End Sub

End Class
