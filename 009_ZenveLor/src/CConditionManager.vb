''' <summary>
''' Maps condition text to an integer index kept in the ConditionInfo table of a DAO results
''' database, adding a row when the text is new. SetCondition fixes the current text and resolves
''' its index. InsertConditionInfo, DeleteConditionInfo and ConditionIndex all work from that
''' current state, so SetCondition should be called first. GetCondition does the reverse lookup and
''' caches each answer in a sorted list keyed by index, and DeleteConditionInfo drops the current
''' entry from that cache. Errors that FilterNativeException accepts are logged instead of rethrown.
''' </summary>
Public Class CConditionManager

    Private msCondition As String
    ''' <summary>
    ''' This is -1 when no condition is set or after a delete, and 0 when there is no database.
    ''' </summary>
    Private mnConditionIndex As Integer
    Private Const CONDITION_INFO_TABLE As String = "ConditionInfo"
    ''' <summary>
    ''' Index and query names are built by appending these suffixes to the table name, for example
    ''' ConditionInfo_SEEK_CONDITIONS for the index on the text.
    ''' </summary>
    Private Const INDEX_SEEK_INFO As String = "_SEEK_CONDITIONS"
    Private Const INDEX_SEEK_INDEX As String = "_SEEK_INDEX"
    Private Const QUERYDEF_INSERT As String = "_INSERT_CONDITION"
    Private Const QUERYDEF_DELETE As String = "_DELETE_CONDITION"
    Private moDBResults As dao.Database
    ''' <summary>
    ''' Maps index to text and is filled only by GetCondition, so SetCondition adds nothing to it.
    ''' </summary>
    Private mcolConditions As SortedList

    ''' <summary>oDBResults: the results database that holds the ConditionInfo table.</summary>
    Public Sub New(ByVal oDBResults As dao.Database)
        moDBResults = oDBResults
        mcolConditions = New SortedList
    End Sub

    Public Sub SetCondition(sCondition As String)

        Dim sMsg As String = String.Empty

        Try

            If sCondition IsNot Nothing AndAlso sCondition.Length > 0 Then
                msCondition = sCondition
                mnConditionIndex = GetConditionIndex()
            Else
                ' Empty or Nothing input clears the state without touching the database.
                msCondition = ""
                mnConditionIndex = -1
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try

    End Sub

    Public Function GetCondition(nConditionIndex As Integer) As String

        Dim sMsg As String = String.Empty
        Dim sCondition As String

        Try

            If mcolConditions.Contains(nConditionIndex) Then
                GetCondition = CStr(mcolConditions(nConditionIndex))
            Else
                ' With no database, the empty result is returned without caching, so a later call
                ' made with a database still looks it up.
                If moDBResults Is Nothing Then
                    GetCondition = ""
                    Exit Function
                End If
                With moDBResults.OpenRecordset(CONDITION_INFO_TABLE, dao.RecordsetTypeEnum.dbOpenTable)
                    .Index = CONDITION_INFO_TABLE & INDEX_SEEK_INDEX
                    ' Looks the number up through the ConditionInfo_SEEK_INDEX table index, which
                    ' needs a table-type recordset with Index set first.
                    .Seek("=", nConditionIndex)
                    If Not .NoMatch Then
                        sCondition = CStr(.Fields("Condition").Value)
                    Else
                        sCondition = ""
                    End If
                    .Close()
                End With
                ' A miss is cached as empty text, so repeat calls for that index skip the table.
                mcolConditions.Add(nConditionIndex, sCondition)
                GetCondition = sCondition
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try

    End Function

    Public Function InsertConditionInfo() As Boolean

        Dim sMsg As String = String.Empty

        Try
            With moDBResults.QueryDefs(CONDITION_INFO_TABLE & QUERYDEF_INSERT)
                .Parameters("parCondition").Value = msCondition
                .Execute()
            End With
            ' If the exception filter accepts an error, the function ends with its default value,
            ' False.
            Return True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try

    End Function

    Public Function DeleteConditionInfo() As Boolean

        Dim sMsg As String = String.Empty

        Try
            If moDBResults Is Nothing Then
                DeleteConditionInfo = False
                Exit Function
            End If
            With moDBResults.QueryDefs(CONDITION_INFO_TABLE & QUERYDEF_DELETE)
                ' Deletes by text, not index; cached text for that index is dropped below.
                .Parameters("parCondition").Value = msCondition
                .Execute()
            End With
            ' SortedList.Remove ignores a missing key, so deleting a condition whose index was
            ' never cached raises nothing here.
            mcolConditions.Remove(mnConditionIndex)
            mnConditionIndex = -1
            Return True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try

    End Function

    Public ReadOnly Property ConditionIndex() As Integer
        Get
            Dim sMsg As String = String.Empty
            Try
                Return mnConditionIndex
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
            End Try
        End Get

    End Property

    Public ReadOnly Property TableName() As String
        Get
            Dim sMsg As String = String.Empty

            Try
                Return CONDITION_INFO_TABLE
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
            End Try
        End Get

    End Property

    Private Function GetConditionIndex() As Integer

        ' This returns 0, unlike the -1 that SetCondition uses for empty text.
        If moDBResults Is Nothing Then Return 0

        With moDBResults.OpenRecordset(CONDITION_INFO_TABLE, dao.RecordsetTypeEnum.dbOpenTable)
            .Index = CONDITION_INFO_TABLE & INDEX_SEEK_INFO
            .Seek("=", msCondition)
            If Not .NoMatch Then
                GetConditionIndex = CInt(.Fields("ConditionIndex").Value)
            Else
                ' For new text, the insert query adds a row, and the same open recordset is sought
                ' again to read its assigned ConditionIndex. For example, SetCondition with unseen
                ' text inserts it and returns the number the table gave it, or the default 0 if
                ' the second seek still misses.
                InsertConditionInfo()
                .Seek("=", msCondition)
                If Not .NoMatch Then GetConditionIndex = CInt(.Fields("ConditionIndex").Value)
            End If
            .Close()
        End With

    End Function

End Class
