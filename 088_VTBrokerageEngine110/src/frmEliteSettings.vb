' Shows a grid with one row for each account of every connected broker. Each row is filled from
' IOTUtility.GetSendTradesToElite, and the strategy column offers a blank entry followed by the
' strategy names the caller passes in. On OK, each row's name is turned back into a strategy ID
' through the parallel name and ID arrays, and the row is written with SetSendTradesToElite.
' DisplayForm builds the grid and then shows the dialog, and cmdOK_Click saves it.
Option Strict Off
Option Explicit On

''' <summary>
''' Elite Trader settings: for each account of each connected broker, whether its trades are sent
''' to Elite Trader, under which of the user's Elite strategies, and whether they are published to
''' TradeView. The settings are kept per broker and account (IOTUtility.SetSendTradesToElite, the
''' Brokerage database's INI).
''' </summary>
Public Class frmEliteSettings
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Cells are read by these column names in cmdOK_Click.
    ''' </summary>
    Private Const COL_BROKER As String = "Broker"
    Private Const COL_ACCOUNT As String = "Account"
    Private Const COL_SEND As String = "Send"
    Private Const COL_STRATEGY As String = "Strategy"
    Private Const COL_TRADEVIEW As String = "TradeView"

    Private grdAccounts As New DataGridView With {.Left = 8, .Top = 8, .Width = 520, .Height = 220, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                                  .RowHeadersVisible = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Private WithEvents cmdOK As New Button With {.Left = 372, .Top = 236, .Width = 75, .Text = TL("OK"), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
    Private cmdCancel As New Button With {.Left = 453, .Top = 236, .Width = 75, .Text = TL("Cancel"), .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    ''' <summary>
    ''' Parallel arrays: the name at index i belongs to the ID at index i.
    ''' </summary>
    Private manStrategyIDs() As Integer
    Private masStrategyNames() As String

    Public Sub New()
        Me.Text = TL("Elite Trader Settings")
        Me.ClientSize = New Drawing.Size(536, 268)
        Me.Controls.AddRange(New Control() {grdAccounts, cmdOK, cmdCancel})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' Shows the accounts of the connected brokers with the strategies the user owns
    ''' (anStrategyIDs with asStrategyNames); True when the user saved the settings with OK.
    ''' </summary>
    Public Function DisplayForm(ByVal nStrategyCount As Integer, ByVal anStrategyIDs() As Integer, ByVal asStrategyNames() As String) As Boolean
        Dim colStrategy As New DataGridViewComboBoxColumn With {.Name = COL_STRATEGY, .HeaderText = TL("Elite strategy"), .Width = 170}
        Dim oOTUtility As IOTUtility = goBrokerManager.OTUtility

        ' Nothing becomes an empty array, so the IndexOf lookups still work.
        manStrategyIDs = If(anStrategyIDs, New Integer() {})
        masStrategyNames = If(asStrategyNames, New String() {})
        ' For example, a count of 5 with 3 IDs and 4 names offers only 3 names.
        nStrategyCount = Math.Min(nStrategyCount, Math.Min(manStrategyIDs.Length, masStrategyNames.Length))

        grdAccounts.Columns.Add(New DataGridViewTextBoxColumn With {.Name = COL_BROKER, .HeaderText = TL("Broker"), .ReadOnly = True, .Width = 110})
        grdAccounts.Columns.Add(New DataGridViewTextBoxColumn With {.Name = COL_ACCOUNT, .HeaderText = TL("Account"), .ReadOnly = True, .Width = 110})
        grdAccounts.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = COL_SEND, .HeaderText = TL("Send trades"), .Width = 50})
        ' The blank entry lets a row without a strategy show an empty cell; StrategyName returns
        ' only offered names or "", so every cell value is in the list.
        colStrategy.Items.Add("")
        For nIndex As Integer = 0 To nStrategyCount - 1
            colStrategy.Items.Add(masStrategyNames(nIndex))
        Next
        grdAccounts.Columns.Add(colStrategy)
        grdAccounts.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = COL_TRADEVIEW, .HeaderText = TL("TradeView"), .Width = 60})

        For Each oClient As IBrokerClient In goBrokerManager.BrokerClients.Clients
            ' Clients that are missing, disconnected or have no accounts get no rows.
            If oClient Is Nothing OrElse Not oClient.Connected OrElse oClient.AccountCollection Is Nothing Then Continue For
            For Each oAccount As IAccount In oClient.AccountCollection.Accounts
                Dim sElite As String = ""
                Dim nEliteID As Integer
                Dim bTradeView As Boolean
                ' The return value is the send flag; the stored name, ID and TradeView flag come
                ' back through the ByRef arguments.
                Dim bSend As Boolean = oOTUtility.GetSendTradesToElite(oClient.Broker, oAccount.AccountName, sElite, nEliteID, bTradeView)
                Dim nRow As Integer = grdAccounts.Rows.Add(oClient.Broker, oAccount.AccountName, bSend, StrategyName(nEliteID, sElite), bTradeView)
            Next
        Next

        ' With no rows, the dialog is not shown and the result is False.
        If grdAccounts.Rows.Count = 0 Then
            MessageBox.Show(TL("No connected broker has accounts."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return Me.ShowDialog() = DialogResult.OK
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim oOTUtility As IOTUtility = goBrokerManager.OTUtility
        ' Commits the cell being edited, such as a checkbox just clicked, so its value is read
        ' below.
        grdAccounts.EndEdit()
        For Each oRow As DataGridViewRow In grdAccounts.Rows
            ' An untouched cell holds Nothing, which reads as False or "".
            Dim bSend As Boolean = CBool(If(oRow.Cells(COL_SEND).Value, False))
            Dim sStrategy As String = CStr(If(oRow.Cells(COL_STRATEGY).Value, ""))
            Dim nIndex As Integer = Array.IndexOf(masStrategyNames, sStrategy)
            ' An account that sends must have an offered strategy; the first such row stops the
            ' save, and the rows before it have already been written.
            If bSend AndAlso nIndex < 0 Then
                MessageBox.Show(Me, TL("Choose the Elite strategy of account '%1'.", CStr(oRow.Cells(COL_ACCOUNT).Value)), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' An account with no strategy is stored with ID -1.
            oOTUtility.SetSendTradesToElite(CStr(oRow.Cells(COL_BROKER).Value), CStr(oRow.Cells(COL_ACCOUNT).Value), sStrategy,
                                            If(nIndex < 0, -1, manStrategyIDs(nIndex)), bSend, CBool(If(oRow.Cells(COL_TRADEVIEW).Value, False)))
        Next
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>The name of the strategy with that ID, else the stored name when it is still offered.</summary>
    Private Function StrategyName(ByVal nID As Integer, ByVal sStored As String) As String
        ' Matches by ID first; for example, if the ID is gone but the stored name is still
        ' offered, that name is shown, otherwise the cell is blank.
        Dim nIndex As Integer = Array.IndexOf(manStrategyIDs, nID)
        If nIndex >= 0 AndAlso nIndex < masStrategyNames.Length Then Return masStrategyNames(nIndex)
        If Array.IndexOf(masStrategyNames, sStored) >= 0 Then Return sStored
        Return ""
    End Function
End Class
