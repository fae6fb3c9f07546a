' Holds one dated history entry with an interest rate and separate IV parameters for calls and
' puts. Records order by Date alone, against either another record or a bare DateTime, so a list
' of them can be sorted or searched by date.
Imports System.Runtime.InteropServices

Public Structure TypeOptionableHistoryRecord
    Implements IComparable

    Public [Date] As DateTime
    Public fInterestRate As Single
    Public tParamsCalls As TypeIVParams
    Public tParamsPuts As TypeIVParams

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo


        Const sFILENAME = "TypeOptionableHistoryRecord.vb"
        Dim sNativeErrInfo As String = String.Empty
        Try

            ' Another record compares by its Date. Anything else is cast to DateTime, so a record
            ' dated day 5 compared with day 3 returns a positive value.
            If TypeOf obj Is TypeOptionableHistoryRecord = True Then
                Return Me.Date.CompareTo(DirectCast(obj, TypeOptionableHistoryRecord).Date)
            Else
                Return Me.Date.CompareTo(DirectCast(obj, DateTime))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Function
End Structure
