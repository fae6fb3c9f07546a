' Lets the user edit a symbol list's sort criteria and flip its ascending or descending sort order
' inside the OmniScans control, then re-analyzes the list. It also saves and restores the tree's
' expanded nodes to an INI section and hooks the duplicate-list commands. Sort text comes from
' either the embedded editor created by AddEditorControl or the formula builder form. The Apply,
' OK and Cancel handlers each turn that text into a CCriteriaRule on SelectedList. Each then calls
' SortCriteriaRuleUpdated, which pushes the change to the OmniScript, runs AnalyzeList and raises
' ListRecalculated.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTBaseModule
Imports Editor
Imports VelnoMex
Imports VTVBA110
Imports FGCommon
Imports VTEditor110
Imports VTNSDataModule110.modOmniScript

Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

    ''' <summary>
    ''' Delegate signatures for the control's events; only ListRecalculated is raised in this part
    ''' of the class.
    ''' </summary>
    Public Delegate Sub BeforeAddListEventHandler() 'NOTE: THE METHODS HERE MUST HAVE THE SAME SIGNATURE AS IN THE TYPE LIBRARY
    Public Delegate Sub BeforeDeleteListEventHandler()
    Public Delegate Sub CopySymbolsToListEventHandler(ByVal sSourceListID As String, ByVal sDestListID As String)
    Public Delegate Sub EditListEventHandler(ByVal sListID As String)
    Public Delegate Sub FolderAddedEventHandler(ByVal sFolderID As String)
    Public Delegate Sub FolderDeletedEventHandler(ByVal sFolderID As String)
    Public Delegate Sub FolderRenamedEventHandler(ByVal sFolderID As String)
    Public Delegate Sub ListAddedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListCheckStateChangedEventHandler(ByVal sListID As String, ByVal bChecked As Boolean)
    Public Delegate Sub ListDeletedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListRecalculatedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListRenamedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListSelectedEventHandler(ByVal sListID As String)
    Public Delegate Sub MessageBoxEventHandler(ByVal sMessage As String, ByVal nButtons As Integer, ByVal sTitle As String, ByRef nResult As Integer)
    Public Delegate Sub ReOpenDatabaseObjectsEventHandler()
    Public Delegate Sub ReleaseDatabaseObjectsEventHandler()
    Public Delegate Sub RestoreListsEventHandler()
    Public Delegate Sub StaticSymbolAddedEventHandler(ByVal sListID As String, ByVal sStaticSymbol As String)
    Public Delegate Sub StaticSymbolDeletedEventHandler(ByVal sListID As String, ByVal sStaticSymbol As String)
    Public Delegate Sub UpdateSymbolCountEventHandler(ByVal sListID As String)

    ''' <summary>
    ''' Created lazily by AddEditorControl, so it is Nothing until then; ResizeEditorControl checks
    ''' for that.
    ''' </summary>
    Dim WithEvents txtSortCriteria As TextEditorControl
    Dim WithEvents mfrmTechFormulaEditorSort As VTVBA110.frmFormulaBuilder

    ''' <summary>
    ''' Sort text saved before a builder edit; the cancel handler compares the editor text to it
    ''' and, if they differ, puts this value back as the list's sort criteria.
    ''' </summary>
    Private msSortCriteriaBeforeEdit As String
    ' The language library the sort formula editor reads its words from, as 048 and 089 name it.
    Friend msLanguageDll() As String = {"\Dlls\VTLanguage110.dll"}

    ''' <summary>
    ''' Comparisons here ignore case, so "Close" and "close" count as unchanged and nothing is
    ''' re-analyzed.
    ''' </summary>
    Private Sub mfrmTechFormulaEditorSort_CancelButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditorSort.CancelButtonClick
        Const sPROC As String = "mfrmTechFormulaEditor_CancelButtonClick"
        Dim sNativeErrorInfo As String = String.Empty
        Dim bError As Boolean
        Dim sFieldName As String
        Dim sPeriodicity As String
        Try
            If String.Compare(txtSortCriteria.Text, msSortCriteriaBeforeEdit, True) = 0 Then Exit Sub
            ' A fundamental field goes through AddFundamentalSortCriteria; any other text is
            ' rebuilt as a technical formula whose name and text are both the saved string.
            If IsFundamentalField(msSortCriteriaBeforeEdit, sFieldName, sPeriodicity) Then
                ' text has changed...find the fundamental field in combo
                AddFundamentalSortCriteria(sFieldName, sPeriodicity)
            Else
                SelectedList.SortCriteria = New CCriteriaRule(msSortCriteriaBeforeEdit, msSortCriteriaBeforeEdit, enuCriteriaRuleType.enuTechnicalFormula)
            End If
            bError = SortCriteriaRuleUpdated(SelectedList.SortCriteria, True)
            If bError Then
                NSMsgBox("The sort criteria failed to compile.", MsgBoxStyle.Exclamation, "OmniScan Formula Builder")
            End If
        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub mfrmTechFormulaEditorSort_OKButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditorSort.OKButtonClick
        Const sPROC As String = "mfrmTechFormulaEditor_OKButtonClick"
        Dim sNativeErrorInfo As String = String.Empty
        Dim bError As Boolean
        Dim nResp As MsgBoxResult
        Try
            ' Whitespace-only text counts as empty; exiting before any Close leaves the builder
            ' form open.
            If e.FormulaText.Trim.Length = 0 Then
                NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, TL("OmniScan Criteria Rule Update"))
                Exit Sub
            End If
            SelectedList.SortCriteria = New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)
            bError = SortCriteriaRuleUpdated(SelectedList.SortCriteria, True)

            If bError Then
                nResp = NSMsgBox("The sort criteria failed to compile. Would you like to make changes before closing the form?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "OmniScan Formula Builder")

                ' Setting DialogResult back to None keeps a modally shown form from closing, so
                ' the user can fix the formula.
                If (nResp = MsgBoxResult.Yes) Then
                    mfrmTechFormulaEditorSort.DialogResult = System.Windows.Forms.DialogResult.None
                Else
                    mfrmTechFormulaEditorSort.Close()
                End If
            Else
                mfrmTechFormulaEditorSort.Close()
            End If
        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' The result is the bModified flag that AnalyzeList sets, not whether compilation succeeded;
    ''' compile errors are only shown through DisplayCompileErrors when bDisplayErrors is True.
    ''' </summary>
    Private Function SortCriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule, ByVal bDisplayErrors As Boolean) As Boolean
        Const sPROC As String = "SortCriteriaRuleUpdated"
        Dim bModified As Boolean
        Dim sNativeErrorInfo As String = ""

        ' The busy state is undone in the Finally block, so an exception cannot leave the wait
        ' cursor showing.
        goMouse.Busy()
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

        Try
            ' Store the new criteria rule for this field
            ' Add a new criteria rule or replace the existing one (so long as we aren't
            '  running a static list)
            If oCriteriaRule.IsBlankRule Then
                ' set rule to nothing
                SelectedList.SortCriteria = Nothing
            Else
                ' copy user selection to list
                oCriteriaRule.CopyTo(SelectedList.SortCriteria, True)
                ' The editor shows the rule's name when it has one, otherwise its display text.
                If oCriteriaRule.IsNamed Then
                    txtSortCriteria.Text = oCriteriaRule.Name
                Else
                    txtSortCriteria.Text = oCriteriaRule.RuleDisplayText
                End If
            End If

            ' tell script manager that a rule change occurred
            If gbServerScans Then
                ' With server scans the script is updated and reloaded before analysis; otherwise
                ' this happens after analysis, and is skipped for blank rules.
                goSymbolListManager.UpdateOmniScript(SelectedList, False)
                goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)
            End If


            ' analyze list to calculate differences in criteria (do not populate research data)
            If Not goSymbolListManager.AnalyzeList(SelectedList, True, True, sNativeErrorInfo, -1, False, bModified) Then
                'Note: rules that fail to compile result in an empty list
                If (bDisplayErrors) Then
                    'show the errors found during compilation using the OT build processor error text display
                    DisplayCompileErrors(sNativeErrorInfo)
                End If
            End If

            ' Returning here still runs the Finally block but skips the symbol-count refresh, the
            ' mbUserListsChanged update and ListRecalculated, so clearing the sort raises no
            ' event.
            If oCriteriaRule.IsBlankRule Then
                Return False
            End If
            ' tell script manager that a rule change occurred
            If Not gbServerScans Then
                goSymbolListManager.UpdateOmniScript(SelectedList, False)
                goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)
            End If
            'script manager will automatically update the symbol count on its own thread
        Finally
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
            goMouse.Done()
        End Try
        ctlNSTreeview.RefreshSymbolCount(False)
        ' Or keeps the flag sticky: once any user list changes it stays True, whatever later lists
        ' are.
        mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList
        RaiseEvent ListRecalculated(SelectedList.ListID)
        Return bModified
    End Function
    ''' <summary>
    ''' Builds the editor only on the first call, so calling it again adds no second control to
    ''' grpSortValue.
    ''' </summary>
    Private Sub AddEditorControl()
        If txtSortCriteria Is Nothing Then
            ' The editor is created with the application path and the language library list from
            ' msLanguageDll.
            txtSortCriteria = New TextEditorControl(True, VelnoMex.modAppUtils.AppPath, Me.msLanguageDll, True, True)
            Me.grpSortValue.Controls.Add(txtSortCriteria)
            ' Sizing comes from the hidden lblEditorSize label, which marks the area the editor
            ' fills.
            InitializeEditorControl(txtSortCriteria, Me.lblEditorSize)
            txtSortCriteria.Show()
        End If
    End Sub

    Public Sub InitializeEditorControl(ByRef txtIDEControl As Editor.TextEditorControl, ByRef lblSizeGuide As System.Windows.Forms.Label)

        Const sPROC As String = "InitializeEditorControl"
        Dim sNativeErrorInfo As String = String.Empty

        Try


            With txtIDEControl
                ' Anchoring to all four sides makes the editor stretch with the group box.
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right

                .AllowDrop = True
                .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
                .IsIconBarVisible = False

                ResizeEditorControl(txtIDEControl, lblSizeGuide)

                .ShowVRuler = False
                .TabStop = False
                .TextEditorProperties.VerticalRulerRow = 599
                .ShowHRuler = False
                .ShowVRuler = True

                'Turn Intellisense on.
                .Intellisense()

                'Turn Line Numbers ON or OFF (this is an added feature found in Form properties).  Default is ON.
                .ShowLineNumbers = False

                .AutoScrollMargin = New Size(0, 0)
                ' Division gives a Double, which Option Strict Off rounds to an Integer, e.g. a
                ' width of 301 gives 150.5 and rounds to 150, a height of 75 gives 37.5 and rounds
                ' to 38.
                .SetAutoScrollMargin(.Width / 2, .Height / 2)

            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)

        End Try
    End Sub
    ''' <summary>
    ''' Copies the guide label's location and size onto the editor; with no editor yet it does
    ''' nothing.
    ''' </summary>
    Public Sub ResizeEditorControl(ByRef txtIDEControl As Editor.TextEditorControl, ByRef lblSizeGuide As System.Windows.Forms.Label)
        Const sPROC As String = "ResizeEditorControl"
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If txtIDEControl Is Nothing Then
                Return

            End If
            'Locate the editor control window to occupy the exact area of the Group's call controlled area.
            txtIDEControl.Location = lblSizeGuide.Location
            txtIDEControl.Size = lblSizeGuide.Size

        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)

        End Try
    End Sub
    ''' <summary>
    ''' The label can be resized before AddEditorControl runs, which is why ResizeEditorControl
    ''' accepts a Nothing editor.
    ''' </summary>
    Private Sub lblEditorSize_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEditorSize.Resize
        'lblEditorSize is just a guideline.  It represents the area the editor will occupy and is hidden in the groupbox.
        Const sPROC As String = "lblEditorSize_Resize"
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ResizeEditorControl(txtSortCriteria, lblEditorSize)


        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)

        End Try
    End Sub

    Private Sub cmdSortOrder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSortOrder.Click
        Const sPROC As String = "cmdSortOrder_Click"
        Dim sNativeErrorInfo As String = String.Empty

        Try

            If SelectedList Is Nothing Then Exit Sub


            ' Toggle: "ASC" in any case becomes "DESC", and any other text, including "DESC" or an
            ' empty caption, becomes "ASC".
            If String.Compare(cmdSortOrder.Text, "ASC", True) = 0 Then
                cmdSortOrder.Text = "DESC"

            Else
                cmdSortOrder.Text = "ASC"
            End If


            ' The button caption is stored as the order; the script is updated but AnalyzeList is
            ' not run before ListRecalculated is raised.
            SelectedList.SortOrder = cmdSortOrder.Text

            goSymbolListManager.UpdateOmniScript(SelectedList, False)

            RaiseEvent ListRecalculated(SelectedList.ListID)

        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' This menu item runs the same OnCloneList(True) path as the clone button, while the My
    ''' Symbols item calls CloneList(False) directly.
    ''' </summary>
    Private Sub mnuDuplicateAsTechnical_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuList_DuplicateAsTechnical.Click
        Const sPROC As String = "mnuDuplicateAsTechnical_Click"
        Dim sNativeErrorInfo As String = ""

        Try
            OnCloneList(True)
        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub mnuList_DuplicateAsMySymbols_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuList_DuplicateAsMySymbols.Click
        Const sPROC As String = "mnuDuplicateAsTechnical_Click"
        Dim sNativeErrorInfo As String = ""

        Try
            CloneList(False)
        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the section first so nodes collapsed since the last save lose their old entries, then
    ''' writes the sentinel key last.
    ''' </summary>
    Public Sub SaveNodeExpandedCollapsedStatus(ByVal oIni As CIni)
        Const sPROC As String = "SaveNodeExpandedCollapsedStatus"
        Dim sNativeErrorInfo As String = ""

        Try
            'clear existing node state info
            oIni.DeleteSection("OmniScan_Expanded_Nodes")
            SaveNodeExpandedCollapsedStatus(ctlNSTreeview.Nodes, oIni)
            ' Because the sentinel is written after all node keys, an exception part-way through
            ' leaves no sentinel and the restore is skipped.
            oIni.SaveData("OmniScan_Expanded_Nodes", "_Nodes_Saved_", True)

        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Recurses depth first and saves each expanded node under its text with trailing spaces
    ''' removed, so nodes with the same text share one key.
    ''' </summary>
    Private Sub SaveNodeExpandedCollapsedStatus(ByVal colNodes As Windows.Forms.TreeNodeCollection, ByVal oIni As CIni)
        Dim nodCurrent As Windows.Forms.TreeNode

        For Each nodCurrent In colNodes
            If nodCurrent.IsExpanded Then
                oIni.SaveData("OmniScan_Expanded_Nodes", nodCurrent.Text.TrimEnd, True)
            End If

            If Not nodCurrent.Nodes Is Nothing Then
                SaveNodeExpandedCollapsedStatus(nodCurrent.Nodes, oIni)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Restores only when the sentinel key from the save is present; otherwise the tree is left as
    ''' it is.
    ''' </summary>
    Public Sub RestoreExpandedCollapsedNodeStatus(ByVal oIni As CIni)
        Const sPROC As String = "RestoreExpandedCollapsedNodeStatus"
        Dim sNativeErrorInfo As String = ""

        Try
            If oIni.LoadData("OmniScan_Expanded_Nodes", "_Nodes_Saved_", False) Then ' something was previously stored
                RestoreExpandedCollapsedNodeStatus(ctlNSTreeview.Nodes, oIni)
            End If
        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' A parent is handled before its children. Collapse(True) also collapses descendants, but the
    ''' recursion then re-expands any child that has a saved key.
    ''' </summary>
    Private Sub RestoreExpandedCollapsedNodeStatus(ByVal colNodes As Windows.Forms.TreeNodeCollection, ByVal oIni As CIni)
        Dim nodCurrent As Windows.Forms.TreeNode

        For Each nodCurrent In colNodes
            If oIni.LoadData("OmniScan_Expanded_Nodes", nodCurrent.Text.TrimEnd, False) Then
                nodCurrent.Expand()
            Else
                nodCurrent.Collapse(True)
            End If

            If Not nodCurrent.Nodes Is Nothing Then
                RestoreExpandedCollapsedNodeStatus(nodCurrent.Nodes, oIni)
            End If
        Next
    End Sub

    Private Sub cmdApplySort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdApplySort.Click
        Dim sFieldName As String
        Dim sPeriodicity As String
        Const sPROC As String = "cmdApplySort_Click"
        Dim sNativeErrorInfo As String = ""

        Try

            Dim bError As Boolean
            ' Static lists, OmniVest lists and having no selected list all exit without changing
            ' the sort.
            Dim oList As CSymbolList = SelectedList

            If Not oList Is Nothing Then
                If oList.IsStatic Then
                    Exit Sub

                ElseIf oList.IsOmniVest Then
                    Exit Sub

                End If
            Else
                Exit Sub

            End If

            ' Fundamental fields go through AddFundamentalSortCriteria. Any other text becomes an
            ' unnamed technical formula, so SortCriteriaRuleUpdated shows its display text.
            If IsFundamentalField(txtSortCriteria.Text, sFieldName, sPeriodicity) Then
                AddFundamentalSortCriteria(sFieldName, sPeriodicity)

            Else
                oList.SortCriteria = New CCriteriaRule(txtSortCriteria.Text, "", enuCriteriaRuleType.enuTechnicalFormula)
                goSymbolListManager.UpdateOmniScript(oList, False)

            End If

            ' A True result from SortCriteriaRuleUpdated leads to the compile-failure message.
            bError = SortCriteriaRuleUpdated(oList.SortCriteria, True)
            If bError Then
                NSMsgBox("The sort criteria failed to compile.", MsgBoxStyle.Exclamation, "OmniScan Formula Builder")
            End If

        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' The clone button and the duplicate-as-technical menu item share OnCloneList(True).
    ''' </summary>
    Private Sub cmdCloneList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCloneList.Click
        Const sPROC As String = "cmdCloneList_Click"
        Dim sNativeErrorInfo As String = ""

        Try
            OnCloneList(True)
        Catch exc As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub
End Class
