Option Strict Off
Option Explicit On

Imports C1.Win.C1TrueDBGrid

Partial Public Class CGrid

    ''' <summary>
    ''' Shows the sort of oView (for example "[Symbol] DESC, [Date]") on oGrid: its first column
    ''' gets the heading's sort arrow. An empty sort leaves the headings plain.
    ''' </summary>
    Public Shared Sub SetSort(ByVal oView As System.Data.DataView, ByVal oGrid As C1TrueDBGrid)
        For Each oColumn As System.Windows.Forms.DataGridViewColumn In CType(oGrid, System.Windows.Forms.DataGridView).Columns
            oColumn.HeaderCell.SortGlyphDirection = System.Windows.Forms.SortOrder.None
        Next
        If oView Is Nothing OrElse String.IsNullOrEmpty(oView.Sort) Then Exit Sub

        Dim asParts() As String = oView.Sort.Split(","c)(0).Trim.Split(" "c)
        Dim sField As String = asParts(0).Trim("["c, "]"c)
        Dim bDescending As Boolean = asParts.Length > 1 AndAlso String.Compare(asParts(asParts.Length - 1), "DESC", True) = 0
        For Each oColumn As System.Windows.Forms.DataGridViewColumn In CType(oGrid, System.Windows.Forms.DataGridView).Columns
            If String.Compare(oColumn.DataPropertyName, sField, True) = 0 Then
                oColumn.HeaderCell.SortGlyphDirection = If(bDescending, System.Windows.Forms.SortOrder.Descending, System.Windows.Forms.SortOrder.Ascending)
            End If
        Next
    End Sub

End Class
