' Lists the fulcrums of the CFulcrumManager given to Initialize and deletes the selected one.
' FillList rebuilds the rows from the manager's Fulcrums collection and keeps each fulcrum's ID in
' its row Tag. cmdDelete_Click passes that ID to DeleteFulcrum, then rebuilds the list so it
' matches the manager afterwards.
Imports System.IO

''' <summary>
''' View > Fulcrum Manager: the fulcrums the current broker's fulcrum manager holds, with their
''' symbol, account, state, level, trade plan and activation date; the chosen one can be deleted.
''' </summary>
Friend Class frmFulcrumList

    Private moManager As CFulcrumManager

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Fulcrum Manager")
        colID.Text = TL("ID")
        colSymbol.Text = TL("Symbol")
        colAccount.Text = TL("Account")
        colState.Text = TL("State")
        colLevel.Text = TL("Level")
        colTradePlan.Text = TL("Trade Plan")
        colActivated.Text = TL("Activated")
        cmdDelete.Text = TL("&Delete")
        cmdClose.Text = TL("&Close")
    End Sub

    ''' <summary>
    ''' oManager must not be Nothing, because FillList reads its Fulcrums at once.
    ''' </summary>
    Friend Sub Initialize(ByVal oManager As CFulcrumManager)
        moManager = oManager
        FillList()
    End Sub

    Private Sub FillList()
        Dim oItem As ListViewItem
        lvwFulcrums.Items.Clear()
        For Each oFulcrum As IFulcrum In moManager.Fulcrums.Values
            oItem = lvwFulcrums.Items.Add(CStr(oFulcrum.FulcrumID))
            oItem.Tag = oFulcrum.FulcrumID
            oItem.SubItems.Add(oFulcrum.Symbol)
            oItem.SubItems.Add(oFulcrum.AccountName)
            oItem.SubItems.Add(StateText(oFulcrum.State))
            oItem.SubItems.Add(oFulcrum.FulcrumLevel.ToString("0.00##"))
            oItem.SubItems.Add(oFulcrum.TradePlan)
            ' Date.MinValue marks a fulcrum that was never activated, and it shows as an empty
            ' cell.
            oItem.SubItems.Add(If(oFulcrum.DateActivated = Date.MinValue, "", oFulcrum.DateActivated.ToShortDateString))
        Next
        ' The first row is preselected so Delete has a target. With no rows, Delete is disabled.
        If lvwFulcrums.Items.Count > 0 Then lvwFulcrums.Items(0).Selected = True
        cmdDelete.Enabled = lvwFulcrums.Items.Count > 0
    End Sub

    Private Shared Function StateText(ByVal nState As IFulcrum.enuFulcrumState) As String
        Select Case nState
            Case IFulcrum.enuFulcrumState.enuArmed : Return TL("Armed")
            Case IFulcrum.enuFulcrumState.enuFired : Return TL("Fired")
            Case IFulcrum.enuFulcrumState.enuInTrade : Return TL("In Trade")
            Case IFulcrum.enuFulcrumState.enuExpired : Return TL("Expired")
            ' Any state not listed above, including the default, shows as Active.
            Case Else : Return TL("Active")
        End Select
    End Function

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
        If lvwFulcrums.SelectedItems.Count = 0 Then Exit Sub
        moManager.DeleteFulcrum(CInt(lvwFulcrums.SelectedItems(0).Tag))
        FillList()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
