Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

''' <summary>
''' An item of a context menu being built: its caption and id, the id of the menu it reports as
''' its parent, whether it starts a new column, its state, and its sub-items (a sub-menu). A
''' CContextMenu shows the tree and reports the item chosen.
''' </summary>
<ComClass(modGUIDs.CMenuItemClassId, modGUIDs.CMenuItemInterfaceId, modGUIDs.CMenuItemEventID)> _
Public Class CMenuItem

    Private msText As String = String.Empty
    Private msId As String = String.Empty
    Private msParentId As String
    Private mbBreak As Boolean
    Private mbEnabled As Boolean = True
    Private mbChecked As Boolean
    Private mbVisible As Boolean = True
    Private ReadOnly mcolItems As New List(Of CMenuItem)

    Public Sub Initialize(ByVal sText As String, ByVal sId As String, ByVal bBreak As Boolean)
        msText = sText
        msId = sId
        mbBreak = bBreak
    End Sub

    ''' <summary>Adds an item under this one; "-" makes a separator.</summary>
    Public Function AddItem(ByVal sText As String, ByVal sId As String, ByVal bBreak As Boolean) As CMenuItem
        Dim oItem As New CMenuItem
        oItem.Initialize(sText, sId, bBreak)
        oItem.msParentId = msId
        mcolItems.Add(oItem)
        Return oItem
    End Function

    ''' <summary>Adds a sub-menu under this one.</summary>
    Public Function AddItem(ByVal oItem As CMenuItem) As CMenuItem
        If oItem Is Nothing Then Return Nothing
        If oItem.msParentId Is Nothing Then oItem.msParentId = msId
        mcolItems.Add(oItem)
        Return oItem
    End Function

    ''' <summary>The item of an id under this one, at any depth (Nothing when there is none).</summary>
    Default Public ReadOnly Property Item(ByVal sId As String) As CMenuItem
        Get
            For Each oItem As CMenuItem In mcolItems
                If String.Compare(oItem.msId, sId, True) = 0 Then Return oItem
                Dim oFound As CMenuItem = oItem(sId)
                If Not oFound Is Nothing Then Return oFound
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Items() As List(Of CMenuItem)
        Get
            Return mcolItems
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    Public ReadOnly Property Id() As String
        Get
            Return msId
        End Get
    End Property

    Public Property ParentId() As String
        Get
            Return If(msParentId, String.Empty)
        End Get
        Set(ByVal sParentId As String)
            msParentId = sParentId
        End Set
    End Property

    Public Property Text() As String
        Get
            Return msText
        End Get
        Set(ByVal sText As String)
            msText = sText
        End Set
    End Property

    Public ReadOnly Property Break() As Boolean
        Get
            Return mbBreak
        End Get
    End Property

    Public Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal bEnabled As Boolean)
            mbEnabled = bEnabled
        End Set
    End Property

    Public Property Checked() As Boolean
        Get
            Return mbChecked
        End Get
        Set(ByVal bChecked As Boolean)
            mbChecked = bChecked
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return mbVisible
        End Get
        Set(ByVal bVisible As Boolean)
            mbVisible = bVisible
        End Set
    End Property

End Class
