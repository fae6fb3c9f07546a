' Turns a ComboBox into a picker for a TreeView node. The TreeView stands in for the combo's own
' list, whose native window is hidden as it is about to paint. The TreeView's visibility is the
' single dropped-down state, which is opened and closed through DroppedDown. A node picked in the
' tree is wrapped and becomes the combo's only item, and the edit area is owner-drawn with the
' node's image and text. The three Boolean flags carry a pending focus return from the handler
' that closes the tree to a later MouseLeave or VisibleChanged event.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ZenveLor

Namespace Controls
Partial Friend Class ComboBoxTreeClass

	''' <summary>
	''' Cancel is passed ByRef, so a handler that sets it to True stops the selection. This applies
	''' whether the selection comes from the tree or from SelectedItem = Nothing.
	''' </summary>
	Public Event BeforeSelect(ByVal Node As TreeNode, ByRef Cancel As Boolean)
	Public Event AfterSelect()
	Public Event DropDown()
	Public Event CloseUp()

	Friend WithEvents TreeView As New TreeView

	''' <summary>
	''' Wraps a node so the ComboBox's item list can hold it and show the node's text through
	''' ToString.
	''' </summary>
	Private Class TreeNodeEx
		Public TreeNode As TreeNode

		Public Sub New(ByVal Node As TreeNode)
			TreeNode = Node
		End Sub

		Public Overrides Function ToString() As String
			Return TreeNode.Text
		End Function

	End Class

	Private IsDroppingDown As Boolean = False 'prevent re-entering DroppedDown
	Private FocusOnMouseLeave As Boolean = False 'set focus back to combobox after selecting item
	Private FocusOnVisibleChanged As Boolean = False 'set focus back to combobox after closing treeview

	Private Const WM_CTLCOLORLISTBOX As Integer = &H134

	Public Sub New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		DrawMode = DrawMode.OwnerDrawFixed

	End Sub

	''' <summary>
	''' Windows sends WM_CTLCOLORLISTBOX with the combo's list box handle in LParam just before that
	''' list paints. Hiding that handle keeps the native list out of view, so only the TreeView
	''' shows.
	''' </summary>
	Protected Overloads Overrides Sub WndProc(ByRef m As Message)

		If m.Msg = WM_CTLCOLORLISTBOX Then
			ShowWindow(m.LParam, SW_HIDE)
		End If
		MyBase.WndProc(m)

	End Sub

	''' <summary>
	''' Items never holds more than the one wrapper added in TreeView_AfterSelect, so the getter
	''' unwraps that wrapper or returns Nothing.
	''' </summary>
	Public Overloads Property SelectedItem() As TreeNode
		Get
			Dim Node As TreeNodeEx = CType(MyBase.SelectedItem, TreeNodeEx)
			If Node Is Nothing Then Return Nothing Else Return Node.TreeNode
		End Get
		Set(ByVal Node As TreeNode)
			' Clearing the selection raises BeforeSelect and AfterSelect directly. If a handler
			' cancels, the tree and the items are left unchanged.
			If Node Is Nothing Then
				Dim Cancel As Boolean = False
				RaiseEvent BeforeSelect(Nothing, Cancel)
				If Cancel Then Exit Property
				TreeView.SelectedNode = Nothing
				Items.Clear()
				RaiseEvent AfterSelect()
			Else
				' Assigning the node lets the TreeView's own select events run, and
				' TreeView_AfterSelect then rebuilds Items.
				TreeView.SelectedNode = Node
			End If
		End Set
	End Property

	Public Property DroppedDown() As Boolean
		Get
			Return TreeView.Visible
		End Get
		Set(ByVal DoShow As Boolean)
			' Focus calls and Hide can fire Leave or VisibleChanged handlers that set DroppedDown
			' again. The guard makes those nested calls return without doing anything.
			If IsDroppingDown Then Exit Property
			IsDroppingDown = True
			If DoShow Then
				If Not TreeView.Visible Then
					TreeView.BringToFront()
					TreeView.Show()
					' The combo gets focus first and the tree second, so TreeView_Leave's Focused
					' check applies once the tree loses focus.
					Focus()
					TreeView.Focus()
					RaiseEvent DropDown()
				End If
			Else
				If TreeView.Visible Then
					TreeView.Hide()
					RaiseEvent CloseUp()
				End If
			End If
			IsDroppingDown = False
		End Set
	End Property

	Protected Overloads Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
		Dim StackTrace As String = String.Empty
		Try
			Dim Node As TreeNodeEx
			Dim X, Index As Integer
			Dim Rect As Rectangle

			' Only the edit portion is drawn, because the real list is hidden. An index of -1
			' means there is no item to draw.
			If e.Index = -1 Then Exit Sub
			If (e.State And DrawItemState.ComboBoxEdit) <> DrawItemState.ComboBoxEdit Then Exit Sub

			Try
				Node = DirectCast(Items(e.Index), TreeNodeEx)
				e.DrawBackground()
				e.DrawFocusRectangle()

				X = e.Bounds.Left
				If TreeView.ImageList IsNot Nothing Then
					' The node's own SelectedImageIndex comes first, and the tree's
					' SelectedImageIndex is the fallback. A negative result draws no image.
					Index = Node.TreeNode.SelectedImageIndex
					If Index < 0 Then Index = TreeView.SelectedImageIndex
					If Index >= 0 Then
						' An image taller than the item is scaled down to an ItemHeight square.
						' For example, 32x32 images with ItemHeight 16 draw at 16x16 from Left+2,
						' and the text starts at Left+18.
						If TreeView.ImageList.ImageSize.Height > ItemHeight Then
							Rect = New Rectangle(e.Bounds.Left + 2, e.Bounds.Top, ItemHeight, ItemHeight)
						Else
							Dim pt As New Point(e.Bounds.Left + 2, e.Bounds.Top)
							Rect = New Rectangle(pt, TreeView.ImageList.ImageSize)
						End If
						TreeView.ImageList.Draw(e.Graphics, Rect.Left, Rect.Top, Rect.Width, Rect.Height, Index)
						X = X + Rect.Width + 2
						Rect = Nothing
					End If
				End If
				Using TextBrush As New SolidBrush(e.ForeColor)
					e.Graphics.DrawString(Node.TreeNode.Text, Font, TextBrush, X, e.Bounds.Top + 2)
				End Using

			Catch ex As Exception
				Throw ex
			Finally
				Node = Nothing
				' Runs even when drawing fails, so DrawItem subscribers are still raised.
				MyBase.OnDrawItem(e)
			End Try
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try

	End Sub

	Protected Overloads Overrides Sub OnDropDown(ByVal e As System.EventArgs)
		Dim StackTrace As String = String.Empty

		Try
			' The user's drop-down request opens the tree in place of the native list.
			If Not DroppedDown Then DroppedDown = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Protected Overloads Overrides Sub OnCreateControl()
		' The tree starts hidden and stays out of the tab order, so it is reached only through
		' DroppedDown.
		TreeView.Visible = False
		TreeView.Height = 194
		TreeView.ImageIndex = 0
		TreeView.SelectedImageIndex = 1
		TreeView.BorderStyle = BorderStyle.FixedSingle
		TreeView.TabIndex = TabIndex
		TreeView.TabStop = False
		TreeView.HideSelection = False
	End Sub

	Protected Overloads Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
		Dim StackTrace As String = String.Empty

		Try
			If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
				' Alt+Up or Alt+Down opens the tree. TreeView_KeyDown closes it with the same
				' keys.
				If e.Modifiers = Keys.Alt Then
					e.Handled = True
					DroppedDown = True
				End If
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Protected Overloads Overrides Sub OnClick(ByVal e As System.EventArgs)
		Dim StackTrace As String = String.Empty

		Try
			' A click while the tree is open closes it. Focus then passes through the form and
			' back to the combo, the same sequence the MouseLeave and VisibleChanged handlers use.
			If DroppedDown Then
				DroppedDown = False
				Focus()
				FindForm().Focus()
				Focus()
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_BeforeSelect(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles TreeView.BeforeSelect
		Dim StackTrace As String = String.Empty

		Try
			RaiseEvent BeforeSelect(e.Node, e.Cancel)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView.AfterSelect
		Dim StackTrace As String = String.Empty

		Try
			' The selected node replaces any earlier item. SelectedIndex 0 makes the edit area
			' draw that node.
			Items.Clear()
			Items.Add(New TreeNodeEx(e.Node))
			SelectedIndex = 0
			' Only a mouse pick closes the tree. Keyboard moves update the selection while the
			' tree stays open, and focus returns once the pointer leaves the tree.
			If e.Action = TreeViewAction.ByMouse Then
				FocusOnMouseLeave = True
				DroppedDown = False
			End If
			RaiseEvent AfterSelect()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TreeView.KeyPress
		Dim StackTrace As String = String.Empty

		Try
			' Enter and Escape both close the tree and keep the node already applied in
			' AfterSelect.
			If e.KeyChar = Chr(Keys.Enter) OrElse e.KeyChar = Chr(Keys.Escape) Then
				e.Handled = True
				FocusOnVisibleChanged = True
				DroppedDown = False
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView.Leave
		Dim StackTrace As String = String.Empty

		Try
			' Skips closing when focus moved to the combo itself, as happens during its own Focus
			' calls.
			If Not Focused Then DroppedDown = False
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView.MouseLeave
		Dim StackTrace As String = String.Empty

		Try
			If FocusOnMouseLeave Then
				FocusOnMouseLeave = False
				Focus()
				FindForm().Focus()
				Focus()
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView.VisibleChanged
		Dim StackTrace As String = String.Empty

		Try
			' The flag is set before DroppedDown = False, so the focus return happens when Hide
			' changes visibility.
			If FocusOnVisibleChanged Then
				FocusOnVisibleChanged = False
				Focus()
				FindForm().Focus()
				Focus()
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	Private Sub TreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TreeView.KeyDown
		Dim StackTrace As String = String.Empty

		Try
			If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
				If e.Modifiers = Keys.Alt Then
					e.Handled = True
					FocusOnVisibleChanged = True
					DroppedDown = False
				End If
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), StackTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & StackTrace, True)
		End Try
	End Sub

	''' <summary>
	''' Win32 ShowWindow, called with SW_HIDE from WndProc.
	''' </summary>
	<DllImport("user32", EntryPoint:="ShowWindow", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
	Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Integer
	End Function

	Private Const SW_HIDE As Integer = &H0

End Class
End Namespace
