' Splits a SQL text into its source tables, its where clause and its order by clause, and joins
' them back on demand; the class is exposed to COM. Setting SQL parses the text into the three
' fields, Source, Criteria and Sort can then be read or replaced one at a time, and reading SQL
' rebuilds the text from whatever the fields hold.
Imports ZenveLor

<ComClass("D7AF3F8E-DA00-4347-9083-6E61D359D065", "54088309-2E48-42BD-A5DD-C7016571D7AE")> _
Public Class CSQL

    ''' <summary>
    ''' Each part keeps its own keyword: msCriteria starts with "where" and msSort with "order by",
    ''' while msSource holds the text before them; all three are Nothing until set.
    ''' </summary>
    Private msSource As String
    Private msCriteria As String
    Private msSort As String

    Private Sub Initialize(ByVal sSQL As String)

        Dim i As Integer
        ' split sort from rest of query
        i = InStr(sSQL, "order by ", vbTextCompare)
        ' InStr here is 1-based and case-insensitive and returns 0 when there is no match, so any
        ' nonzero position counts as true; the first match anywhere in the text is used, and the
        ' sort is cut off first so the where clause does not include it.
        If i Then
            msSort = Trim$(Mid$(sSQL, i))
            sSQL = Trim$(Left$(sSQL, i - 1))
        Else
            msSort = ""
        End If

        ' split criteria from rest of query
        i = InStr(sSQL, "where ", vbTextCompare)
        If i > 0 Then
            ' For "Orders o WHERE o.Id=1 ORDER BY o.Date", the sort is "ORDER BY o.Date", the
            ' criteria "WHERE o.Id=1" and the source "Orders o".
            msCriteria = Trim$(Mid$(sSQL, i))
            sSQL = Trim$(Left$(sSQL, i - 1))
        Else
            msCriteria = ""
        End If

        ' what's left is table or joined tables
        msSource = Trim$(sSQL)

    End Sub
    ' combine sort, criteria and table to make SQL
    Private Function GetFullSQL() As String
        Dim sSQL As String
        sSQL = msSource
        ' Reading Length on a field that is still Nothing throws, so SQL or the part setters must
        ' run first; empty parts are skipped so that no stray spaces appear.
        If msCriteria.Length > 0 Then
            sSQL = sSQL & " " & msCriteria
        End If
        If msSort.Length > 0 Then
            sSQL = sSQL & " " & msSort
        End If
        Return sSQL
    End Function

    Public Property SQL() As String
        Get
            Dim sMyName As String = String.Empty
            ' When the filter accepts an exception, it is logged and the getter then returns
            ' Nothing.
            Try

20:            Return GetFullSQL()

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMyName)
40:            modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace + (vbCrLf + (vbCrLf + ("NATIVE EXCEPTION INFO/STACK:" + (vbCrLf + sMyName))))), False)
            End Try
        End Get
        Set(ByVal Value As String)

            Initialize(Value)

        End Set
    End Property

    Public Property Source() As String
        Get
            Dim sMyName As String = String.Empty
            Try

20:            Return msSource
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMyName)
40:            modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace + (vbCrLf + (vbCrLf + ("NATIVE EXCEPTION INFO/STACK:" + (vbCrLf + sMyName))))), False)
            End Try
        End Get
        Set(ByVal Value As String)

            msSource = Value.Trim()

        End Set
    End Property

    Public Property Criteria() As String
        Get
            Dim sMyName As String = String.Empty
            Try

20:            Return msCriteria
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMyName)
40:            modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace + (vbCrLf + (vbCrLf + ("NATIVE EXCEPTION INFO/STACK:" + (vbCrLf + sMyName))))), False)
            End Try
        End Get
        Set(ByVal Value As String)

            ' The value must carry its own "where" keyword, since GetFullSQL joins the parts with
            ' only a space; a Nothing value makes Trim throw.
            msCriteria = Value.Trim()

        End Set
    End Property

    Public Property Sort() As String
        Get
            Dim sMyName As String = String.Empty
            Try

20:            Return msSort
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMyName)
40:            modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace + (vbCrLf + (vbCrLf + ("NATIVE EXCEPTION INFO/STACK:" + (vbCrLf + sMyName))))), False)
            End Try
        End Get
        Set(ByVal Value As String)

            ' Likewise, the value must start with "order by" for the rebuilt SQL to be valid.
            msSort = Value.Trim()

        End Set
    End Property

End Class
