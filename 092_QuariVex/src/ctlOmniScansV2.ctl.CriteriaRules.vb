' Drives the criteria-rule list view and the list and folder context menus for a tree of symbol
' lists. The menu methods read flags from a list or folder and set each item's visibility and
' enabled state. The move methods change the tree only after goSymbolListManager.MoveList
' succeeds, and they share the IsProcessing guard. The rule methods keep row i of lvCriteriaRules
' matched to SelectedList.CriteriaRules(i): each one changes the model first, mirrors the change
' in the list view, then runs AnalyzeList, refreshes symbol counts and raises ListRecalculated.
' Editing goes to the technical or fundamental editor according to the rule type, each shown as a
' modal dialog while gnAppWindow points at it.
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports Editor.Enums

Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

#Region " Private Methods "

    ''' <summary>
    ''' Detaches the Click handlers of the nine folder context-menu items. RemoveHandler does
    ''' nothing for a handler that is not attached, so running this more than once does not fail.
    ''' </summary>
    Private Sub RemoveFolderMenuEventHandlers()

        With Me
            RemoveHandler .mnuFolder_NewFolder.Click, AddressOf OnAddNewFolder
            RemoveHandler .mnuFolder_DeleteFolder.Click, AddressOf OnDeleteFolder
            RemoveHandler .mnuFolder_RenameFolder.Click, AddressOf OnRenameFolder
            RemoveHandler .mnuFolder_AddScanList.Click, AddressOf OnAddScanList
            RemoveHandler .mnuFolder_AddStaticList.Click, AddressOf OnAddStaticList
            RemoveHandler .mnuFolder_AddGroupList.Click, AddressOf OnAddGroupList
            RemoveHandler .mnuFolder_BackupLists.Click, AddressOf OnBackupLists
            RemoveHandler .mnuFolder_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
            RemoveHandler .mnuFolder_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup
        End With

    End Sub

    ''' <summary>
    ''' Sets the list context menu from the list's flags and its folder's editability. When
    ''' FindFolderByID returns Nothing, no item is touched and the menu keeps whatever state it had
    ''' before. The result is True in every case.
    ''' </summary>
    Private Function SetListMenuProperties(ByVal oSymbolList As CSymbolList) As Boolean

        Dim oFolder As CSymbolListFolder
        Dim bIsOmniScan As Boolean
        Dim bIsOmniScanUserList As Boolean
        Dim bIsCustomGroup As Boolean
        Dim bIsStatic As Boolean

        bIsOmniScan = oSymbolList.IsOmniScan
        ' The user-list flag counts only for OmniScan lists. It controls the Move List item and
        ' its separator below.
        bIsOmniScanUserList = (bIsOmniScan AndAlso oSymbolList.IsUserList)
        bIsStatic = oSymbolList.IsStatic
        bIsCustomGroup = oSymbolList.IsCustomGroup

        oFolder = goSymbolListManager.FindFolderByID(Nothing, oSymbolList.FolderID)

        If oFolder IsNot Nothing Then
            mnuList_AddGroup.Visible = oSymbolList.IsCustomGroup
            ' Add Group shows for custom group lists but is enabled only for authorized group
            ' traders. For example, a custom group list opened by a user without that right shows
            ' the item greyed out.
            mnuList_AddGroup.Enabled = (mnuList_AddGroup.Visible AndAlso goSecurity.AuthorizedGroupTrader)

            mnuList_AddStaticList.Visible = oSymbolList.IsStatic
            mnuList_AddStaticList.Enabled = True

            mnuList_AddScanList.Visible = bIsOmniScan
            ' Adding a scan list depends on the folder's editability, while Export further down
            ' depends on the list's own.
            mnuList_AddScanList.Enabled = oFolder.IsEditable

            ' The save-as entries are hidden for every kind of list.
            mnuList_SaveAsSeparator.Visible = False
            mnuList_SaveSymbolsAs.Visible = False

            mnuList_MoveList.Visible = bIsOmniScanUserList
            mnuList_MoveSeparator.Visible = bIsOmniScanUserList

            mnuList_ImportSeparator.Visible = bIsOmniScan
            mnuList_Import.Visible = bIsOmniScan
            mnuList_Export.Visible = bIsOmniScan
            mnuList_Import.Enabled = oFolder.IsEditable
            mnuList_Export.Enabled = oSymbolList.IsEditable

            ' Delete, rename and duplicate-as-technical each follow a separate permission flag on
            ' the list. Duplicate-as-My-Symbols is always enabled once a folder is found.
            mnuList_DeleteList.Enabled = oSymbolList.IsDeletable
            mnuList_RenameList.Enabled = oSymbolList.IsEditable
            mnuList_DuplicateAsTechnical.Enabled = oSymbolList.IsClonable
            mnuList_DuplicateAsMySymbols.Enabled = True

        End If

        Return True

    End Function

    ''' <summary>
    ''' Sets the folder context menu from the folder's flags and returns True. New Folder and Add
    ''' Static List are always enabled. Add Group List is enabled by group-trader security alone,
    ''' whatever its visibility.
    ''' </summary>
    Private Function SetFolderMenuProperties(ByVal oFolder As CSymbolListFolder) As Boolean

        With oFolder

            mnuFolder_NewFolder.Enabled = True

            mnuFolder_DeleteFolder.Enabled = .IsEditable
            mnuFolder_RenameFolder.Enabled = .IsEditable

            mnuFolder_AddGroupList.Visible = .IsCustomGroupFolder
            mnuFolder_AddGroupList.Enabled = goSecurity.AuthorizedGroupTrader

            mnuFolder_AddScanList.Visible = .IsOmniScanFolder
            ' Add Scan List needs a folder that is both editable and a user folder.
            mnuFolder_AddScanList.Enabled = (.IsEditable AndAlso .IsUserFolder)

            mnuFolder_AddStaticList.Visible = .IsStaticFolder
            mnuFolder_AddStaticList.Enabled = True

            Return True

        End With

    End Function

    'Creates a new folder to be placed in the root
    'of the treeview and moves the current list to it.
    Private Sub MoveListToNewFolder()

        ' MoveListToNewFolder and MoveListToFolder set IsProcessing while they rearrange the tree.
        ' A call made while it is set returns at once.
        If IsProcessing = True Then Exit Sub

        Dim oNode As CNSTreeNodeSymbolList
        Dim oNewNode As TreeNode
        Dim oFolder As CSymbolListFolder

        ' The selected node is taken as the list node that will be moved.
        oNode = moTreeView.SelectedNode

        'Create a new folder at the root and with the default name
        oFolder = goSymbolListManager.AddFolder(Nothing)

        'Move the list to the folder.
        If (Not oFolder Is Nothing) Then

            ' The tree is touched only when the manager reports the move as done. If MoveList
            ' returns False, no node is added, although the folder made by AddFolder remains in
            ' the manager.
            If (goSymbolListManager.MoveList(SelectedList, oFolder.FolderID)) Then

                IsProcessing = True

                ' Painting is suspended while nodes are detached and reattached, so the tree is
                ' not redrawn at each step.
                moTreeView.BeginUpdate()

                'Add a new node to the tree view
                'and move the list to the new folder
                oNewNode = AddTreeNode_Folder(moTreeView.Nodes, oFolder, 0, 0)
                ' A WinForms TreeNode can belong to only one node collection, and adding a node
                ' that is still attached raises an error. So it is removed from its old parent
                ' first.
                oNode.Remove()
                oNewNode.Nodes.Add(oNode)
                oNewNode.Expand()

                ' Listeners hear of the new folder before the selection moves onto it.
                RaiseEvent FolderAdded(oFolder.FolderID)

                moTreeView.SelectedNode = oNewNode

                Call ctlNSTreeview.RefreshSymbolCount(True)

                Call ctlNSTreeview.EnsureSelectedNodeVisible(0)

                moTreeView.EndUpdate()
                ' The update and the guard are both finished before the rename starts. The rename
                ' is called directly with no sender or arguments, so the default folder name can
                ' be replaced at once.
                IsProcessing = False

                OnRenameFolder(Nothing, Nothing)

            Else

                Exit Sub
            End If

        End If

    End Sub

    ''' <summary>
    ''' Moves the selected list into an existing folder. The destination node is found by name among
    ''' the tree's nodes. If no node matches, or MoveList returns False, the tree is left unchanged
    ''' and the message at the end is shown.
    ''' </summary>
    Private Sub MoveListToFolder(ByVal oNewFolder As CSymbolListFolder)

        If IsProcessing = True Then Exit Sub

        Dim oNode As CNSTreeNodeSymbolList
        Dim oNewParent As TreeNode = Nothing

        oNode = moTreeView.SelectedNode

        Dim oTreeNode As TreeNode

        'Find the destination folder to move the node to.
        For Each oTreeNode In moTreeView.Nodes
            ' For Each over moTreeView.Nodes visits only root-level nodes, so only top-level
            ' folders can match. When two root folders share a name, the first one wins.
            If TypeOf (oTreeNode) Is CNSTreeNodeFolder Then
                ' The comparison ignores case, so a folder named "Scans" matches a node whose text
                ' is "SCANS".
                If (String.Compare(oTreeNode.Text, oNewFolder.FolderName, True) = 0) Then
                    oNewParent = oTreeNode
                    Exit For
                End If
            End If
        Next oTreeNode

        'Move the list to the folder.
        If (Not oNewParent Is Nothing) Then
            ' As in MoveListToNewFolder, the model moves first and the tree follows only on
            ' success.
            If (goSymbolListManager.MoveList(SelectedList, oNewFolder.FolderID)) Then

                IsProcessing = True

                'Move the list to the new folder
                oNode.Remove()
                oNewParent.Nodes.Add(oNode)
                oNewParent.Expand()

                ' Here the moved list stays selected, whereas the new-folder path selects the
                ' folder itself.
                moTreeView.SelectedNode = oNode

                Call ctlNSTreeview.RefreshSymbolCount(True)

                ' Nodes.Add appends, so this index is the moved list's position as the last child
                ' of its new parent.
                Call ctlNSTreeview.EnsureSelectedNodeVisible(oNode.Index)

                IsProcessing = False
                oTreeNode = Nothing
                oNewParent = Nothing
                oNode = Nothing

                ' Returning here skips the failure message, which is therefore reached only on a
                ' missing folder node or a failed move.
                Exit Sub
            End If

        End If

        NSMsgBox("Unable to move the list to the designated folder.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "OmniScan")

    End Sub

    ''' <summary>
    ''' Rebuilds the rule list view from SelectedList.CriteriaRules, one row per rule in collection
    ''' order. This row-to-index match is what the delete, move and update methods rely on. The
    ''' columns are the rule text or name, the symbol display, the timeframe's short description and
    ''' the symbol count text. With no list selected, the view is just cleared.
    ''' </summary>
    Private Sub PopulateCriteriaRules()

        Dim lvwItem As ListViewItem
        Dim oCriteriaRule As CCriteriaRule

        lvCriteriaRules.BeginUpdate()
        lvCriteriaRules.Items.Clear()

        If (SelectedList Is Nothing) = False Then

            For Each oCriteriaRule In SelectedList.CriteriaRules
                'The 'if' code accounts for the original way in which named
                'rules were listed.  The named rule was listed as a header
                'and the actual rule was underneath it.
                If oCriteriaRule.IsNamed Then
                    ' A named rule shows its name in place of its rule text.
                    lvwItem = lvCriteriaRules.Items.Add(oCriteriaRule.Name)
                Else
                    lvwItem = lvCriteriaRules.Items.Add(oCriteriaRule.RuleDisplayText)
                End If
                lvwItem.SubItems.Add(oCriteriaRule.SymbolDisplay)
                lvwItem.SubItems.Add(oCriteriaRule.Timeframe.ShortDescriptionTL)
                lvwItem.SubItems.Add(oCriteriaRule.SymbolCountText)
            Next

        End If
        lvCriteriaRules.EndUpdate()
        oCriteriaRule = Nothing
        lvwItem = Nothing
    End Sub

    ''' <summary>
    ''' Makes sure the selected list ends in a blank rule and selects its row. If the last rule is
    ''' already blank, only its pending type is changed and its row reselected, so repeated calls
    ''' never stack several blank rules. The new row shows Timeframe.ToString and a count of "0",
    ''' not the text PopulateCriteriaRules would produce.
    ''' </summary>
    Private Sub OnAddCriteriaRule(ByVal nCriteriaRuleTypeTemp As enuCriteriaRuleType)

        Dim sErrHash As String = String.Empty
        Dim lvwItem As ListViewItem
        Dim oCriteriaRule As CCriteriaRule

        Try
            If (SelectedList Is Nothing) = False Then

                Cursor.Current = Cursors.WaitCursor

                lvCriteriaRules.BeginUpdate()
                ' Everything is deselected so that only the blank rule's row ends up selected.
                For Each lvwItem In lvCriteriaRules.Items
                    lvwItem.Selected = False
                Next

                If (SelectedList.LastCriteriaRule Is Nothing = False) AndAlso (SelectedList.LastCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank) Then
                    SelectedList.LastCriteriaRule.CriteriaRuleTypeTemp = nCriteriaRuleTypeTemp
                    ' The last row is taken to be the last rule, which holds while rows mirror
                    ' CriteriaRules.
                    lvCriteriaRules.Items(lvCriteriaRules.Items.Count - 1).Selected = True
                    lvCriteriaRules.EndUpdate()
                    Cursor.Current = Cursors.Default
                    Exit Sub
                End If

                'Create a new blank rule.
                oCriteriaRule = goSymbolListManager.AddBlankRule(DirectCast(moTreeView.SelectedNode, CNSTreeNodeSymbolList).SymbolList)
                ' The pending type records which editor the blank rule should open.
                ' OnEditCriteriaRule reads it for enuBlank rules.
                oCriteriaRule.CriteriaRuleTypeTemp = nCriteriaRuleTypeTemp
                lvwItem = lvCriteriaRules.Items.Add(oCriteriaRule.RuleDisplayText)
                lvwItem.SubItems.Add(oCriteriaRule.SymbolDisplay)
                lvwItem.SubItems.Add(oCriteriaRule.Timeframe.ToString)
                ' A rule that has just been added has no computed count yet.
                lvwItem.SubItems.Add("0")
                lvCriteriaRules.Focus()
                lvCriteriaRules.Items(lvCriteriaRules.Items.Count - 1).Selected = True
                lvCriteriaRules.EndUpdate()
                Cursor.Current = Cursors.Default
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            ' The When filter runs before the stack unwinds, so the native exception pointers can
            ' still be read there. Only exceptions the filter accepts are logged here; any others
            ' carry on to the caller. sErrHash is passed to the filter and then appended to the
            ' logged stack text.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses an editor by rule type. A blank rule whose pending type is technical formula opens
    ''' the technical editor, and a blank rule with any other pending type opens the fundamental
    ''' editor. enuFundamentalFormula, and any type not listed, opens nothing.
    ''' </summary>
    Public Sub OnEditCriteriaRule(ByVal oCriteriaRule As CCriteriaRule)

        Dim sErrHash As String = String.Empty

        Try
            With oCriteriaRule
                Select Case .CriteriaRuleType
                    Case enuCriteriaRuleType.enuTechnicalFormula
                        OnEditTechnicalRule(oCriteriaRule)
                    Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly, enuCriteriaRuleType.enuFundamentalRangeLowerOnly, enuCriteriaRuleType.enuFundamentalRangeBoth
                        OnEditFundamentalRule(oCriteriaRule)
                    Case enuCriteriaRuleType.enuBlank
                        If .CriteriaRuleTypeTemp = enuCriteriaRuleType.enuTechnicalFormula Then
                            OnEditTechnicalRule(oCriteriaRule)
                        Else
                            OnEditFundamentalRule(oCriteriaRule)
                        End If
                    Case enuCriteriaRuleType.enuFundamentalFormula
                End Select
            End With
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new formula builder on each call and fills it from the rule before showing it
    ''' modally. Initialize runs only when gbServerScans is False. Because the parameter is ByRef,
    ''' the caller's variable is replaced by SelectedRule after the dialog closes, when that is not
    ''' Nothing. OnEditCriteriaRule passes its own ByVal parameter, so only its local copy changes.
    ''' </summary>
    Public Sub OnEditTechnicalRule(ByRef oCriteriaRule As CCriteriaRule)

        Dim sErrHash As String = String.Empty
        Dim hWndPrevFocus As IntPtr

        Try
            mfrmTechFormulaEditor = New frmFormulaBuilder

            If gbServerScans Then
            Else
                mfrmTechFormulaEditor.Initialize("OmniScan Formula Builder", "", True, False, UserType.enuEndUser)
            End If

            With mfrmTechFormulaEditor
                .ChangeToRegularUI()

                .ShowSymbolButton = True
                .ShowSaveToLibraryButton = True

                ' IIf evaluates both branches, so RuleText is read even for a blank rule, even
                ' though the builder then gets an empty formula.
                .FormulaText = IIf(oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank, "", oCriteriaRule.RuleText)
                .Description = oCriteriaRule.Description
                .Symbol = oCriteriaRule.Symbol
                ' The builder gets a new CPeriod instance built from the periodicity and
                ' compression, not the rule's own Timeframe object.
                .Timeframe = New CPeriod(oCriteriaRule.Timeframe.Periodicity, oCriteriaRule.Timeframe.Compression)

                .AddBuildingBlocks(moCriteriaLibrary.GetTechnicalBlocks)

                Try
                    ' gnAppWindow points at the dialog only while it is open. The Finally restores
                    ' the previous handle even if ShowDialog throws.
                    hWndPrevFocus = gnAppWindow
                    gnAppWindow = mfrmTechFormulaEditor.Handle
                    .ShowDialog()
                Finally
                    gnAppWindow = hWndPrevFocus
                End Try
            End With

            If Not SelectedRule Is Nothing Then
                oCriteriaRule = SelectedRule
            End If

            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
            ' and the field cleared. The next edit then starts with a fresh builder.
            mfrmTechFormulaEditor.Dispose()
            mfrmTechFormulaEditor = Nothing

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' The fundamental editor is created once and then reused. Initialize reloads it with the given
    ''' rule on every call, and it is not disposed here.
    ''' </summary>
    Public Sub OnEditFundamentalRule(ByVal oCriteriaRule As CCriteriaRule)

        Dim sErrHash As String = String.Empty
        Dim hWndPrevFocus As IntPtr

        Try
            If mfrmFundamentalEditor Is Nothing Then
                mfrmFundamentalEditor = New frmFundamentalRuleEditor
            End If

            With mfrmFundamentalEditor
                .Initialize(oCriteriaRule, False)
                Try
                    hWndPrevFocus = gnAppWindow
                    gnAppWindow = mfrmFundamentalEditor.Handle
                    .ShowDialog()
                Finally
                    gnAppWindow = hWndPrevFocus
                End Try
            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every selected rule row from both the model and the view. The loop runs from the
    ''' last row to the first, so each removal only shifts rows already visited. For example, with
    ''' rows 1 and 3 selected out of 5, row 3 goes first and index 1 still names the same rule.
    ''' </summary>
    Private Sub OnDeleteCriteriaRule()

        Dim sErrHash As String = String.Empty
        Dim nRule As Integer
        Dim sError As String

        Try
            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            If (SelectedList Is Nothing) = False Then
                lvCriteriaRules.BeginUpdate()
                'Delete the rules.
                For nRule = lvCriteriaRules.Items.Count - 1 To 0 Step -1
                    If lvCriteriaRules.Items(nRule).Selected Then
                        goSymbolListManager.DeleteRule(SelectedList, nRule)
                        lvCriteriaRules.Items(nRule).Remove()
                    End If
                Next nRule

                'Analyze the script to update variables - necessary since the list
                'is now recalculated automatically.
                'If any compile errors are found then the error dialog is shown to the user.
                If goSymbolListManager.AnalyzeList(SelectedList, True, True, sError) = False Then
                    DisplayCompileErrors(sError)
                End If

                PopulateCriteriaRules()

                Call ctlNSTreeview.RefreshSymbolCount(False)
                ' mbUserListsChanged only ever turns on here: once True, it stays True whatever
                ' list is deleted from next.
                mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList

                RaiseEvent ListRecalculated(SelectedList.ListID)

                lvCriteriaRules.EndUpdate()
            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' Moves each selected rule up one place, swapping it with the unselected row above. The loop
    ''' starts at 1 because row 0 cannot rise, and it runs upward through the rows so that a
    ''' selected block moves as one. For example, with rows 1 and 2 selected, row 1 swaps to 0, and
    ''' then row 2 sees row 1 unselected and swaps too. With rows 0 and 1 selected, nothing moves. A
    ''' blank rule is never moved, and the PC beeps when it is the only selected row.
    ''' </summary>
    Private Sub OnMoveCriteriaRuleUp()

        Dim sErrHash As String = String.Empty
        Dim bMoved As Boolean
        Dim nIndex As Integer
        Dim nClearIndex As Integer
        Dim sError As String
        Dim sDescription As String
        Dim sTimeframe As String
        Dim sSymListIndex As String

        Try
            bMoved = False

            ' Starting at the row count leaves the count-clearing loop empty when nothing moves.
            ' The first swap, which is the topmost one in this upward pass, lowers it to the row
            ' above.
            nClearIndex = lvCriteriaRules.Items.Count
            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            If Not SelectedList Is Nothing AndAlso lvCriteriaRules.SelectedItems.Count > 0 Then
                lvCriteriaRules.BeginUpdate()

                For nIndex = 1 To lvCriteriaRules.Items.Count - 1
                    'Move each selected item (beginning with the second) up one if
                    'the above item is not selected.
                    If SelectedList.CriteriaRules(nIndex).CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                        If lvCriteriaRules.SelectedItems.Count = 1 AndAlso lvCriteriaRules.Items(nIndex).Selected Then
                            Beep()
                        End If

                    ElseIf lvCriteriaRules.Items(nIndex).Selected AndAlso
                        lvCriteriaRules.Items(nIndex - 1).Selected = False Then

                        'Move the actual rule up one.
                        If goSymbolListManager.MoveRuleUp(SelectedList, nIndex) Then
                            ' Only the first two columns, rule text and symbol display, are
                            ' swapped. The timeframe column of both rows is blanked and the count
                            ' column is cleared below. The selection moves with the rule.
                            sDescription = lvCriteriaRules.Items(nIndex).SubItems(0).Text
                            sTimeframe = lvCriteriaRules.Items(nIndex).SubItems(1).Text
                            sSymListIndex = lvCriteriaRules.Items(nIndex).SubItems(2).Text

                            lvCriteriaRules.Items(nIndex).SubItems(0).Text = lvCriteriaRules.Items(nIndex - 1).SubItems(0).Text
                            lvCriteriaRules.Items(nIndex).SubItems(1).Text = lvCriteriaRules.Items(nIndex - 1).SubItems(1).Text

                            lvCriteriaRules.Items(nIndex - 1).SubItems(0).Text = sDescription
                            lvCriteriaRules.Items(nIndex - 1).SubItems(1).Text = sTimeframe

                            lvCriteriaRules.Items(nIndex).SubItems(2).Text = ""
                            lvCriteriaRules.Items(nIndex - 1).SubItems(2).Text = ""

                            lvCriteriaRules.Items(nIndex).Selected = False
                            lvCriteriaRules.Items(nIndex - 1).Selected = True

                            If nIndex < nClearIndex Then
                                nClearIndex = nIndex - 1
                            End If

                            bMoved = True
                        End If  'goSymbolListManager.MoveRuleUp
                    End If      'SelectedList.CriteriaRules(nIndex).CriteriaRuleType = enuCriteriaRuleType.enuBlank
                Next nIndex

                'Clear the symbol count column.
                For nIndex = nClearIndex To lvCriteriaRules.Items.Count - 1
                    ' Counts are cleared from the highest swapped row down to the end. For
                    ' example, a swap at index 3 clears rows 2 onward.
                    lvCriteriaRules.Items(nIndex).SubItems(3).Text = ""
                Next nIndex

                lvCriteriaRules.EndUpdate()

                'Recalculate the list.
                If bMoved = True Then
                    If goSymbolListManager.AnalyzeList(SelectedList, True, True, sError) = False Then
                        DisplayCompileErrors(sError)
                    End If

                    ' The script is rebuilt from the new rule order after the analysis, and then
                    ' the counts are refreshed.
                    goSymbolListManager.UpdateOmniScript(SelectedList, False)
                    Call ctlNSTreeview.RefreshSymbolCount(False)

                    'Refresh the criteria rules so they are displayed in the correct order.
                    RefreshCriteriaRuleDisplay()

                    lvCriteriaRules.Focus()
                End If
            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors OnMoveCriteriaRuleUp, walking from the second-last row down to row 0 so that a
    ''' selected block moves down as one. A rule is never moved below into a blank rule. Unlike the
    ''' move-up path, the timeframe column is not blanked.
    ''' </summary>
    Private Sub OnMoveCriteriaRuleDown()

        Dim sErrHash As String = String.Empty
        Dim bMoved As Boolean
        Dim nIndex As Integer
        Dim nClearIndex As Integer
        Dim sError As String
        Dim sDescription As String
        Dim sTimeframe As String
        Dim sSymListIndex As String

        Try
            bMoved = False

            ' Each swap in this downward pass lowers nClearIndex to the moved rule's old row. For
            ' example, swaps from rows 3 and 1 leave 1, so counts are cleared from row 1 to the
            ' end.
            nClearIndex = lvCriteriaRules.Items.Count
            goMouse.Busy()
            Cursor.Current = Cursors.WaitCursor

            If SelectedList Is Nothing = False AndAlso lvCriteriaRules.SelectedItems.Count > 0 Then
                lvCriteriaRules.BeginUpdate()

                For nIndex = lvCriteriaRules.Items.Count - 2 To 0 Step -1
                    'Move each selected item (beginning with the second from the bottom) down one
                    'if the below item is not selected and if the below item is not the empty rule.
                    If lvCriteriaRules.Items(nIndex).Selected AndAlso
                        lvCriteriaRules.Items(nIndex + 1).Selected = False AndAlso
                        SelectedList.CriteriaRules(nIndex + 1).CriteriaRuleType <> enuCriteriaRuleType.enuBlank Then

                        'Move the actual rule down one.
                        If goSymbolListManager.MoveRuleDown(SelectedList, nIndex) Then

                            'Get existing data.
                            sDescription = lvCriteriaRules.Items(nIndex).SubItems(0).Text
                            sTimeframe = lvCriteriaRules.Items(nIndex).SubItems(1).Text
                            sSymListIndex = lvCriteriaRules.Items(nIndex).SubItems(2).Text

                            'Set the data for the place holder.
                            lvCriteriaRules.Items(nIndex).SubItems(0).Text = lvCriteriaRules.Items(nIndex + 1).SubItems(0).Text
                            lvCriteriaRules.Items(nIndex).SubItems(1).Text = lvCriteriaRules.Items(nIndex + 1).SubItems(1).Text

                            'Update the rule that we moved down.
                            lvCriteriaRules.Items(nIndex + 1).SubItems(0).Text = sDescription
                            lvCriteriaRules.Items(nIndex + 1).SubItems(1).Text = sTimeframe

                            lvCriteriaRules.Items(nIndex).Selected = False
                            lvCriteriaRules.Items(nIndex + 1).Selected = True

                            If nIndex < nClearIndex Then
                                nClearIndex = nIndex
                            End If

                            bMoved = True
                        End If   'goSymbolListManager.MoveRuleDown
                    End If       'end if the below item is not selected and the below item is not the empty rule.
                Next nIndex

                'Clear the symbol count column.
                For nIndex = nClearIndex To lvCriteriaRules.Items.Count - 1
                    lvCriteriaRules.Items(nIndex).SubItems(3).Text = ""
                Next nIndex

                lvCriteriaRules.EndUpdate()

                'Recalculate the list.
                If bMoved = True Then
                    If goSymbolListManager.AnalyzeList(SelectedList, True, True, sError) = False Then
                        DisplayCompileErrors(sError)
                    End If

                    goSymbolListManager.UpdateOmniScript(SelectedList, False)
                    Call ctlNSTreeview.RefreshSymbolCount(False)

                    'Refresh the criteria rules so they are displayed in the correct order.
                    RefreshCriteriaRuleDisplay()
                    lvCriteriaRules.Focus()
                End If
            End If

            Cursor.Current = Cursors.Default
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrHash)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrHash, False)
        End Try

    End Sub

    ''' <summary>
    ''' Places a rule from the criteria editor into the selected list, replacing a trailing blank
    ''' rule when one exists and appending it otherwise. The list is then analyzed, its script
    ''' rebuilt and reloaded, and the rows refilled. The Finally is empty and there is no Catch, so
    ''' an exception skips the count refresh and the ListRecalculated event.
    ''' </summary>
    Private Sub ctlCriteriaEditor_CriteriaRuleAdded(ByVal oCriteriaRule As CCriteriaRule)

        'Occurs when a new criteria rule was added.
        Dim nRuleIndex As Integer
        Dim sError As String

        goMouse.Busy()
        Cursor.Current = Cursors.WaitCursor

        Try
            If (SelectedList.CriteriaRules.Count > 0) AndAlso (SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1).CriteriaRuleType = enuCriteriaRuleType.enuBlank) Then
                SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1) = oCriteriaRule
            Else
                SelectedList.CriteriaRules.Add(oCriteriaRule)
            End If

            'Analyze the script to get any criteria rule errors - this is required
            'since the list is recalculated after every adding/editing/deleting of
            'rules.
            If goSymbolListManager.AnalyzeList(SelectedList, True, True, sError) = False Then
                DisplayCompileErrors(sError)
            End If

            'Update the omniscript with any new rules or modifications to existing rules.
            goSymbolListManager.UpdateOmniScript(SelectedList, False)

            goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)

            'Select the new rule.
            PopulateCriteriaRules()
            nRuleIndex = lvCriteriaRules.Items.Count - 1

            'Select the new rule and prevent the event from triggering twice.
            mbCriteriaRuleUpdating = True
            ' The last row is taken as the added rule, matching where the blank rule was replaced
            ' or the rule appended.
            lvCriteriaRules.Items(nRuleIndex).Selected = True
            mbCriteriaRuleUpdating = False

        Finally
        End Try

        Call ctlNSTreeview.RefreshSymbolCount(False)

        mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList

        RaiseEvent ListRecalculated(SelectedList.ListID)

        Cursor.Current = Cursors.Default
        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Same as the two-argument form, with compile errors shown to the user.
    ''' </summary>
    Private Function CriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule) As Boolean

        Return CriteriaRuleUpdated(oCriteriaRule, True)

    End Function

    ''' <summary>
    ''' Writes an edited rule into the rule at the first selected row, which is row 0 when nothing
    ''' is selected. An edited rule that is still blank removes its row and its rule instead. With
    ''' server scans the script is rebuilt before the analysis; otherwise it is rebuilt after it,
    ''' and only for non-blank rules. The result is bSuccess as it stands after AnalyzeList, and
    ''' False when no rule is selected or the rule is blank.
    ''' </summary>
    Private Function CriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule, ByVal bDisplayErrors As Boolean) As Boolean

        Dim bSuccess As Boolean
        Dim sError As String = ""
        Dim nRuleIndex As Integer

        goMouse.Busy()
        Cursor.Current = Cursors.WaitCursor

        'Update the rule if selected.
        Try
            If SelectedRule Is Nothing Then
                goMouse.Done()
                Cursor.Current = Cursors.Default
                Return False
            End If

            If (lvCriteriaRules.SelectedIndices.Count > 0) Then
                nRuleIndex = lvCriteriaRules.SelectedIndices(0)
            End If

            If oCriteriaRule.IsBlankRule = True Then
                'List view item has already been updated.
                lvCriteriaRules.Items(nRuleIndex).Remove()
                ' Row and rule are removed at the same index, so rows still mirror CriteriaRules.
                SelectedList.CriteriaRules.RemoveAt(nRuleIndex)
            Else
                ' CopyTo updates the stored rule in place rather than swapping in the edited
                ' object.
                oCriteriaRule.CopyTo(SelectedList.CriteriaRules(nRuleIndex), True)
                If oCriteriaRule.IsNamed Then
                    lvCriteriaRules.Items(nRuleIndex).Text = oCriteriaRule.Name
                Else
                    lvCriteriaRules.Items(nRuleIndex).Text = oCriteriaRule.RuleDisplayText
                End If
                lvCriteriaRules.Items(nRuleIndex).SubItems(1).Text = oCriteriaRule.SymbolDisplay
                lvCriteriaRules.Items(nRuleIndex).SubItems(2).Text = oCriteriaRule.Timeframe.ShortDescriptionTL
                ' The count shows "0" until the list is recalculated.
                lvCriteriaRules.Items(nRuleIndex).SubItems(3).Text = "0"
                lvCriteriaRules.Refresh()
            End If

            If gbServerScans = True Then
                goSymbolListManager.UpdateOmniScript(SelectedList, False)
                goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)
            End If

            'Check for errors and display.
            If goSymbolListManager.AnalyzeList(SelectedList, True, True, sError, nRuleIndex, bSuccess, False) = False Then
                If bDisplayErrors Then DisplayCompileErrors(sError)
            End If

            ' Returning inside the Try runs the empty Finally and skips the count refresh and the
            ' ListRecalculated event below.
            If oCriteriaRule.IsBlankRule Then
                'Cannot modify the placeholder.
                goMouse.Done()
                Cursor.Current = Cursors.Default

                Return False
            End If

            If gbServerScans = False Then
                goSymbolListManager.UpdateOmniScript(SelectedList, False)
                goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)
            End If

            'Select the rule already there or the new placeholder.
            PopulateCriteriaRules()

            'Select the new rule.
            If lvCriteriaRules.Items.Count > nRuleIndex Then

                'Select the rule and prevent the event from triggering twice.
                mbCriteriaRuleUpdating = True
                lvCriteriaRules.Items(nRuleIndex).Selected = True
                mbCriteriaRuleUpdating = False
            End If

        Finally
        End Try

        Call ctlNSTreeview.RefreshSymbolCount(False)

        mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList
        RaiseEvent ListRecalculated(SelectedList.ListID)

        Cursor.Current = Cursors.Default
        goMouse.Done()

        ' Callers get the analysis outcome, not whether the rule was copied.
        Return bSuccess

    End Function

#End Region

End Class
