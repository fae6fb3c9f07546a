''' <summary>
''' The criteria library: the named formulas (CNamedFormulaMgr), and with Initialize(True) the
''' fundamental ones, which the host adds and edits. Insert hands the selected formula to the host;
''' LongCondition tells it which side the formula goes to.
''' </summary>
Public Class frmCriteriaLibrary
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Raised by the Insert button or a double click with a formula selected; the host takes the
    ''' formula from e and LongCondition to place it.
    ''' </summary>
    Public Event InsertButtonClick(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)
    ''' <summary>
    ''' Raised on each click; the button is only visible after Initialize(True), and the host can
    ''' then relist with UpdateFundamentalFormulas and the new name.
    ''' </summary>
    Public Event AddFundamentalClick(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised with the selected formula's name, only for a formula that is not technical.
    ''' </summary>
    Public Event EditFundamentalClick(ByVal sRuleName As String)

    Public LongCondition As Boolean

    Private WithEvents lvwFormulas As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
    ''' <summary>
    ''' Right-to-left flow puts Close at the right edge, then Insert, Edit and Add Fundamental
    ''' leftward in AddRange order.
    ''' </summary>
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 35, .FlowDirection = FlowDirection.RightToLeft}
    Private WithEvents cmdClose As New Button With {.DialogResult = DialogResult.Cancel}
    Private WithEvents cmdInsert As New Button
    ''' <summary>
    ''' Both fundamental buttons stay hidden until Initialize shows them.
    ''' </summary>
    Private WithEvents cmdEditFundamental As New Button With {.Visible = False}
    Private WithEvents cmdAddFundamental As New Button With {.Visible = False}
    Private mbShowFundamentals As Boolean

    Public Sub New()
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 340)
        ' Headers start empty; TranslateForm sets their text.
        lvwFormulas.Columns.Add("", 130)
        lvwFormulas.Columns.Add("", 170)
        lvwFormulas.Columns.Add("", 200)
        pnlButtons.Controls.AddRange(New Control() {cmdClose, cmdInsert, cmdEditFundamental, cmdAddFundamental})
        Controls.Add(lvwFormulas)
        Controls.Add(pnlButtons)
        CancelButton = cmdClose
    End Sub

    ''' <summary>Lists the formulas; with bShowFundamentals also the fundamental ones, which may be added and edited.</summary>
    Public Sub Initialize(ByVal bShowFundamentals As Boolean)
        mbShowFundamentals = bShowFundamentals
        cmdAddFundamental.Visible = bShowFundamentals
        cmdEditFundamental.Visible = bShowFundamentals
        ' Passing "" leaves no row selected.
        UpdateFundamentalFormulas("")
    End Sub

    ''' <summary>Lists the formulas again, with sRuleName selected.</summary>
    Public Sub UpdateFundamentalFormulas(ByVal sRuleName As String)
        Dim oMgr As CNamedFormulaMgr = CNamedFormulaMgr.GetInstance()
        ' The manager is initialized on every listing, so the list follows its collection at that
        ' moment.
        oMgr.Initialize()
        lvwFormulas.Items.Clear()
        For Each oFormula As CNamedFormula In oMgr.NamedFormulaCollection.Values
            ' Without fundamentals only technical formulas are listed.
            If Not oFormula.IsTechnical AndAlso Not mbShowFundamentals Then Continue For
            Dim oItem As ListViewItem = lvwFormulas.Items.Add(oFormula.FormulaName)
            oItem.SubItems.Add(oFormula.Description)
            oItem.SubItems.Add(oFormula.FormulaDisplayText)
            oItem.Tag = oFormula
            ' The name match ignores case, so "rsi" selects a formula named "RSI".
            oItem.Selected = String.Equals(oFormula.FormulaName, sRuleName, StringComparison.OrdinalIgnoreCase)
        Next
    End Sub

    Private ReadOnly Property SelectedFormula As CNamedFormula
        Get
            ' Read afresh on each use; Nothing when no row is selected.
            If lvwFormulas.SelectedItems.Count = 0 Then Return Nothing
            Return CType(lvwFormulas.SelectedItems(0).Tag, CNamedFormula)
        End Get
    End Property

    ''' <summary>
    ''' Handles both the button and the list's double click, so both raise the same event.
    ''' </summary>
    Private Sub cmdInsert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdInsert.Click, lvwFormulas.DoubleClick
        If SelectedFormula IsNot Nothing Then RaiseEvent InsertButtonClick(Me, New NamedFormulaEventArgs(SelectedFormula))
    End Sub

    Private Sub cmdAddFundamental_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddFundamental.Click
        RaiseEvent AddFundamentalClick(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdEditFundamental_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditFundamental.Click
        ' Technical formulas are never handed on for editing.
        If SelectedFormula IsNot Nothing AndAlso Not SelectedFormula.IsTechnical Then RaiseEvent EditFundamentalClick(SelectedFormula.FormulaName)
    End Sub

    Private Sub lvwFormulas_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvwFormulas.SelectedIndexChanged
        ' Keeps Insert and Edit enabled only when their handlers would act on the selection.
        cmdInsert.Enabled = SelectedFormula IsNot Nothing
        cmdEditFundamental.Enabled = SelectedFormula IsNot Nothing AndAlso Not SelectedFormula.IsTechnical
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Criteria Library")
        lvwFormulas.Columns(0).Text = TL("Name")
        lvwFormulas.Columns(1).Text = TL("Description")
        lvwFormulas.Columns(2).Text = TL("Formula")
        cmdClose.Text = TL("Close")
        cmdInsert.Text = TL("Insert")
        cmdEditFundamental.Text = TL("Edit")
        cmdAddFundamental.Text = TL("Add Fundamental")
    End Sub

End Class
