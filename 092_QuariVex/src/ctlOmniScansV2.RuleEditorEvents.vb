' Handles the criteria-rule and start-list editing events of ctlOmniScansV2: the formula builder's
' Apply, OK, Cancel, Save and Save to Library buttons, the criteria-rule context menu and the
' start-list menu. Formula builder events copy the edited formula, description, symbol and
' timeframe into either the rule selected in lvCriteriaRules or a new library rule, then pass it
' to CriteriaRuleUpdated. The two save paths first compile the named formula through the
' CNamedFormulaMgr singleton and let the user keep editing when it fails. Context menus are
' refreshed on each popup, and the add-rule submenu lists the sorted CCriteriaRuleLibrary names
' with a link to the library manager. Every handler wraps its work in the same native-exception
' filter and logger, so an exception the filter accepts is logged instead of reaching the caller.
Option Strict On
Option Explicit On


Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports VTVBA110
Imports ZenveLor
Imports VelnoMex

Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

    '*************************************************************************************************************
    '*  ENHANCEMENTS
    '*************************************************************************************************************

    Private WithEvents mfrmTechFormulaEditor As frmFormulaBuilder
    ''' <summary>
    ''' Like the formula editor field above, this is declared WithEvents; each Save to Library click
    ''' assigns it a new frmSaveAs, and the normal exit closes, disposes and clears it.
    ''' </summary>
    Private WithEvents mfrmSaveAsDlg As frmSaveAs

#Region "START LISTS SPLITTER BAR"

    ''' <summary>
    ''' Its selection count sets the enabled state and the singular or plural Delete text of the
    ''' start-list menu in mnuStartLists_Popup.
    ''' </summary>
    Friend WithEvents lvStartLists As System.Windows.Forms.ListView

#End Region

#Region " CRITERIA RULES "

    ''' <summary>
    ''' Enumerated as CCriteriaRule items to build the library submenu and asked to show the library
    ''' manager, while the save handlers reach the library through CCriteriaRuleLibrary.GetInstance
    ''' instead.
    ''' </summary>
    Private WithEvents moCriteriaLibrary As CCriteriaRuleLibrary

#End Region

#Region "CRITERIA RULES SPLITTER BAR"

    ''' <summary>
    ''' The handlers use its selected indices directly as indexes into SelectedList.CriteriaRules,
    ''' so its rows are assumed to be in the same order as that collection.
    ''' </summary>
    Friend WithEvents lvCriteriaRules As System.Windows.Forms.ListView

#End Region


#Region " CRITERIA RULE AND START LISTS MENUS AND CONTROLS "

#End Region

#Region " FORMULA BUILDER EVENTS "

    Private Sub mfrmTechFormulaEditor_ApplyButtonClick(sender As Object, e As FormulaBuilderEventArgs) _
        Handles mfrmTechFormulaEditor.ApplyButtonClick

        ' Passed to the exception filter in the Catch clause; whatever text it holds when the
        ' filter accepts is appended to the logged stack trace. Exceptions the filter rejects
        ' propagate to the caller. Every handler below repeats this pattern.
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Apply acts only when exactly one row is selected; with none or several the event is
            ' ignored.
            If Me.lvCriteriaRules.SelectedIndices.Count = 1 Then
                Dim oCriteriaRule As CCriteriaRule
                oCriteriaRule = Me.SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices(0))

                ' Whitespace-only text such as "   " counts as empty, and the rule is left
                ' untouched.
                If e.FormulaText.Trim.Length = 0 Then
                    NSMsgBox(modLocalize.TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, modLocalize.TL("OmniScan Criteria Rule Update"))
                    Exit Sub
                End If

                ' A blank rule becomes a technical-formula rule the first time a formula is
                ' applied; any other type is kept.
                If oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                End If

                ' The formula text goes to both RuleText and SQLText. Unlike OK, Apply does not
                ' copy the description, and the timeframe is rebuilt as a new CPeriod from the
                ' event's periodicity and compression.
                oCriteriaRule.RuleText = e.FormulaText
                oCriteriaRule.SQLText = e.FormulaText
                oCriteriaRule.Symbol = e.Symbol
                oCriteriaRule.Timeframe = New CPeriod(e.Timeframe.Periodicity, e.Timeframe.Compression)
                ' Apply ignores the result of CriteriaRuleUpdated and never closes the builder, so
                ' the user can keep editing.
                Call Me.CriteriaRuleUpdated(oCriteriaRule)

            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the saving of changes to the criteria rule.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mfrmTechFormulaEditor_OKButtonClick(sender As Object, e As FormulaBuilderEventArgs) _
        Handles mfrmTechFormulaEditor.OKButtonClick

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Stays False when no row is selected, so in that case the builder simply closes.
            Dim bBroken As Boolean

            ' Unlike Apply, any selection count above zero is accepted and the first selected
            ' index is the rule edited.
            If Me.lvCriteriaRules.SelectedIndices.Count > 0 Then
                Dim oCriteriaRule As CCriteriaRule
                oCriteriaRule = Me.SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices(0))
                If e.FormulaText.Trim.Length = 0 Then
                    NSMsgBox(modLocalize.TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, modLocalize.TL("OmniScan Criteria Rule Update"))
                    Exit Sub
                End If

                If oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                End If

                oCriteriaRule.Description = e.Description
                oCriteriaRule.Symbol = e.Symbol
                oCriteriaRule.Timeframe = New CPeriod(e.Timeframe.Periodicity, e.Timeframe.Compression)
                oCriteriaRule.RuleText = e.FormulaText
                oCriteriaRule.SQLText = e.FormulaText
                ' A True result is treated below as a compile failure of the updated rule.
                bBroken = Me.CriteriaRuleUpdated(oCriteriaRule)
            End If

            If bBroken Then
                Dim response As MsgBoxResult

                response = NSMsgBox("The current Criteria Rule failed to compile.  Would you like to make changes before closing the form?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "OmniScan Formula Builder")
                ' Yes keeps the builder open for changes by resetting its DialogResult to None; No
                ' closes it, with the updated rule already passed on.
                If response = MsgBoxResult.Yes Then
                    'make the changes to the rule..
                    mfrmTechFormulaEditor.DialogResult = DialogResult.None
                Else
                    mfrmTechFormulaEditor.Close()
                End If
            Else
                mfrmTechFormulaEditor.Close()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mfrmTechFormulaEditor_CancelButtonClick(sender As Object, e As FormulaBuilderEventArgs) _
        Handles mfrmTechFormulaEditor.CancelButtonClick

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Cancel only closes the builder; changes already passed on by Apply stay in place.
            mfrmTechFormulaEditor.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub


    Private Sub mfrmTechFormulaEditor_SaveToLibraryClick(sender As Object, e As FormulaBuilderEventArgs) _
        Handles mfrmTechFormulaEditor.SaveToLibraryClick

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oCRL As CCriteriaRuleLibrary
            Dim oNFM As CNamedFormulaMgr

            Dim sSantoryNamedFormulaName As String, sOtherErrors As String
            Dim response As MsgBoxResult

            ' Both are obtained through GetInstance and are also used by SaveButtonClick.
            oCRL = CCriteriaRuleLibrary.GetInstance()
            oNFM = CNamedFormulaMgr.GetInstance()

            Dim frmSave As New frmSaveToLibrary

            ' Built from the event args before a name is chosen, with the formula text used at
            ' first as both rule text and SQL text.
            Dim newRule As New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)
            newRule.Description = e.Description
            newRule.Symbol = e.Symbol
            newRule.Timeframe = New CPeriod(e.Timeframe.Periodicity, e.Timeframe.Compression)
            Dim myRule As CCriteriaRule

            ' Now show the save as dialog to get the name from the user..
            Me.mfrmSaveAsDlg = New frmSaveAs

            ' Offers a default name built from "NewCriteria", passes every existing named-formula
            ' name, and validates the entry with the manager's pattern.
            mfrmSaveAsDlg.Initialize(oNFM.GetDefaultName("NewCriteria"), oNFM.GetAllNames)
            mfrmSaveAsDlg.AddValidationSettings(oNFM.ValidationPattern, "The new name must consist of one letter followed by alphanumeric characters (no spaces).")
            ' ShowDialog blocks until the user closes the name dialog; anything but OK skips the
            ' save and only closes and disposes the dialog.
            Dim drResult As DialogResult = mfrmSaveAsDlg.ShowDialog
            If drResult = Windows.Forms.DialogResult.OK Then

                newRule.Name = mfrmSaveAsDlg.SelectedName
                ' Once named, the rule text becomes a call to the named formula, for example the
                ' name MyCross gives "MyCross()", while the formula body is handed to the library
                ' separately as the third argument of AddSavedRule.
                newRule.RuleText = mfrmSaveAsDlg.SelectedName & "()"

                myRule = oCRL.GetRuleByName(mfrmSaveAsDlg.SelectedName)
                ' Only an overriding save of a name that already has a library rule replaces
                ' anything: a non-technical rule is deleted and re-added, and a technical one has
                ' its named formula edited in place. Every other case adds the rule as new.
                If mfrmSaveAsDlg.IsOverriding And myRule IsNot Nothing Then
                    If myRule.IsTechnicalRule = False Then
                        oCRL.DeleteRule(mfrmSaveAsDlg.SelectedName)
                        oCRL.AddSavedRule(mfrmSaveAsDlg.SelectedName, newRule, e.FormulaText)
                    Else
                        oNFM.EditNamedFormula(mfrmSaveAsDlg.SelectedName, e.FormulaText, e.Description)
                    End If
                Else
                    oCRL.AddSavedRule(mfrmSaveAsDlg.SelectedName, newRule, e.FormulaText)
                End If
                ' Compilation is by name and returns False on failure, filling the errors in this
                ' formula and the errors in other formulas into separate strings.
                If oNFM.CompileNamedFormula(newRule.Name, sSantoryNamedFormulaName, sOtherErrors) = False Then

                    ' Errors from other formulas get an explanatory heading and trailing blank
                    ' lines; when there are none the string becomes empty.
                    sOtherErrors = CStr(IIf(sOtherErrors.Length > 0, "The following compile errors occured outside of the current" & vbNewLine & _
                                      "formula, but will need to be fixed to successfully compile:" & vbNewLine & vbNewLine & _
                                      sOtherErrors & vbNewLine & vbNewLine, ""))


                    ' Only errors in this formula ask whether to save anyway, with No as the
                    ' default button. When only other formulas fail, an information box is shown,
                    ' response keeps its default value, and the save continues as if Yes were
                    ' chosen.
                    If sSantoryNamedFormulaName.Length > 0 Then
                        response = NSMsgBox("The Criteria Rule had the following compile errors:" & vbNewLine & vbNewLine & sSantoryNamedFormulaName & vbNewLine & vbNewLine & sOtherErrors & _
                          "Do you want to save the Criteria Rule anyways?", MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Compile Error")
                    Else
                        NSMsgBox(sOtherErrors, MsgBoxStyle.Information, "Compile Errors")
                    End If

                    ' No keeps the builder open, retitled with the new rule's name and switched to
                    ' its Save UI with the symbol button hidden; the rule is still passed to
                    ' CriteriaRuleUpdated, with False as the second argument.
                    If response = MsgBoxResult.No Then
                        mfrmSaveAsDlg.Close()
                        mfrmSaveAsDlg.Dispose()
                        mfrmTechFormulaEditor.Text = "Formula Builder - " & newRule.Name
                        mfrmTechFormulaEditor.ChangeToSaveUI("Save", "Select to save changes.")
                        mfrmTechFormulaEditor.ShowSymbolButton = False
                        Me.CriteriaRuleUpdated(newRule, False)
                        mfrmTechFormulaEditor.Focus()
                        Exit Sub
                    End If
                End If
                ' The builder is marked to skip its close message, hidden while
                ' CriteriaRuleUpdated runs, and closed afterwards.
                mfrmTechFormulaEditor.SkipMessageOnClose = True
                mfrmTechFormulaEditor.Hide()
                Me.CriteriaRuleUpdated(newRule)
                mfrmTechFormulaEditor.Close()
            End If
            ' Reached both after a successful save and after the name dialog is cancelled;
            ' clearing the field leaves the next save to create a fresh dialog.
            mfrmSaveAsDlg.Close()
            mfrmSaveAsDlg.Dispose()
            Me.mfrmSaveAsDlg = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the saving of changes using the Save button in the Formula Builder.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mfrmTechFormulaEditor_SaveButtonClick(sender As Object, e As FormulaBuilderEventArgs) _
        Handles mfrmTechFormulaEditor.SaveButtonClick

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oCRL As CCriteriaRuleLibrary
            Dim oNFM As CNamedFormulaMgr

            Dim oCRRule As CCriteriaRule
            Dim response As MsgBoxResult
            Dim vTempNF As CNamedFormula
            Dim sSantoryNamedFormulaName As String, sOtherErrors As String

            oCRL = CCriteriaRuleLibrary.GetInstance()
            oNFM = CNamedFormulaMgr.GetInstance()

            ' Only an existing named rule can be saved here; with no selection or an unnamed rule
            ' the builder just closes without saving.
            oCRRule = Me.SelectedRule
            If oCRRule Is Nothing OrElse oCRRule.IsNamed = False Then
                mfrmTechFormulaEditor.Close()
                Exit Sub
            End If

            ' A named rule without a named formula gets one added and read back; if adding fails
            ' the user is told and the builder stays open. An existing named formula has its text
            ' and description replaced.
            vTempNF = oNFM.GetNamedFormula(oCRRule.Name)
            If vTempNF Is Nothing Then
                If oNFM.AddNamedFormula(oCRRule.Name, e.FormulaText, e.Description, "") Then
                    vTempNF = oNFM.GetNamedFormula(oCRRule.Name)
                Else
                    NSMsgBox("Unable to save changes to the current Criteria Rule.", MsgBoxStyle.Information, "Criteria Library")
                    Exit Sub
                End If
            Else
                oNFM.EditNamedFormula(oCRRule.Name, e.FormulaText, e.Description)
            End If
            ' The wait cursor covers compilation and saving; both exits below that do not throw
            ' reset it to the default.
            Cursor.Current = Cursors.WaitCursor
            If oNFM.CompileNamedFormula(oCRRule.Name, sSantoryNamedFormulaName, sOtherErrors) = False Then
                sOtherErrors = CStr(IIf(sOtherErrors.Length > 0, "The following compile errors occured outside of the current" & vbNewLine & _
                                    "formula, but will need to be fixed to successfully compile:" & vbNewLine & vbNewLine & _
                                    sOtherErrors & vbNewLine & vbNewLine, ""))


                ' Same choice as in SaveToLibraryClick: only errors in this formula give a Yes/No
                ' prompt defaulting to No, and errors found only in other formulas show an
                ' information box and fall through to saving.
                If sSantoryNamedFormulaName.Length > 0 Then
                    response = NSMsgBox("The Criteria Rule had the following compile errors:" & vbNewLine & vbNewLine & sSantoryNamedFormulaName & vbNewLine & vbNewLine & sOtherErrors & _
                              "Do you want to save the Criteria Rule anyways?", MsgBoxStyle.Critical Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Compile Error")
                Else
                    NSMsgBox(sOtherErrors, MsgBoxStyle.Information, "Compile Errors")
                End If

                ' No keeps the builder open for edits, retitled and in its Save UI, yet still
                ' marks it to skip its close message and passes the rule to CriteriaRuleUpdated.
                If response = MsgBoxResult.No Then
                    mfrmTechFormulaEditor.SkipMessageOnClose = True
                    mfrmTechFormulaEditor.Text = "Formula Builder - " & oCRRule.Name 'Change the title bar so that the user know that the formula builder is no longer connected to the library..
                    mfrmTechFormulaEditor.ChangeToSaveUI("Save", "Select to save changes.")
                    Me.CriteriaRuleUpdated(oCRRule)
                    mfrmTechFormulaEditor.Focus()
                    Cursor.Current = Cursors.Default
                    Exit Sub
                End If
            End If
            ' The builder is hidden while CriteriaRuleUpdated runs and closed afterwards, with
            ' SkipMessageOnClose set first.
            mfrmTechFormulaEditor.SkipMessageOnClose = True
            mfrmTechFormulaEditor.Hide()
            Me.CriteriaRuleUpdated(oCRRule)
            mfrmTechFormulaEditor.Close()
            Cursor.Current = Cursors.Default
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

#End Region

#Region "Criteria Rule Context Menu Actions"
    Private Sub mnuEditCriteriaRule_Click(sender As Object, e As EventArgs) _
        Handles mnuEditCriteriaRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Editing needs a selected list and exactly one selected rule; otherwise the click
            ' does nothing.
            If Me.SelectedList IsNot Nothing AndAlso _
                Me.lvCriteriaRules.SelectedIndices.Count = 1 Then
                Dim oCriteriaRule As CCriteriaRule
                oCriteriaRule = Me.SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices(0))
                Me.OnEditCriteriaRule(oCriteriaRule)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuDeleteCriteriaRule_Click(sender As Object, e As EventArgs) _
        Handles mnuDeleteCriteriaRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            OnDeleteCriteriaRule()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuMoveCriteriaRuleUp_Click(sender As Object, e As EventArgs) _
        Handles mnuMoveCriteriaRuleUp.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            OnMoveCriteriaRuleUp()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuAddFundamentalRangeRule_Click(sender As Object, e As EventArgs) _
        Handles mnuAddFundamentalRangeRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The code assumes the new rule is appended, so it opens the last entry for editing;
            ' with three rules after adding, index 2 is edited. With no SelectedList the access
            ' throws and goes to the filter.
            OnAddCriteriaRule(enuCriteriaRuleType.enuFundamentalRangeBoth)
            OnEditFundamentalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuAddTechFormulaRule_Click(sender As Object, e As EventArgs) _
        Handles mnuAddTechFormulaRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            OnAddCriteriaRule(enuCriteriaRuleType.enuTechnicalFormula)
            ' Same add-then-edit pattern, opening the technical formula editor on the rule now at
            ' the end of the list.
            OnEditTechnicalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuMoveCriteriaRuleDown_Click(sender As Object, e As EventArgs) _
        Handles mnuMoveCriteriaRuleDown.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            OnMoveCriteriaRuleDown()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

#End Region

#Region "Library Criteria Management"

    Private Sub OpenCriteriaLibrary()
        ' The library manager opens only when a list is selected; otherwise the user gets a
        ' warning instead.
        If SelectedList Is Nothing Then
            NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            Exit Sub
        Else
            moCriteriaLibrary.ShowCriteriaLibrary()
        End If
    End Sub

    Private Sub LibraryContextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' CType throws if the sender is not a MenuItem; the Catch then handles that only if
            ' the filter accepts it.
            Dim mnu As MenuItem = CType(sender, MenuItem)

            NSMsgBox("Rule '" & mnu.Text & "' was clicked.", MsgBoxStyle.Information, "Rule Library")
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Handles clause; GetLibraryMenuItems attaches it to the "Open Criteria Library..."
    ''' item it builds.
    ''' </summary>
    Private Sub mnuOpenLibraryManger_Click(sender As Object, e As EventArgs)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            OpenCriteriaLibrary()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
#End Region

    Private Sub mnuCriteriaRules_Popup(sender As Object, e As EventArgs) _
        Handles mnuCriteriaRules.Popup

        Dim sNativeExceptionInfo As String = String.Empty
        Dim oSubMenu As MenuItem

        Try
            EnableCriteriaRuleButtons()

            ' The add submenu is rebuilt on every popup: cleared, the two designer items re-added,
            ' and a new "Criteria Library" submenu filled from the library as it is now, so
            ' library changes show the next time the menu opens.
            mnuAddCriteriaRule.MenuItems.Clear()
            mnuAddCriteriaRule.MenuItems.Add(mnuAddTechFormulaRule)
            mnuAddCriteriaRule.MenuItems.Add(mnuAddFundamentalRangeRule)
            oSubMenu = mnuAddCriteriaRule.MenuItems.Add("Criteria Library")
            oSubMenu.MenuItems.AddRange(GetLibraryMenuItems())

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the library rule names sorted ascending as menu items, then a separator and an "Open
    ''' Criteria Library..." item. With rules Beta and Alpha it yields Alpha, Beta, "-", Open; with
    ''' an empty library it yields only the Open item, without separator. Duplicate names each get
    ''' their own item.
    ''' </summary>
    Private Function GetLibraryMenuItems() As MenuItem()

        Dim alColNames As New ArrayList
        ' Starts with zero length and upper bound -1, so each ReDim Preserve to the upper bound
        ' plus one grows the array by exactly one slot.
        Dim mnuItems As MenuItem() = New MenuItem() {}

        For Each oCRR As CCriteriaRule In moCriteriaLibrary
            alColNames.Add(oCRR.Name)
        Next

        alColNames.Sort()

        Dim mnuItem As MenuItem
        Dim sName As String

        For Each sName In alColNames
            mnuItem = New MenuItem(sName)
            ' Clicks on each name item go to CriteriaLibraryRuleAdded, which receives the clicked
            ' item as sender.
            AddHandler mnuItem.Click, AddressOf Me.CriteriaLibraryRuleAdded
            ReDim Preserve mnuItems(mnuItems.GetUpperBound(0) + 1)
            mnuItems(mnuItems.GetUpperBound(0)) = mnuItem
        Next

        If mnuItems.GetLength(0) > 0 Then
            mnuItem = New MenuItem("-")
            ReDim Preserve mnuItems(mnuItems.GetUpperBound(0) + 1)
            mnuItems(mnuItems.GetUpperBound(0)) = mnuItem
        End If
        mnuItem = New MenuItem("Open Criteria Library...")
        AddHandler mnuItem.Click, AddressOf mnuOpenLibraryManger_Click
        ReDim Preserve mnuItems(mnuItems.GetUpperBound(0) + 1)
        mnuItems(mnuItems.GetUpperBound(0)) = mnuItem

        Return mnuItems
    End Function

    Private Sub mnuStartLists_Popup(sender As Object, e As EventArgs) _
        Handles mnuStartLists.Popup

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim bSelectedStartLists As Boolean
            Dim bSelectedMultipleStartLists As Boolean

            ' One selected start list enables Delete; two or more also switch its text to the
            ' plural form.
            bSelectedStartLists = (Me.lvStartLists.SelectedIndices.Count > 0)
            bSelectedMultipleStartLists = (Me.lvStartLists.SelectedIndices.Count > 1)

            ' Adding needs an editable selected list, and deleting also needs at least one
            ' selected start list.
            mnuAddStartList.Enabled = (Me.SelectedList IsNot Nothing AndAlso Me.SelectedList.IsEditable)
            mnuDeleteStartList.Enabled = (bSelectedStartLists AndAlso Me.SelectedList IsNot Nothing AndAlso Me.SelectedList.IsEditable)

            mnuAddStartList.Text = modLocalize.TL("Add List")
            mnuDeleteStartList.Text = Convert.ToString(IIf(bSelectedMultipleStartLists, modLocalize.TL("Delete Lists"), modLocalize.TL("Delete List")))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub cmdAddStartList_Click(sender As Object, e As EventArgs) _
        Handles cmdAddStartList.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Same guard and steps as mnuAddStartList_Click; after the list is added,
            ' EnableCriteriaRuleButtons refreshes the buttons for the new state.
            If Me.SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If
            Me.OnAddStartList()
            Me.EnableCriteriaRuleButtons()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuAddStartList_Click(sender As Object, e As EventArgs) _
        Handles mnuAddStartList.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Without a selected list there is nothing to add a start list to, so the user is
            ' warned and nothing changes.
            If Me.SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If
            Me.OnAddStartList()
            Me.EnableCriteriaRuleButtons()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

End Class
