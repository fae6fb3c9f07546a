' Drag-and-drop editing of the strategy flowchart's voting tree, plus setup and shutdown of the
' control. Each CVotingTree node holds its children in maoTree, and slot 0 is treated as the next
' block in line. The hit-test functions compare the dragged block's centre (mnX/mnY less
' mnOffsetX/mnOffsetY, plus half of mnCurrentBlockWidth/mnCurrentBlockHeight) with the block
' controls on pnlFlowChart to pick a parent and child by control name. MoveTree then runs
' ValidateMove, RestructureTree and InsertExistingTree in that order, so a rejected move leaves
' the tree untouched. Every edit may replace moTree, the shared root.
#Region "Imports"

Imports ZenveLor
Imports ZenveLor.CStrategyBlockBase

#End Region

Partial Public Class ctlStrategyFlowChart
	Inherits ctlBase

#Region "Constants"

#End Region

#Region "Member Variables"

#End Region

#Region "New Code"
	''' <summary>
	''' Returns the name of a block above the drop point that accepts several connections and whose
	''' right edge plus half of mnSpacingX lies right of the drop centre, or "" when none qualifies;
	''' nRightPos receives that right edge plus half spacing. The first candidate's distance fixes
	''' the threshold and it is never lowered, so the last candidate within it wins: with distances
	''' 60, 30 and then 50 in control order, the 50 block is returned.
	''' </summary>
	Private Function GetRightVerticalParent(ByRef nRightPos As Integer) As String
		Dim j As Integer
		Dim i As Integer
		Dim colVotingTree As System.Collections.SortedList
		Dim nRightPosTemp As Integer = 0
		Dim sParentBlockID As String = ""

		' Looked up by control name, so each block control's Name must be a key in the tree
		' collection.
		colVotingTree = moTree.GetTreeCollection

		For j = 0 To pnlFlowChart.Controls.Count - 1
			Dim oBlock As VTVotingEngine110.ctlBlock
			Dim oVotingTree As CVotingTree
			Dim oControl As Control

			oControl = pnlFlowChart.Controls.Item(j)

			If TypeOf oControl Is VTVotingEngine110.ctlBlock Then
				' Only blocks whose bottom edge lies above the drop centre are considered.
				If mnY - mnOffsetY + mnCurrentBlockHeight \ 2 > oControl.Bottom Then
					If oControl.Left + oControl.Width + mnSpacingX \ 2 > mnX - mnOffsetX + mnCurrentBlockWidth \ 2 Then
						oVotingTree = colVotingTree(oControl.Name)
						If oVotingTree.moBlock.AcceptsMultipleConnections = True Then
							' Set once from the first qualifying block and not updated afterwards.
							If nRightPosTemp = 0 Then
								nRightPosTemp = oControl.Left + oControl.Width - (mnX - mnOffsetX + mnCurrentBlockWidth \ 2)
							End If
							If oControl.Left + oControl.Width - (mnX - mnOffsetX + mnCurrentBlockWidth \ 2) <= nRightPosTemp Then
								sParentBlockID = oControl.Name
								nRightPos = oControl.Left + oControl.Width + mnSpacingX \ 2
							End If
						End If
					End If
				End If
			End If
		Next

		' Stays "" when no control passes all the tests, and nRightPos is then left as the caller
		' passed it.
		GetRightVerticalParent = sParentBlockID

	End Function

	''' <summary>
	''' Picks the block in the drop centre's row, meaning its top and bottom widened by half of
	''' mnSpacingY, that has the largest right edge, skipping the given parent. nBlockRight starts
	''' at 0 and the comparison is strict, so on a tie the earlier control is kept. Returns "" if no
	''' block is in that row.
	''' </summary>
	Private Function DetermineFirstChild(ByVal sParentBlockID As String) As String
		Dim i As Integer
		Dim j As Integer
		Dim nBlockRight As Integer
		Dim sChildBlockID As String

		sChildBlockID = ""

		For i = 0 To Me.pnlFlowChart.Controls.Count - 1
			Dim oBlock As VTVotingEngine110.ctlBlock
			Dim oControl As Control

			oControl = pnlFlowChart.Controls.Item(i)

			If TypeOf oControl Is VTVotingEngine110.ctlBlock Then
				If (mnY - mnOffsetY + mnCurrentBlockHeight \ 2 <= (oControl.Bottom + mnSpacingY \ 2)) And _
				(mnY - mnOffsetY + mnCurrentBlockHeight \ 2 >= (oControl.Top - mnSpacingY \ 2)) And _
				(oControl.Left + oControl.Width > nBlockRight) Then
					If oControl.Name <> sParentBlockID Then
						sChildBlockID = oControl.Name
						nBlockRight = oControl.Left + oControl.Width
					End If
				End If
			End If
		Next

		Return sChildBlockID
	End Function

	''' <summary>
	''' True when the pointer ends within ORIG_LINE_SPACING_Y of the block's original centre on both
	''' axes, which treats the drag as no move. Offsets are not subtracted here, unlike the other
	''' hit tests. Otherwise the function falls through and returns False.
	''' </summary>
	Private Function FalseDrag() As Boolean

		Dim nHalfBlockHeight As Integer
		Dim nHalfBlockWidth As Integer

		nHalfBlockHeight = mnCurrentBlockHeight \ 2
		nHalfBlockWidth = mnCurrentBlockWidth \ 2

		If (mnX < moBlockOrigLocation.X + nHalfBlockWidth + ORIG_LINE_SPACING_Y) And _
			(mnX > moBlockOrigLocation.X + nHalfBlockWidth - ORIG_LINE_SPACING_Y) And _
			(mnY < moBlockOrigLocation.Y + nHalfBlockHeight + ORIG_LINE_SPACING_Y) And _
			(mnY > moBlockOrigLocation.Y + nHalfBlockHeight - ORIG_LINE_SPACING_Y) Then

			Return True

		End If

	End Function

	''' <summary>
	''' True when the offset-adjusted drop centre lies on or beyond any edge of pnlFlowChart. The
	''' panel's Left, Top and Bottom are in its container's coordinates.
	''' </summary>
	Private Function OutsideFlowChart() As Boolean
		Dim nHalfBlockHeight As Integer
		Dim nHalfBlockWidth As Integer

		nHalfBlockHeight = mnCurrentBlockHeight \ 2
		nHalfBlockWidth = mnCurrentBlockWidth \ 2

        If (mnX - mnOffsetX + nHalfBlockWidth >= (pnlFlowChart.Left + pnlFlowChart.Width)) Or (mnX - mnOffsetX + nHalfBlockWidth <= pnlFlowChart.Left) Or (mnY - mnOffsetY + nHalfBlockHeight >= pnlFlowChart.Bottom) Or (mnY - mnOffsetY + nHalfBlockHeight <= pnlFlowChart.Top) Then
            Return True
        End If
    End Function

	''' <summary>
	''' Moves an existing block and its subtree from the position recorded at drag start
	''' (msStartParentBlockID, msStartChildBlockID) to the drop position (msLastParentBlockID,
	''' msLastChildBlockID). The SortedList indexer returns Nothing for an absent key, so an empty
	''' ID yields a missing parent or child.
	''' </summary>
	Private Sub MoveTree(ByVal colTreeList As System.Collections.SortedList)
		Dim bValidMove As Boolean
		Dim bHorizontal As Boolean

		Dim bRestructered As Boolean
		Dim oTreeToMove As CVotingTree
		Dim oNewChild As CVotingTree
		Dim oNewParent As CVotingTree
		Dim oOldChild As CVotingTree
		Dim oOldParent As CVotingTree
		Dim oNewTopLevelParent As CVotingTree

		oTreeToMove = colTreeList.Item(msBlockID)

		oOldChild = colTreeList.Item(msStartChildBlockID)

		' bHorizontal becomes False only when GetTopParent found a container other than the
		' recorded start parent, and oOldParent is then that container. So whenever bHorizontal is
		' False, oOldParent is not Nothing, which RestructureTree relies on.
		If Len(msStartParentBlockID) > 0 Then
			oOldParent = colTreeList.Item(msStartParentBlockID)

			oNewTopLevelParent = GetTopParent(colTreeList, oTreeToMove.moBlock.UniqueID)

			If (oNewTopLevelParent Is Nothing = False) Then

				If oOldParent.moBlock.UniqueID = oNewTopLevelParent.moBlock.UniqueID Then
					bHorizontal = True
				Else
					oOldParent = oNewTopLevelParent
					bHorizontal = False
				End If
			Else
				bHorizontal = True
			End If
		Else
			oOldParent = GetTopParent(colTreeList, msBlockID)
			If (oOldParent Is Nothing = False) Then
				bHorizontal = False
			Else
				bHorizontal = True

			End If
		End If

		' New positions are resolved before validation so that ValidateMove can reject a drop onto
		' the block's own subtree.
		oNewChild = colTreeList.Item(msLastChildBlockID)
		oNewParent = colTreeList.Item(msLastParentBlockID)

		bValidMove = ValidateMove(oTreeToMove, oNewChild, oNewParent)

		If bValidMove = False Then
            Exit Sub
        End If

		' Detaching happens only after validation, so an invalid drop never leaves the subtree
		' unlinked.
		bRestructered = RestructureTree(oTreeToMove, oOldChild, oOldParent, bHorizontal)

		InsertExistingTree(colTreeList, oTreeToMove, oOldChild, oOldParent, oNewChild, oNewParent, bRestructered)


	End Sub

	''' <summary>
	''' Rejects a drop whose new child or parent is the moved block itself or lies in its subtree
	''' outside the first branch. It also rejects appending to a parent that already has children
	''' but does not accept several connections.
	''' </summary>
	Private Function ValidateMove(ByVal oTreeToMove As CVotingTree, ByVal oNewChild As CVotingTree, ByVal oNewParent As CVotingTree) As Boolean
		'if we are not inserting in between check if parent accepts multiple children

		If oNewChild Is Nothing = False Then

			' ExistsInTree skips slot 0, the branch RestructureTree hands back to the old parent,
			' so a drop into that branch is allowed.
			If oTreeToMove.maoTree.Length > 1 Then
				If ExistsInTree(oTreeToMove, oNewChild.moBlock.UniqueID, True) = True Then
					Return False
				End If
			End If

			If (oNewChild.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID) Then
				Return False
			End If
		End If


		If (oNewParent Is Nothing = False) Then

			If oTreeToMove.maoTree.Length > 1 Then
				If ExistsInTree(oTreeToMove, oNewParent.moBlock.UniqueID, True) = True Then
					Return False
				End If
			End If

			If (oNewParent.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID) Then
				Return False
			End If

			' Only an append with no new child adds a slot. With a child present, the existing
			' slot 0 is reused.
			If (oNewChild Is Nothing = True) Then
				If oNewParent.maoTree.Length <> 0 Then
					If oNewParent.moBlock.AcceptsMultipleConnections = False Then
						Return False
					End If
				End If
			End If

		End If

		Return True
	End Function

	''' <summary>
	''' Detaches oTreeToMove from oOldParent and returns whether any branch ran. It returns False
	''' only when bHorizontal is True and there is no old parent, meaning the moved block was the
	''' root. Writing slot 0 assumes the moved block occupied slot 0 of its old parent.
	''' </summary>
	Private Function RestructureTree(ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oOldParent As CVotingTree, ByVal bHorizontal As Boolean) As Boolean
		Dim nNewValue As Integer
		Dim nOldValue As Integer
		Dim bHorizontalRearrange As Boolean
		Dim sError As String


		If (oOldChild Is Nothing = False) And (oOldParent Is Nothing = False) And (bHorizontal = True) Then
			If oOldChild.moBlock.UniqueID <> oTreeToMove.moBlock.UniqueID Then
				' Bridges over the moved block: the old parent now points straight to the old
				' child.
				oOldParent.maoTree(0) = oOldChild
				bHorizontalRearrange = True
			Else
				'Rearrange old parent

				If oOldParent.maoTree.Length > 1 Then
					' With siblings present, CleanUpTopParent replaces or removes only the moved
					' entry.
					CleanUpTopParent(oTreeToMove, oOldParent)
				Else

					oOldParent.maoTree = New CVotingTree() {}
				End If
				bHorizontalRearrange = True
			End If

		ElseIf (oOldParent Is Nothing = False) And (bHorizontal = True) Then
			' Removes only the moved block from the old parent.
			If oOldParent.maoTree.Length > 1 Then
				CleanUpTopParent(oTreeToMove, oOldParent)
			Else
				oOldParent.maoTree = New CVotingTree() {}
			End If
			bHorizontalRearrange = True

		ElseIf (bHorizontal = False) Then
            ' oOldParent cannot be Nothing here; see MoveTree.
            If oOldParent.maoTree.Length > 1 Then
                CleanUpTopParent(oTreeToMove, oOldParent)

            Else
                If oOldChild Is Nothing = False Then
                    oOldParent.maoTree(0) = oOldChild
                Else
                    oOldParent.maoTree = New CVotingTree() {}
                End If
            End If
			bHorizontalRearrange = True

		End If

		' InsertExistingTree uses False to decide whether the moved block was a root that needs
		' the root replaced.
		Return bHorizontalRearrange
	End Function

	''' <summary>
	''' Dispatches on which new neighbours exist. When neither exists and nothing was restructured,
	''' the moved block was the root. Its old child then becomes the root, or the tree is emptied
	''' when it had none.
	''' </summary>
	Private Sub InsertExistingTree(ByRef oTreeList As System.Collections.SortedList, ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oOldParent As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree, ByVal bRestructered As Boolean)

		'CASE1: insert in between two blocks --- true true 
		If (oNewChild Is Nothing = False) And (oNewParent Is Nothing = False) Then
			InsertExistingInBetween(oTreeToMove, oOldChild, oOldParent, oNewChild, oNewParent)

			'CASE2: insert at the end -- true false
		ElseIf (oNewParent Is Nothing = False) Then

			InsertExistingAtEnd(oTreeToMove, oOldChild, oNewParent)

			'CASE 3: insert at beginning horizontally

		ElseIf (oNewChild Is Nothing = False) Then

			InsertExistingAtBeginning(oTreeList, oTreeToMove, oOldChild, oNewChild, oNewParent)
		ElseIf Not bRestructered Then
			' Clearing moTree in place keeps the same root object and leaves it without a block.
			If oOldChild Is Nothing Then
				moTree.maoTree = New CVotingTree() {}
				moTree.moBlock = Nothing
			Else
				moTree = oOldChild
			End If
		End If
	End Sub

	''' <summary>
	''' InitTreeArray allocates only for an empty array, so an existing slot 0 of the moved block is
	''' overwritten by the new child. The new child is assumed to sit in slot 0 of the new parent.
	''' </summary>
	Private Sub InsertExistingInBetween(ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oOldParent As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		'Insert new node in between parent and child (node selected)

		InitTreeArray(oTreeToMove, 1)
		If oOldParent Is Nothing Then
			oTreeToMove.maoTree(0) = oNewChild
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(0) = oTreeToMove
			' No old parent means the moved block was the root, so its old child takes over as
			' root.
			moTree = oOldChild
		Else
			oTreeToMove.maoTree(0) = oNewChild
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(0) = oTreeToMove
		End If
	End Sub

	''' <summary>
	''' Inserts the moved block in front of oNewChild. The ByRef oNewParent is overwritten with the
	''' node that holds the new child, which also changes the caller's variable.
	''' </summary>
	Private Sub InsertExistingAtBeginning(ByRef oTreeList As System.Collections.SortedList, ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		Dim j As Integer

		oNewParent = GetTopParent(oTreeList, oNewChild.moBlock.UniqueID)
		If oNewParent Is Nothing = False Then
			' The loop has no exit, so every slot holding the child's ID is redirected.
			For j = 0 To oNewParent.maoTree.Length - 1
				If oNewParent.maoTree(j).moBlock.UniqueID = oNewChild.moBlock.UniqueID Then
					InitTreeArray(oTreeToMove, 1)
					oTreeToMove.maoTree(0) = oNewChild
					oNewParent.maoTree(j) = oTreeToMove

				End If

			Next
		Else
			InitTreeArray(oTreeToMove, 1)
			oTreeToMove.maoTree(0) = oNewChild
		End If
		' The root is fixed last: if the new child was the root, the moved block becomes root; if
		' the moved block was the root, its old child or else the new parent takes its place.
		If moTree.moBlock.UniqueID = oNewChild.moBlock.UniqueID Then
			moTree = oTreeToMove
		ElseIf moTree.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID Then
			If oOldChild Is Nothing = False Then
				moTree = oOldChild
			ElseIf oNewParent Is Nothing = False Then
				moTree = oNewParent
			End If
		End If

	End Sub

	''' <summary>
	''' Drops the moved block's first child, which RestructureTree already relinked, and appends the
	''' rest to oNewParent. For example, children [A,B,C] become [B,C].
	''' </summary>
	Private Sub InsertExistingAtEnd(ByRef oTreeToMove As CVotingTree, ByRef oOldChild As CVotingTree, ByRef oNewParent As CVotingTree)
		Dim j As Integer

		If oTreeToMove.maoTree.Length > 1 Then
			For j = 0 To oTreeToMove.maoTree.Length - 2
				oTreeToMove.maoTree(j) = oTreeToMove.maoTree(j + 1)
			Next
			ReDim Preserve oTreeToMove.maoTree(oTreeToMove.maoTree.Length - 2)
		Else
			oTreeToMove.maoTree = New CVotingTree() {}
		End If
		' If the parent already has children and does not accept several connections, nothing is
		' appended. ValidateMove has already rejected that case for MoveTree.
		If oNewParent.maoTree.Length = 0 Then
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oTreeToMove
		ElseIf oNewParent.moBlock.AcceptsMultipleConnections = True Then
			' ReDim Preserve with the old Length as the upper bound grows the array by one slot.
			ReDim Preserve oNewParent.maoTree(oNewParent.maoTree.Length)
			oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oTreeToMove
		End If
		' If the moved block was the root, its old child becomes root.
		If moTree.moBlock.UniqueID = oTreeToMove.moBlock.UniqueID Then
			moTree = oOldChild
		End If

	End Sub

	''' <summary>
	''' Inserts a newly created block. The third constructor argument sets its child slots: one when
	''' a child will be written to slot 0, none for an append.
	''' </summary>
	Private Sub InsertNewTree(ByRef oTreeList As System.Collections.SortedList, ByRef oBlock As CStrategyBlockBase, ByVal sUniqueID As String, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		'insert new node (what have been expanded)

		Dim oNewTree As CVotingTree

		'CASE1: insert in between two blocks --- true true 
		If (oNewChild Is Nothing = False) And (oNewParent Is Nothing = False) Then

			oNewTree = New CVotingTree(oBlock, sUniqueID, 1)
			InsertNewInBetween(oNewTree, oNewChild, oNewParent)

			'CASE2: insert at the end
		ElseIf (oNewParent Is Nothing = False) Then

			oNewTree = New CVotingTree(oBlock, sUniqueID, 0)
			InsertNewAtEnd(oNewTree, oNewParent)

			'CASE 3: insert at beginning horizontally
		ElseIf (oNewChild Is Nothing = False) Then

			oNewTree = New CVotingTree(oBlock, sUniqueID, 1)
			InsertNewAtBeginning(oTreeList, oNewTree, oNewChild)
		Else

			' With no neighbours the new block becomes the root and holds the old root as its only
			' child.
			oNewTree = New CVotingTree(oBlock, sUniqueID, 1)
			oNewTree.maoTree(0) = moTree
			moTree = oNewTree

		End If
	End Sub

	''' <summary>
	''' Assumes oNewChild sits in slot 0 of oNewParent; that slot is overwritten.
	''' </summary>
	Private Sub InsertNewInBetween(ByRef oNewTree As CVotingTree, ByRef oNewChild As CVotingTree, ByRef oNewParent As CVotingTree)
		'Insert new node in between parent and child (node selected)

		oNewParent.maoTree(0) = oNewTree
		oNewTree.maoTree(0) = oNewChild

	End Sub

	''' <summary>
	''' Finds the child's container. With none found, the child was the root and the new block
	''' becomes root.
	''' </summary>
	Private Sub InsertNewAtBeginning(ByRef oTreeList As System.Collections.SortedList, ByRef oNewTree As CVotingTree, ByRef oNewChild As CVotingTree)
		Dim j As Integer
		Dim oNewParent As CVotingTree
		oNewParent = GetTopParent(oTreeList, oNewChild.moBlock.UniqueID)
		oNewTree.maoTree(0) = oNewChild

		If (oNewParent Is Nothing) Then
			moTree = oNewTree
		Else
			For j = 0 To oNewParent.maoTree.Length - 1
				If oNewParent.maoTree(j).moBlock.UniqueID = oNewChild.moBlock.UniqueID Then
					oNewParent.maoTree(j) = oNewTree
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Same append rules as InsertExistingAtEnd: when the parent already has children and does not
	''' accept several connections, the new block is not attached.
	''' </summary>
	Private Sub InsertNewAtEnd(ByRef oNewTree As CVotingTree, ByRef oNewParent As CVotingTree)

		If (oNewParent.maoTree.Length = 0) Then
			InitTreeArray(oNewParent, 1)
			oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oNewTree
		Else
			If (oNewParent.moBlock.AcceptsMultipleConnections = True) Then
				ReDim Preserve oNewParent.maoTree(oNewParent.maoTree.Length)
				oNewParent.maoTree(oNewParent.maoTree.Length - 1) = oNewTree
			End If
		End If
	End Sub

	''' <summary>
	''' Unlinks oTreeToDelete. With both neighbours, the parent's slot 0 is bridged to the child.
	''' With a child but no parent, nothing changes.
	''' </summary>
	Private Sub DeleteTree(ByRef oTreeList As System.Collections.SortedList, ByRef oTreeToDelete As CVotingTree, ByRef oChild As CVotingTree, ByRef oParent As CVotingTree)

		If (oChild Is Nothing = False) Then

			If (oParent Is Nothing = False) Then
				oParent.maoTree(0) = oChild
			End If

		Else 'child is nothing

			If (oParent Is Nothing = False) Then

				If oParent.maoTree.Length > 1 Then
					CleanUpTopParent(oTreeToDelete, oParent)

				Else
					oParent.maoTree = New CVotingTree() {}
				End If

			Else 'parent is nothing

				' With no neighbours recorded, the container is searched for. The found node is
				' written back through the ByRef oParent.
				oParent = GetTopParent(oTreeList, oTreeToDelete.moBlock.UniqueID)

				If (oParent Is Nothing = False) Then

					CleanUpTopParent(oTreeToDelete, oParent)

				ElseIf oTreeToDelete.maoTree.Length > 0 Then
					' The deleted block was the root, so its first child becomes the new root.
					moTree = oTreeToDelete.maoTree(0)
				Else
					moTree.maoTree = New CVotingTree() {}
					moTree.moBlock = Nothing
				End If

			End If
		End If

	End Sub

	''' <summary>
	''' Returns the first node, in the key order of the list, that has sBlockID among its direct
	''' children. Returns Nothing when no node holds it, as for the root.
	''' </summary>
	Private Function GetTopParent(ByVal colTreeList As System.Collections.SortedList, ByVal sBlockID As String) As CVotingTree
		Dim i As Integer
		Dim oParent As CVotingTree
		Dim oTopParent As CVotingTree

		oTopParent = Nothing

		For Each oParent In colTreeList.Values
			For i = 0 To oParent.maoTree.Length - 1
				If (oParent.maoTree(i).moBlock.UniqueID = sBlockID) Then
					oTopParent = oParent
					Exit For
				End If
			Next

			If (oTopParent Is Nothing = False) Then
				Exit For
			End If

		Next

		GetTopParent = oTopParent

	End Function

	''' <summary>
	''' For the first matching child of oParent that has children, that entry is replaced by its own
	''' first child. For example, [A,X,B] with X over Y becomes [A,Y,B]. A leaf entry is removed
	''' instead by shifting left and shrinking.
	''' </summary>
	Private Sub CleanUpTopParent(ByRef oTreeToDelete As CVotingTree, ByRef oParent As CVotingTree)
		Dim l As Integer
		Dim i As Integer

		For i = 0 To oParent.maoTree.Length - 1
			If oParent.maoTree(i).moBlock.UniqueID = oTreeToDelete.moBlock.UniqueID Then

				If oParent.maoTree(i).maoTree.Length > 0 Then
					oParent.maoTree(i) = oParent.maoTree(i).maoTree(0)
				Else
					For l = i To oParent.maoTree.Length - 2
						oParent.maoTree(l) = oParent.maoTree(l + 1)
					Next
					' With a single leaf entry the upper bound becomes -1, which leaves an empty
					' array.
					ReDim Preserve oParent.maoTree(oParent.maoTree.Length - 2)
					Exit For
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' True when oTree or any node below it has sBlockID. With bIgnoreInitial only the first
	''' child's branch is skipped; the flag is then cleared, and the root ID is still compared.
	''' </summary>
	Private Function ExistsInTree(ByVal oTree As CVotingTree, ByVal sBlockID As String, ByVal bIgnoreInitial As Boolean) As Boolean

		Dim i As Integer

		Dim bExists As Boolean

		If oTree.moBlock.UniqueID = sBlockID Then
			Return True
		Else
			For i = 0 To oTree.maoTree.Length - 1

				If bIgnoreInitial = False Then
					bExists = ExistsInTree(oTree.maoTree(i), sBlockID, False)
				Else
					bIgnoreInitial = False
				End If

				If bExists = True Then
					Exit For
				End If


			Next

			Return bExists
		End If

	End Function

	''' <summary>
	''' Allocates nElements slots only when the array is empty; an existing array is left as is.
	''' </summary>
	Private Sub InitTreeArray(ByRef oTree As CVotingTree, ByVal nElements As Integer)

		If nElements <= 0 Then Exit Sub

		If oTree.maoTree.Length = 0 Then
			ReDim oTree.maoTree(nElements - 1)
		End If

	End Sub
#End Region

	''' <summary>
	''' Saves the timeframe grid when in edit mode. An ini opened here from msProfilePath is
	''' disposed here, while one passed in by the caller is left open.
	''' </summary>
	Public Sub Terminate(ByVal oIni As VelnoMex.CIni)

		Dim bClose As Boolean
		Dim sNativeErr As String = String.Empty

		' Only exceptions for which FilterNativeException returns True are caught; it fills
		' sNativeErr, which is appended to the logged stack. Other exceptions propagate.
		Try

			If oIni Is Nothing Then
				oIni = New VelnoMex.CIni(msProfilePath, "Ini")
				bClose = True
			End If

			If (oIni Is Nothing = False) Then
				If mbEditMode = True Then
					Call VelnoMex.CGrid.SaveGrid(oIni, tdbTimeframes)
				End If
			End If

			If bClose Then
				Call oIni.Dispose()
			End If

		Catch exError As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErr)

			ZenveLor.modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErr, False)

		End Try

	End Sub

	''' <summary>
	''' Stores paths, names and timeframe collections, then draws the chart and builds the menus.
	''' mbInitialized is set only after drawing, timeframe setup and disposal of the ini.
	''' </summary>
	Private Sub Initialize(ByVal sStrategyPath As String, _
						   ByVal sProfilePath As String, _
						   ByVal sResultsPath As String, _
						   ByVal oTree As CVotingTree, _
						   ByVal sProfileName As String, _
						   ByVal sStrategyName As String, _
						   ByVal colAllTimeFrames As System.Collections.SortedList, _
						   ByVal colEnabledTimeFrames As System.Collections.SortedList, _
						   ByVal bAllTimeframes As Boolean, _
						   ByVal sCurrentSetup As String, _
						   ByVal sCurrentTemplate As String, _
						   ByVal bDynOptimized As Boolean, _
						   ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

		Dim oIni As VelnoMex.CIni

		oIni = New VelnoMex.CIni(sProfilePath, "Ini")
		mnZoomInCount = 5
		mcolStrategies = New System.Collections.SortedList
		mdelAddParam = delAddParam

		msStrategyPath = sStrategyPath
		msProfilePath = sProfilePath
		msResultsPath = sResultsPath
		msProfileName = sProfileName
		msStrategyName = sStrategyName

		mcolAllTimeFrames = colAllTimeFrames
		mcolEnabledTimeFrames = colEnabledTimeFrames
		mbAllTimeFrames = bAllTimeframes
		' Dynamic optimization starts off, with its checkbox hidden.
		mbDynamicOptimization = False
		chkDynamicOptimization.Visible = False
		moTree = oTree

		' moTree shares the caller's tree, and a Clone is kept in moTreeOriginal. With no tree,
		' moTreeOriginal is a new empty CVotingTree while moTree stays Nothing.
		If oTree Is Nothing = False Then
			moTreeOriginal = oTree.Clone
			mdSettingsDate = oTree.mdSettingsDate
		Else
			moTreeOriginal = New CVotingTree
		End If

		Call InitDrawing("")


		' Timeframes, setups and chart templates are set up only when no mdelAddBlock has been
		' assigned.
		If ((mdelAddBlock Is Nothing) = True) Then
			InitializeTimeframes(oIni)
			InitializeSetups(sCurrentSetup)
			InitializeChartTemplates(sCurrentTemplate)
		End If

		Call oIni.Dispose()

		mbInitialized = True

		InitializeSDKMenus()

	End Sub

End Class
