''' <summary>
''' A user control that shows a block name in an inner label framed by a border label. It presents
''' itself to its container as a single mouse target. Mouse down, up and move from its own surface
''' and from both labels go to shared handlers. Those handlers re-raise each event with this control
''' as sender. Exceptions thrown by subscribers are logged through the shared error module when its
''' native-exception filter accepts them.
''' </summary>
Friend Class ctlBlockLabel
    Inherits ZenveLor.ctlBase

#Region "Events"

    ''' <summary>
    ''' These events shadow the inherited Control mouse events. Subscribers get this control as
    ''' sender, with the original MouseEventArgs passed unchanged, so coordinates stay relative to
    ''' whichever surface was hit.
    ''' </summary>
    Public Event MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

#End Region

#Region "Construction & Destruction"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Must run after InitializeComponent, because AddHandler on a label that does not yet
        ' exist would throw.
        AddEvents()

    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Sub TranslateForm()
    End Sub

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Overrides Property Text() As String
        Get
            ' Text is stored only in the name label, so reading and writing it always goes through
            ' lblBlockName.
            Text = lblBlockName.Text
        End Get
        Set(ByVal Value As String)
            lblBlockName.Text = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Without these handlers, mouse input landing on either child label would never reach the
    ''' control's own handlers.
    ''' </summary>
    Private Sub AddEvents()
        AddHandler lblBorder.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler lblBorder.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler lblBorder.MouseMove, AddressOf HandlesMouseMoveEvent

        AddHandler lblBlockName.MouseDown, AddressOf HandlesMouseDownEvent
        AddHandler lblBlockName.MouseUp, AddressOf HandlesMouseUpEvent
        AddHandler lblBlockName.MouseMove, AddressOf HandlesMouseMoveEvent
    End Sub

    Private Sub HandlesMouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim sCurrentProcedure As String = String.Empty
        Try
            ' A subscriber's exception is caught here only when the filter returns True; otherwise
            ' it propagates to the caller.
            RaiseEvent MouseDown(Me, e)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCurrentProcedure)
            ' The log entry appends whatever sCurrentProcedure holds after the filter ran, below
            ' the managed stack trace.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & System.Environment.NewLine & System.Environment.NewLine & "NATIVE EXCEPTION INFO/STACK:" & System.Environment.NewLine & sCurrentProcedure, True)
        End Try
    End Sub

    Private Sub HandlesMouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Dim sCurrentProcedure As String = String.Empty
        Try
            ' Same capture and logging pattern as mouse down.
            RaiseEvent MouseUp(Me, e)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCurrentProcedure)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & System.Environment.NewLine & System.Environment.NewLine & "NATIVE EXCEPTION INFO/STACK:" & System.Environment.NewLine & sCurrentProcedure, True)
        End Try
    End Sub

    Private Sub HandlesMouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim sCurrentProcedure As String = String.Empty
        Try
            ' Fires for moves over the border, the name label and the control itself alike.
            RaiseEvent MouseMove(Me, e)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCurrentProcedure)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & System.Environment.NewLine & System.Environment.NewLine & "NATIVE EXCEPTION INFO/STACK:" & System.Environment.NewLine & sCurrentProcedure, True)
        End Try
    End Sub

End Class
