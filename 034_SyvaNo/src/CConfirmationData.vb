Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex.CDBUtils
Imports VelnoMex.modDBUtils

''' <summary>
''' Keeps one brokerage's confirmations in two tables, OpenConfirmations and
''' HistoricalConfirmations. Each row holds searchable key columns plus the whole order, written by
''' IOrder.ToBinary, in OrderData. Public methods log errors that pass the exception filter instead
''' of letting them reach the caller.
''' </summary>
Public Class CConfirmationData
    Implements IDisposable

    ''' <summary>
    ''' These table names also prefix the stored query names. Renaming one changes those names, and
    ''' ClearQueryDefs then no longer finds queries stored under the old ones.
    ''' </summary>
    Private Const OPEN_CONFIRMATIONS_TABLE As String = "OpenConfirmations"
    Private Const HIST_CONFIRMATIONS_TABLE As String = "HistoricalConfirmations"

    ''' <summary>
    ''' These suffixes are appended to a table name to name a stored delete query. DELETE_OPEN
    ''' exists only for the open table, and DELETE_HIST and DELETE_BY_DATE_PRIOR only for the
    ''' historical one.
    ''' </summary>
    Private Const QUERYDEF_DELETE_OPEN As String = "_DELETE_OPEN"
    Private Const QUERYDEF_DELETE_HIST As String = "_DELETE_HIST"
    Private Const QUERYDEF_DELETE_ALL As String = "_DELETE_ALL"
    Private Const QUERYDEF_DELETE_BY_ACCOUNT As String = "_DELETE_BY_ACCOUNT"
    Private Const QUERYDEF_DELETE_BY_DATE As String = "_DELETE_BY_DATE_PRIOR"

    Private moBrokerageDB As DAO.Database

    ''' <summary>
    ''' Every query in this class filters on or writes this value, so rows of other brokerages in
    ''' the same tables are left alone.
    ''' </summary>
    Private msBroker As String

    ''' <summary>
    ''' The tables of sBroker in oBrokerageDB; the stored delete queries are made again.
    ''' </summary>
    Public Sub New(ByVal sBroker As String, ByVal oBrokerageDB As DAO.Database)
        msBroker = sBroker
        moBrokerageDB = oBrokerageDB
        SetupQueryDefs()
    End Sub

    ''' <summary>
    ''' Drops only this object's reference to the database; the Database itself is not closed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeStack = String.Empty

        Try
            moBrokerageDB = Nothing
            GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the next free number from LastNums and advances it in the same step, so that each call
    ''' returns a different number.
    ''' </summary>
    Public Function CreateOrderNumber(ByVal sRoute As String, ByVal dDate As Date) As String
        Dim sNativeStack As String = String.Empty

        Dim sOrderNumber As String

        Dim lNextNum As Integer
        Try
            Dim sSQL As String
            Dim rsLast As DAO.Recordset

            sSQL = "Select [OrderNumber] From LastNums"
            ' A dynaset is needed because the row is edited in place; a forward-only recordset
            ' would not allow Edit.
            rsLast = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
            If rsLast.EOF = False Then
                ' The number handed out is the one stored before the increment, and the table then
                ' holds the next one. If LastNums has no row, nothing is stored or advanced and
                ' the number stays 0.
                lNextNum = rsLast.Fields("OrderNumber").Value
                rsLast.Edit()
                rsLast.Fields("OrderNumber").Value = lNextNum + 1
                rsLast.Update()
            End If
            rsLast.Close()

            ' Example: stored number 17, date 3 May 2024 and route "R1" give "17-352024-R1". Month
            ' and day carry no leading zero, so the middle part varies in length.
            sOrderNumber = CStr(lNextNum) & "-" & CStr(dDate.Month) & CStr(dDate.Day) & CStr(dDate.Year) & "-" & sRoute
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
        ' When an error passes the Catch filter it is logged, and the function returns whatever
        ' sOrderNumber held, which is Nothing if the failure came before the assignment.
        Return sOrderNumber
    End Function

    ''' <summary>
    ''' Replaces the contents of the collection with every open confirmation of this brokerage, each
    ''' rebuilt from its stored OrderData and keyed by OrderNumber.
    ''' </summary>
    Public Sub LoadOpenConfirmations(ByVal colOpenConfirmations As ZenveLor.IOrderCollection)
        Dim sNativeStack As String = String.Empty

        Try
            Dim sSQL As String
            Dim rsConfirms As DAO.Recordset
            Dim bsConfirm As System.IO.BinaryReader
            Dim oOrder As IOrder

            'Do some basic validation checking
            If moBrokerageDB Is Nothing Then Exit Sub
            If colOpenConfirmations Is Nothing Then Exit Sub

            ' The collection is cleared before the query runs, so if a later step fails it is left
            ' empty or partly filled. When the database or the collection is Nothing, the method
            ' returns before this point and the collection is left unchanged.
            colOpenConfirmations.ClearOrders()

            sSQL = "Select [OrderData] From [" & OPEN_CONFIRMATIONS_TABLE _
                & "] Where [Brokerage] = '" & SQLFixup(msBroker) & "'"

            ' Forward-only is enough here because each row is read once, in order, and never
            ' edited.
            rsConfirms = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)
            Do Until rsConfirms.EOF
                'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                bsConfirm = ReadBinaryData(rsConfirms.Fields("OrderData"))

                oOrder = New COrder
                ' FromBinary must read the same layout that ToBinary wrote in the insert and
                ' update methods.
                oOrder.FromBinary(bsConfirm)
                'UPGRADE_WARNING: Couldn't resolve default property of object colOpenConfirmations.AddOrder. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                colOpenConfirmations.AddOrder(oOrder.OrderNumber, oOrder)
                bsConfirm.Close()

                rsConfirms.MoveNext()
            Loop
            rsConfirms.Close()
            rsConfirms = Nothing
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as LoadOpenConfirmations, reading the historical table instead.
    ''' </summary>
    Public Sub LoadHistConfirmations(ByVal colHistConfirmations As ZenveLor.IOrderCollection)
        Dim sNativeStack As String = String.Empty

        Try
            Dim sSQL As String
            Dim rsConfirms As DAO.Recordset
            Dim bsConfirm As System.IO.BinaryReader
            Dim oOrder As IOrder

            'Do some basic validation checking
            If moBrokerageDB Is Nothing Then Exit Sub
            If colHistConfirmations Is Nothing Then Exit Sub

            colHistConfirmations.ClearOrders()

            sSQL = "Select [OrderData] From [" & HIST_CONFIRMATIONS_TABLE _
                & "] Where [Brokerage] = '" & SQLFixup(msBroker) & "'"

            rsConfirms = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenForwardOnly)
            Do Until rsConfirms.EOF
                'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                bsConfirm = ReadBinaryData(rsConfirms.Fields("OrderData"))

                oOrder = New COrder
                oOrder.FromBinary(bsConfirm)
                'UPGRADE_WARNING: Couldn't resolve default property of object colHistConfirmations.AddOrder. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                colHistConfirmations.AddOrder(oOrder.OrderNumber, oOrder)
                bsConfirm.Close()

                rsConfirms.MoveNext()
            Loop
            rsConfirms.Close()
            rsConfirms = Nothing
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing when the database or the order is Nothing. Both paths first delete the rows
    ''' that match the order's eight key fields.
    ''' </summary>
    Public Sub Insert(ByVal oOrder As ZenveLor.IOrder, ByVal bHistorical As Boolean)

        Dim sNativeStack As String = String.Empty

        Try
            If moBrokerageDB Is Nothing Then Exit Sub
            If oOrder Is Nothing Then Exit Sub

            If bHistorical = True Then
                InsertHistorical(oOrder)
            Else
                InsertOpen(oOrder)
            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' There is no Nothing check here. A Nothing order or database raises inside UpdateOpen or
    ''' UpdateHistorical, and the Catch then logs the error if it passes the filter. Neither path
    ''' inserts when no row matches.
    ''' </summary>
    Public Sub Update(ByVal oOrder As ZenveLor.IOrder, ByVal bHistorical As Boolean)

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
    ''' RemoveOpen and RemoveHistorical return early only when the database is Nothing and then read
    ''' the order's properties, so the order must not be Nothing.
    ''' </summary>
    Public Sub Remove(ByVal oOrder As ZenveLor.IOrder, ByVal bHistorical As Boolean)

        Dim sNativeStack As String = String.Empty

        Try
            If bHistorical Then
                RemoveHistorical(oOrder)
            Else
                RemoveOpen(oOrder)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The open table is cleared first. If that delete throws, the historical delete never runs.
    ''' </summary>
    Public Sub RemoveAllByAccount(ByVal sAccountName As String)

        Dim sNativeStack As String = String.Empty

        Try
            Dim queDef As DAO.QueryDef

            If moBrokerageDB Is Nothing Then Exit Sub

            queDef = moBrokerageDB.QueryDefs(OPEN_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parBrokerage").Value = msBroker
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parAccountName").Value = sAccountName
            queDef.Execute()

            queDef = moBrokerageDB.QueryDefs(HIST_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_BY_ACCOUNT)
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parBrokerage").Value = msBroker
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parAccountName").Value = sAccountName
            queDef.Execute()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes only this brokerage's rows, in both tables. The LastNums counter is not reset.
    ''' </summary>
    Public Sub RemoveAll()
        Dim sNativeStack As String = String.Empty

        Try
            Dim queDef As DAO.QueryDef

            If moBrokerageDB Is Nothing Then Exit Sub

            queDef = moBrokerageDB.QueryDefs(OPEN_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_ALL)
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parBrokerage").Value = msBroker
            queDef.Execute()

            queDef = moBrokerageDB.QueryDefs(HIST_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_ALL)
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parBrokerage").Value = msBroker
            queDef.Execute()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Touches only the historical table; open confirmations of any date are kept.
    ''' </summary>
    Public Sub RemoveAllHistoricalPriorTo(ByVal dDatePrior As Date)
        Dim sNativeStack As String = String.Empty

        Try
            Dim queDef As DAO.QueryDef

            If moBrokerageDB Is Nothing Then Exit Sub

            queDef = moBrokerageDB.QueryDefs(HIST_CONFIRMATIONS_TABLE & QUERYDEF_DELETE_BY_DATE)
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parBrokerage").Value = msBroker
            'UPGRADE_WARNING: Couldn't resolve default property of object queDef.Parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            queDef.Parameters("parDatePrior").Value = DateFormatToUS(dDatePrior)
            queDef.Execute()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the seven named delete queries that the Remove methods look up by name. A name is
    ''' the table name plus a suffix, for example "OpenConfirmations_DELETE_OPEN". CreateQueryDef
    ''' with a name stores the query in the database and fails if that name already exists, so
    ''' ClearQueryDefs must run first.
    ''' </summary>
    Private Sub SetupQueryDefs()
        'first, clear all of them from old versions
        ClearQueryDefs()

        Const sOpenOrderTable = OPEN_CONFIRMATIONS_TABLE
        Const sHistOrderTable = HIST_CONFIRMATIONS_TABLE

        Dim sHistDelAllSQL As String
        Dim sHistDelByOrderSQL As String
        Dim sOpenDelAllSQL As String
        Dim sOpenDelByAccountSQL As String
        Dim sOpenDelByOrderSQL As String
        Dim sHistDelByAccountSQL As String
        Dim sHistDelByDatePriorSQL As String


        'first build all of the SQL statements for delete queries
        sOpenDelByOrderSQL = "Parameters [parBrokerage] Text, [parAccountName] Text, " _
           & "           [parOrderNumber] Text, [parSymbol] Text, [parCountry] Text, " _
           & "           [parExchange] Text, [parSymbolType] Int, " _
           & "           [parDate] Date; " _
           & "Delete From [" & SQLFixup(sOpenOrderTable) _
           & "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " _
           & "      [OrderNumber] = [parOrderNumber] AND [Symbol] = [parSymbol] AND " _
           & "      [Country] = [parCountry] AND [Exchange] = [parExchange] AND " _
           & "      [SymbolType] = [parSymbolType] AND [Date] = [parDate];"
        ' Both by-order deletes match on the same eight columns. Their parameter names must stay
        ' equal to those SetOrderKey sets, and parSymbolType is declared
        ' Int.
        sHistDelByOrderSQL = "Parameters [parBrokerage] Text, [parAccountName] Text, " _
           & "           [parOrderNumber] Text, [parSymbol] Text, [parCountry] Text, " _
           & "           [parExchange] Text, [parSymbolType] Int, " _
           & "           [parDate] Date;" _
           & "Delete From [" & SQLFixup(sHistOrderTable) _
           & "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " _
           & "      [OrderNumber] = [parOrderNumber] AND [Symbol] = [parSymbol] AND " _
           & "      [Country] = [parCountry] AND [Exchange] = [parExchange] AND " _
           & "      [SymbolType] = [parSymbolType] AND [Date] = [parDate];"

        sOpenDelByAccountSQL = "Parameters [parBrokerage] Text, [parAccountName] Text; " _
           & "Delete From [" & SQLFixup(sOpenOrderTable) _
           & "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"
        sHistDelByAccountSQL = "Parameters [parBrokerage] Text, [parAccountName] Text; " _
           & "Delete From [" & SQLFixup(sHistOrderTable) _
           & "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName];"

        sOpenDelAllSQL = "Parameters [parBrokerage] Text; " _
           & "Delete From [" & SQLFixup(sOpenOrderTable) _
           & "] Where [Brokerage] = [parBrokerage];"
        sHistDelAllSQL = "Parameters [parBrokerage] Text; " _
           & "Delete From [" & SQLFixup(sHistOrderTable) _
           & "] Where [Brokerage] = [parBrokerage];"

        ' The comparison is <=, so rows dated exactly on the cutoff are deleted as well.
        sHistDelByDatePriorSQL = "Parameters [parBrokerage] Text, [parDatePrior] Date; " _
           & "Delete From [" & SQLFixup(sHistOrderTable) _
           & "] Where [Brokerage] = [parBrokerage] AND [Date] <= [parDatePrior];"

        'build the query defs
        moBrokerageDB.CreateQueryDef(sOpenOrderTable & QUERYDEF_DELETE_OPEN, sOpenDelByOrderSQL)
        moBrokerageDB.CreateQueryDef(sHistOrderTable & QUERYDEF_DELETE_HIST, sHistDelByOrderSQL)
        moBrokerageDB.CreateQueryDef(sOpenOrderTable & QUERYDEF_DELETE_ALL, sOpenDelAllSQL)
        moBrokerageDB.CreateQueryDef(sHistOrderTable & QUERYDEF_DELETE_ALL, sHistDelAllSQL)
        moBrokerageDB.CreateQueryDef(sOpenOrderTable & QUERYDEF_DELETE_BY_ACCOUNT, sOpenDelByAccountSQL)
        moBrokerageDB.CreateQueryDef(sHistOrderTable & QUERYDEF_DELETE_BY_ACCOUNT, sHistDelByAccountSQL)

        moBrokerageDB.CreateQueryDef(sHistOrderTable & QUERYDEF_DELETE_BY_DATE, sHistDelByDatePriorSQL)
    End Sub

    ''' <summary>
    ''' Deletes, comparing names without regard to case, only the seven queries that SetupQueryDefs
    ''' creates; any other stored query is kept.
    ''' </summary>
    Private Sub ClearQueryDefs()
        Const sOpenOrderTable = OPEN_CONFIRMATIONS_TABLE
        Const sHistOrderTable = HIST_CONFIRMATIONS_TABLE
        Dim i As Integer

        i = 0
        ' The index moves on only when nothing was deleted, because QueryDefs.Delete shifts every
        ' later query down one place and stepping on after a delete would skip the next one. Count
        ' is re-read on each pass for the same reason.
        Do While i < moBrokerageDB.QueryDefs.Count
            'clear out the query definitions
            If StrComp(moBrokerageDB.QueryDefs(i).Name, sOpenOrderTable & QUERYDEF_DELETE_OPEN, _
               CompareMethod.Text) = 0 Or StrComp(moBrokerageDB.QueryDefs(i).Name, _
               sHistOrderTable & QUERYDEF_DELETE_HIST, CompareMethod.Text) = 0 Or _
                   StrComp(moBrokerageDB.QueryDefs(i).Name, sOpenOrderTable & QUERYDEF_DELETE_ALL, _
               CompareMethod.Text) = 0 Or StrComp(moBrokerageDB.QueryDefs(i).Name, _
               sHistOrderTable & QUERYDEF_DELETE_ALL, CompareMethod.Text) = 0 Or _
                   StrComp(moBrokerageDB.QueryDefs(i).Name, sOpenOrderTable & QUERYDEF_DELETE_BY_ACCOUNT, _
               CompareMethod.Text) = 0 Or StrComp(moBrokerageDB.QueryDefs(i).Name, _
               sHistOrderTable & QUERYDEF_DELETE_BY_ACCOUNT, CompareMethod.Text) = 0 Or _
                   StrComp(moBrokerageDB.QueryDefs(i).Name, _
               sHistOrderTable & QUERYDEF_DELETE_BY_DATE, CompareMethod.Text) = 0 Then
                moBrokerageDB.QueryDefs.Delete(moBrokerageDB.QueryDefs(i).Name)
            Else
                i = i + 1
            End If
        Loop
    End Sub

    Private Sub InsertOpen(ByVal oOrder As ZenveLor.IOrder)
        'to avoid dupes, remove first if need be
        RemoveOpen(oOrder)

        Dim sOrderTable As String = OPEN_CONFIRMATIONS_TABLE
        Dim sSQL As String
        Dim queDef As DAO.QueryDef
        Dim rsConfirm As DAO.Recordset
        Dim bsDataCache As System.IO.MemoryStream
        Dim bwData As System.IO.BinaryWriter

        'insert the order into the file
        sSQL = "Parameters [parBrokerage] Text, [parAccountName] Text, " _
           & "           [parOrderNumber] Text, [parSymbol] Text, [parCountry] Text, " _
           & "           [parExchange] Text, [parSymbolType] Int, " _
           & "           [parDate] Date; " _
           & "Select * From [" & sOrderTable _
           & "] Where [Brokerage] = [parBrokerage] AND [AccountName] = [parAccountName] AND " _
           & "      [OrderNumber] = [parOrderNumber] AND [Symbol] = [parSymbol] AND " _
           & "      [Country] = [parCountry] AND [Exchange] = [parExchange] AND " _
           & "      [SymbolType] = [parSymbolType] AND [Date] = [parDate]"

        ' This lookup matches the same eight key fields, with the same values, as RemoveOpen, so
        ' after the delete it is normally empty and the new order is written.
        queDef = moBrokerageDB.CreateQueryDef("", sSQL)
        SetOrderKey(queDef, oOrder)
        rsConfirm = queDef.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)

        If rsConfirm.EOF = True Then
            bsDataCache = New System.IO.MemoryStream
            bwData = New System.IO.BinaryWriter(bsDataCache)
            'write the order to the binary stream
            oOrder.ToBinary(bwData)

            rsConfirm.AddNew()
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Brokerage").Value = msBroker
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("AccountName").Value = oOrder.AccountName
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("OrderNumber").Value = oOrder.OrderNumber
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Symbol").Value = oOrder.Symbol
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Country").Value = oOrder.Country
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Exchange").Value = oOrder.Exchange
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("SymbolType").Value = oOrder.SymbolType
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Periodicity").Value = oOrder.Periodicity
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Compression").Value = oOrder.Compression
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirm.Fields("Date").Value = DateFormatToUS(oOrder.OrderDate)
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            AppendBinaryData(bsDataCache, rsConfirm.Fields("OrderData"))
            rsConfirm.Update()
            ' The writer is closed only after AppendBinaryData has read bsDataCache, since closing
            ' a BinaryWriter also closes the stream beneath it.
            bwData.Close()
        End If
        rsConfirm.Close()
        rsConfirm = Nothing
    End Sub

    ''' <summary>
    ''' Nothing here checks whether the row exists. After the delete a new row is always added, so
    ''' calling this twice for the same order leaves one row, not two. The recordset is opened only
    ''' so AddNew can be called, and its filter uses the same eight fields as the delete, so it is
    ''' normally empty.
    ''' </summary>
    Private Sub InsertHistorical(ByVal oOrder As ZenveLor.IOrder)

        'to avoid dupes, remove first if need be
        RemoveHistorical(oOrder)

        Dim sOrderTable As String = SQLFixup(HIST_CONFIRMATIONS_TABLE)
        Dim sSQL As String
        Dim rsConfirm As DAO.Recordset
        Dim bsDataCache As System.IO.MemoryStream
        Dim bwData As System.IO.BinaryWriter

        'insert the order into the file
        sSQL = "Select * From [" & sOrderTable & "] Where [Brokerage] = '" & SQLFixup(msBroker) _
            & "' AND       [AccountName] = '" & SQLFixup(oOrder.AccountName) _
            & "' AND       [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) _
            & "' AND       [Symbol] = '" & SQLFixup(oOrder.Symbol) _
            & "' AND       [Country] = '" & SQLFixup(oOrder.Country) _
            & "' AND       [Exchange] = '" & SQLFixup(oOrder.Exchange) _
            & "' AND       [SymbolType] = " & CStr(oOrder.SymbolType) _
            & " AND       [Date] = #" & DateFormatToUS(oOrder.OrderDate) & "#"

        ' Jet reads a #...# date literal in month/day/year order, so the text from DateFormatToUS
        ' has to be in that order.
        rsConfirm = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        bsDataCache = New System.IO.MemoryStream
        bwData = New System.IO.BinaryWriter(bsDataCache)
        'write the order to the binary stream
        oOrder.ToBinary(bwData)
        rsConfirm.AddNew()
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Brokerage").Value = msBroker
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("AccountName").Value = oOrder.AccountName
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("OrderNumber").Value = oOrder.OrderNumber
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Symbol").Value = oOrder.Symbol
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Country").Value = oOrder.Country
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Exchange").Value = oOrder.Exchange
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("SymbolType").Value = oOrder.SymbolType
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Periodicity").Value = oOrder.Periodicity
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Compression").Value = oOrder.Compression
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        rsConfirm.Fields("Date").Value = DateFormatToUS(oOrder.OrderDate)
        'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirm.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        AppendBinaryData(bsDataCache, rsConfirm.Fields("OrderData"))
        rsConfirm.Update()
        ' Closed only after AppendBinaryData has read the stream, for the same reason as in
        ' InsertOpen.
        bwData.Close()

        rsConfirm.Close()
        rsConfirm = Nothing
    End Sub

    ''' <summary>
    ''' Finds the row by Brokerage and OrderNumber only and rewrites the first match. Brokerage
    ''' itself is never changed here. When no row exists nothing is written, so adding a new
    ''' confirmation has to go through Insert.
    ''' </summary>
    Private Sub UpdateOpen(ByVal oOrder As ZenveLor.IOrder)
        Const sOrderTable As String = OPEN_CONFIRMATIONS_TABLE

        Dim rsConfirms As DAO.Recordset
        Dim bsDataCache As System.IO.MemoryStream
        Dim bwData As System.IO.BinaryWriter
        Dim sSQL As String

        'update the order in the file
        sSQL = "Select * From [" & sOrderTable & "] Where [Brokerage] = '" _
           & SQLFixup(msBroker) & "' AND " _
           & "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) & "'"

        rsConfirms = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        'see if we found a record
        If rsConfirms.EOF = False Then
            bsDataCache = New System.IO.MemoryStream
            bwData = New System.IO.BinaryWriter(bsDataCache)
            'now write the order to the binary stream
            oOrder.ToBinary(bwData)

            rsConfirms.Edit()
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("AccountName").Value = oOrder.AccountName
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("OrderNumber").Value = oOrder.OrderNumber
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("Symbol").Value = oOrder.Symbol
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("Country").Value = oOrder.Country
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("Exchange").Value = oOrder.Exchange
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("SymbolType").Value = oOrder.SymbolType
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("Periodicity").Value = oOrder.Periodicity
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("Compression").Value = oOrder.Compression
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            rsConfirms.Fields("Date").Value = DateFormatToUS(oOrder.OrderDate)
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            AppendBinaryData(bsDataCache, rsConfirms.Fields("OrderData"))
            rsConfirms.Update()
            ' The writer also closes bsDataCache, so it has to stay open until AppendBinaryData
            ' has run.
            bwData.Close()
        End If
        rsConfirms.Close()
        rsConfirms = Nothing
    End Sub

    ''' <summary>
    ''' Unlike the delete and insert paths, this filter also requires Event to equal OrderEvent.
    ''' Only OrderData is rewritten, so the key columns keep their stored values even when the
    ''' order's own properties have changed. When no row matches, nothing is written.
    ''' </summary>
    Private Sub UpdateHistorical(ByVal oOrder As ZenveLor.IOrder)
        Const sOrderTable As String = HIST_CONFIRMATIONS_TABLE

        Dim rsConfirms As DAO.Recordset
        Dim bsDataCache As System.IO.MemoryStream
        Dim bsOrderData As System.IO.BinaryWriter
        Dim sSQL As String

        'update the order in the history file
        sSQL = "Select [OrderData] From [" & sOrderTable _
           & "] Where [Brokerage] = '" & SQLFixup(msBroker) _
           & "' AND " _
           & "      [AccountName] = '" & SQLFixup(oOrder.AccountName) _
           & "' AND " _
           & "      [OrderNumber] = '" & SQLFixup(oOrder.OrderNumber) _
           & "' AND " _
           & "      [Symbol] = '" & SQLFixup(oOrder.Symbol) _
           & "' AND " _
           & "      [Country] = '" & SQLFixup(oOrder.Country) _
           & "' AND " _
           & "      [Exchange] = '" & SQLFixup(oOrder.Exchange) _
           & "' AND " _
           & "      [SymbolType] = " & CStr(oOrder.SymbolType) _
           & " AND " _
           & "      [Date] = #" & DateFormatToUS(oOrder.OrderDate) & "#" _
           & " AND " _
           & "      [Event] = " & CStr(oOrder.OrderEvent)

        rsConfirms = moBrokerageDB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        'see if we found a record
        If rsConfirms.EOF = False Then
            bsDataCache = New System.IO.MemoryStream
            bsOrderData = New System.IO.BinaryWriter(bsDataCache)

            'write the order to the binary stream
            oOrder.ToBinary(bsOrderData)

            rsConfirms.Edit()
            'UPGRADE_WARNING: Couldn't resolve default property of object rsConfirms.Fields. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            AppendBinaryData(bsDataCache, rsConfirms.Fields("OrderData"))
            rsConfirms.Update()

            ' Closing the writer also closes bsDataCache, which is why it comes after the append.
            bsOrderData.Close()
        End If
        rsConfirms.Close()
        rsConfirms = Nothing
    End Sub

    ''' <summary>
    ''' Uses the same eight fields as the stored query; Event is not part of the match.
    ''' </summary>
    Private Sub RemoveHistorical(ByVal oOrder As ZenveLor.IOrder)
        If moBrokerageDB Is Nothing Then Exit Sub

        Dim sOrderTable As String
        Dim queDef As DAO.QueryDef

        sOrderTable = SQLFixup(HIST_CONFIRMATIONS_TABLE)

        'rem the order from the history file as well
        queDef = moBrokerageDB.QueryDefs(sOrderTable & QUERYDEF_DELETE_HIST)
        SetOrderKey(queDef, oOrder)
        queDef.Execute()
    End Sub

    ''' <summary>
    ''' Every parameter declared by the stored query is set before Execute, because a query run with
    ''' an unset parameter fails.
    ''' </summary>
    Private Sub RemoveOpen(ByVal oOrder As ZenveLor.IOrder)
        If moBrokerageDB Is Nothing Then Exit Sub

        Dim sOrderTable As String
        Dim queDef As DAO.QueryDef

        sOrderTable = OPEN_CONFIRMATIONS_TABLE

        ' Looking up a stored query that does not exist raises an error, so SetupQueryDefs must
        ' already have run against this database.
        queDef = moBrokerageDB.QueryDefs(sOrderTable & QUERYDEF_DELETE_OPEN)
        SetOrderKey(queDef, oOrder)
        queDef.Execute()
    End Sub

    ''' <summary>
    ''' Sets the eight key fields of an order on a query declared with the by-order parameters
    ''' (the stored delete queries and InsertOpen's lookup).
    ''' </summary>
    Private Sub SetOrderKey(ByVal queDef As DAO.QueryDef, ByVal oOrder As ZenveLor.IOrder)
        queDef.Parameters("parBrokerage").Value = msBroker
        queDef.Parameters("parAccountName").Value = oOrder.AccountName
        queDef.Parameters("parOrderNumber").Value = oOrder.OrderNumber
        queDef.Parameters("parSymbol").Value = oOrder.Symbol
        queDef.Parameters("parCountry").Value = oOrder.Country
        queDef.Parameters("parExchange").Value = oOrder.Exchange
        queDef.Parameters("parSymbolType").Value = oOrder.SymbolType
        queDef.Parameters("parDate").Value = DateFormatToUS(oOrder.OrderDate)
    End Sub
End Class
