' Builds the paths of the application's database files under modAppUtils.AppPath, reads a stored
' login from the INI table, checks whether a DAO table exists, moves binary field data between DAO
' fields and memory streams, applies a saved sort string to a C1TrueDBGrid, and drops the
' sub-second part of a date. OTDBPath and INITableName together locate the INI store that
' GetNSLogin opens through CIni. AppendBinaryData writes a stream in pieces that ReadBinaryData
' later reads back in one piece. Every member wraps its body in a Try whose Catch filter calls
' modOTError.FilterNativeException. When that filter accepts, the error is logged and the member
' returns its type's default value; otherwise the exception propagates. Option Compare Text makes
' the file's default string comparisons case-insensitive.
Option Compare Text

Public Class CDBUtils
    ''' <summary>
    ''' Section name and key prefix under which GetNSLogin finds the stored login; the key names are
    ''' this prefix plus "_Username" or "_Password".
    ''' </summary>
    Private Const INI_SECTION_DATA_SETTINGS As String = "Data Settings"
    Private Const INI_ITEM_OMNIDATA As String = "OmniData"
    ''' <summary>
    ''' Size in bytes of each piece AppendBinaryData passes to DAO AppendChunk; only the last piece
    ''' of a stream may be smaller.
    ''' </summary>
    Private Const CHUNK_SIZE As Integer = 16384

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so every member is reached
    ''' through the class name as Shared.
    ''' </summary>
    Private Sub New()

    End Sub
    '==========================================================================================================================
    ' FUNCTION: OTDBPath
    '==========================================================================================================================
    Public Shared Function OTDBPath() As String
        ' Passed to FilterNativeException in the Catch filter, then appended to the logged stack
        ' text; every member below repeats this pattern.
        Dim sSource As String = String.Empty

        Try
            ' Full path of the main .otd database in the application folder; GetNSLogin hands it
            ' to CIni together with INITableName.
            OTDBPath = modAppUtils.AppPath & "\VelmeVik.otd"

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ' Reached only when the filter accepts the exception; after logging, the function
            ' returns Nothing because no value was assigned.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '==========================================================================================================================
    ' FUNCTION: BrokerageDBPath
    '==========================================================================================================================
    Public Shared Function BrokerageDBPath() As String
        Dim sSource As String = String.Empty

        Try
            ' The brokerage database sits in a Brokerage subfolder of the application path.
            BrokerageDBPath = modAppUtils.AppPath & "\Brokerage\Brokerage.otd"

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '==========================================================================================================================
    ' FUNCTION: ProfileDBPath
    '==========================================================================================================================
    Public Shared Function ProfileDBPath(ByVal sProfile As String) As String
        Dim sSource As String = String.Empty

        Try
            ' The profile name is used unchanged, so "Main" gives AppPath & "\Profiles\Main.vtp".
            ProfileDBPath = modAppUtils.AppPath & "\Profiles\" & sProfile & ".vtp"

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '==========================================================================================================================
    ' FUNCTION: INITableName
    '==========================================================================================================================
    Public Shared Function INITableName() As String
        Dim sSource As String = String.Empty

        Try
            ' Table name passed to CIni, together with OTDBPath, when the INI store is opened.
            INITableName = "INI"

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '==========================================================================================================================
    ' FUNCTION: WebINIPath
    '==========================================================================================================================
    Public Shared Function WebINIPath() As String
        Dim sSource As String = String.Empty

        Try
            ' Unlike the other paths, this one is not prefixed with AppPath and starts with a
            ' backslash.
            WebINIPath = "\Database\VTWeb.INI"

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    '==========================================================================================================================
    ' PROC: GetNSLogin
    '==========================================================================================================================
    Public Shared Sub GetNSLogin(ByRef sDalrizaID As String, ByRef sPassword As String)
        Dim sSource As String = String.Empty

        Try
            ' Both values come from the same CIni instance, which is disposed once they have been
            ' read.
            Dim hINI As CIni = New CIni(OTDBPath(), INITableName())
            ' The results travel back through the ByRef parameters; if a caught error occurs, they
            ' keep whatever was assigned before the failure.
            sDalrizaID = hINI.LoadData(INI_SECTION_DATA_SETTINGS, INI_ITEM_OMNIDATA & "_Username", "")
            sPassword = hINI.LoadData(INI_SECTION_DATA_SETTINGS, INI_ITEM_OMNIDATA & "_Password", "")
            hINI.Dispose()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    '==========================================================================================================================
    ' FUNCTION: TableExists
    '==========================================================================================================================
    <CLSCompliant(False)> _
    Public Shared Function TableExists(ByVal oDB As DAO.Database, _
                                    ByVal sTableName As String) As Boolean
        Dim sSource As String = String.Empty

        Try
            Dim bExists As Boolean = False
            Dim iTable As Integer

            ' Linear scan over TableDefs; for a database with no tables the body never runs and
            ' the result stays False.
            For iTable = 0 To (oDB.TableDefs.Count - 1)
                With oDB.TableDefs(iTable)
                    ' The text comparison is case-insensitive, so "Orders" matches a table named
                    ' "ORDERS"; the loop stops at the first match.
                    If StrComp(.Name, sTableName, CompareMethod.Text) = 0 Then
                        bExists = True
                        Exit For
                    End If
                End With
            Next

            TableExists = bExists

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '==========================================================================================================================
    ' FUNCTION: ReadBinaryData
    '==========================================================================================================================
    <CLSCompliant(False)> _
    Public Shared Function ReadBinaryData(ByVal oField As DAO.Field) As System.IO.BinaryReader
        Dim sSource As String = String.Empty

        Try
            Dim oData() As Byte
            Dim oStream As System.IO.MemoryStream
            Dim oReader As System.IO.BinaryReader
            Dim iFieldSize As Integer

            ' A Null or missing field value yields Nothing instead of a reader, so callers must
            ' check for Nothing before reading.
            If IsDBNull(oField.Value) Or oField.Value Is Nothing Then
                ReadBinaryData = Nothing
            Else
                iFieldSize = oField.FieldSize

                ' The whole field is fetched in one GetChunk call from offset 0 for FieldSize
                ' bytes, the counterpart of the piecewise writes in AppendBinaryData.
                oData = oField.GetChunk(0, iFieldSize)
                oStream = New System.IO.MemoryStream(oData)
                ' The reader wraps a new MemoryStream that starts at position 0; the caller owns
                ' both the reader and its stream.
                oReader = New System.IO.BinaryReader(oStream)

                ReadBinaryData = oReader
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '==========================================================================================================================
    ' PROC: AppendBinaryData
    '==========================================================================================================================
    <CLSCompliant(False)> _
    Public Shared Sub AppendBinaryData(ByVal oStream As System.IO.MemoryStream, _
                                    ByVal oField As DAO.Field)
        Dim sSource As String = String.Empty

        Try
            Dim oChunk() As Byte
            Dim iBufferSize As Integer

            iBufferSize = CHUNK_SIZE

            ' Write the output.
            oStream.Position = 0
            ' The stream is rewound first, so its entire content is written wherever the caller
            ' left Position; an empty stream writes nothing.
            Do While oStream.Position < oStream.Length
                ' Size the chunk.
                If (oStream.Position + iBufferSize) > oStream.Length Then
                    ' Shrinks the last chunk to the bytes that remain: a 40000-byte stream gives
                    ' chunks of 16384, 16384 and 7232, each in an array of exactly that size.
                    iBufferSize = CInt(oStream.Length - oStream.Position)
                End If

                ' Copy the next chunk into our byte array.
                ReDim oChunk(0 To iBufferSize - 1)
                ' Read advances Position by the bytes copied, which moves the loop toward Length.
                oStream.Read(oChunk, 0, iBufferSize)

                ' Save this chunk in the database.
                oField.AppendChunk(oChunk)
            Loop

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    '==========================================================================================================================
    ' PROC: SetSort
    '==========================================================================================================================
    Public Shared Sub SetSort(ByVal sSort As String, _
                            ByVal oGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Dim sSource As String = String.Empty

        Try
            Dim sNewSort As String
            Dim eDirection As C1.Win.C1TrueDBGrid.SortDirEnum
            Dim sColumnName As String

            ' Sort text that is Nothing or empty leaves the grid unchanged.
            If sSort Is Nothing OrElse sSort.Length = 0 Then
                Exit Sub
            End If

            ' DESC anywhere in the text selects Descending; any other text is treated as
            ' Ascending.
            If InStr(sSort.ToUpper, "DESC", CompareMethod.Text) > 0 Then
                eDirection = C1.Win.C1TrueDBGrid.SortDirEnum.Descending
                ' Only the suffix with its leading space is removed, e.g. "[Price] Desc" becomes
                ' "[Price]".
                sNewSort = Replace(sSort, " Desc", "")
            Else
                eDirection = C1.Win.C1TrueDBGrid.SortDirEnum.Ascending
                sNewSort = Replace(sSort, " Asc", "")
            End If

            ' Brackets are stripped so "[Price]" becomes "Price", the name looked up among the
            ' grid's display columns.
            sColumnName = Replace(sNewSort, "[", "")
            sColumnName = Replace(sColumnName, "]", "")

            ' Only the column in the grid's first split is changed.
            oGrid.Splits.Item(0).DisplayColumns.Item(sColumnName).DataColumn.SortDirection = eDirection

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Shared Function CleanDate(ByVal dDate As Date) As Date
        Dim sSource As String = String.Empty

        Try
            ' Rebuilds the value without its sub-second part, so 10:15:30.750 becomes
            ' 10:15:30.000; the new value's Kind is Unspecified.
            Return New Date(dDate.Year, dDate.Month, dDate.Day, dDate.Hour, dDate.Minute, dDate.Second)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
End Class
