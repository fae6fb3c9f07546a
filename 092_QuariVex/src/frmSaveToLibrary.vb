' Runs a dialog that saves a criteria rule into the shared criteria rule library under a name the
' user picks. The caller passes the rule to Initialize before showing the form. Initialize lists
' the names already in the library and proposes a default name. On Save, the trimmed name is
' checked, and a copy of the rule is then handled in one of three ways: it replaces an existing
' editable rule after the user confirms, it is refused if the existing rule is protected, or it is
' added as a new rule. The caller's rule takes the new name when it is stored. The text box holds
' names to 60 characters through both its KeyPress and TextChanged handlers.
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Public Class frmSaveToLibrary

    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Shared by KeyPress and TextChanged. KeyPress blocks typing past the limit, and TextChanged
    ''' cuts back text that arrives by paste or by assignment.
    ''' </summary>
    Private Const RULENAME_MAXLENGTH As Integer = 60
    ''' <summary>
    ''' Stays Nothing until the CriteriaLibrary property first fills it.
    ''' </summary>
    Private moCriteriaLibrary As CCriteriaRuleLibrary
    ''' <summary>
    ''' The caller's rule. Save renames this object, but the library receives a separate copy of it.
    ''' </summary>
    Private moCurrentCriteriaRule As CCriteriaRule


    ''' <summary>
    ''' Assigning through this setter skips Initialize, so the name list and the proposed name are
    ''' not filled in.
    ''' </summary>
    Public Property CurrentCriteriaRule() As CCriteriaRule
        Get
            Const sPROC As String = "CurrentCriteriaRule.get"

            Dim sNATIVE_ERR As String = String.Empty

            Try

                CurrentCriteriaRule = moCurrentCriteriaRule

            Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
                ' The exception filter is given the native exception pointers and fills
                ' sNATIVE_ERR, which is added after the stack trace in the logged text.
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, False)

            End Try
        End Get
        Set(ByVal Value As CCriteriaRule)
            moCurrentCriteriaRule = Value
        End Set
    End Property

    ''' <summary>
    ''' Fetches the shared library instance on first use and returns the same cached reference on
    ''' every later call.
    ''' </summary>
    Private ReadOnly Property CriteriaLibrary() As CCriteriaRuleLibrary

        Get
            If moCriteriaLibrary Is Nothing Then
                moCriteriaLibrary = CCriteriaRuleLibrary.GetInstance()
            End If

            Return moCriteriaLibrary
        End Get

    End Property

    ''' <summary>
    ''' Must run before the dialog is shown. It is the only method here that fills the name list and
    ''' the text box. The parameter is only read, never reassigned.
    ''' </summary>
    Public Sub Initialize(ByRef oCriteriaRule As CCriteriaRule)
        Const sPROC As String = "Initialize"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            moCurrentCriteriaRule = oCriteriaRule
            LoadCurrentRuleNames()

            Dim sDefaultName As String

            ' An unnamed rule gets a fresh name from the library, built from "New Criteria". A
            ' named rule proposes its own name, which leads to the replace prompt if that name is
            ' already in the library.
            If oCriteriaRule.IsNamed = False Then
                sDefaultName = CriteriaLibrary.FindNewRuleName("New Criteria", False)

            Else
                sDefaultName = oCriteriaRule.Name

            End If

            ' Assigning Text raises TextChanged, which trims the name to 60 characters and enables
            ' or disables Save.
            Me.txtSaveAs.Text = sDefaultName

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, False)

        End Try
    End Sub

    ''' <summary>
    ''' Selects the whole name on every activation, so the first keystroke replaces the proposed
    ''' name.
    ''' </summary>
    Private Sub frmSaveToLibrary_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Const sPROC As String = "frmSaveToLibrary_Activated"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            Me.txtSaveAs.SelectionStart = 0
            Me.txtSaveAs.SelectionLength = Me.txtSaveAs.Text.Length
            Me.txtSaveAs.Focus()

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    Private Sub LoadCurrentRuleNames()
        Dim oListItem As ListViewItem
        Dim oCriteriaRule As CCriteriaRule

        ' Adds one list item per rule, in the library's enumeration order. This method has no
        ' handler of its own, so a failure here is caught by Initialize's handler.
        For Each oCriteriaRule In CriteriaLibrary
            oListItem = Me.lvCurrentNames.Items.Add(oCriteriaRule.Name)
        Next
    End Sub

    Private Sub lvCurrentNames_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvCurrentNames.SelectedIndexChanged
        Const sPROC As String = "lvCurrentNames_SelectedIndexChanged"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            ' The box is cleared first, so deselecting an item, or selecting more than one, leaves
            ' it empty. An empty box then disables Save through TextChanged.
            Me.txtSaveAs.Text = ""
            If Me.lvCurrentNames.SelectedIndices.Count = 1 Then
                Me.txtSaveAs.Text = Me.lvCurrentNames.SelectedItems(0).Text
            End If

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Const sPROC As String = "cmdSave_Click"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            Dim eResult As DialogResult
            ' Surrounding spaces are dropped, so "  Rule A " is looked up and saved as "Rule A".
            Dim sSaveRuleAs As String = Me.txtSaveAs.Text.Trim
            Dim oCriteriaCopy As CCriteriaRule = New CCriteriaRule("")

            ' Every path that stores a rule in the library passes this copy, never the caller's
            ' own object.
            moCurrentCriteriaRule.CopyTo(oCriteriaCopy, True)

            ' TextChanged already disables Save for blank or all-space text, so this is a second
            ' guard for the same case.
            If sSaveRuleAs.Length = 0 Then
                MessageBox.Show(TL("The Criteria Rule name must contain one or more alphanumeric characters."), _
                                TL("OmniScan Criteria Library"), _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Exclamation)

                Exit Sub
            End If

            ' An existing name leads to one of two outcomes: an editable rule is replaced after a
            ' Yes, and a protected rule is refused. Both exit before the add below.
            If CriteriaLibrary.RuleNameExists(sSaveRuleAs) = True Then
                If CriteriaLibrary.GetRuleByName(sSaveRuleAs).IsEditable = True Then
                    eResult = MessageBox.Show(TL(String.Format("The Criteria Rule '{0}' already exists.", sSaveRuleAs)) & vbNewLine & _
                                              TL("Do you want to replace the existing Criteria?"), _
                                              TL("OmniScan Criteria Library"), _
                                              MessageBoxButtons.YesNo, _
                                              MessageBoxIcon.Exclamation)

                    If eResult = DialogResult.No Then
                        Exit Sub
                    End If

                    ' The caller's rule and the stored copy both take the chosen name, so they
                    ' match the library entry.
                    moCurrentCriteriaRule.Name = sSaveRuleAs
                    oCriteriaCopy.Name = sSaveRuleAs
                    CriteriaLibrary.UpdateRule(sSaveRuleAs, oCriteriaCopy)

                    Me.DialogResult = DialogResult.OK
                    Exit Sub

                Else
                    MessageBox.Show(TL(String.Format("The Criteria Rule '{0}' already exists.", sSaveRuleAs)) & vbNewLine & _
                                    TL("The existing Criteria Rule is protected and cannot be replaced."), _
                                    TL("OmniScan Criteria Library"), _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Exclamation)
                    Exit Sub

                End If

            End If

            ' The caller's rule is renamed only when the add reports success. The dialog still
            ' returns OK when the add reports failure.
            If CriteriaLibrary.AddSavedRule(sSaveRuleAs, oCriteriaCopy) = True Then
                moCurrentCriteriaRule.Name = sSaveRuleAs

            End If

            Me.DialogResult = DialogResult.OK

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const sPROC As String = "cmdCancel_Click"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            ' Setting DialogResult ends the dialog when it is shown modally. No library change
            ' happens on this path.
            Me.DialogResult = DialogResult.Cancel

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    Private Sub lvCurrentNames_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCurrentNames.Resize
        Const sPROC As String = "lvCurrentNames_Resize"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            ' Stretches the single column to the list's full width, so names are not cut off after
            ' a resize.
            Me.lvCurrentNames.Columns(0).Width = Me.lvCurrentNames.Width

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    Private Sub txtSaveAs_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSaveAs.TextChanged
        Const sPROC As String = "txtSaveAs_TextChanged"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            ' Pasting 75 characters keeps the first 60. Assigning Text raises TextChanged once
            ' more, and that second pass finds the length within the limit.
            If Me.txtSaveAs.Text.Length > RULENAME_MAXLENGTH Then
                Me.txtSaveAs.Text = Me.txtSaveAs.Text.Substring(0, RULENAME_MAXLENGTH)
            End If

            ' Save is enabled only when the name has at least one character that is not a space,
            ' which matches the trimmed check in cmdSave_Click.
            Me.cmdSave.Enabled = Me.txtSaveAs.Text.Trim.Length > 0

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    Private Sub txtSaveAs_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSaveAs.KeyPress
        Const sPROC As String = "txtSaveAs_KeyPress"

        Dim sNATIVE_ERR As String = String.Empty

        Try

            ' At 60 characters, less any selected text, every further typed character is discarded with a beep.
            If Me.txtSaveAs.Text.Length - Me.txtSaveAs.SelectionLength >= RULENAME_MAXLENGTH AndAlso Not Char.IsControl(e.KeyChar) Then
                ' Control characters such as Backspace are not blocked, so the user can still
                ' delete text when the box is at the limit.
                e.Handled = True
                Beep()
            End If

        Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNATIVE_ERR)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNATIVE_ERR, True)

        End Try
    End Sub

    '**********************************************************************************
    '   TranslateForm 
    ' 
    '   This routine is called if the application is enabled for translation.  The
    '   localization DLL is called to translate strings on the form.
    '**********************************************************************************
    Protected Overrides Sub TranslateForm()

        ' Each caption is passed through TL, so translated text replaces the designer's text.
        Me.Text = TL("Save To Criteria Library")
        Me.cmdSave.Text = TL("Save")
        Me.cmdCancel.Text = TL("Cancel")
        Me.lblSaveAs.Text = TL("Save As")

    End Sub


End Class
