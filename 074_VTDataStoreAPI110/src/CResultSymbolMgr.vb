Option Explicit On

Imports System
Imports dao

Imports ZenveLor
Imports VelnoMex

Public Class CResultSymbolMgr

    '=========================================================================
    '   Maintains the Symbol information within the DAT file
    '=========================================================================


    '===================================================================================
    '   Database Query, Table, Field and Relation Constants
    '===================================================================================
    ' Table Name
    Private Const SYMBOL_INFO_TABLE As String = "SymbolInfo"

    ' Index Name
    Private Const INDEX_NAME_SEEK As String = "_SEEK_RESULTS"
    ' Query Names
    Private Const QUERYDEF_INSERT As String = "_INSERT_SYMBOL"
    Private Const QUERYDEF_DELETE As String = "_DELETE_SYMBOL"
    Private Const QUERYDEF_DELETE_PC As String = "_DELETE_SYMBOL_PC"

    '===================================================================================
    '   Property variables for this class
    '===================================================================================
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Int16

    Private mnSymbolIndex As Int32
    Private msKey As String
    Private moDBResults As DAO.Database
    Private mbMemoryDatabase As Boolean

    '==========================================================================
    '
    '   Method : Dispose
    '
    '   Description: Prepares this object for unloading
    '
    '   Parameters : None
    '
    '   Returns : None
    '==========================================================================
    Public Sub Dispose()
        Dim sNativeStack As String = String.Empty
        Try
            ' Suppress the default destructor
            GC.SuppressFinalize(Me)

        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    '==========================================================================
    '
    '   Method : SetSymbolInfo
    '
    '   Description: Loads the property values from passed information
    '===========================================================================
    Public Sub SetSymbolInfo(ByVal sSymbol As String, _
                    ByVal sCountry As String, _
                    ByVal sExchange As String, _
                    ByVal nSymbolType As enuSymbolType, _
                    ByVal nPeriodicity As enuPeriodicity, _
                    ByVal nCompression As Int16)
        Dim sNativeStack As String = String.Empty
        Try
            ' Load properties
            Me.msSymbol = sSymbol
            Me.msCountry = sCountry
            Me.msExchange = sExchange
            Me.mnSymbolType = nSymbolType
            Me.mnPeriodicity = nPeriodicity
            Me.mnCompression = nCompression

            ' Construct the key
            msKey = MakeKey(msSymbol, msCountry, msExchange, mnSymbolType, mnPeriodicity, mnCompression)

            ' Get the Symbol Index
            If mbMemoryDatabase = True Then
                ' No index in memory database
                mnSymbolIndex = -1
            Else
                ' Attempt to get index for disk database
                mnSymbolIndex = GetSymbolIndex()
            End If

        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    '==========================================================================
    '
    '   Method : SetSymbolInfo
    '
    '   Description: Loads the property values from passed information
    '===========================================================================
    Public Sub SetSymbolInfo(ByVal nSymbolIndex As Int32, _
                    ByVal sSymbol As String, _
                    ByVal sCountry As String, _
                    ByVal sExchange As String, _
                    ByVal nSymbolType As enuSymbolType, _
                    ByVal nPeriodicity As enuPeriodicity, _
                    ByVal nCompression As Int16)
        Dim sNativeStack As String = String.Empty
        Try

            ' Load properties
            Me.mnSymbolIndex = nSymbolIndex
            Me.msSymbol = sSymbol
            Me.msCountry = sCountry
            Me.msExchange = sExchange
            Me.mnSymbolType = nSymbolType
            Me.mnPeriodicity = nPeriodicity
            Me.mnCompression = nCompression

            ' Construct the key
            msKey = (Me.msSymbol & ";" & Me.msCountry & ";" & Me.msExchange & ";" & CInt(Me.mnSymbolType).ToString & ";" & CInt(nPeriodicity).ToString & ";" & CInt(nCompression).ToString & ";")

        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    '==========================================================================
    '
    '   Method : GetIndexes
    '
    '   Description: Returns the index array for the symbol in the specified table
    '===========================================================================
    Public Function GetIndexes(ByVal sSymbol As String, ByVal sTableName As String) As Int32()
        Dim sNativeStack As String = String.Empty
        Try
            ' Initialize the array
            Dim narIndexArray() As Int32
            Dim narIndexCounter As Int32

            ' Make certain database has been opened
            If moDBResults Is Nothing Then
                Return Nothing
            End If

            ' Make certain otherwise
            If mbMemoryDatabase = True Then
                Return Nothing
            End If

            sTableName = SQLFixup(sTableName)

            ' Open Recordset
            Dim oRst As Recordset

            Dim sSQL As String = "SELECT [SymbolInfo].[SymbolIndex] " & _
                                "FROM [SymbolInfo] INNER JOIN [" & sTableName & "] " & _
                                "ON [SymbolInfo].[SymbolIndex] = " & _
                                "   [" & sTableName & "].[SymbolIndex] " & _
                                "WHERE [SymbolInfo].[Symbol] = '" & SQLFixup(sSymbol) & "'"
            oRst = moDBResults.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
            Do While oRst.EOF = False

                ' Redimension the array
                ReDim Preserve narIndexArray(narIndexCounter)
                ' Set the index
                narIndexArray(narIndexCounter) = oRst.Fields("SymbolIndex").Value
                ' Increment the counter
                narIndexCounter += 1

                oRst.MoveNext()
            Loop

            ' Close the recordset
            oRst.Close()

            Return narIndexArray
        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    '==========================================================================
    '
    '   Method : GetSymbols
    '
    '   Description: Returns the array of symbols from the information provided
    '===========================================================================
    Public Function GetSymbols(ByVal nPeriodicity As enuPeriodicity, _
                               ByVal nCompression As Int16, _
                               ByVal sFilterTable As String) As String()
        Dim sNativeStack As String = String.Empty
        Try
            ' Initialize the array
            Dim nCounter As Int32
            Dim narSymbolArray() As String

            ' Make certain database has been opened
            If moDBResults Is Nothing Then
                Return Nothing
            End If

            ' Make certain otherwise
            If mbMemoryDatabase = True Then
                Return Nothing
            End If

            sFilterTable = SQLFixup(sFilterTable)

            ' Open Recordset
            Dim oRst As Recordset
            Dim sSQL As String = _
                "SELECT [SymbolInfo].[Symbol] " & _
                "FROM [SymbolInfo] INNER JOIN [" & sFilterTable & "] " & _
                "ON [SymbolInfo].[Symbol]=[" & sFilterTable & "].[Symbol] " & _
                "AND [SymbolInfo].[Country]=[" & sFilterTable & "].[Country] " & _
                "AND [SymbolInfo].[Exchange]=[" & sFilterTable & "].[ExchangeName] " & _
                "AND [SymbolInfo].[SymbolType]=[" & sFilterTable & "].[Type] " & _
                "WHERE [Periodicity] = " & CStr(nPeriodicity) & " AND " & _
                "      [Compression] = " & CStr(nCompression)
            oRst = moDBResults.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
            Do While oRst.EOF = False

                ' Redimension the array
                ReDim Preserve narSymbolArray(nCounter)
                ' Set the index
                narSymbolArray(nCounter) = oRst.Fields("Symbol").Value
                ' Increment the counter
                nCounter += 1

                oRst.MoveNext()
            Loop

            ' Close the recordset
            oRst.Close()

            Return narSymbolArray
        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    '==========================================================================
    '
    '   Method : GetOrderSymbols
    '
    '   Description: Returns the array of symbols from the information provided
    '===========================================================================
    Public Function GetOrderSymbols(ByVal nPeriodicity As enuPeriodicity, _
                               ByVal nCompression As Int16, _
                               ByVal sOrdersTable As String, _
                               ByVal sFilterTable As String) As String()
        Dim sNativeStack As String = String.Empty
        Try
            ' Initialize the array
            Dim nCounter As Int32
            Dim narSymbolArray() As String

            ' Make certain database has been opened
            If moDBResults Is Nothing Then
                Return Nothing
            End If

            ' Make certain otherwise
            If mbMemoryDatabase = True Then
                Return Nothing
            End If

            sFilterTable = SQLFixup(sFilterTable)

            ' Open Recordset
            Dim oRst As Recordset
            Dim sSQL As String = _
                "SELECT [SymbolInfo].[Symbol] " & _
                "FROM ([SymbolInfo] INNER JOIN [" & SQLFixup(sOrdersTable) & "] " & _
                            "ON [" & SQLFixup(sOrdersTable) & "].[SymbolIndex] = [SymbolInfo].[SymbolIndex]) " & _
                        "INNER JOIN [" & sFilterTable & "] " & _
                "ON [SymbolInfo].[Symbol]=[" & sFilterTable & "].[Symbol] " & _
                "AND [SymbolInfo].[Country]=[" & sFilterTable & "].[Country] " & _
                "AND [SymbolInfo].[Exchange]=[" & sFilterTable & "].[ExchangeName] " & _
                "AND [SymbolInfo].[SymbolType]=[" & sFilterTable & "].[Type] " & _
                "WHERE [SymbolInfo].[Periodicity] = " & CStr(nPeriodicity) & " AND " & _
                "      [SymbolInfo].[Compression] = " & CStr(nCompression) & " " & _
                "ORDER BY [SymbolInfo].[Symbol]"
            oRst = moDBResults.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
            Do While oRst.EOF = False

                ' Redimension the array
                ReDim Preserve narSymbolArray(nCounter)
                ' Set the index
                narSymbolArray(nCounter) = oRst.Fields("Symbol").Value
                ' Increment the counter
                nCounter += 1

                oRst.MoveNext()
            Loop

            ' Close the recordset
            oRst.Close()

            Return narSymbolArray
        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    '==========================================================================
    '
    '   Method : GetOrderCount
    '
    '   Description: Returns the number of symbols from the information provided
    '===========================================================================
    Public Function GetOrderCount(ByVal nPeriodicity As enuPeriodicity, _
                               ByVal nCompression As Int16, _
                               ByVal sOrdersTable As String, _
                               ByVal sFilterTable As String) As Int32
        Dim sNativeStack As String = String.Empty
        Try
            ' Initialize the count
            Dim nCount As Int32

            ' Make certain database has been opened
            If moDBResults Is Nothing Then
                Exit Function
            End If

            ' Make certain otherwise
            If mbMemoryDatabase = True Then
                Exit Function
            End If

            sFilterTable = SQLFixup(sFilterTable)

            ' Open Recordset
            Dim oRst As Recordset
            Dim sSQL As String = _
                "SELECT COUNT([SymbolInfo].[Symbol]) As [NumSymbols] " & _
                "FROM ([SymbolInfo] INNER JOIN [" & SQLFixup(sOrdersTable) & "] " & _
                            "ON [" & SQLFixup(sOrdersTable) & "].[SymbolIndex] = [SymbolInfo].[SymbolIndex]) " & _
                        "INNER JOIN [" & sFilterTable & "] " & _
                "ON [SymbolInfo].[Symbol]=[" & sFilterTable & "].[Symbol] " & _
                "AND [SymbolInfo].[Country]=[" & sFilterTable & "].[Country] " & _
                "AND [SymbolInfo].[Exchange]=[" & sFilterTable & "].[ExchangeName] " & _
                "AND [SymbolInfo].[SymbolType]=[" & sFilterTable & "].[Type] " & _
                "WHERE [SymbolInfo].[Periodicity] = " & CStr(nPeriodicity) & " AND " & _
                "      [SymbolInfo].[Compression] = " & CStr(nCompression)
            oRst = moDBResults.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
            If oRst.EOF = False Then
                ' Get the count
                nCount = oRst.Fields("NumSymbols").Value
            End If

            ' Close the recordset
            oRst.Close()

            ' Return the Count
            Return nCount
        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    '==========================================================================
    '
    '   Method : InsertSymbolInfo
    '
    '   Description: Inserts the Symbol Information
    '===========================================================================
    Private Function InsertSymbolInfo() As Boolean
        ' Make certain we are opened on a disk database
        If mbMemoryDatabase = True Then
            Exit Function
        End If

        ' Get the query def
        Dim oQuery As QueryDef
        oQuery = moDBResults.QueryDefs(SYMBOL_INFO_TABLE & QUERYDEF_INSERT)

        ' Fill the parameters
        oQuery.Parameters("parSymbol").Value = msSymbol
        oQuery.Parameters("parCountry").Value = msCountry
        oQuery.Parameters("parExchange").Value = msExchange
        oQuery.Parameters("parSymbolType").Value = mnSymbolType
        oQuery.Parameters("parPeriodicity").Value = mnPeriodicity
        oQuery.Parameters("parCompression").Value = mnCompression

        ' Execute the UpdateQuery
        oQuery.Execute()

        Return True
    End Function

    '==========================================================================
    '
    '   Method     : DeleteSymbolsNotInFL
    '
    '   Parameters : 
    '
    '   Returns    : None
    '
    '   Description:
    '       Deletes the symbols that are in the DAT file, but not in the Focus List
    '===========================================================================
    Public Sub DeleteSymbolsNotInFL(ByVal sProfileDBPath As String)
        Dim sNativeStack As String = String.Empty
        Try
            ' Make certain we are opened on a disk database
            If mbMemoryDatabase = True Then
                Exit Sub
            End If

            ' Refresh the TableDefs collection
            moDBResults.TableDefs.Refresh()

            ' If the table does not exist, then exit sub
            If DAOTableExists(moDBResults, Me.TableName) = False Then
                Exit Sub
            End If

            ' If the FocusList table is not attached, then attach it
            If DAOTableExists(moDBResults, "FocusList") = False Then
                DAOCreateLinkedTable(moDBResults, "FocusList", "FocusList", sProfileDBPath)
            End If

            ' Wrap the table creation in a try catch block. Even though we have open/read privelages
            '   of the DB file telling the Active Symbols table that the file is readonly causes
            '   a problem
            Dim bDSSAttached As Boolean = True
            If DAOTableExists(moDBResults, "DynamicScanSymbols") = False Then
                Try
                    DAOCreateLinkedTable(moDBResults, "DynamicScanSymbols", "DynamicScanSymbols", sProfileDBPath)
                Catch oEx As Exception
                    bDSSAttached = False
                End Try
            End If
            Dim sSQL As String
            If bDSSAttached Then
                sSQL = "DELETE [" & SQLFixup(Me.TableName) & "].* " & _
                        "FROM ([" & SQLFixup(Me.TableName) & "] " & _
                            "LEFT JOIN [FocusList] " & _
                                "ON [" & SQLFixup(Me.TableName) & "].[Symbol] = [FocusList].[Symbol]) " & _
                        "LEFT JOIN [DynamicScanSymbols] " & _
                        "ON [" & SQLFixup(Me.TableName) & "].[Symbol] = [DynamicScanSymbols].[Symbol] " & _
                        "WHERE [FocusList].[Symbol] IS NULL AND [DynamicScanSymbols].[Symbol] IS NULL"
            Else
                sSQL = "DELETE [" & SQLFixup(Me.TableName) & "].* " & _
                        "FROM [" & SQLFixup(Me.TableName) & "] " & _
                            "LEFT JOIN [FocusList] " & _
                                "ON [" & SQLFixup(Me.TableName) & "].[Symbol] = [FocusList].[Symbol] " & _
                        "WHERE [FocusList].[Symbol] IS NULL"
            End If

            ' Execute the sql first, so the focuslist is still closed if there are any errors
            moDBResults.Execute(sSQL, RecordsetOptionEnum.dbFailOnError)
            DAODeleteTable(moDBResults, "FocusList")
            If bDSSAttached Then
                DAODeleteTable(moDBResults, "DynamicScanSymbols")
            End If


        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    '==========================================================================
    '
    '   Method     : DeleteSymbolsByFilter
    '
    '   Parameters : 
    '
    '   Returns    : None
    '
    '   Description:
    '       Deletes the symbols that are in the DAT file, but not in the list
    '       or not matching the keep filter
    '===========================================================================
    Public Sub DeleteSymbolsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Dim sNativeStack As String = String.Empty
        Dim bNeedToDeleteList As Boolean
        Try
            ' Make certain we are opened on a disk database
            If mbMemoryDatabase = True Then
                Exit Sub
            End If

            ' Refresh the TableDefs collection
            moDBResults.TableDefs.Refresh()

            ' If the table does not exist, then exit sub
            If DAOTableExists(moDBResults, Me.TableName) = False Then
                Exit Sub
            End If

            Dim sListDB As String = CStr(IIf(bStaticList, sProfilePath, sOmniDataDBPath))
            Dim sListTable As String = CStr(IIf(bStaticList, "FocusList", "Symbols"))

            ' If the list table is not attached, then attach it
            If DAOTableExists(moDBResults, sListTable) = False Then
                DAOCreateLinkedTable(moDBResults, sListTable, sListTable, sListDB)
                bNeedToDeleteList = True
            End If

            Dim sSQL As String = "DELETE [" & Me.TableName & "].* " & _
                    "FROM [" & Me.TableName & "] " & _
                        "LEFT JOIN [" & sListTable & "] " & _
                            "ON [" & Me.TableName & "].[Symbol] = [" & sListTable & "].[Symbol] " & _
                    "WHERE (NOT (" & sKeepFilter & ")) OR [" & sListTable & "].[Symbol] IS NULL"

            moDBResults.Execute(sSQL, RecordsetOptionEnum.dbFailOnError)

            If bNeedToDeleteList = True Then
                DAODeleteTable(moDBResults, sListTable)
            End If

        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    '==========================================================================
    '
    '   Method : DeleteResults
    '
    '   Description: Deletes the symbol information
    '===========================================================================
    Private Function DeleteResults() As Boolean
        ' Make certain database is opened
        If moDBResults Is Nothing Then
            Return False
        End If

        ' Make certain we are opened on a disk database
        If mbMemoryDatabase = True Then
            Return False
        End If

        ' Get the query def
        Dim oQuery As QueryDef
        oQuery = moDBResults.QueryDefs(SYMBOL_INFO_TABLE & QUERYDEF_DELETE)

        ' Fill the parameters for the Delete Query
        oQuery.Parameters("parSymbol").Value = msSymbol
        oQuery.Parameters("parCountry").Value = msCountry
        oQuery.Parameters("parExchange").Value = msExchange
        oQuery.Parameters("parSymbolType").Value = mnSymbolType

        ' Execute the UpdateQuery
        oQuery.Execute()

        Return True
    End Function

    '==========================================================================
    '
    '   Method : DeleteSymbolInfoPC
    '
    '   Description: Deletes the symbol information
    '===========================================================================
    Private Function DeleteSymbolInfoPC() As Boolean
        ' Make certain database is opened
        If moDBResults Is Nothing Then
            Return False
        End If

        ' Make certain we are opened on a disk database
        If mbMemoryDatabase = True Then
            Return False
        End If

        ' Get the query def
        Dim oQuery As QueryDef
        oQuery = moDBResults.QueryDefs(SYMBOL_INFO_TABLE & QUERYDEF_DELETE_PC)

        ' Fill the parameters for the Delete Query
        oQuery.Parameters("parSymbol").Value = msSymbol
        oQuery.Parameters("parCountry").Value = msCountry
        oQuery.Parameters("parExchange").Value = msExchange
        oQuery.Parameters("parSymbolType").Value = mnSymbolType
        oQuery.Parameters("parPeriodicity").Value = mnPeriodicity
        oQuery.Parameters("parCompression").Value = mnCompression

        ' Execute the UpdateQuery
        oQuery.Execute()

        Return True
    End Function

    '==========================================================================
    '
    '   Properties
    '
    '==========================================================================
    '==========================================================================
    '
    '   Property : Symbol
    '   Access : Read-Only
    '
    '   Description: Symbol for this symbol information instance
    '===========================================================================
    Public ReadOnly Property Symbol() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return msSymbol
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : Country
    '   Access : Read-Only
    '
    '   Description: Country for this symbol information instance
    '===========================================================================
    Public ReadOnly Property Country() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return msCountry
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : Exchange
    '   Access : Read-Only
    '
    '   Description: Exchange for this symbol information instance
    '===========================================================================
    Public ReadOnly Property Exchange() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return msExchange
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : SymbolType
    '   Access : Read-Only
    '
    '   Description: Symbol type for this symbol information instance
    '===========================================================================
    Public ReadOnly Property SymbolType() As enuSymbolType
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return mnSymbolType
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : Periodicity
    '   Access : Read-Only
    '
    '   Description: Periodicity for this symbol information instance
    '===========================================================================
    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return mnPeriodicity
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : Compression
    '   Access : Read-Only
    '
    '   Description: Compression for this symbol information instance
    '===========================================================================
    Public ReadOnly Property Compression() As Int16
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return mnCompression
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : MemoryDatabase
    '   Access : Read-Write
    '
    '   Description: True if in memory database
    '===========================================================================
    Public Property MemoryDatabase() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return mbMemoryDatabase
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbMemoryDatabase = Value
        End Set
    End Property

    '==========================================================================
    '
    '   Property : SymbolIndex
    '   Access : Read-Only
    '
    '   Description: SymbolIndex for this symbol information instance
    '===========================================================================
    Public ReadOnly Property SymbolIndex() As Int32
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return mnSymbolIndex
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : Key
    '   Access : Read-Only
    '
    '   Description: Key
    '===========================================================================
    Public ReadOnly Property Key() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return msKey
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Property : TableName
    '   Access : Read-Only
    '
    '   Description: Table name for this object
    '===========================================================================
    Public ReadOnly Property TableName() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Return the table name
                Return SYMBOL_INFO_TABLE
            Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
                ' Log the error with the native exception info/stack appended
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    '==========================================================================
    '
    '   Method : MakeKey
    '
    '   Description: Creates a Key String from the information provided
    '===========================================================================
    Public Shared Function MakeKey(ByVal sSymbol As String, _
                    ByVal sCountry As String, _
                    ByVal sExchange As String, _
                    ByVal nSymbolType As enuSymbolType, _
                    ByVal nPeriodicity As enuPeriodicity, _
                    ByVal nCompression As Int16) As String
        Dim sNativeStack As String = String.Empty
        Try
            Return sSymbol & ";" & sCountry & ";" & sExchange & ";" & CInt(nSymbolType).ToString & ";" & CInt(nPeriodicity).ToString & ";" & CInt(nCompression).ToString & ";"

        Catch oExcept As Exception When (FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack) = True)
            ' Log the error with the native exception info/stack appended
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    '==========================================================================
    '
    '   Method : GetSymbolIndex
    '
    '   Description: Returns the symbol index for the specified Symbol as an 
    '       Int32. This method will return ZERO if unable to establish the
    '       index.
    '===========================================================================
    Private Function GetSymbolIndex() As Int32
        Dim nIndex As Int32

        ' Exit if database not available
        If moDBResults Is Nothing Then
            Return Nothing
        End If

        ' Exit if in memory database
        If mbMemoryDatabase = True Then
            Return -1
        End If

        ' Get a recordset
        Dim oRst As Recordset

        ' Get a seekable recordset
        oRst = moDBResults.OpenRecordset(SYMBOL_INFO_TABLE, RecordsetTypeEnum.dbOpenTable)

        ' Set the index we are going to use
        oRst.Index = SYMBOL_INFO_TABLE & INDEX_NAME_SEEK

        ' Seek on the combination
        oRst.Seek("=", msSymbol, msCountry, msExchange, mnSymbolType, mnPeriodicity, mnCompression)

        ' If we have a match then get the SymbolIndex, otherwise add a record and get it again
        If oRst.NoMatch = False Then
            nIndex = oRst.Fields("SymbolIndex").Value
        Else
            ' No Match
            InsertSymbolInfo()
            oRst.Seek("=", msSymbol, msCountry, msExchange, mnSymbolType, mnPeriodicity, mnCompression)
            If oRst.NoMatch = False Then
                nIndex = oRst.Fields("SymbolIndex").Value
            End If
        End If

        ' close the recordset
        oRst.Close()

        ' Return the index
        Return nIndex
    End Function

End Class
