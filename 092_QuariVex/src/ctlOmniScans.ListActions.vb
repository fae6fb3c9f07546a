' Edits the start lists of the selected OmniScan list, and adds, duplicates and deletes lists in
' the list tree. Start-list edits come from a button or a context menu. Both routes run the same
' worker, which changes Me.SelectedList through goSymbolListManager, re-analyzes it, refreshes
' symbol counts and the criteria display, saves its sort values and raises ListRecalculated. New
' lists begin at a handler that finds a target folder node and then passes it to OnAddNewList or
' CloneList. Those set IsProcessing while they work, and every entry point checks the flag first,
' so a second request is ignored until the first finishes. Each change also ORs the list's
' IsUserList into mbUserListsChanged.
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class ctlOmniScans
	Inherits ZenveLor.ctlVB6UserControlBase

	''' <summary>
	''' BeforeAddList fires before a new or duplicated list is created. ListAdded and EditList carry
	''' the new list's ID, and ListRecalculated fires after the start lists of a list change.
	''' </summary>
	Public Event BeforeAddList As BeforeAddListEventHandler
	Public Event ListAdded As ListAddedEventHandler
	Public Event ListCheckStateChanged As ListCheckStateChangedEventHandler
	Public Event ListRecalculated As ListRecalculatedEventHandler
	Public Event EditList As EditListEventHandler

	''' <summary>
	''' Set once a start-list edit, a new list or a duplicate touches a user list. Each update ORs
	''' into it, so an earlier True is kept.
	''' </summary>
	Private mbUserListsChanged As Boolean

	Friend WithEvents mnuAddStartList As MenuItem
	Friend WithEvents mnuDeleteStartList As MenuItem
	''' <summary>
	''' After each change, RefreshSymbolCount is called on this tree control so the displayed counts
	''' match the edited lists.
	''' </summary>
	Friend WithEvents ctlNSTreeview As ctlNSTreeview

	''' <summary>
	''' Builds one menu item per criteria library rule, sorted by name and wired to
	''' CriteriaLibraryRuleAdded. A separator follows, then an item that opens the library manager.
	''' For example, two rules give four items, and an empty library gives only the "Open Criteria
	''' Library..." item with no separator.
	''' </summary>
	Private Function GetLibraryMenuItems() As MenuItem()
		Dim oLibraryRules As ArrayList = New ArrayList
		' Starts as an empty array whose GetUpperBound(0) is -1, so the first ReDim Preserve below
		' grows it to one slot at index 0.
		Dim oMenuItems() As MenuItem = New MenuItem() {}
		Dim oRule As CCriteriaRule
		Dim oRuleMenuItem As MenuItem
		Dim sCriteriaName As String

		'If multiple symbol rules were ever a priority to be implemented
		'this is where the code would be modified to make this happen...

		For Each oRule In moCriteriaLibrary
			oLibraryRules.Add(oRule.Name)
		Next oRule
		' Only the names are collected and sorted, so rules with the same name produce separate
		' menu items with identical text.
		oLibraryRules.Sort()
		For Each sCriteriaName In oLibraryRules
			oRuleMenuItem = New MenuItem(sCriteriaName)
			AddHandler oRuleMenuItem.Click, AddressOf CriteriaLibraryRuleAdded
			ReDim Preserve oMenuItems(oMenuItems.GetUpperBound(0) + 1)
			oMenuItems(oMenuItems.GetUpperBound(0)) = oRuleMenuItem
		Next sCriteriaName

		' The separator is added only when at least one rule item came before it.
		If (oMenuItems.GetLength(0) > 0) Then
			oRuleMenuItem = New MenuItem("-")
			ReDim Preserve oMenuItems(oMenuItems.GetUpperBound(0) + 1)
			oMenuItems(oMenuItems.GetUpperBound(0)) = oRuleMenuItem
		End If

		oRuleMenuItem = New MenuItem("Open Criteria Library...")
		AddHandler oRuleMenuItem.Click, AddressOf mnuOpenLibraryManger_Click
		ReDim Preserve oMenuItems(oMenuItems.GetUpperBound(0) + 1)
		oMenuItems(oMenuItems.GetUpperBound(0)) = oRuleMenuItem
		Return oMenuItems
	End Function


	''' <summary>
	''' Updates the start-list context menu just before it opens, so its state always matches the
	''' current selection.
	''' </summary>
	Private Sub mnuStartLists_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuStartLists.Popup
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim bHaveSelectedLvItems As Boolean
			Dim bHaveMultipleLvItems As Boolean

			'First main menu item.  Add lists is not dependent on Listview item(s)
			'but is dependent on proper treeview item(s)
			bHaveSelectedLvItems = lvStartLists.SelectedIndices.Count > 0
			bHaveMultipleLvItems = lvStartLists.SelectedIndices.Count > 1

			'Enable/disable by applying business rules.
			mnuAddStartList.Enabled = (Me.SelectedList IsNot Nothing AndAlso Me.SelectedList.IsEditable)
			mnuDeleteStartList.Enabled = (bHaveSelectedLvItems AndAlso Me.SelectedList IsNot Nothing AndAlso Me.SelectedList.IsEditable)

			'Set menu text to singular or plural as appropriate.
			mnuAddStartList.Text = TL("Add List")
			' With two or more selected rows the plural text is shown, and with zero or one the
			' singular.
			mnuDeleteStartList.Text = Convert.ToString(IIf(bHaveMultipleLvItems, TL("Delete Lists"), TL("Delete List")))

		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'mnuStartLists_Popup

#Region " Action Wrappers "


	Private Sub cmdAddStartList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddStartList.Click
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			' Without a selected list there is nothing to attach start lists to, so the user is
			' warned and nothing changes.
			If Me.SelectedList Is Nothing Then
				NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
				Exit Sub
			End If

			OnAddStartList()
			' Runs after the add so the criteria rule buttons reflect the new start lists.
			EnableCriteriaRuleButtons()
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'cmdAddStartList_Click

	Private Sub mnuAddStartList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddStartList.Click
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			If Me.SelectedList Is Nothing Then
				NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
				Exit Sub
			End If

			OnAddStartList()
			EnableCriteriaRuleButtons()
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'mnuAddStartList_Click

	''' <summary>
	''' Shows the list picker. For each chosen list, it adds it as a start list of the selected list
	''' and appends a row for it. It then re-analyzes the list and refreshes the dependent displays.
	''' If the dialog is cancelled, nothing changes except focus.
	''' </summary>
	Private Sub OnAddStartList()
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim oShowSelectionTree As frmSelectSymbolList
			Dim lIndex As Integer
			Dim oListView As ListViewItem
			Dim oList As CSymbolList
			Dim sErrors As String

			oShowSelectionTree = New frmSelectSymbolList
			Cursor.Current = Cursors.WaitCursor

			' The picker receives every folder known to the manager, plus the selected list.
			oShowSelectionTree.Initialize(QuariVex.goSymbolListManager.Folders, Me.SelectedList)

			If oShowSelectionTree.ShowDialog() = Windows.Forms.DialogResult.OK Then

				'Deselect any ListView items selected already.
				For lIndex = 0 To lvStartLists.Items.Count - 1
					lvStartLists.Items(lIndex).Selected = False
				Next lIndex

				For lIndex = 0 To oShowSelectionTree.SelectedLists.GetUpperBound(0)
					oList = oShowSelectionTree.SelectedLists(lIndex)

					'Add Starter List !!
					Me.SelectedList.AddStartList(oList)

					'Extend to include profile on display.
					oListView = lvStartLists.Items.Add(oList.ListNameWithProfile)
					oListView.SubItems.Add(oList.CountText)
					' The Tag holds the CSymbolList itself, and OnDeleteStartList uses it to
					' identify which start list a row removes.
					oListView.Tag = oList
					oListView.Selected = True
				Next

				' If analysis fails, the compile errors are shown and UpdateOmniScript is skipped.
				' The refresh, save and event steps below run either way.
				If (QuariVex.goSymbolListManager.AnalyzeList(Me.SelectedList, True, True, sErrors) = False) Then
					DisplayCompileErrors(sErrors)
				Else
					QuariVex.goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)
				End If

				Me.ctlNSTreeview.RefreshSymbolCount(False)

				'Prepare the Criteria display.
				RefreshCriteriaRuleDisplay()

				' Or keeps an earlier True even when this list is not a user list.
				mbUserListsChanged = mbUserListsChanged Or Me.SelectedList.IsUserList

				'Save these symbol list in DESC/ASC Order
				SaveScanSortValues(Me.SelectedList)

				' Raised last, so handlers see a list whose start lists, counts and sort values
				' are already updated.
				RaiseEvent ListRecalculated(Me.SelectedList.ListID)

				' The last row is always one of the rows just added, so it stays selected, and the
				' criteria section is enabled whenever any start list exists.
				If lvStartLists.Items.Count > 0 Then
					lvStartLists.Items(lvStartLists.Items.Count - 1).Selected = True
					If lvStartLists.Items.Count > 0 Then
						EnableCriteriaSection()
					End If
				End If
			End If

			lvStartLists.Focus()
			' The dialog is disposed whether or not the user confirmed it.
			oShowSelectionTree.Dispose()

			Cursor.Current = Cursors.Default
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
		End Try
	End Sub   'OnAddStartList

#End Region


	''' <summary>
	''' Removes every selected start-list row from the selected list, one row at a time. If a row
	''' fails, a message names it and the loop goes on. If at least one row was removed, the list is
	''' re-analyzed and the same refresh steps as for adding follow.
	''' </summary>
	Private Sub OnDeleteStartList()
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim lIndex As Integer
			Dim bDeleted As Boolean
			Dim bAnyListDeleted As Boolean
			Dim sErrors As String

			Cursor.Current = Cursors.WaitCursor

			' BeginUpdate and EndUpdate keep the ListView from redrawing after each removal in the
			' loop.
			lvStartLists.BeginUpdate()

			If (Me.SelectedList Is Nothing = False) AndAlso (lvStartLists.SelectedIndices.Count > 0) Then
				' The loop runs from the last index down, because removing an item shifts the
				' items after it. Counting upward would skip the row that moves into the removed
				' slot.
				For lIndex = lvStartLists.Items.Count - 1 To 0 Step -1
					If lvStartLists.Items(lIndex).Selected = True Then
						bDeleted = False
						' A row's Tag may be the list object or a String, and each is passed to
						' the matching DeleteStartList overload. A Tag of any other type leaves
						' bDeleted False and produces the error message.
						If TypeOf lvStartLists.Items(lIndex).Tag Is CSymbolList Then
							bDeleted = QuariVex.goSymbolListManager.DeleteStartList(Me.SelectedList, CType(lvStartLists.Items(lIndex).Tag, CSymbolList))
						ElseIf TypeOf lvStartLists.Items(lIndex).Tag Is String Then
							bDeleted = QuariVex.goSymbolListManager.DeleteStartList(Me.SelectedList, Convert.ToString(lvStartLists.Items(lIndex).Tag))
						End If

						If bDeleted Then
							lvStartLists.Items(lIndex).Remove()
							bAnyListDeleted = True
						Else
							NSMsgBox(TL(String.Format("Error trying to delete the list '{0}'.{1}{1}Operation will continue...", lvStartLists.Items(lIndex).Text, vbCrLf)), MsgBoxStyle.Information, TL("Deletion Error"))
						End If  'If bDeleted Then
					End If  'If lvStartLists.Items(lIndex).Selected = True Then
				Next lIndex

				' With no start lists left, the criteria section is disabled.
				If lvStartLists.Items.Count = 0 Then
					DisableCriteriaSection()
				End If
			End If  'If (Me.SelectedList Is Nothing = False) AndAlso (lvStartLists.SelectedIndices.Count > 0) Then

			lvStartLists.EndUpdate()

			' The whole refresh is skipped if nothing was deleted. Unlike adding, no
			' UpdateOmniScript call follows a successful analysis here.
			If bAnyListDeleted Then
				If (QuariVex.goSymbolListManager.AnalyzeList(Me.SelectedList, True, True, sErrors) = False) Then
					DisplayCompileErrors(sErrors)
				End If

				Me.ctlNSTreeview.RefreshSymbolCount(False)

				'Prepare the Criteria display.
				RefreshCriteriaRuleDisplay()

				mbUserListsChanged = mbUserListsChanged Or Me.SelectedList.IsUserList

				'Save these symbol list in DESC/ASC Order
				SaveScanSortValues(Me.SelectedList)

				RaiseEvent ListRecalculated(Me.SelectedList.ListID)
			End If

			Cursor.Current = Cursors.Default
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Rebuilds the ListView from the selected list's StartLists, with the same text, count and Tag
	''' as rows added by OnAddStartList. If no list is selected, the view is left empty.
	''' </summary>
	Private Sub PopulateStartLists()
		lvStartLists.Items.Clear()

		Dim oListView As ListViewItem
		Dim oStartList As CSymbolList
		Dim oList As CSymbolList

		If Me.SelectedList Is Nothing = False Then
			For Each oStartList In Me.SelectedList.StartLists
				oListView = lvStartLists.Items.Add(oStartList.ListNameWithProfile)		'Extend to include profile on display.
				oListView.SubItems.Add(oStartList.CountText)
				oListView.Tag = oStartList
			Next
		End If

		oList = Nothing
		oListView = Nothing
	End Sub   'PopulateStartLists


	Private Sub cmdDeleteStartList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeleteStartList.Click
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			OnDeleteStartList()
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'cmdDeleteStartList_Click

	Private Sub mnuDeleteStartList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteStartList.Click
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			OnDeleteStartList()
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'mnuDeleteStartList_Click

	Private Sub lvStartLists_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvStartLists.Resize
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			' The count column stays 50 pixels wide and the name column takes the rest. For
			' example, a width of 300 gives 250 and 50.
			lvStartLists.Columns(0).Width = lvStartLists.Width - 50
			lvStartLists.Columns(1).Width = 50
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'lvStartLists_Resize

	''' <summary>
	''' Chooses the kind of list to create from the selected tree node: a static symbol list if
	''' IsSelectedNodeStatic(True) is True, otherwise a standard scan list.
	''' </summary>
	Private Sub OnAddList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			If IsSelectedNodeStatic(True) = True Then
				OnAddStaticList(sender, e)
			Else
				OnAddScanList(sender, e)
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'OnAddList

	Private Sub OnAddPairTraderList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim oFolder As CNSTreeNodeFolder

			' If no folder is found, the message is shown and OnAddNewList is still called. It
			' does nothing for a Nothing folder node, so no list is added.
			oFolder = FindFirstEditableFolderNode(True)
			If (oFolder Is Nothing) Then
				NSMsgBox("Unable to find or create folder to add List to.", MsgBoxStyle.Information, "PairTrader")
			End If
			If IsProcessing = False Then
				OnAddNewList(oFolder, IOmniScansList.enuListType.enuPairTrader)
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'OnAddPairTraderList

	''' <summary>
	''' Standard list
	''' </summary>
	Private Sub OnAddScanList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim oFolder As CNSTreeNodeFolder

			oFolder = FindFirstEditableFolderNode(True)
			If (oFolder Is Nothing) Then
				NSMsgBox("Unable to find or create folder to add List to.", MsgBoxStyle.Information, "OmniScan")
			End If
			If IsProcessing = False Then
				OnAddNewList(oFolder, IOmniScansList.enuListType.enuCustomList)
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'OnAddScanList

	Private Sub OnAddStaticList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim oFolder As CNSTreeNodeFolder

			' Static symbol lists always go into the folder returned by FindStaticFolderNode, not
			' the first editable folder.
			oFolder = FindStaticFolderNode()
			If (oFolder Is Nothing) Then
				NSMsgBox("Unable to find or create ""My Symbols"" folder to add List to.", MsgBoxStyle.Information, "OmniScan")
			End If
			If IsProcessing = False Then
				OnAddNewList(oFolder, IOmniScansList.enuListType.enuStaticSymbolList)
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub   'OnAddStaticList

	Private Sub OnAddGroupList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim oFolder As CNSTreeNodeFolder

			' Custom groups go into the folder returned by FindGroupsFolderNode.
			oFolder = FindGroupsFolderNode()
			If (oFolder Is Nothing) Then
				NSMsgBox("Unable to find or create ""My Symbols"" folder to add List to.", MsgBoxStyle.Information, "OmniScan")
			End If
			If IsProcessing = False Then
				OnAddNewList(oFolder, IOmniScansList.enuListType.enuCustomGroup)
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub

	''' <summary>
	''' Creates a list of the given type in the folder and adds its tree node. It then selects the
	''' node, refreshes counts and, except for custom groups, starts a rename. A Nothing folder node
	''' means no action.
	''' </summary>
	Private Sub OnAddNewList(ByVal oFolderTreeNode As CNSTreeNodeFolder, ByVal nListType As IOmniScansList.enuListType)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			Dim oFolder As CSymbolListFolder
			Dim oList As CSymbolList
			Dim oListNode As CNSTreeNodeSymbolList
			Dim eChecked As enuCheckBoxState
			Dim oGroup As CCustomGroup = Nothing
			Dim sGroupSymbol As String

			' Set before any work and cleared in Finally, so the flag is reset on every exit path:
			' early Return, exception or normal end.
			IsProcessing = True
			If (oFolderTreeNode Is Nothing = False) Then
				oFolder = oFolderTreeNode.Folder

				RaiseEvent BeforeAddList()

				' A custom group list needs its group created first. If CreateGroup returns
				' Nothing, no list is added. Other types pass an empty group symbol.
				If (nListType = IOmniScansList.enuListType.enuCustomGroup) Then
					oGroup = goGroupsManager.CreateGroup()
					If (oGroup Is Nothing) Then
						IsProcessing = False
						Return
					End If
					sGroupSymbol = oGroup.Symbol
				Else
					sGroupSymbol = ""
				End If

				oList = goSymbolListManager.AddSymbolList(oFolder, nListType, sGroupSymbol)

				If (oList Is Nothing = False) Then

					mbUserListsChanged = mbUserListsChanged Or oList.IsUserList

					If (nListType = IOmniScansList.enuListType.enuCustomGroup) Then
						' Custom group lists take the group's display name instead of being
						' renamed by the user.
						oList.ListName = oGroup.DisplayName
					End If	'If (nListType = enuListType.enuCustomGroup) Then

					' Select Case True takes the first case that is True. A list that is always
					' analyzed therefore shows as locked even if IsAnalyzed is also True, and only
					' a list that is neither shows as unchecked.
					Select Case True
						Case oList.IsAlwaysAnalyzed
							eChecked = enuCheckBoxState.enuLocked
						Case oList.IsAnalyzed
							eChecked = enuCheckBoxState.enuChecked
						Case Else
							eChecked = enuCheckBoxState.enuUnchecked
					End Select

					oListNode = AddTreeNode_List(oFolderTreeNode.Nodes, oList, 1, eChecked)
					RaiseEvent ListAdded(oList.ListID)
					' The new node is made the selected node before OnRenameList is called with no
					' sender, and before EditList is raised.
					moTreeView.SelectedNode = oListNode
					SetChildTreeNodeProperties(moTreeView.SelectedNode)		'When adding subnodes.
					Me.ctlNSTreeview.RefreshSymbolCount(True)
					' Cleared here, ahead of the Finally, so the flag is already off when the
					' rename and EditList handlers run.
					IsProcessing = False

					'Changed TrueFalse to bolean 'var'.
					' don not rename custom group list; automathicaly uses gfxgrouping name.
					If Not (nListType = IOmniScansList.enuListType.enuCustomGroup) Then
						Call OnRenameList(Nothing, Nothing)		'Put in condition to trap custom group lists for renaming.
					End If

					RaiseEvent EditList(oList.ListID)

				End If

			End If

		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
		Finally
			IsProcessing = False
		End Try
	End Sub   'AddNewList

	''' <summary>
	''' IsProcessing is reset in the catch because CloneList has no Try of its own, and an exception
	''' inside it would otherwise leave the flag set.
	''' </summary>
	Private Sub OnCloneList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			If IsProcessing = False Then
				CloneList()
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			IsProcessing = False
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub

	''' <summary>
	''' Duplicates the selected list into a folder chosen by its type. A custom group is duplicated
	''' through the groups manager and gets a new list for the copy. Any other list is cloned by the
	''' symbol list manager. The copy is always added checked, and every type except custom groups
	''' is then renamed.
	''' </summary>
	Private Sub CloneList()
		Dim oList As CSymbolList
		Dim oFolder As CSymbolListFolder
		Dim oFolderTreeNode As CNSTreeNodeFolder
		Dim oNewListNode As CNSTreeNodeSymbolList
		Dim oNewGroup As CCustomGroup = Nothing

		If Me.SelectedList Is Nothing Then
			NSMsgBox(TL("An existing list must be chosen to use the Duplicate feature."), Microsoft.VisualBasic.MsgBoxStyle.Critical, TL("Duplicate OmniScan List"))
			Exit Sub
		End If

		IsProcessing = True

		' Custom groups and static lists go back to their own special folders. Every other type
		' goes to the first editable folder.
		Select Case Me.SelectedList.ListType
			Case IOmniScansList.enuListType.enuCustomGroup
				oFolderTreeNode = FindGroupsFolderNode()
			Case IOmniScansList.enuListType.enuStaticSymbolList
				oFolderTreeNode = FindStaticFolderNode()
			Case Else
				oFolderTreeNode = FindFirstEditableFolderNode(True)
		End Select

		If (oFolderTreeNode Is Nothing = False) Then
			oFolder = oFolderTreeNode.Folder

			RaiseEvent BeforeAddList()

			If (Me.SelectedList.IsCustomGroup) Then
				' The group must still exist before it can be copied. If it is missing, or
				' DuplicateGroup returns Nothing, the method stops with IsProcessing cleared.
				If (goGroupsManager.GroupExists(Me.SelectedList.ListID) = False) Then
					NSMsgBox(TL("The selected Custom Group output file cannot be found.  Duplication failed."), Microsoft.VisualBasic.MsgBoxStyle.Critical, TL("Duplicate Custom Group"))
					IsProcessing = False
					Return
				Else
					oNewGroup = goGroupsManager.DuplicateGroup(Me.SelectedList.ListID)
					If (oNewGroup Is Nothing) Then
						IsProcessing = False
						Return
					End If
				End If
			End If

			If (Me.SelectedList.IsCustomGroup) Then
				' oNewGroup is set here, because reaching this line for a custom group requires
				' the duplicate above to have succeeded.
				oList = goSymbolListManager.AddSymbolList(oFolder, IOmniScansList.enuListType.enuCustomGroup, oNewGroup.Symbol)
				If oList IsNot Nothing Then oList.ListName = oNewGroup.DisplayName
			Else
				' A copy placed in a PairTrader folder becomes a PairTrader list. In any other
				' folder it becomes a custom list, whatever the source type was.
				oList = goSymbolListManager.CloneList(Me.SelectedList, CType(IIf(oFolder.IsPairTraderFolder = True, IOmniScansList.enuListType.enuPairTrader, IOmniScansList.enuListType.enuCustomList), IOmniScansList.enuListType), oFolder)
			End If

			If oList IsNot Nothing Then
				mbUserListsChanged = mbUserListsChanged Or oList.IsUserList
				' Unlike OnAddNewList, the check state does not come from the list's flags: the
				' copy is always checked, and ListCheckStateChanged reports it as True.
				oNewListNode = AddTreeNode_List(oFolderTreeNode.Nodes, oList, 1, enuCheckBoxState.enuChecked)
				RaiseEvent ListAdded(oList.ListID)
				RaiseEvent ListCheckStateChanged(oList.ListID, True)
				moTreeView.SelectedNode = oNewListNode
				SetChildTreeNodeProperties(moTreeView.SelectedNode)		'When adding subnodes.
				Me.ctlNSTreeview.RefreshSymbolCount(True)
				IsProcessing = False

				If Not (oList.ListType = IOmniScansList.enuListType.enuCustomGroup) Then
					Call OnRenameList(Nothing, Nothing)
				End If
			End If

		End If	'If (oFolderTreeNode Is Nothing = False) Then

		' Reached both after a successful duplicate and when no folder was found.
		IsProcessing = False
	End Sub


	''' <summary>
	''' The deletion is skipped while IsProcessing is set, so it cannot run in the middle of an add
	''' or a duplicate.
	''' </summary>
	Private Sub OnDeleteList(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			If IsProcessing = False Then
				DeleteList()
			End If
		Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
		End Try
	End Sub

End Class
