' Lists the manager's templates with their target, the step count of the long plan, and a mark on
' the default. Each button acts through the manager and then rebuilds the whole list from it,
' picking the selection again by name, with case ignored. Initialize must run before the form is
' shown, since every handler uses the manager it sets. A template that fails to be created or
' edited reports its error text in a message box.
Imports System.IO

''' <summary>
''' Edit > Trade Plans: the trade plan templates of the templates folder, with their target, the
''' steps of the long plan and which one is the default. A new template (one step entering the
''' plan's quantity at market) is made under the name typed; the chosen one can be edited (Edit or
''' a double-click: the trade plan editor), deleted or made the default that new plans, the
''' throttle and the strategies' trade plans start from.
''' </summary>
Friend Class frmTradePlanTemplates

    ''' <summary>
    ''' The manager set by Initialize; it is the only source of templates.
    ''' </summary>
    Private moManager As CTradePlanManager

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Trade Plan Templates")
        colName.Text = TL("Template")
        colTarget.Text = TL("Trades")
        colSteps.Text = TL("Steps")
        colDefault.Text = TL("Default")
        lblName.Text = TL("New name:")
        cmdNew.Text = TL("&New")
        cmdEdit.Text = TL("&Edit...")
        cmdDelete.Text = TL("&Delete")
        cmdDefault.Text = TL("Make De&fault")
        cmdClose.Text = TL("&Close")
    End Sub

    Friend Sub Initialize(ByVal oManager As CTradePlanManager)
        moManager = oManager
        FillList("")
    End Sub

    ''' <summary>The templates, sSelect chosen (else the default).</summary>
    Private Sub FillList(ByVal sSelect As String)
        ' When no name is given, the default template is chosen.
        Dim sDefault As String = moManager.DefaultTemplate
        Dim oItem As ListViewItem
        If sSelect.Length = 0 Then sSelect = sDefault
        lvwTemplates.Items.Clear()
        For Each oTemplate As ITradePlanTemplate In moManager.Templates
            oItem = lvwTemplates.Items.Add(oTemplate.TemplateName)
            oItem.SubItems.Add(TargetText(oTemplate.Target))
            oItem.SubItems.Add(CStr(oTemplate.LongPlan.Steps.Count))
            ' Default and selection are matched by name with case ignored, the same way the
            ' editor's duplicate check compares names.
            oItem.SubItems.Add(If(String.Equals(oTemplate.TemplateName, sDefault, StringComparison.OrdinalIgnoreCase), TL("Yes"), ""))
            oItem.Selected = String.Equals(oTemplate.TemplateName, sSelect, StringComparison.OrdinalIgnoreCase)
        Next
        UpdateButtons()
    End Sub

    Private Shared Function TargetText(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget) As String
        Select Case nTarget
            Case ITradePlanTemplate.enuTemplateTarget.enuOptions : Return TL("Options")
            Case ITradePlanTemplate.enuTemplateTarget.enuSpreads : Return TL("Spreads")
            Case Else : Return TL("Stocks/Futures")
        End Select
    End Function

    ''' <summary>
    ''' Gives the first chosen item's name, or "" when none is chosen; every button tests for the
    ''' empty string.
    ''' </summary>
    Private Function SelectedTemplate() As String
        If lvwTemplates.SelectedItems.Count = 0 Then Return ""
        Return lvwTemplates.SelectedItems(0).Text
    End Function

    Private Sub UpdateButtons()
        cmdEdit.Enabled = SelectedTemplate().Length > 0
        cmdDelete.Enabled = SelectedTemplate().Length > 0
        cmdDefault.Enabled = SelectedTemplate().Length > 0
    End Sub

    Private Sub lvwTemplates_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvwTemplates.SelectedIndexChanged
        UpdateButtons()
    End Sub

    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNew.Click
        Dim sError As String = ""
        ' The manager checks the typed name and reports any problem through sError.
        If Not moManager.NewTemplate(txtName.Text, sError) Then
            MessageBox.Show(Me, sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' Selects the new template by its trimmed name.
        FillList(txtName.Text.Trim)
        txtName.Text = ""
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click, lvwTemplates.DoubleClick
        Dim sError As String = ""
        If SelectedTemplate().Length = 0 Then Exit Sub
        ' False with no error text means the editor was cancelled, so no message is shown.
        If moManager.EditTemplate(SelectedTemplate(), False, sError) Then
            FillList("")
        ElseIf sError.Length > 0 Then
            MessageBox.Show(Me, sError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
        If SelectedTemplate().Length = 0 Then Exit Sub
        moManager.DeleteTemplate(SelectedTemplate())
        ' After a delete, the default template is chosen again.
        FillList("")
    End Sub

    Private Sub cmdDefault_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDefault.Click
        If SelectedTemplate().Length = 0 Then Exit Sub
        moManager.SetDefaultTemplate(SelectedTemplate())
        ' Keeps the same template chosen, now marked as the default.
        FillList(SelectedTemplate())
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
