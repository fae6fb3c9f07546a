' Reads and writes one instrument's stored results in a DAO table, with the results manager's
' shared cache in front. The instrument is fixed at construction by unique ID, symbol, country,
' exchange and symbol type. Loads check the cache under a MakeKey key, then Seek the recordset on
' those five fields plus periodicity, compression, date, item and item number. Saves Seek first to
' choose update or insert, write through the manager's named parameter queries or the recordset's
' AddNew/Edit, then refresh the cache. Scalars use item number 0, arrays 0 to n-1, blobs -1. Every
' method moves the one shared recordset, which Dispose closes.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Implements CVotingResultBase for a single instrument; the constructor receives an open recordset
''' and the table name, and the identity values never change afterwards.
''' </summary>
Friend Class CResult
    Inherits CVotingResultBase

#Region "internal variables"

    ''' <summary>
    ''' Suffixes appended to msTableName to look up the manager's stored queries; with a table name
    ''' T the update query is fetched as T_UPDATE_RESULTS.
    ''' </summary>
    Private Const QUERYDEF_INSERT_NAME As String = "_INSERT_RESULTS"
    Private Const QUERYDEF_UPDATE_NAME As String = "_UPDATE_RESULTS"
    Private Const QUERYDEF_DELETE_ALL_NAME As String = "_DELETE_ALL_RESULTS"
    Private Const QUERYDEF_DELETE_ITEM_NAME As String = "_DELETE_ITEM_RESULTS"

    ''' <summary>
    ''' Supplies the shared cache, the named queries indexed by query name, and the GetResult
    ''' delegation.
    ''' </summary>
    Private moResultsMgr As CResultsMgr

    'recordset for results
    Private mrsData As dao.Recordset

    'symbol information
    Private msUniqueID As String
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Cache key prefix built once in the constructor from the five identity fields; MakeKey
    ''' appends item, periodicity, compression and date to it.
    ''' </summary>
    Private msKey As String

    ''' <summary>
    ''' Base name for the query lookups in the save and delete methods; the load methods use only
    ''' the recordset.
    ''' </summary>
    Private msTableName As String

#End Region

#Region "constructor"

    'constructor
    Friend Sub New(ByVal oResultsMgr As CResultsMgr, _
                   ByVal sUniqueID As String, _
                   ByVal sSymbol As String, _
                   ByVal sCountry As String, _
                   ByVal sExchange As String, _
                   ByVal nSymbolType As enuSymbolType, _
                   ByVal sTableName As String, _
                   ByVal rsData As dao.Recordset)

        'setup values
        moResultsMgr = oResultsMgr
        ' The reference is stored as given, and Dispose later closes that recordset, so the caller
        ' should not keep using it once this object is disposed.
        mrsData = rsData
        msUniqueID = sUniqueID
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        ' For unique ID U1, symbol ABC, country US, exchange X and a symbol type whose integer
        ' value is 2, the prefix is U1;ABC;US;X;2, with the symbol type written as its integer
        ' value.
        msKey = msUniqueID & ";" & sSymbol & ";" & _
                               sCountry & ";" & _
                               sExchange & ";" & _
                               CInt(nSymbolType).ToString
        msTableName = sTableName

    End Sub

#End Region

#Region "IDisposable / destructor"

    'IDisposable
    Public Overrides Sub Dispose()

        ' If Close throws, the error is swallowed and the reference kept, so a later Dispose tries
        ' again; after a successful close the field is Nothing and repeated Dispose calls do
        ' nothing.
        If mrsData IsNot Nothing Then
            Try
                mrsData.Close()
                mrsData = Nothing
            Catch ex As Exception
                'NOP - probably already closed
            End Try
        End If

    End Sub

#End Region

#Region "CResult properites"

    'symbol information
    Public Overrides ReadOnly Property UniqueID() As String
        Get
            ' The identity properties return the constructor values; nothing in this class
            ' modifies them later.
            UniqueID = msUniqueID
        End Get
    End Property
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Symbol = msSymbol
        End Get
    End Property
    Public Overrides ReadOnly Property Country() As String
        Get
            Country = msCountry
        End Get
    End Property
    Public Overrides ReadOnly Property Exchange() As String
        Get
            Exchange = msExchange
        End Get
    End Property
    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            SymbolType = mnSymbolType
        End Get
    End Property

#End Region

#Region "CResult methods"

    'LoadBoolean
    Public Overrides Function LoadBoolean(ByVal nPeriodicity As enuPeriodicity, _
                                          ByVal nCompression As Short, _
                                          ByVal dDate As Date, _
                                          ByVal sItem As String, _
                                          ByRef bData As Boolean) As Boolean

        ' A cache hit returns True with bData filled by the cache; otherwise the Seek at item
        ' number 0 decides, and on a miss bData keeps the caller's value and False is returned.
        Dim sKey As String = MakeKey(sItem, nPeriodicity, nCompression, dDate)

        'check the cache
        If moResultsMgr.Cache.GetItem(sKey, bData) Then Return True

        'try to locate the record
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, 0)

        'found ?
        If Not mrsData.NoMatch Then
            ' Booleans are read from the DataSingle column; CBool turns any non-zero stored number
            ' into True.
            bData = CBool(mrsData.Fields("DataSingle").Value)
            Return True
        Else
            Return False
        End If

    End Function

    'LoadDate
    Public Overrides Function LoadDate(ByVal nPeriodicity As enuPeriodicity, _
                                       ByVal nCompression As Short, _
                                       ByVal dDate As Date, _
                                       ByVal sItem As String, _
                                       ByRef dValue As Date) As Boolean

        ' Same cache-then-Seek sequence as LoadBoolean, reading the DataDate column that SaveDate
        ' writes.
        Dim sKey As String = MakeKey(sItem, nPeriodicity, nCompression, dDate)

        'check the cache
        If moResultsMgr.Cache.GetItem(sKey, dValue) Then Return True

        'try to locate the record
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, 0)

        'found ?
        If Not mrsData.NoMatch Then
            dValue = CDate(mrsData.Fields("DataDate").Value)
            Return True
        Else
            Return False
        End If

    End Function

    'LoadFloat
    Public Overrides Function LoadFloat(ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short, _
                                        ByVal dDate As Date, _
                                        ByVal sItem As String, _
                                        ByRef fData As Single) As Boolean

        Dim sKey As String = MakeKey(sItem, nPeriodicity, nCompression, dDate)

        'check the cache
        If moResultsMgr.Cache.GetItem(sKey, fData) Then Return True

        'try to locate the record
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, 0)

        'found ?
        If Not mrsData.NoMatch Then
            ' A value found in the table is also added to the cache, so the next call with the
            ' same arguments returns without a Seek.
            fData = CSng(mrsData.Fields("DataSingle").Value)
            'cache the result
            moResultsMgr.Cache.AddItem(sKey, fData)
            Return True
        Else
            Return False
        End If

    End Function

    'LoadFloatArray
    Public Overrides Function LoadFloatArray(ByVal nPeriodicity As enuPeriodicity, _
                                             ByVal nCompression As Short, _
                                             ByVal dDate As Date, _
                                             ByVal sItem As String, _
                                             ByRef afValues() As Single) As Integer

        Dim nCount As Integer
        Dim afValue() As Single = Nothing
        ' The whole array is cached under one key without an item number, so a hit returns the
        ' cached array's length directly.
        Dim sKey As String = MakeKey(sItem, nPeriodicity, nCompression, dDate)

        'check the cache
        If moResultsMgr.Cache.GetItem(sKey, afValues) Then Return afValues.Length

        'Set beginning item number
        nCount = 0

        'try to locate the records
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, nCount)

        ' Reads item numbers 0, 1, 2 and so on until the first missing number; with rows 0, 1 and
        ' 3 only two values come back, because the Seek for 2 fails.
        Do While Not mrsData.NoMatch
            ' Grows the local array by one element per row found while keeping the values already
            ' read.
            ReDim Preserve afValue(nCount)
            afValue(nCount) = CSng(mrsData.Fields("DataSingle").Value)
            nCount += 1
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, nCount)
        Loop

        'values found ?
        If nCount > 0 Then
            ' afValues is replaced only when at least one row exists; with none it keeps the
            ' caller's array and 0 is returned.
            afValues = afValue
            'cache the result
            moResultsMgr.Cache.AddItem(sKey, afValues)
            Return nCount

        Else
            'no results
            Return 0

        End If

    End Function

    'SaveBoolean
    Public Overrides Sub SaveBoolean(ByVal nPeriodicity As enuPeriodicity, _
                                     ByVal nCompression As Short, _
                                     ByVal dDate As Date, _
                                     ByVal sItem As String, _
                                     ByVal bData As Boolean)

        'save/update depending on existence
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, 0)
        ' The Seek only picks which named query runs; both receive the same eleven parameters,
        ' with item number 0 and the Boolean as parData.
        If Not mrsData.NoMatch Then
            'update results
            With moResultsMgr(msTableName & QUERYDEF_UPDATE_NAME)
                .Parameters("parUniqueID").Value = msUniqueID
                .Parameters("parSymbol").Value = msSymbol
                .Parameters("parCountry").Value = msCountry
                .Parameters("parExchange").Value = msExchange
                .Parameters("parSymbolType").Value = mnSymbolType
                .Parameters("parPeriodicity").Value = nPeriodicity
                .Parameters("parCompression").Value = nCompression
                .Parameters("parDate").Value = dDate
                .Parameters("parItem").Value = sItem
                .Parameters("parItemNr").Value = 0
                .Parameters("parData").Value = bData
                .Execute()
            End With
        Else
            'insert results
            With moResultsMgr(msTableName & QUERYDEF_INSERT_NAME)
                .Parameters("parUniqueID").Value = msUniqueID
                .Parameters("parSymbol").Value = msSymbol
                .Parameters("parCountry").Value = msCountry
                .Parameters("parExchange").Value = msExchange
                .Parameters("parSymbolType").Value = mnSymbolType
                .Parameters("parPeriodicity").Value = nPeriodicity
                .Parameters("parCompression").Value = nCompression
                .Parameters("parDate").Value = dDate
                .Parameters("parItem").Value = sItem
                .Parameters("parItemNr").Value = 0
                .Parameters("parData").Value = bData
                .Execute()
            End With
        End If

        'update the cache
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression, dDate), bData)

    End Sub

    'SaveDate
    Public Overrides Sub SaveDate(ByVal nPeriodicity As enuPeriodicity, _
                                  ByVal nCompression As Short, _
                                  ByVal dDate As Date, _
                                  ByVal sItem As String, _
                                  ByVal dValue As Date)

        'save/update depending on existence
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, 0)
        ' Dates are written straight through the recordset: a miss starts a new row and fills all
        ' ten key fields, a hit puts the found row into edit mode, and both paths share the
        ' DataDate assignment and Update below.
        If mrsData.NoMatch Then
            'insert values
            mrsData.AddNew()
            mrsData.Fields("UniqueID").Value = msUniqueID
            mrsData.Fields("Symbol").Value = msSymbol
            mrsData.Fields("Country").Value = msCountry
            mrsData.Fields("Exchange").Value = msExchange
            mrsData.Fields("SymbolType").Value = mnSymbolType
            mrsData.Fields("Periodicity").Value = nPeriodicity
            mrsData.Fields("Compression").Value = nCompression
            mrsData.Fields("Date").Value = dDate
            mrsData.Fields("Item").Value = sItem
            ' Item number 0 is the slot LoadDate seeks.
            mrsData.Fields("ItemNr").Value = 0

        Else
            'update values
            mrsData.Edit()

        End If

        'populate fields with data and update
        mrsData.Fields("DataDate").Value = dValue
        ' Update commits the pending AddNew or Edit; if the recordset moved first, the pending
        ' change would be discarded.
        mrsData.Update(, False)

        'update the cache
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression, dDate), dValue)

    End Sub

    'SaveFloat
    Public Overrides Sub SaveFloat(ByVal nPeriodicity As enuPeriodicity, _
                                   ByVal nCompression As Short, _
                                   ByVal dDate As Date, _
                                   ByVal sItem As String, _
                                   ByVal fData As Single)

        'save/update depending on existence
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, 0)
        ' Same update-or-insert choice as SaveBoolean, sending the Single as parData.
        If Not mrsData.NoMatch Then
            'update results
            With moResultsMgr(msTableName & QUERYDEF_UPDATE_NAME)
                .Parameters("parUniqueID").Value = msUniqueID
                .Parameters("parSymbol").Value = msSymbol
                .Parameters("parCountry").Value = msCountry
                .Parameters("parExchange").Value = msExchange
                .Parameters("parSymbolType").Value = mnSymbolType
                .Parameters("parPeriodicity").Value = nPeriodicity
                .Parameters("parCompression").Value = nCompression
                .Parameters("parDate").Value = dDate
                .Parameters("parItem").Value = sItem
                .Parameters("parItemNr").Value = 0
                .Parameters("parData").Value = fData
                .Execute()
            End With
        Else
            'insert results
            With moResultsMgr(msTableName & QUERYDEF_INSERT_NAME)
                .Parameters("parUniqueID").Value = msUniqueID
                .Parameters("parSymbol").Value = msSymbol
                .Parameters("parCountry").Value = msCountry
                .Parameters("parExchange").Value = msExchange
                .Parameters("parSymbolType").Value = mnSymbolType
                .Parameters("parPeriodicity").Value = nPeriodicity
                .Parameters("parCompression").Value = nCompression
                .Parameters("parDate").Value = dDate
                .Parameters("parItem").Value = sItem
                .Parameters("parItemNr").Value = 0
                .Parameters("parData").Value = fData
                .Execute()
            End With
        End If

        'update the cache
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression, dDate), fData)

    End Sub

    'SaveFloatArray
    Public Overrides Sub SaveFloatArray(ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short, _
                                        ByVal dDate As Date, _
                                        ByVal sItem As String, _
                                        ByRef afValue() As Single)

        Dim nIdx As Integer

        ' afValue is ByRef and is what ends up in the cache, so rows are written from this copy; a
        ' null array throws here before any row is written, and an empty one gives a zero-length
        ' copy.
        Dim afData(afValue.Length - 1) As Single
        afValue.CopyTo(afData, 0)

        ' Each element goes to its own row with its index as item number, updating an existing row
        ' or inserting a missing one.
        For nIdx = 0 To afData.Length - 1
            'save/update depending on existence
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, nIdx)
            If Not mrsData.NoMatch Then
                'update results
                With moResultsMgr(msTableName & QUERYDEF_UPDATE_NAME)
                    .Parameters("parUniqueID").Value = msUniqueID
                    .Parameters("parSymbol").Value = msSymbol
                    .Parameters("parCountry").Value = msCountry
                    .Parameters("parExchange").Value = msExchange
                    .Parameters("parSymbolType").Value = mnSymbolType
                    .Parameters("parPeriodicity").Value = nPeriodicity
                    .Parameters("parCompression").Value = nCompression
                    .Parameters("parDate").Value = dDate
                    .Parameters("parItem").Value = sItem
                    ' parItemNr carries the array index, the same number LoadFloatArray seeks.
                    .Parameters("parItemNr").Value = nIdx
                    .Parameters("parData").Value = afData(nIdx)
                    .Execute()
                End With
            Else
                'insert results
                With moResultsMgr(msTableName & QUERYDEF_INSERT_NAME)
                    .Parameters("parUniqueID").Value = msUniqueID
                    .Parameters("parSymbol").Value = msSymbol
                    .Parameters("parCountry").Value = msCountry
                    .Parameters("parExchange").Value = msExchange
                    .Parameters("parSymbolType").Value = mnSymbolType
                    .Parameters("parPeriodicity").Value = nPeriodicity
                    .Parameters("parCompression").Value = nCompression
                    .Parameters("parDate").Value = dDate
                    .Parameters("parItem").Value = sItem
                    .Parameters("parItemNr").Value = nIdx
                    .Parameters("parData").Value = afData(nIdx)
                    .Execute()
                End With
            End If

        Next

        'remove trailing records from a previously saved longer array
        nIdx = afData.Length
        ' Saving 3 values over a stored array of 5 writes rows 0 to 2, then this loop starts at 3,
        ' deletes rows 3 and 4, and stops when the Seek for 5 fails; saving an empty array deletes
        ' every row from 0 upward.
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, nIdx)
        Do While Not mrsData.NoMatch
            ' Delete removes the row the last Seek found, and a fresh Seek follows each deletion,
            ' so the loop ends at the first missing number.
            mrsData.Delete()
            nIdx += 1
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, nIdx)
        Loop

        'update the cache
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression, dDate), afValue)

    End Sub

    'LoadResults
    Public Overrides Function LoadResults(ByVal nPeriodicity As enuPeriodicity, _
                                          ByVal nCompression As Short, _
                                          ByVal dDate As Date, _
                                          ByVal sItem As String, _
                                          ByRef atResults() As TypeResult) As Integer

        ' Fills atResults from the serialized blob at item number -1 and returns its entry count;
        ' when no row exists it returns 0 and leaves atResults untouched.
        Dim tResults() As TypeResult
        Dim nIndex As Integer

        'load the voting results from the database
        Dim moMemoryStream As New IO.MemoryStream(1024)
        Dim oBF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim hResults As SortedList

        'try to locate the record
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, -1)

        'found ?
        If mrsData.NoMatch Then Return 0

        'populate memory stream with data and deserialize to a sorted list
        moMemoryStream = New IO.MemoryStream(CType(mrsData.Fields("DataBlob").Value(), Byte()))
        ' The blob must hold a SortedList as written by SaveResults; other content makes the
        ' deserialization or the cast throw.
        hResults = CType(oBF.Deserialize(moMemoryStream), SortedList)
        moMemoryStream.Close()

        'transfer to a TypeResult array
        ReDim tResults(hResults.Count - 1)
        ' SortedList keeps its keys sorted, so entries come back ordered by item name rather than
        ' in the order SaveResults received them; results saved as B then A return as A then B.
        For nIndex = 0 To hResults.Count - 1
            tResults(nIndex).sItem = CStr(hResults.GetKey(nIndex))
            tResults(nIndex).afValues = CType(hResults.GetByIndex(nIndex), Single())
            ' The count comes from the stored array itself, so it always matches afValues.
            tResults(nIndex).nNumValues = tResults(nIndex).afValues.Length
        Next nIndex

        'populate reference values
        atResults = tResults

        'done
        Return hResults.Count

    End Function

    'SaveResults
    Public Overrides Sub SaveResults(ByVal nPeriodicity As enuPeriodicity, _
                                     ByVal nCompression As Short, _
                                     ByVal dDate As Date, _
                                     ByVal sItem As String, _
                                     ByVal nNumResults As Integer, _
                                     ByRef atResults() As TypeResult)

        ' Stores the first nNumResults entries, as item name mapped to value array, serialized
        ' into DataBlob at item number -1 where LoadResults reads them. When nNumResults is 0 it
        ' returns before any write, leaving a blob already stored for this key as it was.
        Dim nIndex As Integer
        Dim moMemoryStream As New IO.MemoryStream(1024)
        Dim oBF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim hResults As SortedList

        'convert array to a sorted list
        If nNumResults = 0 Then Exit Sub
        hResults = New SortedList(nNumResults)
        For nIndex = 0 To nNumResults - 1
            ' SortedList.Add throws on a duplicate or null item name, and GetValue throws when
            ' nNumResults exceeds the array length; either way nothing has reached the database
            ' yet.
            hResults.Add(CType(atResults.GetValue(nIndex), TypeResult).sItem, CType(atResults.GetValue(nIndex), TypeResult).afValues)
        Next nIndex

        'serialize and try to save results to database
        Try
            ' Serializing before the Seek means a failure here also leaves the table unchanged;
            ' the Finally closes the stream whether the save succeeds or not, and exceptions still
            ' propagate.
            oBF.Serialize(moMemoryStream, hResults)

            'try to locate the record
            mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, -1)

            ' Same insert-or-edit pattern as SaveDate, but at item number -1, so the blob row is
            ' kept apart from the rows at 0 and above for the same item.
            If mrsData.NoMatch Then
                'insert values
                mrsData.AddNew()
                mrsData.Fields("UniqueId").Value = msUniqueID
                mrsData.Fields("Symbol").Value = msSymbol
                mrsData.Fields("Country").Value = msCountry
                mrsData.Fields("Exchange").Value = msExchange
                mrsData.Fields("SymbolType").Value = mnSymbolType
                mrsData.Fields("Periodicity").Value = nPeriodicity
                mrsData.Fields("Compression").Value = nCompression
                mrsData.Fields("Date").Value = dDate
                mrsData.Fields("Item").Value = sItem
                mrsData.Fields("ItemNr").Value = -1

            Else
                'update values
                mrsData.Edit()

            End If

            'populate fields with data and update
            mrsData.Fields("DataBlob").Value = CType(moMemoryStream.GetBuffer(), Byte())
            mrsData.Update(, False)

        Finally
            moMemoryStream.Close()

        End Try

    End Sub

    'LoadBinary
    Public Overrides Function LoadBinary(ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short, _
                                         ByVal dDate As Date, _
                                         ByVal sItem As String) As Byte()

        Dim abyBuffer() As Byte = Nothing

        ' Uses the same key SaveBinary writes under; a hit returns the cached buffer without a
        ' Seek, and a missing row returns Nothing rather than an empty array, so callers must test
        ' for Nothing.
        Dim sKey As String = MakeKey(sItem, nPeriodicity, nCompression, dDate)

        'check the cache
        If moResultsMgr.Cache.GetItem(sKey, abyBuffer) Then Return abyBuffer

        'try to locate the record
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, -1)

        'found ?
        If mrsData.NoMatch Then Return Nothing

        'load the results
        abyBuffer = CType(mrsData.Fields("DataBlob").Value(), Byte())

        'cache the values
        moResultsMgr.Cache.AddItem(sKey, CType(abyBuffer, Array))

        'done
        Return abyBuffer

    End Function

    'SaveBinary
    Public Overrides Sub SaveBinary(ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, _
                                    ByVal dDate As Date, _
                                    ByVal sItem As String, _
                                    ByVal abyData() As Byte)

        'try to locate the record
        mrsData.Seek("=", msUniqueID, msSymbol, msCountry, msExchange, mnSymbolType, nPeriodicity, nCompression, dDate, sItem, -1)

        ' Raw bytes go into the same DataBlob column and item number -1 that SaveResults uses, so
        ' for one item those two methods share a single row.
        If mrsData.NoMatch Then
            'insert values
            mrsData.AddNew()
            mrsData.Fields("UniqueId").Value = msUniqueID
            mrsData.Fields("Symbol").Value = msSymbol
            mrsData.Fields("Country").Value = msCountry
            mrsData.Fields("Exchange").Value = msExchange
            mrsData.Fields("SymbolType").Value = mnSymbolType
            mrsData.Fields("Periodicity").Value = nPeriodicity
            mrsData.Fields("Compression").Value = nCompression
            mrsData.Fields("Date").Value = dDate
            mrsData.Fields("Item").Value = sItem
            mrsData.Fields("ItemNr").Value = -1

        Else
            'update values
            mrsData.Edit()

        End If

        'populate fields with data and update
        mrsData.Fields("DataBlob").Value = abyData
        ' Update runs before the cache refresh, so if it throws the cache is left as it was.
        mrsData.Update(, False)

        'cache the result
        moResultsMgr.Cache.UpdateItem(MakeKey(sItem, nPeriodicity, nCompression, dDate), CType(abyData, Array))

    End Sub

    'DeleteAll
    Public Overrides Sub DeleteAll()

        ' Only the five identity parameters are supplied; the query receives no periodicity,
        ' compression, date or item.
        With moResultsMgr(msTableName & QUERYDEF_DELETE_ALL_NAME)
            .Parameters("parUniqueID").Value = msUniqueID
            .Parameters("parSymbol").Value = msSymbol
            .Parameters("parCountry").Value = msCountry
            .Parameters("parExchange").Value = msExchange
            .Parameters("parSymbolType").Value = mnSymbolType
            .Execute()
        End With

    End Sub

    'DeleteItem
    Public Overrides Sub DeleteItem(ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, _
                                    ByVal dDate As Date, _
                                    ByVal sItem As String)

        ' No parItemNr is supplied, so the query gets no item number. Arrays are cached under a
        ' key without one, so the single cache removal below covers every element.
        With moResultsMgr(msTableName & QUERYDEF_DELETE_ITEM_NAME)
            .Parameters("parUniqueID").Value = msUniqueID
            .Parameters("parSymbol").Value = msSymbol
            .Parameters("parCountry").Value = msCountry
            .Parameters("parExchange").Value = msExchange
            .Parameters("parSymbolType").Value = mnSymbolType
            .Parameters("parPeriodicity").Value = nPeriodicity
            .Parameters("parCompression").Value = nCompression
            .Parameters("parDate").Value = dDate
            .Parameters("parItem").Value = sItem
            .Execute()
        End With

        'remove the value from the cache
        moResultsMgr.Cache.RemoveItem(MakeKey(sItem, nPeriodicity, nCompression, dDate))

    End Sub

    'GetResult
    Public Overrides Function GetResult(ByVal sUniqueID As String, _
                                        ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType) As CVotingResultBase
        'the GetResult function is not implemented at this level

        Return moResultsMgr.GetResult(sUniqueID, sSymbol, sCountry, sExchange, nSymbolType)

    End Function

#End Region

#Region "private methods"

    'MakeKey
    Private Function MakeKey(ByVal sItem As String, _
                             ByVal nPeriodicity As enuPeriodicity, _
                             ByVal nCompression As Short, _
                             ByVal dDate As Date) As String

        'done
        Return msKey & ";" & sItem & ";" & CInt(nPeriodicity).ToString & ";" & nCompression.ToString & ";" & DateFormatToUS(dDate)

    End Function

#End Region

End Class
