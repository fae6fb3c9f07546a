' Builds and updates the list, folder and criteria-rule parts of the scan control. Folder and list
' context menus are enabled and shown according to the selected list or folder, its editability
' and security rights, and lists can be moved between folders. The rule view lvCriteriaRules holds
' one row per rule of SelectedList, in rule order, and delete, move-up and move-down pass row
' indexes straight to goSymbolListManager on that basis. After rules change, the list is
' re-analyzed, its script is updated where shown, and the tree's symbol counts are refreshed. Rule
' editing opens either the formula builder or the fundamental editor as a modal dialog, with
' gnAppWindow pointed at that dialog while it is open.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ZenveLor
Imports ZenveLor.modGeneral
Imports ZenveLor.modMain
Imports ZenveLor.modMarket
Imports ZenveLor.modOTError
Imports ZenveLor.modTradeStation

Imports Editor.CCollections

Imports VelnoMex
Imports VelnoMex.CDateBufferMgr
Imports VelnoMex.CPeriod
Imports VelnoMex.modUT

Imports VTWeb110.CWebSysService

Imports VTVBA110
Imports VTVBA110.frmFormulaBuilder

Imports VTVendorUtils110

Partial Public Class ctlOmniScans
  Inherits ZenveLor.ctlVB6UserControlBase

#Region "Methods"
  ''' <summary>
  ''' Detaches the list-menu handlers; each pair must name the same handler as the add side, since a
  ''' handler added twice fires twice and one removed without being added is ignored.
  ''' </summary>
  Private Sub RemoveListNodeEventHandlers()

    RemoveHandler mnulist_AddPairTrader.Click, AddressOf OnAddPairTraderList
    RemoveHandler mnuList_AddScanList.Click, AddressOf OnAddScanList
    RemoveHandler mnuList_AddStaticList.Click, AddressOf OnAddStaticList
    RemoveHandler mnuList_AddGroup.Click, AddressOf OnAddGroupList
    RemoveHandler mnuList_DeleteList.Click, AddressOf OnDeleteList
    RemoveHandler mnuList_CloneList.Click, AddressOf OnCloneList
    RemoveHandler mnuList_RenameList.Click, AddressOf OnRenameList
    RemoveHandler mnuList_Export.Click, AddressOf OnExportList
    RemoveHandler mnuList_Import.Click, AddressOf OnImportList
    RemoveHandler mnuList_BackupLists.Click, AddressOf OnBackupLists
    RemoveHandler mnuList_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
    RemoveHandler mnuList_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup
    RemoveHandler mnuList_ConvertToStatic.Click, AddressOf OnConvertToStatic
    RemoveHandler mnuList_ConvertToGroup.Click, AddressOf OnConvertToGroup
  End Sub

  ''' <summary>
  ''' Wires the toolbar buttons to the same handlers the list menu uses, so the buttons and the menu
  ''' items act the same way.
  ''' </summary>
  Private Sub AddOtherEventHandlers()

    AddHandler cmdNewList.Click, AddressOf OnAddList
    AddHandler cmdDeleteList.Click, AddressOf OnDeleteList
    AddHandler cmdCloneList.Click, AddressOf OnCloneList

  End Sub

  ''' <summary>
  ''' Mirror of AddOtherEventHandlers; keep both in step when a button or handler changes.
  ''' </summary>
  Private Sub RemoveOtherEventHandlers()

    RemoveHandler cmdNewList.Click, AddressOf OnAddList
    RemoveHandler cmdDeleteList.Click, AddressOf OnDeleteList
    RemoveHandler cmdCloneList.Click, AddressOf OnCloneList

  End Sub

  ''' <summary>
  ''' The folder menu shares the add, backup and restore handlers with the list menu, so those
  ''' handlers work for both a folder node and a list node.
  ''' </summary>
  Private Sub AddFolderMenuEventHandlers()

    AddHandler mnuFolder_NewFolder.Click, AddressOf OnAddNewFolder
    AddHandler mnuFolder_DeleteFolder.Click, AddressOf OnDeleteFolder
    AddHandler mnuFolder_RenameFolder.Click, AddressOf OnRenameFolder
    AddHandler mnuFolder_AddScanList.Click, AddressOf OnAddScanList
    AddHandler mnuFolder_AddPairTrader.Click, AddressOf OnAddPairTraderList
    AddHandler mnuFolder_AddStaticList.Click, AddressOf OnAddStaticList
    AddHandler mnuFolder_AddGroupList.Click, AddressOf OnAddGroupList
    AddHandler mnuFolder_BackupLists.Click, AddressOf OnBackupLists
    AddHandler mnuFolder_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
    AddHandler mnuFolder_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup

  End Sub

  ''' <summary>
  ''' Must remove exactly the set added in AddFolderMenuEventHandlers.
  ''' </summary>
  Private Sub RemoveFolderMenuEventHandlers()

    RemoveHandler mnuFolder_NewFolder.Click, AddressOf OnAddNewFolder
    RemoveHandler mnuFolder_DeleteFolder.Click, AddressOf OnDeleteFolder
    RemoveHandler mnuFolder_RenameFolder.Click, AddressOf OnRenameFolder
    RemoveHandler mnuFolder_AddScanList.Click, AddressOf OnAddScanList
    RemoveHandler mnuFolder_AddPairTrader.Click, AddressOf OnAddPairTraderList
    RemoveHandler mnuFolder_AddStaticList.Click, AddressOf OnAddStaticList
    RemoveHandler mnuFolder_AddGroupList.Click, AddressOf OnAddGroupList
    RemoveHandler mnuFolder_BackupLists.Click, AddressOf OnBackupLists
    RemoveHandler mnuFolder_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
    RemoveHandler mnuFolder_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup

  End Sub

  ''' <summary>
  ''' Sets visibility from the list's kind and enabled state from editability and security. If the
  ''' folder is not found, the menu keeps its previous state; the result is True in every case.
  ''' </summary>
  Private Function SetListMenuProperties(ByVal oSymbolList As CSymbolList) As Boolean

    'Get the user proprty from the list
    Dim bIsOmniScan As Boolean = oSymbolList.IsOmniScan
    ' Moving is offered only for user lists that are OmniScan lists.
    Dim bMove As Boolean = CBool(IIf(bIsOmniScan AndAlso oSymbolList.IsUserList, 1, 0))
    Dim bIsStatic As Boolean = oSymbolList.IsStatic

    Dim bIsGroup As Boolean = oSymbolList.IsCustomGroup

    ' The folder lookup takes the ID as a string; Debug.Assert only acts in debug builds, so
    ' release builds rely on the Nothing check below.
    Dim oFolder As CSymbolListFolder = goSymbolListManager.FindFolderByID(Nothing, CStr(oSymbolList.FolderID))
    Debug.Assert(oFolder IsNot Nothing)
    If oFolder IsNot Nothing Then


      ' A menu item that is hidden is also disabled here, because Enabled requires Visible and the
      ' matching security right.
      mnuList_AddGroup.Visible = oSymbolList.IsCustomGroup
      ' Factor in security
      mnuList_AddGroup.Enabled = (mnuList_AddGroup.Visible AndAlso goSecurity.AuthorizedGroupTrader)

      mnuList_AddStaticList.Visible = oSymbolList.IsStatic
      mnuList_AddStaticList.Enabled = True

      mnuList_AddScanList.Visible = bIsOmniScan
      mnuList_AddScanList.Enabled = oFolder.IsEditable

      mnulist_AddPairTrader.Visible = oFolder.IsPairTraderFolder

      ' Factor in security
      mnulist_AddPairTrader.Enabled = (oFolder.IsPairTraderFolder AndAlso goSecurity.AuthorizedPairTrader)

      ' The save-as entries are always hidden from this menu.
      mnuList_SaveAsSeparator.Visible = False
      mnuList_SaveSymbolsAs.Visible = False

      mnuList_MoveList.Visible = bMove
      mnuList_MoveSeparator.Visible = bMove

      mnuList_ImportSeparator.Visible = bIsOmniScan
      mnuList_Import.Visible = bIsOmniScan
      mnuList_Export.Visible = bIsOmniScan

      mnuList_Import.Enabled = oFolder.IsEditable
      mnuList_Export.Enabled = oSymbolList.IsEditable
      mnuList_DeleteList.Enabled = oSymbolList.IsDeletable
      mnuList_RenameList.Enabled = oSymbolList.IsEditable
      mnuList_CloneList.Enabled = oSymbolList.IsClonable

    End If

    Return True

  End Function

  ''' <summary>
  ''' Pair-trader folders can never be deleted or renamed, whatever their editability; every other
  ''' folder follows IsEditable.
  ''' </summary>
  Private Function SetFolderMenuProperties(oFolder As CSymbolListFolder) As Boolean

    mnuFolder_NewFolder.Enabled = True

    If oFolder.IsPairTraderFolder Then
      mnuFolder_DeleteFolder.Enabled = False
      mnuFolder_RenameFolder.Enabled = False
    Else
      mnuFolder_DeleteFolder.Enabled = oFolder.IsEditable
      mnuFolder_RenameFolder.Enabled = oFolder.IsEditable
    End If

    ' Visibility depends on the folder type, but Enabled depends on the security right alone.
    mnuFolder_AddGroupList.Visible = oFolder.IsCustomGroupFolder
    ' Factor in security
    mnuFolder_AddGroupList.Enabled = (goSecurity.AuthorizedGroupTrader)


    mnuFolder_AddScanList.Visible = (oFolder.IsOmniScanFolder)
    ' Scan lists can be added only to folders that are both editable and user folders.
    mnuFolder_AddScanList.Enabled = (oFolder.IsEditable AndAlso oFolder.IsUserFolder)

    mnuFolder_AddPairTrader.Visible = (oFolder.IsPairTraderFolder)
    mnuFolder_AddPairTrader.Enabled = (oFolder.IsPairTraderFolder AndAlso goSecurity.AuthorizedPairTrader)

    mnuFolder_AddStaticList.Visible = (oFolder.IsStaticFolder)
    ' Supports adding static lists which are not editable e.g Yield Curve
    mnuFolder_AddStaticList.Enabled = True

    Return True

  End Function

  ''' <summary>
  ''' Creates a folder, moves the selected list into it, then starts a rename of the new folder.
  ''' IsProcessing blocks re-entry while the tree is being rebuilt.
  ''' </summary>
  Private Sub MoveListToNewFolder()

    If IsProcessing Then Exit Sub

    Dim oNode As CNSTreeNodeSymbolList
    ' DirectCast throws if the selected node is not a list node, so this runs only while a list is
    ' selected.
    oNode = DirectCast(moTreeView.SelectedNode, CNSTreeNodeSymbolList)

    Dim oNewFolder As CSymbolListFolder = goSymbolListManager.AddFolder(Nothing)
    If oNewFolder IsNot Nothing Then
      ' The manager move happens first; the tree changes only if it succeeds, so the tree never
      ' shows a move the manager refused.
      If goSymbolListManager.MoveList(SelectedList, oNewFolder.FolderID) Then
        IsProcessing = True

        moTreeView.BeginUpdate()
        Dim oFolderNode As TreeNode = AddTreeNode_Folder(moTreeView.Nodes, oNewFolder, 0, 0)
        ' A TreeNode can belong to only one collection, so it must be removed from its old parent
        ' before being added under the new folder.
        oNode.Remove()
        oFolderNode.Nodes.Add(oNode)
        oFolderNode.Expand()

        RaiseEvent FolderAdded(oNewFolder.FolderID)

        ' The new folder node is selected so that the rename below acts on it. IsProcessing is
        ' cleared before the rename starts.
        moTreeView.SelectedNode = oFolderNode
        ctlNSTreeview.RefreshSymbolCount(True)
        ctlNSTreeview.EnsureSelectedNodeVisible(0)
        moTreeView.EndUpdate()
        IsProcessing = False

        'start renaming
        OnRenameFolder(Nothing, Nothing)

      End If
    End If

  End Sub

  ''' <summary>
  ''' Moves the selected list under an existing folder. The folder node is found among the top-level
  ''' tree nodes by a case-insensitive match of its text to the folder name, not by ID.
  ''' </summary>
  Private Sub MoveListToFolder(ByVal oNewFolder As CSymbolListFolder)

    If IsProcessing Then Exit Sub

    Dim oNode As CNSTreeNodeSymbolList
    Dim oTargetFolderNode As TreeNode = Nothing
    oNode = DirectCast(moTreeView.SelectedNode, CNSTreeNodeSymbolList)

    Dim oFolderNode As TreeNode

    ' Only root nodes are searched, so a folder nested under another node is not found and the
    ' move is reported as failed.
    For Each oFolderNode In moTreeView.Nodes
      If TypeOf oFolderNode Is CNSTreeNodeFolder AndAlso _
          String.Compare(oFolderNode.Text, oNewFolder.FolderName, True) = 0 Then
        oTargetFolderNode = oFolderNode
        Exit For
      End If
    Next

    ' AndAlso skips the manager move when no matching node exists, so the data and the tree stay
    ' in step; either failure shows the same message.
    If Not oTargetFolderNode Is Nothing AndAlso goSymbolListManager.MoveList(SelectedList, oNewFolder.FolderID) Then
      IsProcessing = True

      oNode.Remove()
      oTargetFolderNode.Nodes.Add(oNode)
      oTargetFolderNode.Expand()
      moTreeView.SelectedNode = oNode

      ctlNSTreeview.RefreshSymbolCount(True)
      ctlNSTreeview.EnsureSelectedNodeVisible(oNode.Index)

      IsProcessing = False

      oFolderNode = Nothing
      oTargetFolderNode = Nothing
      oNode = Nothing
    Else
      NSMsgBox("Unable to move the list to the designated folder.", MsgBoxStyle.Exclamation, "OmniScan")
    End If

  End Sub

  ''' <summary>
  ''' Rebuilds the rule view from SelectedList.CriteriaRules, one row per rule in collection order.
  ''' The index-based delete and move code depends on that order. The columns are rule, symbol,
  ''' timeframe and symbol count. With no selected list, the view is left empty.
  ''' </summary>
  Private Sub PopulateCriteriaRules()

    Dim oItem As ListViewItem
    Dim oRule As CCriteriaRule

    lvCriteriaRules.BeginUpdate()
    lvCriteriaRules.Items.Clear()
    If SelectedList IsNot Nothing Then

      For Each oRule In SelectedList.CriteriaRules

        ' Named rules show their name in the first column; all others show their rule text.
        If oRule.IsNamed Then
          oItem = lvCriteriaRules.Items.Add(oRule.Name)
        Else
          oItem = lvCriteriaRules.Items.Add(oRule.RuleDisplayText)
        End If
        oItem.SubItems.Add(oRule.SymbolDisplay)
        oItem.SubItems.Add(oRule.Timeframe.ShortDescriptionTL)
        oItem.SubItems.Add(oRule.SymbolCountText)

      Next oRule
    End If

    lvCriteriaRules.EndUpdate()

    oRule = Nothing
    oItem = Nothing

  End Sub

  ''' <summary>
  ''' Adds a blank rule of the given pending type and selects its row. Returns False when no list is
  ''' selected, and also when the exception filter catches an error, since the function then ends
  ''' without a Return.
  ''' </summary>
  Private Function OnAddCriteriaRule(ByVal nCriteriaRuleTypeTemp As enuCriteriaRuleType) As Boolean

    Dim oItem As ListViewItem
    Dim oCriteriaRule As CCriteriaRule
    Dim sKey As String = String.Empty

    Try

      If (Me.SelectedList Is Nothing) Then
        Return False
      End If

      Cursor.Current = Cursors.WaitCursor

      lvCriteriaRules.BeginUpdate()

      ' Clears the selection so that only the new or reused blank row ends up selected.
      For Each oItem In lvCriteriaRules.Items
        oItem.Selected = False
      Next

      ' This code below was added to take care of a previous bug
      ' when a criteria user pressed Save changes without saving.
      ' Leasing a Blank produced rules with no rule text, and caused
      ' delays in the performance of OmniScan. The missing rule text
      ' destroyed the formula for Yield Curve type formula.
      If (Me.SelectedList.LastCriteriaRule IsNot Nothing AndAlso _
          Me.SelectedList.LastCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank) Then

        ' Only one trailing blank rule is kept: a second add reuses it, records the new pending
        ' type and selects the last row. This assumes the last row belongs to the last rule.
        Me.SelectedList.LastCriteriaRule.CriteriaRuleTypeTemp = nCriteriaRuleTypeTemp

        ' Select highlight the blank item
        lvCriteriaRules.Items(lvCriteriaRules.Items.Count - 1).Selected = True

        lvCriteriaRules.EndUpdate()

        Cursor.Current = Cursors.Default

        Return True

      End If

      ' The blank rule goes to the list of the selected tree node, which is expected to be the
      ' same list as SelectedList.
      oCriteriaRule = goSymbolListManager.AddBlankRule(DirectCast(moTreeView.SelectedNode, CNSTreeNodeSymbolList).SymbolList)

      oCriteriaRule.CriteriaRuleTypeTemp = nCriteriaRuleTypeTemp

      oItem = lvCriteriaRules.Items.Add(oCriteriaRule.RuleDisplayText)
      oItem.SubItems.Add(oCriteriaRule.SymbolDisplay)
      oItem.SubItems.Add(oCriteriaRule.Timeframe.ToString)
      ' A new rule has not been evaluated yet, so its symbol count starts at zero.
      oItem.SubItems.Add("0")

      lvCriteriaRules.Focus()
      lvCriteriaRules.Items(lvCriteriaRules.Items.Count - 1).Selected = True

      lvCriteriaRules.EndUpdate()

      Cursor.Current = Cursors.Default

      Return True

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      ' Reached only when FilterNativeException accepts the exception; other exceptions pass
      ' through to the caller. The native details, as left in sKey by the filter, are appended to
      ' the logged stack trace.
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Function

  ''' <summary>
  ''' Sends the rule to the editor matching its type. Other rule types are ignored.
  ''' </summary>
  Public Sub OnEditCriteriaRule(ByVal oCriteriaRule As CCriteriaRule)

    Dim sKey As String = String.Empty

    Try

      Select Case (oCriteriaRule.CriteriaRuleType)
        Case enuCriteriaRuleType.enuTechnicalFormula

          OnEditTechnicalRule(oCriteriaRule)

        Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly, enuCriteriaRuleType.enuFundamentalRangeLowerOnly, enuCriteriaRuleType.enuFundamentalRangeBoth

          OnEditFundamentalRule(oCriteriaRule)

        Case enuCriteriaRuleType.enuBlank

          ' A blank rule has no type yet, so the pending type set when it was added decides the
          ' editor; any pending type other than technical opens the fundamental editor.
          If (oCriteriaRule.CriteriaRuleTypeTemp = enuCriteriaRuleType.enuTechnicalFormula) Then
            OnEditTechnicalRule(oCriteriaRule)
          Else
            OnEditFundamentalRule(oCriteriaRule)
          End If

      End Select

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Sub

  ''' <summary>
  ''' A new formula builder is created for each edit and disposed afterwards. oCriteriaRule is
  ''' ByRef, so the caller's variable can be replaced with SelectedRule after the dialog closes.
  ''' </summary>
  Public Sub OnEditTechnicalRule(ByRef oCriteriaRule As CCriteriaRule)

    Dim sKey As String = String.Empty

    Dim nAppWindow As IntPtr

    Try

      mfrmTechFormulaEditor = New frmFormulaBuilder

      ' In server-scan mode, the builder is given the list timeframes and the rule's timeframe and
      ' session settings; otherwise it gets a plain initialization.
      If gbServerScans Then
        mfrmTechFormulaEditor.InitializeWithTimeframes("MarketScans Formula Builder", "", True, moListTimeframes, oCriteriaRule.Timeframe,
                                                       oCriteriaRule.UseCurrentSessionOnly, oCriteriaRule.TradingSession, Editor.Enums.UserType.Expert)
      Else
        mfrmTechFormulaEditor.Initialize("OmniScan Formula Builder", "", True, False, Editor.Enums.UserType.Expert)
      End If


      With mfrmTechFormulaEditor

        .ChangeToRegularUI()

        .ShowSymbolButton = True
        .ShowSaveToLibraryButton = True
        ' A blank rule opens with an empty formula rather than its stored text.
        .FormulaText = CType(IIf(oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuBlank, "", oCriteriaRule.RuleText), String)
        .Description = oCriteriaRule.Description

        .Symbol = oCriteriaRule.Symbol
        ' The editor gets a new CPeriod built from the rule's periodicity and compression, not the
        ' rule's own Timeframe object.
        .Timeframe = New CPeriod(oCriteriaRule.Timeframe.Periodicity, oCriteriaRule.Timeframe.Compression)

        .AddBuildingBlocks(moCriteriaLibrary.GetTechnicalBlocks())

        Try

          ' gnAppWindow points at the dialog while it is shown; Finally restores the previous
          ' handle even if ShowDialog throws.
          nAppWindow = gnAppWindow
          gnAppWindow = mfrmTechFormulaEditor.Handle

          .ShowDialog()

        Finally

          gnAppWindow = nAppWindow

        End Try

      End With


      ' After editing, the caller's reference follows the current selection, where there is one.
      If SelectedRule IsNot Nothing Then
        oCriteriaRule = SelectedRule
      End If

      mfrmTechFormulaEditor.Dispose()
      mfrmTechFormulaEditor = Nothing

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Sub

  ''' <summary>
  ''' Unlike the formula builder, this editor is created once, kept in mfrmFundamentalEditor and
  ''' re-initialized with the rule on every call.
  ''' </summary>
  Public Sub OnEditFundamentalRule(ByVal oCriteriaRule As CCriteriaRule)

    Dim sKey As String = String.Empty

    Dim nAppWindow As IntPtr

    Try

      If (mfrmFundamentalEditor Is Nothing) Then
        mfrmFundamentalEditor = New frmFundamentalRuleEditor
      End If

      With mfrmFundamentalEditor

        .Initialize(oCriteriaRule, False)

        Try

          nAppWindow = gnAppWindow
          gnAppWindow = mfrmFundamentalEditor.Handle

          .ShowDialog()

        Finally

          gnAppWindow = nAppWindow

        End Try

      End With

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Sub

  ''' <summary>
  ''' Deletes every selected row and its rule, then re-analyzes the list, rebuilds the rows,
  ''' refreshes counts, marks user lists as changed and raises ListRecalculated.
  ''' </summary>
  Private Sub OnDeleteCriteriaRule()

    Dim sKey As String = String.Empty
    Dim nIdx As Integer
    Dim sErrorMessage As String

    Try

      goMouse.Busy()

      Cursor.Current = Cursors.WaitCursor

      If (Me.SelectedList IsNot Nothing) Then

        lvCriteriaRules.BeginUpdate()

        ' for deleting, traverse list in reverse order
        For nIdx = lvCriteriaRules.Items.Count - 1 To 0 Step -1
          ' Going from the end down keeps unvisited indexes valid. With rows 0 to 4 and rows 1 and
          ' 3 selected, row 3 is deleted first, so row 1 is still index 1; deleting upward would
          ' shift row 3 to index 2.
          If (lvCriteriaRules.Items(nIdx).Selected) Then
            ' The row index is used as the rule index, which relies on rows matching the rule
            ' order.
            goSymbolListManager.DeleteRule(Me.SelectedList, nIdx)
            lvCriteriaRules.Items(nIdx).Remove()
          End If
        Next nIdx

        ' Recalc the list to update the occurence #'s
        If (Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, True, sErrorMessage)) Then
          DisplayCompileErrors(sErrorMessage)
        End If

        ' Will want to update the Symbol count, in case there are 
        ' records with a specific occurence # and the specific 
        ' occurence record is being deleted.
        PopulateCriteriaRules()
        ctlNSTreeview.RefreshSymbolCount(False)
        ' Or keeps the flag set once any user list has changed.
        mbUserListsChanged = mbUserListsChanged Or Me.SelectedList.IsUserList
        SaveScanSortValues(Me.SelectedList)
        RaiseEvent ListRecalculated(SelectedList.ListID)
        lvCriteriaRules.EndUpdate()

      End If

      Cursor.Current = Cursors.Default

      goMouse.Done()

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Sub

  ''' <summary>
  ''' Moves each selected rule up one place, keeping a selected block together. Example: rows A, B,
  ''' C, D with B and C selected. At index 1, B swaps with A, giving B, A, C, D. At index 2, C swaps
  ''' with the now unselected A, giving B, C, A, D, and nFirstSelIdx becomes 0.
  ''' </summary>
  Private Sub OnMoveCriteriaRuleUp()

    Dim sKey As String = String.Empty
    Dim nIdx As Integer
    Dim sErrorMessage As String

    Dim sSaveColumn0 As String
    Dim sSaveColumn1 As String
    Dim sSaveColumn2 As String

    Try

      Dim bDone As Boolean = False
      ' Starts past the last row so that the first move sets it; later moves have larger indexes
      ' and leave it unchanged.
      Dim nFirstSelIdx As Integer = lvCriteriaRules.Items.Count

      goMouse.Busy()

      Cursor.Current = Cursors.WaitCursor

      If (Me.SelectedList IsNot Nothing AndAlso lvCriteriaRules.SelectedItems.Count > 0) Then
        lvCriteriaRules.BeginUpdate()

        ' start with the second item, as there is no where up for the first item
        For nIdx = 1 To lvCriteriaRules.Items.Count - 1

          ' Row nIdx is checked against SelectedList.CriteriaRules at the same index, so the
          ' list view must hold exactly one row per rule, in rule order. Blank rules never move
          ' up, and the beep is given only when the blank row is the single selection.
          If (SelectedList.CriteriaRules.Item(nIdx).CriteriaRuleType = enuCriteriaRuleType.enuBlank) Then
            ' Blank rules stay in place; the beep is given only when the blank row is the single
            ' selection.
            If (lvCriteriaRules.SelectedItems.Count = 1 AndAlso lvCriteriaRules.Items(nIdx).Selected) Then
              Beep()
            End If
            Continue For
          End If

          ' if this node is selected but the above node is not selected, move the node and
          ' set the selection on the above node
          If (lvCriteriaRules.Items(nIdx).Selected AndAlso _
              Not lvCriteriaRules.Items(nIdx - 1).Selected) Then

            ' Only the texts of rule and symbol columns are swapped after the manager moves the
            ' rule. The timeframe cells of both rows are blanked and filled again by
            ' RefreshCriteriaRuleDisplay.
            If (goSymbolListManager.MoveRuleUp(Me.SelectedList, nIdx)) Then

              ' do the actual move
              sSaveColumn0 = lvCriteriaRules.Items(nIdx).SubItems(0).Text
              sSaveColumn1 = lvCriteriaRules.Items(nIdx).SubItems(1).Text
              sSaveColumn2 = lvCriteriaRules.Items(nIdx).SubItems(2).Text

              lvCriteriaRules.Items(nIdx).SubItems(0).Text = lvCriteriaRules.Items(nIdx - 1).SubItems(0).Text
              lvCriteriaRules.Items(nIdx).SubItems(1).Text = lvCriteriaRules.Items(nIdx - 1).SubItems(1).Text
              'We dont want to transfer the TF

              lvCriteriaRules.Items(nIdx - 1).SubItems(0).Text = sSaveColumn0
              lvCriteriaRules.Items(nIdx - 1).SubItems(1).Text = sSaveColumn1
              'We dont want to transfer the TF

              lvCriteriaRules.Items(nIdx).SubItems(2).Text = ""
              lvCriteriaRules.Items(nIdx - 1).SubItems(2).Text = ""

              ' get the selection right
              lvCriteriaRules.Items(nIdx).Selected = False
              lvCriteriaRules.Items(nIdx - 1).Selected = True

              If (nIdx < nFirstSelIdx) Then
                nFirstSelIdx = nIdx - 1
              End If

              bDone = True

            End If

          End If
        Next nIdx

        ' Clear out the occurance column of the selected items.
        ' The symbol list wil have to be recalculated.
        For nIdx = nFirstSelIdx To lvCriteriaRules.Items.Count - 1
          ' Counts from the first moved position down are no longer valid until the list is
          ' analyzed again, so they are cleared.
          lvCriteriaRules.Items(nIdx).SubItems(3).Text = ""
        Next nIdx

        lvCriteriaRules.EndUpdate()

        ' Analysis, script update and refresh run only if at least one rule actually moved.
        If (bDone) Then

          If (Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, True, sErrorMessage)) Then
            DisplayCompileErrors(sErrorMessage)
          End If
          goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)

          ctlNSTreeview.RefreshSymbolCount(False)

          RefreshCriteriaRuleDisplay()
          lvCriteriaRules.Focus()

        End If

      End If

      Cursor.Current = Cursors.Default

      goMouse.Done()

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Sub

  ''' <summary>
  ''' Mirror of the move-up logic. It scans from the second-to-last row upward, so the lowest
  ''' selected row moves first and a selected block below it moves as one.
  ''' </summary>
  Private Sub OnMoveCriteriaRuleDown()

    Dim sKey As String = String.Empty
    Dim nIdx As Integer
    Dim sErrorMessage As String

    Dim sSaveColumn0 As String
    Dim sSaveColumn1 As String
    Dim sSaveColumn2 As String

    Try

      Dim bDone As Boolean = False
      Dim nFirstSelIdx As Integer = lvCriteriaRules.Items.Count

      goMouse.Busy()

      Cursor.Current = Cursors.WaitCursor

      If (Me.SelectedList IsNot Nothing AndAlso lvCriteriaRules.SelectedItems.Count > 0) Then
        lvCriteriaRules.BeginUpdate()

        ' A row never moves below a blank rule, and it does not move when the row below is also
        ' selected.
        For nIdx = lvCriteriaRules.Items.Count - 2 To 0 Step -1

          ' if this node is selected but the below node is not, move the below node up leaving free space that
          ' floats down
          If (lvCriteriaRules.Items(nIdx).Selected AndAlso _
              Not lvCriteriaRules.Items(nIdx + 1).Selected AndAlso _
              SelectedList.CriteriaRules.Item(nIdx + 1).CriteriaRuleType <> enuCriteriaRuleType.enuBlank) Then

            ' After the manager move, the rule and symbol texts are swapped between the two rows;
            ' the timeframe cells are left as they are.
            If (goSymbolListManager.MoveRuleDown(Me.SelectedList, nIdx)) Then

              ' do the actual move
              sSaveColumn0 = lvCriteriaRules.Items(nIdx).SubItems(0).Text
              sSaveColumn1 = lvCriteriaRules.Items(nIdx).SubItems(1).Text
              sSaveColumn2 = lvCriteriaRules.Items(nIdx).SubItems(2).Text

              lvCriteriaRules.Items(nIdx).SubItems(0).Text = lvCriteriaRules.Items(nIdx + 1).SubItems(0).Text
              lvCriteriaRules.Items(nIdx).SubItems(1).Text = lvCriteriaRules.Items(nIdx + 1).SubItems(1).Text
              'We DONT want to move the TimeFrame
              lvCriteriaRules.Items(nIdx + 1).SubItems(0).Text = sSaveColumn0
              lvCriteriaRules.Items(nIdx + 1).SubItems(1).Text = sSaveColumn1
              'We DONT want to move the TimeFrame

              ' get the selection right
              lvCriteriaRules.Items(nIdx).Selected = False
              lvCriteriaRules.Items(nIdx + 1).Selected = True

              ' Here the lowest row touched is nIdx itself, which now holds the row that moved up.
              If (nIdx < nFirstSelIdx) Then
                nFirstSelIdx = nIdx
              End If

              bDone = True

            End If

          End If
        Next nIdx

        ' Clear out the occurance column of the selected items.
        ' The symbol list wil have to be recalculated.
        For nIdx = nFirstSelIdx To lvCriteriaRules.Items.Count - 1
          lvCriteriaRules.Items(nIdx).SubItems(3).Text = ""
        Next nIdx

        lvCriteriaRules.EndUpdate()

        ' As with move up, the list is analyzed again and the view refreshed only when something
        ' moved; the cleared count cells are filled again by that refresh.
        If (bDone) Then

          If (Not goSymbolListManager.AnalyzeList(Me.SelectedList, True, True, sErrorMessage)) Then
            DisplayCompileErrors(sErrorMessage)
          End If
          goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)

          ctlNSTreeview.RefreshSymbolCount(False)

          RefreshCriteriaRuleDisplay()
          lvCriteriaRules.Focus()

        End If

      End If

      Cursor.Current = Cursors.Default

      goMouse.Done()

    Catch Exception As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sKey)
      LogError(Exception, Err.Number, Err.Description, Exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sKey, False)
    End Try

  End Sub
#End Region
End Class
