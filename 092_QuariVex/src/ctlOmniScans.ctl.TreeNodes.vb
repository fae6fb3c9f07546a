' Builds and navigates the symbol-list tree for ctlOmniScans. AddFolderNodes and AddListNodes
' rebuild the tree from goSymbolListManager's folders and lists, keeping only those that pass the
' timeframe filter held in mnTimeframeFilter and moSelectedTimeframe, which SetTimeframeFilter
' sets. The public select and check calls walk the top-level folder nodes and recurse into nested
' lists by ID or name. Private lookups find or create the folder node that new lists belong in.
' Most public members catch exceptions through a native-exception filter, log them and swallow
' them.
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports VelnoMex
Imports ZenveLor
Imports System.Linq
Imports ZenveLor.CommonConstants

Partial Public Class ctlOmniScans
    Inherits ctlVB6UserControlBase

    ''' <summary>
    ''' Reports mbIsInitialized. SetTimeframeFilter, SetSelectedList, SetSelectedListByName and
    ''' CheckList all read it to decide whether the tree may be touched yet.
    ''' </summary>
    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Dim l_ErrString = String.Empty
            ' The When filter runs before the stack unwinds, so GetExceptionPointers still
            ' describes the failing exception. When the filter accepts it, the error is logged
            ' with the native details and the getter returns its unassigned default. Exceptions
            ' the filter rejects pass on to the caller.
            Try 'ERROR ENABLED
                IsInitialized = mbIsInitialized
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Exposes the ctlNSTreeview field, through which the reset, refresh and node-state calls below
    ''' are made.
    ''' </summary>
    Public Property NSTreeviewCtrl() As ctlNSTreeview
        Get
            Dim l_ErrString = String.Empty
            Try 'ERROR ENABLED
                NSTreeviewCtrl = ctlNSTreeview
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
            End Try
        End Get
        Set(ByVal Value As ctlNSTreeview)
            ctlNSTreeview = Value
        End Set
    End Property

    Public ReadOnly Property SelectedList() As CSymbolList
        Get
            Dim l_ErrString = String.Empty
            Try 'ERROR ENABLED
                ' AndAlso tests each condition only after the previous one has passed. A missing
                ' tree, an empty selection or a selected folder node therefore gives Nothing
                ' rather than an exception.
                If (moTreeView IsNot Nothing) AndAlso (moTreeView.SelectedNode IsNot Nothing) AndAlso (TypeOf moTreeView.SelectedNode Is CNSTreeNodeSymbolList) Then
                    SelectedList = CType(moTreeView.SelectedNode, CNSTreeNodeSymbolList).SymbolList
                Else
                    SelectedList = Nothing
                End If
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SelectedListName() As String
        Get
            Dim l_ErrString = String.Empty
            Try 'ERROR ENABLED
                ' SelectedList is evaluated again on the next line and re-reads the tree selection
                ' each time. No selection, or a folder selection, yields an empty string.
                If (SelectedList Is Nothing) Then
                    SelectedListName = String.Empty
                Else
                    SelectedListName = SelectedList.ListName
                End If
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
            End Try
        End Get
    End Property

    Private ReadOnly Property SelectedFolder() As CSymbolListFolder
        Get
            ' Only folder nodes count here. When a list is selected this returns Nothing, which
            ' mirrors how SelectedList treats a selected folder.
            If (moTreeView.SelectedNode IsNot Nothing) AndAlso (TypeOf moTreeView.SelectedNode Is CNSTreeNodeFolder) Then
                Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder).Folder
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property SelectedRule() As CCriteriaRule
        Get
            ' Needs exactly one selected row, and its index must be inside the list's rules. For
            ' example, row 3 with three rules (indexes 0 to 2) gives Nothing, and so does
            ' selecting two rows.
            If (SelectedList IsNot Nothing) AndAlso (lvCriteriaRules.SelectedIndices.Count = 1) AndAlso (lvCriteriaRules.SelectedIndices(0) < SelectedList.CriteriaRules.Count) Then
                Return SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0))
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property FundamentalFields(ByVal nIndex As Integer) As String
        Get
            ' An index past the end returns an empty string instead of failing. With five fields,
            ' index 5 gives "".
            If (nIndex < masFundamentalFields.Count) Then
                FundamentalFields = Convert.ToString(masFundamentalFields(nIndex))
            Else
                FundamentalFields = ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Plain wrapper over mbIsProcessing with no side effects on get or set.
    ''' </summary>
    Private Property IsProcessing() As Boolean
        Get
            IsProcessing = mbIsProcessing
        End Get
        Set(ByVal Value As Boolean)
            mbIsProcessing = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds every folder and list node first, then refreshes the symbol counts, so the counts
    ''' are refreshed only once the new nodes exist.
    ''' </summary>
    Friend Sub InitializeSymbolLists()
        AddTreeViewNodes()
        ctlNSTreeview.RefreshSymbolCount(True)
    End Sub

    ''' <summary>
    ''' Set the specified global timeframe filter on the treeview to show only lists
    ''' that have strategies that contain signals with the specified timeframe.
    ''' </summary>
    Public Sub SetTimeframeFilter(ByVal nFilter As enuTimeframeFilter, oTimeframe As CPeriod, ByVal bStrictTimeframeFilter As Boolean)
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            ' Before initialization, the filter and timeframe are only stored for the first build
            ' to read. No nodes are created at this point.
            If (IsInitialized = False) Then
                'DO NOT REFRESH LISTS YET B/C NOT INITIALIZED
                mnTimeframeFilter = nFilter
                moSelectedTimeframe = oTimeframe
                Exit Sub
            End If

            'TEST FOR ALREADY SET
            If (mnTimeframeFilter = nFilter) AndAlso (mbStrictTimeframeFilter = bStrictTimeframeFilter) AndAlso (mnTimeframeFilter = enuTimeframeFilter.enuSpecific) AndAlso
               ((moSelectedTimeframe IsNot Nothing) AndAlso (oTimeframe IsNot Nothing)) AndAlso (moSelectedTimeframe.CompareTo(oTimeframe) = 0) Then
                ' This exit is reached only when the filter is enuSpecific, strictness is
                ' unchanged, and both periods are non-null and compare equal. Repeating the same
                ' enuSpecific period skips the rebuild, but repeating any other filter value
                ' always rebuilds.
                Exit Try
            End If

            ' These are stored before the rebuild because AddFolderNodes and AddListNodes read
            ' mnTimeframeFilter and moSelectedTimeframe to choose which nodes to add.
            mnTimeframeFilter = nFilter
            mbStrictTimeframeFilter = bStrictTimeframeFilter
            moSelectedTimeframe = oTimeframe

            ' The tree stays hidden during the rebuild. The Finally makes it visible again even if
            ' InitializeSymbolLists throws, after which the outer filter logs the error.
            ctlNSTreeview.Visible = False
            Try 'FINALLY ENABLED
                ctlNSTreeview.LoadingTreeview = True
                InitializeSymbolLists()
                ctlNSTreeview.LoadingTreeview = False
            Finally
                ctlNSTreeview.Visible = True
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    Public Sub SetSelectedList(ByVal sSymbolListID As String, ByVal bResetView As Boolean)
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            ' Returns without any change while mbSuspendSetSelectedList is set or before
            ' initialization.
            If mbSuspendSetSelectedList = True Then Exit Sub
            If IsInitialized = False Then Exit Sub

            ' Resets the tree first only when asked to; SetSelectedListByName always resets.
            If bResetView Then ctlNSTreeview.ResetTreeview()
            ' Only lists beneath top-level folder nodes are searched. The search is depth-first
            ' and stops at the first match, so a duplicated ID selects the first occurrence in
            ' tree order. Focus moves to the control only when a match is found.
            For Each node As System.Windows.Forms.TreeNode In moTreeView.Nodes
                If TypeOf node Is CNSTreeNodeFolder Then
                    If (FindSymbolListNode(node.Nodes, sSymbolListID)) Then
                        Me.Focus()
                        Exit For
                    End If
                End If
            Next node
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    Public Sub SetSelectedListByName(ByVal sSymbolListName As String)
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            If mbSuspendSetSelectedList = True Then Exit Sub
            If IsInitialized = False Then Exit Sub

            ctlNSTreeview.ResetTreeview()
            For Each node As System.Windows.Forms.TreeNode In moTreeView.Nodes
                If TypeOf node Is CNSTreeNodeFolder Then
                    ' Matching is case-insensitive because String.Compare is called with
                    ' ignoreCase True, so "tech" finds a list named "TECH".
                    If (FindSymbolListNodeByName(node.Nodes, sSymbolListName)) Then
                        Me.Focus()
                        Exit For
                    End If
                End If
            Next node
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    Public Sub CheckList(ByVal sSymbolListID As String, ByVal bCheck As Boolean)
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            If mbSuspendSetSelectedList = True Then Exit Sub
            If IsInitialized = False Then Exit Sub

            ' Unlike the select calls, checking does not reset the tree, change the selection or
            ' move focus. Only the first list found with the ID is changed.
            For Each node As System.Windows.Forms.TreeNode In moTreeView.Nodes
                If TypeOf node Is CNSTreeNodeFolder Then
                    If (CheckSymbolListNode(node.Nodes, sSymbolListID, bCheck)) Then Exit For
                End If
            Next node
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search that returns True once a list with the ID is found and updated, which
    ''' lets callers stop at every level.
    ''' </summary>
    Private Function CheckSymbolListNode(ByVal oTreeNodes As TreeNodeCollection, ByVal sSymbolListID As String, ByVal bCheck As Boolean) As Boolean
        'PURPOSE: FIND THE LIST MATCHING THE INPUT LISTID, SET ITS ANALYZED STATE, AND SYNC THE TREE NODE
        Dim bFound = False
        For Each nodCurrent As System.Windows.Forms.TreeNode In oTreeNodes
            If TypeOf nodCurrent Is CNSTreeNodeSymbolList Then
                With CType(nodCurrent, CNSTreeNodeSymbolList)
                    If (.SymbolList.ListID = sSymbolListID) Then
                        ' The model's IsAnalyzed flag and three node-side states are all set. This
                        ' keeps the SymbolList, the node's Checked value, its CheckBoxState and
                        ' the state drawn by ctlNSTreeview in agreement.
                        .SymbolList.IsAnalyzed = bCheck
                        .Checked = bCheck
                        .CheckBoxState = DirectCast(IIf(bCheck, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked), enuCheckBoxState)
                        nodCurrent.Checked = bCheck
                        ctlNSTreeview.SetTreeNodeState(nodCurrent, DirectCast(IIf(bCheck, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked), enuCheckBoxState))
                        bFound = True
                        Exit For
                    Else
                        ' Recurses only into lists that own sub-lists. A True result from a
                        ' descendant ends this loop too, so no later sibling is examined.
                        If (.SymbolList.Lists.Count > 0) AndAlso (CheckSymbolListNode(nodCurrent.Nodes, sSymbolListID, bCheck) = True) Then
                            bFound = True
                            Exit For
                        End If
                    End If
                End With
            End If
        Next nodCurrent
        CheckSymbolListNode = bFound
    End Function

    ''' <summary>
    ''' Recursively look for SymbolListID maching the input ListID.
    ''' </summary>
    Private Function FindSymbolListNode(ByVal oTreeNodes As TreeNodeCollection, ByVal sSymbolListID As String) As Boolean
        Dim bFound = False
        Dim nodCurrent As System.Windows.Forms.TreeNode
        Dim nodChild As CNSTreeNodeSymbolList
        For Each nodCurrent In oTreeNodes
            If TypeOf nodCurrent Is CNSTreeNodeSymbolList Then
                nodChild = CType(nodCurrent, CNSTreeNodeSymbolList)
                If (nodChild.SymbolList.ListID = sSymbolListID) Then
                    ' Selecting the node and refreshing the selected symbol count happen together,
                    ' so the count shown follows the newly selected list.
                    moTreeView.SelectedNode = nodChild
                    ctlNSTreeview.RefreshSelectedSymbolCount(False, True)
                    bFound = True
                    Exit For
                Else
                    If (nodChild.SymbolList.Lists.Count > 0) AndAlso (FindSymbolListNode(nodCurrent.Nodes, sSymbolListID) = True) Then
                        bFound = True
                        Exit For
                    End If
                End If
            End If
        Next nodCurrent
        nodChild = Nothing
        nodCurrent = Nothing
        FindSymbolListNode = bFound
    End Function

    ''' <summary>
    ''' Recursively look for a symbol list whose name matches the input list name.
    ''' </summary>
    Private Function FindSymbolListNodeByName(ByVal oTreeNodes As TreeNodeCollection, ByVal sSymbolListName As String) As Boolean
        Dim bFound = False
        Dim nodCurrent As System.Windows.Forms.TreeNode
        Dim nodChild As CNSTreeNodeSymbolList
        For Each nodCurrent In oTreeNodes
            If TypeOf nodCurrent Is CNSTreeNodeSymbolList Then
                nodChild = CType(nodCurrent, CNSTreeNodeSymbolList)
                ' The same depth-first walk as FindSymbolListNode, but it compares names with case
                ' ignored and selects the first list found.
                If (String.Compare(nodChild.SymbolList.ListName, sSymbolListName, True) = 0) Then
                    moTreeView.SelectedNode = nodChild
                    ctlNSTreeview.RefreshSelectedSymbolCount(False, True)
                    bFound = True
                    Exit For
                Else
                    If (nodChild.SymbolList.Lists.Count > 0) AndAlso (FindSymbolListNodeByName(nodCurrent.Nodes, sSymbolListName) = True) Then
                        bFound = True
                        Exit For
                    End If
                End If
            End If
        Next nodCurrent
        nodChild = Nothing
        nodCurrent = Nothing
        FindSymbolListNodeByName = bFound
    End Function

    ''' <summary>
    ''' Blocks the caller until the textbox text stops changing. The last text seen is returned
    ''' upper-cased through sSearchString.
    ''' </summary>
    Private Sub WaitForStringToStopChanging(ByRef sSearchString As String, ByVal txtTargetTextBox As TextBox)
        'PURPOSE: WAIT FOR THE USER TO FINISH TYPING INTO THE INPUT TEXTBOX SO WE DON'T
        '         TRY TO RUN THE SCRIPT ON EVERY LETTER CHANGE.
        Dim nCount = 0
        ' The text must stay the same for 50 checks in a row, each after at least 5 ms, so roughly
        ' 250 ms of quiet. A keystroke at check 30 resets the count to 0, and another 50 quiet
        ' checks are then needed.
        Do While (nCount < 50)

            'WAIT FOR THE INPUT STRING TO CHANGE
            Thread.Sleep(5)
            ' DoEvents lets pending keystrokes reach the textbox during the wait, so a change in
            ' Text can be seen by this loop. Other UI events can also run re-entrantly at this
            ' point.
            System.Windows.Forms.Application.DoEvents()

            ' Both sides are upper-cased, so a change only in letter case does not restart the
            ' wait.
            If (sSearchString <> txtTargetTextBox.Text.ToUpper()) Then
                'STRING CHANGED - SO RESET THE WAIT
                sSearchString = txtTargetTextBox.Text.ToUpper()
                nCount = 0
            Else
                'STRING SAME - CONTINUE PASSING COUNT
                nCount += 1
            End If

            'IF BLANK THE DONT WAIT - JUST BLANK OUT LIST
            If (sSearchString.Length = 0) Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Returns True when the selected folder, or the selected list, belongs to the static
    ''' hierarchy. bIsList tells the caller which of the two was selected.
    ''' </summary>
    Private Function IsSelectedNodeStatic(ByRef bIsList As Boolean) As Boolean
        'RETURNS TRUE IF SELECTED NODE IS IN STATIC HIERARCHY

        Dim oSelectedFolder As CSymbolListFolder = SelectedFolder
        Dim oMySymbolsFolder As CSymbolListFolder = goSymbolListManager.GetMySymbolsFolder(Nothing)
        If oSelectedFolder IsNot Nothing Then
            ' Static folders and OmniVest folders both count as static. Any other selected folder
            ' returns False without checking lists.
            If oSelectedFolder.IsStaticFolder OrElse oSelectedFolder.IsOmniVestFolder Then
                bIsList = False
                Return True
            End If
        ElseIf SelectedList IsNot Nothing Then
            ' bIsList is written only when a folder or list is selected. With nothing selected it
            ' keeps the caller's value and the function returns False.
            bIsList = True
            Return SelectedList.IsStatic
        End If
        Return False
    End Function

    ''' <summary>
    ''' Chooses the node a new static list should go under. A static selection wins; otherwise the
    ''' top-level node for the My Symbols folder is used, and it is created if absent.
    ''' </summary>
    Private Function FindStaticFolderNode() As QuariVex.CNSTreeNodeFolder
        'FIND ROOT FOLDER MATCHING "MY SYMBOLS" FOLDER
        Dim nodCurrent As CNSTreeNodeFolder
        Dim nodLookupFolder As CNSTreeNodeFolder = Nothing
        Dim oMySymbolsFolder As CSymbolListFolder = goSymbolListManager.GetMySymbolsFolder(Nothing)

        'TEST FOR STATIC - IF SELECTED NODE IS STATIC THEN USE ITS FOLDER
        Dim bIsList As Boolean
        If IsSelectedNodeStatic(bIsList) Then
            ' For a selected static list the container is its parent node, cast to a folder node.
            ' For a selected static folder the node itself is returned.
            If bIsList Then Return CType(moTreeView.SelectedNode.Parent, CNSTreeNodeFolder) Else Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder)
        End If

        'LOOKUP MY SYMBOLS FOLDER NODE
        If nodLookupFolder Is Nothing Then
            ' The For Each casts each top-level node to CNSTreeNodeFolder. This relies on the top
            ' level holding folder nodes, which is how AddFolderNodes fills it.
            For Each nodLookupFolder In moTreeView.Nodes
                'SEE IF CURRENT IS THE NODE TO ADD THE SELECTED LIST TO
                If nodLookupFolder.Folder.CompareTo(oMySymbolsFolder) = 0 Then
                    nodCurrent = nodLookupFolder
                    Exit For
                End If
            Next nodLookupFolder

            ' When no top-level node matches, for example because AddFolderNodes left the folder
            ' out, a node is created for it at index 0, the top of the tree.
            If (nodCurrent Is Nothing) Then nodCurrent = AddTreeNode_Folder(moTreeView.Nodes, oMySymbolsFolder, 0, 0)

            'SELECT THE NODE
            Return nodCurrent
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The same lookup as FindStaticFolderNode, but for the groups folder. A static selection still
    ''' takes priority, so the result can be a static folder rather than the groups folder.
    ''' </summary>
    Private Function FindGroupsFolderNode() As QuariVex.CNSTreeNodeFolder
        'FIND ROOT FOLDER MATCHING "MY GROUPS" FOLDER
        Dim nodCurrent As CNSTreeNodeFolder
        Dim nodLookupFolder As CNSTreeNodeFolder = Nothing
        Dim oGroupsFolder As CSymbolListFolder = goSymbolListManager.GetMyGroupsFolder(Nothing)

        'TEST FOR STATIC - IF SELECTED NODE IS STATIC THEN USE ITS FOLDER
        Dim bIsList As Boolean
        If IsSelectedNodeStatic(bIsList) Then
            If bIsList Then Return CType(moTreeView.SelectedNode.Parent, CNSTreeNodeFolder) Else Return CType(moTreeView.SelectedNode, CNSTreeNodeFolder)
        End If

        'LOOKUP MY GROUPS FOLDER NODE
        If nodLookupFolder Is Nothing Then
            For Each nodLookupFolder In moTreeView.Nodes
                'SEE IF CURRENT IS THE NODE TO ADD THE SELECTED LIST TO
                If nodLookupFolder.Folder.CompareTo(oGroupsFolder) = 0 Then
                    nodCurrent = nodLookupFolder
                    Exit For
                End If
            Next nodLookupFolder

            If (nodCurrent Is Nothing) Then nodCurrent = AddTreeNode_Folder(moTreeView.Nodes, oGroupsFolder, 0, 0)

            'SELECT THE NODE
            Return nodCurrent
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Picks a folder in this order: the selection's folder when requested, then the first editable
    ''' folder in goSymbolListManager order, then a newly created folder. It returns that folder's
    ''' top-level node.
    ''' </summary>
    Private Function FindFirstEditableFolderNode(ByVal bUseSelectedFolderFirst As Boolean) As QuariVex.CNSTreeNodeFolder
        Dim nCurrentIndex As Integer
        Dim nodLookupFolder As CNSTreeNodeFolder = Nothing
        Dim oFirstEditableFolder As CSymbolListFolder = Nothing

        'TRY TO FIND FIRST EDITABLE FOLDER FROM SELECTED LIST IF INSTRUCTED TO
        If bUseSelectedFolderFirst Then
            If SelectedFolder IsNot Nothing Then
                oFirstEditableFolder = SelectedFolder
            ElseIf (SelectedList IsNot Nothing) Then
                ' A selected list leads to its owning folder, looked up by FolderID through
                ' goSymbolListManager.
                oFirstEditableFolder = goSymbolListManager.FindFolderByID(Nothing, SelectedList.FolderID)
            End If
        End If

        ' The selection's folder is kept only if it is editable; otherwise the manager's folders
        ' are scanned from index 0.
        If (oFirstEditableFolder Is Nothing) OrElse (oFirstEditableFolder.IsEditable = False) Then
            For nCurrentIndex = 0 To goSymbolListManager.Folders.Count - 1
                If (goSymbolListManager.Folders(nCurrentIndex).IsEditable = True) Then
                    oFirstEditableFolder = goSymbolListManager.Folders(nCurrentIndex)
                    Exit For
                End If
            Next nCurrentIndex

            'IF NO EDITABLE FOLDER FOUND MAKE ONE AND WAIT TO OPEN IT
            If (oFirstEditableFolder Is Nothing) OrElse (oFirstEditableFolder.IsEditable = False) Then
                ' With no editable folder anywhere, a new one is created, its node is placed at
                ' the top and FolderAdded is raised. This path returns the new node directly.
                oFirstEditableFolder = goSymbolListManager.AddFolder(Nothing)
                nodLookupFolder = AddTreeNode_Folder(moTreeView.Nodes, oFirstEditableFolder, 0, 0)
                RaiseEvent FolderAdded(oFirstEditableFolder.FolderID)
                Return (nodLookupFolder)
            End If
        End If

        'LOOKUP EDITABLE FOLDER NODE
        If (nodLookupFolder Is Nothing) Then
            ' Only top-level nodes are compared by FolderID. If the chosen folder has no node, for
            ' example because AddFolderNodes filtered it out, the function returns Nothing.
            For Each nodLookupFolder In moTreeView.Nodes
                'SEE IF CURRENT IS THE FOLDER NODE TO RETURN
                If (nodLookupFolder.Folder.FolderID = oFirstEditableFolder.FolderID) Then
                    Return nodLookupFolder
                End If
            Next nodLookupFolder
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Focus moves to the tree before goSymbolListManager saves the analyzed lists. The counts are
    ''' then refreshed with False, unlike the True passed after a rebuild.
    ''' </summary>
    Public Sub OnFormHide()
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            Me.ctlNSTreeview.Focus()
            goSymbolListManager.SaveAnalyzedLists()
            ctlNSTreeview.RefreshSymbolCount(False)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    Private Sub AddTreeViewNodes()
        AddFolderNodes(goSymbolListManager.Folders)
    End Sub

    ''' <summary>
    ''' Clears the tree and adds one folder node per qualifying folder, each with its filtered
    ''' lists, expanded.
    ''' </summary>
    Private Sub AddFolderNodes(ByVal oFolderColl As CSymbolListFolderCollection)
        Dim nodCurrent As CNSTreeNodeFolder
        Dim oCurrentFolder As CSymbolListFolder

        ctlNSTreeview.Nodes.Clear()
        ' A placeholder folder named "Dummy" sits in the collection while the real folders are
        ' appended after it. It is removed once the loop ends.
        Dim nodRemove As CNSTreeNodeFolder = AddTreeNode_Folder(ctlNSTreeview.Nodes, New CSymbolListFolder("Dummy"), 0, -1)

        For Each oCurrentFolder In oFolderColl
            'IF FOLDER IS ALWAYS ANALYZED, IT IS ONE OF THE ROOT FOLDERS- SO DONT ADD ITS NODE

            If (oCurrentFolder.IsAlwaysAnalyzed = False) Then
                ' A folder is kept if it matches the timeframe filter, or if its FolderID is
                ' negative, for example "-3", even with no matching list. OrElse means Long.Parse
                ' runs only when the timeframe test fails. A FolderID that is not numeric then
                ' throws.
                If (oCurrentFolder.ContainsTimeframe(mnTimeframeFilter, moSelectedTimeframe, False)) OrElse (Long.Parse(oCurrentFolder.FolderID) < 0) Then
                    'ADD FOLDER TO INDEX
                    nodCurrent = AddTreeNode_Folder(ctlNSTreeview.Nodes, oCurrentFolder, 0, -1)
                    'ADD SCAN LISTS TO THE FOLDER
                    If (oCurrentFolder.Lists.Count > 0) Then
                        AddListNodes(nodCurrent, oCurrentFolder.Lists)
                    End If
                    ' Every folder added is expanded immediately, so its first level of lists
                    ' shows after a rebuild.
                    nodCurrent.Expand()
                End If
            End If
        Next oCurrentFolder
        ctlNSTreeview.Nodes.Remove(nodRemove)
    End Sub

    ''' <summary>
    ''' Adds nodes for the lists that pass the timeframe filter, recursing into sub-lists beneath
    ''' each added node.
    ''' </summary>
    Private Sub AddListNodes(ByVal ParentNode As TreeNode, ByVal oListColl As QuariVex.CSymbolListCollection)
        Dim nImageIndex As Integer
        Dim nodChild As CNSTreeNodeSymbolList
        Dim oCurrentList As CSymbolList
        Dim eCheckBoxState As enuCheckBoxState

        For Each oCurrentList In oListColl
            ' The filter is applied at every level. A sub-list under a list that fails the filter
            ' is never reached, even if the sub-list itself would pass.
            If (oCurrentList.ContainsTimeframe(mnTimeframeFilter, moSelectedTimeframe, False)) Then
                If oCurrentList.IsStatic Then
                    ' UpdateSymbolCount is raised before the node is created, and only for static
                    ' lists.
                    RaiseEvent UpdateSymbolCount(oCurrentList.ListID)     ' Do all steps needed to see the static list in the treeview, so change has no impact
                End If
                ' Lists with children get the list-folder icon and the others the plain list icon.
                ' IIf evaluates both arms, which is harmless here because both are enum constants.
                nImageIndex = CInt(IIf(oCurrentList.HasChildren, enuIconIndex.enuLISTFOLDER, enuIconIndex.enuLIST))
                'ADD SCAN LIST TO FOLDER
                If (oCurrentList.IsAlwaysAnalyzed) Then
                    ' Always-analyzed lists are locked regardless of IsAnalyzed. Other lists show
                    ' checked or unchecked from IsAnalyzed.
                    eCheckBoxState = enuCheckBoxState.enuLocked
                Else
                    eCheckBoxState = CType(IIf(oCurrentList.IsAnalyzed, enuCheckBoxState.enuChecked, enuCheckBoxState.enuUnchecked), enuCheckBoxState)
                End If
                nodChild = AddTreeNode_List(ParentNode.Nodes, oCurrentList, nImageIndex, eCheckBoxState)
                If oCurrentList.Lists.Count > 0 Then
                    ' Children are added under the new node before its font is set, so the whole
                    ' subtree exists by the time the next sibling is handled.
                    AddListNodes(nodChild, oCurrentList.Lists)
                End If
                SetChildTreeNodeProperties(nodChild)
                ' DoEvents after each list keeps the UI responsive during large builds, but it can
                ' also let other events run mid-rebuild.
                Application.DoEvents()
            End If
        Next oCurrentList
    End Sub

    ''' <summary>
    ''' Creates a list node with the same icon for the normal and selected states, appends it, and
    ''' applies the given checkbox state.
    ''' </summary>
    Private Function AddTreeNode_List(ByVal colNodes As TreeNodeCollection, ByVal oSymbolList As CSymbolList, ByVal nImageIndex As Integer, ByVal eCheckBoxState As enuCheckBoxState) As CNSTreeNodeSymbolList
        Dim newNode As New CNSTreeNodeSymbolList(oSymbolList)
        newNode.ImageIndex = nImageIndex
        newNode.SelectedImageIndex = nImageIndex
        colNodes.Add(newNode)
        newNode.CheckBoxState = eCheckBoxState
        ' The state is applied after the node has been added, so the node already belongs to the
        ' collection when ctlNSTreeview sets it.
        ctlNSTreeview.SetTreeNodeState(newNode, CInt(eCheckBoxState))
        AddTreeNode_List = newNode
    End Function

    ''' <summary>
    ''' An nInsertIndex of 0 or more inserts at that position; for example, 0 puts the folder at the
    ''' top. A negative index appends it at the end.
    ''' </summary>
    Private Function AddTreeNode_Folder(ByVal colNodes As TreeNodeCollection, ByVal oFolder As CSymbolListFolder, ByVal nImageIndex As Integer, ByVal nInsertIndex As Integer) As CNSTreeNodeFolder
        Dim newNode As New CNSTreeNodeFolder(oFolder)
        newNode.ImageIndex = nImageIndex
        newNode.SelectedImageIndex = nImageIndex
        If (nInsertIndex >= 0) Then
            colNodes.Insert(nInsertIndex, newNode)
        Else
            colNodes.Add(newNode)
        End If

        ' OmniVest folders get a locked checkbox. Every other folder gets no checkbox.
        If oFolder.IsOmniVestFolder Then
            newNode.CheckBoxState = enuCheckBoxState.enuLocked
        Else
            newNode.CheckBoxState = enuCheckBoxState.enuNone
        End If
        ctlNSTreeview.SetTreeNodeState(newNode, 0)
        AddTreeNode_Folder = newNode
    End Function

    ''' <summary>
    ''' Gives the node a Regular copy of its tree's font. The node must already be attached to a
    ''' TreeView, because a detached node has no TreeView font to copy; AddListNodes calls this only
    ''' after adding the node.
    ''' </summary>
    Public Sub SetChildTreeNodeProperties(ByRef nodCurrent As System.Windows.Forms.TreeNode)
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            nodCurrent.NodeFont = New System.Drawing.Font(nodCurrent.TreeView.Font, System.Drawing.FontStyle.Regular)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the top-level collection is scanned, so list nodes nested under folders or other lists
    ''' are not visited.
    ''' </summary>
    Public Sub FormatNodeProperties()
        Dim l_ErrString = String.Empty
        Try 'ERROR ENABLED
            For Each oNode As System.Windows.Forms.TreeNode In moTreeView.Nodes
                If TypeOf oNode Is CNSTreeNodeSymbolList Then
                    oNode.NodeFont = New System.Drawing.Font(oNode.TreeView.Font, FontStyle.Regular)
                End If
            Next
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), l_ErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & l_ErrString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Connects each list context-menu item to its handler. Each call adds another set of handlers,
    ''' so calling it twice would run every handler twice per click.
    ''' </summary>
    Private Sub AddListMenuEventHandlers()
        AddHandler mnulist_AddPairTrader.Click, AddressOf OnAddPairTraderList
        AddHandler mnuList_AddScanList.Click, AddressOf OnAddScanList
        AddHandler mnuList_AddStaticList.Click, AddressOf OnAddStaticList
        AddHandler mnuList_AddGroup.Click, AddressOf OnAddGroupList
        AddHandler mnuList_DeleteList.Click, AddressOf OnDeleteList
        AddHandler mnuList_CloneList.Click, AddressOf OnCloneList
        AddHandler mnuList_RenameList.Click, AddressOf OnRenameList
        AddHandler mnuList_Export.Click, AddressOf OnExportList
        AddHandler mnuList_Import.Click, AddressOf OnImportList
        AddHandler mnuList_BackupLists.Click, AddressOf OnBackupLists
        AddHandler mnuList_RestoreListsManual.Click, AddressOf OnRestoreListsFromManualBackup
        AddHandler mnuList_RestoreListsAuto.Click, AddressOf OnRestoreListsFromAutoBackup
        AddHandler mnuList_ConvertToStatic.Click, AddressOf OnConvertToStatic
        AddHandler mnuList_ConvertToGroup.Click, AddressOf OnConvertToGroup
    End Sub

End Class
