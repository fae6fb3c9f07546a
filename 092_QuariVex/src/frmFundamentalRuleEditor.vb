' Edits one fundamental range criteria rule for a caller that listens to its events. Initialize
' copies the caller's rule into a working copy and a last-applied snapshot, then the range control
' and description box edit the working copy. Control changes mark the form dirty. When instant
' update is on, UpdateRule rebuilds the working copy from the control and RaiseUpdateEvent pushes
' it out; Apply, OK, Save and the close prompt follow the same order. Cancel, or No on the close
' prompt, sends the applied snapshot back to undo updates already pushed. Saving by name goes
' through a modal save-as dialog whose SaveButtonClick lands in SaveToLibrarySuccess.
Option Strict On
Option Explicit On

Imports VTNDSServices110.TELDARELBaseClasses


Public Class frmFundamentalRuleEditor
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Section and key names shared by Initialize, which reads them, and the Closing handler, which
    ''' writes them back.
    ''' </summary>
    Private Const INI_FUNDRULE_SECTION As String = "FundamentalRuleEditor"
    Private Const INI_INSTANTUPDATE As String = "InstantUpdate"
    Private Const INI_USINGPERCENT As String = "UsingPercent"

    ''' <summary>
    ''' Every event passes the rule by reference. UpdateCriteriaRule is raised only from
    ''' RaiseUpdateEvent, so suspension and deferral apply to it alone.
    ''' </summary>
    Public Event UpdateCriteriaRule(ByRef oCriteriaRule As CCriteriaRule)
    Public Event UpdateDescription(ByRef oCriteriaRule As CCriteriaRule)
    Public Event SaveToLibraryClick(ByRef oCriteriaRule As CCriteriaRule)
    Public Event SavedRuleUpdated(ByRef oCriteriaRule As CCriteriaRule)
    Public Event NewRuleSaved(ByRef oCriteriaRule As CCriteriaRule)

    ''' <summary>
    ''' Declared WithEvents so SaveToLibrarySuccess receives SaveButtonClick. It holds a dialog only
    ''' while ShowDialog is running and is reset to Nothing afterwards.
    ''' </summary>
    Private WithEvents mfrmSaveAsDlg As VTVBA110.frmSaveAs
    Private mbRuleDirty As Boolean
    ''' <summary>
    ''' Working copy that the control and the description edit. It is always a separate object from
    ''' the rule passed to Initialize.
    ''' </summary>
    Private moCurrentCriteriaRule As CCriteriaRule
    ''' <summary>
    ''' Snapshot of the last applied or saved state. Cancel and the No answer on close send it out
    ''' to revert the caller.
    ''' </summary>
    Private moAppliedCriteriaRule As CCriteriaRule
    ''' <summary>
    ''' While suspended, update requests are only recorded in mbUpdateEventNeeded, and they are
    ''' replayed once the suspension is lifted.
    ''' </summary>
    Private mbSuspendUpdateEvent As Boolean
    Private mbUpdateEventNeeded As Boolean
    ''' <summary>
    ''' True only while Initialize fills the controls, so the TextChanged raised by loading the
    ''' description does not mark the rule dirty.
    ''' </summary>
    Private mbLoadingCriteriaRule As Boolean
    Private mbIsDirty As Boolean
    ''' <summary>
    ''' Set once any UpdateCriteriaRule has gone out. A revert is raised only if the caller has
    ''' already seen a change.
    ''' </summary>
    Private mbEverUpdated As Boolean
    ''' <summary>
    ''' When true, the Closing handler skips its save prompt. Buttons and save paths set it before
    ''' they close or hide the form.
    ''' </summary>
    Private mbClosingOnPurpose As Boolean

    Public Property CurrentCriteriaRule() As CCriteriaRule
        Get
            Dim sStack As String = String.Empty
            Try
                Return moCurrentCriteriaRule
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
            End Try
        End Get
        Set(ByVal Value As CCriteriaRule)
            moCurrentCriteriaRule = Value
        End Set
    End Property

    Private Property AppliedCriteriaRule() As CCriteriaRule
        Get
            Return moAppliedCriteriaRule
        End Get
        Set(ByVal Value As CCriteriaRule)
            moAppliedCriteriaRule = Value
        End Set
    End Property

    Private Property IsDirty() As Boolean
        Get
            Return mbRuleDirty
        End Get
        Set(ByVal Value As Boolean)
            ' Apply is enabled exactly while there are unapplied changes, because the flag and the
            ' button are always set together.
            cmdApply.Enabled = Value
            mbRuleDirty = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the same flag and button as IsDirty, so setting either property changes
    ''' both.
    ''' </summary>
    Private Property RequiresFullUpdate() As Boolean
        Get
            Return mbRuleDirty
        End Get
        Set(ByVal Value As Boolean)
            cmdApply.Enabled = Value
            mbRuleDirty = Value
        End Set
    End Property

    Public Property SuspendUpdateEvent() As Boolean
        Get
            Dim sStack As String = String.Empty
            Try
                Return mbSuspendUpdateEvent
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
            End Try
        End Get
        Set(ByVal bSuspendEvent As Boolean)
            mbSuspendUpdateEvent = bSuspendEvent

            ' Turning suspension off flushes at most one deferred update. For example, three range
            ' edits while suspended only set mbUpdateEventNeeded, and setting False then rebuilds
            ' the rule and raises a single event. Setting True does nothing here.
            If Not mbSuspendUpdateEvent Then
                If mbUpdateEventNeeded Then
                    UpdateRule(CurrentCriteriaRule)
                    RaiseUpdateEvent(CurrentCriteriaRule)
                End If
            End If
        End Set
    End Property

    Public Property ShowSaveToLibraryButton() As Boolean
        Get
            Dim sStack As String = String.Empty
            Try
                Return cmdAddToLibrary.Visible
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
            End Try
        End Get
        Set(ByVal bShowButton As Boolean)
            cmdAddToLibrary.Visible = bShowButton
        End Set
    End Property

    Public Property ShowApplyButton() As Boolean
        Get
            Dim sStack As String = String.Empty
            Try
                Return cmdApply.Visible
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
            End Try
        End Get
        Set(ByVal bShowButton As Boolean)
            cmdApply.Visible = bShowButton
        End Set
    End Property


    Public Sub Initialize(ByRef oCriteriaRule As CCriteriaRule, ByVal bAddEditNamedRule As Boolean)
        Dim sStack As String = String.Empty
        Try
            Dim oIni As VelnoMex.CIni
            ' Settings and form position live in an INI file in the application folder.
            oIni = New VelnoMex.CIni(VelnoMex.modAppUtils.AppPath & "\" & "VT.otd", "INI")

            mbLoadingCriteriaRule = True

            mbClosingOnPurpose = False
            ' The form starts dirty, so Apply is enabled at once and closing by the window box
            ' prompts even before any edit.
            IsDirty = True

            Me.ctlFundamentalRange.IsInstantRuleUpdateOn = oIni.LoadData(INI_FUNDRULE_SECTION, INI_INSTANTUPDATE, True)
            ' Percentage mode is not applied here; it goes to the control with the rule in
            ' LoadCriteriaRule.
            Dim bUsingPercent As Boolean = oIni.LoadData(INI_FUNDRULE_SECTION, INI_USINGPERCENT, True)

            oIni.RestoreFormPosition(Me, Name, Location, Size)
            oIni.Dispose()

            txtDescription.Text = oCriteriaRule.Description

            ' Both copies are filled from the caller's rule, so edits never touch oCriteriaRule
            ' and the snapshot stays fixed until Apply or Save.
            CurrentCriteriaRule = New CCriteriaRule("")
            AppliedCriteriaRule = New CCriteriaRule("")

            oCriteriaRule.CopyTo(CurrentCriteriaRule, True)
            oCriteriaRule.CopyTo(AppliedCriteriaRule, True)

            ' Must run after the working copy exists, since the title reads its name.
            Me.SetFormTitle()

            ' The control is initialized before the rule is loaded into it.
            Me.ctlFundamentalRange.Initialize()
            Me.ctlFundamentalRange.LoadCriteriaRule(CurrentCriteriaRule, bUsingPercent)

            ' In named-rule mode the Save button replaces OK, Apply and Save To Library, and it
            ' becomes Save As when the rule has no name. Setting mbClosingOnPurpose here also
            ' suppresses the close prompt.
            mbClosingOnPurpose = bAddEditNamedRule
            If mbClosingOnPurpose Then
                Me.ChangeToSaveUI(Not CurrentCriteriaRule.IsNamed)
            End If
            ' Cleared last, so the description assignment above did not mark the form dirty.
            mbLoadingCriteriaRule = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    Private Sub ChangeToSaveUI(ByVal bUseSaveAs As Boolean)
        cmdOK.Visible = False
        cmdApply.Visible = False
        cmdAddToLibrary.Visible = False
        Me.ctlFundamentalRange.ShowInstantRuleUpdate = False
        ' IIf evaluates both TL calls. An unnamed rule gets "Save As...", a named one gets "Save".
        Me.cmdSaveNamedRule.Text = CStr(IIf(bUseSaveAs, TL("Save As..."), TL("Save")))
        Me.cmdSaveNamedRule.Visible = True
        ' Pressing Enter triggers the save button in this mode.
        Me.AcceptButton = Me.cmdSaveNamedRule
    End Sub

    Private Sub SetFormTitle()
        ' For a named rule called Growth, the suffix is " - Growth" and fills %1 in the title. An
        ' unnamed rule gets no suffix.
        Dim sTitle As String = CStr(IIf(moCurrentCriteriaRule.IsNamed, " - " & moCurrentCriteriaRule.Name, ""))
        Me.Text = TL("Fundamental Criteria Editor%1", sTitle)
    End Sub

    ''' <summary>
    ''' A busy cursor is shown for the duration. When suspended, only the deferred flag is set.
    ''' Otherwise the current description is written into the working rule, even when oCriteria is
    ''' the applied snapshot, and then the event is raised.
    ''' </summary>
    Private Sub RaiseUpdateEvent(ByRef oCriteria As CCriteriaRule)
        goMouse.Busy()
        If SuspendUpdateEvent Then
            mbUpdateEventNeeded = True
        Else
            mbUpdateEventNeeded = False
            CurrentCriteriaRule.Description = txtDescription.Text
            RaiseEvent UpdateCriteriaRule(oCriteria)
            mbEverUpdated = True
        End If
        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Stores the control's percentage setting on the working rule. It then passes the working rule
    ''' with the control's rule type, field names and lower and upper values to
    ''' goSymbolListManager.UpdateRule_Range.
    ''' </summary>
    Private Sub UpdateRule(ByVal oCriteria As CCriteriaRule)
        CurrentCriteriaRule.IsUsingPercentage = Me.ctlFundamentalRange.IsUsingPercentages
        oCriteria = goSymbolListManager.UpdateRule_Range(CurrentCriteriaRule, Me.ctlFundamentalRange.CriteriaRuleType, _
                                                         Me.ctlFundamentalRange.FieldShortName, Me.ctlFundamentalRange.FieldDisplayName, _
                                                         Me.ctlFundamentalRange.LowerValue, Me.ctlFundamentalRange.UpperValue)
    End Sub

    Private Sub ctlFundamentalRange_CriteriaRuleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlFundamentalRange.CriteriaRuleChanged
        Dim sStack As String = String.Empty
        Try
            ' Any control change marks the form dirty. The caller hears about it only under
            ' instant update, and otherwise on Apply, OK or close.
            IsDirty = True
            If Me.ctlFundamentalRange.IsInstantRuleUpdateOn Then
                UpdateRule(CurrentCriteriaRule)
                RaiseUpdateEvent(CurrentCriteriaRule)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' A named rule is written back to the library under its own name, SavedRuleUpdated is raised,
    ''' and the form closes with OK. An unnamed rule opens the save-as dialog, and the library write
    ''' then happens in SaveToLibrarySuccess.
    ''' </summary>
    Private Sub cmdSaveNamedRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveNamedRule.Click
        Dim sStack As String = String.Empty
        Try
            Dim oFormulaMgr As VTVBA110.CNamedFormulaMgr = VTVBA110.CNamedFormulaMgr.GetInstance()
            Dim oCriteriaLibrary As CCriteriaRuleLibrary = CCriteriaRuleLibrary.GetInstance()
            Dim ofrmSaveToLibrary As New frmSaveToLibrary
            ' Rebuilds the rule from the control first, so the stored rule matches what is on
            ' screen.
            UpdateRule(moCurrentCriteriaRule)
            If CurrentCriteriaRule.IsNamed Then
                oCriteriaLibrary.UpdateRule(CurrentCriteriaRule.Name, CurrentCriteriaRule)
                RaiseEvent SavedRuleUpdated(CurrentCriteriaRule)
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                mfrmSaveAsDlg = New VTVBA110.frmSaveAs
                ' The dialog gets a default name and the list of existing names, and the formula
                ' manager's pattern validates the new name.
                mfrmSaveAsDlg.Initialize(oFormulaMgr.GetDefaultName("NewCriteria"), oFormulaMgr.GetAllNames())
                mfrmSaveAsDlg.AddValidationSettings(oFormulaMgr.ValidationPattern, "The new name must consist of one letter followed by alphanumeric characters or underscores.")
                ' Modal. While it is open, SaveToLibrarySuccess may run and close both this dialog
                ' and the editor.
                mfrmSaveAsDlg.ShowDialog()
                mfrmSaveAsDlg.Dispose()
                mfrmSaveAsDlg = Nothing
            End If
            ofrmSaveToLibrary.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdApply.Click
        Dim sStack As String = String.Empty
        Try
            ' The description is stored and the rule rebuilt before the event, and the snapshot is
            ' taken after, so the applied copy holds the rebuilt values.
            CurrentCriteriaRule.Description = txtDescription.Text
            UpdateRule(CurrentCriteriaRule)
            RaiseUpdateEvent(CurrentCriteriaRule)
            CurrentCriteriaRule.CopyTo(AppliedCriteriaRule, True)
            IsDirty = False
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sStack As String = String.Empty
        Try
            ' OK pushes the rule only when there are unapplied changes.
            If IsDirty Then
                CurrentCriteriaRule.Description = txtDescription.Text
                UpdateRule(CurrentCriteriaRule)
                RaiseUpdateEvent(CurrentCriteriaRule)
            End If
            mbClosingOnPurpose = True
            ' Hides instead of closing, so the Closing handler and its prompt do not run, and the
            ' caller can still read CurrentCriteriaRule.
            Me.Hide()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sStack As String = String.Empty
        Try
            'since we are canceling, don't call updaterule again, call sUpdateRule with
            'previous rule so the dialog can be canceled. Any updates could have already be made,
            'like filtering, deletions/additions to the list, name change for the criteria combo.
            'cancel should undo those changes, which updaterule with the applied rule will do
            If IsDirty AndAlso mbEverUpdated Then
                ' The snapshot is what goes out, but RaiseUpdateEvent still copies the current
                ' description into the working rule.
                RaiseUpdateEvent(AppliedCriteriaRule)
            End If
            mbClosingOnPurpose = True
            ' Setting DialogResult ends a modal ShowDialog. mbClosingOnPurpose, set just before,
            ' keeps the Closing prompt away.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdAddToLibrary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddToLibrary.Click
        Dim sStack As String = String.Empty
        Try
            Dim oFormulaMgr As VTVBA110.CNamedFormulaMgr = VTVBA110.CNamedFormulaMgr.GetInstance()
            ' Initializes the formula manager before its default name and name list are used.
            oFormulaMgr.Initialize()
            UpdateRule(moCurrentCriteriaRule)
            mfrmSaveAsDlg = New VTVBA110.frmSaveAs
            mfrmSaveAsDlg.Initialize(oFormulaMgr.GetDefaultName("NewCriteria"), oFormulaMgr.GetAllNames())
            mfrmSaveAsDlg.AddValidationSettings(oFormulaMgr.ValidationPattern, "The new name must consist of one letter followed by alphanumeric characters or underscores.")
            mfrmSaveAsDlg.ShowDialog()
            mfrmSaveAsDlg.Dispose()
            mfrmSaveAsDlg = Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' bIsOverriding marks a name that already exists, and replacing it needs a Yes. No returns
    ''' focus to the save-as dialog, which stays open for another name.
    ''' </summary>
    Private Sub SaveToLibrarySuccess(ByVal sSelectedName As String, ByVal bIsOverriding As Boolean) Handles mfrmSaveAsDlg.SaveButtonClick
        Dim sStack As String = String.Empty
        Try
            Dim oCriteriaLibrary As CCriteriaRuleLibrary = CCriteriaRuleLibrary.GetInstance()
            Dim oExistingRule As CCriteriaRule = oCriteriaLibrary.GetRuleByName(sSelectedName)
            Dim oNamedFormula As VTVBA110.CNamedFormula
            Dim oFormulaMgr As VTVBA110.CNamedFormulaMgr = VTVBA110.CNamedFormulaMgr.GetInstance()
            Dim eResult As DialogResult

            If bIsOverriding Then
                eResult = System.Windows.Forms.MessageBox.Show(TL(String.Format("The Criteria '{0}' already exists.", sSelectedName)) & vbNewLine & _
                                                               TL("Do you want to replace the existing Criteria?"), _
                                                               TL("Criteria Library"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If eResult = Windows.Forms.DialogResult.No Then
                    Me.mfrmSaveAsDlg.Focus()
                    Exit Sub
                End If

                ' An existing technical rule of that name is deleted, together with its formula
                ' text when a named formula exists, and the working rule is added in its place.
                ' Any other existing rule is updated in place. If the library returns no rule,
                ' only the working rule's name changes here.
                CurrentCriteriaRule.Name = sSelectedName

                If Not oExistingRule Is Nothing Then
                    If oExistingRule.IsTechnicalRule Then
                        oNamedFormula = oFormulaMgr.GetNamedFormula(sSelectedName)
                        If oNamedFormula Is Nothing Then
                            oCriteriaLibrary.DeleteRule(sSelectedName)
                        Else
                            oCriteriaLibrary.DeleteRule(sSelectedName, oNamedFormula.FormulaText)
                        End If
                        oCriteriaLibrary.AddSavedRule(sSelectedName, CurrentCriteriaRule)
                    Else
                        oCriteriaLibrary.UpdateRule(sSelectedName, CurrentCriteriaRule)
                    End If
                End If
            Else
                CurrentCriteriaRule.Name = sSelectedName
                oCriteriaLibrary.AddSavedRule(sSelectedName, CurrentCriteriaRule)
            End If

            ' The title picks up the new name. After the event, the snapshot is taken and the form
            ' marked clean.
            Me.SetFormTitle()
            RaiseEvent SaveToLibraryClick(CurrentCriteriaRule)

            CurrentCriteriaRule.CopyTo(AppliedCriteriaRule, True)
            IsDirty = False

            ' Both forms are closed on this path, and the flag keeps the Closing handler from
            ' prompting again.
            mbClosingOnPurpose = True
            Me.mfrmSaveAsDlg.Close()
            Me.Close()
            oCriteriaLibrary = Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        Dim sStack As String = String.Empty
        Try
            'deal with the initial load
            If Not mbLoadingCriteriaRule Then
                ' Under instant update, only the description is pushed, through UpdateDescription;
                ' the range is not rebuilt.
                IsDirty = True
                If Me.ctlFundamentalRange.IsInstantRuleUpdateOn Then
                    CurrentCriteriaRule.Description = txtDescription.Text
                    RaiseEvent UpdateDescription(CurrentCriteriaRule)
                End If
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub frmFundamentalRuleEditor_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim sStack As String = String.Empty
        Try
            Dim eResult As MsgBoxResult
            Dim oIni As VelnoMex.CIni
            oIni = New VelnoMex.CIni(VelnoMex.modAppUtils.AppPath & "\" & "VT.otd", "INI")

            ' Prompts only when the form closes other than through a button or save path and still
            ' has changes. DialogResult is set to Cancel before asking.
            If Not mbClosingOnPurpose AndAlso IsDirty Then
                Me.DialogResult = DialogResult.Cancel
                eResult = NSMsgBox("Would you like to save the changes made to the Criteria Rule?", _
                                   MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, Me.Text)
                Select Case eResult
                    ' Yes pushes the working rule. No sends the snapshot back, but only if updates
                    ' already went out. Cancel keeps the form open.
                    Case MsgBoxResult.Yes
                        UpdateRule(CurrentCriteriaRule)
                        RaiseUpdateEvent(CurrentCriteriaRule)
                    Case MsgBoxResult.No
                        If mbEverUpdated Then
                            RaiseUpdateEvent(AppliedCriteriaRule)
                        End If
                    Case MsgBoxResult.Cancel
                        e.Cancel = True
                End Select
            End If
            ' Settings and position are saved on every close that goes ahead, including a
            ' cancelled edit; a refused close saves nothing.
            If Not e.Cancel Then
                oIni.SaveData(INI_FUNDRULE_SECTION, INI_INSTANTUPDATE, Me.ctlFundamentalRange.IsInstantRuleUpdateOn)
                oIni.SaveData(INI_FUNDRULE_SECTION, INI_USINGPERCENT, Me.ctlFundamentalRange.IsUsingPercentages)
                oIni.SaveFormPosition(Me, Me.Name)
            End If

            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Captions and tooltips pass through TL. The Save button's caption is set in ChangeToSaveUI
    ''' instead.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        cmdApply.Text = TL("&Apply")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        cmdAddToLibrary.Text = TL("&Save To Library")
        grpDescription.Text = TL("Description (Optional)")
        grpCriteriaRule.Text = TL("Define Criteria Rule")
        ToolTip1.SetToolTip(cmdOK, TL("Apply the changes and close."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made since last Apply."))
        ToolTip1.SetToolTip(cmdAddToLibrary, TL("Apply the changes and save to Criteria Library."))
        ToolTip1.SetToolTip(cmdApply, TL("Apply the changes."))
    End Sub

    Protected Overrides Sub InitializeNSComponents()
    End Sub
End Class
