' Looks up the trades traders published on a symbol in one direction and, on a double-click, loads
' the chosen row's trader's trades and score into a second grid. cmdShow_Click resolves the typed
' symbol through OTUtility, then asks CBrokerManager for the trades. Initialize throws when the
' Elite server connection check fails. The trader alert dialog takes msSoundFile in and hands it
' back. On close, the form clears goTradeViewForm and releases goTradeViewUILock.
Imports System.Threading

''' <summary>
''' TradeView: the trades that traders published on a symbol, long or short, from the Elite
''' server, and a chosen trader's trades and chat. One TradeView window is open at a time
''' (goTradeViewForm, goTradeViewUILock); closing it frees both.
''' </summary>
Public Class frmTradeView
    Inherits ZenveLor.frmBase

    Private WithEvents txtSymbol As New TextBox With {.Left = 8, .Top = 10, .Width = 90}
    Private WithEvents cmbDirection As New ComboBox With {.Left = 104, .Top = 10, .Width = 80, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents cmdShow As New Button With {.Left = 190, .Top = 9, .Width = 70, .Text = TL("Show")}
    Private WithEvents cmdTraderAlert As New Button With {.Left = 266, .Top = 9, .Width = 100, .Text = TL("Trader Alert...")}
    Private WithEvents grdTrades As New DataGridView With {.Left = 8, .Top = 40, .Width = 560, .Height = 180, .ReadOnly = True, .AllowUserToAddRows = False,
                                                           .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Private grdTrader As New DataGridView With {.Left = 8, .Top = 226, .Width = 560, .Height = 120, .ReadOnly = True, .AllowUserToAddRows = False,
                                                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Private lblScore As New Label With {.Left = 8, .Top = 352, .Width = 560, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
    ''' <summary>
    ''' Starts empty and lives only as long as the form; only an OK from the trader alert dialog
    ''' replaces it.
    ''' </summary>
    Private msSoundFile As String = ""

    Public Sub New()
        Me.Text = TL("TradeView")
        Me.ClientSize = New Drawing.Size(576, 376)
        cmbDirection.Items.AddRange(New Object() {TL("Long"), TL("Short")})
        ' Index 0 is Long, and cmdShow_Click turns that into direction 1.
        cmbDirection.SelectedIndex = 0
        Me.Controls.AddRange(New Control() {txtSymbol, cmbDirection, cmdShow, cmdTraderAlert, grdTrades, grdTrader, lblScore})
        ' Pressing Enter in the symbol box runs cmdShow_Click.
        Me.AcceptButton = cmdShow
    End Sub

    ''' <summary>Checks that the Elite server answers; throws with its error otherwise.</summary>
    Public Sub Initialize()
        Dim sError As String = ""
        ' sError is filled by reference, and its text is added to the exception message on a new
        ' line.
        If Not CType(goBrokerManager, CBrokerManager).ValidateEliteTraderConnection(True, sError) Then
            Throw New ApplicationException(TL("Can't connect to the Elite server.") & vbNewLine & sError)
        End If
    End Sub

    Private Sub cmdShow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdShow.Click
        Dim oSymbol As INSSymbol = Nothing
        Dim oInfo As TELDAREL.SymbolInfo
        Try
            ' A blank or whitespace-only symbol returns at once and leaves the grid as it is.
            If txtSymbol.Text.Trim.Length = 0 Then Exit Sub
            If goBrokerManager.OTUtility.GetSymbolInfo(txtSymbol.Text.Trim.ToUpper, "", oSymbol) AndAlso oSymbol IsNot Nothing Then
                oInfo = New TELDAREL.SymbolInfo(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)
            Else
                ' If the lookup fails, the query is still sent as a stock with empty country and
                ' exchange; for example " msft " becomes "MSFT".
                oInfo = New TELDAREL.SymbolInfo(txtSymbol.Text.Trim.ToUpper, "", "", enuSymbolType.enuSymbolTypeStock)
            End If
            ' Index 0 (Long) sends 1 and index 1 (Short) sends -1. The columns of the returned
            ' table decide whether grdTrades_CellDoubleClick can find CustNum.
            grdTrades.DataSource = CType(goBrokerManager, CBrokerManager).GetTradeViewSymbolData(oInfo, If(cmbDirection.SelectedIndex = 0, 1, -1))
        Catch ex As Exception
            ' Lookup and server errors end up here, and the grid keeps its previous data.
            MessageBox.Show(ex.Message, TL("TradeView Server Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>A row's trader (its CustNum column): his trades, his chat and his score.</summary>
    Private Sub grdTrades_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdTrades.CellDoubleClick
        Dim dtTrading As DataTable = Nothing
        Dim dtChat As DataTable = Nothing
        Dim sScore As String = ""
        Try
            ' Clicks on the header row (RowIndex -1) are ignored, as are results that have no
            ' CustNum column.
            If e.RowIndex < 0 OrElse Not grdTrades.Columns.Contains("CustNum") Then Exit Sub
            ' CInt throws on a DBNull or non-numeric CustNum, and the Catch below reports it. The
            ' grid and label change only if this call succeeds.
            CType(goBrokerManager, CBrokerManager).GetTradeViewTraderData(CInt(grdTrades.Rows(e.RowIndex).Cells("CustNum").Value), dtTrading, dtChat, sScore)
            grdTrader.DataSource = dtTrading
            lblScore.Text = TL("Trader score: %1", sScore)
        Catch ex As Exception
            MessageBox.Show(ex.Message, TL("TradeView Server Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub cmdTraderAlert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTraderAlert.Click
        Dim frm As New frmTradeViewTraderAlert
        frm.SoundFile = msSoundFile
        ' Cancel keeps the earlier sound file.
        If frm.ShowDialog(Me) = DialogResult.OK Then msSoundFile = frm.SoundFile
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        frm.Dispose()
    End Sub

    Private Sub frmTradeView_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clearing the global lets a new TradeView window be created.
        goTradeViewForm = Nothing
        If goTradeViewUILock IsNot Nothing Then
            ' ReleaseMutex throws unless the calling thread owns the mutex, so the lock must have
            ' been taken on the thread that closes this form.
            goTradeViewUILock.ReleaseMutex()
            goTradeViewUILock.Close()
            goTradeViewUILock = Nothing
        End If
    End Sub

End Class
