' Wraps a combo box whose drop-down part is a tree view in a user control, so a form can pick one
' tree node from a one-line field. Most properties are redeclared so that a value set on this
' control is also pushed to the inner combo box or to its tree view, and the control's height
' always follows the combo box's height. The tree view is given this control's parent and moved
' just below the control on every resize or move. Its width follows the control unless a fixed
' DropDownWidth is set. The inner combo box's DropDown, CloseUp, BeforeSelect and AfterSelect
' events are raised again with this control as sender.
Imports ZenveLor
Namespace Controls
''' <summary>
''' AfterSelect is the event the designer wires up on a double-click, and the toolbox shows the
''' standard combo box icon.
''' </summary>
<System.ComponentModel.DefaultEvent("AfterSelect"), _
System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.ComboBox))> _
Friend Class ComboBoxTree
    Inherits System.Windows.Forms.UserControl

    Public Delegate Sub AfterSelectEventHandler(ByVal sender As Object)
    ''' <summary>
    ''' Cancel is ByRef so that a handler can set it to True and the choice flows back to the code
    ''' that raised the event.
    ''' </summary>
    Public Delegate Sub BeforeSelectEventHandler(ByVal sender As Object, ByVal Node As TreeNode, ByRef Cancel As Boolean)
    Public Delegate Sub CloseUpEventHandler(ByVal sender As Object)
    Public Delegate Sub DropDownEventHandler(ByVal sender As Object)

    Public Event DropDown As DropDownEventHandler
    Public Event CloseUp As CloseUpEventHandler
    Public Event BeforeSelect As BeforeSelectEventHandler
    Public Event AfterSelect As AfterSelectEventHandler

    ''' <summary>
    ''' Fixed drop-down width in pixels, or -1 when the tree view should track this control's width.
    ''' DropDownWidth stores any value of zero or less as -1, and Size, Width and the resize handler
    ''' all treat zero or less as "track".
    ''' </summary>
    Private p_DropDownWidth As Integer = -1

    ''' <summary>
    ''' Pairs a node with a cancel flag that starts as False.
    ''' </summary>
    Friend Class SelectEventArgs
        Public Node As TreeNode
        Public Cancel As Boolean

        Public Sub New(ByVal Node As TreeNode)
            Me.Node = Node
            Me.Cancel = False
        End Sub
    End Class

    Public Sub New()

        ' This call is required by Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Overloads hides the base member rather than overriding it, so these setters run only when
    ''' the property is set through a ComboBoxTree reference; set through a Control reference, only
    ''' the base value changes. The requested height is ignored: Size(200, 50) with a combo box 21
    ''' high gives 200 x 21, and the tree becomes 200 wide unless a fixed width is set.
    ''' </summary>
    Public Overloads Property Size() As Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal Value As Size)
            MyBase.Size = New Size(Value.Width, ComboBox.Height)
            ' Set drop down width
            If p_DropDownWidth <= 0 Then ComboBox.TreeView.Width = Value.Width
        End Set
    End Property

    Overloads Property Height() As Integer
        Get
            Return MyBase.Height
        End Get
        Set(ByVal Value As Integer)
            ' The combo box may adjust the height it is given, so the control copies back the
            ' height the combo box ends up with rather than the requested one.
            ComboBox.Height = Value
            MyBase.Height = ComboBox.Height
        End Set
    End Property

    Overloads Property Width() As Integer
        Get
            Return MyBase.Width
        End Get
        Set(ByVal Value As Integer)
            MyBase.Width = Value
            ' Set drop down width
            If p_DropDownWidth <= 0 Then ComboBox.TreeView.Width = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(System.Drawing.Color), "Window")> _
    Overloads Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
            ' Only the combo box gets the color; the tree view keeps its own.
            ComboBox.BackColor = Value
        End Set
    End Property

    Overloads Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            ComboBox.ForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid; the image goes to the tree view rather than the combo box.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Overloads _
    Property BackgroundImage() As Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal Value As Image)
            MyBase.BackgroundImage = Value
            ComboBox.TreeView.BackgroundImage = Value
        End Set
    End Property

    Overloads Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As Font)
            MyBase.Font = Value
            ComboBox.Font = Value
        End Set
    End Property

    Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
            ComboBox.Enabled = Value
        End Set
    End Property

    Overloads Property ContextMenu() As ContextMenu
        Get
            Return MyBase.ContextMenu
        End Get
        Set(ByVal Value As ContextMenu)
            MyBase.ContextMenu = Value
            ComboBox.ContextMenu = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Property SelectedNode() As TreeNode
        Get
            ' The combo box's SelectedItem is handed back as the selected node; nothing here
            ' checks that a node set from code belongs to the tree.
            Return ComboBox.SelectedItem
        End Get
        Set(ByVal Value As TreeNode)
            ComboBox.SelectedItem = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), _
    System.ComponentModel.DefaultValue(16)> _
    Property ItemHeight() As Integer
        Get
            Return ComboBox.ItemHeight
        End Get
        Set(ByVal Value As Integer)
            ' Zero or negative heights fall back to 16, the declared default, so -5 becomes 16.
            If Value <= 0 Then Value = 16
            ComboBox.ItemHeight = Value
            ' Goes through this class's Height setter, which resyncs the control to whatever
            ' height the combo box took after the new item height.
            Height = ComboBox.Height
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(0)> _
    Property ImageIndex() As Integer
        Get
            Return ComboBox.TreeView.ImageIndex
        End Get
        Set(ByVal Value As Integer)
            ComboBox.TreeView.ImageIndex = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(1)> _
    Property SelectedImageIndex() As Integer
        Get
            Return ComboBox.TreeView.SelectedImageIndex
        End Get
        Set(ByVal Value As Integer)
            ComboBox.TreeView.SelectedImageIndex = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior")> _
    Property ImageList() As ImageList
        Get
            Return ComboBox.TreeView.ImageList
        End Get
        Set(ByVal Value As ImageList)
            ComboBox.TreeView.ImageList = Value
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(-1)> _
    Property DropDownWidth() As Integer
        Get
            Return p_DropDownWidth
        End Get
        Set(ByVal Value As Integer)
            ' Zero or less switches back to tracking: -1 is stored and the tree is sized to the
            ' control's current width at once, so setting 0 on a 150-wide control gives a 150-wide
            ' tree.
            If Value <= 0 Then
                p_DropDownWidth = -1
                ComboBox.TreeView.Width = Width
            Else
                ' A positive value pins the tree's width, and later Size or Width changes leave
                ' the tree alone.
                p_DropDownWidth = Value
                ComboBox.TreeView.Width = p_DropDownWidth
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(194)> _
    Property DropDownHeight() As Integer
        Get
            Return ComboBox.TreeView.Height
        End Get
        Set(ByVal Value As Integer)
            ' Zero or negative heights restore 194, the declared default.
            If Value > 0 Then
                ComboBox.TreeView.Height = Value
            Else
                ComboBox.TreeView.Height = 194
            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False), System.ComponentModel.Browsable(False)> _
    Property DroppedDown() As Boolean
        Get
            Return ComboBox.DroppedDown
        End Get
        Set(ByVal Value As Boolean)
            ComboBox.DroppedDown = Value
        End Set
    End Property

    ''' <summary>
    ''' Gives callers the inner tree view so they can fill and inspect its nodes directly.
    ''' </summary>
    Function TreeView() As TreeView
        Return ComboBox.TreeView
    End Function

    Function ContainsNode(ByVal sText As String) As Boolean
        Dim aNode As TreeNode

        ' Only root-level nodes are checked, and children are not searched. The compare ignores
        ' case, so "Apple" matches a node titled "APPLE", and the first match ends the loop.
        For Each aNode In TreeView().Nodes
            If String.Compare(sText, aNode.Text, True) = 0 Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Handles both Resize and Move because the tree view lives in the parent's coordinate space,
    ''' not inside this control, so it must be repositioned whenever this control's bounds change.
    ''' </summary>
    Private Sub UserControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize, MyBase.Move
        Dim sProcName As String = String.Empty
        ' The When filter calls FilterNativeException first. The exception is caught and logged,
        ' with the sProcName text appended to its stack trace, only when the filter returns True;
        ' otherwise it keeps going up the call stack.
        Try

            ' Snaps the control back to the combo box's height; when the two already match, the
            ' assignment changes nothing.
            Height = ComboBox.Height

            ' Set drop down top/left
            ComboBox.TreeView.Left = Left
            ' Puts the tree directly below the control: a control at Top 40 that is 21 high puts
            ' the tree at Top 61.
            ComboBox.TreeView.Top = Top + Height

            ' Set drop down width
            If p_DropDownWidth <= 0 Then ComboBox.TreeView.Width = Width

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Private Sub ComboBox_DropDown() Handles ComboBox.DropDown
        Dim sProcName As String = String.Empty
        ' Same filter-and-log pattern as in the resize handler; subscribers receive this control
        ' as sender, never the inner combo box.
        Try

            RaiseEvent DropDown(Me)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        Dim sProcName As String = String.Empty
        Try

            ' The tree view becomes a sibling of this control in the same parent, so it can show
            ' outside this control's one-line bounds. This is also why the Left and Top copied in
            ' the resize handler are valid: both are parent coordinates.
            ComboBox.TreeView.Parent = Parent
            MyBase.OnParentChanged(e)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Private Sub ComboBox_AfterSelect() Handles ComboBox.AfterSelect
        Dim sProcName As String = String.Empty
        Try

            ' The node is not passed along; subscribers read SelectedNode to find what was picked.
            RaiseEvent AfterSelect(Me)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Private Sub ComboBox_BeforeSelect(ByVal Node As TreeNode, ByRef Cancel As Boolean) Handles ComboBox.BeforeSelect
        Dim sProcName As String = String.Empty
        Try

            ' Cancel is passed by reference, so a subscriber that sets it to True hands that
            ' decision back to the inner combo box's BeforeSelect.
            RaiseEvent BeforeSelect(Me, Node, Cancel)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Private Sub ComboBox_CloseUp() Handles ComboBox.CloseUp
        Dim sProcName As String = String.Empty
        Try

            ' Raised with this control as sender, matching DropDown, so subscribers can pair the
            ' two without knowing about the inner combo box.
            RaiseEvent CloseUp(Me)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Protected Overrides Sub OnCreateControl()
        ' When the control is created, the combo box takes the control's color: Window, the
        ' DefaultValue on BackColor, unless the designer or code set another.
        ComboBox.BackColor = MyBase.BackColor
        MyBase.OnCreateControl()
    End Sub

    Private Sub ComboBoxTree_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim sProcName As String = String.Empty
        Try


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Private Sub ComboBoxTree_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim sProcName As String = String.Empty
        Try


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox.SelectedIndexChanged
        Dim sProcName As String = String.Empty
        Try


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Log special exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcName, True)
        End Try
    End Sub
End Class
End Namespace
