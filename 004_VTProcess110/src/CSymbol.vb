#Region " IMPORTS "

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenveLor
Imports VTVotingEngine110
Imports VelnoMex
Imports VTIndicators110


#End Region ' IMPORTS

<Microsoft.VisualBasic.ComClass("B722EC2B-ABC6-444F-B267-4925BEE4C692", "D80586C1-B75A-45C8-B492-FFD2FCD6DB57")> _
Partial Public Class CSymbol
    Implements INSSymbol, IDisposable

#Region " Variables "

#Region " Module Level Variables "

    ''' <summary>
    ''' Current symbol text. While it is empty, SetInDatabaseFlag, SetInJoinedFlag and
    ''' SetInPathsFlag return early and leave their flags False, so every field read falls back to
    ''' type defaults.
    ''' </summary>
    Private msSymbol As String
    Private msDisplaySymbol As String
    ''' <summary>
    ''' Zero means "not yet resolved"; SetSymbolInternal treats zero as the signal to search every
    ''' type table through FindSymbol.
    ''' </summary>
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Membership flags. CloseRecordsets clears all five together, and the read and write paths
    ''' consult a recordset only while its flag is True, so a flag must never be True while its
    ''' recordset is closed.
    ''' </summary>
    Private mbInFocusList As Boolean
    Private mbInConfirmList As Boolean
    Private mbInDatabase As Boolean
    Private mbInJoined As Boolean
    Private mbInPaths As Boolean
    ''' <summary>
    ''' Each recordset is left positioned on this symbol's row by a Seek; the getters and setters
    ''' read and write the current record directly without seeking again.
    ''' </summary>
    Private mrsFocusList As DAO.Recordset
    Private mrsConfirmList As DAO.Recordset
    Private mrsDatabase As DAO.Recordset
    Private mrsJoined As DAO.Recordset
    Private mrsPaths As DAO.Recordset
    Private mnSymbolTypeTemp As enuSymbolType
    ''' <summary>
    ''' True between BeginUpdate and EndUpdate. While it is set, SetField, SetDBField,
    ''' SetConfirmField and CopyFields write into records already opened for editing, and the final
    ''' Update is left to EndUpdate.
    ''' </summary>
    Private mbEditing As Boolean
    Private mdEarningsDate As Date
    Private mfConsensusEstimate As Single
    Private msCountry As String
    Private msExchange As String
    Private msMainExchange As String
    Private msExchangeAll As String
    Private msBrokerRoute As String
    ''' <summary>
    ''' Name of the type table holding the symbol, as chosen by GetSymTable. SetInDatabaseFlag opens
    ''' this table, so it must be set before that method runs.
    ''' </summary>
    Private msTable As String
    ''' <summary>
    ''' Caller tag passed to SetSymbolInternal, exposed through the Friend Client property. It is
    ''' not used in any lookup.
    ''' </summary>
    Private msClient As String

    ''' <summary>
    ''' The values from here down to the tick size are cached by SetCommonFields and
    ''' SetCommonFieldsForex; the INSSymbol properties return these copies rather than reading the
    ''' tables again.
    ''' </summary>
    Private msCommodity As String
    Private msName As String
    ''' <summary>
    ''' Multiplier that stays 1 unless the commodity row supplies a non-zero PFactor. Options set it
    ''' to 100.
    ''' </summary>
    Private mdPriceFactor As Double
    Private mdMargin As Double
    Private mfTypicalPrice As Single
    Private mdPip As Double
    Private mdSpread As Double
    Private mdLotSize As Double
    ''' <summary>
    ''' Rate of the pair against the global currency. A value of 0 after SetCommonFieldsForex means
    ''' no rate was found, and that case is logged.
    ''' </summary>
    Private mdCurrencyRate As Double
    Private mdLeverage As Double
    Private mdFirstNoticeDate As Date
    Private mnCurrencyIndicator As enuGlobalCurrencyIndicator
    ''' <summary>
    ''' Set by the SymType setter and consumed by the next SetSymbolInternal call: when it is True
    ''' the preset type is kept instead of being zeroed, and the flag is then cleared.
    ''' </summary>
    Private mbTypeSet As Boolean
    Private mdTickSize As Double

    ''' <summary>
    ''' Field-name lists built by goSymbolMgr.RecordsetFields for each recordset. Lookups wrap an
    ''' upper-cased name in pipes, so for example "|TYPE|" finds the TYPE entry but not the tail of
    ''' a longer name that ends in TYPE.
    ''' </summary>
    Private msDatabaseFields As String
    Private msFocusListFields As String
    Private msConfirmListFields As String
    Private msJoinedFields As String
    Private msPathsFields As String

#End Region ' Module Level Variables

#End Region  ' Variables

#Region " Public Methods "

    ''' <summary>
    ''' Closes all recordsets before suppressing finalization. As in every Try block here, only
    ''' exceptions for which FilterNativeException returns True are logged and swallowed; any other
    ''' exception keeps propagating to the caller.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty

        Try
            CloseRecordsets()
            GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the object to the unresolved state. The country and exchange are kept. The type is
    ''' zeroed with mbTypeSet cleared, so the next SetSymbolInternal call searches all tables.
    ''' </summary>
    Public Sub Reset()
        Dim sNativeInfo As String = String.Empty

        Try
            CloseRecordsets()

            msSymbol = ""
            msDisplaySymbol = String.Empty
            mnSymbolType = 0
            mbTypeSet = False
            mbEditing = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Closes each open recordset and clears every membership flag, so later reads return type
    ''' defaults until SetSymbolInternal runs again. msSymbol is left alone, which lets ReQuery and
    ''' AcquireFocusList resolve the same symbol again.
    ''' </summary>
    Private Sub CloseRecordsets()
        If Not mrsFocusList Is Nothing Then
            mrsFocusList.Close()
            mrsFocusList = Nothing
            ' The manager reference is removed only when a focus-list recordset was open, so
            ' registration with goSymbolMgr is tied to that recordset's lifetime.
            goSymbolMgr.RemoveSymbolObjectReference(Me)
        End If
        If Not mrsConfirmList Is Nothing Then
            mrsConfirmList.Close()
            mrsConfirmList = Nothing
        End If
        If Not mrsDatabase Is Nothing Then
            mrsDatabase.Close()
            mrsDatabase = Nothing
        End If
        If Not mrsJoined Is Nothing Then
            mrsJoined.Close()
            mrsJoined = Nothing
        End If
        If Not mrsPaths Is Nothing Then
            mrsPaths.Close()
            mrsPaths = Nothing
        End If

        ' The flags are cleared even for recordsets that were never opened, so after this call
        ' every In* property reads False.
        mbInFocusList = False
        mbInConfirmList = False
        mbInDatabase = False
        mbInJoined = False
        mbInPaths = False
    End Sub

    ''' <summary>
    ''' Reads the live "name" column through GetDBField (main table, then joined row). This differs
    ''' from INSSymbol.Name, which returns the msName cached by SetCommonFields.
    ''' </summary>
    Public Function Name() As String
        Dim sNativeInfo As String = String.Empty

        Try
            Name = GetDBFieldString("name")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' A missing field, a null and a whitespace-only value all end up as "?", because GetDBField
    ''' returns "" for text defaults and Trim reduces blanks to "".
    ''' </summary>
    Public Function Format() As String
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sFormat As String

            sFormat = GetDBFieldString("format")
            If Trim(sFormat) = "" Then
                sFormat = "?"
            End If
            Format = sFormat
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' "Path" is the one field that GetDBField sends straight to the paths recordset, skipping the
    ''' main and joined tables.
    ''' </summary>
    Public Function PathName() As String
        Dim sNativeInfo As String = String.Empty

        Try
            PathName = GetDBFieldString("Path")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the "source" column that SetDataSource writes, so the path index round-trips through
    ''' the symbol's main record.
    ''' </summary>
    Public Function PathIndex() As Short
        Dim sNativeInfo As String = String.Empty

        Try
            PathIndex = GetDBFieldShort("source")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Passes the Country and Exchange properties, which fall back to goTradePeriodMgr defaults
    ''' when blank, so the trade-period lookup never receives an empty country or exchange.
    ''' </summary>
    Public Function TPObject(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
        Dim sNativeInfo As String = String.Empty

        Try
            TPObject = goTradePeriodMgr.GetReference(Symbol, Country, Exchange, nPeriodicity, nCompression, 0, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Static-style lookup that uses only the shared database and tables, not this object's state.
    ''' It returns country, exchange, type and name through the ByRef arguments. The first table
    ''' that matches wins, and the result is False when no table holds the symbol.
    ''' </summary>
    Public Function LookupDBSymbol(ByVal sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, ByRef sName As String, ByVal bSymbolsDBOnly As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim rsTemp As DAO.Recordset

            LookupDBSymbol = False

            ' Look in every table for this symbol.
            For i = 0 To mnNumSymbolTypes - 1
                ' An Invalid type means "search every table"; any other type restricts the search
                ' to the table whose entry in manSymbolTypes matches it.
                If nSymbolType = enuSymbolType.enuSymbolTypeInvalid Or nSymbolType = manSymbolTypes(i) Then

                    ' Lookup the symbol and return the appropriate infomation from the table.
                    rsTemp = goGlobals.gdbSymbols.OpenRecordset(masTables(i), DAO.RecordsetTypeEnum.dbOpenTable)

                    ' The PrimaryKey index is sought with the symbol and the type; the two key
                    ' parts in between (country and exchange in the INSSymbol Initialize seek) are
                    ' left omitted.
                    rsTemp.Index = "PrimaryKey"
                    rsTemp.Seek("=", sSymbol, , , manSymbolTypes(i))

                    ' Was it found?
                    If Not rsTemp.NoMatch Then

                        sCountry = rsTemp.Fields("Country").Value
                        sExchange = rsTemp.Fields("Exchange").Value
                        ' Futures and forex share the Futures table, so the stored FutureSubType
                        ' decides the returned type, with the table's own type used when that
                        ' column is null.
                        If manSymbolTypes(i) = enuSymbolType.enuSymbolTypeFuture Or manSymbolTypes(i) = enuSymbolType.enuSymbolTypeForex Then
                            nSymbolType = ScreenForNull(rsTemp.Fields("FutureSubType").Value, manSymbolTypes(i))
                        Else
                            nSymbolType = manSymbolTypes(i)
                        End If
                        sName = rsTemp.Fields("Name").Value
                        ' The temporary recordset is closed on both the match and the no-match
                        ' path, so nothing is left open after the loop.
                        rsTemp.Close()

                        LookupDBSymbol = True
                        Exit For

                    Else

                        rsTemp.Close()

                    End If
                End If
            Next i
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reset runs first, leaving msSymbol empty, so SetSymbol's case-insensitive compare sees any
    ''' non-empty symbol as new. An empty symbol leaves the object reset.
    ''' </summary>
    Public Sub Initialize(ByRef tSymbolInfo As tSymbol, ByVal sClient As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Clean the slate.
            Reset()

            ' Goes through the SymType setter so that mbTypeSet is raised and SetSymbolInternal
            ' keeps this type instead of searching.
            SymType = tSymbolInfo.nSymbolType

            ' Just call SetSymbol.
            SetSymbol(tSymbolInfo.sSymbol, sClient)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ''' <summary>
    ''' Central resolver. It picks the type, either the preset one or the result of FindSymbol, then
    ''' the table, opens and positions the recordsets, handles the spread and focus-list-only cases,
    ''' and loads the cached common fields.
    ''' </summary>
    Private Sub SetSymbolInternal(ByVal sSymbol As String, ByVal sClient As String)

        ' Reset the name for the new symbol.
        msClient = sClient

        'Starting with a zero type compare gets confusing... so we won't.. if symbol is blank, leave now.
        If sSymbol = "" Then
            ' An empty symbol clears everything and stops, so an empty string is never sought in
            ' any table.
            Reset()
            Exit Sub
        End If

        ' Close existing recordsets.
        CloseRecordsets()
        ' Cleared before the type search so that a failed search leaves the object with no symbol.
        msSymbol = ""
        msDisplaySymbol = String.Empty

        ' FoucsList operations at this level are very expensive, so we skip looking if we don't have to,
        ' In this case, we are attempting to find the type...they better look it up themselves!!!!
        mbFocusListOpen = False
        ' A type set through SymType is used once: the flag is cleared here, so a later call
        ' without a new SymType starts from zero again.
        If mbTypeSet = False Then
            mnSymbolType = 0
        Else
            mbTypeSet = False
        End If

        ' Pick off this formats symbol type (and associated recordset).

        If mbFocusListOpen Then

            ' The focus-list seek runs only when the list is marked open; otherwise both list
            ' flags are cleared below.
            mrsFocusList.Seek("=", sSymbol)
            mbInFocusList = Not (mrsFocusList.NoMatch)

            If mbInFocusList Then

                mnSymbolType = CType(mrsFocusList.Fields("type").Value, enuSymbolType)

            End If
        Else
            mbInFocusList = False
            mbInConfirmList = False
        End If

        ' Make sure the symbol does not exist in the database.
        If mnSymbolType = 0 Then

            ' At this point, we may not have a symbol at all.
            ' Procede with a search for it in the databases.
            msSymbol = sSymbol
            ' FindSymbol sets SymType for each table before calling back into this method, so the
            ' nested call never reaches this search again and the recursion is only one level
            ' deep.
            FindSymbol(sSymbol)
            ' FindSymbol leaves mnSymbolType set on success. The symbol and table are cleared so
            ' the code below recomputes them for the found type.
            msSymbol = ""
            msTable = ""

        End If

        ' If SymbolType is zero now, then we didn't find the symbol in any database.
        If mnSymbolType = 0 Then
            ' No table holds the symbol, so all flags stay False and msSymbol stays empty.
            Exit Sub
        End If

        ' Record which fields are in the focus list table for this symbol type (if present).
        If mbFocusListOpen Then
            ' The focus-list field list depends on the symbol type, so it can only be built once
            ' the type is known.
            msFocusListFields = goSymbolMgr.RecordsetFields(mrsFocusList, mnSymbolType)
        End If

        ' Get the primary table.
        msTable = GetSymTable(sSymbol, mnSymbolType)

        ' Open a recordset in the database that contains this symbol.
        msSymbol = sSymbol


        ' Set flags to determine where the symbol lives.
        SetInDatabaseFlags()

        ' Special case spread symbol handling.
        If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread AndAlso mbInDatabase Then
            ' The AllSpreads table holds both spread kinds. A row whose stored SymbolType differs
            ' from StockSpread is therefore treated as a FutureSpread.
            Dim tmp As enuSymbolType

            ' Read through GetFieldInteger, which tries the focus list before the main table.
            tmp = CType(GetFieldInteger("SymbolType"), enuSymbolType)
            If tmp <> mnSymbolType Then
                mnSymbolType = enuSymbolType.enuSymbolTypeFutureSpread
            End If
        End If

        ' SPECIAL CASE: In the focus list but not in the database. Pull country and exchange from focus list,
        ' reset symbol to try to find it in the database.
        If mbInFocusList And Not mbInDatabase Then

            ' A separate CSymbol runs the lookup, and the lookup writes country, exchange and type
            ' straight into this object's fields through the ByRef arguments.
            Dim oLookup As CSymbol = New CSymbol
            With oLookup
                ' The current mnSymbolType is passed ByRef, so the lookup is limited to that
                ' type's table and may replace it with a FutureSubType. The name is not wanted, so
                ' Nothing is passed.
                If .LookupDBSymbol(msSymbol, msCountry, msExchange, mnSymbolType, Nothing, True) Then

                    ' Now that we know where it lives, set flags to determine if it lives there.
                    msTable = GetSymTable(msSymbol, mnSymbolType)
                    ' The recordsets are reopened for the table that the lookup found;
                    ' SetInDatabaseFlags then positions them.
                    CloseRecordsets()
                    SetInDatabaseFlags()
                    ' The found country, exchange and type are written back through SetField,
                    ' which updates the focus list and, when the symbol is now in the main table,
                    ' that table too.
                    SetField("Country", msCountry)
                    SetField("ExchangeName", msExchange)
                    SetField("Type", mnSymbolType)

                End If
            End With
            ' The lookup helper never opened recordsets of its own, but disposing it keeps the
            ' IDisposable pattern.
            oLookup.Dispose()
        End If

        ' Establish common field values.
        If mbInDatabase Or mbInFocusList Then
            ' Cached values are loaded only when some recordset holds the symbol; otherwise they
            ' keep whatever earlier call set them.
            SetCommonFields()
        End If
    End Sub


    ''' <summary>
    ''' Registers a data path by its index number and points this symbol at it. The paths recordset
    ''' must already be open and indexed on the path number for the Seek to work.
    ''' </summary>
    Public Sub SetDataSource(ByVal nPathIndex As Short, ByVal sPathName As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Add a path based on its index number if not already added.
            mrsPaths.Seek("=", nPathIndex)
            ' A new path row starts with Count 0. An existing row with the same index is left
            ' untouched, even when sPathName differs from its stored path.
            If mrsPaths.NoMatch Then
                mrsPaths.AddNew()
                mrsPaths.Fields("[Index]").Value = nPathIndex
                mrsPaths.Fields("[Path]").Value = sPathName
                mrsPaths.Fields("[Count]").Value = 0
                mrsPaths.Update()
                mbInPaths = True
            End If
            ' The symbol's own "source" column is always updated, whether or not a path row was
            ' added.
            SetDBField("source", nPathIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the joined and paths checks return early unless mbInDatabase is True, and the
    ''' joined seek reads the Commodity value of the main record positioned here.
    ''' </summary>
    Private Sub SetInDatabaseFlags()
        SetInDatabaseFlag()
        SetInJoinedFlag()
        SetInPathsFlag()
    End Sub

    ''' <summary>
    ''' Opens the table named by msTable once and reuses it on later calls, seeking by symbol alone
    ''' on the SymbolKey index.
    ''' </summary>
    Private Sub SetInDatabaseFlag()
        mbInDatabase = False

        ' No symbol means nothing to seek, so the symbol is treated as absent from the database.
        If msSymbol = "" Then
            Exit Sub
        End If

        'Only look up option symbols in the native format,
        'other formats will not be in a database
        If mnSymbolType <> enuSymbolType.enuSymbolTypeOption OrElse IsOptionSymbolDalrizaFormat(msSymbol) Then
            ' Open the main table.
            If mrsDatabase Is Nothing Then
                ' Open the database.
                mrsDatabase = goGlobals.gdbSymbols.OpenRecordset(msTable, DAO.RecordsetTypeEnum.dbOpenTable)
                ' The field list is built only when the recordset is first opened, because the
                ' columns belong to the table and do not change with the row.
                msDatabaseFields = goSymbolMgr.RecordsetFields(mrsDatabase, mnSymbolType)
                mrsDatabase.Index = "SymbolKey"
            End If

            ' The seek runs on every call, so the flag reflects the current msSymbol even when the
            ' recordset was reused.
            mrsDatabase.Seek("=", msSymbol)
            mbInDatabase = Not (mrsDatabase.NoMatch)
        Else
            mbInDatabase = False
        End If
    End Sub

    ''' <summary>
    ''' Only futures and forex have a joined row, found in Commodities by the main record's
    ''' Commodity value. Every other type leaves mbInJoined False.
    ''' </summary>
    Private Sub SetInJoinedFlag()
        Dim sJoinedKey As String

        mbInJoined = False

        ' The joined key is read from the main record, so there must be a database match first.
        If msSymbol = "" Or Not mbInDatabase Then
            Exit Sub
        End If

        ' Open joined tables.
        Select Case mnSymbolType
            Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeForex
                sJoinedKey = "Commodity"
            Case Else
                mbInJoined = False
                Exit Sub
        End Select

        ' The Commodities recordset is opened once and reused; its field list is built at the same
        ' time.
        If mrsJoined Is Nothing Then
            Select Case mnSymbolType
                Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeForex
                    mrsJoined = goGlobals.gdbSymbols.OpenRecordset("Commodities", DAO.RecordsetTypeEnum.dbOpenTable)
                    msJoinedFields = goSymbolMgr.RecordsetFields(mrsJoined, mnSymbolType)
                    mrsJoined.Index = "CommodityKey"
            End Select
        End If

        ' The key passed to the seek is the Commodity field of the current main record, so this
        ' must run after SetInDatabaseFlag has positioned that record.
        mrsJoined.Seek("=", mrsDatabase.Fields(sJoinedKey))
        mbInJoined = Not (mrsJoined.NoMatch)
    End Sub

    ''' <summary>
    ''' Clears the paths membership. SetDataSource is the only place in this class that sets
    ''' mbInPaths to True.
    ''' </summary>
    Private Sub SetInPathsFlag()
        mbInPaths = False

        If msSymbol = "" Or Not mbInDatabase Then
            Exit Sub
        End If

        ' Open joined path data.
        mbInPaths = False
    End Sub

    ''' <summary>
    ''' Tries each symbol type in turn by presetting SymType and resolving. It stops at the first
    ''' type whose table or focus list holds the symbol and returns True; when none does, the type
    ''' is zeroed and it returns False.
    ''' </summary>
    Public Function FindSymbol(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer

            ' Look in every symbol type if required.

            For i = 0 To mnNumSymbolTypes - 1

                ' Raising mbTypeSet makes SetSymbolInternal skip its own search, so this loop
                ' drives the search.
                SymType = manSymbolTypes(i)

                ' Each pass closes the previous pass's recordsets inside SetSymbolInternal, so at
                ' most one table's recordsets stay open when the loop ends.
                SetSymbolInternal(sSymbol, "CSymbol.FindSymbol")

                ' The compare ignores case, so a symbol differing only in case still gets its
                ' table recorded.
                If StrComp(msSymbol, sSymbol, CompareMethod.Text) = 0 Then
                    msTable = GetSymTable(sSymbol, manSymbolTypes(i))
                End If

                If mbInDatabase Or mbInFocusList Then
                    ' For futures and forex the type is replaced with the stored FutureSubType,
                    ' read through the main and joined recordsets.
                    If manSymbolTypes(i) = enuSymbolType.enuSymbolTypeFuture Or manSymbolTypes(i) = enuSymbolType.enuSymbolTypeForex Then
                        ' Some implementation oddities here.
                        mnSymbolType = GetDBFieldShort("FutureSubType")

                    End If
                    Return True
                End If
            Next i

            ' Every type was tried without a match; a zero type tells SetSymbolInternal that the
            ' search failed.
            mnSymbolType = 0
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Creates the symbol's main-table row when it is missing. It returns True only if a row was
    ''' inserted. An existing symbol returns False, but the object is still left resolved on it.
    ''' </summary>
    Public Function AddNew(ByVal sSymbol As String, ByVal sName As String, ByVal nType As enuSymbolType, ByVal sExchange As String, ByVal sCountry As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            SymType = nType
            SetSymbolInternal(sSymbol, "CSymbol.AddNew")

            ' New method combined with AddSymbol to start updating the share code to a single controlled location unlike n otherwise places in the code.

            AddNew = False

            ' No main recordset means resolution stopped early, for example on an empty symbol or
            ' an option symbol not in the native format, so there is no table to insert into.
            If mrsDatabase Is Nothing Then
                AddNew = False
                Exit Function
            End If

            ' A False InDatabase with an open recordset means the seek missed, so the recordset is
            ' on the right table for the insert.
            If Not InDatabase Then

                mrsDatabase.AddNew()
                mrsDatabase.Fields("symbol").Value = sSymbol
                mrsDatabase.Fields("name").Value = sName
                ' A blank or whitespace-only exchange or country is replaced with the
                ' goTradePeriodMgr default, so the row never stores blanks there.
                If Len(Trim(sExchange)) > 0 Then
                    mrsDatabase.Fields("Exchange").Value = sExchange
                Else
                    mrsDatabase.Fields("Exchange").Value = goTradePeriodMgr.DefaultExchange
                End If
                ' The symbol's type goes under the name the table's key and the loads read (SymbolType);
                ' the symbol tables hold no industry (the lists' tables do).
                mrsDatabase.Fields("SymbolType").Value = nType
                If Len(Trim(sCountry)) > 0 Then
                    mrsDatabase.Fields("Country").Value = sCountry
                Else
                    mrsDatabase.Fields("Country").Value = goTradePeriodMgr.DefaultCountry
                End If
                ' Update fails if the insert breaks a key or a required field; that error goes to
                ' the outer filter.
                mrsDatabase.Update()
                AddNew = True

            End If

            ' Clear the object.
            msSymbol = ""

            ' It's a mess, it's simple, but it's all VT, we love it.
            SymType = nType
            ' Resolves again after the insert so the flags, field lists and cached values reflect
            ' the new row.
            SetSymbolInternal(sSymbol, "CSymbol.AddNew")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the recordsets for the current symbol. Unless SymType was set just before, the type
    ''' is zeroed inside SetSymbolInternal and all tables are searched again.
    ''' </summary>
    Public Sub ReQuery()
        Dim sNativeInfo As String = String.Empty

        Try
            ' Reset the object and create new recordsets.
            CloseRecordsets()

            ' SetSymbolInternal is called directly, not through SetSymbol, so the unchanged symbol
            ' is still resolved again.
            SetSymbolInternal(msSymbol, "CSymbol.ReQuery")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The typed GetField* wrappers route through GetField, focus list first and then the database
    ''' chain, and convert the result. A field found nowhere yields the type default from
    ''' GetDefaultFieldValue.
    ''' </summary>
    Public Function GetFieldDate(ByVal sField As String) As Date
        Dim sNativeInfo As String = String.Empty

        Try
            GetFieldDate = DirectCast(GetField(sField, DAO.DataTypeEnum.dbDate), Date)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetFieldString(ByVal sField As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            GetFieldString = DirectCast(GetField(sField, DAO.DataTypeEnum.dbText), String)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetFieldShort(ByVal sField As String) As Short
        Dim sNativeInfo As String = String.Empty

        Try
            ' Narrowing from the returned object happens implicitly, so a stored value outside the
            ' Short range raises an overflow here.
            GetFieldShort = GetField(sField, DAO.DataTypeEnum.dbInteger)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetFieldInteger(ByVal sField As String) As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            GetFieldInteger = GetField(sField, DAO.DataTypeEnum.dbLong)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetFieldDouble(ByVal sField As String) As Double
        Dim sNativeInfo As String = String.Empty

        Try
            GetFieldDouble = GetField(sField, DAO.DataTypeEnum.dbDouble)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetFieldSingle(ByVal sField As String) As Single
        Dim sNativeInfo As String = String.Empty

        Try
            GetFieldSingle = GetField(sField, DAO.DataTypeEnum.dbSingle)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetFieldBoolean(ByVal sField As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            GetFieldBoolean = DirectCast(GetField(sField, DAO.DataTypeEnum.dbBoolean), Boolean)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes a value to every recordset that holds the field: focus list, joined row, then the
    ''' main table through SetDBField. Before that it rewrites the value for _SIG, _ADV, _BARS and
    ''' _TYPE field names, and every inner failure is logged rather than returned.
    ''' </summary>
    Public Sub SetField(ByVal sField As String, ByVal vValue As Object)
        Dim sNativeInfo As String = String.Empty
        Dim sFields As String
        Dim vValueFixed As Object
        Dim sFieldSig As String
        Dim nFutureCompression As Short
        Dim nFuturePeriodicity As enuPeriodicity

        Try
            Try
                ' Wrapping in pipes allows the name to be matched against the pipe-delimited field
                ' lists below. The suffix tests just below search for the suffix anywhere in the
                ' wrapped name.
                sFields = "|" & UCase(sField) & "|"
                If InStr(sFields, "_SIG") Then
                    ' Signal fields are stored as MaskSignal of the integer value. The conversion
                    ' with CInt throws for values that cannot be converted, and that lands in the
                    ' inner catch.
                    vValueFixed = MaskSignal(CInt(vValue), 0)
                Else
                    vValueFixed = vValue
                End If
                ' A zero in an _ADV or _BARS field is stored as DBNull, so zero and "no value"
                ' cannot be told apart on read.
                If InStr(sFields, "_ADV") Then
                    If CInt(vValueFixed) = 0 Then
                        vValueFixed = System.DBNull.Value
                    End If
                End If
                If InStr(sFields, "_BARS") Then
                    If CInt(vValueFixed) = 0 Then
                        vValueFixed = System.DBNull.Value
                    End If
                End If
                'Final logic to try to capture shotgunning vs directly target future futurelive signals
                If InStr(sFields, "_TYPE") Then
                    ' Splits the field name into its periodicity and compression prefix, so the
                    ' matching signal field "<prefix>SIG" for the same period can be built.
                    CPeriod.DeductPrefix(sField, nFuturePeriodicity, nFutureCompression, sFieldSig)
                    sFieldSig = UCase(CPeriod.FieldPrefix(nFuturePeriodicity, nFutureCompression)) & "SIG"
                    Dim nLocalSig As Integer = GetFieldInteger(sFieldSig)
                    ' The signal is rewritten only when it currently reads -10 and the new value
                    ' is non-zero. A value of 1 gives -7, a value of -1 gives -8, and any other
                    ' non-zero value writes -10 back unchanged.
                    If nLocalSig = -10 And CBool(vValue) Then
                        Select Case CInt(vValue)
                            Case 1
                                nLocalSig = -7
                            Case -1
                                nLocalSig = -8
                        End Select
                        If InFocusList Then
                            ' This check uses the bare upper-cased name without pipes, so it is a
                            ' substring test on the focus-list field list.
                            If InStr(msFocusListFields, sFieldSig) Then
                                If mbEditing Then
                                    mrsFocusList.Fields(sFieldSig).Value = nLocalSig
                                Else
                                    mrsFocusList.Edit()
                                    mrsFocusList.Fields(sFieldSig).Value = nLocalSig
                                    mrsFocusList.Update()
                                End If
                            End If
                        End If
                        ' The rewritten signal also goes to the main table, whether or not the
                        ' focus list held it.
                        SetDBField(sFieldSig, nLocalSig)
                    End If
                End If

                ' The null check guards against a True flag when the focus list was never opened.
                If mbInFocusList And Not (mrsFocusList Is Nothing) Then

                    If InStr(msFocusListFields, sFields) Then
                        If Not mbEditing Then mrsFocusList.Edit()
                        ' Memo and long-binary columns receive data through AppendChunk; a null or
                        ' Nothing value is assigned directly instead, which clears the column.
                        If (mrsFocusList.Fields(sField).Type = DAO.DataTypeEnum.dbLongBinary) Or (mrsFocusList.Fields(sField).Type = DAO.DataTypeEnum.dbMemo) Then
                            If vValueFixed Is Nothing OrElse vValueFixed Is System.DBNull.Value Then
                                mrsFocusList.Fields(sField).Value = vValueFixed
                            Else
                                mrsFocusList.Fields(sField).AppendChunk(vValueFixed)
                            End If
                        Else
                            mrsFocusList.Fields(sField).Value = vValueFixed
                        End If
                        ' Outside a BeginUpdate batch each recordset gets its own Edit and Update
                        ' around the single assignment.
                        If Not mbEditing Then mrsFocusList.Update()
                    End If

                End If

                If mbInJoined And Not (mrsJoined Is Nothing) Then

                    If InStr(msJoinedFields, sFields) Then
                        If Not mbEditing Then mrsJoined.Edit()
                        If (mrsJoined.Fields(sField).Type = DAO.DataTypeEnum.dbLongBinary) Or (mrsJoined.Fields(sField).Type = DAO.DataTypeEnum.dbMemo) Then
                            If vValueFixed Is Nothing OrElse vValueFixed Is System.DBNull.Value Then
                                mrsJoined.Fields(sField).Value = vValueFixed
                            Else
                                mrsJoined.Fields(sField).AppendChunk(vValueFixed)
                            End If
                        Else
                            mrsJoined.Fields(sField).Value = vValueFixed
                        End If
                        If Not mbEditing Then mrsJoined.Update()
                    End If

                End If

                ' The already adjusted value goes on to the main table, which applies its own
                ' field-list check.
                SetDBField(sField, vValueFixed)

                ' The return sits inside the inner Try so the success path never reaches the
                ' catch.
                Exit Sub

            Catch exInner As Exception

                ' A record deleted underneath this object is logged and ignored, so the write is
                ' silently lost for that recordset.
                If TypeOf exInner Is COMException AndAlso DirectCast(exInner, COMException).ErrorCode = -2146825121 Then
                    ' -2146825121 - 	The record has been deleted   (http://support.microsoft.com/kb/176025)
                    Log("{0} - CSymbol.SetField({1}): Record deleted error - {2} (handled).", msSymbol, sField, DirectCast(exInner, COMException).ErrorCode)
                Else
                    ' Other failures are logged and reported with the original value, not the
                    ' adjusted one, showing "<NULL>" for nulls. The caller gets no exception.
                    Log(msSymbol & ": " & exInner.Message)
                    Report("Problem encountered setting value for field = " & sField & vbCrLf & "with value = " & CStr(ScreenForNull(vValue, "<NULL>")))
                End If

            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The GetDBField* wrappers skip the focus list and read from the main table, the joined row,
    ''' or for "Path" the paths row, with type defaults when the field is absent.
    ''' </summary>
    Public Function GetDBFieldDate(ByVal sField As String) As Date
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldDate = DirectCast(GetDBField(sField, DAO.DataTypeEnum.dbDate), Date)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetDBFieldString(ByVal sField As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldString = DirectCast(GetDBField(sField, DAO.DataTypeEnum.dbText), String)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetDBFieldShort(ByVal sField As String) As Short
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldShort = GetDBField(sField, DAO.DataTypeEnum.dbInteger)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetDBFieldInteger(ByVal sField As String) As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldInteger = GetDBField(sField, DAO.DataTypeEnum.dbLong)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetDBFieldSingle(ByVal sField As String) As Single
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldSingle = GetDBField(sField, DAO.DataTypeEnum.dbInteger)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetDBFieldDouble(ByVal sField As String) As Double
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldDouble = GetDBField(sField, DAO.DataTypeEnum.dbInteger)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetDBFieldBoolean(ByVal sField As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            GetDBFieldBoolean = DirectCast(GetDBField(sField, DAO.DataTypeEnum.dbBoolean), Boolean)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes only to the main-table record, and only when the symbol is in the main table and the
    ''' table has this column. Any other case is a silent no-op.
    ''' </summary>
    Public Sub SetDBField(ByVal sField As String, ByVal vValue As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sFields As String

            ' Make sure the field is there.
            sFields = "|" & UCase(sField) & "|"
            Try
                If mbInDatabase Then
                    If InStr(msDatabaseFields, sFields) Then
                        ' Inside a BeginUpdate batch the record is already being edited, so Edit
                        ' and Update are both skipped.
                        If Not mbEditing Then mrsDatabase.Edit()
                        If (mrsDatabase.Fields(sField).Type = DAO.DataTypeEnum.dbLongBinary) Or (mrsDatabase.Fields(sField).Type = DAO.DataTypeEnum.dbMemo) Then
                            If vValue Is Nothing OrElse vValue Is System.DBNull.Value Then
                                mrsDatabase.Fields(sField).Value = vValue
                            Else
                                mrsDatabase.Fields(sField).AppendChunk(vValue)
                            End If
                        Else
                            ' Make sure this symbol can be updated.
                            mrsDatabase.Fields(sField).Value = vValue
                        End If
                        ' Update is the point where a record deleted by someone else surfaces; the
                        ' catch below logs that case.
                        If Not mbEditing Then mrsDatabase.Update()
                    End If
                End If

                Exit Sub

            Catch exInner As Exception

                If TypeOf exInner Is COMException AndAlso DirectCast(exInner, COMException).ErrorCode = -2146825121 Then
                    ' -2146825121 - 	The record has been deleted   (http://support.microsoft.com/kb/176025)
                    Log("{0} - CSymbol.SetDBField({1}): Record deleted error - {2} (handled).", msSymbol, sField, DirectCast(exInner, COMException).ErrorCode)
                Else
                    Log(msSymbol & ": " & exInner.Message)
                    Report("Problem encountered setting value for field = " & sField & vbCrLf & "with value = " & CStr(ScreenForNull(vValue, "<NULL>")) & vbCrLf & "Error: " & Err.Description)
                End If

            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the focus list's values into the matching columns of the other recordsets. Each field
    ''' goes to only the first of the main table, joined row or paths row that has a column of the
    ''' same name.
    ''' </summary>
    Public Sub CopyFields()
        Dim sNativeInfo As String = String.Empty
        Dim rsFocusListField As DAO.Field
        Dim sFields As String
        Dim sDAOFieldName As String

        Try
            ' Copy field infomation between database recordsets for which have this symbol.

            ' Only look at focus list (its strongest).
            If InFocusList Then

                ' The focus-list record is put into edit mode for the copy, and outside a batch it
                ' is updated at the end.
                If Not mbEditing Then
                    mrsFocusList.Edit()
                End If

                ' Fields are walked in the focus list's own order, and field names are compared
                ' upper-cased against the other recordsets' lists.
                For Each rsFocusListField In mrsFocusList.Fields

                    sDAOFieldName = UCase(rsFocusListField.Name)

                    ' Make sure the field is there.
                    sFields = "|" & UCase(rsFocusListField.Name) & "|"

                    ' Is it in the database?
                    If InDatabase And InStr(msDatabaseFields, sFields) <> 0 Then

                        ' Copy field to other recordsets.
                        DAOCopyField(mrsFocusList, mrsDatabase, sDAOFieldName, sDAOFieldName)

                    ElseIf InJoined And InStr(msJoinedFields, sFields) <> 0 Then

                        ' Copy field to joined table recordset.
                        DAOCopyField(mrsFocusList, mrsJoined, sDAOFieldName, sDAOFieldName)

                    ElseIf InPaths And InStr(msPathsFields, sFields) <> 0 Then

                        ' Copy field to paths table recordset.
                        DAOCopyField(mrsFocusList, mrsPaths, sDAOFieldName, sDAOFieldName)

                    End If

                Next

                ' Outside a batch the focus-list edit is committed here; inside one it waits for
                ' EndUpdate.
                If Not mbEditing Then
                    mrsFocusList.Update()
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether any of the focus list, main table, joined row or paths row has the column,
    ''' checked in that order and stopping at the first hit. The confirm list is not consulted.
    ''' </summary>
    Public Function IsField(ByVal sField As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sFields As String

            IsField = False
            sFields = "|" & UCase(sField) & "|"

            If mbInFocusList Then
                IsField = InStr(msFocusListFields, sFields) <> 0
            End If

            If IsField Then
                Exit Function
            End If

            If mbInDatabase Then
                IsField = InStr(msDatabaseFields, sFields) <> 0
            End If

            If IsField Then
                Exit Function
            End If

            If mbInJoined Then
                IsField = InStr(msJoinedFields, sFields) <> 0
            End If

            If IsField Then
                Exit Function
            End If

            If mbInPaths Then
                IsField = InStr(msPathsFields, sFields) <> 0
            End If

            If IsField Then
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills the three ByRef outputs only for futures and forex. For any other type the caller's
    ''' variables keep their values.
    ''' </summary>
    Public Sub GetPriceFactorAndMargin(ByRef fPriceFactor As Double, ByRef fMargin As Double, ByRef fTypicalPrice As Double)
        Dim sNativeInfo As String = String.Empty

        Try
            ' IMPORTANT KLUDGE: Volume Expressions get a price factor of 1000 to make the
            ' volume values come out in readable units.  There is a query string consisting of
            ' the filter used to determine if a symbol is a volume expression, and there is a call to
            ' change the value off the return pricefactor in phgraph32 and the runtime VolumeFilter.
            ' If the psar filters are changed, then these things have to be changed to the corresponding 
            ' values in the new filter.

            Select Case mnSymbolType
                Case enuSymbolType.enuSymbolTypeFuture
                    ' GetDBFieldDouble reads the main table first and then the Commodities row, so
                    ' these columns may come from either.
                    fPriceFactor = GetDBFieldDouble("PFactor")
                    fMargin = GetDBFieldDouble("Margin")
                    ' A zero price factor, which includes the default for a missing column,
                    ' becomes 1 so later multiplication keeps prices unchanged.
                    If fPriceFactor = 0 Then
                        fPriceFactor = 1
                    End If
                    fTypicalPrice = GetDBFieldDouble("Typical")
                Case enuSymbolType.enuSymbolTypeForex
                    ' For forex the lot size stands in as the price factor, with 100000 used when
                    ' it is zero or missing.
                    fPriceFactor = GetDBFieldDouble("LotSize")
                    If fPriceFactor = 0 Then
                        fPriceFactor = 100000
                    End If
                    fMargin = GetDBFieldDouble("Margin")
                    fTypicalPrice = GetDBFieldDouble("Typical")
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scales the price factor by the power of ten nearest to typical/close. For example, typical
    ''' 1500 with close 15 gives log10(100) = 2 and factor 100; typical 1 with close 1000 gives -3
    ''' and factor 0.001; typical 25 with close 10 gives 0.398 and factor 1.
    ''' </summary>
    Public Function UpdatePriceFactorByTypical(ByVal dPriceFactor As Double, ByVal dTypicalPrice As Double, ByVal fClose As Single) As Double
        Dim sNativeInfo As String = String.Empty

        Try
            Dim dCTP As Double
            Dim dFactor As Double

            ' Returns the price factor adjusted by the number of powers of ten by which
            ' the current price is different from the typical price.

            UpdatePriceFactorByTypical = dPriceFactor
            ' Non-positive prices would make the logarithm undefined, and a zero factor cannot be
            ' scaled, so these inputs return the factor unchanged.
            If dTypicalPrice <= 0 Or fClose <= 0 Or dPriceFactor = 0 Then
                Exit Function
            End If

            ' Dividing natural logs gives the base-10 log of the ratio of typical price to close.
            dCTP = Math.Log(dTypicalPrice / fClose) / Math.Log(10)

            If dCTP > 0.5 Then
                ' VB Int floors, so adding 0.5 rounds to the nearest whole power; for example a
                ' dCTP of 1.6 gives Int(2.1) = 2 and a factor of 100.
                dFactor = 10 ^ VB.Int(dCTP + 0.5)
            ElseIf dCTP < -0.5 Then
                ' Negative ratios are rounded on their absolute value and then negated, so for
                ' example -1.6 gives 10^-2 and the rounding is symmetric around zero.
                dFactor = 10 ^ -VB.Int(Math.Abs(dCTP) + 0.5)
            Else
                dFactor = 1
            End If

            ' The unchanged-factor band is dCTP from -0.5 to 0.5, meaning a ratio between roughly
            ' 0.316 and 3.16.
            UpdatePriceFactorByTypical = dPriceFactor * dFactor
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Starts a write batch by opening the focus list, confirm list and main record for editing, in
    ''' that order. mbEditing goes True as soon as any one of them opens.
    ''' </summary>
    Public Sub BeginUpdate()
        Dim sNativeInfo As String = String.Empty
        Dim nWhere As Short

        Try
            Try

                ' Lock everything we can to ensure read repeatability.
                nWhere = 1
                If InFocusList Then
                    nWhere = 2
                    ' Edit locks the current record, so the record must still exist; a
                    ' record-deleted error stops the batch here.
                    mrsFocusList.Edit()
                    mbEditing = True
                End If
                nWhere = 3
                If InConfirmList Then
                    nWhere = 4
                    mrsConfirmList.Edit()
                    mbEditing = True
                End If
                nWhere = 5
                If InDatabase Then
                    nWhere = 6
                    mrsDatabase.Edit()
                    mbEditing = True
                End If

                Exit Sub

            Catch exInner As Exception
                ' nWhere records how far the edits got before the failure, and the rethrow hands
                ' the exception to the outer filter.
                Log("BeginUpdate: Label=" & nWhere)
                Throw
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Commits each record still in edit mode, in the same order as BeginUpdate, and then ends the
    ''' batch. Without an open batch it returns at once.
    ''' </summary>
    Public Sub EndUpdate()
        Dim sNativeInfo As String = String.Empty

        Try
            If Not mbEditing Then
                Exit Sub
            End If

            ' Update in the reverse order as above.
            ' Order is critical here. Be careful when changing.
            If InFocusList Then
                ' The EditMode check skips recordsets whose edit was already committed or was
                ' never started.
                If mrsFocusList.EditMode <> DAO.EditModeEnum.dbEditNone Then
                    ' After the focus list is committed, the callback refreshes that symbol's row
                    ' in the focus-list display.
                    mrsFocusList.Update()

                    ' Update the focus list grid in case this symbol is being displayed.
                    goOTProcessCallback.frmFocusListRefreshRow(msSymbol, msCountry, msExchange, mnSymbolType)
                End If
            End If

            If InConfirmList Then
                If mrsConfirmList.EditMode <> DAO.EditModeEnum.dbEditNone Then
                    mrsConfirmList.Update()
                End If
            End If

            If InDatabase Then
                If mrsDatabase.EditMode <> DAO.EditModeEnum.dbEditNone Then
                    mrsDatabase.Update()
                End If
            End If

            ' Not editing until Lock() again.
            mbEditing = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a column's value with nulls and missing rows replaced by type defaults. Memo and
    ''' long-binary columns are read whole through GetChunk.
    ''' </summary>
    Private Function ConvertNull(ByVal rs As DAO.Recordset, ByVal sField As String, ByVal nFieldType As DAO.DataTypeEnum) As Object
        Dim nWhere As Short

        Try
            ' Convert DBNull values to the defaults shown above.
            nWhere = 1
            ' With no recordset only the caller's type is known, so the default follows it.
            If rs Is Nothing Then
                ConvertNull = GetDefaultFieldValue(nFieldType)
                Exit Function
            End If

            nWhere = 2
            ' From here on the column's real type replaces the caller's type, so the defaults and
            ' the chunk test follow the table's schema.
            nFieldType = DataType(rs, sField)

            nWhere = 3
            ' A recordset not positioned on any row yields the default instead of throwing on a
            ' field read.
            If rs.BOF OrElse rs.EOF Then
                ConvertNull = GetDefaultFieldValue(nFieldType)
                Exit Function
            End If

            nWhere = 4
            If rs.Fields(sField).Value IsNot System.DBNull.Value Then
                nWhere = 5
                ' The chunk read starts at offset 0 and spans FieldSize, so the whole stored value
                ' is returned.
                If nFieldType = DAO.DataTypeEnum.dbLongBinary Or nFieldType = DAO.DataTypeEnum.dbMemo Then
                    ' Get the chunk of a memo or OLE field. Zero length fetches entire field.
                    ConvertNull = rs.Fields(sField).GetChunk(0, rs.Fields(sField).FieldSize)
                    Exit Function
                End If
                ConvertNull = rs.Fields(sField).Value
                Exit Function
            End If

            nWhere = 6
            ConvertNull = GetDefaultFieldValue(nFieldType)

        Catch ex As Exception

            ' Logs the recordset null check, field, symbol, type and progress marker, then
            ' rethrows so the caller's handlers still see the original exception.
            Log((rs Is Nothing) & " " & sField & " " & msSymbol & " " & nFieldType & " " & nWhere)

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Inserts a bare row with the trimmed symbol and the default country and exchange into
    ''' whatever table mrsDatabase is open on. Any failure, including a closed or missing recordset,
    ''' just returns False.
    ''' </summary>
    Public Function AddSymbol(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Symbol can not be in database, go ahead and insert it.
            Try
                mrsDatabase.AddNew()
                mrsDatabase.Fields("Symbol").Value = Trim(sSymbol)
                mrsDatabase.Fields("Country").Value = goTradePeriodMgr.DefaultCountry
                mrsDatabase.Fields("ExchangeName").Value = goTradePeriodMgr.DefaultExchange
                mrsDatabase.Update()
                AddSymbol = True
            Catch exInner As Exception
                AddSymbol = False
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Closes every recordset, which also drops this object's registration with goSymbolMgr when
    ''' the focus list was open. msSymbol survives, so AcquireFocusList can restore the state.
    ''' </summary>
    Public Sub ReleaseFocusList()
        Dim sNativeInfo As String = String.Empty

        Try
            CloseRecordsets()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-resolves the remembered symbol, reopening and repositioning the recordsets that
    ''' ReleaseFocusList closed. The type is searched again unless SymType was set first.
    ''' </summary>
    Public Sub AcquireFocusList()
        Dim sNativeInfo As String = String.Empty

        Try
            SetSymbolInternal(msSymbol, "CSymbol.AcquireFocusList")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the interface's field-type enumeration to the DAO column types accepted for it. The
    ''' rs.Fields lookup throws if the column is absent, so callers check the field lists first.
    ''' </summary>
    Private Function CheckFieldType(ByVal rs As DAO.Recordset, ByVal sField As String, ByVal nType As enuFieldType) As Boolean
        Dim rsTemp As DAO.Field

        ' Get the field this property refers to for type checking.
        rsTemp = rs.Fields(sField)

        ' Figure out if type translates into database type.
        Select Case nType
            Case enuFieldType.enuFieldTypeString
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbText Or rsTemp.Type = DAO.DataTypeEnum.dbMemo
            Case enuFieldType.enuFieldTypeDate
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbDate
            Case enuFieldType.enuFieldTypeBoolean
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbBoolean
            Case enuFieldType.enuFieldTypeLong
                ' Integer reads accept any of the byte, integer, long and big-integer column
                ' types.
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbByte Or rsTemp.Type = DAO.DataTypeEnum.dbBigInt Or rsTemp.Type = DAO.DataTypeEnum.dbLong Or rsTemp.Type = DAO.DataTypeEnum.dbInteger
            Case enuFieldType.enuFieldTypeSingle
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbSingle
            Case enuFieldType.enuFieldTypeDouble
                ' Double reads also accept single and currency columns, which widen without loss.
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbSingle Or rsTemp.Type = DAO.DataTypeEnum.dbDouble Or rsTemp.Type = DAO.DataTypeEnum.dbCurrency
            Case enuFieldType.enuFieldTypeBinary
                CheckFieldType = rsTemp.Type = DAO.DataTypeEnum.dbBinary
            Case Else
                ' Any field type not listed raises ERROR_INVALID_FIELD_TYPE instead of returning
                ' False.
                Err.Raise(ERROR_INVALID_FIELD_TYPE, "CheckFieldType", _
                          "Invalid field type: " & nType)
        End Select
    End Function

    ''' <summary>
    ''' The first recordset whose field list has the name decides the result, in the order focus
    ''' list, main table, joined row, paths row. A type mismatch there returns False even if a later
    ''' recordset has a matching column.
    ''' </summary>
    Private Function FieldExists(ByVal sField As String, ByVal nType As enuFieldType, ByVal bConfirm As Boolean) As Boolean
        Dim sFields As String

        sFields = "|" & UCase(sField) & "|"

        If mbInFocusList AndAlso InStr(msFocusListFields, sFields) <> 0 Then
            FieldExists = CheckFieldType(mrsFocusList, sField, nType)
        ElseIf mbInDatabase AndAlso InStr(msDatabaseFields, sFields) <> 0 Then
            FieldExists = CheckFieldType(mrsDatabase, sField, nType)
        ElseIf mbInJoined AndAlso InStr(msJoinedFields, sFields) <> 0 Then
            FieldExists = CheckFieldType(mrsJoined, sField, nType)
        ElseIf mbInPaths AndAlso InStr(msPathsFields, sFields) <> 0 Then
            FieldExists = CheckFieldType(mrsPaths, sField, nType)
        ElseIf bConfirm And mbInConfirmList AndAlso InStr(msConfirmListFields, sFields) <> 0 Then
            FieldExists = CheckFieldType(mrsConfirmList, sField, nType)
        Else
            FieldExists = False
        End If
    End Function

    ''' <summary>
    ''' Resets every cached trading value to its default and then reloads from the database.
    ''' Futures, future spreads and forex read the Commodities row, options get a fixed factor, and
    ''' US stocks read the main record.
    ''' </summary>
    Private Sub SetCommonFields()
        ' Establish fields that are common to virtually all symbol types.

        ' Blank the slate.
        msName = ""
        msDisplaySymbol = String.Empty
        msCommodity = ""
        ' These defaults are what the INSSymbol properties report when no commodity or stock row
        ' supplies a value.
        mdPriceFactor = 1
        mdLotSize = 1000
        mdMargin = 0
        mfTypicalPrice = 0
        mdPip = 0
        mdSpread = 0
        mdCurrencyRate = 1
        mdLeverage = 1
        mdFirstNoticeDate = #1/1/1970#
        ' ExchangeAll starts as the plain exchange, and only US rows replace it below.
        msExchangeAll = msExchange

        ' Start loading in main fields.

        msDisplaySymbol = GetField("DisplaySymbol", DAO.DataTypeEnum.dbText)

        Dim eBogus As enuSymbolType
        Dim rs As DAO.Recordset
        Dim sBogus As String
        '
        ' Load the Commodity from the Symbol Database
        '
        If mnSymbolType = enuSymbolType.enuSymbolTypeFuture _
           Or mnSymbolType = enuSymbolType.enuSymbolTypeFutureSpread _
           Or mnSymbolType = enuSymbolType.enuSymbolTypeForex Then

            ' The commodity is taken from goWorld first. The fallbacks below run when that lookup
            ' fails or returns an empty commodity.
            If Not goWorld.FindSymbolEx(msSymbol, msCommodity, msName, sBogus, sBogus, sBogus, eBogus) _
               Or Len(msCommodity) = 0 Then

                If mnSymbolType = enuSymbolType.enuSymbolTypeForex Then
                    If mbInDatabase Then
                        ' Forex takes the Commodity column from the main record when there is one,
                        ' otherwise the symbol itself.
                        msCommodity = ScreenForNull(mrsDatabase.Fields("Commodity").Value, msSymbol)
                    Else
                        msCommodity = msSymbol
                    End If
                Else
                    ' Futures derive the commodity from the symbol's length: a four-character
                    ' "XXH5" gives "XX" and a three-character "ABC" gives "A". Other lengths leave
                    ' it empty and the Commodities query is skipped.
                    If Len(msSymbol) = 4 Then
                        msCommodity = Mid(msSymbol, 1, 2)
                    ElseIf Len(msSymbol) = 3 Then
                        msCommodity = Mid(msSymbol, 1, 1)
                    End If
                End If
            End If

            If Len(msCommodity) Then
                ' The commodity is passed as a query parameter instead of being built into the SQL
                ' text, so quotes in it cannot change the statement.
                rs = OpenCommodityRecordset(goGlobals.gdbSymbols, "SELECT * FROM Commodities WHERE [Commodity] = pCommodity", msCommodity, DAO.RecordsetTypeEnum.dbOpenDynaset, System.Reflection.Missing.Value)

                If Not rs.EOF Then
                    '
                    ' Load the Name from the Symbol Database
                    '
                    msName = ScreenForNull(rs.Fields("Name").Value, msExchange)

                    ' A null name or broker route falls back to the exchange.
                    msBrokerRoute = ScreenForNull(rs.Fields("BrokerRoute").Value, msExchange)

                    ' Forex pairs load their values and their rate against "USD" from this
                    ' Commodities row in SetCommonFieldsForex.
                    If mnSymbolType = enuSymbolType.enuSymbolTypeForex Then
                        SetCommonFieldsForex(rs, Nothing, msCommodity, "USD")
                    Else
                        msCommodity = ScreenForNull(rs.Fields("Commodity").Value, "")
                        mdPriceFactor = ScreenForNull(rs.Fields("PFactor").Value, 0)
                        ' A zero or null PFactor becomes 1, the same rule that
                        ' GetPriceFactorAndMargin applies.
                        If mdPriceFactor = 0 Then
                            mdPriceFactor = 1
                        End If
                        mdMargin = ScreenForNull(rs.Fields("Margin").Value, 0)
                        mfTypicalPrice = ScreenForNull(rs.Fields("Typical").Value, 0)
                        mdTickSize = ScreenForNull(rs.Fields("TickSize").Value, 0)
                    End If

                    ' Only US rows supply the ExchangeAll list; other countries keep the single
                    ' exchange.
                    If StrComp(msCountry, "US", CompareMethod.Text) = 0 Then
                        msExchangeAll = ScreenForNull(rs.Fields("ExchangeAll").Value, msExchange)
                    End If
                End If

                rs.Close()
            End If
        ElseIf mnSymbolType = enuSymbolType.enuSymbolTypeOption Then

            ' Options get a fixed factor of 100 and read no database values here.
            mdPriceFactor = 100

        ElseIf mnSymbolType = enuSymbolType.enuSymbolTypeStock Then

            ' Stock name, ExchangeAll and earnings data are loaded only for US stocks with an open
            ' main recordset; others keep their defaults.
            If Not (mrsDatabase Is Nothing) Then
                If StrComp(msCountry, "US", CompareMethod.Text) = 0 Then
                    msName = ScreenForNull(mrsDatabase.Fields("Name").Value, msExchange)
                    msExchangeAll = ScreenForNull(mrsDatabase.Fields("ExchangeAll").Value, msExchange)

                    ' A null earnings date becomes 1/1/1900, and a null estimate keeps the value
                    ' already cached.
                    mdEarningsDate = ScreenForNull(mrsDatabase.Fields("EarningsDate").Value, #1/1/1900#)
                    mfConsensusEstimate = ScreenForNull(mrsDatabase.Fields("ConsensusEstimate").Value, mfConsensusEstimate)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Resolves the requested identity through the callback, using this object's own symbol as
    ''' context, and returns a new CSymbol for the result, or Nothing when resolution fails.
    ''' </summary>
    Public Function QuerySymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sClient As String) As INSSymbol
        Dim tResolved As tSymbol
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oSymbol As INSSymbol
            Dim oNewSymbol As CSymbol
            Dim tSym As tSymbol

            ' tSym carries this object's current identity as the context argument of
            ' ResolveSymbolEx.
            tSym.sSymbol = msSymbol
            tSym.sCountry = msCountry
            tSym.sExchange = msExchange
            tSym.nSymbolType = mnSymbolType
            If Not (goOTProcessCallback.ResolveSymbolEx(sSymbol, sCountry, sExchange, nSymbolType, tSym, tResolved)) Then
                QuerySymbol = Nothing
                Exit Function
            End If

            oNewSymbol = New CSymbol
            oSymbol = oNewSymbol
            ' The new object is set up through the INSSymbol Initialize, which seeks the full
            ' primary key, not through SetSymbolInternal.
            oSymbol.Initialize(tResolved.sSymbol, tResolved.sCountry, tResolved.sExchange, tResolved.nSymbolType, sClient)

            QuerySymbol = oSymbol
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads straight from the confirm-list record. Only ConvertNull's type defaults apply; there
    ''' is no field-list check.
    ''' </summary>
    Private Function GetConfirmFieldDate(ByVal sField As String) As Date
        Dim sFields As String

        ' Get the field this property refers to for type checking.
        sFields = "|" & UCase(sField) & "|"

        GetConfirmFieldDate = DirectCast(ConvertNull(mrsConfirmList, sField, DAO.DataTypeEnum.dbDate), Date)
    End Function

    ''' <summary>
    ''' Writes one confirm-list column directly, with the same memo and binary chunk handling and
    ''' the same batch rules as the other setters.
    ''' </summary>
    Private Sub SetConfirmField(ByVal sField As String, ByVal vValue As Object)
        Dim sFields As String

        ' Get the field this property refers to for type checking.
        sFields = "|" & UCase(sField) & "|"

        If Not mbEditing Then mrsConfirmList.Edit()

        If (mrsConfirmList.Fields(sField).Type = DAO.DataTypeEnum.dbLongBinary) Or (mrsConfirmList.Fields(sField).Type = DAO.DataTypeEnum.dbMemo) Then
            If vValue Is Nothing OrElse vValue Is System.DBNull.Value Then
                mrsConfirmList.Fields(sField).Value = vValue
            Else
                mrsConfirmList.Fields(sField).AppendChunk(vValue)
            End If
        Else
            mrsConfirmList.Fields(sField).Value = vValue
        End If

        If Not mbEditing Then mrsConfirmList.Update()
    End Sub

    ''' <summary>
    ''' Loads forex values from the Commodities row and works out mdCurrencyRate, the pair's rate
    ''' against sGlobalCurrency. It tries the futures close, then the typical price, then live
    ''' quotes for cross pairs, and finally SetExchangeRate.
    ''' </summary>
    Private Sub SetCommonFieldsForex( _
                    ByVal rsCommodities As DAO.Recordset, _
                    ByVal rsFutures As DAO.Recordset, _
                    ByVal sCommodity As String, _
                    ByVal sGlobalCurrency As String)

        ' On entry,
        '     rsCommodities_ is a recordset on the currency pair.
        '     rsFutures_ is an optional recordset on the currency pair.
        '     sCommodity is the currency pair.
        '     sGlobalCurrency is ususally US.

        ' Establish fields from the commodities file.
        mdMargin = ScreenForNull(rsCommodities.Fields("Margin").Value, 0) 'Change default to zero from 2000000
        mfTypicalPrice = ScreenForNull(rsCommodities.Fields("Typical").Value, 0)
        mdPip = ScreenForNull(rsCommodities.Fields("Pip").Value, 0)
        mdLotSize = ScreenForNull(rsCommodities.Fields("LotSize").Value, 0)
        mdSpread = ScreenForNull(rsCommodities.Fields("Spread").Value, 0)
        mdLeverage = ScreenForNull(rsCommodities.Fields("Leverage").Value, 0)
        mdTickSize = ScreenForNull(rsCommodities.Fields("TickSize").Value, 0)

        ' With no tick size stored, the pip size stands in as the tick.
        If mdTickSize = 0 Then mdTickSize = mdPip
        ' Leverage at or below zero becomes 100, and a zero lot size becomes 1000.
        If mdLeverage <= 0 Then
            mdLeverage = 100
        End If
        If mdLotSize = 0 Then
            mdLotSize = 1000
        End If
        ' Set the defaults.
        mdPriceFactor = 1
        ' Rate 1 with the counter indicator is the answer for pairs quoted in the global currency,
        ' for example "EURUSD" with "USD", which return at the check below.
        mdCurrencyRate = 1
        mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter

        ' Need to determine and set the currency rate. It will be some combination of commodity
        ' prefix in use, what's within the global currency market, and what's within the global currency market used
        ' at global currency time of the day. Just ask RTTraderMGR for everything!
        ' Remove the TRADE variable and the three-part approach, SetCurrencyRate's job is to return an
        ' overall value, it doesn't need to know the daily pricing. Keep the global currency indicator bit.
        ' Most valid currency pairs will have an exchange rate against the global currency and, at least as of 9/2007,
        ' enuGlobalCurrencyMarketQueryType.gcmRealtime and enuGlobalCurrencyMarketQueryType.gcmDaily will return the same
        ' values; that will change when live global currencies are available.
        Dim bCloseFutures As Boolean
        Dim nSymbolType As enuSymbolType
        Dim oRTData As CRTData
        Dim sBogus As String
        Dim sCountry As String

        Dim sLookupSym As String
        sLookupSym = sCommodity

        ' Pair codes need six characters; anything shorter keeps rate 1.
        If Len(sLookupSym) < 6 Then
            Exit Sub ' must be a single currency or a strange situation... 
        End If

        ' Mid is 1-based, so Mid(s, 4, 3) is the quote currency, the same characters as
        ' Substring(3, 3) further down.
        If StrComp(Mid(sLookupSym, 4, 3), sGlobalCurrency, CompareMethod.Text) = 0 Then
            Exit Sub
        End If

        Dim sExchange As String
        Dim sGroup As String
        Dim sName As String

        ' A pair whose base is the global currency, for example "USDJPY", takes its rate from the
        ' Futures close price of that same pair.
        If StrComp(Mid(sLookupSym, 1, 3), sGlobalCurrency, CompareMethod.Text) = 0 Then
            mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyBase
            If rsFutures Is Nothing Then
                ' The Futures recordset is opened here only when none was passed in, and
                ' bCloseFutures makes sure only a recordset opened here gets closed.
                rsFutures = OpenCommodityRecordset(goGlobals.gdbSymbols, "SELECT [Close] FROM Futures WHERE [Commodity] = pCommodity", sCommodity, DAO.RecordsetTypeEnum.dbOpenForwardOnly, DAO.RecordsetOptionEnum.dbReadOnly)
                bCloseFutures = True

            End If
            If Not (rsFutures.EOF) Then
                ' The close is converted to Single before rounding to 6 places, so only about
                ' seven significant digits survive.
                mdCurrencyRate = Math.Round(CSng(ScreenForNull( _
                                rsFutures.Fields("Close").Value, 0)), 6)
            End If

            If bCloseFutures Then rsFutures.Close()

            ' With no usable close, the typical price from the Commodities row stands in.
            If mdCurrencyRate = 0 Then
                mdCurrencyRate = Math.Round(CDbl(mfTypicalPrice), 6)
            End If

        Else
            ' Neither side is the global currency, so the rate starts at 0 and the cross lookups
            ' below must supply it.
            mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyNotPresent
            mdCurrencyRate = 0
        End If

        If mdCurrencyRate = 0 Then

            ' The first cross lookup is the global currency followed by the quote currency; for
            ' "EURJPY" that is "USDJPY", whose live last price is used directly.
            sLookupSym = sGlobalCurrency & sCommodity.Substring(3, 3)

            If goWorld.FindSymbolEx(sLookupSym, sBogus, sName, sCountry, sExchange, sGroup, nSymbolType) Then
                ' The live-data reference is released right after the read, so no data
                ' subscription is kept by this object.
                oRTData = goDataServer.GetReferenceVT(sLookupSym, String.Empty, sName, sCountry, sExchange, sGroup, nSymbolType, False, False, Nothing)
                mdCurrencyRate = Math.Round(oRTData.GetRTFieldDouble(enuField.enuFieldLast), 6)
                goDataServer.FreeReference(oRTData, Nothing)
            End If

            If mdCurrencyRate = 0 Then
                ' The second cross lookup is the base currency followed by the global currency,
                ' for example "EURUSD". Its price is inverted, so 1.25 becomes 0.8.
                sLookupSym = sCommodity.Substring(0, 3) & sGlobalCurrency
                If goWorld.FindSymbolEx(sLookupSym, sBogus, sName, sCountry, sExchange, sGroup, nSymbolType) Then
                    oRTData = goDataServer.GetReferenceVT(sLookupSym, String.Empty, sName, sCountry, sExchange, sGroup, nSymbolType, False, False, Nothing)
                    mdCurrencyRate = Math.Round(oRTData.GetRTFieldDouble(enuField.enuFieldLast), 6)
                    goDataServer.FreeReference(oRTData, Nothing)
                    If mdCurrencyRate <> 0 Then mdCurrencyRate = Math.Round(1 / mdCurrencyRate, 6)

                End If
            End If

            If mdCurrencyRate = 0 Then
                ' With no live cross rate, the stored close and typical prices are tried through
                ' SetExchangeRate.
                SetExchangeRate(goGlobals.gdbSymbols, msCommodity, sGlobalCurrency)
            End If
        End If

        ' A zero rate at this point is only logged; the message states that no signals will be
        ' generated for the symbol.
        If mdCurrencyRate = 0 Then
            Log(msSymbol & ": Crossrate vs USD not found. No signals will be generated.")
        End If
    End Sub

    ''' <summary>
    ''' Fallback rate search over stored prices, in this order: Futures close of global+quote,
    ''' Futures close of quote+global inverted, Commodities typical of global+quote, then
    ''' Commodities typical of quote+global inverted. The first non-zero value wins.
    ''' </summary>
    Private Sub SetExchangeRate(ByVal dbSymbols As DAO.Database, ByVal sCommodity As String, ByVal sGlobalCurrency As String)
        If Len(sCommodity) < 6 Then
            Exit Sub
        End If

        Dim rs As DAO.Recordset
        Dim sLookupSym As String = sGlobalCurrency & sCommodity.Substring(3, 3)

        ' For "EURJPY" with "USD" the first lookup is "USDJPY".
        rs = OpenCommodityRecordset(dbSymbols, "SELECT [Close] FROM [Futures] WHERE [Commodity]=pCommodity", sLookupSym, DAO.RecordsetTypeEnum.dbOpenForwardOnly, DAO.RecordsetOptionEnum.dbReadOnly)
        If Not rs.EOF Then
            mdCurrencyRate = Math.Round(CSng(ScreenForNull(rs.Fields("Close").Value, 0)), 6)
        End If

        If mdCurrencyRate = 0 Then
            rs.Close()
            ' The second lookup reverses the order to quote+global, "JPYUSD" in the example, and
            ' inverts a non-zero close.
            sLookupSym = sCommodity.Substring(3, 3) & sGlobalCurrency
            rs = OpenCommodityRecordset(dbSymbols, "SELECT [Close] FROM [Futures] WHERE [Commodity]=pCommodity", sLookupSym, DAO.RecordsetTypeEnum.dbOpenForwardOnly, DAO.RecordsetOptionEnum.dbReadOnly)
            If Not rs.EOF Then
                mdCurrencyRate = Math.Round(CSng(ScreenForNull(rs.Fields("Close").Value, 0)), 6)
                If mdCurrencyRate <> 0 Then
                    ' Inverting keeps 6 decimals, so for example a close of 0.0091 gives
                    ' 109.89011.
                    mdCurrencyRate = Math.Round(1 / mdCurrencyRate, 6)
                End If
            Else
                mdCurrencyRate = 0
            End If
        End If
        rs.Close()

        If mdCurrencyRate = 0 Then
            ' The typical-price lookups run only when neither Futures close gave a rate, and they
            ' use the same two orders.
            sLookupSym = sGlobalCurrency & sCommodity.Substring(3, 3)
            rs = OpenCommodityRecordset(dbSymbols, "SELECT [Typical] FROM [Commodities] WHERE [Commodity]=pCommodity", sLookupSym, DAO.RecordsetTypeEnum.dbOpenForwardOnly, DAO.RecordsetOptionEnum.dbReadOnly)
            If Not rs.EOF Then
                mdCurrencyRate = Math.Round(CSng(ScreenForNull(rs.Fields("Typical").Value, 0)), 6)
            End If

            If mdCurrencyRate = 0 Then
                rs.Close()
                sLookupSym = sCommodity.Substring(3, 3) & sGlobalCurrency
                rs = OpenCommodityRecordset(dbSymbols, "SELECT [Typical] FROM [Commodities] WHERE [Commodity]=pCommodity", sLookupSym, DAO.RecordsetTypeEnum.dbOpenForwardOnly, DAO.RecordsetOptionEnum.dbReadOnly)
                If Not rs.EOF Then
                    mdCurrencyRate = Math.Round(CSng(ScreenForNull(rs.Fields("Typical").Value, 0)), 6)
                    If mdCurrencyRate <> 0 Then
                        mdCurrencyRate = Math.Round(1 / mdCurrencyRate, 6)
                    End If
                End If
            End If
            rs.Close()
        End If
    End Sub

    ' Opens a recordset on a query whose commodity value is passed as a parameter.
    Private Shared Function OpenCommodityRecordset(ByVal dbSymbols As DAO.Database, ByVal sSql As String, ByVal sCommodity As String, ByVal nType As DAO.RecordsetTypeEnum, ByVal vOptions As Object) As DAO.Recordset
        ' A temporary unnamed QueryDef is used, so nothing is saved in the database.
        Dim qdf As DAO.QueryDef

        ' The PARAMETERS clause declares pCommodity as text, so the commodity value is bound as
        ' data instead of being joined into the SQL string.
        qdf = dbSymbols.CreateQueryDef("", "PARAMETERS pCommodity Text ( 255 ); " & sSql)
        qdf.Parameters("pCommodity").Value = sCommodity
        OpenCommodityRecordset = qdf.OpenRecordset(nType, vOptions)
    End Function

#End Region ' Public Methods

#Region " Public Functions "

    ''' <summary>
    ''' Maps a symbol type to its table. Futures and forex share "Futures", and both spread types
    ''' share "AllSpreads", which is why SetSymbolInternal checks the stored SymbolType of spreads.
    ''' </summary>
    Public Shared Function GetSymTable(ByVal sSymbol As String, ByVal nSymType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' IMPORTANT NOTE: If you change this, change gnNumSymbolTypes in modMain and the names of
            '                 the tables in manSymbolTypes() and masTables in GlobalDecs.Bas.

            Select Case nSymType
                Case enuSymbolType.enuSymbolTypeStock
                    GetSymTable = "Stocks"
                Case enuSymbolType.enuSymbolTypeGroup
                    GetSymTable = "Industries"
                Case enuSymbolType.enuSymbolTypeComposite
                    GetSymTable = "CustomGroups"
                Case enuSymbolType.enuSymbolTypeIndex
                    GetSymTable = "Indexes"
                Case enuSymbolType.enuSymbolTypeStockSpread
                    GetSymTable = "AllSpreads"
                Case enuSymbolType.enuSymbolTypeCommodity
                    GetSymTable = "Commodities"
                Case enuSymbolType.enuSymbolTypeFuture
                    GetSymTable = "Futures"
                Case enuSymbolType.enuSymbolTypeForex
                    GetSymTable = "Futures"
                Case enuSymbolType.enuSymbolTypeFutureSpread
                    GetSymTable = "AllSpreads"
                ' Funds are split by first letter: "A" to "L", and an empty symbol, go to
                ' Funds_AL, while other letters, digits and symbols go to Funds_MZ, since digits
                ' sort before "A".
                Case enuSymbolType.enuSymbolTypeFund
                    ' This needs to change to something other than the first letter.... rethink
                    If sSymbol.Length = 0 OrElse (Char.ToUpper(sSymbol(0)) >= "A"c AndAlso Char.ToUpper(sSymbol(0)) <= "L"c) Then
                        GetSymTable = "Funds_AL"
                    Else
                        GetSymTable = "Funds_MZ"
                    End If
                Case enuSymbolType.enuSymbolTypeOption
                    GetSymTable = "Options"
                Case Else
                    ' Unknown types raise vbObjectError; the table name is "" if control ever gets
                    ' past the raise.
                    Err.Raise(vbObjectError, "GetSymTable", "Invalid symbol type.")
                    GetSymTable = ""
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Gives a label for each known type by passing a fixed key through TL, and "Unknown (n)" with
    ''' the numeric value for anything else.
    ''' </summary>
    Public Shared Function ConvertSymbolTypeToString(ByVal nSymbolType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeCommodity
                    ConvertSymbolTypeToString = TL("Commodity")
                Case enuSymbolType.enuSymbolTypeFund
                    ConvertSymbolTypeToString = TL("Fund")
                Case enuSymbolType.enuSymbolTypeFuture
                    ConvertSymbolTypeToString = TL("Future")
                Case enuSymbolType.enuSymbolTypeFutureSpread
                    ConvertSymbolTypeToString = TL("FutureSpread")
                Case enuSymbolType.enuSymbolTypeGroup
                    ConvertSymbolTypeToString = TL("Group")
                Case enuSymbolType.enuSymbolTypeIndex
                    ConvertSymbolTypeToString = TL("Index")
                Case enuSymbolType.enuSymbolTypeInvalid
                    ConvertSymbolTypeToString = TL("Invalid Symbol Type")
                Case enuSymbolType.enuSymbolTypeStock
                    ConvertSymbolTypeToString = TL("Stock")
                Case enuSymbolType.enuSymbolTypeStockSpread
                    ConvertSymbolTypeToString = TL("StockSpread")
                Case enuSymbolType.enuSymbolTypeOption
                    ConvertSymbolTypeToString = TL("Option")
                Case enuSymbolType.enuSymbolTypeComposite
                    ConvertSymbolTypeToString = TL("Composite")
                Case Else
                    ConvertSymbolTypeToString = "Unknown (" & nSymbolType & ")"
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the DAO type of a column matched by name without regard to case. ConvertNull relies
    ''' on it to find the real column type.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function DataType(ByVal rs As DAO.Recordset, ByVal sField As String) As DAO.DataTypeEnum
        Dim sNativeInfo As String = String.Empty

        Try
            Dim rsTemp As DAO.Field

            For Each rsTemp In rs.Fields
                If StrComp(rsTemp.Name, sField, CompareMethod.Text) = 0 Then
                    DataType = rsTemp.Type
                    Exit Function
                End If
            Next rsTemp

            ' A name that matches no column throws instead of returning a default type.
            Throw New Exception("DataType:Field " & sField & " Not found in collection")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region ' Public Functions

#Region " INSSymbol Methods "

    ''' <summary>
    ''' Sets the identity from the arguments and looks for the row in every type table by the full
    ''' key of symbol, country, exchange and type. Composites skip the search. SetCommonFields runs
    ''' afterwards whether or not a row was found.
    ''' </summary>
    Public Sub INSSymbol_Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sClient As String) Implements INSSymbol.Initialize
        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim bInitialized As Boolean

            ' flag for testing that ensures data is good after all!
            bInitialized = False

            ' ----------------------------------------------------------------------
            ' Do database initialization ets, once per user session!

            ' check and throw database not initialized or initialized errors
            If (bInitialized And Not (mrsDatabase Is Nothing)) Then
                Exit Sub
            End If

            ' ----------------------------------------------------------------------
            ' initialize the object
            ' - clear the global / local variables
            ' - verify that checks sum is ok
            ' - open recordset for symbol
            ' - assign symbol variables
            ' ending with a call to the reset routine

            ' Save the incoming symbol information.
            msSymbol = sSymbol
            ' The country and exchange are stored exactly as given, so the Country and Exchange
            ' properties fall back to defaults only when these are blank.
            msCountry = sCountry
            msExchange = sExchange
            mnSymbolType = nSymbolType

            mbInDatabase = False

            ' Opening the database symbol recordset.

            ' Check for invalid symbol type.
            If nSymbolType <> enuSymbolType.enuSymbolTypeComposite Then


                ' Open the recordset for the specified symbol.
                For i = 0 To mnNumSymbolTypes - 1

                    ' Each pass opens one type table, and the recordset stays open only when that
                    ' table holds the symbol.
                    mrsDatabase = goGlobals.gdbSymbols.OpenRecordset(masTables(i), DAO.RecordsetTypeEnum.dbOpenTable)

                    mrsDatabase.Index = "PrimaryKey"
                    ' The seek uses all four key parts, so the row must match symbol, country,
                    ' exchange and type exactly.
                    mrsDatabase.Seek("=", sSymbol, sCountry, sExchange, nSymbolType)

                    If Not mrsDatabase.NoMatch Then
                        mbInDatabase = True
                        msDatabaseFields = goSymbolMgr.RecordsetFields(mrsDatabase, nSymbolType)
                        Exit For
                    End If
                    ' Non-matching tables are closed at once. When no table matches, mrsDatabase
                    ' ends as Nothing and mbInDatabase stays False.
                    mrsDatabase.Close()
                    mrsDatabase = Nothing
                Next i
            End If
            ' - clear the global / local variable
            ' - assign symbol variables
            ' - set checksum flag
            ' - close recordset for symbol
            ' - set the initialize flag flag
            ' - return members to life!
            SetCommonFields()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the request to QuerySymbol and returns its result, Nothing included.
    ''' </summary>
    Private Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sClient As String) As INSSymbol Implements INSSymbol.GetSymbol
        Dim Obj As INSSymbol

        Obj = QuerySymbol(sSymbol, sCountry, sExchange, nSymbolType, sClient)

        If Obj Is Nothing Then
            Return Nothing
        Else
            Return Obj
        End If
    End Function

    ''' <summary>
    ''' Resolves the identity and builds a new CSymbol for it. The object is returned when it sits
    ''' in the confirm list or the focus list, or when bAdd asks for it anyway.
    ''' </summary>
    Private Function GetConfirmSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tDPSymbol As tSymbol, ByVal bAdd As Boolean, ByVal sClient As String) As INSSymbol Implements INSSymbol.GetConfirmSymbol
        Dim oSymbol As INSSymbol
        Dim oNewSymbol As CSymbol
        Dim tResolved As tSymbol

        ' A failed resolve is fatal only when it yields the Invalid type; otherwise the partly
        ' resolved identity is still used.
        If Not (goOTProcessCallback.ResolveSymbolEx(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, tResolved)) Then
            If tResolved.nSymbolType = enuSymbolType.enuSymbolTypeInvalid Then
                Return Nothing
            End If
        End If

        ' A blank resolved symbol can never be found, so Nothing is returned before any recordset
        ' is opened.
        If Trim(tResolved.sSymbol) = "" Then
            Return Nothing
        End If

        oNewSymbol = New CSymbol
        oSymbol = oNewSymbol
        oSymbol.Initialize(tResolved.sSymbol, tResolved.sCountry, tResolved.sExchange, tResolved.nSymbolType, sClient)

        ' This check reads the list flags of the new object after its Initialize.
        If oNewSymbol.InConfirmList Or oNewSymbol.InFocusList Then
            Return oSymbol
        ElseIf Not bAdd Then
            Return Nothing
        End If

        oSymbol.Initialize(tResolved.sSymbol, tResolved.sCountry, tResolved.sExchange, tResolved.nSymbolType, sClient)
        Return oSymbol
    End Function

    ''' <summary>
    ''' Interface disposal closes the recordsets and ends any open batch without committing it;
    ''' pending edits are not written by EndUpdate.
    ''' </summary>
    Private Sub INSSymbol_Dispose() Implements INSSymbol.Dispose
        CloseRecordsets()

        mbEditing = False
    End Sub

    Private Sub INSSymbol_BeginUpdate() Implements INSSymbol.BeginUpdate
        BeginUpdate()
    End Sub

    Private Sub INSSymbol_EndUpdate() Implements INSSymbol.EndUpdate
        EndUpdate()
    End Sub

    ''' <summary>
    ''' The INSSymbol getters from here on return the cached fields directly, so they reflect the
    ''' last SetCommonFields call or an in-memory override.
    ''' </summary>
    Private ReadOnly Property INSSymbol_Symbol() As String Implements INSSymbol.Symbol
        Get
            INSSymbol_Symbol = msSymbol
        End Get
    End Property

    ''' <summary>
    ''' Filled from the "DisplaySymbol" column by SetCommonFields, and cleared by Reset and
    ''' SetSymbolInternal.
    ''' </summary>
    Public ReadOnly Property DisplaySymbol() As String Implements INSSymbol.DisplaySymbol
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                DisplaySymbol = msDisplaySymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Name() As String Implements INSSymbol.Name
        Get
            INSSymbol_Name = msName
        End Get
    End Property

    ''' <summary>
    ''' The interface country and exchange return the raw stored values, unlike the public Country
    ''' and Exchange properties, which substitute defaults.
    ''' </summary>
    Private ReadOnly Property INSSymbol_Country() As String Implements INSSymbol.Country
        Get
            INSSymbol_Country = msCountry
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Exchange() As String Implements INSSymbol.Exchange
        Get
            INSSymbol_Exchange = msExchange
        End Get
    End Property

    Private ReadOnly Property INSSymbol_MainExchange() As String Implements INSSymbol.MainExchange
        Get
            INSSymbol_MainExchange = msMainExchange
        End Get
    End Property

    Private ReadOnly Property INSSymbol_ExchangeAll() As String Implements INSSymbol.ExchangeAll
        Get
            INSSymbol_ExchangeAll = msExchangeAll
        End Get
    End Property

    Private ReadOnly Property INSSymbol_BrokerRoute() As String Implements INSSymbol.BrokerRoute
        Get
            INSSymbol_BrokerRoute = msBrokerRoute
        End Get
    End Property

    ''' <summary>
    ''' Delegates focus-list membership to the callback, passing an empty string as its third
    ''' argument.
    ''' </summary>
    Private Function INSSymbol_SymbolExistsInFL(ByVal sSymbol As String, ByVal bAdd As Boolean) As Boolean Implements INSSymbol.SymbolExistsInFL
        INSSymbol_SymbolExistsInFL = goOTProcessCallback.frmFocusListSymbolExists(sSymbol, bAdd, "")
    End Function

    Private ReadOnly Property INSSymbol_SymbolType() As enuSymbolType Implements INSSymbol.SymbolType
        Get
            INSSymbol_SymbolType = mnSymbolType
        End Get
    End Property

    Private ReadOnly Property INSSymbol_TickSize() As Double Implements INSSymbol.TickSize
        Get
            INSSymbol_TickSize = mdTickSize
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Commodity() As String Implements INSSymbol.Commodity
        Get
            INSSymbol_Commodity = msCommodity
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Margin() As Double Implements INSSymbol.Margin
        Get
            INSSymbol_Margin = mdMargin
        End Get
    End Property

    Private ReadOnly Property INSSymbol_PriceFactor() As Double Implements INSSymbol.PriceFactor
        Get
            INSSymbol_PriceFactor = mdPriceFactor
        End Get
    End Property

    Private ReadOnly Property INSSymbol_LotSize() As Double Implements INSSymbol.LotSize
        Get
            INSSymbol_LotSize = mdLotSize
        End Get
    End Property

    Private ReadOnly Property INSSymbol_TypicalPrice() As Single Implements INSSymbol.TypicalPrice
        Get
            INSSymbol_TypicalPrice = mfTypicalPrice
        End Get
    End Property

    Private ReadOnly Property INSSymbol_FirstNoticeDate() As Date Implements INSSymbol.FirstNoticeDate
        Get
            INSSymbol_FirstNoticeDate = mdFirstNoticeDate
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Pip() As Double Implements INSSymbol.Pip
        Get
            INSSymbol_Pip = mdPip
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Spread() As Double Implements INSSymbol.Spread
        Get
            INSSymbol_Spread = mdSpread
        End Get
    End Property

    Private ReadOnly Property INSSymbol_CurrencyRate() As Double Implements INSSymbol.CurrencyRate
        Get
            INSSymbol_CurrencyRate = mdCurrencyRate
        End Get
    End Property

    Private ReadOnly Property INSSymbol_Leverage() As Double Implements INSSymbol.Leverage
        Get
            INSSymbol_Leverage = mdLeverage
        End Get
    End Property

    Private ReadOnly Property INSSymbol_GlobalCurrencyIndicator() As enuGlobalCurrencyIndicator Implements INSSymbol.GlobalCurrencyIndicator
        Get
            INSSymbol_GlobalCurrencyIndicator = mnCurrencyIndicator
        End Get
    End Property

    ''' <summary>
    ''' Interface existence checks never consult the confirm list.
    ''' </summary>
    Private Function INSSymbol_FieldExists(ByVal sField As String, ByVal nType As enuFieldType) As Boolean Implements INSSymbol.FieldExists
        INSSymbol_FieldExists = FieldExists(sField, nType, False)
    End Function

    ''' <summary>
    ''' Reads a text or memo column; a missing field, or one of the wrong type, is logged and raised
    ''' as vbObjectError + 2000.
    ''' </summary>
    Private Function INSSymbol_GetString(ByVal sField As String) As String Implements INSSymbol.GetString
        If (Not (FieldExists(sField, enuFieldType.enuFieldTypeString, False))) Then
            Log("INSSymbol_GetString: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")
            Err.Raise(vbObjectError + 2000, "GetFieldString", _
                      "Field " & sField & " not found in the database.")
        End If

        INSSymbol_GetString = GetFieldString(sField)
    End Function

    ''' <summary>
    ''' Only "COMMODITY" is handled, in any case, and only the cached value changes; nothing is
    ''' written to the database and other names are ignored.
    ''' </summary>
    Private Sub INSSymbol_SetString(ByVal sField As String, ByVal sValue As String) Implements INSSymbol.SetString
        Select Case sField.ToUpper
            Case "COMMODITY" : msCommodity = sValue
        End Select
    End Sub

    ''' <summary>
    ''' Unlike the other getters, a missing integer field is only logged, and the read then returns
    ''' the default 0.
    ''' </summary>
    Private Function INSSymbol_GetLong(ByVal sField As String) As Integer Implements INSSymbol.GetLong
        If (Not (FieldExists(sField, enuFieldType.enuFieldTypeLong, False))) Then
            Log("INSSymbol_GetInteger: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")
        End If

        INSSymbol_GetLong = GetFieldInteger(sField)
    End Function

    ''' <summary>
    ''' When the field is missing the write goes ahead only if the symbol is in both the main table
    ''' and the focus list; otherwise it returns without writing.
    ''' </summary>
    Private Sub INSSymbol_SetLong(ByVal sField As String, ByVal lValue As Integer) Implements INSSymbol.SetLong
        If (Not (FieldExists(sField, enuFieldType.enuFieldTypeLong, False))) Then
            Log("INSSymbol_SetInteger: Field=" & sField & ", " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")

            If (mbInDatabase And mbInFocusList) Then
                Log(msSymbol & " - SetFieldInteger: Field " & sField & " not found in the database/focus list.")
            Else
                Exit Sub
            End If
        End If

        SetField(sField, lValue)
    End Sub

    Private Function INSSymbol_GetDouble(ByVal sField As String) As Double Implements INSSymbol.GetDouble
        If ( _
            Not (FieldExists(sField, enuFieldType.enuFieldTypeDouble, False))) Then
            Log("INSSymbol_GetDouble: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")
            Err.Raise(vbObjectError + 2000, "GetFieldDouble", _
                      "Field " & sField & " not found in the database.")
        End If

        INSSymbol_GetDouble = GetFieldDouble(sField)
    End Function

    ''' <summary>
    ''' Overrides cached values in memory only; none of these reach the database, and names not
    ''' listed are ignored.
    ''' </summary>
    Private Sub INSSymbol_SetDouble(ByVal sField As String, ByVal dValue As Double) Implements INSSymbol.SetDouble
        Select Case sField.ToUpper
            Case "MARGIN" : mdMargin = dValue
            Case "PRICEFACTOR" : mdPriceFactor = dValue
            Case "LOTSIZE" : mdLotSize = dValue
            Case "TYPICALPRICE", "TYPICAL" : mfTypicalPrice = CSng(dValue)
        End Select
    End Sub

    ''' <summary>
    ''' Reads a date column, raising vbObjectError + 2000 when it is missing. Confirm-mode reads for
    ''' symbols outside the focus list come from the confirm list.
    ''' </summary>
    Private Function INSSymbol_GetDate(ByVal sField As String, ByVal bConfirm As Boolean) As Date Implements INSSymbol.GetDate
        If ( _
            Not (FieldExists(sField, enuFieldType.enuFieldTypeDate, bConfirm))) Then
            Log("INSSymbol_GetDate: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")
            Err.Raise(vbObjectError + 2000, "GetFieldDate", _
                      "Field " & sField & " not found in the database.")
        End If

        'added to fix bug in frmconfirm
        If mbInFocusList Or Not bConfirm Then
            INSSymbol_GetDate = GetFieldDate(sField)
        Else
            INSSymbol_GetDate = GetConfirmFieldDate(sField)
        End If
    End Function

    ''' <summary>
    ''' Writes a date column, subject to the same missing-field rule as SetLong.
    ''' </summary>
    Private Sub INSSymbol_SetDate(ByVal sField As String, ByVal bConfirm As Boolean, ByVal dValue As Date) Implements INSSymbol.SetDate
        If ( _
            Not (FieldExists(sField, enuFieldType.enuFieldTypeDate, bConfirm))) Then
            Log("INSSymbol_SetDate: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")

            If (mbInDatabase And mbInFocusList) Then
                Log(msSymbol & " - SetFieldDate: Field " & sField & " not found in the database/focus list.")
            Else
                Exit Sub
            End If
        End If

        ' Focus-list symbols are written through SetField; otherwise the confirm list is written
        ' only in confirm mode. In any other case nothing is written.
        If mbInFocusList Then
            SetField(sField, dValue)
        ElseIf (bConfirm And mbInConfirmList) Then
            SetConfirmField(sField, dValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads a boolean column, raising vbObjectError + 2000 when it is missing or of another type.
    ''' </summary>
    Private Function INSSymbol_GetBoolean(ByVal sField As String) As Boolean Implements INSSymbol.GetBoolean
        If (Not (FieldExists(sField, enuFieldType.enuFieldTypeBoolean, False))) Then
            Log("INSSymbol_GetBoolean: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")
            Err.Raise(vbObjectError + 2000, "GetFieldBoolean", _
                      "Field " & sField & " not found in the database.")
        End If

        INSSymbol_GetBoolean = GetFieldBoolean(sField)
    End Function

    ''' <summary>
    ''' Writes a boolean column, with the same missing-field rule as SetLong.
    ''' </summary>
    Private Sub INSSymbol_SetBoolean(ByVal sField As String, ByVal bValue As Boolean) Implements INSSymbol.SetBoolean
        If ( _
            Not (FieldExists(sField, enuFieldType.enuFieldTypeBoolean, False))) Then
            Log("INSSymbol_SetBoolean: " & msSymbol & ", " & msCountry & ", " & msExchange & ", " & mnSymbolType & _
                            ", " & mbInFocusList & ", " & mbInDatabase & _
                            ", " & mbInJoined & ", " & mbInPaths & ").")

            If (mbInDatabase And mbInFocusList) Then
                Log(msSymbol & " - SetFieldBoolean: Field " & sField & " not found in the database/focus list.")
            Else
                Exit Sub
            End If
        End If

        SetField(sField, bValue)
    End Sub

#End Region ' INSSymbol Methods

#Region " INSSymbol Property Procedures "

    ' CSymbol manages its own references now. 
    Public ReadOnly Property Symbol() As String
        Get
            ' Returns the resolved symbol, which is empty after Reset or a failed search.
            Dim sNativeInfo As String = String.Empty

            Try
                Symbol = msSymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Readonly from outside the object.....
    Friend ReadOnly Property Client() As String
        Get
            ' Readable only inside the assembly; msClient is set only by SetSymbolInternal.
            Client = msClient
        End Get
    End Property

    ''' <summary>
    ''' Resolves a new symbol only when it differs from the current one, ignoring case. The same
    ''' symbol with a new client is a no-op, and msClient keeps its old value.
    ''' </summary>
    Public Sub SetSymbol(ByVal sSymbol As String, ByVal sClient As String)
        Dim sNativeInfo As String = String.Empty

        Try
            If StrComp(sSymbol, msSymbol, CompareMethod.Text) <> 0 Then
                SetSymbolInternal(sSymbol, sClient)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Blank countries and exchanges fall back to the goTradePeriodMgr defaults, which is what
    ''' TPObject passes on.
    ''' </summary>
    Public ReadOnly Property Country() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                If msCountry = "" Then
                    Country = goTradePeriodMgr.DefaultCountry
                Else
                    Country = msCountry
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                If msExchange = "" Then
                    Exchange = goTradePeriodMgr.DefaultExchange
                Else
                    Exchange = msExchange
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Setting the type also raises mbTypeSet, which makes the next SetSymbolInternal call keep
    ''' this type instead of searching all tables.
    ''' </summary>
    Public Property SymType() As enuSymbolType
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                SymType = mnSymbolType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nType As enuSymbolType)
            mnSymbolType = nType
            mbTypeSet = True
        End Set
    End Property

    ''' <summary>
    ''' Earnings date and consensus estimate are loaded only for US stocks in SetCommonFields;
    ''' otherwise they keep earlier values.
    ''' </summary>
    Public ReadOnly Property EarningsDate() As Date Implements INSSymbol.EarningsDate
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                EarningsDate = mdEarningsDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ConsensusEstimate() As Single Implements INSSymbol.ConsensusEstimate
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ConsensusEstimate = mfConsensusEstimate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The In* properties mirror the membership flags, so all read False after CloseRecordsets
    ''' until the symbol is resolved again.
    ''' </summary>
    Public ReadOnly Property InFocusList() As Boolean Implements INSSymbol.InFocusList
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                InFocusList = mbInFocusList
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property InConfirmList() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                InConfirmList = mbInConfirmList
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property InDatabase() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                InDatabase = mbInDatabase
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property InJoined() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                InJoined = mbInJoined
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property InPaths() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                InPaths = mbInPaths
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the table chosen during resolution, which is empty when no table was chosen.
    ''' </summary>
    Public ReadOnly Property SymTable() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                SymTable = msTable
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    'HACK: only cSymbol currently supports internal access to recordset - used in target form
    Public ReadOnly Property rsDatabase() As DAO.Recordset
        Get
            ' Hands out the live main-table recordset, still positioned on the symbol's row.
            ' Moving it changes what the getters and setters of this object read and write.
            Dim sNativeInfo As String = String.Empty

            Try
                rsDatabase = mrsDatabase
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region ' INSSymbol Property Procedures

#Region " Private Methods "

    ''' <summary>
    ''' Reads a column from the focus list when the list has it; otherwise, or after a
    ''' record-deleted error there, it falls through to the database chain in GetDBField.
    ''' </summary>
    Public Function GetField(ByVal sField As String, ByVal nFieldType As DAO.DataTypeEnum) As Object
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sFields As String

            ' Try the focus list.
            sFields = "|" & UCase(sField) & "|"
            If mbInFocusList Then
                If InStr(msFocusListFields, sFields) <> 0 Then
                    Try
                        GetField = ConvertNull(mrsFocusList, sField, nFieldType)
                        Exit Function
                    Catch comException As COMException
                        Select Case comException.ErrorCode
                            ' A focus-list row deleted underneath this object is logged, and the
                            ' read continues in the database instead of failing.
                            Case -2146825121 ' -2146825121 - 	The record has been deleted   (http://support.microsoft.com/kb/176025)
                                Log("{0} - CSymbol.GetField({1}) (Focus List): Record deleted error - {2} (handled).", msSymbol, sField, comException.ErrorCode)
                            Case Else
                                Throw
                        End Select
                    End Try
                End If
            End If

            ' Also reached when the symbol is not in the focus list, so focus-list values take
            ' priority over the database values.
            GetField = GetDBField(sField, nFieldType)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Starts from the type default and then tries, in order, the main table, the joined row and
    ''' the paths row. "Path" goes straight to paths, and the first recordset with the column
    ''' supplies the value.
    ''' </summary>
    Public Function GetDBField(ByVal sField As String, ByVal nFieldType As DAO.DataTypeEnum) As Object
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sFields As String

            ' Preloading the default means that a missing field, or a record-deleted error in
            ' every source, returns the type's default instead of Nothing.
            GetDBField = GetDefaultFieldValue(nFieldType)

            ' Trap reads to path and return path field for Paths32.dll records.
            sFields = "|" & UCase(sField) & "|"
            ' The comparison is against the wrapped upper-case name, so "path" in any case takes
            ' the paths-only branch.
            If sFields <> "|PATH|" Then
                ' Try the database.
                If InDatabase Then
                    If InStr(msDatabaseFields, sFields) <> 0 Then
                        Try
                            GetDBField = ConvertNull(mrsDatabase, sField, nFieldType)
                            ' Commodity values are trimmed, so padded stored codes match in later
                            ' lookups.
                            If StrComp(sField, "Commodity", CompareMethod.Text) = 0 Then
                                GetDBField = Trim(GetDBField)
                            End If
                            Exit Function
                        Catch comException As COMException
                            Select Case comException.ErrorCode
                                Case -2146825121 ' -2146825121 - 	The record has been deleted   (http://support.microsoft.com/kb/176025)
                                    Log("{0} - CSymbol.GetDBField({1}) (Symbols32): Record deleted error - {2} (handled).", msSymbol, sField, comException.ErrorCode)
                                Case Else
                                    Throw
                            End Select
                        End Try
                    End If
                End If

                ' Try a joined table.
                If InJoined Then
                    If InStr(msJoinedFields, sFields) <> 0 Then
                        Try
                            GetDBField = ConvertNull(mrsJoined, sField, nFieldType)
                            Exit Function
                        Catch comException As COMException
                            Select Case comException.ErrorCode
                                Case -2146825121 ' -2146825121 - 	The record has been deleted   (http://support.microsoft.com/kb/176025)
                                    Log("{0} - CSymbol.GetDBField({1}) (Joined): Record deleted error - {2} (handled).", msSymbol, sField, comException.ErrorCode)
                                Case Else
                                    Throw
                            End Select
                        End Try
                    End If
                End If
            End If

            ' Try the paths.
            If InPaths Then
                If InStr(msPathsFields, sFields) <> 0 Then
                    Try
                        GetDBField = ConvertNull(mrsPaths, sField, nFieldType)
                        If UCase(sField) = "PATH" Then
                            ' A non-empty path on a row with a negative index is treated as
                            ' relative and gets goGlobals.SymbolDir prefixed.
                            If CStr(GetDBField) <> "" And CInt(ConvertNull(mrsPaths, "index", nFieldType)) < 0 Then
                                GetDBField = goGlobals.SymbolDir & CStr(GetDBField)
                            End If
                        End If
                        Exit Function
                    Catch comException As COMException
                        Select Case comException.ErrorCode
                            Case -2146825121 ' -2146825121 - 	The record has been deleted   (http://support.microsoft.com/kb/176025)
                                Log("{0} - CSymbol.GetDBField({1}) (Paths): Record deleted error - {2} (handled).", msSymbol, sField, comException.ErrorCode)
                            Case Else
                                Throw
                        End Select
                    End Try
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' Return default field values.
    Private Function GetDefaultFieldValue(ByVal nFieldType As DAO.DataTypeEnum) As Object
        ' Defaults used for missing rows, nulls and absent columns: "" for text, 12/31/1899 for
        ' dates, zero for numbers, False for booleans and Nothing for long binary.
        Select Case nFieldType
            Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbMemo, DAO.DataTypeEnum.dbChar
                Return ""
            Case DAO.DataTypeEnum.dbDate
                Return #12/31/1899#
            Case DAO.DataTypeEnum.dbSingle
                Return CSng(0)
            Case DAO.DataTypeEnum.dbCurrency, DAO.DataTypeEnum.dbDouble
                Return CDbl(0)
            Case DAO.DataTypeEnum.dbLongBinary
                Return Nothing
            Case DAO.DataTypeEnum.dbBoolean
                Return False
            Case DAO.DataTypeEnum.dbByte, DAO.DataTypeEnum.dbInteger, DAO.DataTypeEnum.dbLong
                Return 0
        End Select

        ' Column types not listed also default to 0.
        Return 0
    End Function

#End Region ' Private Methods

End Class
