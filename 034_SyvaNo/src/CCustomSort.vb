' Translates between a C1 TrueDBGrid column's sort state and an SQL sort fragment of the form
' "[field] ASC" or "[field] DESC". GetSort reads a display column's DataColumn.Tag to build the
' fragment. SetSort and SetSortEx parse such a fragment back, store the direction in the matching
' column's Tag, and show an arrow bitmap in that column's header while clearing every other
' column. Both setters use the two arrow bitmaps, and Dispose releases them. Exceptions that pass
' the FilterNativeException filter are logged rather than rethrown.
Option Strict Off
Option Explicit On
Imports ZenveLor.modOTError
Imports C1.Win.C1TrueDBGrid
Public Class CCustomSort
    Implements IDisposable

    Private Const SORT_UP_NAME = ".SortUp.bmp"
    Private Const SORT_DOWN_NAME = ".SortDn.bmp"
    ''' <summary>
    ''' Header image for an ascending column, and on the next line for a descending one; SetSort and
    ''' SetSortEx assign these same instances, and Dispose releases them.
    ''' </summary>
    Private moSortUp As Bitmap
    Private moSortDown As Bitmap

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sStack As String = String.Empty

        Try
            'release any memory associated with class variables and/or other objects
            If moSortUp IsNot Nothing Then moSortUp.Dispose()
            If moSortDown IsNot Nothing Then moSortDown.Dispose()
            moSortUp = Nothing
            moSortDown = Nothing

            ' Tells the runtime that no finalizer run is needed once resources are released here.
            GC.SuppressFinalize(Me)
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Function GetSort(ByVal oDisplayColumn As C1DisplayColumn) As String
        Dim sStack As String = String.Empty
        Dim nSortType As SortDirEnum
        Dim sSort As String
        Try
            'get the SQL SORT string for this display column
            Select Case CInt(oDisplayColumn.DataColumn.Tag)
                Case 0 'ascending by keys
                    nSortType = SortDirEnum.Ascending
                Case 2 'ascending by values
                    nSortType = SortDirEnum.Ascending
                Case Else 'case 1 'descending by values
                    nSortType = SortDirEnum.Descending
            End Select
            ' Brackets let field names containing spaces or reserved words pass into the SQL sort
            ' clause.
            sSort = "[" & oDisplayColumn.DataColumn.DataField & "] "
            If nSortType = SortDirEnum.Ascending Then
                sSort = sSort & "ASC"
            Else
                sSort = sSort & "DESC"
            End If
            Return sSort
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
            ' Nothing tells the caller that no sort text could be built.
            Return Nothing
        End Try
    End Function

    Public Sub SetSort(ByVal colDisplayColumns As C1DisplayColumnCollection, ByVal sSort As String)
        Dim sStack As String = String.Empty
        Dim nSortType As SortDirEnum
        Dim oDisplayColumn As C1DisplayColumn
        Dim sColumnName As String
        Try
            ' A null or empty sort leaves every column's Tag and header image untouched.
            If sSort Is Nothing OrElse sSort.Length = 0 Then Exit Sub

            'isolate the column name and direction (asc/desc)
            If sSort.Trim.ToUpper.EndsWith(" DESC") Then
                nSortType = SortDirEnum.Descending
                ' The text-compare Replace strips the suffix in any letter case, e.g. "[Name]
                ' desc" becomes "[Name]".
                sColumnName = Replace(sSort, " Desc", "", 1, -1, CompareMethod.Text)
            Else
                nSortType = SortDirEnum.Ascending
                sColumnName = Replace(sSort, " Asc", "", 1, -1, CompareMethod.Text)
            End If

            'trim brackets from the column name
            sColumnName = Replace(sColumnName, "[", "", 1, -1, CompareMethod.Text)
            sColumnName = Replace(sColumnName, "]", "", 1, -1, CompareMethod.Text)

            'save the sort in the grid's column Tag property
            'and add/remove the sort image from the column's header style
            For Each oDisplayColumn In colDisplayColumns
                ' Matches on the display column's Name; SetSortEx differs only in matching on
                ' DataColumn.DataField.
                If StrComp(oDisplayColumn.Name, sColumnName, CompareMethod.Text) = 0 Then
                    oDisplayColumn.DataColumn.Tag = nSortType
                    If nSortType = SortDirEnum.Ascending Then
                        oDisplayColumn.HeadingStyle.ForegroundImage = moSortUp
                    Else
                        oDisplayColumn.HeadingStyle.ForegroundImage = moSortDown
                    End If
                    ' Puts the arrow to the right of the header caption.
                    oDisplayColumn.HeadingStyle.ForeGroundPicturePosition = ForeGroundPicturePositionEnum.RightOfText
                Else
                    'clear this columns sort direction
                    oDisplayColumn.DataColumn.Tag = SortDirEnum.None
                    oDisplayColumn.HeadingStyle.ForegroundImage = Nothing
                End If
            Next
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same parsing and marking as SetSort, but the sort text is compared with each column's bound
    ''' DataField, which is what GetSort builds its fragment from.
    ''' </summary>
    Public Sub SetSortEx(ByVal colDisplayColumns As C1DisplayColumnCollection, ByVal sSort As String)
        Dim sStack As String = String.Empty
        Dim nSortType As SortDirEnum
        Dim oDisplayColumn As C1DisplayColumn
        Dim sColumnName As String
        Try
            If sSort Is Nothing OrElse sSort.Length = 0 Then Exit Sub

            'isolate the column name and direction (asc/desc)
            If sSort.Trim.ToUpper.EndsWith(" DESC") Then
                nSortType = SortDirEnum.Descending
                sColumnName = Replace(sSort, " Desc", "", 1, -1, CompareMethod.Text)
            Else
                nSortType = SortDirEnum.Ascending
                sColumnName = Replace(sSort, " Asc", "", 1, -1, CompareMethod.Text)
            End If

            'trim brackets from the column name
            sColumnName = Replace(sColumnName, "[", "", 1, -1, CompareMethod.Text)
            sColumnName = Replace(sColumnName, "]", "", 1, -1, CompareMethod.Text)

            'save the sort in the grid's column Tag property
            'and add/remove the sort image from the column's header style
            For Each oDisplayColumn In colDisplayColumns
                ' Case-insensitive match against the field name, e.g. "[Name] DESC" marks the
                ' column bound to "name".
                If StrComp(oDisplayColumn.DataColumn.DataField, sColumnName, CompareMethod.Text) = 0 Then
                    oDisplayColumn.DataColumn.Tag = nSortType
                    If nSortType = SortDirEnum.Ascending Then
                        oDisplayColumn.HeadingStyle.ForegroundImage = moSortUp
                    Else
                        oDisplayColumn.HeadingStyle.ForegroundImage = moSortDown
                    End If
                    oDisplayColumn.HeadingStyle.ForeGroundPicturePosition = ForeGroundPicturePositionEnum.RightOfText
                Else
                    'clear this columns sort direction
                    oDisplayColumn.DataColumn.Tag = SortDirEnum.None
                    oDisplayColumn.HeadingStyle.ForegroundImage = Nothing
                End If
            Next
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

End Class
