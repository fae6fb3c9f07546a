' Replaces a combo box's native drop-down list with a tree view, and keeps one item in the combo
' box: a wrapper around the selected tree node. Opening the drop-down (the arrow, or Alt+Up/Down)
' and closing it (a click on the combo, Enter, Escape, Alt+Up/Down, a mouse selection, or leaving
' the tree) all go through the DroppedDown setter, which shows or hides the tree and raises
' DropDown or CloseUp. The tree's selection events are passed on as BeforeSelect and AfterSelect.
' The two Focus flags are set when the tree closes and cleared by a later tree event, which then
' moves focus back to the combo box. Exceptions that pass FilterNativeException are logged through
' LogError.
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Namespace Controls
Partial Friend Class ComboBoxTree_ComboBox
    Inherits System.Windows.Forms.ComboBox


    ''' <summary>
    ''' Handlers can set Cancel to veto the change. It is raised for tree selections and when
    ''' SelectedItem is set to Nothing.
    ''' </summary>
    Public Event BeforeSelect(ByVal Node As TreeNode, ByRef Cancel As Boolean)
    Public Event AfterSelect()
    Public Event DropDown()
    Public Event CloseUp()

    ''' <summary>
    ''' Stops the DroppedDown setter from running again while it is already running, since showing,
    ''' hiding or focusing the tree can fire events that set it again.
    ''' </summary>
    Private IsDroppingDown As Boolean = False

    ''' <summary>
    ''' Set when a mouse selection closes the tree; the next MouseLeave of the tree clears it and
    ''' moves focus back to the combo box.
    ''' </summary>
    Private FocusOnMouseLeave As Boolean = False
    ''' <summary>
    ''' Set just before a key closes the tree; the next VisibleChanged of the tree clears it and
    ''' moves focus back to the combo box.
    ''' </summary>
    Private FocusOnVisibleChanged As Boolean = False

    Private Const SW_HIDE As Int32 = 0
    ''' <summary>
    ''' Windows sends this message before it paints the native drop-down list box, and LParam holds
    ''' that list box's window handle.
    ''' </summary>
    Private Const WM_CTLCOLORLISTBOX As Int32 = &H134
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As Int32


    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed

        ' The field initializer for TreeView runs before this constructor body, so the tree
        ' already exists here. OnCreateControl sets the rest of the tree's settings.
        TreeView.FullRowSelect = False
        TreeView.HotTracking = True
        TreeView.Indent = 10
        TreeView.ShowPlusMinus = True

    End Sub

    Friend WithEvents TreeView As New ComboBoxTree_TreeView

    Protected Overrides Sub WndProc(ByRef m As Windows.Forms.Message)
        ' Hides the native list every time it is about to paint, so only the tree appears as the
        ' drop-down.
        If m.Msg = WM_CTLCOLORLISTBOX Then
            ShowWindow(m.LParam, SW_HIDE)
        End If

        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Items holds at most one TreeNodeEx, so this property reads and writes the tree's selected
    ''' node through that single item.
    ''' </summary>
    Public Shadows Property SelectedItem() As TreeNode
        Get
            Dim te As TreeNodeEx = CType(MyBase.SelectedItem, TreeNodeEx)
            If te Is Nothing Then
                Return Nothing
            Else
                Return te.TreeNode
            End If
        End Get
        Set(ByVal Value As TreeNode)
            ' With Nothing, the code raises BeforeSelect itself. If the selection is not
            ' cancelled, it clears both the tree selection and the item, then raises AfterSelect.
            If Value Is Nothing Then
                Dim cancel As Boolean = False
                RaiseEvent BeforeSelect(Nothing, cancel)
                If cancel = True Then Exit Property

                TreeView.SelectedNode = Nothing
                Me.Items.Clear()
                RaiseEvent AfterSelect()
            Else
                ' A BeforeSelect handler can refuse this assignment. The identity check that
                ' follows then leaves the item list unchanged.
                TreeView.SelectedNode = Value
                If TreeView.SelectedNode Is Value Then
                    Me.Items.Clear()
                    Me.Items.Add(New TreeNodeEx(Value))
                    SelectedIndex = 0
                End If
            End If
        End Set
    End Property

    Public Property DroppedDown() As Boolean
        Get
            ' Reports whether the tree is visible, not the state of the native list.
            Return TreeView.Visible
        End Get
        Set(ByVal Value As Boolean)

            'try to avoid problems

            If IsDroppingDown = True Then Exit Property

            ' If an exception escapes before the flag is reset at the end, every later call
            ' returns at once.
            IsDroppingDown = True

            If Value = True Then
                If TreeView.Visible = False Then
                    TreeView.BringToFront()
                    TreeView.Show()

                    ' Focus goes to the tree so that its key handlers get Enter, Escape and the
                    ' arrow keys.
                    Me.Focus()
                    TreeView.Focus()

                    RaiseEvent DropDown()
                End If
            Else
                ' CloseUp fires only when the tree was actually visible, so closing twice raises
                ' it once.
                If TreeView.Visible = True Then
                    TreeView.Hide()

                    RaiseEvent CloseUp()
                End If
            End If

            IsDroppingDown = False

        End Set
    End Property

    ''' <summary>
    ''' ToString gives the node's Text, so the combo box shows the node's caption wherever it turns
    ''' an item into text.
    ''' </summary>
    Private Class TreeNodeEx
        Public TreeNode As TreeNode

        Sub New(ByVal Node As TreeNode)
            TreeNode = Node
        End Sub

        Public Overrides Function ToString() As String
            Return TreeNode.Text
        End Function
    End Class

    ''' <summary>
    ''' Only the edit area is painted, because the native list is hidden. The image is the node's
    ''' SelectedImageIndex, or the tree's if the node has none. If the image is taller than
    ''' ItemHeight it is drawn as an ItemHeight square. For example, a 16x16 image with ItemHeight
    ''' 15 is drawn 15x15 at Left+2, and the text starts at Left+17.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Dim sMsg As String = String.Empty

        Try
            ' Index is -1 when Items is empty, for example after SelectedItem is set to Nothing.
            If e.Index = -1 Then Exit Sub
            If (e.State And Windows.Forms.DrawItemState.ComboBoxEdit) <> Windows.Forms.DrawItemState.ComboBoxEdit Then Exit Sub

            Dim tn As TreeNodeEx
            Try
1:              With e
2:                  tn = CType(Me.Items(.Index), TreeNodeEx)
                    Dim imgIndex As Int32
                    Dim rect As Rectangle
                    Dim left As Int32

3:                  .DrawBackground()
4:                  .DrawFocusRectangle()

5:                  left = .Bounds.Left

6:                  If TreeView.ImageList IsNot Nothing Then
7:                      imgIndex = tn.TreeNode.SelectedImageIndex
8:                      If imgIndex < 0 Then imgIndex = TreeView.SelectedImageIndex
9:                      If imgIndex >= 0 Then
10:                         If TreeView.ImageList.ImageSize.Height > Me.ItemHeight Then
11:                             rect = New Rectangle(.Bounds.Left + 2, .Bounds.Top, Me.ItemHeight, Me.ItemHeight)
12:                         Else
13:                             rect = New Rectangle(New Point(.Bounds.Left + 2, .Bounds.Top), TreeView.ImageList.ImageSize)
14:                         End If

15:                         TreeView.ImageList.Draw(.Graphics, rect.Left, rect.Top, rect.Width, rect.Height, imgIndex)

16:                         left += (rect.Width + 2)
17:                         rect = Nothing
18:                     End If
19:                 End If

20:                 Using textBrush As New SolidBrush(.ForeColor)
                        .Graphics.DrawString(tn.TreeNode.Text, Me.Font, textBrush, left, .Bounds.Top + 2)
                    End Using

21:             End With
            Catch ex As Exception
                Throw ex
            Finally
                tn = Nothing
                ' Runs even after a failure, so the base DrawItem event still fires.
                MyBase.OnDrawItem(e)
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' The base is not called. Listeners see the DropDown event that the setter raises.
    ''' </summary>
    Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
        Dim sMsg As String = String.Empty

        Try
            If DroppedDown = False Then
                DroppedDown = True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    Protected Overrides Sub OnCreateControl()
        TreeView.Visible = False
        ' A fixed drop-down height. ImageIndex 0 and SelectedImageIndex 1 are the fallbacks that
        ' OnDrawItem uses.
        TreeView.Height = 194
        TreeView.ImageIndex = 0
        TreeView.SelectedImageIndex = 1
        TreeView.BorderStyle = BorderStyle.FixedSingle
        TreeView.TabIndex = Me.TabIndex
        ' TabStop False keeps tab navigation off the tree. HideSelection False keeps the selected
        ' node highlighted after the tree loses focus.
        TreeView.TabStop = False
        TreeView.HideSelection = False
    End Sub

    ''' <summary>
    ''' Alt+Up or Alt+Down opens the tree, like the key for a normal combo box. Handled stops any
    ''' further handling.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim sMsg As String = String.Empty

        MyBase.OnKeyDown(e)

        Try
            If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
                If e.Modifiers = Keys.Alt Then
                    e.Handled = True
                    DroppedDown = True
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' A click while the tree is open closes it. Focus then goes combo, form, combo, which returns
    ''' it to the combo box.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Dim sMsg As String = String.Empty

        MyBase.OnClick(e)

        Try
1:          If DroppedDown = True Then
2:              DroppedDown = False

3:              Me.Focus()
4:              Me.FindForm().Focus()
5:              Me.Focus()
6:          End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

#Region " TreeView Events "

    ''' <summary>
    ''' Passing the property e.Cancel ByRef copies any value a handler sets back into the tree's
    ''' event arguments, so a veto cancels the tree selection.
    ''' </summary>
    Private Sub TreeView_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView.BeforeSelect
        Dim sMsg As String = String.Empty

        Try
            RaiseEvent BeforeSelect(e.Node, e.Cancel)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the single item with the new node on every selection. Only a mouse selection closes
    ''' the tree, so moving with the keyboard keeps it open while the displayed item follows along.
    ''' </summary>
    Private Sub TreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView.AfterSelect
        Dim sMsg As String = String.Empty

        Try
1:          Me.Items.Clear()
2:          Me.Items.Add(New TreeNodeEx(e.Node))
3:          SelectedIndex = 0

4:          If e.Action = TreeViewAction.ByMouse Then
5:              FocusOnMouseLeave = True
6:              DroppedDown = False
7:          End If

8:          RaiseEvent AfterSelect()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Closes the tree when focus leaves it, except when focus went to the combo box itself; a
    ''' click on the combo is handled in OnClick.
    ''' </summary>
    Private Sub TreeView_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.Leave
        Dim sMsg As String = String.Empty

        Try
            If Me.Focused = False Then
                DroppedDown = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs its refocus once, after a mouse selection, when the pointer leaves the tree.
    ''' </summary>
    Private Sub TreeView_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.MouseLeave
        Dim sMsg As String = String.Empty

        Try
            If FocusOnMouseLeave = True Then
                FocusOnMouseLeave = False

                Me.Focus()
                Me.FindForm().Focus()
                Me.Focus()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs its refocus once, after a key has closed the tree.
    ''' </summary>
    Private Sub TreeView_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView.VisibleChanged
        Dim sMsg As String = String.Empty

        Try
            If FocusOnVisibleChanged = True Then
                FocusOnVisibleChanged = False

                Me.Focus()
                Me.FindForm().Focus()
                Me.Focus()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    Private Sub TreeView_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TreeView.KeyPress
        Dim sMsg As String = String.Empty

        Try
            ' Enter is 13 and Escape is 27. ComboBoxTree_TreeView marks both keys as input keys so
            ' they reach the tree. Both keys only close the tree; Escape does not undo a selection
            ' made with the keyboard.
            If e.KeyChar = Chr(13) OrElse e.KeyChar = Chr(27) Then
                e.Handled = True
                FocusOnVisibleChanged = True
                DroppedDown = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

    Private Sub TreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TreeView.KeyDown
        Dim sMsg As String = String.Empty

        Try
            ' Alt+Up or Alt+Down closes the tree, matching the key in OnKeyDown that opens it.
            If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
                If e.Modifiers = Keys.Alt Then
                    e.Handled = True
                    FocusOnVisibleChanged = True
                    DroppedDown = False
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
            sMsg, True)
        End Try

    End Sub

#End Region


End Class
End Namespace
