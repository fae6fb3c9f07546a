' Stores one broker's orders in two Jet tables through DAO: one table holds open orders and one
' holds historical orders. Each row is keyed by Brokerage and OrderNumber, and the serialized
' order sits in OrderData. The constructor takes a caller-owned Database and rebuilds a set of
' named delete queries, which the Remove methods and the Insert helpers later look up by name.
' Load methods rebuild IOrder objects from every row of the broker into a caller's collection.
' Insert, Update and Remove choose the table by a flag and forward to private helpers.
Option Strict On
Option Explicit On
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Holds no recordset between calls; each method opens, uses and closes its own, so the only state
''' kept across calls is the database reference, the broker name and the stored queries in the
''' database.
''' </summary>
Public Class COrderDatabase : Implements IDisposable

#Region "Constants"
    ''' <summary>
    ''' Table names also prefix the stored query names, so "OpenOrders" joined with "_DELETE_ALL"
    ''' names the query "OpenOrders_DELETE_ALL".
    ''' </summary>
    Private Const OPEN_ORDERS_TABLE As String = "OpenOrders"
    Private Const HIST_ORDERS_TABLE As String = "HistoricalOrders"

    ''' <summary>
    ''' Suffixes are joined to a table name to name a stored delete query; SetupQueryDefs creates
    ''' and ClearQueryDefs matches names built this way, so a change here changes both sides
    ''' together.
    ''' </summary>
    Private Const QUERYDEF_DELETE_OPEN As String = "_DELETE_OPEN" 'open or historical
    Private Const QUERYDEF_DELETE_HIST As String = "_DELETE_HIST" 'open or historical
    Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL" 'open or historical
    Private Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT" 'open or historical
    ''' <summary>
    ''' Joined only with the historical table name; RemoveAllHistoricalPriorTo looks it up and sets
    ''' its parBrokerage and parDatePrior parameters.
    ''' </summary>
    Private Const QUERYDEF_DELETE_BY_DATE As String = "_DELETE_BY_DATE_PRIOR" '(historical only)
#End Region

#Region "Private Member Variables"
    ''' <summary>
    ''' The database belongs to the caller; Dispose only sets this to Nothing. The Load, Insert and
    ''' RemoveAll methods return silently once it is Nothing.
    ''' </summary>
    Private moBrokerageDB As dao.Database
    ''' <summary>
    ''' Every query in this class filters or stamps the Brokerage column with this value, so several
    ''' brokers can share the same tables while each instance touches only its own rows.
    ''' </summary>
    Private msBroker As String 'broker
#End Region

#Region "IDisposable Implementation"
    ''' <summary>
    ''' The tables of sBroker in oBrokerageDB; the stored delete queries are made again.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As dao.Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        ' oBrokerageDB must not be Nothing, because ClearQueryDefs, called from here, reads its
        ' QueryDefs collection at once with no guard.
        SetupQueryDefs()
    End Sub

    ''' <summary>
    ''' Only drops this object's reference; the Database is not closed and the stored delete queries
    ''' stay in it, so the caller still owns both.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' sNativeStack goes to FilterNativeException and is appended to the logged text. As in the
        ' other methods with this Catch, the handler runs only when the filter returns True;
        ' otherwise the exception propagates to the caller.
        Dim sNativeStack As String = String.Empty

        Try
            moBrokerageDB = Nothing

            System.GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Load Order Collections Methods"
    ''' <summary>
    ''' Replaces the contents of colOpenOrders with every open order stored for msBroker; with no
    ''' database or no collection it returns without touching anything.
    ''' </summary>
    Public Sub LoadOpenOrders(ByVal colOpenOrders As IOrderCollection)

        Dim sCriteria As String
        Dim qdef As dao.QueryDef
        Dim rs As dao.Recordset = Nothing
        Dim oOrder As IOrder
        Dim reader As System.IO.BinaryReader = Nothing
        Dim sNativeStack As String = String.Empty

        Try
            'Load the open orders for the specified broker.
            If moBrokerageDB Is Nothing Then Exit Sub
            If colOpenOrders Is Nothing Then Exit Sub

            ' Clearing comes before the query, so if a row fails to read, the collection keeps
            ' only the orders added before the failure.
            colOpenOrders.ClearOrders()

            ' The broker goes in as a declared Jet parameter, not concatenated into the SQL text,
            ' so its value needs no quoting.
            sCriteria = "Parameters [parBrokerage] Text; " & _
                        "Select [OrderData] From [" & OPEN_ORDERS_TABLE & "] Where [Brokerage] = [parBrokerage]"
            ' An empty name makes a temporary QueryDef that is not added to the database's
            ' QueryDefs collection.
            qdef = moBrokerageDB.CreateQueryDef("", sCriteria)
            qdef.Parameters("parBrokerage").Value = msBroker
            ' The recordset is a read-only dynaset because the loop only reads OrderData.
            rs = qdef.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset, dao.RecordsetOptionEnum.dbReadOnly)

            Do While rs.EOF = False
                ' Each row's OrderData becomes a reader from which a fresh COrder deserializes
                ' itself; the collection keys that order by its own OrderNumber.
                reader = VelnoMex.CDBUtils.ReadBinaryData(rs.Fields("OrderData"))
                oOrder = New COrder()
                oOrder.FromBinary(reader)
                colOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)

                ' Closed on every row, so only the current row's reader is open at a time.
                reader.Close()

                rs.MoveNext()
            Loop

            rs.Close()
            ' Setting it to Nothing stops the Finally block from closing the recordset a second
            ' time; there it is closed only when the loop was left by an exception.
            rs = Nothing
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        Finally
            ' On the exception path, the reader and recordset of the row being read when the error
            ' occurred are closed here.
            If reader IsNot Nothing Then reader.Close()
            If rs IsNot Nothing Then rs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as LoadOpenOrders against the historical table: clears colHistOrders, then adds
    ''' one deserialized COrder per row for msBroker, keyed by OrderNumber.
    ''' </summary>
    Public Sub LoadHistOrders(ByVal colHistOrders As IOrderCollection)

        Dim sCriteria As String
        Dim qdef As dao.QueryDef
        Dim rs As dao.Recordset = Nothing
        Dim oOrder As IOrder
        Dim reader As System.IO.BinaryReader = Nothing
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub
            If colHistOrders Is Nothing Then Exit Sub

            colHistOrders.ClearOrders()
            sCriteria = "Parameters [parBrokerage] Text; " & _
                        "Select [OrderData] From [" & HIST_ORDERS_TABLE & "] Where [Brokerage] = [parBrokerage]"
            qdef = moBrokerageDB.CreateQueryDef("", sCriteria)
            qdef.Parameters("parBrokerage").Value = msBroker
            rs = qdef.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset, dao.RecordsetOptionEnum.dbReadOnly)

            Do While rs.EOF = False
                reader = VelnoMex.CDBUtils.ReadBinaryData(rs.Fields("OrderData"))
                oOrder = New COrder()
                oOrder.FromBinary(reader)
                colHistOrders.AddOrder(oOrder.OrderNumber, oOrder)

                reader.Close()

                rs.MoveNext()
            Loop

            rs.Close()
            rs = Nothing
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        Finally
            If reader IsNot Nothing Then reader.Close()
            If rs IsNot Nothing Then rs.Close()
        End Try
    End Sub

#End Region

#Region "Database Manipulation Methods"
    ''' <summary>
    ''' Writes oOrder to one table, replacing any row with the same broker and order number; a
    ''' missing database or order is ignored silently.
    ''' </summary>
    Public Sub Insert(ByVal oOrder As IOrder, ByVal bHistorical As Boolean) 'if bHistorical = false, then it's an open order
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub
            If oOrder Is Nothing Then Exit Sub

            If bHistorical Then
                InsertHistoricalOrder(oOrder)
            Else
                InsertOpen(oOrder)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Only rewrites a row that already exists; if the order was never inserted into the chosen
    ''' table, nothing is written and nothing is raised.
    ''' </summary>
    Public Sub Update(ByVal oOrder As IOrder, ByVal bHistorical As Boolean) 'if bHistorical = false, then it's an open order
        Dim sNativeStack As String = String.Empty

        Try
            If bHistorical Then
                UpdateHistorical(oOrder)
            Else
                UpdateOpen(oOrder)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row for msBroker and oOrder's order number from the chosen table through the
    ''' stored single-order delete query.
    ''' </summary>
    Public Sub Remove(ByVal oOrder As IOrder, ByVal bHistorical As Boolean) 'if bHistorical = false, then it's an open order
        Dim sNativeStack As String = String.Empty

        Try
            If bHistorical Then
                RemoveHistoricalOrder(oOrder)
            Else
                RemoveOpen(oOrder)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every open and historical row of this broker whose AccountName equals sAccountName,
    ''' open table first; if the first delete raises, the historical one is not run.
    ''' </summary>
    Public Sub RemoveAllByAccount(ByVal sAccountName As String)
        Dim qdef As dao.QueryDef
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            ' Looks up the stored query by its built name, here "OpenOrders_DELETE_BY_ACCOUNT",
            ' and fills its two declared parameters before executing.
            qdef = moBrokerageDB.QueryDefs(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            qdef.Parameters("parBrokerage").Value = msBroker
            qdef.Parameters("parAccountName").Value = sAccountName
            qdef.Execute()

            qdef = moBrokerageDB.QueryDefs(HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            qdef.Parameters("parBrokerage").Value = msBroker
            qdef.Parameters("parAccountName").Value = sAccountName
            qdef.Execute()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Empties both tables of this broker's rows only; rows stamped with another Brokerage value
    ''' stay.
    ''' </summary>
    Public Sub RemoveAll()
        Dim qdef As dao.QueryDef
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            qdef = moBrokerageDB.QueryDefs(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_ALL)
            qdef.Parameters("parBrokerage").Value = msBroker
            qdef.Execute()

            qdef = moBrokerageDB.QueryDefs(HIST_ORDERS_TABLE & QUERYDEF_DELETE_ALL)
            qdef.Parameters("parBrokerage").Value = msBroker
            qdef.Execute()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes historical rows of this broker through the stored date query; the date is converted
    ''' by DateFormatToUS before being set as the parDatePrior value.
    ''' </summary>
    Public Sub RemoveAllHistoricalPriorTo(ByVal dDatePrior As System.DateTime)
        Dim qdef As dao.QueryDef
        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub

            qdef = moBrokerageDB.QueryDefs(HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_DATE)

            qdef.Parameters("parBrokerage").Value = msBroker
            qdef.Parameters("parDatePrior").Value = VelnoMex.modDBUtils.DateFormatToUS(dDatePrior)
            qdef.Execute()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Private Helper Methods"

    'Code to setup QueryDefs for searching
    Private Sub SetupQueryDefs()
        ' Stored queries stay in the database from earlier runs, and DAO refuses to create a named
        ' QueryDef whose name already exists, so ClearQueryDefs must run before the CreateQueryDef
        ' calls below.
        Dim sOpenOKDelete As String
        Dim sOpenOKDeleteByAccount As String
        Dim sOpenOKDeleteAll As String
        Dim sHistDelete As String
        Dim sHistDeleteByAccount As String
        Dim sHistDeleteAll As String

        'Prepare the query defs:
        ClearQueryDefs()

        ' There are six delete statements: for each table, one for a single order number, one for
        ' an account name and one for the whole broker. Every statement filters on Brokerage and
        ' declares its parameters, so callers set them by name.
        sOpenOKDelete = "Parameters [parBrokerage] Text, [parOrderNumber] Text; " & _
                        "Delete From [" & VelnoMex.modDBUtils.SQLFixup(OPEN_ORDERS_TABLE) & "] " & _
                        "Where [Brokerage] = [parBrokerage] AND " & _
                        "[OrderNumber] = [parOrderNumber];"
        sHistDelete = "Parameters [parBrokerage] Text, [parOrderNumber] Text;" & _
                       "Delete From [" & VelnoMex.modDBUtils.SQLFixup(HIST_ORDERS_TABLE) & "] " & _
                       "Where [Brokerage] = [parBrokerage] AND " & _
                       "[OrderNumber] = [parOrderNumber];"
        sOpenOKDeleteByAccount = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
                                 "Delete From [" & VelnoMex.modDBUtils.SQLFixup(OPEN_ORDERS_TABLE) & "] " & _
                                 "Where [Brokerage] = [parBrokerage] AND " & _
                                 "[AccountName] = [parAccountName];"
        sHistDeleteByAccount = "Parameters [parBrokerage] Text, [parAccountName] Text; " & _
                               "Delete From [" & VelnoMex.modDBUtils.SQLFixup(HIST_ORDERS_TABLE) & "] " & _
                               "Where [Brokerage] = [parBrokerage] AND " & _
                               "[AccountName] = [parAccountName];"
        sOpenOKDeleteAll = "Parameters [parBrokerage] Text; " & _
                          "Delete From [" & VelnoMex.modDBUtils.SQLFixup(OPEN_ORDERS_TABLE) & "] " & _
                          "Where [Brokerage] = [parBrokerage];"
        sHistDeleteAll = "Parameters [parBrokerage] Text; " & _
                      "Delete From [" & VelnoMex.modDBUtils.SQLFixup(HIST_ORDERS_TABLE) & "] " & _
                      "Where [Brokerage] = [parBrokerage];"

        ' Named CreateQueryDef calls store each query in the database's QueryDefs collection, for
        ' example under "HistoricalOrders_DELETE_HIST", where the Remove methods find them later.
        moBrokerageDB.CreateQueryDef(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_OPEN, sOpenOKDelete)
        moBrokerageDB.CreateQueryDef(HIST_ORDERS_TABLE & QUERYDEF_DELETE_HIST, sHistDelete)
        moBrokerageDB.CreateQueryDef(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_ALL, sOpenOKDeleteAll)
        moBrokerageDB.CreateQueryDef(HIST_ORDERS_TABLE & QUERYDEF_DELETE_ALL, sHistDeleteAll)
        moBrokerageDB.CreateQueryDef(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, sOpenOKDeleteByAccount)
        moBrokerageDB.CreateQueryDef(HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, sHistDeleteByAccount)

    End Sub

    ''' <summary>
    ''' Deletes each stored query whose name matches one of the seven names this class builds,
    ''' including the date query, comparing without regard to case; other queries in the database
    ''' are left alone.
    ''' </summary>
    Private Sub ClearQueryDefs()
        Dim nQueryDef As Integer 'index

        'Clear all the created query defs.
        nQueryDef = 0
        ' Count is read again on every pass because each deletion shrinks the collection.
        Do While nQueryDef < moBrokerageDB.QueryDefs.Count
            If StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, OPEN_ORDERS_TABLE & QUERYDEF_DELETE_OPEN, CompareMethod.Text) = 0 _
                Or StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_ORDERS_TABLE & QUERYDEF_DELETE_HIST, CompareMethod.Text) = 0 _
                Or StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, OPEN_ORDERS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0 _
                Or StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_ORDERS_TABLE & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0 _
                Or StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, OPEN_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0 _
                Or StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0 _
                Or StrComp(moBrokerageDB.QueryDefs(nQueryDef).Name, HIST_ORDERS_TABLE & QUERYDEF_DELETE_BY_DATE, CompareMethod.Text) = 0 Then
                ' After a delete, the next query slides into this index, so the index is not
                ' advanced. With names [A, OpenOrders_DELETE_ALL, B], index 1 is deleted and B,
                ' now at index 1, is checked next.
                moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(nQueryDef).Name)
            Else
                nQueryDef += 1
            End If
        Loop
    End Sub

#Region "Helper methods for modifying per-order data"
    ''' <summary>
    ''' First deletes any open row for this broker and order number, then reads the same key back
    ''' and adds a row only when the lookup finds none.
    ''' </summary>
    Private Sub InsertOpen(ByVal oOrder As IOrder)
        Dim sSQL As String
        Dim qdef As dao.QueryDef
        Dim rsDest As dao.Recordset
        Dim stream As System.IO.MemoryStream
        Dim writer As System.IO.BinaryWriter = Nothing

        RemoveOpen(oOrder)

        ' Select * is opened as an updatable dynaset so that AddNew can append through it and
        ' every column is reachable by name.
        sSQL = "Parameters [parBrokerage] Text, [parOrderNumber] Text; " & _
               "Select * From [" & OPEN_ORDERS_TABLE & "] Where " & _
               "[Brokerage] = [parBrokerage] AND " & _
               "[OrderNumber] = [parOrderNumber]"

        qdef = moBrokerageDB.CreateQueryDef("", sSQL)
        qdef.Parameters("parBrokerage").Value = msBroker
        qdef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        rsDest = qdef.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If rsDest.EOF = True Then
            ' The order serializes into memory first; the filled stream is then handed with the
            ' OrderData field to AppendBinaryData.
            stream = New System.IO.MemoryStream()
            writer = New System.IO.BinaryWriter(stream)
            oOrder.ToBinary(writer)

            rsDest.AddNew()
            rsDest.Fields("Brokerage").Value = msBroker
            rsDest.Fields("OrderNumber").Value = oOrder.OrderNumber
            rsDest.Fields("AccountName").Value = oOrder.AccountName
            VelnoMex.CDBUtils.AppendBinaryData(stream, rsDest.Fields("OrderData"))
            ' Update commits the AddNew, and only then does EditMode go back to none.
            rsDest.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
        End If
        Finally
            If writer IsNot Nothing Then writer.Close()
            ' If an exception left an AddNew or Edit pending, CancelUpdate discards it before
            ' Close; after a successful Update there is nothing to cancel.
            If rsDest.EditMode <> dao.EditModeEnum.dbEditNone Then rsDest.CancelUpdate()
            rsDest.Close()
        End Try
        rsDest = Nothing
    End Sub

    ''' <summary>
    ''' Works like InsertOpen, but after RemoveHistoricalOrder it appends a row without first
    ''' checking whether one is left for the key.
    ''' </summary>
    Private Sub InsertHistoricalOrder(ByVal oOrder As IOrder)
        Dim sSQL As String
        Dim qdef As dao.QueryDef
        Dim rsDest As dao.Recordset
        Dim stream As System.IO.MemoryStream
        Dim writer As System.IO.BinaryWriter = Nothing

        RemoveHistoricalOrder(oOrder)

        'Here to allow us to change where the table name gets mapped at runtime:
        Dim sHistoricalTable As String = VelnoMex.modDBUtils.SQLFixup(HIST_ORDERS_TABLE)

        sSQL = "Parameters [parBrokerage] Text, [parOrderNumber] Text; " & _
               "Select * From [" & sHistoricalTable & "] Where " & _
               "[Brokerage] = [parBrokerage] AND " & _
               "[OrderNumber] = [parOrderNumber]"

        qdef = moBrokerageDB.CreateQueryDef("", sSQL)
        qdef.Parameters("parBrokerage").Value = msBroker
        qdef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        rsDest = qdef.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        stream = New System.IO.MemoryStream()
        writer = New System.IO.BinaryWriter(stream)
        oOrder.ToBinary(writer)

        rsDest.AddNew()
        rsDest.Fields("Brokerage").Value = msBroker
        rsDest.Fields("OrderNumber").Value = oOrder.OrderNumber
        rsDest.Fields("AccountName").Value = oOrder.AccountName
        VelnoMex.CDBUtils.AppendBinaryData(stream, rsDest.Fields("OrderData"))
        rsDest.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
        Finally
            If writer IsNot Nothing Then writer.Close()
            If rsDest.EditMode <> dao.EditModeEnum.dbEditNone Then rsDest.CancelUpdate()
            rsDest.Close()
        End Try
        rsDest = Nothing
    End Sub

    ''' <summary>
    ''' Rewrites AccountName and OrderData of the open row for this broker and order number.
    ''' Brokerage and OrderNumber form the lookup key and stay unchanged. With no matching row it
    ''' does nothing.
    ''' </summary>
    Private Sub UpdateOpen(ByVal oOrder As IOrder)
        Dim sSQL As String
        Dim qdef As dao.QueryDef
        Dim rsDest As dao.Recordset
        Dim stream As System.IO.MemoryStream
        Dim writer As System.IO.BinaryWriter = Nothing

        sSQL = "Parameters [parBrokerage] Text, [parOrderNumber] Text; " & _
               "Select * From [" & OPEN_ORDERS_TABLE & "] Where " & _
               "[Brokerage] = [parBrokerage] AND " & _
               "[OrderNumber] = [parOrderNumber]"

        qdef = moBrokerageDB.CreateQueryDef("", sSQL)
        qdef.Parameters("parBrokerage").Value = msBroker
        qdef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        rsDest = qdef.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If rsDest.EOF = False Then
            stream = New System.IO.MemoryStream()
            writer = New System.IO.BinaryWriter(stream)
            oOrder.ToBinary(writer)

            ' Edit puts the found row into edit mode; if AppendBinaryData or Update raises, the
            ' Finally block cancels the pending edit.
            rsDest.Edit()

            rsDest.Fields("AccountName").Value = oOrder.AccountName
            VelnoMex.CDBUtils.AppendBinaryData(stream, rsDest.Fields("OrderData"))
            rsDest.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
        End If
        Finally
            If writer IsNot Nothing Then writer.Close()
            If rsDest.EditMode <> dao.EditModeEnum.dbEditNone Then rsDest.CancelUpdate()
            rsDest.Close()
        End Try
        rsDest = Nothing
    End Sub

    ''' <summary>
    ''' Same edit-in-place as UpdateOpen on the historical table, and likewise skipped when no row
    ''' matches.
    ''' </summary>
    Private Sub UpdateHistorical(ByVal oOrder As IOrder)
        Dim sSQL As String
        Dim qdef As dao.QueryDef
        Dim rsDest As dao.Recordset
        Dim stream As System.IO.MemoryStream
        Dim writer As System.IO.BinaryWriter = Nothing

        sSQL = "Parameters [parBrokerage] Text, [parOrderNumber] Text; " & _
               "Select * From [" & HIST_ORDERS_TABLE & "] Where " & _
               "[Brokerage] = [parBrokerage] AND " & _
               "[OrderNumber] = [parOrderNumber]"

        qdef = moBrokerageDB.CreateQueryDef("", sSQL)
        qdef.Parameters("parBrokerage").Value = msBroker
        qdef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        rsDest = qdef.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)

        Try
        If rsDest.EOF = False Then
            stream = New System.IO.MemoryStream()
            writer = New System.IO.BinaryWriter(stream)
            oOrder.ToBinary(writer)

            rsDest.Edit()

            rsDest.Fields("AccountName").Value = oOrder.AccountName
            VelnoMex.CDBUtils.AppendBinaryData(stream, rsDest.Fields("OrderData"))
            rsDest.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
        End If
        Finally
            If writer IsNot Nothing Then writer.Close()
            If rsDest.EditMode <> dao.EditModeEnum.dbEditNone Then rsDest.CancelUpdate()
            rsDest.Close()
        End Try
        rsDest = Nothing
    End Sub

    ''' <summary>
    ''' Executes the stored single-order delete for the historical table with this broker and the
    ''' order's number; a missing database makes it a no-op.
    ''' </summary>
    Private Sub RemoveHistoricalOrder(ByVal oOrder As IOrder)
        Dim qdef As dao.QueryDef

        If moBrokerageDB Is Nothing Then Exit Sub

        'Here to allow us to change where the table name gets mapped at runtime:
        Dim sHistoricalTable As String = VelnoMex.modDBUtils.SQLFixup(HIST_ORDERS_TABLE)

        qdef = moBrokerageDB.QueryDefs(sHistoricalTable & QUERYDEF_DELETE_HIST)
        qdef.Parameters("parBrokerage").Value = msBroker
        qdef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        qdef.Execute()
    End Sub

    ''' <summary>
    ''' Open-table counterpart of RemoveHistoricalOrder; InsertOpen calls it first so that a
    ''' re-inserted order replaces its old row.
    ''' </summary>
    Private Sub RemoveOpen(ByVal oOrder As IOrder)
        Dim qdef As dao.QueryDef

        If moBrokerageDB Is Nothing Then Exit Sub

        qdef = moBrokerageDB.QueryDefs(OPEN_ORDERS_TABLE & QUERYDEF_DELETE_OPEN)
        qdef.Parameters("parBrokerage").Value = msBroker
        qdef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        qdef.Execute()
    End Sub
#End Region
#End Region

End Class
