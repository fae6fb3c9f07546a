Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize

Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

#Region "OmniScansListEditor Control"

    Private WithEvents moTreeView As TreeView


    'This event is raised from here when the Add List menu command is clicked
    Public Event BeforeAddList As BeforeAddListEventHandler

    'This event is raised when the AddList method is called
    Public Event ListAdded As ListAddedEventHandler

    'This event is raised from here when the Delete List menu command is clicked
    Public Event BeforeDeleteList As BeforeDeleteListEventHandler

    'This event is raised when the DeleteList method is called
    Public Event ListDeleted As ListDeletedEventHandler

    'This event is raised from Recalculate() and SetCheckStateOnCurrentList()
    Public Event ListCheckStateChanged As ListCheckStateChangedEventHandler

    ' --- New Events

    Public Event ListRecalculated As ListRecalculatedEventHandler
    Public Event EditList As EditListEventHandler
    ''' <summary>
    ''' Set only through Or with IsUserList, so it records whether any user list was touched, not
    ''' which one.
    ''' </summary>
    Private mbUserListsChanged As Boolean

    ''' <summary>
    ''' add a startlist
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnAddStartList()
        Dim sNativeError As String = String.Empty
        Try
            Dim frm As New frmSelectSymbolList
            Dim iIdx As Integer
            Dim oItem As ListViewItem
            Dim oList As CSymbolList
            Dim snErrors As String

            Cursor.Current = Cursors.WaitCursor

            frm.Initialize(goSymbolListManager.Folders, SelectedList)

            If frm.ShowDialog() = DialogResult.OK Then

                'Deselect any other selected ListView items.
                For iIdx = 0 To lvStartLists.Items.Count - 1
                    ' Clearing the old selection leaves only the newly added lists selected.
                    lvStartLists.Items(iIdx).Selected = False
                Next iIdx

                'Append to the StartListCollection.
                For iIdx = 0 To frm.SelectedLists.GetUpperBound(0)
                    oList = frm.SelectedLists(iIdx)

                    'Add object from Selected Start List to this (current) OmniScansList object.
                    SelectedList.AddStartList(oList)

                    'Add ListViewItems and point to OmniScanListObjects to both.
                    'This will mainly be used when saving the xml.
                    oItem = lvStartLists.Items.Add(oList.ListName)
                    oItem.SubItems.Add(oList.CountText)
                    ' The Tag holds the CSymbolList itself so that OnDeleteStartList can pass the
                    ' same object back to DeleteStartList.
                    oItem.Tag = oList

                    'Select the these ListViewItems.
                    oItem.Selected = True
                Next iIdx

                'Recalculate this OmniScansList and refresh the control.
                If goSymbolListManager.AnalyzeList(SelectedList, True, True, snErrors) = False Then
                    'There were errors.  Show 'em!
                    Call DisplayCompileErrors(snErrors)
                Else
                    goSymbolListManager.UpdateOmniScript(SelectedList, False)
                End If

                'Update UI since our symbol set has changed.
                Call ctlNSTreeview.RefreshSymbolCount(False)
                RefreshCriteriaRuleDisplay()
                ' Or keeps the flag sticky: once any change touches a user list it stays True, and
                ' no code in this file resets it.
                mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList
                RaiseEvent ListRecalculated(SelectedList.ListID)

                If lvStartLists.Items.Count > 0 Then
                    ' Items.Add appends, so the last item is the last list added in this pass.
                    lvStartLists.Items(lvStartLists.Items.Count - 1).Selected = True

                    ' Handles multiple list issue on 11/30/2016
                    If lvStartLists.Items.Count > 0 Then

                        ' Enable CBriteriaControls
                        EnableCriteriaSection()
                    End If

                End If


            End If

            lvStartLists.Focus()
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
            frm.Dispose()

            Cursor.Current = Cursors.Default

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
            ' describes the faulting exception and FilterNativeException can fill sNativeError.
            ' Exceptions for which the filter returns False are not caught here and propagate to
            ' the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' delete start lists
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnDeleteStartList()
        Dim sNativeError As String = String.Empty
        Try
            Dim bDeleted As Boolean
            Dim bDeletedOne As Boolean
            Dim iIdx As Integer
            Dim snErrors As String

            Cursor.Current = Cursors.WaitCursor

            lvStartLists.BeginUpdate()
            If SelectedList IsNot Nothing Then
                If lvStartLists.SelectedIndices.Count > 0 Then
                    'Loop thru listview, top-down to preserve indices while deleting.
                    For iIdx = lvStartLists.Items.Count - 1 To 0 Step -1
                        ' The loop runs from the last index down to 0, so removing item iIdx only
                        ' shifts items that have already been visited. A forward loop would skip
                        ' the item after each removal.
                        If lvStartLists.Items(iIdx).Selected = True Then
                            ' Reset for each item, so an earlier success cannot cause a failed
                            ' item to be removed.
                            bDeleted = False
                            ' A Tag is either a CSymbolList, as set by OnAddStartList and
                            ' PopulateStartLists, or a String. Any other Tag leaves bDeleted False
                            ' and shows the error message without removing the item.
                            If TypeOf lvStartLists.Items(iIdx).Tag Is CSymbolList Then
                                'Remove from user-level object.
                                bDeleted = goSymbolListManager.DeleteStartList(SelectedList, CType(lvStartLists.Items(iIdx).Tag, CSymbolList))
                            ElseIf TypeOf lvStartLists.Items(iIdx).Tag Is String Then
                                'Symbol level object.
                                bDeleted = goSymbolListManager.DeleteStartList(SelectedList, Convert.ToString(lvStartLists.Items(iIdx).Tag))
                            End If

                            If bDeleted = True Then
                                'Remove from the control.
                                lvStartLists.Items(iIdx).Remove()
                                bDeletedOne = True
                            Else
                                Call NSMsgBox(TL(String.Format("Error trying to delete the list '{0}'.{1}{1}Operation will continue...", lvStartLists.Items(iIdx).Text, vbCrLf)), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, TL("Deletion Error"))
                            End If
                        End If
                    Next iIdx

                    ' The criteria section is disabled once no start list remains, the reverse of
                    ' EnableCriteriaSection in OnAddStartList.
                    If lvStartLists.Items.Count = 0 Then
                        DisableCriteriaSection()
                    End If

                End If
            End If
            lvStartLists.EndUpdate()

            ' Recalculation and events happen only if at least one item was removed; if every
            ' delete failed, the analysis is left as it was.
            If bDeletedOne = True Then
                'Recalc the symbol set and recalc the UI.

                If goSymbolListManager.AnalyzeList(SelectedList, True, True, snErrors) = False Then
                    'There were errors.  Show 'em!
                    Call DisplayCompileErrors(snErrors)
                End If

                Call ctlNSTreeview.RefreshSymbolCount(False)
                RefreshCriteriaRuleDisplay()
                mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList
                RaiseEvent ListRecalculated(SelectedList.ListID)
            End If

            Cursor.Current = Cursors.Default

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, False)
        End Try
    End Sub


    Private Sub PopulateStartLists()
        Dim oItem As ListViewItem
        Dim oList As CSymbolList

        ' The view is rebuilt from SelectedList.StartLists each time. With no selected list it is
        ' left empty.
        lvStartLists.Items.Clear()
        If SelectedList IsNot Nothing Then
            For Each oList In SelectedList.StartLists
                oItem = lvStartLists.Items.Add(oList.ListName)
                oItem.SubItems.Add(oList.CountText)
                'Add object from Selected Start List to the current OmniScansList object.
                ' UI tag object points back to the start list object.
                oItem.Tag = oList
            Next oList
        End If

        ' release references
        oList = Nothing
        oItem = Nothing
    End Sub


    Private Sub cmdDeleteStartList_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdDeleteStartList.Click
        Dim sNativeError As String = String.Empty
        Try

            OnDeleteStartList()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub mnuDeleteStartList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeleteStartList.Click
        Dim sNativeError As String = String.Empty
        Try

            OnDeleteStartList()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub lvStartLists_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles lvStartLists.Resize
        Dim sNativeError As String = String.Empty
        Try

            ' Column 0 takes all width beyond the 50 pixels reserved for the count column; for
            ' example, a width of 300 gives 250 and 50.
            lvStartLists.Columns(0).Width = lvStartLists.Width - 50
            lvStartLists.Columns(1).Width = 50

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub


#End Region

    Private Sub OnAddList(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try

            ' Determine if any of the symbol types are selected and add the list based on the selected symbol type

            If Me.IsSelectedNodeStatic(True) = True Then
                OnAddStaticList(sender, e)
            Else
                OnAddScanList(sender, e)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try

    End Sub

    Private Sub OnAddScanList(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try
            Dim oFolderTreeNode As CNSTreeNodeFolder

            oFolderTreeNode = FindFirstEditableFolderNode(True)
            If oFolderTreeNode Is Nothing Then
                'This should not happen when the Add List command is enabled.
                Call NSMsgBox("Unable to find or create folder to add List to.", MsgBoxStyle.Information, "OmniScan")
            End If
            If IsProcessing Then
                Exit Sub
            Else
                ' A Nothing folder is passed on as is. OnAddNewList does nothing for it apart from
                ' resetting IsProcessing.
                Call OnAddNewList(oFolderTreeNode, enuListType.enuCustomList)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try

    End Sub

    Private Sub OnAddStaticList(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try
            Dim oFolderTreeNode As CNSTreeNodeFolder

            oFolderTreeNode = FindStaticFolderNode()
            If oFolderTreeNode Is Nothing Then
                'This should not happen when the Add List command is enabled.
                Call NSMsgBox("Unable to find or create ""My Symbols"" folder to add List to.", MsgBoxStyle.Information, "OmniScan")
            End If
            If IsProcessing Then
                Exit Sub
            Else
                Call OnAddNewList(oFolderTreeNode, enuListType.enuStaticSymbolList)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub OnAddGroupList(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try
            Dim oFolderTreeNode As CNSTreeNodeFolder

            oFolderTreeNode = FindGroupsFolderNode()
            If oFolderTreeNode Is Nothing Then
                'This should not happen when the Add List command is enabled.
                Call NSMsgBox("Unable to find or create ""My Symbols"" folder to add List to.", MsgBoxStyle.Information, "OmniScan")
            End If
            If IsProcessing Then
                Exit Sub
            Else
                Call OnAddNewList(oFolderTreeNode, enuListType.enuCustomGroup)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub OnAddNewList(ByVal oFolderTreeNode As CNSTreeNodeFolder, ByVal nListType As enuListType)
        Dim sNativeError As String = String.Empty
        Try

            Dim nCheckState As enuCheckBoxState
            Dim oNewList As CSymbolList
            Dim oListNode As CNSTreeNodeSymbolList
            Dim oListFolder As CSymbolListFolder
            Dim sName As String
            Dim oNewGroup As CCustomGroup = Nothing

            ' Set Processing to True
            IsProcessing = True

            If oFolderTreeNode IsNot Nothing Then

                oListFolder = oFolderTreeNode.Folder

                ' Get default name from ensuing dialog

                RaiseEvent BeforeAddList()

                ' Get the new name from the dialog
                If nListType = enuListType.enuCustomGroup Or nListType = enuListType.enuStaticSymbolList Then
                    If nListType = enuListType.enuCustomGroup Then
                        ' The group is created before the list because its Symbol becomes the list
                        ' name. If creation fails, nothing is added.
                        oNewGroup = goGroupsManager.CreateGroup()
                        If oNewGroup Is Nothing Then
                            IsProcessing = False
                            Exit Sub
                        End If
                        sName = oNewGroup.Symbol
                    Else
                        ' New symbol technical list
                        sName = ""
                    End If
                Else
                    ' Scripted list
                    sName = ""
                End If

                ' Static and scripted lists are created with an empty name and renamed by the user
                ' afterwards.
                oNewList = goSymbolListManager.AddSymbolList(oListFolder, nListType, sName)
                If oNewList IsNot Nothing Then
                    ' Set user list flag
                    mbUserListsChanged = mbUserListsChanged Or oNewList.IsUserList

                    ' Set the name after we've created the new list object
                    If nListType = enuListType.enuCustomGroup Then
                        ' oNewGroup is assigned only for custom groups, so this is the only type
                        ' for which it can be read.
                        oNewList.ListName = oNewGroup.DisplayName
                    End If

                    'determine the list checkbox state
                    Select Case True
                        ' Select Case True takes the first case that holds, so an always-analyzed
                        ' list is locked even when IsAnalyzed is also True.
                        Case oNewList.IsAlwaysAnalyzed
                            'for now, don't disable lists that are always-analyzed.
                            '   the intent of this state in the database is that the
                            '   client never disable these lists EVER. some day, we
                            '   may want to disable these always-analyzed lists for a
                            '   specific client, but we don't see that as happening
                            '   at this writing...
                            nCheckState = enuCheckBoxState.enuLocked
                        Case oNewList.IsAnalyzed = True
                            nCheckState = enuCheckBoxState.enuChecked
                        Case Else
                            nCheckState = enuCheckBoxState.enuUnchecked
                    End Select

                    'add the list to the tree under the node passed in above.
                    oListNode = AddTreeNode_List(oFolderTreeNode.Nodes, oNewList, enuIconIndex.enuLIST, nCheckState)

                    'Raise an event if we're raising events.
                    RaiseEvent ListAdded(oNewList.ListID)

                    'Select it in the treeview
                    Me.moTreeView.SelectedNode = oListNode

                    'Expand _all_ descendant nodes.
                    SetChildTreeNodeProperties(moTreeView.SelectedNode)

                    'Update the symbol count.
                    Call Me.ctlNSTreeview.RefreshSymbolCount(True)
                    ' IsProcessing must be cleared before OnRenameList, because both OnRenameList
                    ' and RenameList exit at once while it is True and the new name would never go
                    ' into edit mode.
                    IsProcessing = False

                    ' Start user edit process if not a Group list
                    If nListType <> enuListType.enuCustomGroup Then
                        'Initiate the edit of the new list name.
                        OnRenameList(Nothing, Nothing)
                    End If

                    ' EditList is raised for every list type, including groups, which are not
                    ' renamed.
                    RaiseEvent EditList(oNewList.ListID)

                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, False)
        Finally
            IsProcessing = False
        End Try

    End Sub

    Private Sub OnCloneList(ByVal bAsTechnical As Boolean)
        Dim sNativeError As String = String.Empty
        Try


            If IsProcessing Then
                Exit Sub
            Else
                Call CloneList(bAsTechnical)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, False)
        End Try
    End Sub

    'Purpose: Create a temp node (in memory only), put into edit mode, etc.
    Public Sub CloneList(ByVal bAsTechnical As Boolean)
        Dim sNativeError As String = String.Empty
        Try

            Dim bReplacedStaticList As Boolean
            Dim oFolderTreeNode As CNSTreeNodeFolder
            Dim oListFolder As CSymbolListFolder
            Dim oGroup As CCustomGroup = Nothing

            If SelectedList Is Nothing Then
                'We don't actually clone the node with it's associated object.
                'We clone the associated object with a new list guid.
                Call NSMsgBox(TL("An existing list must be chosen to use the Duplicate feature."), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, TL("Duplicate OmniScan List"))
                Exit Sub
            End If

            IsProcessing = True

            ' When bAsTechnical is False, the duplicate always goes to the static folder, whatever
            ' the source list's type.
            If bAsTechnical = False Then
                oFolderTreeNode = FindStaticFolderNode()
                'Force users to accept cloned "My Symbols" List.
            Else
                Select Case SelectedList.ListType
                    Case enuListType.enuCustomGroup
                        oFolderTreeNode = FindGroupsFolderNode()
                    Case enuListType.enuStaticSymbolList
                        oFolderTreeNode = FindStaticFolderNode()
                    Case Else
                        oFolderTreeNode = FindFirstEditableFolderNode(True)
                End Select
            End If

            If oFolderTreeNode IsNot Nothing Then

                oListFolder = oFolderTreeNode.Folder

                Dim oTempList As CSymbolList

                RaiseEvent BeforeAddList()

                If SelectedList.IsCustomGroup Then
                    'Clone the real output file.
                    If goGroupsManager.GroupExists(SelectedList.ListID) = False Then
                        'This should not occur UNLESS the user deleted the output file
                        '   from the Windows OS directly.
                        Call NSMsgBox(TL("The selected Custom Group output file cannot be found.  Duplication failed."), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, TL("Duplicate Custom Group"))
                        IsProcessing = False
                        Exit Sub
                    End If

                    ' GroupExists is checked first so that a missing output file gives a message
                    ' instead of a failed duplicate.
                    oGroup = goGroupsManager.DuplicateGroup(SelectedList.ListID)

                    If oGroup Is Nothing Then
                        IsProcessing = False
                        Exit Sub
                    End If

                Else
                    'Clone the real object.
                    'Always default duplication to an editable window.
                    If SelectedList.IsStatic = True Or bAsTechnical = False Then
                        ' This call is the only place bReplacedStaticList can change. When it
                        ' comes back True, no tree node is added, the existing list is selected by
                        ' name, and no rename is started.
                        If goSymbolListManager.DuplicateMySymbolsList(SelectedList, bReplacedStaticList, Nothing) = False Then
                            IsProcessing = False
                            Exit Sub
                        End If
                    End If
                End If

                'Clone the object.
                If SelectedList.IsCustomGroup Then
                    ' oGroup is set here because the group branch above exits whenever
                    ' DuplicateGroup returns Nothing.
                    oTempList = goSymbolListManager.AddSymbolList(oListFolder, enuListType.enuCustomGroup, oGroup.Symbol)
                    If oTempList IsNot Nothing Then oTempList.ListName = oGroup.DisplayName ' Use NSTGroupsCClass to Generate the group name

                ElseIf SelectedList.IsStatic = True OrElse bAsTechnical = False Then
                    'Is the cloned list.
                    oTempList = goSymbolListManager.AddMySymbolsList("My " & SelectedList.ListName)
                    ' The list is marked analyzed to match the checked state its node gets when it
                    ' is created below.
                    oTempList.IsAnalyzed = True
                Else
                    'Is the cloned list.
                    oTempList = goSymbolListManager.CloneList(SelectedList, enuListType.enuCustomList, oListFolder)
                End If

                If oTempList IsNot Nothing Then
                    'Set user list flag--We're capturing it _here_ because
                    '   there's more than this general logical path.
                    mbUserListsChanged = mbUserListsChanged Or oTempList.IsUserList

                    If bReplacedStaticList = False Then

                        Dim oListNode As CNSTreeNodeSymbolList

                        'Create the node.
                        oListNode = AddTreeNode_List(oFolderTreeNode.Nodes, oTempList, enuIconIndex.enuLIST, enuCheckBoxState.enuChecked)

                        'Raise an event if we're raising events.
                        RaiseEvent ListAdded(oTempList.ListID)  ' Presentation data needed for node text
                        ' Raised with True to match the enuChecked state just given to the node.
                        RaiseEvent ListCheckStateChanged(oTempList.ListID, True)

                        'Select it in the treeview
                        Me.moTreeView.SelectedNode = oListNode

                        'Expand _all_ descendant nodes.
                        SetChildTreeNodeProperties(moTreeView.SelectedNode)
                    Else
                        'Select the renamed object.
                        SetSelectedListByName(oTempList.ListName)
                    End If

                    'Update the symbol count.
                    Call Me.ctlNSTreeview.RefreshSymbolCount(True)
                    ' Cleared here, before OnRenameList, for the same reason as in OnAddNewList:
                    ' the rename path does nothing while IsProcessing is True.
                    IsProcessing = False

                    ' Only a new, non-replaced scripted duplicate is put into rename mode; group
                    ' and static copies keep their generated names.
                    If bReplacedStaticList = False AndAlso Not (oTempList.ListType = enuListType.enuCustomGroup Or oTempList.ListType = enuListType.enuStaticSymbolList) Then
                        'Initiate the edit of the new list name.
                        OnRenameList(Nothing, Nothing)
                    End If
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, False)
        Finally
            IsProcessing = False
        End Try

    End Sub


    Private Sub OnDeleteList(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try

            If IsProcessing Then
                Exit Sub
            Else
                Call DeleteList()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub DeleteList()

        Dim sSavedListID As String

        'Set flag to indicate processing in progress.
        IsProcessing = True

        If SelectedList IsNot Nothing Then
            ' The ID is saved first because SelectedList cannot be relied on once the list is
            ' deleted, and ListDeleted still needs it.
            sSavedListID = SelectedList.ListID
            'Set user list flag--We're capturing it _here_ because
            '   there's more than this general logical path.
            mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList
            RaiseEvent BeforeDeleteList()
            If goSymbolListManager.DeleteList(SelectedList) = True Then
                ' The tree node is removed only after the manager reports success, so the tree
                ' never loses a list that still exists.
                Call Me.ctlNSTreeview.RemoveSelectedNode()
                Call Me.ctlNSTreeview.RefreshSymbolCount(False)
                RaiseEvent ListDeleted(sSavedListID)
            End If
        End If

        'Reset flag to indicate processing has completed.
        IsProcessing = False

    End Sub

    Private Sub OnRenameList(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try

            If IsProcessing = True Then
                Exit Sub
            Else
                RenameList()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub cmdScanSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdScanSelected.Click
        Dim sNativeError As String = String.Empty
        Dim nPrevWindow As IntPtr
        Try

            Dim oScan As New COmniScans

            ' gnAppWindow points at this form's window for the length of the scan, and the Finally
            ' block resets it even if UpdateLists throws.
            gnAppWindow = Me.ParentForm.Handle
            Try
                ' The only difference from cmdScanAll_Click_1 is the last argument: True here,
                ' False there.
                oScan.UpdateLists(ZenveLor.enuSymbolType.enuSymbolTypeStock, True, False, True)
            Finally
                gnAppWindow = nPrevWindow
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub cmdScanAll_Click_1(ByVal sender As Object, ByVal e As EventArgs) Handles cmdScanAll.Click
        Dim sNativeError As String = String.Empty
        Dim nPrevWindow As IntPtr
        Try

            Dim oScan As New COmniScans

            gnAppWindow = Me.ParentForm.Handle
            Try
                oScan.UpdateLists(ZenveLor.enuSymbolType.enuSymbolTypeStock, True, False, False)
            Finally
                gnAppWindow = nPrevWindow
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try

    End Sub

    Private Sub OnConvertToStatic(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try

            Call NSMsgBox("Save as ""My Symbols"" List is not implemented yet.", MsgBoxStyle.Information, "OmniScan")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub OnConvertToGroup(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim sNativeError As String = String.Empty
        Try

            Call NSMsgBox("Save as Custom Group is not implemented yet.", MsgBoxStyle.Information, "OmniScan")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeError, True)
        End Try
    End Sub

    Private Sub RenameList()
        Dim snListName As String

        ' This check is repeated here because OnAddNewList and CloneList reach this method through
        ' OnRenameList, and it must not run while they are still processing.
        If IsProcessing = True Then
            Exit Sub
        End If

        If SelectedList IsNot Nothing Then
            'Set user list flag--We're capturing it _here_ because
            '   there's more than this general logical path.
            mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList
            If SelectedList.IsCustomGroup Then
                ' If the group's output file is gone, the method exits silently and no rename
                ' starts.
                If goGroupsManager.GroupExists(SelectedList.ListID) = False Then
                    'This should not occur UNLESS the user deleted the output file
                    '   from the Windows OS directly.
                    Exit Sub
                End If
                snListName = goGroupsManager.Groups(SelectedList.ListID).Name
            Else
                snListName = SelectedList.ListName
            End If

            ' A list that is not editable gets no edit box, and its node keeps its current text.
            If SelectedList.IsEditable = True Then
                'Put the label (list node) into edit mode, by clicking on the existing node.
                'This will invoke other methods to support this mode. 
                CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList).Text = snListName
                ' TreeNode.BeginEdit throws InvalidOperationException unless the TreeView's
                ' LabelEdit is True, so this assignment must come first.
                moTreeView.LabelEdit = True
                moTreeView.SelectedNode.BeginEdit()
            End If
        End If

    End Sub
End Class
