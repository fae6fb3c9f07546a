' Stores and reloads trading positions for one brokerage in a DAO database, with each position
' kept as a serialized binary blob in an open table or a historical table. The constructor stores
' the broker and database and recreates six stored delete queries. The public load, insert, update
' and remove methods rely on those queries, and on temporary parameterized queries, always
' filtered by that broker. A separate grouping table holds a text label for open positions, keyed
' by account, symbol, country, exchange and symbol type. LoadOpenPositions reads that label back
' into each position, and SetAndSaveGrouping, RemoveOpenPosition and RemoveAllByAccount change it.
Imports System.IO
Imports ZenveLor
Imports dao
Imports VelnoMex

Public Class CPositionDatabase
    Implements IDisposable

    ' Open position table/querydef names
    Private Const OPEN_POSITIONS_TABLE As String = "OpenPositions"
    Private Const OPEN_POSITIONS_GROUPING_TABLE As String = "OpenPositionsGrouping"
    Private Const HIST_POSITIONS_TABLE As String = "HistoricalPositions"
    ''' <summary>
    ''' Each suffix is appended to a table name to form a stored query name. For example,
    ''' "OpenPositions" &amp; "_DELETE_BY_ACCOUNT" gives "OpenPositions_DELETE_BY_ACCOUNT", and that
    ''' name must match between SetupQueryDefs, ClearQueryDefs and the callers.
    ''' </summary>
    Private Const QUERYDEF_DELETE As String = "_DELETE"
    Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"
    Private Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT"

    ''' <summary>
    ''' Bound to the Brokerage column or parameter in every query and insert, so several brokerages
    ''' can share the same tables without seeing each other's rows.
    ''' </summary>
    Private msBroker As String
    ''' <summary>
    ''' Owned by the caller. The public methods that check this for Nothing return silently once
    ''' Dispose has cleared it.
    ''' </summary>
    Private moBrokerageDB As dao.Database

    ''' <summary>
    ''' The tables of sBroker in oBrokerageDB; the stored delete queries are made again.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As dao.Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        ' Runs before any other method, so the stored delete queries exist by the time Remove,
        ' RemoveAll or RemoveAllByAccount look them up by name. The database must not be Nothing
        ' here, because SetupQueryDefs uses it without a check.
        SetupQueryDefs()
    End Sub

#Region " IDisposable Interface "
    ''' <summary>
    ''' Only drops the reference and suppresses finalization. The database itself is not closed
    ''' here, because the caller that passed it in still owns it.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            moBrokerageDB = Nothing
            GC.SuppressFinalize(Me)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Replaces the contents of colPositions with every open position stored for this broker. Each
    ''' position also gets its grouping label from the grouping table.
    ''' </summary>
    Public Sub LoadOpenPositions(ByVal colPositions As IPositionCollection)
        Dim bfr As BinaryReader
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrOpenPositions As dao.Recordset
        Dim oPositionMgr As IPositionManager
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub
            If colPositions Is Nothing Then Exit Sub

            ' The collection is emptied before the query runs. If an error is caught partway
            ' through, the collection holds only the rows read so far.
            colPositions.ClearPositions()

            sSQL = "Parameters [parBrokerage] Text; Select [PositionData] From [" & OPEN_POSITIONS_TABLE & "] Where [Brokerage] = [parBrokerage]"
            ' An empty name makes a temporary QueryDef that is not saved in the database. The
            ' broker is passed as a parameter rather than joined into the SQL text.
            oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            dscrOpenPositions = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenForwardOnly)
            Do While Not dscrOpenPositions.EOF
                bfr = CDBUtils.ReadBinaryData(dscrOpenPositions.Fields("PositionData"))
                ' A row whose blob yields no reader is skipped, and the loop moves on to the next
                ' row.
                If bfr IsNot Nothing Then
                    oPositionMgr = New CPositionManager
                    oPositionMgr.FromBinary(bfr)
                    ' Grouping lives in its own table, so it is looked up after deserializing,
                    ' once the symbol, account, country, exchange and type fields are known.
                    LoadGrouping(oPositionMgr)
                    colPositions.AddPosition(oPositionMgr)
                    bfr.Close()
                End If

                dscrOpenPositions.MoveNext()
            Loop
            dscrOpenPositions.Close()
            dscrOpenPositions = Nothing
            oQueryDef.Close()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadOpenPositions but reads the historical table. No grouping is loaded, because
    ''' groupings are kept only for open positions.
    ''' </summary>
    Public Sub LoadHistPositions(ByVal colPositions As IPositionHistCollection)
        Dim bfr As BinaryReader
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrHistoricalPositions As dao.Recordset
        Dim oPositionMgr As IPositionManager
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub
            If colPositions Is Nothing Then Exit Sub

            colPositions.ClearPositions()

            sSQL = "Parameters [parBrokerage] Text; Select [PositionData] From [" & HIST_POSITIONS_TABLE & "] Where [Brokerage] = [parBrokerage]"
            oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            dscrHistoricalPositions = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenForwardOnly)
            Do While Not dscrHistoricalPositions.EOF
                bfr = CDBUtils.ReadBinaryData(dscrHistoricalPositions.Fields("PositionData"))
                If bfr IsNot Nothing Then
                    oPositionMgr = New CPositionManager
                    oPositionMgr.FromBinary(bfr)
                    colPositions.AddPosition(oPositionMgr)
                    bfr.Close()
                End If

                dscrHistoricalPositions.MoveNext()
            Loop
            dscrHistoricalPositions.Close()
            dscrHistoricalPositions = Nothing
            oQueryDef.Close()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Routes to the historical or open insert. In both cases an existing row with the same broker
    ''' and ID is replaced rather than duplicated.
    ''' </summary>
    Public Sub Insert(ByVal oPositionMgr As IPositionManager, ByVal bHistorical As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If bHistorical Then
                InsertHistoricalPosition(oPositionMgr)
            Else
                InsertOpenPosition(oPositionMgr)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Routes to the historical or open update. If no row with this ID exists, nothing is written
    ''' and no row is added.
    ''' </summary>
    Public Sub Update(ByVal oPositionMgr As IPositionManager, ByVal bHistorical As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If bHistorical Then
                UpdateHistoricalPosition(oPositionMgr)
            Else
                UpdateOpenPosition(oPositionMgr)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Routes to the historical or open delete by ID. For open positions this also deletes the
    ''' matching grouping row.
    ''' </summary>
    Public Sub Remove(ByVal oPositionMgr As IPositionManager, ByVal bHistorical As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If bHistorical Then
                RemoveHistoricalPosition(oPositionMgr)
            Else
                RemoveOpenPosition(oPositionMgr)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all open and historical rows of this broker whose AccountName matches, using the
    ''' stored by-account queries, and then deletes that account's grouping rows.
    ''' </summary>
    Public Sub RemoveAllByAccount(ByVal sAccountName As String)
        Dim oQueryDef As QueryDef
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            oQueryDef = moBrokerageDB.QueryDefs(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            oQueryDef.Parameters("parAccountName").Value = sAccountName
            oQueryDef.Execute()
            oQueryDef.Close()

            oQueryDef = moBrokerageDB.QueryDefs(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            oQueryDef.Parameters("parAccountName").Value = sAccountName
            oQueryDef.Execute()
            oQueryDef.Close()

            ' Grouping rows have no ID, so they are deleted per account with their own query
            ' rather than through the stored queries.
            RemoveAllOpenPositionGroupings(sAccountName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all open and historical rows for this broker through the stored delete-all queries.
    ''' The grouping table is not touched here.
    ''' </summary>
    Public Sub RemoveAll()
        Dim oQueryDef As QueryDef
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            oQueryDef = moBrokerageDB.QueryDefs(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_ALL)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            oQueryDef.Execute()

            oQueryDef = moBrokerageDB.QueryDefs(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_ALL)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            oQueryDef.Execute()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the SQL for the six stored queries: delete by ID, delete all, and delete by account,
    ''' each for the open and the historical table. Every query takes parBrokerage; the others also
    ''' take parID or parAccountName.
    ''' </summary>
    Private Sub SetupQueryDefs()
        Dim sSQLOpenPositionsDelete As String
        Dim sSQLHistPositionsDelete As String
        Dim sSQLOpenPositionsDeleteAll As String
        Dim sSQLHistPositionsDeleteAll As String
        Dim sSQLOpenPositionsDeleteByAccount As String
        Dim sSQLHistPositionsDeleteByAccount As String

        ' Existing queries with these names are deleted first, so that CreateQueryDef does not
        ' fail on a name that is already present in the database.
        ClearQueryDefs()

        sSQLOpenPositionsDelete = "Parameters [parBrokerage] Text, [parID] Text;" & _
                                  " Delete" & _
                                  " From [" & SQLFixup(OPEN_POSITIONS_TABLE) & "]" & _
                                  " Where [Brokerage] = [parBrokerage]" & _
                                  " AND [ID] = [parID];"
        sSQLHistPositionsDelete = "Parameters [parBrokerage] Text, [parID] Text;" & _
                                  " Delete" & _
                                  " From [" & SQLFixup(HIST_POSITIONS_TABLE) & "]" & _
                                  " Where [Brokerage] = [parBrokerage]" & _
                                  " AND [ID] = [parID];"
        sSQLOpenPositionsDeleteAll = "Parameters [parBrokerage] Text;" & _
                                     " Delete" & _
                                     " From [" & SQLFixup(OPEN_POSITIONS_TABLE) & "]" & _
                                     " Where [Brokerage] = [parBrokerage];"
        sSQLHistPositionsDeleteAll = "Parameters [parBrokerage] Text;" & _
                                     " Delete" & _
                                     " From [" & SQLFixup(HIST_POSITIONS_TABLE) & "]" & _
                                     " Where [Brokerage] = [parBrokerage];"
        sSQLOpenPositionsDeleteByAccount = "Parameters [parBrokerage] Text, [parAccountName] Text;" & _
                                           " Delete" & _
                                           " From [" & SQLFixup(OPEN_POSITIONS_TABLE) & "]" & _
                                           " Where [Brokerage] = [parBrokerage]" & _
                                           " AND [AccountName] = [parAccountName];"
        sSQLHistPositionsDeleteByAccount = "Parameters [parBrokerage] Text, [parAccountName] Text;" & _
                                           " Delete" & _
                                           " From [" & SQLFixup(HIST_POSITIONS_TABLE) & "]" & _
                                           " Where [Brokerage] = [parBrokerage]" & _
                                           " AND [AccountName] = [parAccountName];"

        ' A named CreateQueryDef saves the query in the database, which is why the remove methods
        ' can fetch it later through QueryDefs by name.
        moBrokerageDB.CreateQueryDef(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE, sSQLOpenPositionsDelete)
        moBrokerageDB.CreateQueryDef(HIST_POSITIONS_TABLE & QUERYDEF_DELETE, sSQLHistPositionsDelete)
        moBrokerageDB.CreateQueryDef(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, sSQLOpenPositionsDeleteAll)
        moBrokerageDB.CreateQueryDef(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, sSQLHistPositionsDeleteAll)
        moBrokerageDB.CreateQueryDef(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, sSQLOpenPositionsDeleteByAccount)
        moBrokerageDB.CreateQueryDef(HIST_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, sSQLHistPositionsDeleteByAccount)
    End Sub
    ''' <summary>
    ''' Deletes any stored query whose name matches one of the six names, comparing without regard
    ''' to case.
    ''' </summary>
    Private Sub ClearQueryDefs()
        Dim i As Integer

        i = 0
        Do While i < moBrokerageDB.QueryDefs.Count
            If (StrComp(moBrokerageDB.QueryDefs(i).Name, OPEN_POSITIONS_TABLE & QUERYDEF_DELETE, CompareMethod.Text) = 0) Or _
               (StrComp(moBrokerageDB.QueryDefs(i).Name, HIST_POSITIONS_TABLE & QUERYDEF_DELETE, CompareMethod.Text) = 0) Or _
               (StrComp(moBrokerageDB.QueryDefs(i).Name, OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0) Or _
               (StrComp(moBrokerageDB.QueryDefs(i).Name, HIST_POSITIONS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0) Or _
               (StrComp(moBrokerageDB.QueryDefs(i).Name, OPEN_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0) Or _
               (StrComp(moBrokerageDB.QueryDefs(i).Name, HIST_POSITIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0) Then
                ' After a delete, the following items shift down one place, so i is not advanced.
                ' For example, if the items at 0 and 1 both match, deleting item 0 moves the old
                ' item 1 to index 0, and it is checked on the next pass.
                moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(i).Name)
            Else
                i += 1
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Writes a new row holding the broker, ID, account name and serialized position. The removal
    ''' first also deletes this position's grouping row through RemoveOpenPosition, so a grouping
    ''' has to be saved again afterwards if it is still needed.
    ''' </summary>
    Private Sub InsertOpenPosition(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrPosition As dao.Recordset
        Dim msBinary As MemoryStream
        Dim bfr As BinaryWriter


        ' Remove any existing entry for this position
        RemoveOpenPosition(oPositionMgr)

        sSQL = "Parameters [parBrokerage] Text, [parID] Text;" & _
               " Select * From [" & OPEN_POSITIONS_TABLE & "]" & _
               " Where [Brokerage] = [parBrokerage]" & _
               " AND       [ID] = [parID]"
        oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parID").Value = oPositionMgr.ID
        ' Because the row was just removed, this dynaset is normally empty. It is opened only to
        ' get an updatable recordset on the table for AddNew.
        dscrPosition = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)

        msBinary = New MemoryStream
        bfr = New BinaryWriter(msBinary)
        ' The position is serialized into the memory stream, and AppendBinaryData then copies that
        ' stream into the PositionData field.
        oPositionMgr.ToBinary(bfr)
        dscrPosition.AddNew()
        dscrPosition.Fields("Brokerage").Value = msBroker
        dscrPosition.Fields("ID").Value = oPositionMgr.ID
        dscrPosition.Fields("AccountName").Value = oPositionMgr.AccountName
        CDBUtils.AppendBinaryData(msBinary, dscrPosition.Fields("PositionData"))
        ' The arguments are the default update type and Force = False, so the record is saved as a
        ' regular update.
        dscrPosition.Update(, False)
        ' Closing the writer also closes the memory stream beneath it, so this must come after the
        ' blob has been copied into the field.
        bfr.Close()

        dscrPosition.Close()
        dscrPosition = Nothing
        oQueryDef.Close()
    End Sub
    ''' <summary>
    ''' Same steps as InsertOpenPosition against the historical table. The earlier removal here does
    ''' not touch the grouping table.
    ''' </summary>
    Private Sub InsertHistoricalPosition(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrPosition As dao.Recordset
        Dim msBinary As MemoryStream
        Dim bfr As BinaryWriter


        ' Remove any existing entry for this position
        RemoveHistoricalPosition(oPositionMgr)

        sSQL = "Parameters [parBrokerage] Text, [parID] Text;" & _
               " Select * From [" & HIST_POSITIONS_TABLE & "]" & _
               " Where [Brokerage] = [parBrokerage]" & _
               " AND       [ID] = [parID]"
        oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parID").Value = oPositionMgr.ID
        dscrPosition = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)

        msBinary = New MemoryStream
        bfr = New BinaryWriter(msBinary)
        oPositionMgr.ToBinary(bfr)
        dscrPosition.AddNew()
        dscrPosition.Fields("Brokerage").Value = msBroker
        dscrPosition.Fields("ID").Value = oPositionMgr.ID
        dscrPosition.Fields("AccountName").Value = oPositionMgr.AccountName
        CDBUtils.AppendBinaryData(msBinary, dscrPosition.Fields("PositionData"))
        dscrPosition.Update(, False)
        bfr.Close()

        dscrPosition.Close()
        dscrPosition = Nothing
        oQueryDef.Close()
    End Sub
    ''' <summary>
    ''' Rewrites only the PositionData blob of the existing row. The Brokerage, ID and AccountName
    ''' columns keep their stored values even if the position's account name has changed.
    ''' </summary>
    Private Sub UpdateOpenPosition(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrPosition As dao.Recordset
        Dim msBinary As MemoryStream
        Dim bfr As BinaryWriter


        sSQL = "Parameters [parBrokerage] Text, [parID] Text;" & _
               " Select [PositionData] From [" & OPEN_POSITIONS_TABLE & "]" & _
               " Where [Brokerage] = [parBrokerage]" & _
               " AND       [ID] = [parID]"
        oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parID").Value = oPositionMgr.ID
        dscrPosition = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
        ' An empty recordset means no row with this broker and ID exists. In that case the method
        ' writes nothing and does not fall back to an insert.
        If Not dscrPosition.EOF Then
            msBinary = New MemoryStream
            bfr = New BinaryWriter(msBinary)
            oPositionMgr.ToBinary(bfr)
            dscrPosition.Edit()
            CDBUtils.AppendBinaryData(msBinary, dscrPosition.Fields("PositionData"))
            dscrPosition.Update(, False)
            bfr.Close()
        End If

        dscrPosition.Close()
        dscrPosition = Nothing
        oQueryDef.Close()
    End Sub
    Private Sub UpdateHistoricalPosition(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrPosition As dao.Recordset
        Dim msBinary As MemoryStream
        Dim bfr As BinaryWriter


        sSQL = "Parameters [parBrokerage] Text, [parID] Text;" & _
               " Select [PositionData] From [" & HIST_POSITIONS_TABLE & "]" & _
               " Where [Brokerage] = [parBrokerage]" & _
               " AND       [ID] = [parID]"
        oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parID").Value = oPositionMgr.ID
        dscrPosition = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenDynaset)
        If Not dscrPosition.EOF Then
            msBinary = New MemoryStream
            bfr = New BinaryWriter(msBinary)
            oPositionMgr.ToBinary(bfr)
            dscrPosition.Edit()
            CDBUtils.AppendBinaryData(msBinary, dscrPosition.Fields("PositionData"))
            dscrPosition.Update(, False)
            bfr.Close()
        End If

        dscrPosition.Close()
        dscrPosition = Nothing
        oQueryDef.Close()
    End Sub

    ''' <summary>
    ''' Has no error handler of its own, so failures reach the public caller's handler. The database
    ''' check protects the insert path that calls this first.
    ''' </summary>
    Private Sub RemoveOpenPosition(ByVal oPositionMgr As IPositionManager)
        Dim oQueryDef As QueryDef

        If moBrokerageDB Is Nothing Then Exit Sub

        ' The grouping row is keyed by account, symbol, country, exchange and type rather than by
        ' ID. Any other open position with the same key loses its grouping row too.
        RemoveOpenPositionGrouping(oPositionMgr)

        oQueryDef = moBrokerageDB.QueryDefs(OPEN_POSITIONS_TABLE & QUERYDEF_DELETE)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parID").Value = oPositionMgr.ID
        oQueryDef.Execute()
    End Sub
    ''' <summary>
    ''' Deletes only from the historical table through the stored query. Historical positions have
    ''' no grouping rows.
    ''' </summary>
    Private Sub RemoveHistoricalPosition(ByVal oPositionMgr As IPositionManager)
        Dim oQueryDef As QueryDef

        If moBrokerageDB Is Nothing Then Exit Sub

        oQueryDef = moBrokerageDB.QueryDefs(HIST_POSITIONS_TABLE & QUERYDEF_DELETE)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parID").Value = oPositionMgr.ID
        oQueryDef.Execute()
    End Sub

    ''' <summary>
    ''' Sets oPositionMgr.Grouping from the grouping table, or to an empty string when no row
    ''' matches the key. Unlike the other public loaders, it does not check the database reference
    ''' for Nothing.
    ''' </summary>
    Public Sub LoadGrouping(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim dscrOpenPositionsGrouping As dao.Recordset
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' SymbolType is joined into the SQL text as a literal through CStr. Every other key
            ' value is bound as a parameter.
            sSQL = "Parameters [parBrokerage] Text, [parAccountName] Text, [parSymbol] Text, [parCountry] Text, [parExchange] Text;" & _
                    " SELECT [Grouping] FROM [" & OPEN_POSITIONS_GROUPING_TABLE & "] WHERE [Brokerage] = [parBrokerage]" & _
                    " AND       [AccountName] = [parAccountName]" & _
                    " AND       [Symbol] = [parSymbol]" & _
                    " AND       [Country] = [parCountry]" & _
                    " AND       [Exchange] = [parExchange]" & _
                    " AND       [SymbolType] = " & CStr(oPositionMgr.SymbolType)
            oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            oQueryDef.Parameters("parAccountName").Value = oPositionMgr.AccountName
            oQueryDef.Parameters("parSymbol").Value = oPositionMgr.Symbol
            oQueryDef.Parameters("parCountry").Value = oPositionMgr.Country
            oQueryDef.Parameters("parExchange").Value = oPositionMgr.Exchange
            dscrOpenPositionsGrouping = oQueryDef.OpenRecordset(RecordsetTypeEnum.dbOpenForwardOnly)

            ' With a forward-only recordset, only the first matching row is read. If several rows
            ' share the key, the others are ignored.
            If Not dscrOpenPositionsGrouping.EOF Then
                oPositionMgr.Grouping = dscrOpenPositionsGrouping.Fields("Grouping").Value
            Else
                oPositionMgr.Grouping = ""
            End If
            dscrOpenPositionsGrouping.Close()
            oQueryDef.Close()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Decides the grouping label from the trade plan and stores it for the open position. sBroker
    ''' is used only in the trade plan calls; the saved row uses the broker given to the
    ''' constructor.
    ''' </summary>
    Public Sub SetAndSaveGrouping(ByVal sBroker As String, ByVal oTradePlanManager As ITradePlanManager, ByVal oPositionMgr As IPositionManager, ByVal oPosition As IPosition)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Basket is tested before throttle, so a trade that qualifies as both becomes
            ' "BASKET:" plus its basket ID, for example "BASKET:" & "7" gives "BASKET:7". A trade
            ' that is neither gets an empty grouping.
            If oTradePlanManager.IsBasketTrade(sBroker, oPosition) Then
                oPositionMgr.Grouping = "BASKET:" & oTradePlanManager.GetBasketID(sBroker, oPosition)
            ElseIf oTradePlanManager.IsThrottleTrade(sBroker, oPosition) Then
                oPositionMgr.Grouping = "THROTTLE:" & oTradePlanManager.GetThrottleID(sBroker, oPosition)
            Else
                oPositionMgr.Grouping = ""
            End If
            ' Replaces any earlier row for the same key; an empty grouping leaves no row.
            RemoveOpenPositionGrouping(oPositionMgr)
            If oPositionMgr.Grouping <> "" Then InsertOpenPositionGrouping(oPositionMgr)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one grouping row with the position's key fields and label. It does not delete an
    ''' existing row first, so a direct call for a key that already has a row adds a second one;
    ''' SetAndSaveGrouping removes the old row before calling this.
    ''' </summary>
    Public Sub InsertOpenPositionGrouping(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            sSQL = "Parameters [parBrokerage] Text, [parAccountName] Text, [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parGrouping] Text;" & _
                    " INSERT INTO [" & OPEN_POSITIONS_GROUPING_TABLE & "] ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType], [Grouping])" & _
                    " VALUES ( [parBrokerage], [parAccountName], [parSymbol], [parCountry], [parExchange], " & CStr(oPositionMgr.SymbolType) & ", [parGrouping])"
            oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
            oQueryDef.Parameters("parBrokerage").Value = msBroker
            oQueryDef.Parameters("parAccountName").Value = oPositionMgr.AccountName
            oQueryDef.Parameters("parSymbol").Value = oPositionMgr.Symbol
            oQueryDef.Parameters("parCountry").Value = oPositionMgr.Country
            oQueryDef.Parameters("parExchange").Value = oPositionMgr.Exchange
            oQueryDef.Parameters("parGrouping").Value = oPositionMgr.Grouping
            ' Execute runs the insert directly. A failure raised here goes to the catch below and
            ' is logged, not passed back to the caller.
            oQueryDef.Execute()
            oQueryDef.Close()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every grouping row matching this broker and the position's account, symbol, country,
    ''' exchange and type. It is called both when a grouping is replaced and when an open position
    ''' is removed.
    ''' </summary>
    Private Sub RemoveOpenPositionGrouping(ByVal oPositionMgr As IPositionManager)
        Dim sSQL As String
        Dim oQueryDef As QueryDef

        sSQL = "Parameters [parBrokerage] Text, [parAccountName] Text, [parSymbol] Text, [parCountry] Text, [parExchange] Text;" & _
                " DELETE FROM [" & OPEN_POSITIONS_GROUPING_TABLE & "] WHERE [Brokerage] = [parBrokerage]" & _
                " AND       [AccountName] = [parAccountName]" & _
                " AND       [Symbol] = [parSymbol]" & _
                " AND       [Country] = [parCountry]" & _
                " AND       [Exchange] = [parExchange]" & _
                " AND       [SymbolType] = " & CStr(oPositionMgr.SymbolType)
        oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parAccountName").Value = oPositionMgr.AccountName
        oQueryDef.Parameters("parSymbol").Value = oPositionMgr.Symbol
        oQueryDef.Parameters("parCountry").Value = oPositionMgr.Country
        oQueryDef.Parameters("parExchange").Value = oPositionMgr.Exchange
        oQueryDef.Execute()
        oQueryDef.Close()
    End Sub
    ''' <summary>
    ''' Deletes all grouping rows for this broker and account, whatever their symbol.
    ''' RemoveAllByAccount uses it after the positions themselves are deleted.
    ''' </summary>
    Private Sub RemoveAllOpenPositionGroupings(ByVal sAccountName As String)
        Dim sSQL As String
        Dim oQueryDef As QueryDef

        sSQL = "Parameters [parBrokerage] Text, [parAccountName] Text;" & _
                " DELETE FROM [" & OPEN_POSITIONS_GROUPING_TABLE & "] WHERE [Brokerage] = [parBrokerage]" & _
                " AND       [AccountName] = [parAccountName]"
        oQueryDef = moBrokerageDB.CreateQueryDef("", sSQL)
        oQueryDef.Parameters("parBrokerage").Value = msBroker
        oQueryDef.Parameters("parAccountName").Value = sAccountName
        oQueryDef.Execute()
        oQueryDef.Close()
    End Sub
End Class
