' Lets the user build or edit one open or historical position as a list of dated transactions.
' Initialize clones the caller's position into moPosition and builds the transaction DataTable,
' its date-sorted DataView and the bound grid. In insert mode cmdSetSymbol_Click must first accept
' a symbol; it fills the clone's symbol fields and unlocks the memo, Add and OK controls. Add,
' Edit and Delete change the clone through frmNewTransaction or the position's own methods,
' re-sort it by date and rebuild the grid rows with AddTransactions. OK or Enter returns
' DialogResult.OK only after ValidateInput passes, and GetValues then copies the clone's symbol
' data and transactions into the caller's position. PaperClient must be set before Initialize,
' because Initialize reads mbPaper to decide whether the country controls are shown.
Option Explicit On

Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modOptionsUtils

Public Class frmNewPosition

	Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Symbol lookup service passed to Initialize; when it is Nothing, cmdSetSymbol_Click can never
    ''' accept a symbol.
    ''' </summary>
    Private moOTUtility As ZenveLor.IOTUtility
    ''' <summary>
    ''' Holds one row per transaction of the working position and is filled only by AddTransactions.
    ''' </summary>
    Private mdtTransactions As DataTable
    ''' <summary>
    ''' Date-sorted view bound to the grid; grid row indexes (e.Row, SelectedRows) are positions in
    ''' this view, not in the table or in the Transactions array.
    ''' </summary>
    Private mdvTransactions As DataView
    ''' <summary>
    ''' Wrapper around tdbHPTransactions, created in InitializeGrids; it is declared WithEvents to
    ''' receive SelectionChanged.
    ''' </summary>
    Private WithEvents moGridTransactions As CGrid
    ''' <summary>
    ''' Both flags are set by Initialize: mbEdit chooses the edit or insert layout, and mbHistorical
    ''' chooses the validation rules and whether GetValues keeps the realized P/L.
    ''' </summary>
    Private mbEdit As Boolean
    Private mbHistorical As Boolean

    ''' <summary>
    ''' Working clone of the caller's position; symbol changes, Add, Edit and Delete all go here,
    ''' and the caller's object is written only by GetValues.
    ''' </summary>
    Private moPosition As ZenveLor.IPosition
    Private moDataManager As ZenveLor.IDataManager

    Private mConnExchange As CADOConnection

    ''' <summary>
    ''' Set through PaperClient; when True the user picks the lookup country, otherwise symbols are
    ''' always looked up under US.
    ''' </summary>
    Private mbPaper As Boolean

    ''' <summary>
    ''' Raised by moGridTransactions once InitializeGrids creates it; Initialize applies the same
    ''' enabling rule once to set the starting state.
    ''' </summary>
    Private Sub moGridTransactions_SelectionChanged() Handles moGridTransactions.SelectionChanged

        Dim sNatStackTrace As String = String.Empty

        Try

            'Enable edit and delete buttons when row in transaction grid is selected
            cmdEdit.Enabled = Not (tdbHPTransactions.SelectedRows.Count = 0)
            cmdDelete.Enabled = Not (tdbHPTransactions.SelectedRows.Count = 0)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Changes only the displayed text; the values stored in the view stay as they are.
    ''' </summary>
    Private Sub tdbHPTransactions_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbHPTransactions.FormatText

        Dim sNatStackTrace As String = String.Empty

        Try

            'Ensure time is not show on entry dates
            Dim sColumn As String = e.Column.DataField
            ' Indexes outside the view have no backing row, so those cells keep the grid's default
            ' text.
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            ' Order Action and Order Type are stored as Int16 codes; InitializeGrids sets their
            ' NumberFormat to FormatText Event so the grid calls this handler to turn the codes
            ' into names.
            If StrComp(sColumn, "Order Action", CompareMethod.Text) = 0 Then
                Dim nOrderAction As ZenveLor.IOrder.enuOrderAction = CInt(mdvTransactions(e.Row)(sColumn))
                e.Value = COrderUtils.OrderActionToString(nOrderAction)
            ElseIf StrComp(sColumn, "Order Type", CompareMethod.Text) = 0 Then
                Dim nOrderType As ZenveLor.IOrder.enuOrderType = CInt(mdvTransactions(e.Row)(sColumn))
                e.Value = COrderUtils.OrderTypeToString(nOrderType)
            ElseIf StrComp(sColumn, "Transaction Date", CompareMethod.Text) = 0 Then

                Dim dDate As Date = CDate(mdvTransactions(e.Row)(sColumn))
                ' Only a timestamp at exactly 00:00:00 is shortened to its date alone; any other
                ' time of day keeps the grid's normal date-time text.
                If (Hour(dDate).CompareTo(0) = 0 And Minute(dDate).CompareTo(0) = 0 And Second(dDate).CompareTo(0) = 0) Then
                    e.Value = CStr(dDate.Date)
                End If

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
        End Try

    End Sub

    Private Sub tdbHPTransactions_FetchCellStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbHPTransactions.FetchCellStyle

        Dim sNatStackTrace As String = String.Empty

        Try

            Dim sColumn As String = e.Column.DataColumn.DataField
            ' Same guard as in FormatText: rows outside the view are left unstyled.
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            ' Only the Transaction Amount column has FetchStyle turned on in InitializeGrids, and
            ' amounts are coloured by sign: positive green, negative red, zero black.
            If sColumn.ToUpper.CompareTo("Transaction Amount".ToUpper) = 0 Then
                Dim dAmount As Double = CDbl(mdvTransactions(e.Row)(sColumn))
                If dAmount > 0 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf dAmount < 0 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sNatStackTrace As String = String.Empty

        Try
            ' Closes without copying anything back, since the caller's position is changed only
            ' through GetValues.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
		End Try

    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        Dim sNatStackTrace As String = String.Empty

        Try

            ' ValidateInput shows its own message when it fails, so the form simply stays open; OK
            ' is returned only for transactions that pass the open or historical rules.
            If ValidateInput() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
		End Try

	End Sub

    Private Sub frmTemplate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim sNatStackTrace As String = String.Empty

        Try
            ' Enter works like the OK button and goes through the same ValidateInput check.
            If e.KeyCode = Keys.Enter Then
                If ValidateInput() Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
		End Try

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

        Dim sNatStackTrace As String = String.Empty

        Try

            Dim frmNewTrans As New frmNewTransaction

            Dim dialogres As Windows.Forms.DialogResult
            Dim oTrans As ZenveLor.IPosition.TypePositionTransaction

            ' The dialog starts from a blank transaction; the True flag and the position's symbol
            ' type go to frmNewTransaction.Initialize, which cmdEdit_Click calls with False and
            ' the selected row's values.
            frmNewTrans.Initialize(New ZenveLor.IPosition.TypePositionTransaction, True, moPosition.SymbolType)
            dialogres = frmNewTrans.ShowDialog(Me.Parent)

            If dialogres = Windows.Forms.DialogResult.OK Then
                ' The new transaction is added with an empty first argument, and the array is
                ' re-sorted by date before AddTransactions renumbers the rows, so the hidden
                ' Transaction Number values match array positions in date order.
                frmNewTrans.GetValues(moPosition, moOTUtility, moDataManager, oTrans)
                moPosition.AddTransaction("", oTrans.dTransDate, oTrans.nOrderAction, oTrans.nOrderType, oTrans.bMultiLeg, oTrans.fQuantity, oTrans.dPrice, oTrans.dCommission, oTrans.dFees, oTrans.dAmount)
                Array.Sort(moPosition.Transactions, New CTransactionSorter)
                AddTransactions(moPosition)
            End If
            ' Disposed on both the OK and Cancel paths, because a form shown with ShowDialog is
            ' not disposed when it closes.
            frmNewTrans.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
        End Try

    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click

        Dim sNatStackTrace As String = String.Empty

        Try

            Dim frmNewTrans As New frmNewTransaction
            Dim dialogres As Windows.Forms.DialogResult
            Dim nRow As Integer
            Dim nMode As Integer
            Dim oTrans As ZenveLor.IPosition.TypePositionTransaction

            If tdbHPTransactions.SelectedRows.Count > 0 Then
                'Get the selected row values from dataview and save in trans object
                nRow = tdbHPTransactions.SelectedRows(0)
                ' nRow is a position in the date-sorted view; the hidden Transaction Number kept
                ' in nMode is what identifies the transaction in moPosition for EditTransaction.
                oTrans.dTransDate = CDate(mdvTransactions(nRow).Item("Transaction Date"))
                oTrans.nOrderAction = CInt(mdvTransactions(nRow).Item("Order Action"))
                oTrans.nOrderType = CInt(mdvTransactions(nRow).Item("Order Type"))
                oTrans.fQuantity = CSng(mdvTransactions(nRow).Item("Quantity"))
                oTrans.dPrice = CDbl(mdvTransactions(nRow).Item("Price"))
                oTrans.dCommission = CDbl(mdvTransactions(nRow).Item("Commission"))
                oTrans.dAmount = CDbl(mdvTransactions(nRow).Item("Transaction Amount"))
                nMode = CInt(mdvTransactions(nRow).Item("Transaction Number"))

                frmNewTrans.Initialize(oTrans, False, moPosition.SymbolType)
                dialogres = frmNewTrans.ShowDialog(Me.Parent)

                If dialogres = Windows.Forms.DialogResult.OK Then
                    frmNewTrans.GetValues(moPosition, moOTUtility, moDataManager, oTrans)
                    ' EditTransaction receives the number read before the dialog opened; the
                    ' re-sort afterwards lets a changed date move the transaction, and
                    ' AddTransactions then renumbers every row.
                    moPosition.EditTransaction(nMode, "", oTrans.dTransDate, oTrans.nOrderAction, oTrans.nOrderType, oTrans.fQuantity, oTrans.dPrice, oTrans.dCommission, oTrans.dAmount)
                    Array.Sort(moPosition.Transactions, New CTransactionSorter)
                    AddTransactions(moPosition)
                End If
                frmNewTrans.Dispose()
            Else

                MsgBox(TL("Select a transaction to edit."), MsgBoxStyle.Information, TL("Edit Transaction"))

            End If
            

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
        End Try

    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

        Dim sNatStackTrace As String = String.Empty

        Try

            Dim nRow As Integer, nID As Integer
            Dim response As MsgBoxResult

            If tdbHPTransactions.SelectedRows.Count > 0 Then
                nRow = tdbHPTransactions.SelectedRows(0)
                ' Delete goes by the hidden Transaction Number rather than the view row, because
                ' the view is sorted by date while the numbers follow the Transactions array
                ' order.
                nID = CInt(mdvTransactions(nRow)("Transaction Number"))

                response = MsgBox(TL("Are you sure you want to delete the selected transaction?"), MsgBoxStyle.YesNo, TL("Confirm Transaction Removal"))

                If response = MsgBoxResult.Yes Then
                    moPosition.DeleteTransaction(nID)
                    ' The grid is rebuilt, so the remaining rows are numbered again from 0 in the
                    ' array's current order.
                    AddTransactions(moPosition)
                End If
            Else

                MsgBox(TL("Select a transaction to delete."), MsgBoxStyle.Information, TL("Delete Transaction"))

            End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
		End Try

    End Sub

    Private Sub cmdSetSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetSymbol.Click

        Dim sNatStackTrace As String = String.Empty

        Try

            Dim bValidated As Boolean = False

            ' An empty symbol stops here, before any lookup is made.
            If txtSymbol.Text.Length = 0 Then
                MsgBox(TL("Please give a symbol before creating a position."), MsgBoxStyle.Information, TL("No Symbol Given"))
                Exit Sub
            End If

            If Not (moOTUtility Is Nothing) Then
                'validate symbol
                Dim oSymInfo As ZenveLor.INSSymbol
                ' Non-paper clients always look symbols up under US; paper clients use the chosen
                ' country, uppercased for the lookup.
                Dim sCountry As String = "US"

                If mbPaper Then
                    sCountry = cmbCountry.Text
                End If

                If moOTUtility.GetSymbolInfo(txtSymbol.Text, sCountry.ToUpper, oSymInfo) Then
                    ' Composite, custom basket and group symbols are rejected with their own
                    ' message and leave the method directly, so the not-found message below is not
                    ' shown as well.
                    If oSymInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeComposite Or oSymInfo.SymbolType = ZenveLor.enuSymbolType.enuCustomBasket Or oSymInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeGroup Then

                        MsgBox(TL("Could not obtain symbol information for the symbol. " & vbNewLine & "Ensure this is not a composite chart or custom symbol of some kind."), MsgBoxStyle.Information, TL("Symbol Validation"))
                        Exit Sub

                    End If

                    ' Values from the lookup replace the clone's symbol data; the symbol is kept
                    ' in uppercase, as GetValues also does.
                    moPosition.Symbol = oSymInfo.Symbol.ToUpper()
                    moPosition.Country = oSymInfo.Country
                    moPosition.Exchange = oSymInfo.Exchange
                    moPosition.SymbolType = oSymInfo.SymbolType
                    moPosition.PriceFactor = oSymInfo.PriceFactor
                    moPosition.Margin = oSymInfo.Margin

                    If oSymInfo.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then

                        Dim bCall As Boolean
                        Dim sUnderlyer As String
                        Dim dtExp As Date
                        Dim fStrike As Single
                        Dim dp As ZenveLor.CNSDPBase

                        ' An empty contract is set first, so OptionContract.Symbol can still be
                        ' assigned when GetDP returns Nothing.
                        moPosition.OptionContract = New ZenveLor.COption()
                        ' The option symbol is split into a call flag, underlyer, expiry and
                        ' strike. The next lookup overwrites oSymInfo, so GetDP and every
                        ' Underlyer field below use the underlyer's country, exchange and type.
                        ParseOptionSymbol(moPosition.Symbol, bCall, sUnderlyer, dtExp, fStrike)
                        moPosition.UnderlyerSymbol = sUnderlyer
                        moOTUtility.GetSymbolInfo(sUnderlyer, sCountry.ToUpper, oSymInfo)
                        dp = moDataManager.GetDP(moPosition.Symbol, oSymInfo.Country, oSymInfo.Exchange, oSymInfo.SymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression)
                        If Not (dp Is Nothing) Then
                            ' When a data provider is found, the historical option contract for
                            ' the symbol replaces the empty one.
                            moPosition.OptionContract = dp.OptionData.GetHistOptionContract(moPosition.Symbol).Contract
                        End If
                        ' The symbol is rebuilt in OSI form from its parsed parts and written to
                        ' both the position and its contract, so the two carry the same text.
                        moPosition.Symbol = BuildOptionSymbolOSI(bCall, sUnderlyer, dtExp, fStrike)
                        moPosition.OptionContract.Symbol = moPosition.Symbol
                        moPosition.UnderlyerExchange = oSymInfo.Exchange
                        moPosition.UnderlyerCountry = oSymInfo.Country
                        moPosition.UnderlyerSymbolType = oSymInfo.SymbolType
                    End If

                    'validation successful
                    txtSymbol.Enabled = False
                    ' After acceptance the symbol and country are locked, and the memo, Add and OK
                    ' controls, which Initialize disabled in insert mode, become usable.
                    cmbCountry.Enabled = False
                    cmdSetSymbol.Enabled = False
                    cmdSetSymbol.Visible = False
                    txtMemo.Enabled = True
                    cmdAdd.Enabled = True
                    cmdSave.Enabled = True
                    bValidated = True
                End If
            End If

            ' bValidated is still False here when no lookup service was given or GetSymbolInfo
            ' returned False.
            If Not bValidated Then
                MsgBox(TL("The given symbol could not be found in the symbols database.") & vbNewLine & TL("Please add the symbol to the symbols database before trying to create a position for it."), MsgBoxStyle.Information, TL("Symbol Validation"))
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, True)
        End Try

    End Sub

    ''' <summary>
    ''' Overrides the base form's hook to set localised captions through TL; the ampersands mark
    ''' each button's access key.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        fraPositionDetails.Text = TL("Position Details")
        lblSymbol.Text = TL("Symbol:")
        lblMemo.Text = TL("Memo:")
        cmdAdd.Text = TL("&Add")
        cmdEdit.Text = TL("&Edit")
        cmdDelete.Text = TL("&Delete")
        cmdCancel.Text = TL("&Cancel")
        cmdSave.Text = TL("&OK")
        ttMain.SetToolTip(tdbHPTransactions, TL("Position Transactions"))

    End Sub

    ''' <summary>
    ''' Call this before the form is shown and after PaperClient, because mbPaper is read near the
    ''' end. The grid is bound to the clone's table, but in edit mode its rows are filled from
    ''' oPosition itself.
    ''' </summary>
    Public Sub Initialize(ByVal oPosition As ZenveLor.IPosition, ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As ZenveLor.IDataManager, _
                                        ByVal bHistorical As Boolean, ByVal bEdit As Boolean)
        Dim sNatStackTrace As String = String.Empty

        Try

            mbEdit = bEdit
            mbHistorical = bHistorical

            ' The clone is taken first because InitializeGrids reads moPosition.SymbolType to
            ' choose the price format; all later edits go to this copy.
            moPosition = oPosition.Clone()

            'Init the underlying datatable
            InitializeDataTable()

            'Give the datatable to the data view
            mdvTransactions = New DataView(mdtTransactions)

            ' The order matters: the table must exist before the view, and the view before
            ' InitializeGrids, which binds to it.
            InitializeGrids()

            If mbEdit Then
                txtSymbol.Text = oPosition.Symbol
                txtSymbol.Enabled = False
                cmdSetSymbol.Enabled = False
                cmdSetSymbol.Visible = False

                ' Here the rows come from the caller's position, so their numbering follows that
                ' object's Transactions order.
                AddTransactions(oPosition)

                txtMemo.Text = oPosition.Memo
                ' The caption is built before it goes to TL, so the whole phrase, such as Edit
                ' Historical Position, is passed to TL as one text.
                Me.Text = TL("Edit " & IIf(bHistorical, "Historical", "Open") & " Position")
            Else
                Me.Text = TL("Insert " & IIf(bHistorical, "Historical", "Open") & " Position")
                ' In insert mode the memo, Add and OK controls stay disabled until
                ' cmdSetSymbol_Click accepts a symbol.
                txtMemo.Enabled = False
                cmdAdd.Enabled = False
                cmdSave.Enabled = False
                txtSymbol.Focus()
            End If

            ' The services are stored after the edit and insert setup; nothing above uses them.
            moOTUtility = oOTUtility


            moDataManager = oDataManager

            'Enable/disable edit and delete buttons
            cmdEdit.Enabled = Not (tdbHPTransactions.SelectedRows.Count = 0)
            cmdDelete.Enabled = Not (tdbHPTransactions.SelectedRows.Count = 0)

            ' Without paper mode the country controls are hidden, matching the fixed US lookup. In
            ' edit mode the combo holds only the position's country and is locked, so the exchange
            ' database is not opened.
            If Not mbPaper Then
                lblCountry.Visible = False
                cmbCountry.Visible = False
            Else
                If mbEdit Then
                    cmbCountry.Items.Add(moPosition.Country)
                    cmbCountry.Text = moPosition.Country
                    cmbCountry.Enabled = False
                Else
                    InitializeCountry()
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Uses mConnExchange, opened here on first use for a new paper position; Dispose
    ''' closes it.
    ''' </summary>
    Private Sub InitializeCountry()

        Dim sSQL As String
        Dim nRow As Integer
        Dim drc As DataRowCollection

        ' The exchanges' database is opened on first use (the form's Dispose closes it).
        If mConnExchange Is Nothing Then
            mConnExchange = New CADOConnection
            mConnExchange.Open(CADOConnection.FormatDSNJET(goGlobals.SymbolDir & "\ExchangeInfo.otd"))
        End If

        'Get the distinct list of country entries from ExchangeInfo table
        sSQL = "SELECT DISTINCT COUNTRY FROM ExchangeInfo ORDER BY Country ASC"
        ' COUNTRY is the only selected column, so column 0 of each row is the country; an empty
        ' result leaves the list empty.
        drc = mConnExchange.GetDataTable(sSQL, "ExchangeInfo").Rows

        'First cleanup
        cmbCountry.Items.Clear()

        For nRow = 0 To drc.Count - 1
            'Country is stored in column 0
            cmbCountry.Items.Add(CStr(drc(nRow)(0)))
        Next

        ' US is preselected, the same default that cmdSetSymbol_Click uses for non-paper clients.
        cmbCountry.Text = "US"

    End Sub

    ''' <summary>
    ''' AddTransactions fills only the columns from Transaction Date onward; the account, symbol,
    ''' entry and exit date columns stay empty. Order Action, Order Type and Transaction Number are
    ''' Int16, so their values must fit in -32768 to 32767.
    ''' </summary>
    Private Sub InitializeDataTable()

        'Init the datatable
        mdtTransactions = New DataTable("Transactions")

        'Create columns for the datatable
        With mdtTransactions
            .Columns.Add("Account Name", Type.GetType("System.String"))
            .Columns.Add("Symbol", Type.GetType("System.String"))
            .Columns.Add("Country", Type.GetType("System.String"))
            .Columns.Add("Exchange", Type.GetType("System.String"))
            .Columns.Add("SymbolType", Type.GetType("System.Int16"))
            .Columns.Add("Entry Date", Type.GetType("System.DateTime"))
            .Columns.Add("Exit Date", Type.GetType("System.DateTime"))
            .Columns.Add("Transaction Date", Type.GetType("System.DateTime"))
            .Columns.Add("Order Action", Type.GetType("System.Int16"))
            .Columns.Add("Order Type", Type.GetType("System.Int16"))
            .Columns.Add("Quantity", Type.GetType("System.Single"))
            .Columns.Add("Price", Type.GetType("System.Double"))
            .Columns.Add("Commission", Type.GetType("System.Double"))
            .Columns.Add("Transaction Amount", Type.GetType("System.Double"))
            .Columns.Add("Transaction Number", Type.GetType("System.Int16"))
        End With

    End Sub

    ''' <summary>
    ''' Needs mdvTransactions and moPosition to be set already; Initialize calls it once.
    ''' </summary>
    Private Sub InitializeGrids()

        CGrid.InitGrid(tdbHPTransactions)

        moGridTransactions = New CGrid(tdbHPTransactions, CGrid.enuMultiSelect.enuMultiSelectNone, False)
        moGridTransactions.PageOneRow = True
        tdbHPTransactions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbHPTransactions.AllowColSelect = False

        'Setup the transactions table and tie the datasource
        tdbHPTransactions.Splits(0).DisplayColumns("Transaction Number").Visible = False

        ' This NumberFormat value makes the grid raise FormatText for the column, where the codes
        ' are turned into names.
        tdbHPTransactions.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbHPTransactions.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
        ' Index symbols show prices with five decimals; all other symbol types use currency
        ' format.
        If moPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeIndex Then
            tdbHPTransactions.Splits(0).DisplayColumns("Price").DataColumn.NumberFormat = "0.00000"
        Else
            tdbHPTransactions.Splits(0).DisplayColumns("Price").DataColumn.NumberFormat = "Currency"
        End If
        tdbHPTransactions.Splits(0).DisplayColumns("Commission").DataColumn.NumberFormat = "Currency"
        tdbHPTransactions.Splits(0).DisplayColumns("Transaction Amount").DataColumn.NumberFormat = "Currency"

        ' Enables FetchCellStyle for Transaction Amount only; row styles are not fetched.
        tdbHPTransactions.Splits(0).DisplayColumns("Transaction Amount").FetchStyle = True
        tdbHPTransactions.FetchRowStyles = False

        tdbHPTransactions.SetDataBinding(mdvTransactions, "", True)

        ' Sorting the view by date makes the grid's row order chronological whatever the table's
        ' row order is, which is why the grid handlers read rows through mdvTransactions.
        mdvTransactions.Sort = "[Transaction Date] Asc"

    End Sub

    ''' <summary>
    ''' Rebuilds the table from oPosition.Transactions. All rows are removed, then one row is added
    ''' per transaction, numbered by its place in iteration order; for example, three transactions
    ''' get 0, 1 and 2.
    ''' </summary>
    Private Sub AddTransactions(ByVal oPosition As ZenveLor.IPosition)

        'Empty existing rows
        Dim objClone As DataView = New DataView(mdtTransactions)
        ' Deleting view row 0 until the view is empty removes every row; a separate view over the
        ' same table is used and is disposed at the end.
        Do While objClone.Count > 0
            objClone.Delete(0)
        Loop

        ' nId is local and starts at Integer's default of 0 on every call, so numbering always
        ' restarts.
        Dim nId As Integer
        Dim objDR As DataRow

        For Each oTrans As ZenveLor.IPosition.TypePositionTransaction In oPosition.Transactions

            objDR = mdtTransactions.NewRow()
            objDR.Item("Transaction Date") = oTrans.dTransDate
            objDR.Item("Order Action") = oTrans.nOrderAction
            objDR.Item("Order Type") = oTrans.nOrderType
            ' The grid shows the quantity without its sign; the sign stays only in the position's
            ' transactions, where ValidateInput and GetValues sum it.
            objDR.Item("Quantity") = System.Math.Abs(oTrans.fQuantity)
            objDR.Item("Price") = oTrans.dPrice
            objDR.Item("Commission") = oTrans.dCommission
            objDR.Item("Transaction Amount") = oTrans.dAmount


            objDR.Item("Transaction Number") = nId
            nId += 1

            mdtTransactions.Rows.Add(objDR)

        Next

        objClone.Dispose()

    End Sub

    ''' <summary>
    ''' Copies the working clone and txtMemo into the caller's position, replacing all of its
    ''' transactions and recomputing its totals from the clone.
    ''' </summary>
    Public Sub GetValues(ByRef oPosition As ZenveLor.IPosition)

        Dim sNatStackTrace As String = String.Empty

        Try

            Dim dCommission As Double = 0, dRealizedPL As Double = 0, fAggregateQuantity As Single = 0

            'Sym, Entry Date, Exit Date,...
            oPosition.Symbol = moPosition.Symbol.ToUpper()
            oPosition.Country = moPosition.Country
            oPosition.Exchange = moPosition.Exchange
            oPosition.SymbolType = moPosition.SymbolType
            oPosition.PriceFactor = moPosition.PriceFactor
            oPosition.Margin = moPosition.Margin

            ' Options carry the underlyer data gathered in cmdSetSymbol_Click; any other symbol is
            ' treated as its own underlyer.
            If oPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption Then
                oPosition.OptionContract = moPosition.OptionContract
                oPosition.UnderlyerSymbol = moPosition.UnderlyerSymbol
                oPosition.UnderlyerCountry = moPosition.UnderlyerCountry
                oPosition.UnderlyerExchange = moPosition.UnderlyerExchange
                oPosition.UnderlyerSymbolType = moPosition.UnderlyerSymbolType
            Else
                oPosition.UnderlyerSymbol = oPosition.Symbol
                oPosition.UnderlyerCountry = oPosition.Country
                oPosition.UnderlyerExchange = oPosition.Exchange
                oPosition.UnderlyerSymbolType = oPosition.SymbolType
            End If

            'Delete all underlying transactions
            Do While oPosition.Transactions.Length > 0
                ' Removing index 0 until the array is empty clears the caller's transactions,
                ' however many there are.
                oPosition.DeleteTransaction(0)
            Loop

            ' Sorting first makes index 0 the earliest and the last index the latest transaction,
            ' which the entry and exit fields below depend on.
            Array.Sort(moPosition.Transactions, New CTransactionSorter)

            'Populate the position object with the new transaction entries
            Dim nTrans As Integer
            For nTrans = 0 To moPosition.Transactions.Length - 1

                With moPosition.Transactions(nTrans)

                    'Entry date and price
                    If nTrans = 0 Then
                        ' With a single transaction, both the entry and the exit values come from
                        ' it.
                        oPosition.EntryDate = .dTransDate
                        oPosition.EntryPrice = .dPrice
                    End If

                    'Exit date and price
                    If nTrans = moPosition.Transactions.Length - 1 Then
                        oPosition.ExitDate = .dTransDate
                        oPosition.ExitPrice = .dPrice
                    End If

                    'Add transaction
                    oPosition.AddTransaction("", .dTransDate, .nOrderAction, .nOrderType, .bMultiLeg, .fQuantity, .dPrice, .dCommission, .dFees, .dAmount)

                    'Calculate total commission, realized P/L and aggregate quantity spent on the position
                    dCommission += .dCommission
                    ' All three totals are summed over every transaction. For example, +100 at
                    ' amount -1000 and -100 at amount +1100 give an aggregate quantity of 0 and a
                    ' realized P/L of 100.
                    dRealizedPL += .dAmount
                    fAggregateQuantity += .fQuantity

                End With

            Next

            oPosition.CurrentCommission = dCommission

            oPosition.AggregateQuantity = fAggregateQuantity
            ' The closeable quantity equals the net signed quantity, which is 0 for a historical
            ' position that passed ValidateInput.
            oPosition.CloseableQuantity = oPosition.AggregateQuantity

            'Realized p/l would only be set for a historical position
            If mbHistorical Then
                oPosition.RealizedPL = dRealizedPL
            Else
                ' An open position also has its current P/L reset to 0 here.
                oPosition.RealizedPL = 0
                oPosition.CurrentPL = 0
            End If

            'memo
            oPosition.Memo = txtMemo.Text

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Sums the clone's signed quantities, so buys and sells of equal size net to 0. Historical
    ''' positions need at least two transactions and a net of 0; open ones need at least one and a
    ''' non-zero net. For example, +100 then -40 nets 60: accepted as open, rejected as historical.
    ''' The first rule that fails shows its message and returns False.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        Dim nTrans As Integer
        Dim fAggregateQuantity As Single

        'Position is valid only when the number of buys and sells are the same
        For nTrans = 0 To moPosition.Transactions.Length - 1
            fAggregateQuantity += moPosition.Transactions(nTrans).fQuantity
        Next

        If mbHistorical Then
            If moPosition.Transactions.Length < 2 Then
                MsgBox(TL("You must enter at least two transactions."), MsgBoxStyle.Information, TL("Invalid Transactions"))
                Return False
            End If
            If fAggregateQuantity <> 0 Then
                MsgBox(TL("The sum of buy transactions must be equal to the sum of sell transactions."), MsgBoxStyle.Information, TL("Invalid Transactions"))
                Return False
            End If
        Else
            If moPosition.Transactions.Length < 1 Then
                MsgBox(TL("You must enter at least one transaction."), MsgBoxStyle.Information, TL("Invalid Transactions"))
                Return False
            End If
            If fAggregateQuantity = 0 Then
                MsgBox(TL("The sum of buy transactions must be different from the sum of sell transactions."), MsgBoxStyle.Information, TL("Invalid Transactions"))
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Orders transactions by transaction date only. Array.Sort is not stable, so transactions that
    ''' share a timestamp have no fixed relative order.
    ''' </summary>
    Private Class CTransactionSorter
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim objX As ZenveLor.IPosition.TypePositionTransaction
            Dim objY As ZenveLor.IPosition.TypePositionTransaction

            ' If either argument is not a transaction, the function exits with its default return
            ' of 0, so the pair compares as equal.
            If Not TypeOf x Is ZenveLor.IPosition.TypePositionTransaction Then Exit Function
            If Not TypeOf y Is ZenveLor.IPosition.TypePositionTransaction Then Exit Function

            objX = CType(x, ZenveLor.IPosition.TypePositionTransaction)
            objY = CType(y, ZenveLor.IPosition.TypePositionTransaction)

            Return objX.dTransDate.CompareTo(objY.dTransDate)

        End Function

    End Class

    ''' <summary>
    ''' Write-only switch for paper mode. Set it before Initialize, which decides the country
    ''' controls from it; it also chooses the lookup country in cmdSetSymbol_Click.
    ''' </summary>
    Public WriteOnly Property PaperClient() As Boolean
        Set(ByVal Value As Boolean)
            Dim sNatStackTrace As String = String.Empty

            Try
                mbPaper = Value
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStackTrace, False)
            End Try
        End Set
    End Property

End Class
