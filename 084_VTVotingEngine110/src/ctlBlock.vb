' A user control that draws one flowchart block: an ID shown in a label or a check box, and a
' description inside a bordered frame. Clicks and mouse actions on the control and on its child
' controls are re-raised as this class's own events, with the block itself as sender. The context
' menu items raise delete, copy, paste and edit events. Initialize must be called after
' construction to set the name, texts, connection offset, level and optimized state. Paint later
' reads the stored optimized flag, and mouse-down updates the last-button state.
Option Strict On
Option Explicit On
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' Holds display state and a few values for its owner, and leaves all actions to the event
''' subscribers.
''' </summary>
Friend Class ctlBlock
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Mirrors the check box. It is written by chkType_Click on a user click and by the Checked
    ''' setter.
    ''' </summary>
    Dim mbChecked As Boolean
    ''' <summary>
    ''' Only stored and returned through FirstSignal; nothing in this class reads it for display.
    ''' </summary>
    Dim mnFirstSignal As enuSignals
    Dim mnSecondSignal As enuSignals
    ''' <summary>
    ''' Button of the previous mouse-down. It is None until the first press; see
    ''' HandlesMouseDownEvent for when it changes.
    ''' </summary>
    Private mnLastButton As MouseButtons

    ''' <summary>
    ''' Set once by Initialize and exposed through Level; it stays 0 if Initialize is never called.
    ''' </summary>
    Dim mnLevel As Integer
    ''' <summary>
    ''' Stored by Initialize so that every Paint can repaint the frame red rather than white.
    ''' </summary>
    Dim mbOptimized As Boolean

    ''' <summary>
    ''' Copied from the oConnectTo point in Initialize. The Integer coordinates widen to Single
    ''' without loss.
    ''' </summary>
    Friend ConnectOffsetX As Single
    Friend ConnectOffsetY As Single

    ''' <summary>
    ''' Read only inside Initialize, so it must be set before that call to swap the label for the
    ''' check box.
    ''' </summary>
    Friend mbUseCheckBox As Boolean

    ''' <summary>
    ''' These events share their names with inherited Control events and hide them. Handlers
    ''' attached through a ctlBlock reference receive the re-raised versions, whose sender is the
    ''' block even when a child control was hit.
    ''' </summary>
    Public Event Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event DeleteBlock(ByVal oBlock As ctlBlock)
    Public Event CopyBlock(ByVal oBlock As ctlBlock)
    Public Event PasteBlock()
    Public Event CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' AddEvents must run after InitializeComponent, because it attaches handlers to child controls
    ''' that only exist once the designer code has created them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        AddEvents()
    End Sub

    ''' <summary>
    ''' Each paint first stretches the frame to fill the control below its Top. It then sizes the
    ''' description so that it keeps its left margin on both sides plus 2 pixels. For example, a
    ''' width of 120 and lblDescription.Left of 4 give 120 - (4*2 + 2) = 110.
    ''' </summary>
    Private Sub ctlBlock_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Const lPROC_NAME As String = "ctlBlock.ctlBlock_Paint"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            ' With a control height of 80 and fraBorder.Top of 10, the frame becomes 70 high.
            fraBorder.Height = Me.Height - fraBorder.Top
            fraBorder.Width = Me.Width
            lblDescription.Width = fraBorder.Width - (lblDescription.Left * 2 + 2)

            'Set initial background color for description border.
            fraBorder.BackColor = System.Drawing.Color.White

            'Set optimized model background color to red.
            If mbOptimized = True Then
                fraBorder.BackColor = System.Drawing.Color.Red
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub


    ''' <summary>
    ''' Fires for double-clicks on the control's own surface; child controls reach the same event
    ''' through HandlesDoubleClickEvent.
    ''' </summary>
    Private Sub ctlBlock_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick

        Const lPROC_NAME As String = "ctlBlock.ctlBlock_DoubleClick"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent DoubleClick(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only reports the request. Removing the block is left to whoever handles DeleteBlock.
    ''' </summary>
    Private Sub HandlesDeleteMenuItemClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click

        Const lPROC_NAME As String = "ctlBlock.HandlesDeleteMenuItemClickEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent DeleteBlock(Me)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    Private Sub HandlesCopyBlockMenuItemClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopy.Click

        Const lPROC_NAME As String = "ctlBlock.HandlesCopyBlockMenuItemClickEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent CopyBlock(Me)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Carries no block argument, because pasting does not act on this particular block.
    ''' </summary>
    Private Sub HandlespasteBlockMenuItemClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPaste.Click

        Const lPROC_NAME As String = "ctlBlock.HandlespasteBlockMenuItemClickEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent PasteBlock()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Edit reuses the DoubleClick event, so one subscriber handles both double-clicking the block
    ''' and choosing Edit.
    ''' </summary>
    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        Const lPROC_NAME As String = "ctlBlock.mnuEdit_Click"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent DoubleClick(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Has no Handles clause; AddEvents attaches it to the frame and the two labels so that their
    ''' clicks are reported as the block's.
    ''' </summary>
    Private Sub HandlesClickEvent(ByVal sender As Object, ByVal e As System.EventArgs)

        Const lPROC_NAME As String = "ctlBlock.HandlesClickEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent Click(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Also attached to the child controls by AddEvents.
    ''' </summary>
    Private Sub HandlesMouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        Const lPROC_NAME As String = "ctlBlock.HandlesMouseDownEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            ' On the very first press the field is still None, so it is filled first and MouseDown
            ' handlers see the current button. On later presses, handlers see the previous press's
            ' button: after a right press, a left press raises MouseDown while LastMouseButton is
            ' still Right.
            If mnLastButton = MouseButtons.None Then mnLastButton = e.Button
            RaiseEvent MouseDown(Me, e)

            ' Updated only after the event has been raised, which gives the behavior described
            ' above.
            mnLastButton = e.Button
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    Private Sub HandlesMouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        Const lPROC_NAME As String = "ctlBlock.HandlesMouseUpEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent MouseUp(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    Private Sub HandlesMouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

        Const lPROC_NAME As String = "ctlBlock.HandlesMouseMoveEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent MouseMove(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    Private Sub HandlesDoubleClickEvent(ByVal sender As Object, ByVal e As System.EventArgs)

        Const lPROC_NAME As String = "ctlBlock.HandlesDoubleClickEvent"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent DoubleClick(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    Private Sub ctlBlock_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click

        Const lPROC_NAME As String = "ctlBlock.ctlBlock_Click"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            RaiseEvent Click(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reacts to user clicks only. Setting Checked in code changes the box without raising Click,
    ''' so CheckChanged is not raised then.
    ''' </summary>
    Private Sub chkType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkType.Click

        Const lPROC_NAME As String = "ctlBlock.chkType_Click"

        Dim sERROR_NATIVE_INFO As String = String.Empty

        Try

            mbChecked = Me.chkType.Checked
            RaiseEvent CheckChanged(Me, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERROR_NATIVE_INFO)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_NATIVE_INFO, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only the frame and the two labels are wired here; the check box reports through
    ''' chkType.Click alone, and its mouse events are not forwarded.
    ''' </summary>
    Private Sub AddEvents()

        Const lPROC_NAME As String = "ctlBlock.AddEvents"

        AddHandler fraBorder.Click, AddressOf HandlesClickEvent
        AddHandler fraBorder.DoubleClick, AddressOf HandlesDoubleClickEvent
        AddHandler fraBorder.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler fraBorder.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler fraBorder.MouseMove, AddressOf HandlesMouseMoveEvent

        AddHandler lblType.Click, AddressOf HandlesClickEvent
        AddHandler lblType.DoubleClick, AddressOf HandlesDoubleClickEvent
        AddHandler lblType.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler lblType.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler lblType.MouseMove, AddressOf HandlesMouseMoveEvent

        AddHandler lblDescription.Click, AddressOf HandlesClickEvent
        AddHandler lblDescription.DoubleClick, AddressOf HandlesDoubleClickEvent
        AddHandler lblDescription.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler lblDescription.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler lblDescription.MouseMove, AddressOf HandlesMouseMoveEvent

    End Sub

    ''' <summary>
    ''' sUniqueID becomes both the control Name and the displayed ID text, whether that text is
    ''' shown in the label or in the check box.
    ''' </summary>
    Public Sub Initialize(ByVal sUniqueID As String, ByVal sDescription As String, ByVal oConnectTo As System.Drawing.Point, ByVal nLevel As Integer, ByVal bAllowEdit As Boolean, ByVal bOptimized As Boolean)

        Const lPROC_NAME As String = "ctlBlock.Initialize"

        Me.Name = sUniqueID

        ' With editing disallowed the whole menu is removed, so no delete, copy, paste or edit
        ' event can come from this block.
        If bAllowEdit = False Then Me.ContextMenu = Nothing

        ' Even when editing is allowed, Delete can still be disabled by the security check.
        mnuDelete.Enabled = goSecurity.AuthorizedEditFlowchart()

        lblType.Text = sUniqueID

        ' The check box takes over the label's exact position and size, so the layout is unchanged
        ' whichever of the two is shown.
        If mbUseCheckBox = True Then
            chkType.Text = sUniqueID
            lblType.Visible = False
            chkType.Visible = True
            chkType.Location = lblType.Location
            chkType.Size = lblType.Size
        End If

        lblDescription.Text = sDescription

        'Set optimized model background color to red.
        If bOptimized = True Then
            fraBorder.BackColor = System.Drawing.Color.Red
        End If

        Me.ConnectOffsetX = oConnectTo.X
        Me.ConnectOffsetY = oConnectTo.Y
        mnLevel = nLevel

        mbOptimized = bOptimized

    End Sub

    Private ReadOnly Property Description() As String
        Get
            Description = lblDescription.Text
        End Get
    End Property

    ''' <summary>
    ''' The setter updates both the field and the box, but it does not raise CheckChanged.
    ''' </summary>
    Public Property Checked() As Boolean
        Get
            Checked = mbChecked
        End Get
        Set(ByVal Value As Boolean)
            mbChecked = Value
            chkType.Checked = Value
        End Set
    End Property

    Friend Property FirstSignal() As enuSignals
        Get
            FirstSignal = mnFirstSignal
        End Get
        Set(ByVal Value As enuSignals)
            mnFirstSignal = Value
        End Set
    End Property

    Friend Property SecondSignal() As enuSignals
        Get
            SecondSignal = mnSecondSignal
        End Get
        Set(ByVal Value As enuSignals)
            mnSecondSignal = Value
        End Set
    End Property

    ''' <summary>
    ''' Reports the button of the press before the current one, except during the very first press,
    ''' as set by HandlesMouseDownEvent.
    ''' </summary>
    Friend ReadOnly Property LastMouseButton() As MouseButtons
        Get
            LastMouseButton = mnLastButton
        End Get
    End Property

    ''' <summary>
    ''' Returns the nLevel passed to Initialize.
    ''' </summary>
    Friend ReadOnly Property Level() As Integer
        Get
            Level = mnLevel
        End Get
    End Property

End Class
