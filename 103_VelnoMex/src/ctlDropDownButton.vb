Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' A button with a drop-down arrow at its right: a click on the button raises Click, a click on
''' the arrow raises DropdownClick, and ShowContextMenu opens the control's ContextMenu below it
''' (084's filter dialog, 089's chart options and 092's scan editor open their formula libraries
''' with it).
''' </summary>
<Guid(ctlDropDownButton_GUID)> _
Public Class ctlDropDownButton
    Inherits UserControl

    Private Const ARROW_WIDTH As Integer = 16

    Public Event DropdownClick As EventHandler

    Private WithEvents cmdButton As New Button
    Private WithEvents cmdArrow As New Button

    Public Sub New()
        cmdArrow.Text = ChrW(&H25BC)
        cmdArrow.Font = New Font(Font.FontFamily, 6)
        cmdArrow.Dock = DockStyle.Right
        cmdArrow.Width = ARROW_WIDTH
        cmdButton.Dock = DockStyle.Fill
        Controls.Add(cmdButton)
        Controls.Add(cmdArrow)
    End Sub

    ''' <summary>The text on the button (with its access key).</summary>
    Public Property ButtonText() As String
        Get
            Return cmdButton.Text
        End Get
        Set(ByVal sValue As String)
            cmdButton.Text = sValue
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return cmdButton.Text
        End Get
        Set(ByVal sValue As String)
            cmdButton.Text = sValue
        End Set
    End Property

    Public Property TextAlign() As ContentAlignment
        Get
            Return cmdButton.TextAlign
        End Get
        Set(ByVal nValue As ContentAlignment)
            cmdButton.TextAlign = nValue
        End Set
    End Property

    ''' <summary>Opens the ContextMenu under the control.</summary>
    Public Sub ShowContextMenu()
        If ContextMenu IsNot Nothing Then ContextMenu.Show(Me, New Point(0, Height))
    End Sub

    Private Sub cmdButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdButton.Click
        OnClick(e)
    End Sub

    Private Sub cmdArrow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdArrow.Click
        RaiseEvent DropdownClick(Me, e)
    End Sub

End Class
