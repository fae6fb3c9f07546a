' Sorts an array of TypeSortRecord in place by one chosen field, ascending or descending.
' SortRecords stores the field choice and the direction in fields and passes the object itself to
' Array.Sort. Compare reads that state on every call, so the fields must be set before sorting
' begins.
Option Strict Off
Option Explicit On

Imports ZenveLor

<ComClass("561117DF-A9C4-481F-BA2A-70E1083FF961", "EF7EA366-DAB7-40A3-881A-629AF9A7CCB7")> Public Class CSort
    Implements IComparer

    Private mnSortType As enuSortType
    Private mbAscending As Boolean

    Public Sub SortRecords(ByVal nSortType As enuSortType, ByVal bAscending As Boolean, ByRef atSortRecords() As TypeSortRecord)
        Dim sExtInfo As String = String.Empty
        Try
            ' A Nothing or empty array is returned untouched, and the sort settings keep their
            ' previous values.
            If atSortRecords Is Nothing OrElse atSortRecords.Length <= 0 Then Exit Sub

            mnSortType = nSortType
            mbAscending = bAscending
            ' Array.Sort is not stable, so records that compare equal may change their relative
            ' order.
            Array.Sort(atSortRecords, Me)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExtInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Descending order swaps the operands rather than negating the result.
    ''' </summary>
    Private Function IComparer_Compare(ByVal oX As Object, ByVal oY As Object) As Integer Implements IComparer.Compare
        Dim n As Integer
        If TypeOf oX Is TypeSortRecord AndAlso TypeOf oY Is TypeSortRecord Then
            Dim tSortRecordX As TypeSortRecord = CType(oX, TypeSortRecord)
            Dim tSortRecordY As TypeSortRecord = CType(oY, TypeSortRecord)

            Select Case mnSortType
                Case enuSortType.enuDataSingle
                    If mbAscending Then
                        Return tSortRecordX.fDataSingle.CompareTo(tSortRecordY.fDataSingle)
                    Else
                        Return tSortRecordY.fDataSingle.CompareTo(tSortRecordX.fDataSingle)
                    End If
                Case enuSortType.enuDataInteger
                    If mbAscending Then
                        Return tSortRecordX.nDataInteger.CompareTo(tSortRecordY.nDataInteger)
                    Else
                        Return tSortRecordY.nDataInteger.CompareTo(tSortRecordX.nDataInteger)
                    End If
                Case enuSortType.enuDataString
                    If mbAscending Then
                        ' A binary comparison orders strings by character code, so it is
                        ' case-sensitive and uppercase letters sort before lowercase.
                        Return StrComp(tSortRecordX.sDataString, tSortRecordY.sDataString, CompareMethod.Binary)
                    Else
                        Return StrComp(tSortRecordY.sDataString, tSortRecordX.sDataString, CompareMethod.Binary)
                    End If
                ' For any other sort type, and for arguments that are not TypeSortRecord, the
                ' function reaches its end and returns 0, so such records count as equal.
                Case Else
                    If n Then Return n
            End Select
        End If
    End Function

End Class
