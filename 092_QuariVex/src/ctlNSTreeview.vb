Imports System.ComponentModel
Imports ZenveLor

Public Class ctlNSTreeview
    Inherits System.Windows.Forms.UserControl

#Region " Member Variables "

    Private mbTriStateEnabled As Boolean
    ''' <summary>
    ''' When True, AfterExpand and AfterCollapse skip MoveTreeDown, AdjustScrollbar and
    ''' RefreshSymbolCount, so expanding many nodes while the tree is being filled does not rebuild
    ''' the labels and scrollbar once per node.
    ''' </summary>
    Private mbLoadingTreeview As Boolean

    Private mimlStateImageList As ImageList

    ''' <summary>
    ''' The node whose count label RefreshSelectedSymbolCount highlights. MouseDown and BeforeSelect
    ''' set it before the tree's SelectedNode changes, so the colouring pass run from BeforeSelect
    ''' can already mark the node that is about to be selected.
    ''' </summary>
    Private moNewSelectedNode As TreeNode
    ''' <summary>
    ''' Last height seen by the Resize handler. It starts at 0, so the first resize to any positive
    ''' height counts as growth and calls MoveTreeDown.
    ''' </summary>
    Private mnFormHeight As Integer

    ' The tree's state images and hit tests go through the WinForms tree (StateImageList,
    ' StateImageIndex, HitTest), which sends the tree-view messages (TVM_SETIMAGELIST, TVM_SETITEM,
    ' TVM_HITTEST) on Windows and draws and tests the same itself elsewhere.

    '* Win32 constants for treeview checkbox states.
    Private Const TV_FIRST As Integer = &H1100
    Private Const TVM_SETIMAGELIST As Integer = TV_FIRST + 9
    Private Const TVM_GETITEM As Integer = TV_FIRST + 12
    Private Const TVM_SETITEM As Integer = TV_FIRST + 13
    Private Const TVM_HITTEST As Integer = TV_FIRST + 17

    ''' <summary>
    ''' In a TVM_SETIMAGELIST message this value picks the state image list rather than the normal
    ''' icon list.
    ''' </summary>
    Private Const TVSIL_STATE As Integer = 2

    Private Const TVIF_STATE As Integer = &H8
    Private Const TVIF_HANDLE As Integer = &H10

    ''' <summary>
    ''' Bits 12 to 15 of a tree item's state hold its state image index, so index 2 is stored as 2
    ''' shifted left by 12, which is &amp;H2000.
    ''' </summary>
    Public Const TVIS_STATEIMAGEMASK As Integer = &HF000

    Public Const TVHT_ONITEMICON As Integer = &H2
    Public Const TVHT_ONITEMLABEL As Integer = &H4
    ''' <summary>
    ''' &amp;H2 Or &amp;H4 gives &amp;H6, a hit on either the item's icon or its label.
    ''' </summary>
    Public Const TVHT_ONITEM As Integer = TVHT_ONITEMICON Or TVHT_ONITEMLABEL
    Public Const TVHT_TOLEFT As Integer = &H80
    Public Const TVHT_ONITEMSTATEICON As Integer = &H40

    ''' <summary>
    ''' State image indices handed to SetTreeNodeState. The comments beside the enuCheckBoxState
    ''' cases pair each enum value with the constant of the same name, and index 0 means the row
    ''' shows no state image.
    ''' </summary>
    Private Const mnCHECKBOX_NONE As Integer = 0
    Private Const mnCHECKBOX_UNCHECKED As Integer = 1
    Private Const mnCHECKBOX_CHECKED As Integer = 2
    Private Const mnCHECKBOX_MIXED As Integer = 3
    Private Const mnCHECKBOX_FORCECHECKED As Integer = 4
    Private Const mnCHECKBOX_LOCKED As Integer = 5

    ''' <summary>
    ''' A VB Collection, so indices start at 1. Label n sits at Top (n - 1) * ItemHeight inside
    ''' pnlSymbolCountLabels and shows the count for the nth visible row, counted from the tree's
    ''' first node. Labels are only ever added here, never removed.
    ''' </summary>
    Private mcolSymbolCountLabels As New Collection


#End Region
#Region " Events "

    ''' <summary>
    ''' Raised from ToggleTreeNodeState for each state-image click or space key on a symbol-list
    ''' node. This includes nodes whose state is None, Mixed, ForceChecked or Locked, where nothing
    ''' changed.
    ''' </summary>
    Public Event CheckBoxStateChange(ByVal oNode As CNSTreeNodeSymbolList)

#End Region

#Region " Properties "

    ''' <summary>
    ''' Hands out the inner TreeView itself, so callers can add nodes or change settings on it
    ''' directly. The Try is taken only when modOTError.FilterNativeException returns True for the
    ''' exception; otherwise the exception goes on to the caller.
    ''' </summary>
    Public ReadOnly Property TreeView() As System.Windows.Forms.TreeView
        Get
            Dim sStack As String = String.Empty
            Try
                Return tvTreeView
            Catch ex As Exception When modOTError.FilterNativeException( _
                  System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                ' sStack, as the filter left it, is appended after the managed stack trace. After
                ' logging, the getter falls through and returns Nothing.
                Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                         ex.StackTrace & vbNewLine & vbNewLine & _
                                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                         sStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Nodes() As System.Windows.Forms.TreeNodeCollection
        Get
            Dim sStack As String = String.Empty
            Try
                Return tvTreeView.Nodes
            Catch ex As Exception When modOTError.FilterNativeException( _
                  System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                         ex.StackTrace & vbNewLine & vbNewLine & _
                                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                         sStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' During BeforeSelect this still reports the previously selected node; the node being selected
    ''' is held in moNewSelectedNode.
    ''' </summary>
    Public ReadOnly Property SelectedNode() As System.Windows.Forms.TreeNode
        Get
            Dim sStack As String = String.Empty
            Try
                Return tvTreeView.SelectedNode
            Catch ex As Exception When modOTError.FilterNativeException( _
                  System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                         ex.StackTrace & vbNewLine & vbNewLine & _
                                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                         sStack, False)
            End Try
        End Get
    End Property

    Public Property TriStateEnabled() As Boolean
        Get
            Dim sStack As String = String.Empty
            Try
                Return mbTriStateEnabled
            Catch ex As Exception When modOTError.FilterNativeException( _
                  System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                         ex.StackTrace & vbNewLine & vbNewLine & _
                                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                         sStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbTriStateEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only by AfterExpand and AfterCollapse, which skip their reflow while it is True.
    ''' </summary>
    Public Property LoadingTreeview() As Boolean
        Get
            Dim sStack As String = String.Empty
            Try
                Return mbLoadingTreeview
            Catch ex As Exception When modOTError.FilterNativeException( _
                  System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
                Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                         ex.StackTrace & vbNewLine & vbNewLine & _
                                         "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                         sStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbLoadingTreeview = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ' =================================================================================================
    '   NodeSpacesOnScreen
    '       returns the number of treenodes visible in this control at once
    ' =================================================================================================
    Private Function NodeSpacesOnScreen() As Integer
        ' Height / ItemHeight is floating-point division, and the Integer return rounds it half to
        ' even. For example, 100 / 16 = 6.25 gives 6, 104 / 16 = 6.5 gives 6, and 120 / 16 = 7.5
        ' gives 8, so a partly shown row can count as a space.
        Return pnlControlOutline.Height / tvTreeView.ItemHeight
    End Function

    ' =================================================================================================
    '   TopVisibleNodeIndex
    '       returns the index of the first node visible on screen
    ' =================================================================================================
    Private Function TopVisibleNodeIndex() As Integer
        ' the returned value is the number of items before the first visible item.  Adding 1 gives us
        ' the number of the upper visible item
        Return Math.Max(CInt(tvTreeView.Top / tvTreeView.ItemHeight) * -1, 0)
    End Function

    ' =================================================================================================
    '   BottomVisibleNodeIndex
    '       returns the index of the last visible node on screen
    ' =================================================================================================
    Private Function BottomVisibleNodeIndex() As Integer
        ' The bottom most visible item could be figured by using TopVisibleNodeIndex it to just the number
        ' of visible nodes above it.  The index of the top visible node does not translate into that node's
        ' index in the treenodecollection because other visible nodes stack up under it.  If i want
        ' the NUMBER of the first node on screen, i must subtract the number of nodes above it from the
        ' index position in the collection, then add 1.  Subtract 1 and then 1 just cancel each other
        ' out, so hence the below calculation.
        Return NodeSpacesOnScreen() + TopVisibleNodeIndex() - 2
    End Function

    ' =================================================================================================
    '   VisibleNodeCount
    '       returns the number of visible nodes in this control
    ' =================================================================================================
    Private Function VisibleNodeCount() As Integer
        ' Counts steps along NextVisibleNode starting at TopNode, so TopNode itself is not
        ' counted. Five shown rows give 4, and a tree with one row gives 0, the same as an empty
        ' tree. AdjustScrollbar makes the tree at least as tall as all its rows, so TopNode is the
        ' tree's first node.
        Dim nCount As Integer
        Dim oCurNode As TreeNode

        nCount = 0
        If tvTreeView.TopNode Is Nothing Then
            Return 0

        Else
            oCurNode = tvTreeView.TopNode
            Do Until oCurNode.NextVisibleNode Is Nothing
                nCount += 1
                oCurNode = oCurNode.NextVisibleNode
            Loop
            Return nCount
        End If
    End Function

    ' =================================================================================================
    '   UnCheckAllNodes
    ' =================================================================================================
    Friend Sub UnCheckAllNodes()
        ' Clears every Checked box in the tree, then rewrites the labels. The False passed here
        ' has no effect because RefreshSymbolCount replaces it with the tree's actual focus. No
        ' CheckBoxStateChange is raised for the nodes cleared here.
        RecursiveUnCheckNodes(Nodes)
        RefreshSymbolCount(False)
    End Sub

    ' =================================================================================================
    '   RecursiveUnCheckNodes
    ' =================================================================================================
    Private Sub RecursiveUnCheckNodes(ByVal oNodes As TreeNodeCollection)
        Dim oNode As TreeNode

        ' if the node is checked, uncheck it
        For Each oNode In oNodes
            ' Children are handled before their parent, and the whole tree is walked, collapsed
            ' branches included.
            RecursiveUnCheckNodes(oNode.Nodes)

            ' Folders and other node types are descended into but never changed. Among symbol
            ' lists, only Checked turns to Unchecked, so Mixed, ForceChecked and Locked nodes keep
            ' their state.
            If TypeOf oNode Is CNSTreeNodeSymbolList Then
                If CType(oNode, CNSTreeNodeSymbolList).CheckBoxState = enuCheckBoxState.enuChecked Then
                    CType(oNode, CNSTreeNodeSymbolList).CheckBoxState = enuCheckBoxState.enuUnchecked 'mnCHECKBOX_UNCHECKED
                    ' Both the stored CheckBoxState and the drawn image are updated, as in
                    ' ToggleTreeNodeState, so the value and the picture match.
                    SetTreeNodeState(CType(oNode, CNSTreeNodeSymbolList), mnCHECKBOX_UNCHECKED)
                End If
            End If
        Next
    End Sub

    ' =================================================================================================
    '   Initialize
    '       Do final initialization of the treeview
    ' =================================================================================================
    Public Sub Initialize()
        ' Installs the state images first, so nodes draw states 1 to 5 from imlStateImageList. It
        ' then sizes the tree, the label panel and the scrollbar for the rows already present.
        Dim sStack As String = String.Empty
        Try
            Call InitializeTreeview(imlStateImageList)
            Call AdjustScrollbar()
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Sub

    ' =================================================================================================
    '   InitializeTreeview
    '       Initializes treeview state checkbox states
    ' =================================================================================================
    Private Sub InitializeTreeview(ByVal imlStateImageList As ImageList)
        ' This replaces the tree's state images with imlStateImageList, so state indices 1 to 5
        ' draw this control's own images instead of the two built-in checkbox images.
        tvTreeView.StateImageList = imlStateImageList
    End Sub

    ' =================================================================================================
    '   ToggleTreeNodeState
    '       Checks the checkbox if unchecked, and vice versa
    '       NOTE:
    '           This sub assumes no mixed checkboxes, just 2 states
    ' =================================================================================================
    Private Sub ToggleTreeNodeState(ByVal oTreeNode As CNSTreeNodeBase)
        ' if the user clicked on a checked node, flip the checkbox to unchecked an set the state
        ' accordingly

        Select Case oTreeNode.CheckBoxState

            ' Only the two plain states flip. Unchecked becomes Checked and Checked becomes
            ' Unchecked, each time setting CheckBoxState first and then the state image with the
            ' matching index.
            Case enuCheckBoxState.enuUnchecked 'mnCHECKBOX_UNCHECKED
                oTreeNode.CheckBoxState = enuCheckBoxState.enuChecked
                SetTreeNodeState(oTreeNode, mnCHECKBOX_CHECKED)

            Case enuCheckBoxState.enuChecked 'mnCHECKBOX_CHECKED
                oTreeNode.CheckBoxState = enuCheckBoxState.enuUnchecked
                SetTreeNodeState(oTreeNode, mnCHECKBOX_UNCHECKED)

            ' These states fall through unchanged, and so does Mixed, which has no Case.
            Case enuCheckBoxState.enuNone, enuCheckBoxState.enuForceChecked, enuCheckBoxState.enuLocked 'mnCHECKBOX_NONE, mnCHECKBOX_FORCECHECKED, mnCHECKBOX_LOCKED
                ' cannot alter state

        End Select

        ' The event follows whatever the Select did, so listeners also hear about clicks that
        ' changed nothing. Nodes that are CNSTreeNodeBase but not symbol lists change state
        ' without raising it.
        If TypeOf oTreeNode Is CNSTreeNodeSymbolList Then
            RaiseEvent CheckBoxStateChange(CType(oTreeNode, CNSTreeNodeSymbolList))
        End If
    End Sub

    ' =================================================================================================
    '   RemoveSelectedNode
    ' =================================================================================================
    Public Sub RemoveSelectedNode()
        Dim sStack As String = String.Empty
        Try
            ' With nothing selected, SelectedNode is Nothing and this call throws. Removing a node
            ' also removes its children.
            tvTreeView.SelectedNode.Remove()
            ' Rows below the removed one move up, so the labels and the scrollbar are rebuilt. The
            ' True argument is replaced inside by the tree's focus.
            RefreshSymbolCount(True)
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Sub

    ' =================================================================================================
    '   SetTreeNodeState
    '       Set state of the node StateImage
    '       Image Index Values:
    '           0   no state checkbox
    '           1   unchecked
    '           2   checked
    '           3   mixed
    '           4   force Checked
    '           5   locked
    ' =================================================================================================
    Friend Sub SetTreeNodeState(ByVal oTreeNode As TreeNode, ByVal nImageIndex As Integer)
        ' A Nothing node is ignored.
        If Not (oTreeNode Is Nothing) Then
            ' Index 0 shows no state image; the others show that image of imlStateImageList. Only
            ' the state image changes, the selection and expansion stay as they are.
            oTreeNode.StateImageIndex = If(nImageIndex = mnCHECKBOX_NONE, -1, nImageIndex)
        End If
    End Sub

    ' =================================================================================================
    '   GetTreeNodeHitAtCheckBoxByScreenPosition
    ' =================================================================================================
    Public Function GetTreeNodeHitAtCheckBoxByScreenPosition(ByVal nXScreenPos As Integer, _
                                                             ByVal nYScreenPos As Integer) As TreeNode
        Dim sStack As String = String.Empty
        Try
            Dim oClientPos As Point
            ' PointToClient converts to the tree's own client coordinates. Because scrolling moves
            ' the tree itself, the result already includes the scroll offset.
            oClientPos = tvTreeView.PointToClient(New Point(nXScreenPos, nYScreenPos))

            ' The BeforeExpand and BeforeCollapse handlers call this with the current mouse
            ' position.
            Return GetTreeNodeHitAtCheckBoxByClientPosition(oClientPos.X, oClientPos.Y)
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Function

    ' =================================================================================================
    '   GetTreeNodeHitAtCheckBoxByClientPosition
    ' =================================================================================================
    Public Function GetTreeNodeHitAtCheckBoxByClientPosition(ByVal nXClientPos As Integer, _
                                                             ByVal nYClientPos As Integer) As TreeNode
        Dim sStack As String = String.Empty
        Dim oCurrentNode As TreeNode

        Try
            oCurrentNode = Nothing
            ' Only a hit on the node's checkbox (its state image) counts.
            Dim oHit As TreeViewHitTestInfo = tvTreeView.HitTest(nXClientPos, nYClientPos)
            ' Location must be StateImage exactly; a hit on the label, icon, indent or plus-minus
            ' sign returns Nothing. This is how checkbox clicks are told apart from selection
            ' clicks.
            If oHit.Node IsNot Nothing AndAlso oHit.Location = TreeViewHitTestLocations.StateImage Then
                oCurrentNode = oHit.Node
            End If

            Return oCurrentNode
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Companion to the checkbox hit test. It returns the node only when the point is over its icon
    ''' or label, and Nothing for the checkbox, the indent, the plus-minus sign, the blank space to
    ''' the right, or below the last row.
    ''' </summary>
    Public Function GetTreeNodeHitAtItemTextByClientPosition(ByVal nXClientPos As Integer, _
                                                             ByVal nYClientPos As Integer) As TreeNode
        Dim sStack As String = String.Empty
        Dim oCurrentNode As TreeNode

        Try
            oCurrentNode = Nothing
            Dim oHit As TreeViewHitTestInfo = tvTreeView.HitTest(nXClientPos, nYClientPos)
            If oHit.Node IsNot Nothing AndAlso (oHit.Location = TreeViewHitTestLocations.Image OrElse oHit.Location = TreeViewHitTestLocations.Label) Then
                oCurrentNode = oHit.Node
            End If

            Return oCurrentNode
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Function

    ' =================================================================================================
    '   AdjustScrollbar
    '       enable / disable the scrollbar, resize it
    ' =================================================================================================
    Private Sub AdjustScrollbar()
        ' If we've got room to show all the nodes, turn off the scrollbar, resize the treeview to full, and go home
        If VisibleNodeCount() + 6 < NodeSpacesOnScreen() Then
            ' The bar is turned off only when the rows leave room to spare. With 12 row spaces, 5
            ' rows give a VisibleNodeCount of 4, and 4 + 6 = 10 < 12, so there is no bar. With 7
            ' rows, 6 + 6 = 12 is not less than 12, so the bar is shown.
            TurnOffScrollBar()
            scrControlVScroll.Visible = False

        Else
            ' else turn the scroll bar on
            TurnOnScrollBar()

            ' enable scrolling
            ' math.max forces the control to scroll to the max value of 0 when the treeview height changes.
            ' resizing the treeview moves the topnode down 13 pixels and disables the topvisiblenode property.
            ' the calculation is correct as the top visible node offset is calculated based on the number of
            ' visible nodes.  It must take in account when one node is hidden and another turned invisible
            ' (a node is 16 pix high not 13, hence the difference when collapsing a node with children)
            scrControlVScroll.Maximum = Math.Max(VisibleNodeCount() - NodeSpacesOnScreen(), 0)
        End If

        ' GetNodeCount returns the number of NODES in the treeview
        ' HOWEVER, it doesn't recurisvely count expanded nodes within collapsed nodes and vice versa so it's about
        ' worthless...it has to be calculated from the MATH in the code above when the nodes scroll past the top.
        tvTreeView.Height = Math.Max(tvTreeView.GetNodeCount(True) * tvTreeView.ItemHeight, pnlControlOutline.Height)

        ' The tree was just made GetNodeCount(True) rows tall, counting every node including those
        ' inside collapsed branches, or as tall as the outline panel if that is more; 30 nodes at
        ' 16 px give 480 px. The label panel takes the same height so it can hold a label beside
        ' every row while it moves with the tree.
        pnlSymbolCountLabels.Height = tvTreeView.Height

        ' IF YOU START GETTNG WEIRD STUFF TRYING TO GET THE SCROLLER TO MAX, THROW A FEW +-2 OR 3 AT THE END
        ' OF THE MAXIMUM CALCULATION
        scrControlVScroll.Maximum = Math.Max(VisibleNodeCount() - NodeSpacesOnScreen() + 6, 3)

        ' By ensuring the scroll bar's value doesn't exceed it's max, the top node is not placed too high
        ' on the screen
        scrControlVScroll.Value = Math.Min(TopVisibleNodeIndex(), scrControlVScroll.Maximum)
    End Sub

    ' =================================================================================================
    '   AddSymbolCountLabel
    ' =================================================================================================
    Private Sub AddSymbolCountLabel()
        ' Appends one label to the column, one row high and placed one ItemHeight below the last
        ' label, so with 16 px rows the third label lands at Top 32. A label lines up with its row
        ' only through this stacking.
        Dim oLabel As Label

        oLabel = New Label
        With oLabel
            .BackColor = tvTreeView.BackColor
            .Height = tvTreeView.ItemHeight
            If mcolSymbolCountLabels.Count = 0 Then
                .Top = 0
            Else
                ' Item Count is the last label because the Collection is 1-based.
                .Top = CType(mcolSymbolCountLabels(mcolSymbolCountLabels.Count), Label).Top + tvTreeView.ItemHeight
            End If
            .Left = 0
            .Width = pnlSymbolCountLabels.Width
            .TextAlign = ContentAlignment.MiddleRight
            ' Anchored left and right so the label follows any width change of
            ' pnlSymbolCountLabels.
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        End With
        pnlSymbolCountLabels.Controls.Add(oLabel)
        ' Each label is kept in the panel's Controls, to be drawn, and in mcolSymbolCountLabels,
        ' to be found by row number. The MouseDown handler added below makes a click on a count
        ' select that row.
        mcolSymbolCountLabels.Add(oLabel)

        ' add the mouse down handler
        AddHandler oLabel.MouseDown, AddressOf Me.OnSymbolCountLabelMouseDown
    End Sub

    ' =================================================================================================
    '   RefreshSymbolCount
    ' =================================================================================================
    Public Sub RefreshSymbolCount(ByVal bHasFocus As Boolean)
        Dim sStack As String = String.Empty
        Dim nIndex As Integer
        Dim oCurNode As TreeNode
        Dim oLabel As Label

        Try
            ' check to make sure # of labels sufficient
            For nIndex = mcolSymbolCountLabels.Count To tvTreeView.VisibleCount
                Call AddSymbolCountLabel()
            Next

            ' The parameter is overwritten with the tree's real focus before use, so callers'
            ' values do not matter.
            bHasFocus = tvTreeView.Focused
            ' refresh Symbol Counts
            nIndex = 1
            ' TopNode is Nothing on an empty tree, and then every label is blanked.
            oCurNode = tvTreeView.TopNode
            ' Label 1, beside the first row, is always blanked. The loop steps to the next visible
            ' node before writing, so label n receives the nth row only for n of 2 or more.
            CType(mcolSymbolCountLabels(nIndex), Label).Text = ""
            ' AndAlso stops before NextVisibleNode is read when the tree is empty.
            Do While Not oCurNode Is Nothing AndAlso Not oCurNode.NextVisibleNode Is Nothing
                nIndex += 1
                oCurNode = oCurNode.NextVisibleNode

                ' Rows beyond the labels made above get a label on demand.
                If nIndex > mcolSymbolCountLabels.Count Then AddSymbolCountLabel()
                oLabel = mcolSymbolCountLabels(nIndex)
                If TypeOf oCurNode Is CNSTreeNodeSymbolList Then
                    oLabel.Text = String.Format("{0:n}", CType(oCurNode, CNSTreeNodeSymbolList).SymbolList.CountText)
                ElseIf TypeOf oCurNode Is CNSTreeNodeFolder Then
                    ' A node of neither type keeps whatever text its label had from an earlier
                    ' refresh.
                    oLabel.Text = ""
                End If
                oLabel = Nothing
            Loop

            ' The start value is worked out before nIndex is reassigned. After writing labels 1 to
            ' 8 of 12, the loop clears 9 to 12, so rows hidden by a collapse lose their old
            ' counts.
            For nIndex = nIndex + 1 To mcolSymbolCountLabels.Count
                CType(mcolSymbolCountLabels(nIndex), Label).Text = ""
            Next

            ' This runs after the texts are written because RefreshSelectedSymbolCount colours a
            ' selected label only when its Text is not empty. AdjustScrollbar comes last because
            ' the number of visible rows may have changed.
            Call RefreshSelectedSymbolCount(bHasFocus, False)

            ' adjust the scrollbar - it is sensitive to # of visible nodes
            Call AdjustScrollbar()
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the visible rows again with the same pairing as RefreshSymbolCount, where row k after
    ''' the first goes to label k + 1. It gives moNewSelectedNode's label the highlight colours and
    ''' other labels the tree's colours, then optionally scrolls the selected row into view and
    ''' repaints.
    ''' </summary>
    Public Sub RefreshSelectedSymbolCount(ByVal bHasFocus As Boolean, ByVal bEnsureSelectedVisible As Boolean)
        Dim sStack As String = String.Empty
        Dim nIndex As Integer
        Dim oCurNode As TreeNode
        Dim oLabel As Label
        Dim nSelectedNodeIndex As Integer

        Try
            ' Only the tree's real focus decides the colours below.
            bHasFocus = tvTreeView.Focused

            ' refresh selected Symbol Count
            oCurNode = tvTreeView.TopNode
            ' An empty tree leaves all labels as they are and skips the repaint.
            If oCurNode Is Nothing Then Exit Sub
            ' nIndex starts at 0 on TopNode, and the first comparison is made after the first
            ' step, so the first row is never compared with moNewSelectedNode.
            Do While Not oCurNode.NextVisibleNode Is Nothing
                nIndex += 1
                oCurNode = oCurNode.NextVisibleNode

                ' don't allow us to draw more labels than we have
                If nIndex + 1 > mcolSymbolCountLabels.Count Then Exit Sub
                oLabel = mcolSymbolCountLabels(nIndex + 1)
                With oLabel
                    ' Compares with moNewSelectedNode rather than SelectedNode because during
                    ' BeforeSelect the tree still reports the old selection. When nothing was
                    ' selected before, that old SelectedNode is Nothing and the new node is not
                    ' highlighted on this pass.
                    If Not tvTreeView.SelectedNode Is Nothing AndAlso oCurNode Is moNewSelectedNode Then
                        ' Reset the background color of the symbol count of the prior selected node
                        If .Text.Length > 0 Then
                            ' draw the highlighted symbol count for the new selected node

                            If TypeOf oCurNode Is CNSTreeNodeSymbolList Then
                                .Text = String.Format("{0:n}", CType(oCurNode, CNSTreeNodeSymbolList).SymbolList.CountText)
                            End If

                            ' IIf acts oddly when given system colors directly, hence the known colors:
                            .BackColor = Drawing.Color.FromKnownColor(CType( _
                                                                         IIf(bHasFocus, System.Drawing.KnownColor.Highlight, _
                                                                             System.Drawing.KnownColor.Control), _
                                                                         System.Drawing.KnownColor))
                            ' With focus, the label takes the system selection colours; without
                            ' it, it takes the control face colour with window text, so the
                            ' selection stays marked while the tree is unfocused.
                            .ForeColor = Drawing.Color.FromKnownColor(CType( _
                                                                         IIf(bHasFocus, _
                                                                             System.Drawing.KnownColor.HighlightText, _
                                                                             System.Drawing.KnownColor.WindowText), _
                                                                         System.Drawing.KnownColor))
                        End If
                        ' This is the row position counted from the tree's first node, the same
                        ' frame TopVisibleNodeIndex uses, so EnsureSelectedNodeVisible can compare
                        ' them directly. It stays 0 when the selected node is not met.
                        nSelectedNodeIndex = nIndex
                    Else
                        ' Every other visited label, including the one highlighted last time, goes
                        ' back to the tree's colours.
                        .BackColor = tvTreeView.BackColor
                        .ForeColor = tvTreeView.ForeColor
                    End If
                End With
                oLabel = Nothing
            Loop
            nIndex += 1
            ' If the walk stopped at nIndex 7, whose label was 8, the increment gives 8 and this
            ' loop resets labels 9 to Count - 1. The last label in the collection is not touched
            ' here.
            For nIndex = nIndex + 1 To mcolSymbolCountLabels.Count - 1
                With CType(mcolSymbolCountLabels(nIndex), Label)
                    .BackColor = tvTreeView.BackColor
                    .ForeColor = tvTreeView.ForeColor
                End With
            Next

            ' Only the BeforeSelect handler asks for this.
            If bEnsureSelectedVisible Then
                Call EnsureSelectedNodeVisible(nSelectedNodeIndex)
            End If

            ' Repaints the control and its children at once, so the new colours show without
            ' waiting for the next paint.
            Me.Refresh()
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the tree by whole rows so that nSelectedNodeIndex lies between TopVisibleNodeIndex and
    ''' BottomVisibleNodeIndex. With rows 3 to 13 on screen and the selected row at 16, the offset
    ''' is 13 - 16 = -3 and Top drops by 48 px at 16 px rows, putting row 16 on the bottom line. A
    ''' selected row at 1 gives 3 - 1 = 2, and Top rises by 32 px.
    ''' </summary>
    Friend Sub EnsureSelectedNodeVisible(ByVal nSelectedNodeIndex As Integer)
        Const ENSURE_VISIBLE_NOT_APPLICABLE As Integer = 0
        Const ENSURE_VISIBLE_DONE As Integer = 1
        Const ENSURE_NODE_VERTICALLY_INVISIBLE As Integer = -1
        Const ENSURE_BELOW_CONTROL_BOTTOM As Integer = 2
        Const ENSURE_ABOVE_CONTROL_TOP As Integer = 3

        Dim nEnsureVisibleResult As Integer = ENSURE_VISIBLE_NOT_APPLICABLE
        Dim nTopVisibleNodeIndex As Integer
        Dim nBottomVisibleNodeIndex As Integer
        Dim nTreeviewOffset As Integer

        nEnsureVisibleResult = ENSURE_VISIBLE_NOT_APPLICABLE
        nTopVisibleNodeIndex = Me.TopVisibleNodeIndex()
        nBottomVisibleNodeIndex = Me.BottomVisibleNodeIndex()
        ' The first true Case wins, and a row already inside the range leaves nTreeviewOffset at
        ' 0.
        Select Case True
            Case (nSelectedNodeIndex >= nTopVisibleNodeIndex) And _
                 (nSelectedNodeIndex <= nBottomVisibleNodeIndex)
                ' selected node visible

            Case nSelectedNodeIndex > nBottomVisibleNodeIndex
                ' node is already below visible range
                nTreeviewOffset = (nBottomVisibleNodeIndex - nSelectedNodeIndex)

            Case nSelectedNodeIndex < nTopVisibleNodeIndex
                ' node is already above visible range
                nTreeviewOffset = (nTopVisibleNodeIndex - nSelectedNodeIndex)
        End Select

        ' The Integer offset is used as the condition, so any non-zero value moves the tree. The
        ' label panel follows, and AdjustScrollbar sets the bar's Value again from the new Top.
        If nTreeviewOffset Then
            tvTreeView.Top += nTreeviewOffset * tvTreeView.ItemHeight
            pnlSymbolCountLabels.Top = tvTreeView.Top
            AdjustScrollbar()
        End If
    End Sub

#End Region
#Region " Private Methods "

    ' =================================================================================================
    '   Event Handlers/Delegate Methods
    ' =================================================================================================
    Private Sub tvTreeView_BeforeCheck(ByVal sender As Object, _
                                       ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) _
        Handles tvTreeView.BeforeCheck
        Dim sStack As String = String.Empty
        Try
            ' Every check change the tree would make itself is cancelled, so TreeNode.Checked does
            ' not change through the tree. Check state lives in CheckBoxState and the state image
            ' instead.
            e.Cancel = True
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            ' Event handlers pass True as LogError's last argument, where the public members pass
            ' False.
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_MouseDown(ByVal sender As Object, _
                                     ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles tvTreeView.MouseDown

        Dim sStack As String = String.Empty
        Try
            ' Only the left button selects or toggles here; other buttons do nothing in this
            ' handler.
            If e.Button = MouseButtons.Left Then
                Dim bToggled As Boolean
                ' Step 1:  check to see if we are over a state image (indicating a state click)
                Dim oNode As TreeNode = Me.GetTreeNodeHitAtCheckBoxByClientPosition(e.X, e.Y)
                ' A state-image hit toggles the node. The cast requires every node that shows a
                ' state image to derive from CNSTreeNodeBase.
                If Not oNode Is Nothing Then
                    Me.ToggleTreeNodeState(CType(oNode, CNSTreeNodeBase))
                    ' bToggled takes the node's Checked flag, not its new CheckBoxState. Because
                    ' BeforeCheck cancels every check change the tree makes, a checkbox click
                    ' selects the node only if Checked was already True.
                    bToggled = oNode.Checked
                Else
                    oNode = Me.GetTreeNodeHitAtItemTextByClientPosition(e.X, e.Y)
                    ' A click on the icon or label always selects; clicks elsewhere leave oNode as
                    ' Nothing and change nothing.
                    bToggled = True
                End If

                If bToggled AndAlso Not oNode Is Nothing Then
                    ' Set before SelectedNode is assigned. The BeforeSelect raised by that
                    ' assignment stores the same node and runs the colouring pass.
                    Me.moNewSelectedNode = oNode
                    If Not oNode Is Nothing Then
                        tvTreeView.SelectedNode = oNode
                    End If
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles tvTreeView.KeyUp
        Dim sStack As String = String.Empty
        Try
            ' TypeOf is False for Nothing, so with no selection, or with a folder selected, the
            ' space key does nothing. The key is acted on when it is released.
            If e.KeyCode = Keys.Space And TypeOf tvTreeView.SelectedNode Is CNSTreeNodeSymbolList Then
                If Not tvTreeView.SelectedNode Is Nothing Then
                    ToggleTreeNodeState(CType(tvTreeView.SelectedNode, CNSTreeNodeBase))
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_BeforeExpand(ByVal sender As System.Object, _
                                        ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) _
        Handles tvTreeView.BeforeExpand

        Dim sStack As String = String.Empty
        Try
            ' Expansion is cancelled when the pointer is over a state image at that moment, so a
            ' click or double-click on a checkbox changes only its state. Because the current
            ' mouse position is used, a keyboard expand while the pointer rests on a checkbox is
            ' cancelled too.
            Dim oLastClickedNode As TreeNode = GetTreeNodeHitAtCheckBoxByScreenPosition(System.Windows.Forms.Control.MousePosition.X, _
                                                                                        System.Windows.Forms.Control.MousePosition.Y)
            If (Not oLastClickedNode Is Nothing) Then
                e.Cancel = True
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_BeforeCollapse(ByVal sender As System.Object, _
                                          ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) _
        Handles tvTreeView.BeforeCollapse

        Dim sStack As String = String.Empty
        Try
            ' Same test as BeforeExpand, so a checkbox click cannot collapse the node either.
            Dim oLastClickedNode As TreeNode = GetTreeNodeHitAtCheckBoxByScreenPosition(System.Windows.Forms.Control.MousePosition.X, _
                                                                                        System.Windows.Forms.Control.MousePosition.Y)
            If (Not oLastClickedNode Is Nothing) Then
                e.Cancel = True
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_AfterCollapse(ByVal sender As Object, ByVal e As TreeViewEventArgs) _
        Handles tvTreeView.AfterCollapse

        Dim sStack As String = String.Empty
        Try
            ' A collapse can leave empty space under the last row, so MoveTreeDown first pulls
            ' rows back down from above. The bar is then resized and the labels rewritten, and
            ' RefreshSymbolCount resizes the bar once more itself.
            If Not LoadingTreeview Then
                Call Me.MoveTreeDown()
                Call Me.AdjustScrollbar()
                Call RefreshSymbolCount(True)
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_AfterExpand(ByVal sender As Object, ByVal e As TreeViewEventArgs) _
        Handles tvTreeView.AfterExpand

        Dim sStack As String = String.Empty
        Try
            ' Expanding only adds rows below, so the tree needs no shift down, only a new bar size
            ' and new labels.
            If Not LoadingTreeview Then
                Call Me.AdjustScrollbar()
                Call RefreshSymbolCount(False)
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) _
        Handles tvTreeView.BeforeSelect

        Dim sStack As String = String.Empty
        Try
            ' e.Node is the node about to be selected, while SelectedNode is still the old one.
            ' Storing it first lets RefreshSelectedSymbolCount highlight it and scroll it into
            ' view.
            moNewSelectedNode = e.Node
            Call RefreshSelectedSymbolCount(True, True)
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles tvTreeView.GotFocus

        Dim sStack As String = String.Empty
        Try
            ' Focus changes swap the selected label between selection colours and control colours.
            ' The first argument here and in LostFocus is replaced inside by tvTreeView.Focused.
            Call RefreshSelectedSymbolCount(True, False)
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles tvTreeView.LostFocus

        Dim sStack As String = String.Empty
        Try
            Call RefreshSelectedSymbolCount(False, False)
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    ' =================================================================================================
    '   scrControlVScroll_Scroll
    ' =================================================================================================
    Private Sub scrControlVScroll_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) _
        Handles scrControlVScroll.Scroll

        Dim sStack As String = String.Empty
        Try
            Dim nOffset As Integer
            Dim VSBar As VScrollBar

            VSBar = CType(sender, VScrollBar)

            ' move the treeview relative to the scrollbar movement
            If e.NewValue = 0 Then
                tvTreeView.Top = 0
            Else
                ' During Scroll, the bar's Value still holds the old position. Going from 2 to 5
                ' at 16 px rows gives (2 - 5) * 16 = -48, and the tree moves up three rows.
                nOffset = (VSBar.Value - e.NewValue) * tvTreeView.ItemHeight
                tvTreeView.Top += nOffset
            End If
            ' The label panel copies the tree's Top after every change so each count stays level
            ' with its row.
            pnlSymbolCountLabels.Top = tvTreeView.Top
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Scrolls by nNumberUnits rows, where positive shows later rows, clamped to 0 through Maximum.
    ''' With Value 2, Maximum 10 and -5 units, the new value -3 is clamped, the move shrinks to -2,
    ''' and Top grows by 32 px at 16 px rows. Nothing happens while the bar is hidden.
    ''' </summary>
    Private Sub ScrollTreeview(ByVal nNumberUnits As Integer)
        ' Any exception here is dropped without logging, unlike in the other members.
        Try
            If scrControlVScroll.Visible Then
                Dim nNewScrollValue As Integer

                nNewScrollValue = nNumberUnits + scrControlVScroll.Value
                If nNewScrollValue <= 0 Then
                    nNumberUnits = -scrControlVScroll.Value
                    scrControlVScroll.Value = 0
                ElseIf nNewScrollValue >= scrControlVScroll.Maximum Then
                    nNumberUnits = scrControlVScroll.Maximum - scrControlVScroll.Value
                    scrControlVScroll.Value = scrControlVScroll.Maximum
                Else
                    scrControlVScroll.Value += nNumberUnits
                End If
                ' Rows move opposite to the bar: +1 unit moves Top up by one ItemHeight.
                tvTreeView.Top += (-nNumberUnits * tvTreeView.ItemHeight)

                pnlSymbolCountLabels.Top = tvTreeView.Top
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' =================================================================================================
    '   OnSymbolCountLabelMouseDown
    ' =================================================================================================
    Private Sub OnSymbolCountLabelMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim sStack As String = String.Empty
        Dim oLabel As Label
        Dim nNodeIndex As Integer
        Dim oCurNode As TreeNode
        Dim nCurNodeIndex As Integer

        Try
            oLabel = CType(sender, Label)

            ' Focus is set first so the colouring pass run by the coming selection change reads
            ' the tree as focused and uses selection colours.
            tvTreeView.Focus()
            If oLabel.Top > 0 Then
                ' Fix truncates, so a label at Top 48 with 16 px rows maps to row 3, counting the
                ' first row as 0. Labels sit on exact multiples of ItemHeight, so the division
                ' comes out whole.
                nNodeIndex = Fix(oLabel.Top / tvTreeView.ItemHeight)

                ' select the node at the index called
                nCurNodeIndex = 0
                oCurNode = tvTreeView.TopNode
                ' Walks that many rows along NextVisibleNode. A label past the last row matches
                ' nothing, and the selection stays as it was.
                Do Until oCurNode.NextVisibleNode Is Nothing
                    nCurNodeIndex += 1
                    oCurNode = oCurNode.NextVisibleNode
                    If nCurNodeIndex = nNodeIndex Then
                        tvTreeView.SelectedNode = oCurNode
                        Exit Sub
                    End If
                Loop
            Else
                ' The first label, at Top 0, selects the first row.
                tvTreeView.SelectedNode = tvTreeView.TopNode
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    Private Sub tvTreeView_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) _
        Handles tvTreeView.MouseWheel
        Dim sStack As String = String.Empty

        Try
            ' The delta/"jump" seems to be 120 on my mouse wheel per click.  I have no idea whether this applies to all devices
            Dim nJump As Integer = -CInt(e.Delta * SystemInformation.MouseWheelScrollLines / 120)
            ' A zero jump skips the call.
            If nJump Then
                Call ScrollTreeview(nJump)
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try

    End Sub

    Private Sub ctlNSTreeview_Resize(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.Resize

        Dim sStack As String = String.Empty
        Try
            ' Only growth can leave blank space under the last row, so only then is the tree
            ' pulled down. The bar is resized on every resize.
            If mnFormHeight < Me.Height Then
                Call Me.MoveTreeDown()
            End If
            mnFormHeight = Me.Height
            Call Me.AdjustScrollbar()
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

    ' =================================================================================================
    '   ResetTreeview
    ' =================================================================================================
    ' Resets the tree to scroll it down to the top of the first node in the treeview
    Public Sub ResetTreeview()
        Dim sStack As String = String.Empty
        Try
            ' Both Tops go to 0 together so the labels line up with the first row again before the
            ' bar is recalculated.
            tvTreeView.Top = 0
            pnlSymbolCountLabels.Top = 0

            Call AdjustScrollbar()
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the bar's width back to the label panel only when the bar was actually visible, so
    ''' repeated calls do not keep widening the panel; TurnOnScrollBar is the mirror image.
    ''' </summary>
    Private Sub TurnOffScrollBar()
        If scrControlVScroll.Visible Then
            scrControlVScroll.Visible = False
            pnlSymbolCountLabels.Width += scrControlVScroll.Width
        End If
    End Sub

    Private Sub TurnOnScrollBar()
        If Not scrControlVScroll.Visible Then
            scrControlVScroll.Visible = True
            pnlSymbolCountLabels.Width -= scrControlVScroll.Width
        End If
    End Sub

    ''' <summary>
    ''' Pulls rows hidden above back into view when space below is unused. With 3 rows hidden, 12
    ''' spaces and a VisibleNodeCount of 9, the bottom index is 12 + 3 - 2 = 13 &gt; 9. The tree
    ''' then moves down min(3, 13 - 9) = 3 rows, which is 48 px at 16 px rows, and Top returns to 0.
    ''' </summary>
    Private Sub MoveTreeDown()
        If (TopVisibleNodeIndex() > 0) And (BottomVisibleNodeIndex() > VisibleNodeCount()) Then
            ' scroll down
            tvTreeView.Top += Math.Min(TopVisibleNodeIndex(), BottomVisibleNodeIndex() - VisibleNodeCount()) * _
                              tvTreeView.ItemHeight
            pnlSymbolCountLabels.Top = tvTreeView.Top
        End If
    End Sub

    ' =================================================================================================
    '   pnlSymbolCountLabels_Resize
    ' =================================================================================================
    Private Sub pnlSymbolCountLabels_Resize(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles pnlSymbolCountLabels.Resize

        Dim sStack As String = String.Empty
        Try
            ' Every resize of the panel comes through here, including the width changes from
            ' TurnOnScrollBar and TurnOffScrollBar and the height set by AdjustScrollbar. Each
            ' time, the width is set back to 44 px, so the count column keeps a fixed width.
            pnlSymbolCountLabels.Width = 44
        Catch ex As Exception When modOTError.FilterNativeException( _
              System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            Call modOTError.LogError(ex, Err.Number, Err.Description, _
                                     ex.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                     sStack, True)
        End Try
    End Sub

#End Region

End Class
