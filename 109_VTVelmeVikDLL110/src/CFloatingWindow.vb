' Adapts a WinForms Form to IWindowInfo so the chart code can drive a floating chart window like
' any other. Position, size, state, refresh and close all read or act on the form itself. The
' window id is the only state held here, and whoever registers the window sets it.
Option Strict Off
Option Explicit On

''' <summary>A floating chart's window (089's frmChartFloating) as a chart window (IWindowInfo).</summary>
Friend Class CFloatingWindow
    Implements IWindowInfo

    Private ReadOnly moForm As Form
    Private mnWindowID As Short

    Friend Sub New(ByVal oForm As Form)
        moForm = oForm
    End Sub

    Public ReadOnly Property Handle() As Integer Implements IWindowInfo.Handle
        Get
            ' Reading Form.Handle forces the form's window handle to be created if it does not
            ' exist yet.
            Return moForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Left() As Integer Implements IWindowInfo.Left
        Get
            Return moForm.Left
        End Get
    End Property

    Public ReadOnly Property Top() As Integer Implements IWindowInfo.Top
        Get
            Return moForm.Top
        End Get
    End Property

    Public ReadOnly Property Width() As Integer Implements IWindowInfo.Width
        Get
            Return moForm.Width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer Implements IWindowInfo.Height
        Get
            Return moForm.Height
        End Get
    End Property

    Public ReadOnly Property ScaleLeft() As Integer Implements IWindowInfo.ScaleLeft
        Get
            ' The client area's origin is always 0,0, so the Scale properties give the drawable
            ' area in pixels.
            Return 0
        End Get
    End Property

    Public ReadOnly Property ScaleTop() As Integer Implements IWindowInfo.ScaleTop
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property ScaleWidth() As Integer Implements IWindowInfo.ScaleWidth
        Get
            ' ClientSize leaves out the borders and title bar, so this is less than Width for a
            ' framed form.
            Return moForm.ClientSize.Width
        End Get
    End Property

    Public ReadOnly Property ScaleHeight() As Integer Implements IWindowInfo.ScaleHeight
        Get
            Return moForm.ClientSize.Height
        End Get
    End Property

    Public Sub MoveIt(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) Implements IWindowInfo.MoveIt
        moForm.SetBounds(nLeft, nTop, nWidth, nHeight)
    End Sub

    Public Sub Refresh() Implements IWindowInfo.Refresh
        ' Form.Refresh invalidates the form and its children and repaints them at once, not on a
        ' later paint message.
        moForm.Refresh()
    End Sub

    Public Sub Close() Implements IWindowInfo.Close
        moForm.Close()
    End Sub

    Public Property WindowState() As Short Implements IWindowInfo.WindowState
        Get
            ' The FormWindowState values pass through as numbers: Normal 0, Minimized 1, Maximized
            ' 2.
            Return CShort(moForm.WindowState)
        End Get
        Set(ByVal nValue As Short)
            moForm.WindowState = CType(nValue, FormWindowState)
        End Set
    End Property

    Public Property WindowID() As Short Implements IWindowInfo.WindowID
        Get
            Return mnWindowID
        End Get
        Set(ByVal nValue As Short)
            mnWindowID = nValue
        End Set
    End Property

    Public ReadOnly Property IsFormClosed() As Boolean Implements IWindowInfo.IsFormClosed
        Get
            ' IsDisposed becomes True once the form is disposed, for example after Close on a
            ' modeless form.
            Return moForm.IsDisposed
        End Get
    End Property
End Class
