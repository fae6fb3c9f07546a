Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports C1.Win.C1TrueDBGrid

''' <summary>
''' Column editing helpers of the settings grids (084's stops, systems and filter grids, 089's
''' chart options): a column made editable or greyed out, one field set on the selected rows, a
''' typed value checked against the column's data type.
''' </summary>
Partial Public Class CGrid

    ''' <summary>Shows the column as active; bEditable lets the user type in it.</summary>
    Public Shared Sub EnableColumn(ByVal oGrid As C1TrueDBGrid, ByVal sColumn As String, ByVal bEditable As Boolean)
        With oGrid.Splits(0).DisplayColumns(sColumn)
            .Locked = Not bEditable
            .Style.ForeColor = SystemColors.WindowText
        End With
    End Sub

    ''' <summary>Greys the column out and locks it.</summary>
    Public Shared Sub DisableColumn(ByVal oGrid As C1TrueDBGrid, ByVal sColumn As String)
        With oGrid.Splits(0).DisplayColumns(sColumn)
            .Locked = True
            .Style.ForeColor = SystemColors.GrayText
        End With
    End Sub

    ''' <summary>
    ''' Sets sField to vValue in the rows of dtData whose sKeyColumn matches that of a selected
    ''' row of the grid (the current row when none is selected).
    ''' </summary>
    Public Shared Sub SetFields(ByVal oGrid As C1TrueDBGrid, ByVal sKeyColumn As String, ByVal dtData As DataTable, ByVal sField As String, ByVal vValue As Object)
        Dim nRows As New List(Of Integer)
        For Each nRow As Integer In oGrid.SelectedRows
            nRows.Add(nRow)
        Next
        If nRows.Count = 0 AndAlso oGrid.Row >= 0 Then nRows.Add(oGrid.Row)
        For Each nRow As Integer In nRows
            Dim vKey As Object = oGrid.Columns(sKeyColumn).CellValue(nRow)
            For Each oRow As DataRow In dtData.Rows
                If oRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(oRow(sKeyColumn), vKey) Then oRow(sField) = vValue
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when sText converts to oType; otherwise the edit is cancelled and False returned.
    ''' </summary>
    Public Shared Function ValidateGridData(ByVal e As BeforeColUpdateEventArgs, ByVal oType As Type, ByVal sText As String) As Boolean
        Try
            If oType IsNot GetType(String) Then Convert.ChangeType(sText, oType)
            Return True
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            e.Cancel = True
            Return False
        End Try
    End Function

    ''' <summary>Takes the selection the user makes with the mouse (a form calls it from its grid's MouseDown).</summary>
    Public Sub MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ReadSelection()
    End Sub

End Class
