' Manages the folder-and-list tree of the scans control: adding, deleting and renaming folders,
' importing and exporting lists, backup and restore, and keeping the list-definition panel in step
' with the tree selection. Menu handlers named On... wrap worker routines in a shared
' native-exception filter and log call, and the workers check the shared IsProcessing flag so a
' command arriving while another runs is skipped. Every change goes to goSymbolListManager first;
' the tree is updated and events such as FolderAdded, FolderDeleted or ListRenamed are raised only
' when the manager reports success. Renaming is a chain: RenameFolder or OnRenameList turns on
' LabelEdit and begins editing, BeforeLabelEdit vetoes items that are not editable, and
' AfterLabelEdit commits the name and turns LabelEdit off.
#If TARGET_DB <> "ACCESS" Then
Option Strict On
#End If

Imports System.Runtime.InteropServices
Imports QuariVex.ctlNSTreeview
Imports System.Collections.Generic

Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports ZenveLor.VB6
Imports Editor

Imports QuariVex.modPrilaVikMain
Imports QuariVex.modGeneral

Imports ScanDb = QuariVex.ctlScanDb

Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

#Region "Library"
    ''' <summary>
    ''' Menu entry point for a new folder; because of the IsProcessing check, a click during another
    ''' folder operation does nothing rather than waiting.
    ''' </summary>
    Private Sub OnAddNewFolder(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                AddNewFolder()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
            ' describes the exception in flight; only exceptions the filter accepts reach
            ' LogError, and all others propagate to the caller. Every handler in this file repeats
            ' this pattern.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub AddNewFolder()
        Dim oNode As TreeNode
        Dim oFolder As CSymbolListFolder

        ' The flag is raised before the manager call, and the Finally block clears it on every
        ' exit path, including a Nothing folder or an exception.
        IsProcessing = True
        Try
        ' A Nothing result means no folder was created, and in that case the tree and events are
        ' left untouched.
        oFolder = goSymbolListManager.AddFolder(Nothing)
        If Not oFolder Is Nothing Then
            ' The new folder node is added at the top level of the tree, not under the current
            ' selection.
            oNode = AddTreeNode_Folder(moTreeView.Nodes, oFolder, 0, 1)
            RaiseEvent FolderAdded(oFolder.FolderID)

            moTreeView.SelectedNode = oNode
            ctlNSTreeview.RefreshSymbolCount(True)
            ctlNSTreeview.EnsureSelectedNodeVisible(1)
            ' The flag is cleared early because OnRenameFolder and RenameFolder do nothing while
            ' IsProcessing is True; without this the new folder would not open for name editing.
            IsProcessing = False
            OnRenameFolder(Nothing, Nothing)
        End If
        Finally
        IsProcessing = False
        End Try
    End Sub

    Private Sub OnDeleteFolder(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                DeleteFolder()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub DeleteFolder()
        Dim sID As String

        ' The guard is repeated here, so a direct call that bypasses OnDeleteFolder is also
        ' skipped during another operation.
        If IsProcessing Then Exit Sub
        IsProcessing = True
        Try

        If Not SelectedFolder Is Nothing Then
            ' The ID is read before the folder is deleted and its node removed, so FolderDeleted
            ' still carries the deleted folder's ID whatever SelectedFolder refers to afterwards.
            sID = SelectedFolder.FolderID
            ' Tree removal, events and count refresh happen only when the manager reports that the
            ' delete succeeded; on failure the tree is unchanged.
            If goSymbolListManager.DeleteFolder(SelectedFolder) Then
                ctlNSTreeview.RemoveSelectedNode()
                FormatNodeProperties()
                RaiseEvent FolderDeleted(sID)
                ctlNSTreeview.RefreshSymbolCount(False)
            End If
        End If

        Finally
        IsProcessing = False
        End Try
    End Sub

    Private Sub OnRenameFolder(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                RenameFolder()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub RenameFolder()


        If IsProcessing Then Exit Sub

        ' Editing starts only when a folder is selected and its node is not already being edited,
        ' so a repeated F2 or menu click does not restart an edit in progress.
        If Not SelectedFolder Is Nothing And Not moTreeView.SelectedNode.IsEditing Then
            ' LabelEdit is switched on only for this edit; AfterLabelEdit sets it back to False,
            ' so clicking a label does not start editing.
            moTreeView.LabelEdit = True
            moTreeView.SelectedNode.BeginEdit()
        End If

    End Sub

    Private Sub OnImportList(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Dim oFolder As CSymbolListFolder
        Dim oFolderNode As CNSTreeNodeFolder
        Dim oList As CSymbolList
        Dim oNode As CNSTreeNodeSymbolList
        Dim sErrors As String

        Try
            ' Lists are imported into the folder returned by FindFirstEditableFolderNode; when it
            ' returns Nothing, nothing is imported.
            oFolderNode = FindFirstEditableFolderNode(True)
            If Not oFolderNode Is Nothing Then
                oFolder = oFolderNode.Folder
                RaiseEvent BeforeAddList()
                oList = goSymbolListManager.ImportList(oFolder)
                If Not oList Is Nothing Then
                    ' The flag is OR-ed, so once any change marks user lists as changed it stays
                    ' True until something resets it.
                    mbUserListsChanged = mbUserListsChanged Or oList.IsUserList
                    ' The imported list starts unchecked under the target folder's node.
                    oNode = AddTreeNode_List(oFolderNode.Nodes, oList, 1, enuCheckBoxState.enuUnchecked)
                    RaiseEvent ListAdded(oList.ListID)
                    ' The new node is selected first so that SelectedList in the AnalyzeList call
                    ' below refers to the imported list.
                    moTreeView.SelectedNode = oNode
                    SetChildTreeNodeProperties(moTreeView.SelectedNode)


                    ' A failed analysis does not undo the import; its compile errors are shown and
                    ' the list stays in the tree.
                    If Not goSymbolListManager.AnalyzeList(SelectedList, True, True, sErrors) Then
                        DisplayCompileErrors(sErrors)
                    End If
                    RefreshCriteriaRuleDisplay()

                    ctlNSTreeview.RefreshSymbolCount(True)
                    ' Opens the new list's name for editing, as AddNewFolder does for folders.
                    OnRenameList(Nothing, Nothing)
                End If
            End If
            ' This handler never sets IsProcessing but clears it on a normal return.
            IsProcessing = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub OnExportList(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not IsProcessing Then
                If Not SelectedList Is Nothing Then
                    goSymbolListManager.ExportList(SelectedList)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub OnRestoreListsFromManualBackup(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim bUserExistedOnly As Boolean
            Dim bRestored As Boolean

            bUserExistedOnly = True
            ' The manual and auto restore handlers differ in the first argument passed to
            ' RestoreFromBackup and in the auto handler resetting mbUserListsChanged.
            bRestored = goSymbolListManager.RestoreFromBackup(True, False, False, True, True, bUserExistedOnly)
            If bRestored Then
                ' Reload runs before RestoreLists is raised, so handlers of that event see the
                ' restored folders and lists in the tree.
                Reload()
                RaiseEvent RestoreLists()
                NSMsgBox("The OmniScan Restore process completed successfully.", vbInformation, "OmniScan Restore")
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub OnRestoreListsFromAutoBackup(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim bUserExistedOnly As Boolean
            Dim bRestored As Boolean

            bUserExistedOnly = True
            ' The same call as the manual restore except for a False first argument.
            bRestored = goSymbolListManager.RestoreFromBackup(False, False, False, True, True, bUserExistedOnly)
            If bRestored Then
                Reload()
                ' After an automatic restore the user-lists-changed flag is cleared; the manual
                ' restore leaves it as it was.
                mbUserListsChanged = False

                RaiseEvent RestoreLists()
                NSMsgBox("The OmniScan Restore process completed successfully.", vbInformation, "OmniScan Restore")
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub OnBackupLists(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim sNativeErrorInfo As String = String.Empty

        Try
            ' The success message appears only when BackupOmniScan returns True; a False return
            ' passes silently.
            If goSymbolListManager.BackupOmniScan(True) Then
                NSMsgBox("The OmniScan Backup process completed successfully.", vbInformation, "OmniScan Restore")
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub moTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles moTreeView.AfterSelect
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim bAllowEdit As Boolean


            ' Set the cursor to the busy hourglass
            goMouse.Busy()


            ' The wait cursor set here is put back at the end of the handler.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            pnlListDefinition.Enabled = True

            ' Both list views are cleared before repopulating, so selecting a folder, or a list
            ' that is not viewable, leaves them empty.
            lvStartLists.Items.Clear()
            lvCriteriaRules.Items.Clear()

            ' Update the list controls based on the selected node
            If Not SelectedFolder Is Nothing Then
                ' Make sure the list controls are disabled 
                grpStartLists.Enabled = False
                ' A folder has no list definition, so all list editing, deleting, cloning and
                ' scanning controls are turned off.
                grpCriteriaRules.Enabled = False
                fraUpdateInterval.Enabled = False
                Call EnableSortCriteria()
                ctlLibrary.Enabled = False
                cmdDeleteList.Enabled = False
                cmdCloneList.Enabled = False
                cmdScanSelected.Enabled = False
            ElseIf Not SelectedList Is Nothing Then
                ' Folder was not selected, determine the current list

                Dim oList As CSymbolList
                oList = SelectedList
                ' Clone is allowed for lists that are clonable or static; delete follows
                ' IsDeletable alone.
                cmdDeleteList.Enabled = oList.IsDeletable
                cmdCloneList.Enabled = (oList.IsClonable Or oList.IsStatic)
                cmdScanSelected.Enabled = True

                If oList.IsViewable Then
                    ' Editability controls only the start-list add and delete buttons; a viewable
                    ' but read-only list still shows its rules.
                    bAllowEdit = oList.IsEditable
                    grpStartLists.Enabled = True
                    grpCriteriaRules.Enabled = True
                    fraUpdateInterval.Enabled = True
                    Call EnableSortCriteria()
                    PopulateCriteriaRules()
                    PopulateStartLists()
                    cmdAddStartList.Enabled = bAllowEdit
                    cmdDeleteStartList.Enabled = bAllowEdit
                    EnableCriteriaRuleButtons()

                    ' With no start lists the criteria section is disabled, since criteria have
                    ' nothing to act on.
                    If SelectedList.StartLists.Count = 0 Then
                        DisableCriteriaSection()
                    Else
                        EnableCriteriaSection()
                    End If

                Else
                    ' Make sure the list controls are disabled 
                    lvStartLists.Items.Clear()
                    lvCriteriaRules.Items.Clear()
                    grpStartLists.Enabled = False
                    grpCriteriaRules.Enabled = False
                    fraUpdateInterval.Enabled = False
                    Call EnableSortCriteria()
                    ctlLibrary.Enabled = False
                End If

                ' A technical rule shows its rule text and any other criterion shows its field
                ' name; with no sort criteria the box is cleared.
                If Not oList.SortCriteria Is Nothing Then
                    If oList.SortCriteria.IsTechnicalRule Then
                        txtSortCriteria.Text = oList.SortCriteria.RuleDisplayText
                    Else
                        txtSortCriteria.Text = oList.SortCriteria.FieldDisplayName
                    End If
                Else
                    txtSortCriteria.ResetText()
                End If
                txtSortCriteria.Refresh()

                ' The sort order is shown upper-cased, so "asc" becomes "ASC".
                cmdSortOrder.Text = oList.SortOrder.ToUpper

                Dim sListID As String
                ' Raise the "ListSelected" event
                sListID = SelectedList.ListID
                ' DoEvents can process pending messages, including another selection, so the list
                ' ID captured before it is compared afterwards and ListSelected is raised only if
                ' the same list is still selected.
                Call Application.DoEvents()
                If Not SelectedList Is Nothing Then
                    If SelectedList.ListID = sListID Then
                        ' The flag is True only while ListSelected handlers run.
                        mbSuspendSetSelectedList = True
                        RaiseEvent ListSelected(SelectedList.ListID)
                        mbSuspendSetSelectedList = False
                    End If
                End If
            End If

            ' Set the cursor back to the default
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default


            goMouse.Done()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub moTreeView_BeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles moTreeView.BeforeLabelEdit
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If Not SelectedFolder Is Nothing Then
                ' A folder is checked before a list; when neither is selected CancelEdit keeps
                ' whatever value the event came with.
                e.CancelEdit = Not SelectedFolder.IsEditable
            ElseIf Not SelectedList Is Nothing Then
                e.CancelEdit = Not SelectedList.IsEditable
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub moTreeView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles moTreeView.AfterLabelEdit
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim sName As String
            Dim oFolder As CSymbolListFolder
            Dim oList As CSymbolList

            ' The TreeView passes a Nothing label when the user cancels the edit or leaves the
            ' text unchanged, so no rename is attempted then.
            If Not e.Label Is Nothing Then
                sName = e.Label

                If Not SelectedFolder Is Nothing Then
                    ' The node being edited is cast to a folder node whenever a folder is
                    ' selected, so the selection and the edited node are expected to match.
                    oFolder = CType(e.Node, CNSTreeNodeFolder).Folder
                    If sName <> oFolder.FolderName Then
                        ' On a failed rename the edit is cancelled and restarted, and Exit Sub
                        ' skips turning LabelEdit off, so the user stays in edit mode to try
                        ' another name.
                        If Not goSymbolListManager.RenameFolder(oFolder, sName) Then
                            e.CancelEdit = True
                            e.Node.BeginEdit()
                            Exit Sub
                        Else
                            RaiseEvent FolderRenamed(oFolder.FolderID)
                        End If
                    End If
                ElseIf TypeOf e.Node Is CNSTreeNodeSymbolList Then
                    ' For lists the node type is tested directly rather than relying on
                    ' SelectedList.
                    oList = CType(e.Node, CNSTreeNodeSymbolList).SymbolList
                    If e.Label <> oList.ListName Then
                        If Not goSymbolListManager.RenameList(oList, sName) Then
                            e.CancelEdit = True
                            e.Node.BeginEdit()
                            Exit Sub
                        End If
                        ' The displayed name is taken back from the list after the rename, so the
                        ' node shows the name the manager stored, which may differ from what was
                        ' typed.
                        sName = oList.ListName
                        RaiseEvent ListRenamed(oList.ListID)
                    End If

                    ' The label must be set to a space (to change the text) and cancel the edit (to prevent infinite recursion)
                    e.Node.Text = sName & New String(" "c, 5000)
                    ' Cancelling stops the TreeView from replacing the node text with e.Label once
                    ' this handler returns, so the text assigned above stays.
                    e.CancelEdit = True
                    moTreeView.Refresh()
                End If
            ElseIf Not SelectedList Is Nothing Then
                ' The label must be set to a space (to change the text) and cancel the edit (to prevent infinite recursion)
                e.Node.Text = e.Node.Text & New String(" "c, 5000)
                e.CancelEdit = True
            End If
            ' Editing is switched off again so the next rename must go through RenameFolder or
            ' OnRenameList.
            moTreeView.LabelEdit = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub moTreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles moTreeView.MouseDown
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' This happens first, before the "AfterSelect" event

            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim oNode As TreeNode
                ' A right-click selects the node under the pointer before the context menu opens,
                ' so menu actions act on that node; a click on empty space leaves the selection
                ' and menu unchanged.
                oNode = moTreeView.GetNodeAt(e.X, e.Y)
                If Not oNode Is Nothing Then
                    moTreeView.SelectedNode = oNode
                    ' Folder nodes get the folder menu and every other node type gets the list
                    ' menu.
                    If TypeOf oNode Is CNSTreeNodeFolder Then
                        moTreeView.ContextMenu = mnuFolderMenu
                    Else
                        moTreeView.ContextMenu = mnuListMenu
                    End If
                    ' Set here and not cleared in this handler.
                    mbSuspendTreeViewMouseMove = True
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub moTreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles moTreeView.KeyDown
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If e.KeyCode = Keys.F2 Then
                ' F2 checks for a list before a folder, matching the order used by the selection
                ' checks elsewhere.
                If Not SelectedList Is Nothing Then
                    OnRenameList(Nothing, Nothing)
                ElseIf Not SelectedFolder Is Nothing Then
                    OnRenameFolder(Nothing, Nothing)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub pnlTreeViewControls_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTreeViewControls.Resize
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' Width never drops below 360; a resize to 300 is set back to 360, and the nested
            ' Resize then assigns the same width, so it goes no further.
            pnlTreeViewControls.Width = Math.Max(pnlTreeViewControls.Width, 360)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub ctlNSTreeview_CheckBoxStateChange(ByVal oNodeSymbolList As CNSTreeNodeSymbolList) Handles ctlNSTreeview.CheckBoxStateChange
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim oList As CSymbolList

            oList = oNodeSymbolList.SymbolList
            ' Only enuChecked counts as analyzed; every other checkbox state sets IsAnalyzed to
            ' False.
            oList.IsAnalyzed = (oNodeSymbolList.CheckBoxState = enuCheckBoxState.enuChecked)
            btnApplyUpdateFrequency.Enabled = oList.IsAnalyzed
            ' Called with bForce False, so checking a list analyzes it because IsAnalyzed was just
            ' set, while unchecking skips local analysis.
            AnalyzeList(oList, False)
            goSymbolListManager.UpdateAnalyzed(oNodeSymbolList.SymbolList, oNodeSymbolList.Checked)

            RaiseEvent ListCheckStateChanged(oNodeSymbolList.SymbolList.ListID, oNodeSymbolList.Checked)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub AnalyzeList(ByVal oList As CSymbolList, ByVal bForce As Boolean)
        Dim bError As Boolean
        Dim sErrors As String

        ' With server scans no local analysis runs; a forced call only raises ListRecalculated so
        ' listeners refresh.
        If gbServerScans Then
            If bForce Then RaiseEvent ListRecalculated(oList.ListID)
        ElseIf oList.IsAnalyzable Then
            ' An analyzable list runs only when it is checked or the call is forced, and only when
            ' based on "D" or "M"; for example, an unforced call on a checked "D" list analyzes
            ' it, while the same call on a list based on any other value does nothing.
            If oList.IsAnalyzed OrElse bForce Then
                If gbServerScans OrElse ((oList.BasedOn = "D") Or (oList.BasedOn = "M")) Then
                    ' Only analyze change-based lists here
                    goProcess.ProcessMajor = TL("Updating %1...", oList.ListName)
                    Me.Cursor = Windows.Forms.Cursors.WaitCursor
                    Try
                        ' The manager's success flag is inverted into bError; ProcessMajor is
                        ' cleared only when this call returns normally.
                        bError = Not goSymbolListManager.AnalyzeList(oList, bForce, True, sErrors)
                        goProcess.ProcessMajor = ""
                    Finally
                        ' The cursor is restored in Finally even if the manager call throws.
                        Me.Cursor = Windows.Forms.Cursors.Default
                    End Try
                    If bError Then
                        ' Errors are shown only when the manager supplied text; a failure with no
                        ' error text shows nothing.
                        If Not sErrors Is Nothing Then
                            DisplayCompileErrors(sErrors)
                        End If
                    Else
                        ' Counts, rule display and the ListRecalculated event are refreshed only
                        ' after a successful analysis.
                        ctlNSTreeview.RefreshSelectedSymbolCount(True, False)
                        RefreshCriteriaRuleDisplay()
                        RaiseEvent ListRecalculated(oList.ListID)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub mnuListMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuListMenu.Popup
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Menu item states are set from the current selection each time the menu opens, so
            ' they follow the node selected by the right-click.
            SetListMenuProperties(SelectedList)


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub mnuFolderMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFolderMenu.Popup
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' As with the list menu, the folder menu's items are set from the selected folder on
            ' every popup.
            SetFolderMenuProperties(SelectedFolder)


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub mnuListMoveList_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuList_MoveList.Popup
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim oFolder As CSymbolListFolder
            Dim slFolders As SortedList
            Dim iFolderID As Integer
            Dim iIndex As Integer
            Dim oItem As MenuItem

            ' The submenu is rebuilt from scratch on each popup, so it reflects folders added,
            ' renamed or deleted since it was last shown.
            slFolders = New SortedList

            ' Clear the list
            mnuList_MoveList.MenuItems.Clear()

            If Not SelectedList Is Nothing Then
                For Each oFolder In goSymbolListManager.Folders
                    ' Only folders with numeric, negative IDs are offered, excluding the list's
                    ' own folder; with IDs "-3", "-1", "5" and "abc" and the list in "-1", only
                    ' "-3" is listed.
                    If IsNumeric(oFolder.FolderID) Then
                        iFolderID = Integer.Parse(oFolder.FolderID)
                        If iFolderID < 0 Then
                            If String.Compare(oFolder.FolderID, SelectedList.FolderID) <> 0 Then
                                slFolders.Add(oFolder.FolderName, oFolder.FolderName)
                            End If
                        End If
                    End If
                Next
                ' The SortedList is keyed by folder name, so the entries appear in name order
                ' rather than folder order.
                For iIndex = 0 To slFolders.Count - 1
                    ' Every folder entry shares the mnuListMoveToNew_Click handler, which receives
                    ' the clicked item as sender.
                    oItem = mnuList_MoveList.MenuItems.Add(CType(slFolders.GetByIndex(iIndex), String), New EventHandler(AddressOf mnuListMoveToNew_Click))
                Next
                ' The separator is added only when at least one folder entry precedes it, so the
                ' submenu never starts with a separator.
                If slFolders.Count > 0 Then
                    mnuList_MoveList.MenuItems.Add("-")
                End If
                ' The move-to-new entry is always last and appears even when no other folder
                ' qualifies.
                mnuList_MoveList.MenuItems.Add(mnuList_MoveToNew)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeErrorInfo, True)
        End Try
    End Sub
#End Region
End Class
