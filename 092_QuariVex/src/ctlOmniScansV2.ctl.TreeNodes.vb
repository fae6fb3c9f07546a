' Builds and maintains a tree of symbol-list folders and lists for this control, filtered by the
' current timeframe filter, and lets callers select, check or locate nodes in it.
' SetTimeframeFilter stores the filter in mnTimeframeFilter and moSelectedTimeframe, and once the
' control is initialized rebuilds the tree through InitializeSymbolLists, AddFolderNodes,
' AddListNodes and the AddTreeNode_ helpers, all of which read those two fields. SetSelectedList,
' SetSelectedListByName and CheckList walk the top-level folder nodes and recurse through nested
' list nodes to the first match, so the tree must be built before they are called.
' FindStaticFolderNode, FindGroupsFolderNode and FindFirstEditableFolderNode choose a target
' folder node and insert one at the top of the tree when none exists. The Add…/Remove… handler
' methods wire the list, folder and button menu clicks to their handlers in pairs.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports QuariVex.CCodeGenerator

Partial Public Class ctlOmniScansV2
   Inherits ZenveLor.ctlVB6UserControlBase

   ''' <summary>
   ''' Reports mbIsInitialized; the selection, check and filter methods below test it to avoid
   ''' touching the tree before it has been built.
   ''' </summary>
   Public ReadOnly Property IsInitialized() As Boolean
      Get 'IsInitialized
         Dim sNativeInfo As String = String.Empty
         Try
            Return mbIsInitialized
         Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The filter runs before the stack unwinds, so it can read
            ' Marshal.GetExceptionPointers and fill sNativeInfo; only exceptions it accepts are
            ' logged here, and any others propagate to the caller. Returning Nothing from a
            ' Boolean getter yields False.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            Return Nothing
         End Try

      End Get
   End Property

   ''' <summary>
   ''' Exposes the designer's ctlNSTreeview field; the setter replaces that field, and the code
   ''' below then uses the new instance.
   ''' </summary>
   Public Property NSTreeviewCtrl() As ctlNSTreeview
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return Me.ctlNSTreeview
         Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            Return Nothing
         End Try
      End Get
      Set(ByVal Value As ctlNSTreeview)
         Me.ctlNSTreeview = Value
      End Set
   End Property

   ''' <summary>
   ''' Returns the model list behind the selected node, or Nothing when nothing is selected or the
   ''' selection is a folder or any node other than a symbol-list node.
   ''' </summary>
   Private ReadOnly Property SelectedList() As CSymbolList
      Get
         If moTreeView.SelectedNode IsNot Nothing Then
            If TypeOf moTreeView.SelectedNode Is CNSTreeNodeSymbolList Then
               Return CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList).SymbolList
            End If
         End If
         Return Nothing
      End Get
   End Property
    ''' <summary>
    ''' Counterpart of SelectedList for folder nodes; it is Nothing whenever a list node is
    ''' selected, so at most one of the two is non-Nothing at a time.
    ''' </summary>
    Private ReadOnly Property SelectedFolder() As CSymbolListFolder
        Get
            If moTreeView.SelectedNode IsNot Nothing Then
                If TypeOf moTreeView.SelectedNode Is CNSTreeNodeFolder Then
                    Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder).Folder
                End If
            End If
            Return Nothing
            End Get
    End Property
    ''' <summary>
    ''' Yields a rule only when a list is selected and exactly one row of lvCriteriaRules is
    ''' selected; the row index is used directly as the index into the list's CriteriaRules.
    ''' </summary>
    Private ReadOnly Property SelectedRule() As CCriteriaRule
        Get
            If SelectedList IsNot Nothing Then
                If lvCriteriaRules.SelectedIndices.Count = 1 Then
                    ' Guards against a view row with no matching rule, e.g. with 2 rules and row
                    ' index 2 selected, the result is Nothing rather than an out-of-range access.
                    If lvCriteriaRules.SelectedIndices(0) < SelectedList.CriteriaRules.Count Then
                        Return SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0))
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

   ''' <summary>
   ''' Default indexer over masFundamentalFields; an index at or past the end yields an empty string
   ''' instead of an exception, e.g. with 3 fields, index 3 returns "".
   ''' </summary>
   Default Friend ReadOnly Property FundamentalFields(ByVal nIndex As Integer) As String
      Get
         If nIndex < masFundamentalFields.Count Then
            Return Convert.ToString(masFundamentalFields.Item(nIndex))
         Else
            Return ""
         End If
      End Get
   End Property

   Private Property IsProcessing() As Boolean
      Get
         Return mbIsProcessing
      End Get
      Set(ByVal Value As Boolean)
         mbIsProcessing = Value
      End Set
   End Property
   ''' <summary>
   ''' Initializes the symbol lists into the treeview. May be called after the control is loaded, and more than once.
   ''' </summary>
   ''' <remarks>InitializeSymbolLists() must be called not as part of the 
   ''' usercontrol's activate event because e.g. in the user input wizard 
   ''' for EPS symbols it can be troublesome. Example: 
   ''' 1) the user pops up the user input wizard, 
   '''    which pops up the OmniListScan selection form
   ''' 2) the user goes through the user input wizard until the last step
   ''' 3) the last step pops up a message and the exact same OmniListScan selection form, 
   '''    which immediately gets activated (even though it doesn't become visible 
   '''    for the user, it gets activated in the background, hidden under the other form), 
   '''    which triggers the ctlOmniScansV2_A_Activate() event, which calls InitializeSymbolLists(), 
   '''    and since we are in the middle of the user input wizard for EPS Symbols (step 2), 
   '''    it gets confused and start processing it with the wrong symbolListCRF90-14, 
   '''    as a result it actually processes the OmniListScanCRF90_14 and generates 
   '''    symlistrules records for the new symbols</remarks>
   Friend Sub InitializeSymbolLists()
      ' Rebuilds every node from goSymbolListManager first, so the symbol-count refresh that
      ' follows runs over the new nodes.
      AddTreeViewNodes()
      ctlNSTreeview.RefreshSymbolCount(True)
   End Sub
   ''' <summary>
   ''' If this OmniListScan is used for a user-specific timeframe filter (such as to analyze only quarterly lists for user queries, 
   ''' or to make quarterly graphical analysis for a given zoom of the chart), 
   ''' this property of type enuTimeFrameFilter should be set).
   ''' </summary>
   Public Overloads Sub SetTimeframeFilter(ByVal nFilter As enuTimeframeFilter, ByVal oTimeframe As VelnoMex.CPeriod)
      Dim sNativeInfo As String = String.Empty
      Try
         ' Before initialization the filter is only stored; the first tree build then reads these
         ' fields, so no rebuild is needed yet.
         If IsInitialized = False Then
            mnTimeframeFilter = nFilter
            moSelectedTimeframe = oTimeframe
            Exit Sub
         End If

         ' Skips the costly rebuild only when both the old and the new filter are enuSpecific and
         ' the two periods compare equal; e.g. passing the same non-specific filter twice still
         ' rebuilds, as does an enuSpecific filter with a Nothing period on either side.
         If mnTimeframeFilter = nFilter AndAlso mnTimeframeFilter = enuTimeframeFilter.enuSpecific Then
            If moSelectedTimeframe IsNot Nothing AndAlso oTimeframe IsNot Nothing AndAlso
                  (moSelectedTimeframe.CompareTo(oTimeframe) = 0) Then
               Exit Sub
            End If
         End If
         mnTimeframeFilter = nFilter
         moSelectedTimeframe = oTimeframe

         ' The tree is hidden during the rebuild and made visible again in the Finally block, so
         ' it reappears even if building throws; LoadingTreeview is cleared only when the rebuild
         ' completes normally.
         ctlNSTreeview.Visible = False

         Try
            ctlNSTreeview.LoadingTreeview = True

            InitializeSymbolLists()

            ctlNSTreeview.LoadingTreeview = False
         Finally
            ctlNSTreeview.Visible = True
         End Try

      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
  ''' Selects the lists in the treeview given the ListID, may be called when the control is loaded, and should call 
   ''' InitializeSymbolLists() first (the latter may be called by the user after the control is loaded)
   ''' </summary>
   Public Sub SetSelectedList(ByVal sSymbolListID As String)
      Dim sNativeInfo As String = String.Empty
      Try
         ' Both guards return silently, so a call made while selection is suspended or before the
         ' tree exists selects nothing and reports nothing.
         If mbSuspendSetSelectedList Then
            Exit Sub
         End If
         If IsInitialized = False Then
            Exit Sub
         End If

         ' The treeview is reset before the search starts, whether or not a matching list is then
         ' found.
         ctlNSTreeview.ResetTreeview()

         ' Only top-level folder nodes are searched; lists are found beneath them through
         ' recursion, and the loop stops at the first match, so a duplicate ListID deeper in the
         ' tree is never selected.
         For Each oNode As TreeNode In moTreeView.Nodes
            If TypeOf oNode Is CNSTreeNodeFolder Then
               If FindSymbolListNode(oNode.Nodes, sSymbolListID) = True Then
                  Me.Focus()  'This causes the control to receive focus, which in turn causes the activate event to set focus to 
                  ' the treeview control.
                  Exit For
               End If
            End If
         Next

      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub
   ''' <summary>
   ''' Same flow as SetSelectedList, but it matches on list name, ignoring case, so the first list
   ''' in tree order with that name wins.
   ''' </summary>
   Public Sub SetSelectedListByName(ByVal sSymbolListName As String)
      Dim sNativeInfo As String = String.Empty
      Try
         If mbSuspendSetSelectedList Then
            Exit Sub
         End If
         If IsInitialized = False Then
            Exit Sub
         End If

         ctlNSTreeview.ResetTreeview()

         For Each oNode As TreeNode In moTreeView.Nodes
            If TypeOf oNode Is CNSTreeNodeFolder Then
               If FindSymbolListNodeByName(oNode.Nodes, sSymbolListName) = True Then
                  Me.Focus()  'This causes the control to receive focus, which in turn causes the activate event to set focus to 
                  ' the treeview control.
                  Exit For
               End If
            End If
         Next

      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Marks a list as analyzed by checking its node, without resetting the tree, changing the
   ''' selection or taking focus; a ListID absent from the tree changes nothing.
   ''' </summary>
   Public Sub CheckList(ByVal sSymbolListID As String)
      Dim sNativeInfo As String = String.Empty
      Try
         If mbSuspendSetSelectedList Then
            Exit Sub
         End If
         If IsInitialized = False Then
            Exit Sub
         End If

         For Each oNode As TreeNode In moTreeView.Nodes
            If TypeOf oNode Is CNSTreeNodeFolder Then
               If CheckSymbolListNode(oNode.Nodes, sSymbolListID, True) = True Then
                  Exit For
               End If
            End If
         Next

      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' This will be either checks or uncheck the treenode associated with the symbol list
   ''' </summary>
   Private Function CheckSymbolListNode(ByVal oTreeNodes As TreeNodeCollection, ByVal sSymbolListID As String, ByVal bCheck As Boolean) As Boolean
      Dim oNode As TreeNode
      Dim oCurrentNode As CNSTreeNodeSymbolList
      Dim bFound As Boolean = False

      ' Depth-first over list nodes: a node whose ListID matches is updated and the search stops;
      ' otherwise the search descends into its child nodes only when its model list has sub-lists.
      For Each oNode In oTreeNodes
         If TypeOf oNode Is CNSTreeNodeSymbolList Then
            oCurrentNode = CType(oNode, CNSTreeNodeSymbolList)
            ' The model flag IsAnalyzed, the node's Checked and CheckBoxState, and the control's
            ' drawn state are all set together so they stay consistent with each other.
            If oCurrentNode.SymbolList.ListID = sSymbolListID Then
               oCurrentNode.SymbolList.IsAnalyzed = bCheck
               oCurrentNode.Checked = bCheck
               oCurrentNode.CheckBoxState = IIf(bCheck, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked)
               oNode.Checked = bCheck
               ctlNSTreeview.SetTreeNodeState(oNode, IIf(bCheck, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked))
               bFound = True
               Exit For
            ElseIf oCurrentNode.SymbolList.Lists.Count > 0 AndAlso CheckSymbolListNode(oNode.Nodes, sSymbolListID, bCheck) = True Then
               bFound = True
               Exit For
            End If
         End If
      Next

      Return bFound
   End Function
    ''' <summary>
    ''' Selects the first list node with the given ListID, searched depth-first, and refreshes the
    ''' selected symbol count; it returns False when no node matches, and the selection is then left
    ''' as it was.
    ''' </summary>
    Private Function FindSymbolListNode(ByVal oTreeNodes As TreeNodeCollection, ByVal sSymbolListID As String) As Boolean
        Dim oNode As TreeNode
        Dim oCurrentNode As CNSTreeNodeSymbolList
        Dim bFound As Boolean = False

        For Each oNode In oTreeNodes
            If TypeOf oNode Is CNSTreeNodeSymbolList Then
                oCurrentNode = CType(oNode, CNSTreeNodeSymbolList)
                If oCurrentNode.SymbolList.ListID = sSymbolListID Then
                    moTreeView.SelectedNode = oCurrentNode
                    ctlNSTreeview.RefreshSelectedSymbolCount(False, True)
                    bFound = True
                    Exit For
                ElseIf oCurrentNode.SymbolList.Lists.Count > 0 AndAlso FindSymbolListNode(oNode.Nodes, sSymbolListID) = True Then
                    bFound = True
                    Exit For
                End If
            End If
        Next

        oCurrentNode = Nothing
        oNode = Nothing
        Return bFound

    End Function
    
    ''' <summary>
    ''' Identical walk to FindSymbolListNode but matching ListName with a case-insensitive compare,
    ''' e.g. "growth" matches "Growth".
    ''' </summary>
    Private Function FindSymbolListNodeByName(ByVal oTreeNodes As TreeNodeCollection, ByVal sSymbolListName As String) As Boolean
        Dim oNode As TreeNode
        Dim oCurrentNode As CNSTreeNodeSymbolList
        Dim bFound As Boolean = False

        For Each oNode In oTreeNodes
            If TypeOf oNode Is CNSTreeNodeSymbolList Then
                oCurrentNode = CType(oNode, CNSTreeNodeSymbolList)
                If String.Compare(oCurrentNode.SymbolList.ListName, sSymbolListName, True) = 0 Then
                    moTreeView.SelectedNode = oCurrentNode
                    ctlNSTreeview.RefreshSelectedSymbolCount(False, True)
                    bFound = True
                    Exit For
                ElseIf oCurrentNode.SymbolList.Lists.Count > 0 AndAlso FindSymbolListNodeByName(oNode.Nodes, sSymbolListName) = True Then
                    bFound = True
                    Exit For
                End If
            End If
        Next

        oCurrentNode = Nothing
        oNode = Nothing
        Return bFound
    End Function

   ''' <summary>
   ''' Waits until the string has stayed unchanged for approximately 250 milliseconds without the user typing any letter.
   ''' </summary>
   Private Sub WaitForStringToStopChanging(ByRef sSearchString As String, ByVal txtTargetTextBox As TextBox)
      ' Returns once the box text, upper-cased, has stayed the same for 50 consecutive 5 ms polls
      ' (about 250 ms); any change resets the count, and an empty text returns at once.
      ' sSearchString receives the latest upper-cased text.
      Dim nLoopCount As Integer = 0
      Do Until nLoopCount >= 50
         System.Threading.Thread.Sleep(5)
         Application.DoEvents()

         ' DoEvents above lets keystrokes reach the textbox while waiting, which is how a change
         ' can be seen here at all.
         If sSearchString <> txtTargetTextBox.Text.ToUpper Then
            sSearchString = txtTargetTextBox.Text.ToUpper
            nLoopCount = 0
         Else
            nLoopCount += 1
         End If
         If sSearchString.Length = 0 Then
            Exit Sub
         End If
      Loop
   End Sub

    ''' <summary>
    ''' Returns True when the selection is a static or OmniVest folder (bIsList set False) or a
    ''' static list (bIsList set True); for a non-static folder or no selection it returns False and
    ''' leaves bIsList unchanged.
    ''' </summary>
    Private Function IsSelectedNodeStatic(ByRef bIsList As Boolean) As Boolean
        Dim oSelectedFolder As CSymbolListFolder
        Dim oStaticFolder As CSymbolListFolder

        oSelectedFolder = SelectedFolder
        oStaticFolder = goSymbolListManager.GetMySymbolsFolder(Nothing)

        If oSelectedFolder IsNot Nothing Then
            If oSelectedFolder.IsStaticFolder OrElse oSelectedFolder.IsOmniVestFolder Then
                bIsList = False
                Return True
            End If
        ElseIf SelectedList IsNot Nothing Then
            ' A selected list sets bIsList True even when the list is not static and the function
            ' returns False.
            bIsList = True
            Return SelectedList.IsStatic
        End If

        Return False
    End Function

   ''' <summary>
   ''' Resolves the folder node that receives static lists: the selected static folder, or the
   ''' parent of a selected static list, and otherwise the top-level node whose folder compares
   ''' equal to the My Symbols folder.
   ''' </summary>
   Private Function FindStaticFolderNode() As CNSTreeNodeFolder
      Dim oStaticFolder As CSymbolListFolder
      Dim oCurFolder As CNSTreeNodeFolder
      Dim oTargetFolder As CNSTreeNodeFolder
      Dim bIsAList As Boolean

      oStaticFolder = goSymbolListManager.GetMySymbolsFolder(Nothing)
      oCurFolder = Nothing
      oTargetFolder = Nothing

      If IsSelectedNodeStatic(bIsAList) = True Then
         If bIsAList Then
            Return CType(moTreeView.SelectedNode.Parent, CNSTreeNodeFolder)
         Else
            Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder)
         End If
      ElseIf oTargetFolder Is Nothing Then
         ' Each top-level node is cast to CNSTreeNodeFolder, so this loop relies on the tree's
         ' root holding only folder nodes.
         For Each oCurFolder In moTreeView.Nodes
            If oCurFolder.Folder.CompareTo(oStaticFolder) = 0 Then
               Return oCurFolder
            End If
         Next oCurFolder
         ' When the My Symbols folder has no node, one is inserted at the top of the tree and
         ' returned, so the function never returns Nothing on this path.
         Return AddTreeNode_Folder(moTreeView.Nodes, oStaticFolder, 0, 0)
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Same lookup as FindStaticFolderNode but for the My Groups folder; the selected-node branch
   ''' still uses IsSelectedNodeStatic, so a selected static folder or static list is returned here
   ''' as well.
   ''' </summary>
   Private Function FindGroupsFolderNode() As CNSTreeNodeFolder
      Dim oStaticFolder As CSymbolListFolder
      Dim oCurFolder As CNSTreeNodeFolder
      Dim oTargetFolder As CNSTreeNodeFolder
      Dim bIsAList As Boolean

      oStaticFolder = goSymbolListManager.GetMyGroupsFolder(Nothing)
      oCurFolder = Nothing
      oTargetFolder = Nothing

      If IsSelectedNodeStatic(bIsAList) = True Then
         If bIsAList Then
            Return CType(moTreeView.SelectedNode.Parent, CNSTreeNodeFolder)
         Else
            Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder)
         End If
      ElseIf oTargetFolder Is Nothing Then
         For Each oCurFolder In moTreeView.Nodes
            If oCurFolder.Folder.CompareTo(oStaticFolder) = 0 Then
               Return oCurFolder
            End If
         Next oCurFolder
         Return AddTreeNode_Folder(moTreeView.Nodes, oStaticFolder, 0, 0)
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Picks the folder node where a new list should go: the selected folder, or the folder of the
   ''' selected list when bUseSelectedFolderFirst is set, if that folder is editable; otherwise the
   ''' first editable folder in manager order.
   ''' </summary>
   Private Function FindFirstEditableFolderNode(ByVal bUseSelectedFolderFirst As Boolean) As CNSTreeNodeFolder
      Dim oTargetFolder As CSymbolListFolder = Nothing
      Dim oCurFolder As CNSTreeNodeFolder = Nothing

      If bUseSelectedFolderFirst Then
         If SelectedFolder IsNot Nothing Then
            oTargetFolder = SelectedFolder
         ElseIf SelectedList IsNot Nothing Then
            oTargetFolder = goSymbolListManager.FindFolderByID(Nothing, SelectedList.FolderID)
         End If
      End If

      ' A non-editable choice is discarded and replaced by the first editable folder in
      ' goSymbolListManager.Folders.
      If oTargetFolder Is Nothing OrElse oTargetFolder.IsEditable = False Then
         For nIndex As Integer = 0 To goSymbolListManager.Folders.Count - 1
            If goSymbolListManager.Folders(nIndex).IsEditable Then
               oTargetFolder = goSymbolListManager.Folders(nIndex)
               Exit For
            End If
         Next

         ' With no editable folder at all, a new folder is created in the manager, its node is
         ' inserted at the top, and FolderAdded is raised before the node is returned.
         If oTargetFolder Is Nothing OrElse oTargetFolder.IsEditable = False Then
            'None of the folders is editable, so let's add a new one
            oTargetFolder = goSymbolListManager.AddFolder(Nothing)
            oCurFolder = AddTreeNode_Folder(moTreeView.Nodes, oTargetFolder, 0, 0)
            RaiseEvent FolderAdded(oTargetFolder.FolderID)
            Return oCurFolder
         End If
      End If

      ' The folder node is found by FolderID among the top-level nodes only; if no top-level node
      ' carries that folder, the result is Nothing.
      If oCurFolder Is Nothing Then
         For Each oCurFolder In moTreeView.Nodes
            If oCurFolder.Folder.FolderID = oTargetFolder.FolderID Then
               Return oCurFolder
            End If
         Next oCurFolder
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Saves the analyzed lists and refreshes the symbol count.
   ''' </summary>
   Sub OnFormHide()
      ' Focus moves to the tree before the analyzed lists are saved, and the symbol count is
      ' refreshed only after the save.
      Dim sNativeInfo As String = String.Empty
      Try
         ctlNSTreeview.Focus()
         goSymbolListManager.SaveAnalyzedLists()
         ctlNSTreeview.RefreshSymbolCount(False)
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Adds the tree nodes into the treeview.
   ''' </summary>
   Private Sub AddTreeViewNodes()
      AddFolderNodes(goSymbolListManager.Folders)
   End Sub

   ''' <summary>
   ''' Populates the folder nodes in the treeview.
   ''' </summary>
   Private Sub AddFolderNodes(ByVal oFolderColl As CSymbolListFolderCollection)
        ' Rebuilds the whole top level: the tree is cleared, a placeholder folder is inserted
        ' first, the qualifying folders are appended after it, and the placeholder is removed at
        ' the end.
        Dim oFolder As CSymbolListFolder
        Dim oTopLevelFolder As CNSTreeNodeFolder
        Dim oDummiesFolder As TreeNode

      ctlNSTreeview.Nodes.Clear()

      ' The fourth argument 0 is the insert position, so the placeholder always sits at index 0,
      ' which is why Nodes.Item(0) retrieves it.
      oFolder = New CSymbolListFolder("_DUMMY_FOLDER_TO_TRICK_THE_TREE_VIEW_CONTROL_")
      AddTreeNode_Folder(ctlNSTreeview.Nodes, oFolder, 0, -1)
      oDummiesFolder = ctlNSTreeview.Nodes.Item(0)

      ' Custom group folders and always-analyzed folders never get a node; every other folder is
      ' filtered by timeframe.
      For Each oFolder In oFolderColl
            If oFolder.IsCustomGroupFolder Then
                'do nothing
            ElseIf oFolder.IsAlwaysAnalyzed Then
            'do nothing - all symbols will be automatically analyzed anyway
         Else
                ' A folder is shown if it holds the current timeframe or its FolderID parses to a
                ' negative number, e.g. ID "-3" is shown even with no matching timeframe while
                ' "12" is not. OrElse means the ID is parsed only when the timeframe test fails,
                ' and a non-numeric ID then throws.
                If oFolder.ContainsTimeframe(mnTimeframeFilter, moSelectedTimeframe, False) OrElse Int64.Parse(oFolder.FolderID) < 0 Then
               ' An insert index of -1 appends, so folders keep the manager's order after the
               ' placeholder.
               oTopLevelFolder = AddTreeNode_Folder(ctlNSTreeview.Nodes, oFolder, 0, -1)
               If oFolder.Lists.Count > 0 Then
                  AddListNodes(oTopLevelFolder, oFolder.Lists)
               End If
               oTopLevelFolder.Expand()
            End If
         End If
      Next

      ' Removing the placeholder last leaves only the real folders at the top level.
      oDummiesFolder.Remove()

   End Sub

   ''' <summary>
   ''' Adds the tree nodes for the lists in the folders.
   ''' </summary>
   Private Sub AddListNodes(ByVal ParentNode As TreeNode, ByVal oListColl As CSymbolListCollection)
      ' Adds one node per list whose timeframe matches, recursing into sub-lists; a list that
      ' fails the filter is skipped together with all of its descendants.
      Dim nImageIndex As Integer
      Dim oNewNode As CNSTreeNodeSymbolList
      Dim oList As CSymbolList
      Dim eCheckBoxState As enuCheckBoxState

      For Each oList In oListColl
         If oList.ContainsTimeframe(mnTimeframeFilter, moSelectedTimeframe, False) = False Then
            Continue For
         End If
         ' Static lists raise UpdateSymbolCount with their ID as their node is built.
         If oList.IsStatic Then
            RaiseEvent UpdateSymbolCount(oList.ListID)
         End If
         ' Lists with children get the list-folder icon. IIf returns Object, and the implicit
         ' conversion back to Integer relies on Option Strict Off.
         nImageIndex = IIf(oList.HasChildren, enuIconIndex.enuLISTFOLDER, enuIconIndex.enuLIST)
                ' Always-analyzed lists get a locked checkbox whatever their IsAnalyzed value; the
                ' others mirror IsAnalyzed.
                If oList.IsAlwaysAnalyzed Then
                    eCheckBoxState = enuCheckBoxState.enuLocked
                Else
                    eCheckBoxState = IIf(oList.IsAnalyzed, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked)
                End If
         oNewNode = AddTreeNode_List(ParentNode.Nodes, oList, nImageIndex, eCheckBoxState)
         ' Recursion is driven by Lists.Count, not HasChildren, which only chooses the icon.
         If oList.Lists.Count > 0 Then
            AddListNodes(oNewNode, oList.Lists)
         End If
                ' The font reset reads nodCurrent.TreeView, so it must run after AddTreeNode_List
                ' has attached the node to the tree.
                SetChildTreeNodeProperties(oNewNode)
         ' DoEvents runs once per list, keeping the UI responsive during large builds but letting
         ' other queued events run while the tree is only partly built.
         Application.DoEvents()
      Next
   End Sub

   ''' <summary>
   ''' Populates the list into the treeview.
   ''' </summary>
   Private Function AddTreeNode_List(ByVal colNodes As TreeNodeCollection, ByVal oSymbolList As CSymbolList, ByVal nImageIndex As Integer,
            ByVal eCheckBoxState As enuCheckBoxState) As CNSTreeNodeSymbolList
      ' Wraps the model list in a node with the given icon for both normal and selected display,
      ' then sets its checkbox state on the node and in the control.
      Dim oNode As New CNSTreeNodeSymbolList(oSymbolList)

      oNode.ImageIndex = nImageIndex
      oNode.SelectedImageIndex = nImageIndex
      ' The node is added to the collection before its check state is applied, so the control
      ' already holds the node when SetTreeNodeState is called.
      colNodes.Add(oNode)
            oNode.CheckBoxState = eCheckBoxState
            ctlNSTreeview.SetTreeNodeState(oNode, eCheckBoxState)
      Return oNode
   End Function

   ''' <summary>
   ''' Populates the folder into the treeview.
   ''' </summary>
    Private Function AddTreeNode_Folder(ByVal colNodes As TreeNodeCollection, ByVal oFolder As CSymbolListFolder, _
                                        ByVal nImageIndex As Integer, ByVal nInsertIndex As Integer) As CNSTreeNodeFolder
        ' Wraps a folder in a node with the same icon for both states and places it at
        ' nInsertIndex, or appends it when the index is negative.
        Dim oNode As New CNSTreeNodeFolder(oFolder)

        oNode.ImageIndex = nImageIndex
        oNode.SelectedImageIndex = nImageIndex
        If nInsertIndex >= 0 Then
            colNodes.Insert(nInsertIndex, oNode)
        Else
            colNodes.Add(oNode)
        End If
        ' OmniVest folders get a locked checkbox and all other folders get none.
        If oFolder.IsOmniVestFolder Then
            oNode.CheckBoxState = enuCheckBoxState.enuLocked
        Else
            oNode.CheckBoxState = enuCheckBoxState.enuNone
        End If
        ' The state passed to the control is the literal 0, whatever CheckBoxState was set just
        ' above.
        ctlNSTreeview.SetTreeNodeState(oNode, 0)
        Return oNode
    End Function

   ''' <summary>
   ''' Gives the node a regular-style copy of its tree's font; the node must already be in a tree,
   ''' because TreeNode.TreeView is Nothing for a detached node.
   ''' </summary>
   Public Sub SetChildTreeNodeProperties(ByRef nodCurrent As TreeNode)
      Dim sNativeInfo As String = String.Empty
      Try
         'Reset the font
         nodCurrent.NodeFont = New Font(nodCurrent.TreeView.Font, FontStyle.Regular)
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Resets the font to regular only for list nodes at the top level of moTreeView; nodes nested
   ''' under folders or other lists are not visited.
   ''' </summary>
   Public Sub FormatNodeProperties()
      Dim sNativeInfo As String = String.Empty
      Try
            Dim nodCurrent As TreeNode

            For Each nodCurrent In moTreeView.Nodes
                If TypeOf nodCurrent Is CNSTreeNodeSymbolList Then
                    nodCurrent.NodeFont = New Font(nodCurrent.TreeView.Font, FontStyle.Regular)
                End If
            Next nodCurrent

            Exit Sub
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub


    ''' <summary>
    ''' Each AddHandler adds another subscription, so calling this twice without
    ''' RemoveListNodeEventHandlers in between makes each menu click run its handler twice.
    ''' </summary>
    Private Sub AddListMenuEventHandlers()
        AddHandler mnuList_AddScanList.Click, AddressOf OnAddScanList
        AddHandler mnuList_AddStaticList.Click, AddressOf OnAddStaticList
        AddHandler mnuList_AddGroup.Click, AddressOf OnAddGroupList
        AddHandler mnuList_DeleteList.Click, AddressOf OnDeleteList
        AddHandler mnuList_RenameList.Click, AddressOf OnRenameList
        AddHandler mnuList_Export.Click, AddressOf OnExportList
        AddHandler mnuList_Import.Click, AddressOf OnImportList
        AddHandler mnuList_BackupLists.Click, AddressOf OnBackupLists
        AddHandler mnuList_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup
        AddHandler mnuList_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
        AddHandler mnuList_ConvertToStatic.Click, AddressOf OnConvertToStatic
        AddHandler mnuList_ConvertToGroup.Click, AddressOf OnConvertToGroup
    End Sub

    ''' <summary>
    ''' Removes exactly the subscriptions made by AddListMenuEventHandlers; the order of removal
    ''' does not matter.
    ''' </summary>
    Private Sub RemoveListNodeEventHandlers()
        RemoveHandler mnuList_AddScanList.Click, AddressOf OnAddScanList
        RemoveHandler mnuList_AddStaticList.Click, AddressOf OnAddStaticList
        RemoveHandler mnuList_AddGroup.Click, AddressOf OnAddGroupList
        RemoveHandler mnuList_DeleteList.Click, AddressOf OnDeleteList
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
    ''' cmdDeleteList shares OnDeleteList with the list menu's delete item, so both paths run the
    ''' same delete logic.
    ''' </summary>
    Private Sub AddOtherEventHandlers()
        AddHandler cmdNewList.Click, AddressOf OnAddList
        AddHandler cmdDeleteList.Click, AddressOf OnDeleteList
    End Sub

    Private Sub RemoveOtherEventHandlers()
        RemoveHandler cmdNewList.Click, AddressOf OnAddList
        RemoveHandler cmdDeleteList.Click, AddressOf OnDeleteList
    End Sub

    ''' <summary>
    ''' Several folder menu items reuse the list handlers (add scan, static and group lists, backup,
    ''' restore), so those handlers must work whether a folder or a list is selected.
    ''' </summary>
    Private Sub AddFolderMenuEventHandlers()
        AddHandler mnuFolder_NewFolder.Click, AddressOf OnAddNewFolder
        AddHandler mnuFolder_DeleteFolder.Click, AddressOf OnDeleteFolder
        AddHandler mnuFolder_RenameFolder.Click, AddressOf OnRenameFolder
        AddHandler mnuFolder_AddScanList.Click, AddressOf OnAddScanList
        AddHandler mnuFolder_AddStaticList.Click, AddressOf OnAddStaticList
        AddHandler mnuFolder_AddGroupList.Click, AddressOf OnAddGroupList
        AddHandler mnuFolder_BackupLists.Click, AddressOf OnBackupLists
        AddHandler mnuFolder_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
        AddHandler mnuFolder_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup
    End Sub

End Class
