' Manages the tree of symbol-list folders and lists: deleting, renaming, adding, importing,
' exporting, backing up and restoring them through goSymbolListManager, then bringing the tree
' view, the side panels and subscribers into line. Menu and key handlers are thin wrappers that
' return while IsProcessing is True and pass exceptions through the modOTError native-exception
' filter. The worker methods set IsProcessing for their own span, so a handler reached during that
' span does nothing. Most changes to the manager are followed by a tree update, a raised event
' carrying the affected ID, and a symbol-count refresh. Selecting a tree node decides which panels
' and buttons are enabled and which sort values are shown. Flags mbProgrammatic and
' mbSuspendSetSelectedList mark the stretches where control values or selection are being set by
' code.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Management
Imports ZenveLor
Imports VTNDSServices110
Imports Editor
Imports VelnoMex
Imports System.Data.OleDb

Partial Public Class ctlOmniScans
    Inherits ctlVB6UserControlBase

    ''' <summary>
    ''' ListDeleted, ListRenamed, ListSelected, FolderAdded and FolderDeleted are raised here with
    ''' the ID of the affected list or folder, after the manager call has succeeded.
    ''' BeforeDeleteList takes no arguments and is raised before the delete is attempted.
    ''' </summary>
    Public Event BeforeDeleteList As BeforeDeleteListEventHandler
    Public Event ListDeleted As ListDeletedEventHandler
    Public Event ListRenamed As ListRenamedEventHandler
    Public Event ListSelected As ListSelectedEventHandler
    Public Event FolderAdded As FolderAddedEventHandler
    Public Event FolderDeleted As FolderDeletedEventHandler

    ''' <summary>
    ''' True only while AfterSelect is raising ListSelected.
    ''' </summary>
    Private mbSuspendSetSelectedList As Boolean
    ''' <summary>
    ''' Set True when a right-click lands on a node.
    ''' </summary>
    Private mbSuspendTreeViewMouseMove As Boolean
    ''' <summary>
    ''' True while AfterSelect writes the sort text, sort order and top-members count. The Finally
    ''' in AfterSelect resets it, so an exception cannot leave it set.
    ''' </summary>
    Private mbProgrammatic As Boolean

    Friend WithEvents numTopMembers As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbSortOrder As System.Windows.Forms.ComboBox
    Friend WithEvents pnlTreeViewControls As System.Windows.Forms.Panel
    Friend WithEvents cmdDeleteList As System.Windows.Forms.Button
    Friend WithEvents cmdCloneList As System.Windows.Forms.Button
    Friend WithEvents pnlStartingPopulation As System.Windows.Forms.Panel
    Friend WithEvents mnuFolderMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuListMenu As System.Windows.Forms.ContextMenu

#Region " Folder/List Buttons "

    Private Sub DeleteList()
        Dim oList As CSymbolList
        Dim sListID As String
        Dim oFolder As CSymbolListFolder
        Dim lIndex As Integer

        ' With nothing selected the method returns before IsProcessing is touched.
        oList = SelectedList
        If oList Is Nothing Then Exit Sub

        ' Handlers return early while this is set. The outer Finally clears it whether the delete
        ' succeeds, fails or throws.
        IsProcessing = True

        Try
            ' The ID is captured now because ListDeleted is raised after the manager has removed
            ' the list.
            sListID = oList.ListID

            ' The flag is combined with Or, so once any user list has changed it stays True until
            ' it is cleared elsewhere, as the auto-backup restore does.
            mbUserListsChanged = mbUserListsChanged Or oList.IsUserList

            RaiseEvent BeforeDeleteList()

            ' The tree, events and database field are touched only when the manager reports
            ' success. On failure, BeforeDeleteList has still been raised.
            If goSymbolListManager.DeleteList(oList, False) = True Then
                Me.Cursor = Cursors.WaitCursor
                goMouse.Busy()
                Try
                    ' The analyzed list is recomputed before subscribers hear of the deletion.
                    goSymbolListManager.UpdateAllAnalyzedList()
                    RaiseEvent ListDeleted(sListID)
                    Me.ctlNSTreeview.RemoveSelectedNode()

                    ' If removing the node left nothing selected, a replacement is chosen: the
                    ' first list of the deleted list's folder, or else the first list of the first
                    ' folder that has any. Example: if the deleted list was the last one in folder
                    ' B and the folders are A (0 lists) and C (2 lists), C's first list is
                    ' selected.
                    If SelectedList Is Nothing Then
                        oFolder = goSymbolListManager.FindFolderByID(Nothing, oList.FolderID)
                        If oFolder Is Nothing OrElse oFolder.Lists.Count = 0 Then
                            For lIndex = 0 To goSymbolListManager.Folders.Count - 1
                                oFolder = goSymbolListManager.Folders(lIndex)
                                If oFolder.Lists.Count <> 0 Then Exit For
                            Next
                        End If
                        ' The loop can end on a folder that is still empty, or not run at all when
                        ' there are no folders. This check then leaves the selection empty.
                        If oFolder IsNot Nothing AndAlso oFolder.Lists.Count <> 0 Then
                            SetSelectedList(oFolder.Lists(0).ListID, False)
                        End If
                    End If

                    Me.ctlNSTreeview.RefreshSymbolCount(False)
                    ' The list's database field is deleted only when IsDBFieldAvailable returns
                    ' False for this list.
                    If goSymbolListManager.IsDBFieldAvailable(oList) = False Then
                        goSymbolListManager.DeleteListDBField(oList)
                    End If
                Finally
                    ' Both cursors are restored even if a step above throws.
                    Me.Cursor = Cursors.Default
                    goMouse.Done()
                End Try
            End If
        Finally
            IsProcessing = False
        End Try
    End Sub

    Private Sub OnRenameList(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Try
            If IsProcessing Then Exit Sub
            RenameList()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

#Region " Native Exception Handling "

    Private Sub cmdScanNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdScanNow.Click
        Dim sStack As String = ""
        Try

            ' Only list nodes are scanned; with a folder node or no node selected, nothing
            ' happens.
            If Me.ctlNSTreeview.SelectedNode Is Nothing Then Exit Sub

            If TypeOf Me.ctlNSTreeview.SelectedNode Is CNSTreeNodeSymbolList Then
                AnalyzeList(CType(Me.ctlNSTreeview.SelectedNode, CNSTreeNodeSymbolList).SymbolList, True)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

#Region " Folder/List Menu "

    Private Sub OnConvertToStatic(ByVal sender As Object, ByVal e As EventArgs)
        Dim sStack As String = ""
        Try
            NSMsgBox("Save as ""My Symbols"" List is not implemented yet.", MsgBoxStyle.Information, "OmniScan")
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub OnConvertToGroup(ByVal sender As Object, ByVal e As EventArgs)
        Dim sStack As String = ""
        Try
            NSMsgBox("Save as Custom Group is not implemented yet.", MsgBoxStyle.Information, "OmniScan")
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub RenameList()
        Dim oList As CSymbolList
        Dim sText As String

        ' Returns while another folder or list operation holds IsProcessing.
        If IsProcessing Then Exit Sub

        oList = SelectedList
        If oList Is Nothing Then Exit Sub

        ' The change flag is set before the edit starts, whether or not the user later commits a
        ' new name.
        mbUserListsChanged = mbUserListsChanged Or oList.IsUserList

        ' A custom group's name comes from goGroupsManager, not from the list. If the group no
        ' longer exists, no edit is started.
        If oList.IsCustomGroup = True Then
            If goGroupsManager.GroupExists(oList.ListID) = False Then Exit Sub
            sText = goGroupsManager.Groups(oList.ListID).Name
        Else
            sText = oList.ListName
        End If

        ' Non-editable lists never enter edit mode. The node text is reset to the bare name first,
        ' because AfterLabelEdit leaves list nodes padded with 5000 spaces.
        If oList.IsEditable = True Then
            CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList).Text = sText
            ' LabelEdit is enabled only for this edit; AfterLabelEdit turns it off again.
            moTreeView.LabelEdit = True
            moTreeView.SelectedNode.BeginEdit()
        End If

    End Sub

    Private Sub OnAddNewFolder(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Try
            If IsProcessing Then Exit Sub
            AddNewFolder()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub AddNewFolder()
        Dim oFolderNode As System.Windows.Forms.TreeNode
        Dim oFolder As CSymbolListFolder

        ' IsProcessing stays True while the folder is created and selected, so handlers fired by
        ' the selection change return early.
        IsProcessing = True
        Try

        ' When AddFolder returns Nothing, the tree is left as it was.
        oFolder = goSymbolListManager.AddFolder(Nothing)
        If oFolder IsNot Nothing Then
            ' The new folder node is added at the top level of the tree.
            oFolderNode = AddTreeNode_Folder(moTreeView.Nodes, oFolder, 0, 1)
            RaiseEvent FolderAdded(oFolder.FolderID)
            moTreeView.SelectedNode = oFolderNode
            Me.ctlNSTreeview.RefreshSymbolCount(True)
            Me.ctlNSTreeview.EnsureSelectedNodeVisible(1)
            ' IsProcessing must be cleared before OnRenameFolder, because both it and RenameFolder
            ' return at once while IsProcessing is True. The Finally clears it again on every
            ' path.
            IsProcessing = False
            OnRenameFolder(Nothing, Nothing)
        End If

        Finally
        IsProcessing = False
        End Try
    End Sub

    Private Sub OnDeleteFolder(ByVal sender As Object, ByVal e As EventArgs)
        Dim sStack As String = ""
        Try
            If IsProcessing Then Exit Sub
            DeleteFolder()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub DeleteFolder()
        Dim sFolderID As String

        ' Refuses to run inside another operation; otherwise holds IsProcessing until the Finally.
        If IsProcessing Then Exit Sub
        IsProcessing = True
        Try

        ' Nothing happens unless a folder node is selected.
        If SelectedFolder IsNot Nothing Then
            ' The ID is captured before the manager deletes the folder, for the FolderDeleted
            ' event.
            sFolderID = SelectedFolder.FolderID
            If goSymbolListManager.DeleteFolder(SelectedFolder) = True Then
                Me.ctlNSTreeview.RemoveSelectedNode()
                FormatNodeProperties()
                RaiseEvent FolderDeleted(sFolderID)
                Me.ctlNSTreeview.RefreshSymbolCount(False)
            End If
        End If

        Finally
        IsProcessing = False
        End Try
    End Sub

    Private Sub OnRenameFolder(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Try
            If IsProcessing Then Exit Sub
            RenameFolder()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub RenameFolder()
        If IsProcessing Then Exit Sub
        ' Starts an in-place edit on the selected folder node unless one is already open.
        ' BeforeLabelEdit then cancels it if the folder is not editable.
        If SelectedFolder IsNot Nothing And moTreeView.SelectedNode.IsEditing = False Then
            moTreeView.LabelEdit = True
            moTreeView.SelectedNode.BeginEdit()
        End If
    End Sub

    Private Sub OnImportList(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Dim oFolder As CSymbolListFolder
        Dim oFolderNode As CNSTreeNodeFolder
        Dim oList As CSymbolList
        Dim oListNode As CNSTreeNodeSymbolList
        Dim sError As String = Nothing

        Try
            ' The imported list goes into the first editable folder node. If none is found,
            ' nothing is imported.
            oFolderNode = FindFirstEditableFolderNode(True)

            If oFolderNode IsNot Nothing Then
                oFolder = oFolderNode.Folder

                RaiseEvent BeforeAddList()

                ' A result of Nothing means no list was added, and the tree is left unchanged.
                oList = goSymbolListManager.ImportList(oFolder)
                If oList IsNot Nothing Then
                    mbUserListsChanged = mbUserListsChanged Or oList.IsUserList
                    oListNode = AddTreeNode_List(oFolderNode.Nodes, oList, 1, enuCheckBoxState.enuUnchecked)
                    RaiseEvent ListAdded(oList.ListID)
                    ' Setting SelectedNode raises AfterSelect for the new node, which fills the
                    ' panels before the analysis below.
                    moTreeView.SelectedNode = oListNode
                    SetChildTreeNodeProperties(moTreeView.SelectedNode)
                    ' A failed analysis does not stop the import. The error text in sError is
                    ' shown, and the display refresh, rename and ListRecalculated still follow.
                    If goSymbolListManager.AnalyzeList(SelectedList, True, True, sError) = False Then
                        DisplayCompileErrors(sError)
                    End If
                    RefreshCriteriaRuleDisplay()
                    Me.ctlNSTreeview.RefreshSymbolCount(True)
                    ' Starts the name edit at once so the user can rename the imported list.
                    OnRenameList(Nothing, Nothing)
                    RaiseEvent ListRecalculated(SelectedList.ListID)
                End If

            End If

            IsProcessing = False
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub OnExportList(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Try
            If IsProcessing = True Then Exit Sub
            If SelectedList Is Nothing Then Exit Sub
            goSymbolListManager.ExportList(SelectedList)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub OnRestoreListsFromManualBackup(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Dim bBackedupOnce As Boolean

        Try
            bBackedupOnce = True

            ' The manual restore passes True as the first argument, where the auto-backup restore
            ' passes False. Reload, the event and the message happen only when the restore reports
            ' success.
            If goSymbolListManager.RestoreFromBackup(True, False, False, True, True, bBackedupOnce) = True Then
                ' The control is rebuilt from the restored data before subscribers are told
                ' through RestoreLists.
                Reload()
                RaiseEvent RestoreLists()
                NSMsgBox("The OmniScan Restore process completed successfully.", MsgBoxStyle.Information, "OmniScan Restore")
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub OnRestoreListsFromAutoBackup(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Dim bBackedupOnce As Boolean

        Try
            bBackedupOnce = True
            If goSymbolListManager.RestoreFromBackup(False, False, False, True, True, bBackedupOnce) = True Then
                Reload()
                ' Unlike the manual restore path, restoring from the automatic backup clears the
                ' user-list change flag.
                mbUserListsChanged = False
                RaiseEvent RestoreLists()
                NSMsgBox("The OmniScan Restore process completed successfully.", MsgBoxStyle.Information, "OmniScan Restore")
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub OnBackupLists(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sStack As String = ""
        Try
            ' The success message appears only when BackupOmniScan returns True.
            If goSymbolListManager.BackupOmniScan(True) = True Then
                NSMsgBox("The OmniScan Backup process completed successfully.", MsgBoxStyle.Information, "OmniScan Restore")
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

#Region " TreeView "

    Private Sub moTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles moTreeView.AfterSelect
        Dim sStack As String = ""
        Try

            ' Turn on the wait cursor.
            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            ' Clear all lists.
            lvStartLists.Items.Clear()
            lvCriteriaRules.Items.Clear()

            ' Enable/disable buttons based on selected folder or list.
            If SelectedFolder IsNot Nothing Then

                ' A folder has no criteria, start lists or scan, so list-level editing is switched
                ' off. The sort controls still go through EnableSortCriteria.
                pnlCriteriaRules.Enabled = False
                pnlStartingPopulation.Enabled = False
                EnableSortCriteria()
                ctlLibrary.Enabled = False
                cmdDeleteList.Enabled = False
                cmdCloneList.Enabled = False
                cmdScanNow.Enabled = False

            ElseIf SelectedList IsNot Nothing Then

                Dim bIsEditable As Boolean

                With SelectedList

                    ' Delete and clone follow the list's own permissions, while scanning is
                    ' enabled for any selected list.
                    cmdDeleteList.Enabled = .IsDeletable
                    cmdCloneList.Enabled = .IsClonable
                    cmdScanNow.Enabled = True

                    If .IsViewable Then

                        bIsEditable = .IsEditable
                        pnlCriteriaRules.Enabled = True
                        pnlStartingPopulation.Enabled = True
                        EnableSortCriteria()

                        ' Populate the Criteria Rule section.
                        PopulateCriteriaRules()

                        'Populate the Start Lists section.
                        PopulateStartLists()

                        ' Start-list editing follows IsEditable. The criteria section is enabled
                        ' only once the list has at least one start list.
                        cmdAddStartList.Enabled = bIsEditable
                        cmdDeleteStartList.Enabled = bIsEditable

                        ' Enable/disable the buttons appropriately.
                        EnableCriteriaRuleButtons()

                        If SelectedList.StartLists.Count = 0 Then
                            DisableCriteriaSection()
                        Else
                            EnableCriteriaSection()
                        End If

                    Else

                        ' A list that is not viewable gets empty, disabled panels, but its sort
                        ' values are still shown below.
                        lvStartLists.Items.Clear()
                        lvCriteriaRules.Items.Clear()
                        pnlCriteriaRules.Enabled = False
                        pnlStartingPopulation.Enabled = False
                        EnableSortCriteria()
                        ctlLibrary.Enabled = False

                    End If

                    ' Marks the writes to the sort controls as made by code. The Finally
                    ' guarantees the flag is reset.
                    mbProgrammatic = True
                    Try

                        ' A technical rule shows its rule text, any other criterion shows its
                        ' field's display name, and a list without sort criteria gets an empty
                        ' box.
                        If .SortCriteria IsNot Nothing Then
                            If .SortCriteria.IsTechnicalRule Then
                                txtSortCriteria.Text = .SortCriteria.RuleDisplayText
                            Else
                                txtSortCriteria.Text = .SortCriteria.FieldDisplayName
                            End If
                        Else
                            txtSortCriteria.ResetText()
                        End If
                        txtSortCriteria.Refresh()
                        ' Index 0 is chosen for an empty order or any value starting with "ASC" in
                        ' any case, and 1 otherwise. Example: "" gives 0, "asc" gives 0, "DESC"
                        ' gives 1.
                        cmbSortOrder.SelectedIndex = TIIf(.SortOrder = "" OrElse .SortOrder.ToUpper.StartsWith("ASC"), 0, 1)
                        ' The count is shown as at least 1. Example: 0 shows as 1, and 25 stays
                        ' 25.
                        numTopMembers.Value = Math.Max(.TopSymbolsCount, 1)

                    Finally
                        mbProgrammatic = False
                    End Try

                End With

                ' DoEvents handles pending messages, which can change the selection. Comparing
                ' against the saved ID skips saving and raising ListSelected for a list that is no
                ' longer selected.
                Dim sListID As String = SelectedList.ListID
                Application.DoEvents()
                If SelectedList IsNot Nothing AndAlso SelectedList.ListID = sListID Then
                    SaveScanSortValues(SelectedList)
                    ' Set only for the duration of the ListSelected event.
                    mbSuspendSetSelectedList = True
                    RaiseEvent ListSelected(SelectedList.ListID)
                    mbSuspendSetSelectedList = False
                End If

            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub moTreeView_BeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles moTreeView.BeforeLabelEdit
        Dim sStack As String = ""
        Try
            ' The edit is cancelled for a non-editable folder or list. For any other node it is
            ' left as is.
            If SelectedFolder IsNot Nothing Then
                e.CancelEdit = Not SelectedFolder.IsEditable
            ElseIf SelectedList IsNot Nothing Then
                e.CancelEdit = Not SelectedList.IsEditable
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub moTreeView_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles moTreeView.AfterLabelEdit
        Dim sStack As String = ""
        Try
            Dim sNewName As String
            Dim oFolder As CSymbolListFolder
            Dim oList As CSymbolList

            ' A Label of Nothing means the user cancelled the edit.
            If e.Label IsNot Nothing Then

                sNewName = e.Label

                If SelectedFolder IsNot Nothing Then

                    'Validate the node label is different and unique.
                    oFolder = CType(e.Node, CNSTreeNodeFolder).Folder
                    ' An unchanged name is ignored. If the manager rejects the new name, the edit
                    ' is cancelled and reopened, and the early exit leaves LabelEdit on so the
                    ' user can try again.
                    If sNewName <> oFolder.FolderName Then
                        If goSymbolListManager.RenameFolder(oFolder, sNewName) = False Then
                            e.CancelEdit = True
                            e.Node.BeginEdit()
                            Exit Sub
                        End If
                        RaiseEvent FolderRenamed(oFolder.FolderID)
                    End If

                ElseIf TypeOf e.Node Is CNSTreeNodeSymbolList Then

                    'Validate the node label is different and unique.
                    oList = CType(e.Node, CNSTreeNodeSymbolList).SymbolList
                    ' After a successful rename, the name is read back from the list so the node
                    ' shows the name the manager stored.
                    If e.Label <> oList.ListName Then
                        If goSymbolListManager.RenameList(oList, sNewName) = False Then
                            e.CancelEdit = True
                            e.Node.BeginEdit()
                            Exit Sub
                        End If
                        sNewName = oList.ListName
                        RaiseEvent ListRenamed(oList.ListID)
                    End If

                    ' List nodes are given their name plus 5000 spaces, and the edit is cancelled
                    ' so the tree keeps this text rather than the typed label. Folder nodes are
                    ' not padded.
                    e.Node.Text = sNewName & New String(" "c, 5000)
                    e.CancelEdit = True
                    moTreeView.Refresh()

                End If

            Else
                If SelectedList IsNot Nothing Then
                    ' A cancelled edit on a list node is padded the same way as a committed one.
                    e.Node.Text = (e.Node.Text) & New String(" "c, 5000)
                    e.CancelEdit = True
                End If
            End If

            ' Editing is turned off after each finished edit, so only RenameList and RenameFolder
            ' reopen it.
            moTreeView.LabelEdit = False

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

    Private Sub moTreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles moTreeView.MouseDown
        Dim sStack As String = ""
        Try
            ' A right-click selects the node under the pointer first, so menu commands act on it
            ' through SelectedList or SelectedFolder. Folder nodes get the folder menu and all
            ' other nodes get the list menu. A right-click on empty space changes nothing.
            If e.Button = Windows.Forms.MouseButtons.Right Then

                Dim oNode As TreeNode
                oNode = moTreeView.GetNodeAt(e.X, e.Y)
                If oNode IsNot Nothing Then
                    moTreeView.SelectedNode = oNode
                    If TypeOf (oNode) Is CNSTreeNodeFolder Then
                        moTreeView.ContextMenu = mnuFolderMenu
                    Else
                        moTreeView.ContextMenu = mnuListMenu
                    End If
                    mbSuspendTreeViewMouseMove = True
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try

    End Sub

    Private Sub moTreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles moTreeView.KeyDown
        Dim sStack As String = ""
        Try

            ' F2 starts a rename. A selected list is checked before a selected folder.
            If e.KeyCode = System.Windows.Forms.Keys.F2 Then
                If SelectedList IsNot Nothing Then
                    OnRenameList(Nothing, Nothing)
                ElseIf SelectedFolder IsNot Nothing Then
                    OnRenameFolder(Nothing, Nothing)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

#Region " Prevent SplitContainer/TreeView Clipping "

    Private Sub pnlTreeViewControls_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTreeViewControls.Resize
        Dim sStack As String = ""
        Try
            ' The width is kept at no less than 360. Setting it inside Resize raises Resize again,
            ' but the second pass makes no further change.
            pnlTreeViewControls.Width = Math.Max(pnlTreeViewControls.Width, 360)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
        End Try
    End Sub

#End Region

End Class
