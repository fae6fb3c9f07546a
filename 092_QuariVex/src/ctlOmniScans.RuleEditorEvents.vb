' Handles the criteria-rule buttons, the context menu and the events raised by the fundamental and
' technical formula editors, keeping the selected list's CriteriaRules, the lvCriteriaRules view
' and the named-formula store in step. Button and menu handlers check for a selected list where
' needed and then hand off to the class's On... methods. Editor events copy the edited formula,
' symbol, timeframe and session onto a rule, compile named formulas, and then pass the rule to
' CriteriaRuleUpdated. A rule is found by using the list view's selected index as its index in
' SelectedList.CriteriaRules, so both must stay in the same order.
#If DEBUG Then
#Const TEST_MODE = True
#If Office11 Then
#Const UsingSXSComponents = False
#Else
#Const UsingSXSComponents = True
#End If

#Else
#Const TEST_MODE = False
#Const UsingSXSComponents = False
#End If
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VTVBA110
Imports VTVBA110.frmFormulaBuilder
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

    #Region "Generated Code"
    #End Region

    #Region "Class Members"

    #End Region

    #Region "UI Handle Events"
    ''' <summary>
    ''' Adds a fundamental range rule, opens the fundamental editor on it, and drops it again if it
    ''' is still blank afterwards.
    ''' </summary>
    Private Sub cmdAddFundRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddFundRule.Click
        Dim sSource As String = String.Empty

        ' The When filter runs FilterNativeException with the native exception pointers and
        ' sSource before the stack unwinds. Only exceptions it accepts are caught and logged, with
        ' sSource appended to the stack text; any others keep propagating to the caller. Every
        ' handler below uses the same guard.
        Try
10:         If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", _
                   MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            ' When OnAddCriteriaRule returns False, the handler ends before the editor opens, so
            ' the Count - 1 index below is reached only after an add has succeeded.
            If Not OnAddCriteriaRule(enuCriteriaRuleType.enuFundamentalRangeBoth) Then Exit Sub

            ' Count - 1 picks the last rule in the collection, which relies on the add appending
            ' the new rule at the end; for example, with three rules it edits index 2.
            OnEditFundamentalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))

            ' If the editor left the rule blank, it is removed from both the model collection and
            ' the list view so that no empty rule stays in the list. The view row removed is the
            ' view's first selected row.
            If Not SelectedRule Is Nothing AndAlso SelectedRule.IsBlankRule Then
                SelectedList.CriteriaRules.Remove(SelectedRule)
                lvCriteriaRules.Items.RemoveAt(lvCriteriaRules.SelectedIndices(0))
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' The list check keeps OnDeleteCriteriaRule from running when no list is selected; the
    ''' context-menu delete calls it without this check.
    ''' </summary>
    Private Sub cmdDeleteRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteRule.Click
        Dim sSource As String = String.Empty

        Try
10:         If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", _
                   MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            OnDeleteCriteriaRule()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' The list must be selected before the rule is moved up; the reordering itself is done by
    ''' OnMoveCriteriaRuleUp.
    ''' </summary>
    Private Sub cmdMoveCriteriaUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMoveCriteriaUp.Click
        Dim sSource As String = String.Empty

        Try
10:         If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", _
                   MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            OnMoveCriteriaRuleUp()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the move-up button, with the same list check, and delegates to
    ''' OnMoveCriteriaRuleDown.
    ''' </summary>
    Private Sub cmdMoveCriteriaDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMoveCriteriaDown.Click
        Dim sSource As String = String.Empty

        Try
10:         If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", _
                   MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            OnMoveCriteriaRuleDown()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Raised by the fundamental editor when its rule changes. The rule goes to CriteriaRuleUpdated
    ''' first, and only afterwards is the editor's SuspendUpdateEvent set back to False, so a caught
    ''' exception in the update leaves the flag unchanged.
    ''' </summary>
    Private Sub FundamentalRuleUpdated(ByRef oCriteriaRule As CCriteriaRule) Handles mfrmFundamentalEditor.UpdateCriteriaRule
        Dim sSource As String = String.Empty

        Try
            CriteriaRuleUpdated(oCriteriaRule)

            mfrmFundamentalEditor.SuspendUpdateEvent = False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Apply writes the editor's values into the selected rule but leaves the editor open. It acts
    ''' only when exactly one row is selected, taking the rule at that row's index in
    ''' SelectedList.CriteriaRules.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_ApplyButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.ApplyButtonClick
        Dim sSource As String = String.Empty

        Try
            Dim oSelectedRule As CCriteriaRule

            If Me.lvCriteriaRules.SelectedIndices.Count = 1 Then
                oSelectedRule = Me.SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices(0))

                With e
                    ' A formula that is empty after trimming, for example "   ", is refused with a
                    ' message, and the rule is left untouched.
                    If .FormulaText.Trim.Length = 0 Then
                        NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), _
                               MsgBoxStyle.YesNo Or MsgBoxStyle.Question, TL("OmniScan Criteria Rule Update"))
                    Else
                        ' A blank rule becomes a technical formula rule the first time a formula
                        ' is applied; rules of any other type keep their type.
                        If oSelectedRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                            oSelectedRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                        End If

                        ' The same formula text is stored as both the display text and the SQL
                        ' text.
                        oSelectedRule.RuleText = .FormulaText
                        oSelectedRule.SQLText = .FormulaText
                        oSelectedRule.Symbol = .Symbol
                        ' A new CPeriod is built from the event's periodicity and compression
                        ' rather than storing the event's Timeframe object itself.
                        oSelectedRule.Timeframe = New VelnoMex.CPeriod(.Timeframe.Periodicity, .Timeframe.Compression)
                        oSelectedRule.UseCurrentSessionOnly = e.UseCurrentSessionOnly
                        oSelectedRule.TradingSession = e.TradingSession


                        CriteriaRuleUpdated(oSelectedRule)
                    End If
                End With
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try


    End Sub

    ''' <summary>
    ''' OK makes the same field updates as Apply, plus the description, and then decides whether to
    ''' close the editor. Unlike Apply, it acts when one or more rows are selected, and it uses the
    ''' first of them.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_OKButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.OKButtonClick
        Dim sSource As String = String.Empty
        Dim bSuccess As Boolean

        Try
            Dim oSelectedRule As CCriteriaRule

            If Me.lvCriteriaRules.SelectedIndices.Count > 0 Then
                oSelectedRule = Me.SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices(0))

                With e
                    ' An empty formula exits before any field is set and before the close logic
                    ' runs, so the editor stays open.
                    If .FormulaText.Trim.Length = 0 Then
                        NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), _
                               MsgBoxStyle.Question, TL("OmniScan Criteria Rule Update"))
                        Exit Sub
                    Else
                        If oSelectedRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                            oSelectedRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                        End If

                        oSelectedRule.Description = .Description
                        oSelectedRule.Symbol = .Symbol
                        oSelectedRule.Timeframe = New VelnoMex.CPeriod(.Timeframe.Periodicity, .Timeframe.Compression)
                        oSelectedRule.UseCurrentSessionOnly = e.UseCurrentSessionOnly
                        oSelectedRule.TradingSession = e.TradingSession
                        oSelectedRule.RuleText = .FormulaText
                        oSelectedRule.SQLText = .FormulaText

                        ' bSuccess takes the value returned by CriteriaRuleUpdated. It stays False
                        ' when no row is selected.
                        bSuccess = CriteriaRuleUpdated(oSelectedRule)
                    End If
                End With


            End If

            ' When bSuccess is True, the user is asked whether to keep editing. Yes sets
            ' DialogResult to None, which keeps a form shown with ShowDialog open, and No closes
            ' the form. When bSuccess is False, the editor is closed directly.
            If bSuccess Then
                Dim answer As MsgBoxResult = NSMsgBox("The current Criteria Rule failed to compile.  Would you like to make changes before closing the form?", _
                           MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "OmniScan Formula Builder")
                If answer = MsgBoxResult.Yes Then
                    mfrmTechFormulaEditor.DialogResult = System.Windows.Forms.DialogResult.None
                Else
                    mfrmTechFormulaEditor.Close()
                End If
            Else
                mfrmTechFormulaEditor.Close()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub
    ''' <summary>
    ''' Cancel closes the editor without changing any rule.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_CancelButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.CancelButtonClick
        Dim sSource As String = String.Empty

        Try
            mfrmTechFormulaEditor.Close()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the editor's formula as a named library rule, using a name chosen in a save-as dialog,
    ''' then compiles it. Afterwards it either closes the editor or, if the user wants to fix
    ''' compile errors, keeps the editor open in Save mode.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_SaveToLibraryClick(sender As Object, e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.SaveToLibraryClick
        Dim sSource As String = String.Empty
        Dim errors As String
        Dim warnings As String
        Dim mx As CCriteriaRuleLibrary
        Try
            ' The rule library and the named-formula manager are both obtained through
            ' GetInstance.
            mx = CCriteriaRuleLibrary.GetInstance

            Dim mgr = VTVBA110.CNamedFormulaMgr.GetInstance
            Dim oFrm As New frmSaveToLibrary
            ' The rule is built fresh from the event data rather than taken from the list
            ' selection. It starts as a technical formula whose rule text and SQL text are both
            ' the formula.
            Dim oSelectedRule As New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)
            Dim answer As MsgBoxResult

            oSelectedRule.Description = e.Description
            oSelectedRule.Symbol = e.Symbol
            oSelectedRule.Timeframe = New VelnoMex.CPeriod(e.Timeframe.Periodicity, e.Timeframe.Compression)

            ' The dialog is held in the mfrmSaveAsDlg field and is closed, disposed and set to
            ' Nothing at the end of the normal path.
            mfrmSaveAsDlg = New VTVBA110.frmSaveAs

            ' The dialog is seeded with a default name derived from "NewCriteria" and with every
            ' existing name. Entered names are checked against the manager's validation pattern.
            mfrmSaveAsDlg.Initialize(mgr.GetDefaultName("NewCriteria"), _
                                     mgr.GetAllNames)
            mfrmSaveAsDlg.AddValidationSettings(mgr.ValidationPattern, "The new name must consist of one letter followed by alphanumeric characters (no spaces).")
            If mfrmSaveAsDlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                oSelectedRule.Name = mfrmSaveAsDlg.SelectedName
                ' Once named, the rule text becomes a call to the named formula; for example, the
                ' name MyScan gives the rule text "MyScan()".
                oSelectedRule.RuleText = mfrmSaveAsDlg.SelectedName & "()"
                Dim currentRule As CCriteriaRule = mx.GetRuleByName(mfrmSaveAsDlg.SelectedName)
                ' When an existing entry with this name is being overwritten, a non-technical rule
                ' is deleted and re-added as this rule. A technical rule keeps its entry, and only
                ' its named formula's text and description are edited. Every other case adds a new
                ' saved rule. Here "And" evaluates both operands.
                If mfrmSaveAsDlg.IsOverriding And Not currentRule Is Nothing Then
                    If Not currentRule.IsTechnicalRule Then
                        mx.DeleteRule(mfrmSaveAsDlg.SelectedName)
                        mx.AddSavedRule(mfrmSaveAsDlg.SelectedName, oSelectedRule, e.FormulaText)
                    Else
                        mgr.EditNamedFormula(mfrmSaveAsDlg.SelectedName, e.FormulaText, e.Description)
                    End If
                Else
                    mx.AddSavedRule(mfrmSaveAsDlg.SelectedName, oSelectedRule, e.FormulaText)
                End If
                ' CompileNamedFormula reports errors for this formula and warnings for errors
                ' found outside it. The warnings text is then wrapped in an explanatory heading,
                ' or reduced to an empty string when there are none.
                If Not mgr.CompileNamedFormula(oSelectedRule.Name, errors, warnings) Then
                    warnings = IIf(warnings.Length > 0, "The following compile errors occured outside of the current" & vbNewLine &
                                   "formula, but will need to be fixed to successfully compile:" & vbNewLine & vbNewLine & warnings & vbNewLine & vbNewLine, "")
                    ' When the formula has errors of its own, the user may still save.
                    ' DefaultButton2 makes No the default answer.
                    If errors.Length > 0 Then
                        answer = NSMsgBox("The Criteria Rule had the following compile errors:" & vbNewLine & vbNewLine &
                               errors & vbNewLine & vbNewLine & warnings & "Do you want to save the Criteria Rule anyways?",
                               MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2,
                               "Compile Error")
                        ' Choosing No keeps the editor open: it is retitled with the rule's name,
                        ' switched to Save mode and has its symbol button hidden. The library
                        ' entry added above is not removed.
                        If answer = MsgBoxResult.No Then
                            mfrmSaveAsDlg.Close()
                            mfrmSaveAsDlg.Dispose()
                            mfrmTechFormulaEditor.Text = "Formula Builder - " & oSelectedRule.Name
                            mfrmTechFormulaEditor.ChangeToSaveUI("Save", "Select to save changes.")
                            mfrmTechFormulaEditor.ShowSymbolButton = False
                            ' This call passes False as a second argument, while the call on the
                            ' normal save path passes only the rule.
                            CriteriaRuleUpdated(oSelectedRule, False)
                            mfrmTechFormulaEditor.Focus()

                            Exit Sub
                        End If
                    Else
                        ' When only outside errors are reported, the warnings are shown and the
                        ' save continues.
                        NSMsgBox(warnings, MsgBoxStyle.Information, "Compile Errors")
                    End If

                End If


                ' SkipMessageOnClose is set and the editor is hidden before CriteriaRuleUpdated
                ' runs, and the editor is closed afterwards.
                mfrmTechFormulaEditor.SkipMessageOnClose = True
                mfrmTechFormulaEditor.Hide()
                CriteriaRuleUpdated(oSelectedRule)
                mfrmTechFormulaEditor.Close()
            End If

            ' This cleanup runs whether or not the dialog returned OK. The No branch above exits
            ' early after closing and disposing the dialog itself.
            mfrmSaveAsDlg.Close()
            mfrmSaveAsDlg.Dispose()
            mfrmSaveAsDlg = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Saves edits to a rule that already has a name by writing the editor's formula to the
    ''' named-formula store, compiling it, and then updating and closing the editor in the same way
    ''' as SaveToLibrary.
    ''' </summary>
    Private Sub mfrmTechFormulaEditor_SaveButtonClick(sender As Object, e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditor.SaveButtonClick
        Dim sSource As String = String.Empty

        Dim errors As String
        Dim warnings As String
        Dim mx As CCriteriaRuleLibrary
        Dim answer As MsgBoxResult
        Dim currentFormula As VTVBA110.CNamedFormula

        Try
            mx = CCriteriaRuleLibrary.GetInstance
            Dim mgr = VTVBA110.CNamedFormulaMgr.GetInstance
            Dim oSelectedRule As CCriteriaRule = SelectedRule

            ' The rule comes from SelectedRule, not from the list view index. A missing or unnamed
            ' rule has no named formula to save to, so the editor simply closes.
            If oSelectedRule Is Nothing OrElse Not oSelectedRule.IsNamed Then
                mfrmTechFormulaEditor.Close()
                Exit Sub
            End If


            currentFormula = mgr.GetNamedFormula(oSelectedRule.Name)
            ' A name with no stored formula is added. If adding fails, the message is shown and
            ' the editor stays open with the changes.
            If currentFormula Is Nothing Then
                If mgr.AddNamedFormula(oSelectedRule.Name, e.FormulaText, e.Description, "") Then
                    currentFormula = mgr.GetNamedFormula(oSelectedRule.Name)
                Else
                    NSMsgBox("Unable to save changes to the current Criteria Rule.", MsgBoxStyle.Information, "Criteria Library")
                    Exit Sub
                End If
            Else
                ' An existing named formula has its text and description replaced.
                mgr.EditNamedFormula(oSelectedRule.Name, e.FormulaText, e.Description)

            End If

            ' WaitCursor covers the compile step. Both normal ways out below reset the cursor to
            ' Default.
            Cursor.Current = Cursors.WaitCursor

            If Not mgr.CompileNamedFormula(oSelectedRule.Name, errors, warnings) Then
                warnings = IIf(warnings.Length > 0, "The following compile errors occured outside of the current" & vbNewLine &
                               "formula, but will need to be fixed to successfully compile:" & vbNewLine & vbNewLine & warnings & vbNewLine & vbNewLine, "")
                If errors.Length > 0 Then
                    answer = NSMsgBox("The Criteria Rule had the following compile errors:" & vbNewLine & vbNewLine &
                           errors & vbNewLine & vbNewLine & warnings & "Do you want to save the Criteria Rule anyways?",
                           MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2,
                           "Compile Error")
                    ' No keeps the editor open in Save mode. Unlike SaveToLibrary, this path sets
                    ' SkipMessageOnClose and calls CriteriaRuleUpdated without a second argument.
                    If answer = MsgBoxResult.No Then
                        mfrmTechFormulaEditor.SkipMessageOnClose = True
                        mfrmTechFormulaEditor.Text = "Formula Builder - " & oSelectedRule.Name
                        mfrmTechFormulaEditor.ChangeToSaveUI("Save", "Select to save changes.")
                        CriteriaRuleUpdated(oSelectedRule)
                        mfrmTechFormulaEditor.Focus()
                        Cursor.Current = Cursors.Default
                        Exit Sub
                    End If
                Else
                    NSMsgBox(warnings, MsgBoxStyle.Information, "Compile Errors")
                End If

            End If

            ' The order matches SaveToLibrary: skip the close message, hide the editor, update the
            ' rule, then close.
            mfrmTechFormulaEditor.SkipMessageOnClose = True
            mfrmTechFormulaEditor.Hide()
            CriteriaRuleUpdated(oSelectedRule)

            mfrmTechFormulaEditor.Close()
            Cursor.Current = Cursors.Default

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub
#End Region

#Region "UI Menu Handlers"

    ''' <summary>
    ''' Edits only when a list exists and exactly one row is selected. OnEditCriteriaRule receives
    ''' the rule at that row's index.
    ''' </summary>
    Private Sub mnuEditCriteriaRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCriteriaRule.Click
        Dim sSource As String = String.Empty

        Try
10:         If Not SelectedList Is Nothing AndAlso Me.lvCriteriaRules.SelectedIndices.Count = 1 Then
20:             Dim oRule As CCriteriaRule = SelectedList.CriteriaRules(Me.lvCriteriaRules.SelectedIndices(0))

30:             OnEditCriteriaRule(oRule)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Calls OnDeleteCriteriaRule without the list check that cmdDeleteRule_Click performs.
    ''' </summary>
    Private Sub mnuDeleteCriteriaRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteCriteriaRule.Click
        Dim sSource As String = String.Empty

        Try
10:         OnDeleteCriteriaRule()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Calls OnMoveCriteriaRuleUp without the list check that the move-up button performs.
    ''' </summary>
    Private Sub mnuMoveCriteriaRuleUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMoveCriteriaRuleUp.Click
        Dim sSource As String = String.Empty

        Try
10:         OnMoveCriteriaRuleUp()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same add-then-edit sequence as cmdAddFundRule_Click, but without the list check and
    ''' without removing a rule left blank.
    ''' </summary>
    Private Sub mnuAddFundamentalRangeRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddFundamentalRangeRule.Click
        Dim sSource As String = String.Empty

        Try
            If OnAddCriteriaRule(enuCriteriaRuleType.enuFundamentalRangeBoth) Then
                OnEditFundamentalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a technical formula rule and, only if the add succeeds, opens the technical editor on
    ''' the last rule in the collection.
    ''' </summary>
    Private Sub mnuAddTechFormulaRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddTechFormulaRule.Click
        Dim sSource As String = String.Empty

        Try
            If OnAddCriteriaRule(enuCriteriaRuleType.enuTechnicalFormula) Then
                OnEditTechnicalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Calls OnMoveCriteriaRuleDown without the list check that the move-down button performs.
    ''' </summary>
    Private Sub mnuMoveCriteriaRuleDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMoveCriteriaRuleDown.Click
        Dim sSource As String = String.Empty

        Try
10:         OnMoveCriteriaRuleDown()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the criteria library only when a list is selected; otherwise it shows a message. This
    ''' method has no Try of its own.
    ''' </summary>
    Private Sub OpenCriteriaLibrary()
10:     If Me.SelectedList Is Nothing Then
            NSMsgBox("You must have a List selected before performing this action.", _
               MsgBoxStyle.Exclamation, "OmniScan")
            Exit Sub
        End If

        moCriteriaLibrary.ShowCriteriaLibrary()

    End Sub

    ''' <summary>
    ''' Shows a message naming the clicked item. The sender must be a MenuItem, or the CType cast
    ''' throws.
    ''' </summary>
    Private Sub LibraryContextMenuItem_Click(ByVal sender As Object, _
                                        ByVal e As System.EventArgs)
        Dim sSource As String = String.Empty

        Try
10:         Dim menuItem As MenuItem = CType(sender, MenuItem)

20:         NSMsgBox("Rule '" & menuItem.Text & "' was clicked.", MsgBoxStyle.Information, "Rule Library")

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub


    ''' <summary>
    ''' Wraps OpenCriteriaLibrary in the usual native-exception filter.
    ''' </summary>
    Private Sub mnuOpenLibraryManger_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sSource As String = String.Empty

        Try
10:         OpenCriteriaLibrary()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the Add submenu each time the menu opens. Clearing it first stops the two fixed
    ''' items and the library submenu from being added again on every open. The fundamental item is
    ''' disabled when no list is selected or the list HasMySymbolsStartLists, and a new "Criteria
    ''' Library" submenu is filled from GetLibraryMenuItems.
    ''' </summary>
    Private Sub mnuCriteriaRules_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCriteriaRules.Popup
        Dim sSource As String = String.Empty

        Try
10:         EnableCriteriaRuleButtons()

20:         mnuAddCriteriaRule.MenuItems.Clear()
30:         mnuAddCriteriaRule.MenuItems.Add(mnuAddTechFormulaRule)
40:         mnuAddCriteriaRule.MenuItems.Add(mnuAddFundamentalRangeRule)
50:         mnuAddFundamentalRangeRule.Enabled = SelectedList IsNot Nothing AndAlso Not SelectedList.HasMySymbolsStartLists

60:         Dim mnuLibrary As MenuItem = mnuAddCriteriaRule.MenuItems.Add("Criteria Library")
70:         mnuLibrary.MenuItems.AddRange(GetLibraryMenuItems)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            'a native exception
            'log the error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try


    End Sub
#End Region



End Class
