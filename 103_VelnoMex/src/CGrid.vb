Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid

''' <summary>
''' The program's way of running a True DBGrid: the common look (InitGrid), column widths kept in
''' the settings (LoadGrid, SaveGrid), and the row selection of a list grid, reported through
''' SelectionChanged.
''' </summary>
Public Class CGrid

    <Guid(enuMultiSelect_GUID)> _
    Public Enum enuMultiSelect
        enuMultiSelectNone = 0
        enuMultiSelectSimple = 1
        enuMultiSelectExtended = 2
    End Enum

    Private Const GRID_SECTION As String = "Grids"

    ''' <summary>Raised when the selected rows change.</summary>
    Public Event SelectionChanged()

    Private WithEvents moGrid As C1TrueDBGrid
    Private mnMultiSelect As enuMultiSelect
    Private mbPageOneRow As Boolean
    Private mnSelectedRows As New List(Of Integer)

    ''' <summary>
    ''' Takes over the row selection of oGrid. bAllowSort lets a click on a column heading sort the
    ''' rows.
    ''' </summary>
    Public Sub New(ByVal oGrid As C1TrueDBGrid, ByVal nMultiSelect As enuMultiSelect, ByVal bAllowSort As Boolean)
        moGrid = oGrid
        mnMultiSelect = nMultiSelect
        moGrid.MultiSelect = CType(nMultiSelect, MultiSelectEnum)
        moGrid.AllowSort = bAllowSort
    End Sub

    ''' <summary>Scrolling moves one row at a time.</summary>
    Public Property PageOneRow() As Boolean
        Get
            Return mbPageOneRow
        End Get
        Set(ByVal bValue As Boolean)
            mbPageOneRow = bValue
        End Set
    End Property

    ''' <summary>The look every grid of the program shares.</summary>
    Public Shared Sub InitGrid(ByVal oGrid As C1TrueDBGrid)
        oGrid.RecordSelectors = False
        oGrid.MarqueeStyle = MarqueeEnum.HighlightRow
        oGrid.AllowColSelect = False
        oGrid.ExtendRightColumn = True
    End Sub

    ''' <summary>
    ''' Sets the column widths saved for this grid, or anDefaultWidths where none are saved. The
    ''' widths go to the columns by position, also to the columns a later data binding creates.
    ''' </summary>
    Public Shared Sub LoadGrid(ByVal oIni As CIni, ByVal oGrid As C1TrueDBGrid, ByVal anDefaultWidths() As Integer)
        Dim anWidths() As Integer = anDefaultWidths
        Dim sSaved As String = ""
        If oIni IsNot Nothing Then sSaved = oIni.LoadData(GRID_SECTION, GridKey(oGrid), "")
        If sSaved.Length > 0 Then
            Dim asWidths() As String = sSaved.Split(","c)
            ReDim anWidths(asWidths.Length - 1)
            For i As Integer = 0 To asWidths.Length - 1
                anWidths(i) = CInt(Val(asWidths(i)))
            Next
        End If
        ApplyWidths(oGrid, anWidths)
        If anWidths IsNot Nothing Then
            AddHandler oGrid.DataBindingComplete, Sub(sender As Object, e As DataGridViewBindingCompleteEventArgs) ApplyWidths(oGrid, anWidths)
        End If
    End Sub

    ''' <summary>Saves the column widths of the grid.</summary>
    Public Shared Sub SaveGrid(ByVal oIni As CIni, ByVal oGrid As C1TrueDBGrid)
        Dim asWidths As New List(Of String)
        If oIni Is Nothing Then Exit Sub
        For i As Integer = 0 To oGrid.Splits(0).DisplayColumns.Count - 1
            asWidths.Add(CStr(oGrid.Splits(0).DisplayColumns(i).Width))
        Next
        oIni.SaveData(GRID_SECTION, GridKey(oGrid), String.Join(",", asWidths.ToArray()))
    End Sub

    Private Shared Function GridKey(ByVal oGrid As C1TrueDBGrid) As String
        If oGrid.Parent Is Nothing Then Return oGrid.Name
        Return oGrid.Parent.Name & "." & oGrid.Name
    End Function

    Private Shared Sub ApplyWidths(ByVal oGrid As C1TrueDBGrid, ByVal anWidths() As Integer)
        If anWidths Is Nothing Then Exit Sub
        For i As Integer = 0 To Math.Min(anWidths.Length, oGrid.Splits(0).DisplayColumns.Count) - 1
            If anWidths(i) > 0 Then oGrid.Splits(0).DisplayColumns(i).Width = anWidths(i)
        Next
    End Sub

    ''' <summary>Selects row nRow alone and makes it current; -1 selects none.</summary>
    Public Sub SelectRow(ByVal nRow As Integer)
        mnSelectedRows.Clear()
        If nRow >= 0 AndAlso nRow < moGrid.RowCount Then
            mnSelectedRows.Add(nRow)
            moGrid.Row = nRow
        End If
    End Sub

    Public Sub ClearRowSelections()
        mnSelectedRows.Clear()
        moGrid.SelectedRows.Clear()
    End Sub

    ''' <summary>Shows the rows chosen by SelectRow as the grid's selection, and reports it when
    ''' bRaiseEvent is set.</summary>
    Public Sub UpdateRowSelections(ByVal bRaiseEvent As Boolean)
        moGrid.SelectedRows.Clear()
        For Each nRow As Integer In mnSelectedRows
            If nRow < moGrid.RowCount Then moGrid.SelectedRows.Add(nRow)
        Next
        If bRaiseEvent Then RaiseEvent SelectionChanged()
    End Sub

    Private Sub moGrid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moGrid.MouseUp
        ReadSelection()
    End Sub

    Private Sub moGrid_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles moGrid.KeyUp
        ReadSelection()
    End Sub

    ''' <summary>Takes the user's selection from the grid and reports it when it changed.</summary>
    Private Sub ReadSelection()
        Dim nRows As New List(Of Integer)
        For Each nRow As Integer In moGrid.SelectedRows
            nRows.Add(nRow)
        Next
        If nRows.Count = 0 AndAlso moGrid.Row >= 0 Then nRows.Add(moGrid.Row)
        If String.Join(",", nRows) = String.Join(",", mnSelectedRows) Then Exit Sub
        mnSelectedRows = nRows
        RaiseEvent SelectionChanged()
    End Sub
End Class
