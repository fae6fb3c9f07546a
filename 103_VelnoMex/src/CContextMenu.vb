Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' A context menu built from a CMenuItem tree: it shows at a point of a control and reports the
''' item chosen with the id of its parent menu and its own id.
''' </summary>
<ComClass(modGUIDs.CContextMenuClassId, modGUIDs.CContextMenuInterfaceId, modGUIDs.CContextMenuEventID)> _
Public Class CContextMenu
    Implements IDisposable

    Public Event Click(ByVal sParentId As String, ByVal sId As String)

    Private moStrip As ContextMenuStrip
    Private ReadOnly mcolItems As New Dictionary(Of String, ToolStripMenuItem)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Builds the menu from the sub-items of a root item.</summary>
    Public Sub Initialize(ByVal oRoot As CMenuItem)
        Dispose()
        moStrip = New ContextMenuStrip
        AddItems(moStrip.Items, oRoot)
    End Sub

    Private Sub AddItems(ByVal colTarget As ToolStripItemCollection, ByVal oParent As CMenuItem)
        For Each oItem As CMenuItem In oParent.Items
            If oItem.Text = "-" Then
                colTarget.Add(New ToolStripSeparator)
                Continue For
            End If
            Dim oMenuItem As New ToolStripMenuItem(oItem.Text)
            oMenuItem.Enabled = oItem.Enabled
            oMenuItem.Checked = oItem.Checked
            oMenuItem.Visible = oItem.Visible
            oMenuItem.Tag = oItem
            If oItem.Count > 0 Then
                AddItems(oMenuItem.DropDownItems, oItem)
            Else
                AddHandler oMenuItem.Click, AddressOf MenuItem_Click
            End If
            If oItem.Id.Length > 0 Then mcolItems(oItem.Id) = oMenuItem
            colTarget.Add(oMenuItem)
        Next
    End Sub

    Private Sub MenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As CMenuItem = CType(CType(sender, ToolStripMenuItem).Tag, CMenuItem)
        RaiseEvent Click(oItem.ParentId, oItem.Id)
    End Sub

    ''' <summary>The shown item of an id (Nothing when there is none).</summary>
    Public ReadOnly Property Menu(ByVal sId As String) As ToolStripMenuItem
        Get
            Dim oMenuItem As ToolStripMenuItem = Nothing
            mcolItems.TryGetValue(sId, oMenuItem)
            Return oMenuItem
        End Get
    End Property

    ''' <summary>Shows the menu at a point of a control.</summary>
    Public Sub Show(ByVal oControl As Control, ByVal nX As Integer, ByVal nY As Integer)
        If moStrip Is Nothing Then Exit Sub
        moStrip.Show(oControl, nX, nY)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mcolItems.Clear()
        ' Closed first, with its open submenus (a submenu painted after its strip was disposed failed).
        If Not moStrip Is Nothing Then moStrip.Close() : moStrip.Dispose()
        moStrip = Nothing
    End Sub

End Class
