' A user control that lists one account's cash transactions in a grid and reports add, edit and
' delete requests to its host through events, without changing any data itself. Initialize must
' run first: it builds one DataTable shared by every account, wraps it in the DataView that the
' grid is bound to, and applies the sort string saved in the INI. ChangeAccount narrows that view
' to one account and rebuilds the account's rows through AddTransactions when the counts differ.
' The click handlers read the Transaction Number from the selected view row and raise the matching
' event. Terminate writes the grid layout and sort back to the INI and clears the shared fields,
' so it has to be the last call.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize

Friend Class ctlCashTransactions

#Region "Private Constants"

    ''' <summary>
    ''' The INI section and key for the view's sort string, read in Initialize and written in
    ''' Terminate.
    ''' </summary>
    Private Const INI_SECTION_SETTINGS As String = "CashTrans Control Settings"
    Private Const INI_ITEM_CASH_TRANS_SORT As String = "CashTrans Sort"

#End Region

#Region "Internal Events"

    ''' <summary>
    ''' Raised only when an account has been chosen, that is when msAccountName is not empty.
    ''' </summary>
    Friend Event OnTransactionAdd(ByVal sAccountName As String)
    ''' <summary>
    ''' nTransactionNumber is the number given in AddTransactions, which is the transaction's
    ''' zero-based position in oAccount.Transactions.
    ''' </summary>
    Friend Event OnTransactionDelete(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)
    Friend Event OnTransactionEdit(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)

#End Region

#Region "Private properties"

    ''' <summary>
    ''' Created in InitializeGrid and declared WithEvents so that
    ''' moGridTransactions_SelectionChanged is hooked up; set to Nothing in Terminate.
    ''' </summary>
    Private WithEvents moGridTransactions As VelnoMex.CGrid
    ''' <summary>
    ''' Holds the rows of every account loaded so far; views with a RowFilter pick out one account.
    ''' </summary>
    Private mdtTransactions As DataTable
    ''' <summary>
    ''' The view the grid shows. Its RowFilter selects the current account, and its Sort follows
    ''' header clicks, so grid row indexes are positions in this view and not in the table.
    ''' </summary>
    Private mdvTransactions As DataView
    Private moCustomSort As SyvaNo.CCustomSort
    ''' <summary>
    ''' Set by ChangeAccount; the three transaction events are raised only while it is non-empty.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' When True, Add, Edit and Delete are disabled and hidden and the right-click menu is not
    ''' shown.
    ''' </summary>
    Private mbVirtualBroker As Boolean

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

#Region " Boilerplate control code "

    Protected Overrides Sub TranslateForm()
        cmdAddEntry.Text = TL("&Add Entry")
        cmdEditEntry.Text = TL("&Edit Entry")
        cmdDeleteEntry.Text = TL("&Delete Entry")

        ttMain.SetToolTip(tdbCashTrans, TL("Cash Transactions"))
    End Sub

#End Region

#Region " Component UI Events "

    ''' <summary>
    ''' Add needs no selected row, only a current account.
    ''' </summary>
    Private Sub cmdAddTransaction_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddEntry.Click, mnuAddEntry.Click

        Dim sHR As String = String.Empty

        Try
            If msAccountName.Length > 0 Then
                RaiseEvent OnTransactionAdd(msAccountName)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ' Runs only when FilterNativeException returns True. Because the filter runs in the
            ' When clause, before the stack unwinds, it can fill sHR from the exception pointers;
            ' when it returns False the exception passes to the caller.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try
    End Sub

    Private Sub cmdDeleteEntry_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteEntry.Click, mnuDeleteEntry.Click

        Dim sHR As String = String.Empty

        Try
            Dim nTransactionRow As Integer
            Dim nTransactionNumber As Integer

            If tdbCashTrans.SelectedRows.Count > 0 Then
                ' SelectedRows(0) is a position in the sorted and filtered view, so the number is
                ' read through mdvTransactions and refers to the row the user sees.
                nTransactionRow = tdbCashTrans.SelectedRows(0)
                ' Item returns Object; with Option Strict Off it converts implicitly to Integer.
                nTransactionNumber = mdvTransactions(nTransactionRow).Item("Transaction Number")
                If msAccountName.Length > 0 Then
                    RaiseEvent OnTransactionDelete(msAccountName, nTransactionNumber)
                End If
            Else
                MsgBox(TL("Select a transaction to edit."), MsgBoxStyle.Information, TL("Edit Entry"))
            End If

            Return

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try
    End Sub

    Private Sub cmdEditEntry_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditEntry.Click, mnuEditEntry.Click

        Dim sHR As String = String.Empty

        Try

            Dim nTransactionRow As Integer
            Dim nTransactionNumber As Integer

            If tdbCashTrans.SelectedRows.Count > 0 Then
                nTransactionRow = tdbCashTrans.SelectedRows(0)
                ' Same lookup as in cmdDeleteEntry_Click: the view position gives the per-account
                ' Transaction Number.
                nTransactionNumber = mdvTransactions(nTransactionRow).Item("Transaction Number")
                If msAccountName.Length > 0 Then
                    RaiseEvent OnTransactionEdit(msAccountName, nTransactionNumber)
                End If
            Else
                MsgBox(TL("Select a transaction to edit."), MsgBoxStyle.Information, TL("Edit Entry"))
            End If

            Return

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try
    End Sub

    Private Sub moGridTransactions_SelectionChanged() Handles moGridTransactions.SelectionChanged

        Dim sHR As String = String.Empty

        Try
            ' Edit and Delete both need a selected row and a non-virtual broker; this keeps the
            ' buttons matched to the selection after Initialize sets their first state.
            cmdEditEntry.Enabled = tdbCashTrans.SelectedRows.Count <> 0 And Not mbVirtualBroker
            cmdDeleteEntry.Enabled = tdbCashTrans.SelectedRows.Count <> 0 And Not mbVirtualBroker

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try

    End Sub

    Private Sub tdbCashTrans_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbCashTrans.MouseUp

        Dim sHR As String = String.Empty

        Try
            ' Only a right-click opens the menu, and never for a virtual broker. Add stays
            ' visible, while Edit and Delete show only when a row is selected.
            If e.Button = Windows.Forms.MouseButtons.Right And Not mbVirtualBroker Then
                mnuEditEntry.Visible = tdbCashTrans.SelectedRows.Count > 0
                mnuDeleteEntry.Visible = tdbCashTrans.SelectedRows.Count > 0
                ' e.X and e.Y are relative to the grid, so the menu opens at the pointer.
                mnuTransactions.Show(tdbCashTrans, New Point(e.X, e.Y))
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try
    End Sub

    ''' <summary>
    ''' Sorting is done by the view, not by the grid, because AllowSort is False in InitializeGrid.
    ''' </summary>
    Private Sub tdbCashTrans_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbCashTrans.HeadClick

        Dim sHR As String = String.Empty

        Try
            'Clear current selection
            moGridTransactions.SelectRow(-1)
            'Sort ascending/descending
            mdvTransactions.Sort = moCustomSort.GetSort(tdbCashTrans.Splits(0).DisplayColumns(e.ColIndex))
            'Display sort image
            moCustomSort.SetSort(tdbCashTrans.Splits(0).DisplayColumns, mdvTransactions.Sort)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try
    End Sub

    ''' <summary>
    ''' Called for the Net(+/-) column only, because InitializeGrid sets FetchStyle on that column
    ''' alone.
    ''' </summary>
    Private Sub tdbCashTrans_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbCashTrans.FetchCellStyle

        Dim sHR As String = String.Empty
        Dim sColumn As String
        Dim fValue As Double

        Try
            sColumn = e.Column.DataColumn.DataField
            ' Skips requests for row indexes outside the filtered view.
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            If sColumn.CompareTo("Net(+/-)") = 0 Then
                ' Values within a cent of zero count as zero: 25.00 turns green, -0.50 red, and
                ' 0.005 stays black.
                fValue = CSng(mdvTransactions.Item(e.Row).Item(sColumn))
                If fValue > 0.01 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf fValue < -0.01 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try
    End Sub

    ''' <summary>
    ''' For the Date column, a value at exactly 00:00:00 is shown as its date alone, while a value
    ''' at 14:30:00 keeps the grid's default text with the time.
    ''' </summary>
    Private Sub tdbCashTrans_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbCashTrans.FormatText

        Dim sHR As String = String.Empty
        Dim sColumn As String
        Dim dtTime As System.DateTime

        Try
            sColumn = e.Column.DataField
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            'Show only the date when the transaction has no time of day
            If StrComp(sColumn, "Date", CompareMethod.Text) = 0 Then
                dtTime = mdvTransactions.Item(e.Row).Item(sColumn)
                If Hour(dtTime).CompareTo(0) = 0 And Minute(dtTime).CompareTo(0) = 0 And Second(dtTime).CompareTo(0) = 0 Then
                    e.Value = dtTime.Date
                End If
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHR)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHR), True)

        End Try

    End Sub

#End Region

#Region " Interface functions and subs "

    ''' <summary>
    ''' The order matters: the table must exist before the view wraps it, and the view must exist
    ''' before its sort is loaded and before InitializeGrid binds the grid to it. An empty saved
    ''' sort leaves the view in table order.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As VelnoMex.CIni, ByVal bVirtualBroker As Boolean)
        InitializeDataTable()
        mbVirtualBroker = bVirtualBroker
        mdvTransactions = New DataView(mdtTransactions)
        moCustomSort = New SyvaNo.CCustomSort()
        mdvTransactions.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_CASH_TRANS_SORT, "")
        InitializeGrid(oINI)
        cmdAddEntry.Enabled = Not mbVirtualBroker
        ' Edit and Delete start enabled only if a row is already selected; SelectionChanged keeps
        ' them up to date after that.
        cmdEditEntry.Enabled = tdbCashTrans.SelectedRows.Count <> 0 And Not mbVirtualBroker
        cmdDeleteEntry.Enabled = tdbCashTrans.SelectedRows.Count <> 0 And Not mbVirtualBroker
        ' Add shows exactly when it is enabled, so it is hidden for a virtual broker.
        cmdAddEntry.Visible = cmdAddEntry.Enabled
        ' The broker alone decides whether Edit and Delete show; the selection only enables them.
        cmdEditEntry.Visible = Not mbVirtualBroker
        cmdDeleteEntry.Visible = Not mbVirtualBroker
    End Sub

    ''' <summary>
    ''' Builds the table for all accounts. Its column names are the ones that the grid setup, the
    ''' filters, the sort and the cell handlers look up.
    ''' </summary>
    Private Sub InitializeDataTable()

        ' Four elements, indexes 0 to 3, one for each primary key column.
        Dim daColumns(3) As DataColumn

        mdtTransactions = New DataTable("CashTrans")
        mdtTransactions.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Transaction Number", Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Type", Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Date", Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("In", Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Out", Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Fees", Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Net(+/-)", Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Memo", Type.GetType("System.String"))

        'Set the primary key to something unique
        daColumns(0) = mdtTransactions.Columns.Item("Type")
        ' Transaction Number restarts at 0 for each account, so Account Name is part of the key.
        ' Adding a row whose four key values are already in the table throws a
        ' ConstraintException.
        daColumns(1) = mdtTransactions.Columns.Item("Date")
        daColumns(2) = mdtTransactions.Columns.Item("Account Name")
        daColumns(3) = mdtTransactions.Columns.Item("Transaction Number")
        mdtTransactions.PrimaryKey = daColumns

    End Sub

    Private Sub InitializeGrid(ByVal oINI As VelnoMex.CIni)

        ' Nine widths, the same count as the table's nine columns.
        Dim naColumnWidths(8) As Integer

        naColumnWidths(0) = 80
        naColumnWidths(1) = 130
        naColumnWidths(2) = 60
        naColumnWidths(3) = 60
        naColumnWidths(4) = 50
        naColumnWidths(5) = 60
        naColumnWidths(6) = 80
        naColumnWidths(7) = 80
        naColumnWidths(8) = 80

        VelnoMex.CGrid.InitGrid(tdbCashTrans)
        VelnoMex.CGrid.LoadGrid(oINI, tdbCashTrans, naColumnWidths)
        moGridTransactions = New VelnoMex.CGrid(tdbCashTrans, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectNone, True)

        moGridTransactions.PageOneRow = True

        tdbCashTrans.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbCashTrans.AllowColSelect = False

        ' Account Name and Transaction Number are hidden because they are used only for filtering
        ' and for the event arguments.
        tdbCashTrans.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbCashTrans.Splits(0).DisplayColumns("Transaction Number").Visible = False
        tdbCashTrans.Splits(0).DisplayColumns("In").DataColumn.NumberFormat = "Currency"
        tdbCashTrans.Splits(0).DisplayColumns("Out").DataColumn.NumberFormat = "Currency"
        tdbCashTrans.Splits(0).DisplayColumns("Fees").DataColumn.NumberFormat = "Currency"
        tdbCashTrans.Splits(0).DisplayColumns("Net(+/-)").DataColumn.NumberFormat = "Currency"

        ' Needed for tdbCashTrans_FetchCellStyle to be called for this column.
        tdbCashTrans.Splits(0).DisplayColumns("Net(+/-)").FetchStyle = True
        tdbCashTrans.FetchRowStyles = True

        tdbCashTrans.AllowSort = False
        ' Binds the grid to the view, not to the table, so filter and sort changes show at once.
        tdbCashTrans.SetDataBinding(mdvTransactions, "", True)
    End Sub

    Friend Sub Terminate(ByVal oINI As VelnoMex.CIni)

        ' Saves before anything is disposed, since mdvTransactions.Sort is read here.
        VelnoMex.CGrid.SaveGrid(oINI, tdbCashTrans)
        oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_CASH_TRANS_SORT, mdvTransactions.Sort)

        ' After this the view, grid wrapper and sorter are Nothing, and any later call that uses
        ' them fails.
        mdvTransactions.Dispose()
        moCustomSort.Dispose()

        mdvTransactions = Nothing
        moGridTransactions = Nothing
        moCustomSort = Nothing

    End Sub

    ''' <summary>
    ''' Filters the shared view to this account, with the name passed through SQLFixup before it is
    ''' placed between quotes.
    ''' </summary>
    Friend Sub ChangeAccount(ByVal oAccount As ZenveLor.IAccount)
        msAccountName = oAccount.AccountName
        mdvTransactions.RowFilter = "[Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(msAccountName) & "'"
        ' Only the counts are compared. If the view holds 3 rows and the account reports 5, all 5
        ' are rebuilt; an account whose transactions changed but kept the same count keeps its old
        ' rows until UpdateAccount is called.
        If mdvTransactions.Count <> oAccount.NumTransactions Then
            UpdateAccount(oAccount)
        End If
        ' The old selection index would point at a row of the new account, so the selection is
        ' cleared.
        moGridTransactions.SelectRow(-1)
    End Sub

    ''' <summary>
    ''' Rebuilds the account's rows without the count check that ChangeAccount does.
    ''' </summary>
    Friend Sub UpdateAccount(ByVal oAccount As ZenveLor.IAccount)
        AddTransactions(oAccount)
    End Sub

    ''' <summary>
    ''' Uses its own filtered view, so the RowFilter and Sort of the bound view are left alone.
    ''' </summary>
    Private Sub AddTransactions(ByVal oAccount As ZenveLor.IAccount)

        Dim dvTransactions As DataView
        Dim drTransaction As DataRow
        ' Starts at 0 because an Integer starts at zero, so the first transaction gets number 0.
        Dim nTransactionNum As Integer
        Dim transTransaction As ZenveLor.IAccount.TypeAccountTransaction

        dvTransactions = New DataView(mdtTransactions)
        dvTransactions.RowFilter = "[Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(oAccount.AccountName) & "'"

        ' Each Delete takes the row out of this filtered view, so deleting index 0 repeatedly
        ' empties it.
        Do While dvTransactions.Count > 0
            dvTransactions.Delete(0)
        Loop

        For Each transTransaction In oAccount.Transactions

            drTransaction = mdtTransactions.NewRow

            ' Any other transaction type fills only Date, Memo, Account Name and Transaction
            ' Number; Type gets an empty string and the amount columns stay empty.
            Select Case transTransaction.nTransType
                Case ZenveLor.IAccount.enuTransactionType.enuDeposit
                    drTransaction("Type") = "Deposit"
                    drTransaction("In") = transTransaction.dAmount
                    drTransaction("Out") = 0
                    drTransaction("Fees") = 0
                    drTransaction("Net(+/-)") = transTransaction.dAmount
                Case ZenveLor.IAccount.enuTransactionType.enuWithdrawal
                    drTransaction("Type") = "Withdrawal"
                    drTransaction("In") = 0
                    ' Out and Net take the negative of dAmount; a withdrawal with dAmount 100
                    ' gives Out -100 and Net -100, which FetchCellStyle colours red.
                    drTransaction("Out") = -transTransaction.dAmount
                    drTransaction("Fees") = 0
                    drTransaction("Net(+/-)") = -transTransaction.dAmount
                Case ZenveLor.IAccount.enuTransactionType.enuFee
                    drTransaction("Type") = "Fee"
                    drTransaction("In") = 0
                    drTransaction("Out") = 0
                    ' A fee is stored like a withdrawal, but in the Fees column.
                    drTransaction("Fees") = -transTransaction.dAmount
                    drTransaction("Net(+/-)") = -transTransaction.dAmount
                Case Else
                    drTransaction("Type") = String.Empty
            End Select

            drTransaction("Date") = transTransaction.dTransDate
            drTransaction("Memo") = transTransaction.sMemo
            drTransaction("Account Name") = oAccount.AccountName
            drTransaction("Transaction Number") = nTransactionNum

            ' Rows.Add checks the four-column primary key.
            mdtTransactions.Rows.Add(drTransaction)

            ' The counter goes up for every transaction, including the untyped ones, so the
            ' numbers follow the positions in oAccount.Transactions.
            nTransactionNum = nTransactionNum + 1

        Next

        dvTransactions.Dispose()

    End Sub

    ''' <summary>
    ''' Drops every row of the named account by the same delete loop used in AddTransactions.
    ''' </summary>
    Friend Sub RemoveByAccount(ByVal sAccountName As String)

        Dim dvRemove As DataView

        dvRemove = New DataView(mdtTransactions)
        dvRemove.RowFilter = "[Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(sAccountName) & "'"

        Do While dvRemove.Count > 0
            dvRemove.Delete(0)
        Loop

        ' AcceptChanges applies to the whole table, so it commits the pending changes of every
        ' account, not only this one.
        mdtTransactions.AcceptChanges()

        dvRemove.Dispose()

    End Sub

#End Region

End Class
