Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' A chart window as the launcher sees it (IWindowInfo): IVTMDIMainUI.CreateDirectXForm hands a
''' new frmDirectX back under this interface, gives it its window id, and reads its client area;
''' the form's events report that id (mnWindowID) to goConverted. mdiMain, which shows its panel
''' instead, implements the interface again for MainPanel.
''' </summary>
Partial Public Class frmDirectX
    Implements IWindowInfo

    ''' <summary>The id the launcher gave this window; every event forwarded to goConverted names it.</summary>
    Protected mnWindowID As Short
    ''' <summary>A window handle reported in place of the form's own when set (0: the form's).</summary>
    Protected mnCustomWindowHandle As Integer
    ''' <summary>Set once the window has been closed through IWindowInfo.Close.</summary>
    Protected mbClosed As Boolean

    Private ReadOnly Property IWindowInfo_Handle() As Integer Implements IWindowInfo.Handle
        Get
            Return Me.Handle.ToInt32
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Left() As Integer Implements IWindowInfo.Left
        Get
            Return Me.Left
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Top() As Integer Implements IWindowInfo.Top
        Get
            Return Me.Top
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Width() As Integer Implements IWindowInfo.Width
        Get
            Return Me.Width
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Height() As Integer Implements IWindowInfo.Height
        Get
            Return Me.Height
        End Get
    End Property

    ''' <summary>The scale is the client area in pixels, from 0,0.</summary>
    Private ReadOnly Property IWindowInfo_ScaleLeft() As Integer Implements IWindowInfo.ScaleLeft
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_ScaleTop() As Integer Implements IWindowInfo.ScaleTop
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_ScaleWidth() As Integer Implements IWindowInfo.ScaleWidth
        Get
            Return Me.ClientSize.Width
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_ScaleHeight() As Integer Implements IWindowInfo.ScaleHeight
        Get
            Return Me.ClientSize.Height
        End Get
    End Property

    Private Sub IWindowInfo_MoveIt(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) Implements IWindowInfo.MoveIt
        Me.SetBounds(nLeft, nTop, nWidth, nHeight)
    End Sub

    Private Sub IWindowInfo_Refresh() Implements IWindowInfo.Refresh
        Me.Refresh()
    End Sub

    Private Sub IWindowInfo_Close() Implements IWindowInfo.Close
        mbClosed = True
        Me.Close()
    End Sub

    Private Property IWindowInfo_WindowState() As Short Implements IWindowInfo.WindowState
        Get
            Return CShort(Me.WindowState)
        End Get
        Set(ByVal nValue As Short)
            Me.WindowState = CType(nValue, FormWindowState)
        End Set
    End Property

    Private Property IWindowInfo_WindowID() As Short Implements IWindowInfo.WindowID
        Get
            Return mnWindowID
        End Get
        Set(ByVal nValue As Short)
            mnWindowID = nValue
        End Set
    End Property

    Private ReadOnly Property IWindowInfo_IsFormClosed() As Boolean Implements IWindowInfo.IsFormClosed
        Get
            Return mbClosed
        End Get
    End Property
End Class
