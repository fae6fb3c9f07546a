' Opens one local symbols database lazily through DAO, plus a second OLE DB connection to the same
' file, and reads and writes its tables by building SQL text. Reads turn snapshot recordsets into
' arrays, mostly through ReadAll. Writes go through Execute, whose affected-row count lets
' ApplyDataFile choose between an update and an insert. Dates, versions and flags live in the Ini
' table reached through Settings, where 1/1/1900 stands for a value never saved. Server update
' files are parsed by CDataFile and merged by ApplyDataFile, which adds any missing table or
' column first, and BeginThreadUpdate and EndThreadUpdate must be paired on one thread around an
' update.
Option Strict Off
Option Explicit On

Imports System.Collections.Specialized
Imports System.IO
Imports VelnoMex.modDBUtils

''' <summary>
''' One symbols database of the local OmniData store (a Jet file per country and symbol type,
''' e.g. US\Stocks.OTD): the Symbols table with each symbol's identity, history span, last bar and
''' fundamental fields, the system lists and folders, the file requests and corrupted-cache records
''' the download sends back to the server, and the DBInfo settings (dates, versions, entitlements)
''' in its Ini table. CFileDatabase holds one a symbol type.
''' </summary>
Public Class CClientDatabase
    Implements IDisposable

    ''' <summary>
    ''' Ini section for the database-wide dates, versions and flags; a subscription's own dates use
    ''' a section named after that subscription instead.
    ''' </summary>
    Private Const DBINFO As String = "DBInfo"
    ''' <summary>
    ''' Marks a date never saved: LoadDate returns it for a missing item, and LastCompleteDate,
    ''' LastUpdatedDate and SetHistoryInfo compare against it to fall back or to skip a write.
    ''' </summary>
    Private Shared ReadOnly DATE_NONE As New Date(1900, 1, 1)

    Private msCountry As String
    Private mnSymbolType As enuSymbolType
    Private msDBPath As String
    ''' <summary>
    ''' DAO handle, Nothing until Open runs and again after ReleaseObjects; Execute, every recordset
    ''' and Settings use it.
    ''' </summary>
    Private moDB As DAO.Database
    ''' <summary>
    ''' Separate OLE DB connection to the same file, used for scalars, data readers and schema
    ''' checks; ApplyDataFile discards it after changing the schema.
    ''' </summary>
    Private moADO As CADOConnection
    Private moSettings As CIni
    ''' <summary>
    ''' All adds no letter clause for funds; only GetFilteredSymbolList reads this value.
    ''' </summary>
    Private mnFundsGroups As enuFundsGroups = enuFundsGroups.All
    ''' <summary>
    ''' Private lock object, so only BeginThreadUpdate and EndThreadUpdate can take this lock.
    ''' </summary>
    Private ReadOnly moUpdateLock As New Object

    Private mdelStatus As DelegateStatus
    Private mdelProgress As DelegateProgress
    Private mdelIsCancelled As DelegateIsCancelled

    ''' <summary>Set once the database's objects are open (CFileDatabase waits for it).</summary>
    Friend mbDeferLoadDone As Boolean

#Region " Open and close "
    Public Sub New(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sDBPath As String, ByVal bOpenObjects As Boolean)
        ' Forwards with deferred opening switched off.
        Me.New(sCountry, nSymbolType, sDBPath, bOpenObjects, False)
    End Sub

    ''' <summary>
    ''' bOpenObjects keeps the database open for speed; otherwise it opens at first use. Deferred
    ''' opening is done at once here: the stand-in engine opens a file without delay.
    ''' </summary>
    Public Sub New(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sDBPath As String, ByVal bOpenObjects As Boolean, ByVal bDeferOpenObjects As Boolean)
        msCountry = sCountry
        mnSymbolType = nSymbolType
        msDBPath = sDBPath
        ' Without bOpenObjects the file stays closed until the first member that needs DB, ADO or
        ' Settings opens it.
        If bOpenObjects Then Open()
        mbDeferLoadDone = True
    End Sub

    Public ReadOnly Property DBPath() As String
        Get
            Return msDBPath
        End Get
    End Property

    Public Sub Open()
        ' Opening only when the handle is Nothing makes repeat calls cheap, and after
        ' ReleaseObjects the next call opens the file again.
        If moDB Is Nothing Then moDB = goDBEngine.OpenDatabase(msDBPath)
    End Sub

    Private ReadOnly Property DB() As DAO.Database
        Get
            ' Every DAO access passes through this getter, so no caller has to call Open first.
            Open()
            Return moDB
        End Get
    End Property

    Private ReadOnly Property ADO() As CADOConnection
        Get
            If moADO Is Nothing Then
                ' Connection string of the Jet OLE DB provider on the same path the DAO handle
                ' uses.
                moADO = New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & msDBPath)
                moADO.Open()
            End If
            Return moADO
        End Get
    End Property

    ''' <summary>The database's Ini table: its DBInfo dates and the subscriptions.</summary>
    Public ReadOnly Property Settings() As CIni
        Get
            ' The CIni is built on the DAO handle, so the first setting read also opens the
            ' database.
            If moSettings Is Nothing Then moSettings = New CIni(msDBPath, "Ini", "", DB)
            Return moSettings
        End Get
    End Property

    Public Sub OpenObjects()
        ' Has exactly the effect of Open.
        Open()
    End Sub

    ''' <summary>Lets go of the file (to compact or replace it); the next use opens it again.</summary>
    Public Sub ReleaseObjects()
        ' Settings are disposed before the DAO handle they were built on is closed, and each field
        ' goes back to Nothing so the lazy getters rebuild it on next use.
        If moSettings IsNot Nothing Then moSettings.Dispose()
        moSettings = Nothing
        If moADO IsNot Nothing Then moADO.Dispose()
        moADO = Nothing
        If moDB IsNot Nothing Then moDB.Close()
        moDB = Nothing
    End Sub

    Public Sub Refresh(ByVal bForce As Boolean)
        ' With bForce False this only makes sure the file is open; with True it closes every
        ' handle and reopens DAO, and the ADO connection and settings follow lazily.
        If bForce Then ReleaseObjects()
        Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseObjects()
    End Sub

    Public Sub InitializeStatus(ByVal delStatus As DelegateStatus, ByVal delProgress As DelegateProgress, ByVal delIsCancelled As DelegateIsCancelled)
        mdelStatus = delStatus
        mdelProgress = delProgress
        mdelIsCancelled = delIsCancelled
    End Sub

    ''' <summary>The history update thread holds the database alone from Begin to End.</summary>
    Public Sub BeginThreadUpdate()
        ' Monitor.Enter blocks while another thread holds the lock and is re-entrant on the same
        ' thread, so each Begin needs a matching End.
        Threading.Monitor.Enter(moUpdateLock)
    End Sub

    Public Sub EndThreadUpdate()
        ' Must run on the thread that called BeginThreadUpdate; Monitor.Exit on any other thread
        ' throws SynchronizationLockException.
        Threading.Monitor.Exit(moUpdateLock)
    End Sub
#End Region

#Region " SQL "
    ''' <summary>Runs an action query; returns the rows it changed.</summary>
    Public Function Execute(ByVal sSQL As String) As Integer
        DB.Execute(sSQL)
        ' RecordsAffected is read right after Execute on the same DAO handle, so it counts this
        ' statement's rows; ApplyDataFile inserts when it reads 0.
        Return DB.RecordsAffected
    End Function

    Public Function ExecuteNonQuery(ByVal sSQL As String) As Integer
        Return ADO.ExecuteNonQuery(sSQL)
    End Function

    Public Function ExecuteScalar(ByVal sSQL As String) As Object
        Return ADO.ExecuteScalar(sSQL)
    End Function

    Public Function GetDataReaderEx(ByVal sSQL As String) As OleDb.OleDbDataReader
        Return ADO.GetDataReaderEx(sSQL)
    End Function

    Public Function TableExists(ByVal sTable As String) As Boolean
        Return ADO.TableExists(sTable)
    End Function
#End Region

#Region " DBInfo "
    Private Function LoadDate(ByVal sItem As String) As Date
        ' A missing item yields DATE_NONE, which the fallback getters below test for.
        Return Settings.LoadData(DBINFO, sItem, DATE_NONE)
    End Function

    Private Sub SaveDate(ByVal sItem As String, ByVal dValue As Date)
        Settings.SaveData(DBINFO, sItem, dValue)
    End Sub

    ''' <summary>The most recent date of the history the database holds.</summary>
    Public Property LastHistDate() As Date
        Get
            Return LoadDate("LastHistDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastHistDate", Value)
        End Set
    End Property

    ''' <summary>The last date complete data were downloaded for (LastHistDate when never saved).</summary>
    Public Property LastCompleteDate() As Date
        Get
            Dim dDate As Date = LoadDate("LastCompleteDate")
            ' When LastCompleteDate was never saved, the stored LastHistDate is reported instead,
            ' so a new database starts from its history end.
            Return If(dDate = DATE_NONE, LastHistDate, dDate)
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastCompleteDate", Value)
        End Set
    End Property

    Public Property LastUpdatedDate() As Date
        Get
            Dim dDate As Date = LoadDate("LastUpdatedDate")
            ' Same fallback to LastHistDate as LastCompleteDate.
            Return If(dDate = DATE_NONE, LastHistDate, dDate)
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastUpdatedDate", Value)
        End Set
    End Property

    Public Property LastHistUpdateDate() As Date
        Get
            Return LoadDate("LastHistUpdateDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastHistUpdateDate", Value)
        End Set
    End Property

    Public Property FundamentalsDate() As Date
        Get
            ' Stored under the item LastFundamentalCompleteDate, not under the property's name.
            Return LoadDate("LastFundamentalCompleteDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastFundamentalCompleteDate", Value)
        End Set
    End Property

    Public Property FundamentalsLastUpdated() As Date
        Get
            Return LoadDate("FundamentalsLastUpdated")
        End Get
        Set(ByVal Value As Date)
            SaveDate("FundamentalsLastUpdated", Value)
        End Set
    End Property

    Public Property FundamentalsHistoryLastUpdated() As Date
        Get
            Return LoadDate("FundamentalsHistoryLastUpdated")
        End Get
        Set(ByVal Value As Date)
            SaveDate("FundamentalsHistoryLastUpdated", Value)
        End Set
    End Property

    ''' <summary>The market date of the subscriptions (bData: of the data subscriptions).</summary>
    Public Property SubscriptionsDate(ByVal bData As Boolean) As Date
        Get
            ' bData picks between two separate items, so data and plain subscriptions keep
            ' independent dates.
            Return LoadDate(If(bData, "DataSubscriptionsDate", "SubscriptionsDate"))
        End Get
        Set(ByVal Value As Date)
            SaveDate(If(bData, "DataSubscriptionsDate", "SubscriptionsDate"), Value)
        End Set
    End Property

    Default Public Property SubscriptionsLastUpdated(ByVal bData As Boolean) As Date
        Get
            ' As the default property, oDB(True) reads the data subscriptions' last-updated date.
            Return LoadDate(If(bData, "DataSubscriptionsLastUpdated", "SubscriptionsLastUpdated"))
        End Get
        Set(ByVal Value As Date)
            SaveDate(If(bData, "DataSubscriptionsLastUpdated", "SubscriptionsLastUpdated"), Value)
        End Set
    End Property

    Public Property SubscriptionsLastUpdatedLocalTime() As Date
        Get
            Return LoadDate("SubscriptionsLastUpdatedLocalTime")
        End Get
        Set(ByVal Value As Date)
            SaveDate("SubscriptionsLastUpdatedLocalTime", Value)
        End Set
    End Property

    ''' <summary>A subscription's own dates, in its section as CSubscriptionCollection keeps them.</summary>
    Public Property SubscriptionDate(ByVal sSubscription As String) As Date
        Get
            ' The section is the subscription's own name and the item is MarketDate, so each
            ' subscription keeps its own date apart from DBInfo.
            Return Settings.LoadData(sSubscription, "MarketDate", DATE_NONE)
        End Get
        Set(ByVal Value As Date)
            Settings.SaveData(sSubscription, "MarketDate", Value)
        End Set
    End Property

    Public Property SubscriptionLastUpdated(ByVal sSubscription As String) As Date
        Get
            Return Settings.LoadData(sSubscription, "LastUpdated", DATE_NONE)
        End Get
        Set(ByVal Value As Date)
            Settings.SaveData(sSubscription, "LastUpdated", Value)
        End Set
    End Property

    Public Property LastOmniScanEntitledDate() As Date
        Get
            Return LoadDate("LastOmniScanEntitledDate")
        End Get
        Set(ByVal Value As Date)
            SaveDate("LastOmniScanEntitledDate", Value)
        End Set
    End Property

    ''' <summary>What the last login granted for the OmniScans product (never set otherwise).</summary>
    Public Property IsEntitledForOmniScan(ByVal sProduct As String) As Boolean
        Get
            ' The item name is the product appended to OmniScanEntitled_, so each product has its
            ' own flag, False until saved.
            Return Settings.LoadData(DBINFO, "OmniScanEntitled_" & sProduct, False)
        End Get
        Set(ByVal Value As Boolean)
            Settings.SaveData(DBINFO, "OmniScanEntitled_" & sProduct, Value)
        End Set
    End Property

    Public ReadOnly Property DatabaseVersion() As Version
        Get
            ' A missing item parses as version 2005.1 (major 2005, minor 1); stored text that
            ' Version cannot parse makes the constructor throw.
            Return New Version(Settings.LoadData(DBINFO, "DBVersion", "2005.1"))
        End Get
    End Property

    Public ReadOnly Property OmniScanVersion() As Version
        Get
            ' A missing item parses as version 2006.1.
            Return New Version(Settings.LoadData(DBINFO, "OmniScanVersion", "2006.1"))
        End Get
    End Property

    ''' <summary>
    ''' Set when the database takes the history of the symbols asked for (a partial batch
    ''' download) instead of the whole market's.
    ''' </summary>
    Public Property IsSetForPartialBatchDownload() As Boolean
        Get
            ' A missing item reads False, so a database is taken as full-history until the flag is
            ' saved.
            Return Settings.LoadData(DBINFO, "PartialBatchDownload", False)
        End Get
        Set(ByVal Value As Boolean)
            Settings.SaveData(DBINFO, "PartialBatchDownload", Value)
        End Set
    End Property

    Public ReadOnly Property IsFullHistoryDatabase() As Boolean
        Get
            Return Not IsSetForPartialBatchDownload
        End Get
    End Property

    Public Property JustSetForPartialDownload() As Boolean
        Get
            Return Settings.LoadData(DBINFO, "JustSetForPartialDownload", False)
        End Get
        Set(ByVal Value As Boolean)
            Settings.SaveData(DBINFO, "JustSetForPartialDownload", Value)
        End Set
    End Property

    Public WriteOnly Property FundsGroups() As enuFundsGroups
        Set(ByVal Value As enuFundsGroups)
            ' Write-only; GetFilteredSymbolList is the only reader of the stored value.
            mnFundsGroups = Value
        End Set
    End Property
#End Region

#Region " Symbols "
    Private Shared Function Quote(ByVal sValue As String) As String
        ' String values go into SQL text through here or CDataFile.SQLValue: SQLFixup first, then
        ' single quotes around the result.
        Return "'" & SQLFixup(sValue) & "'"
    End Function

    Private Function SymbolFilter(ByVal sFilter As String, ByVal bActiveOnly As Boolean) As String
        Dim sWhere As String = ""
        ' The filter is raw SQL kept in parentheses; for example, "[Exchange]='N'" with
        ' bActiveOnly gives " WHERE ([Exchange]='N') AND [Active]<>0", and an empty filter without
        ' bActiveOnly gives "".
        If sFilter IsNot Nothing AndAlso sFilter.Trim.Length > 0 Then sWhere = "(" & sFilter & ")"
        If bActiveOnly Then sWhere &= If(sWhere.Length > 0, " AND ", "") & "[Active]<>0"
        Return If(sWhere.Length > 0, " WHERE " & sWhere, "")
    End Function

    Public Function Contains(ByVal sSymbol As String) As Boolean
        ' Matches on the symbol text alone, whatever its country or type.
        Return CInt(ExecuteScalar("SELECT Count(*) FROM [Symbols] WHERE [Symbol]=" & Quote(sSymbol))) > 0
    End Function

    ''' <summary>Adds the symbol when the database lacks it (a static list's symbols are marked in it).</summary>
    Public Sub CheckAddSymbol(ByVal tSymbol As TypeSymbol, ByVal bActive As Boolean, ByVal sName As String)
        If Contains(tSymbol.sSymbol) Then Return
        ' Only a Nothing country falls back to the database's own; an empty string is stored as it
        ' is. CInt(True) is -1, Jet's true value.
        Execute(String.Format("INSERT INTO [Symbols] ([Symbol],[Name],[Country],[Exchange],[Type],[Active]) VALUES ({0},{1},{2},{3},{4},{5})", _
                Quote(tSymbol.sSymbol), Quote(If(sName, "")), Quote(If(tSymbol.sCountry, msCountry)), Quote(If(tSymbol.sExchange, "")), CInt(tSymbol.nType), CInt(bActive)))
    End Sub

    Public Sub DeleteSymbol(ByVal tSymbol As TypeSymbol)
        Execute("DELETE FROM [Symbols] WHERE [Symbol]=" & Quote(tSymbol.sSymbol))
    End Sub

    Private Shared Function Field(ByVal oRS As DAO.Recordset, ByVal sName As String, ByVal oDefault As Object) As Object
        For Each oField As DAO.Field In oRS.Fields
            ' Field names are matched ignoring case; a column the row lacks yields oDefault, and a
            ' present value goes through ScreenForNull with the same default.
            If String.Equals(oField.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return ScreenForNull(oField.Value, oDefault)
        Next
        Return oDefault
    End Function

    Private Function ReadSymbol(ByVal oRS As DAO.Recordset) As TypeSymbol
        ' Missing Country and Type columns take the database's own country and symbol type.
        Dim tSymbol As New TypeSymbol(CStr(Field(oRS, "Symbol", "")), CStr(Field(oRS, "Country", msCountry)), CStr(Field(oRS, "Exchange", "")), CInt(Field(oRS, "Type", mnSymbolType)))
        tSymbol.sName = CStr(Field(oRS, "Name", ""))
        tSymbol.sSector = CStr(Field(oRS, "MGSECT", ""))
        tSymbol.sGroup = CStr(Field(oRS, "MG_IG2", ""))
        tSymbol.sSubGroup = CStr(Field(oRS, "MG_IG3", ""))
        tSymbol.bOptionable = CBool(Field(oRS, "Optionable", False))
        Return tSymbol
    End Function

    Private Function ReadHistoryInfo(ByVal oRS As DAO.Recordset) As TypeHistoryInfo
        Dim tInfo As TypeHistoryInfo
        tInfo.tSymbol = ReadSymbol(oRS)
        ' The history record repeats the symbol's sector, group and subgroup at its own level.
        tInfo.sSector = tInfo.tSymbol.sSector
        tInfo.sGroup = tInfo.tSymbol.sGroup
        tInfo.sSubGroup = tInfo.tSymbol.sSubGroup
        ' No file name is stored in the table, so sFile is always empty here.
        tInfo.sFile = ""
        tInfo.nNumBars = CInt(Field(oRS, "NumBars", 0))
        tInfo.dStartDate = CDate(Field(oRS, "StartDate", DATE_NONE))
        tInfo.dEndDate = CDate(Field(oRS, "EndDate", DATE_NONE))
        tInfo.tLastBar.fOpen = CSng(Field(oRS, "LastOpen", 0))
        tInfo.tLastBar.fHigh = CSng(Field(oRS, "LastHigh", 0))
        tInfo.tLastBar.fLow = CSng(Field(oRS, "LastLow", 0))
        tInfo.tLastBar.fClose = CSng(Field(oRS, "LastClose", 0))
        tInfo.tLastBar.fVolume = CSng(Field(oRS, "LastVolume", 0))
        tInfo.tLastBar.fOpenInt = CSng(Field(oRS, "LastOpenInt", 0))
        ' The previous close comes from its own column, apart from the last bar's fields.
        tInfo.fPrevClose = CSng(Field(oRS, "PrevClose", 0))
        tInfo.sInverseSymbol = CStr(Field(oRS, "InverseSymbol", ""))
        tInfo.fBeta = CSng(Field(oRS, "Beta", 0))
        Return tInfo
    End Function

    Private Function ReadAll(Of T)(ByVal sSQL As String, ByVal fnRead As Func(Of DAO.Recordset, T), ByRef atItems() As T, ByRef nNumItems As Integer) As Integer
        Dim oList As New List(Of T)
        ' A snapshot recordset is a read-only copy; the Finally closes it even when fnRead throws.
        Dim oRS As DAO.Recordset = DB.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Try
            Do While Not oRS.EOF
                oList.Add(fnRead(oRS))
                oRS.MoveNext()
            Loop
        Finally
            oRS.Close()
        End Try
        ' Zero rows give a zero-length array, not Nothing, with nNumItems 0 and the same count
        ' returned.
        atItems = oList.ToArray()
        nNumItems = oList.Count
        Return nNumItems
    End Function

    ''' <summary>
    ''' The symbols of one type; funds split in halves by the first letter (FundsGroups), ETFs of a
    ''' family and category when bETFFilter (0 takes any).
    ''' </summary>
    Public Sub GetFilteredSymbolList(ByVal nType As enuSymbolType, ByVal bETFFilter As Boolean, ByVal nFamilyID As Integer, ByVal nCategoryID As Integer, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
        Dim sWhere As String = "[Type]=" & CInt(nType)
        If nType = enuSymbolType.enuSymbolTypeFund Then
            ' AL keeps fund symbols that sort before M, and MZ keeps those from M on, so the two
            ' halves never overlap.
            If mnFundsGroups = enuFundsGroups.AL Then sWhere &= " AND [Symbol] < 'M'"
            If mnFundsGroups = enuFundsGroups.MZ Then sWhere &= " AND [Symbol] >= 'M'"
        End If
        If bETFFilter Then
            ' With bETFFilter set, only rows with a family ID pass, even when both IDs are 0.
            sWhere &= " AND [ETFFamilyID] IS NOT NULL"
            If nFamilyID > 0 Then sWhere &= " AND [ETFFamilyID]=" & nFamilyID
            If nCategoryID > 0 Then sWhere &= " AND [ETFCategoryID]=" & nCategoryID
        End If
        ReadAll("SELECT * FROM [Symbols] WHERE " & sWhere & " ORDER BY [Symbol]", AddressOf ReadHistoryInfo, atSymbols, nNumSymbols)
    End Sub

    Public Sub GetSymbolList(ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
        ReadAll("SELECT * FROM [Symbols]" & SymbolFilter(sFilter, bActiveOnly) & " ORDER BY [Symbol]", AddressOf ReadSymbol, atSymbols, nNumSymbols)
    End Sub

    Public Sub GetSymbolListFullSQL(ByVal sSQL As String, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
        ' sSQL is the whole statement; any columns ReadSymbol finds missing fall back to its
        ' defaults.
        ReadAll(sSQL, AddressOf ReadSymbol, atSymbols, nNumSymbols)
    End Sub

    Public Sub GetHistoryInfoSQL(ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
        ReadAll("SELECT * FROM [Symbols]" & SymbolFilter(sFilter, bActiveOnly) & " ORDER BY [Symbol]", AddressOf ReadHistoryInfo, atSymbols, nNumSymbols)
    End Sub

    Public Sub GetNumberOfSymbols(ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef nNumSymbols As Integer)
        ' Uses the same WHERE text as GetSymbolList, so the count matches that list's length.
        nNumSymbols = CInt(ExecuteScalar("SELECT Count(*) FROM [Symbols]" & SymbolFilter(sFilter, bActiveOnly)))
    End Sub

    Public Function GetSymbolInfo(ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
        Dim atInfo() As TypeHistoryInfo = Nothing, nNum As Integer
        ' With several rows for the symbol the first one read wins; on False tInfo keeps whatever
        ' the caller passed in.
        ReadAll("SELECT * FROM [Symbols] WHERE [Symbol]=" & Quote(sSymbol), AddressOf ReadHistoryInfo, atInfo, nNum)
        If nNum = 0 Then Return False
        tInfo = atInfo(0)
        Return True
    End Function

    Public Function GetSymbolInfoDirect(ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
        Return GetSymbolInfo(sSymbol, tInfo)
    End Function

    ''' <summary>A fundamental field's value; False when the symbol or the value is missing.</summary>
    Public Function GetFieldDouble(ByVal tSymbol As TypeSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean
        If Not ADO.FieldExists("Symbols", sField) Then Return False
        ' The field name is bracketed straight into the SQL, which is why its existence is checked
        ' first; an unknown name returns False without running a query.
        Dim oValue As Object = ExecuteScalar(String.Format("SELECT [{0}] FROM [Symbols] WHERE [Symbol]={1}", sField, Quote(tSymbol.sSymbol)))
        ' On every False path dValue is left unchanged.
        If oValue Is Nothing OrElse IsDBNull(oValue) OrElse Not IsNumeric(oValue) Then Return False
        dValue = CDbl(oValue)
        Return True
    End Function

    ''' <summary>Writes the symbol's identity and sector, adding the symbol when new.</summary>
    Public Sub SetSymbolInfo(ByVal sSymbol As String, ByVal tInfo As TypeHistoryInfo, ByVal bRefresh As Boolean)
        With tInfo.tSymbol
            If Not Contains(sSymbol) Then
                ' A new symbol is inserted with Active -1 (true), then the UPDATE below fills the
                ' rest of its columns.
                Execute(String.Format("INSERT INTO [Symbols] ([Symbol],[Country],[Type],[Active]) VALUES ({0},{1},{2},-1)", Quote(sSymbol), Quote(If(.sCountry, msCountry)), CInt(.nType)))
            End If
            Execute(String.Format("UPDATE [Symbols] SET [Name]={1},[Exchange]={2},[Type]={3},[MGSECT]={4},[MG_IG2]={5},[MG_IG3]={6},[Optionable]={7} WHERE [Symbol]={0}", _
                    Quote(sSymbol), Quote(If(.sName, "")), Quote(If(.sExchange, "")), CInt(.nType), Quote(If(tInfo.sSector, "")), Quote(If(tInfo.sGroup, "")), Quote(If(tInfo.sSubGroup, "")), CInt(.bOptionable)))
        End With
    End Sub

    Public Sub SetSymbolInfo(ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As TypeHistoryInfo)
        For i As Integer = 0 To nNumSymbols - 1
            SetSymbolInfo(asSymbols(i), atInfo(i), False)
        Next
    End Sub

    ''' <summary>
    ''' Writes the symbol's history span and last bar; a start date of 1900 keeps the stored one.
    ''' False when the database lacks the symbol.
    ''' </summary>
    Public Function SetHistoryInfo(ByVal sSymbol As String, ByVal tInfo As TypeHistoryInfo, ByVal bRefresh As Boolean) As Boolean
        ' Unlike SetSymbolInfo, this never adds a row.
        If Not Contains(sSymbol) Then Return False
        With tInfo
            ' A previous close of Single.MinValue is written as 0.
            Execute(String.Format("UPDATE [Symbols] SET [EndDate]=#{1}#,[LastOpen]={2},[LastHigh]={3},[LastLow]={4},[LastClose]={5},[LastVolume]={6},[LastOpenInt]={7},[PrevClose]={8} WHERE [Symbol]={0}", _
                    Quote(sSymbol), DateFormatToUS(.dEndDate), NumericToUS(.tLastBar.fOpen), NumericToUS(.tLastBar.fHigh), NumericToUS(.tLastBar.fLow), NumericToUS(.tLastBar.fClose), _
                    NumericToUS(.tLastBar.fVolume), NumericToUS(.tLastBar.fOpenInt), NumericToUS(If(.fPrevClose = Single.MinValue, 0, .fPrevClose))))
            ' A start date of 1/1/1900 or earlier leaves the stored StartDate as it is.
            If .dStartDate > DATE_NONE Then SetHistoryStartDate(sSymbol, .dStartDate, False)
        End With
        Return True
    End Function

    Public Sub SetHistoryInfo(ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As TypeHistoryInfo)
        For i As Integer = 0 To nNumSymbols - 1
            SetHistoryInfo(asSymbols(i), atInfo(i), False)
        Next
    End Sub

    Public Sub SetHistoryStartDate(ByVal sSymbol As String, ByVal dStartDate As Date, ByVal bRefresh As Boolean)
        Execute(String.Format("UPDATE [Symbols] SET [StartDate]=#{1}# WHERE [Symbol]={0}", Quote(sSymbol), DateFormatToUS(dStartDate)))
    End Sub

    ''' <summary>
    ''' A symbol whose history a partial batch download brought (sDescription is its key,
    ''' "symbol;country;exchange;type" or the bare symbol).
    ''' </summary>
    Public Sub AddDownloadedSymbol(ByVal sDescription As String, ByVal dDownloaded As Date, ByVal dUpdated As Date)
        ' Only the text before the first semicolon is kept, so "ABC;US;X;1" and "ABC" give the
        ' same key; deleting first keeps one row per symbol.
        Dim sSymbol As String = sDescription.Split(";"c)(0)
        Execute("DELETE FROM [DownloadedSymbols] WHERE [Symbol]=" & Quote(sSymbol))
        Execute(String.Format("INSERT INTO [DownloadedSymbols] ([Symbol],[DateDownloaded],[DateUpdated]) VALUES ({0},#{1}#,#{2}#)", Quote(sSymbol), DateFormatToUS(dDownloaded), DateFormatToUS(dUpdated)))
    End Sub

    Public Function SymbolDownloaded(ByVal sSymbol As String) As Boolean
        Return CInt(ExecuteScalar("SELECT Count(*) FROM [DownloadedSymbols] WHERE [Symbol]=" & Quote(sSymbol))) > 0
    End Function
#End Region

#Region " File requests and corrupted caches "
    ''' <summary>A file the next download asks the server for again (e.g. a deleted history).</summary>
    Public Sub AddFileRequest(ByVal nFileType As enuFileType, ByVal sFileName As String, ByVal sReason As String)
        ' The current time is recorded as DateRecorded, and the reason is cut to its first 255
        ' characters, Nothing becoming empty.
        Execute(String.Format("INSERT INTO [FileRequests] ([DateRecorded],[FileName],[FileType],[Reason]) VALUES (#{0}#,{1},{2},{3})", _
                DateFormatToUS(Now), Quote(sFileName), CInt(nFileType), Quote(Left(If(sReason, ""), 255))))
    End Sub

    Private Function ReadFileRequests(ByVal sWhere As String, ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef anFileTypes() As enuFileType, ByRef asReasons() As String) As Integer
        ' Oldest requests come first; the four arrays are parallel and all as long as the returned
        ' count.
        Dim oRS As DAO.Recordset = DB.OpenRecordset("SELECT * FROM [FileRequests]" & sWhere & " ORDER BY [DateRecorded]", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim oDates As New List(Of Date), oNames As New List(Of String), oTypes As New List(Of enuFileType), oReasons As New List(Of String)
        Try
            Do While Not oRS.EOF
                oDates.Add(CDate(Field(oRS, "DateRecorded", DATE_NONE)))
                oNames.Add(CStr(Field(oRS, "FileName", "")))
                oTypes.Add(CInt(Field(oRS, "FileType", 0)))
                oReasons.Add(CStr(Field(oRS, "Reason", "")))
                oRS.MoveNext()
            Loop
        Finally
            oRS.Close()
        End Try
        adDateRecorded = oDates.ToArray() : asFileNames = oNames.ToArray() : anFileTypes = oTypes.ToArray() : asReasons = oReasons.ToArray()
        Return oDates.Count
    End Function

    Public Function GetFileRequests(ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef anFileTypes() As enuFileType, ByRef asReasons() As String) As Integer
        Return ReadFileRequests("", adDateRecorded, asFileNames, anFileTypes, asReasons)
    End Function

    Public Function GetFileRequests(ByVal nFileType As enuFileType, ByRef adDateRecorded() As Date, ByRef asFileNames() As String, ByRef asReasons() As String) As Integer
        Dim anTypes() As enuFileType = Nothing
        ' The type array is filled but then dropped, since every row has the requested type.
        Return ReadFileRequests(" WHERE [FileType]=" & CInt(nFileType), adDateRecorded, asFileNames, anTypes, asReasons)
    End Function

    Public Sub DeleteFileRequests()
        Execute("DELETE FROM [FileRequests]")
    End Sub

    Public Sub DeleteFileRequests(ByVal nFileType As enuFileType)
        Execute("DELETE FROM [FileRequests] WHERE [FileType]=" & CInt(nFileType))
    End Sub

    ''' <summary>Drops the history requests of the symbol, whichever root its file name had.</summary>
    Public Sub DeleteFileRequest(ByVal tSymbol As TypeSymbol)
        ' The * wildcard of Jet's LIKE matches any folder before the backslash, so a history
        ' request for the symbol is dropped whatever root its path had.
        Execute(String.Format("DELETE FROM [FileRequests] WHERE [FileType]={0} AND [FileName] LIKE {1}", CInt(enuFileType.enuHistory), _
                Quote("*\" & CFileDatabase.SymbolToFile(tSymbol.sSymbol) & CFileDatabase.HISTORY_EXT)))
    End Sub

    Public Sub SetSymbolCacheCorrupted(ByVal tSymbol As TypeSymbol, ByVal nCorrupted As enuCorruptedData, ByVal sDescription As String)
        ' Deleting first keeps at most one record per symbol and type; enuNotCorrupted only clears
        ' the record.
        DeleteSymbolCorruptedRecord(tSymbol)
        If nCorrupted = enuCorruptedData.enuNotCorrupted Then Return
        Execute(String.Format("INSERT INTO [CorruptedSymbols] ([DateRecorded],[Symbol],[Country],[Exchange],[Type],[Corrupted],[Description]) VALUES (#{0}#,{1},{2},{3},{4},{5},{6})", _
                DateFormatToUS(Now), Quote(tSymbol.sSymbol), Quote(If(tSymbol.sCountry, "")), Quote(If(tSymbol.sExchange, "")), CInt(tSymbol.nType), CInt(nCorrupted), Quote(Left(If(sDescription, ""), 255))))
    End Sub

    Public Function GetSymbolCorruptedRecords(ByRef adDateRecorded() As Date, ByRef atSymbol() As TypeSymbol, ByRef anCorruptedFlag() As enuCorruptedData, ByRef asDescription() As String) As Integer
        ' Rows come out oldest first, and ReadSymbol rebuilds each symbol from the row's Symbol,
        ' Country, Exchange and Type columns.
        Dim oRS As DAO.Recordset = DB.OpenRecordset("SELECT * FROM [CorruptedSymbols] ORDER BY [DateRecorded]", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim oDates As New List(Of Date), oSymbols As New List(Of TypeSymbol), oFlags As New List(Of enuCorruptedData), oDescriptions As New List(Of String)
        Try
            Do While Not oRS.EOF
                oDates.Add(CDate(Field(oRS, "DateRecorded", DATE_NONE)))
                oSymbols.Add(ReadSymbol(oRS))
                oFlags.Add(CInt(Field(oRS, "Corrupted", 0)))
                oDescriptions.Add(CStr(Field(oRS, "Description", "")))
                oRS.MoveNext()
            Loop
        Finally
            oRS.Close()
        End Try
        adDateRecorded = oDates.ToArray() : atSymbol = oSymbols.ToArray() : anCorruptedFlag = oFlags.ToArray() : asDescription = oDescriptions.ToArray()
        Return oDates.Count
    End Function

    Public Sub DeleteSymbolCorruptedRecords()
        Execute("DELETE FROM [CorruptedSymbols]")
    End Sub

    Public Sub DeleteSymbolCorruptedRecord(ByVal tSymbol As TypeSymbol)
        ' Matches on symbol and type only; the country and exchange are not checked.
        Execute(String.Format("DELETE FROM [CorruptedSymbols] WHERE [Symbol]={0} AND [Type]={1}", Quote(tSymbol.sSymbol), CInt(tSymbol.nType)))
    End Sub
#End Region

#Region " Downloaded update files "
    ''' <summary>
    ''' A data file the server sends: "Version=..."; for a generic file (2010.1) the table line
    ''' "Table[,Options]|Key:Type,..."; a header of the fields ("Name:Type[:Size]" apart by "|";
    ''' type S text, D date, B bit, I/N/F numbers); then a record a line. Files whose records
    ''' start with the Operation field (I insert, U update) say so in the header.
    ''' </summary>
    Private Class CDataFile
        Public asNames() As String
        Public asTypes() As String
        ''' <summary>
        ''' True when the first header field is Operation; ApplyDataFile then skips that column.
        ''' </summary>
        Public bOperation As Boolean
        Public sTable As String
        ''' <summary>
        ''' Stays Nothing without a table line, so the callers' If(...) defaults choose the keys and
        ''' table.
        ''' </summary>
        Public sKeys As String
        Public oRecords As New List(Of String())
        ''' <summary>
        ''' Rename lines kept apart from the data records as their four split values.
        ''' </summary>
        Public oRenames As New List(Of String())

        Public Sub New(ByVal sFile As String)
            Dim asLines() As String = File.ReadAllLines(sFile)
            Dim nLine As Integer = 0
            If asLines.Length > 0 AndAlso asLines(0).StartsWith("Version=", StringComparison.OrdinalIgnoreCase) Then nLine = 1
            ' Substring(8) is the text after "Version="; only version 2010.1 has a table line to
            ' read here.
            If nLine = 1 AndAlso asLines(0).Substring(8).Trim = "2010.1" AndAlso nLine < asLines.Length Then
                Dim asInfo() As String = asLines(nLine).Split("|"c)
                sTable = asInfo(0).Split(","c)(0).Trim
                ' The table name is the part before the first comma, with any options dropped; for
                ' "Funds|PeriodEndDate:D,Symbol:S" the keys become "PeriodEndDate,Symbol".
                If asInfo.Length > 1 Then sKeys = String.Join(",", asInfo(1).Split(","c).Select(Function(s) s.Split(":"c)(0).Trim).ToArray())
                nLine += 1
            End If
            ' An empty file, or one with only its version and table lines, gives zero fields and
            ' no records; UpdateSymbolInfo checks for this.
            If nLine >= asLines.Length Then asNames = New String() {} : asTypes = New String() {} : Return
            Dim asFields() As String = asLines(nLine).Split("|"c)
            ReDim asNames(asFields.Length - 1), asTypes(asFields.Length - 1)
            For i As Integer = 0 To asFields.Length - 1
                Dim asPart() As String = asFields(i).Split(":"c)
                asNames(i) = asPart(0)
                ' A field without a type is text; a size part after a second colon is ignored.
                asTypes(i) = If(asPart.Length > 1, asPart(1).ToUpper, "S")
            Next
            bOperation = asNames.Length > 0 AndAlso String.Equals(asNames(0), "Operation", StringComparison.OrdinalIgnoreCase)
            For nLine = nLine + 1 To asLines.Length - 1
                ' Blank lines are skipped, so they never reach ApplyDataFile.
                If asLines(nLine).Length = 0 Then Continue For
                Dim asValues() As String = asLines(nLine).Split("|"c)
                ' In a file without an Operation column, a line of exactly four values starting
                ' with R, like "R|OLD|NEW|date", is a rename, not a record.
                If asValues(0) = "R" AndAlso asValues.Length = 4 AndAlso Not bOperation Then
                    oRenames.Add(asValues)
                Else
                    oRecords.Add(asValues)
                End If
            Next
        End Sub

        Public Function SQLValue(ByVal nField As Integer, ByVal sValue As String) As String
            ' A missing or empty value becomes SQL Null whatever the field's type.
            If sValue Is Nothing OrElse sValue.Length = 0 Then Return "Null"
            Select Case asTypes(nField)
                Case "S" : Return "'" & SQLFixup(sValue) & "'"
                Case "D" : Return "#" & DateFormatToUS(DateStringToUS(sValue)) & "#"
                ' Bits and numbers go into the SQL as written in the file.
                Case Else : Return sValue
            End Select
        End Function

        Public Function ColumnDecl(ByVal nField As Integer) As String
            Select Case asTypes(nField)
                ' Each type code maps to one Jet column type, and any unknown code becomes DOUBLE.
                Case "S" : Return "TEXT(255)"
                Case "D" : Return "DATETIME"
                Case "B" : Return "BIT"
                Case "I" : Return "LONG"
                Case Else : Return "DOUBLE"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Inserts or updates the file's records in sTable by the key fields (apart by ","), adding
    ''' the fields the table lacks; colFieldsUpdated collects the fields the file changed.
    ''' </summary>
    Private Sub ApplyDataFile(ByVal oFile As CDataFile, ByVal sTable As String, ByVal sKeys As String, ByVal colFieldsUpdated As StringCollection)
        Dim nFirst As Integer = If(oFile.bOperation, 1, 0)
        Dim asKeys() As String = sKeys.Split(","c)
        Dim anKeys As New List(Of Integer)

        If Not ADO.TableExists(sTable) Then
            ' The new table gets every data field as a column; moADO cannot be Nothing here
            ' because TableExists just opened it through ADO.
            Execute(String.Format("CREATE TABLE [{0}] ({1})", sTable, String.Join(",", Enumerable.Range(nFirst, oFile.asNames.Length - nFirst).Select(Function(i) "[" & oFile.asNames(i) & "] " & oFile.ColumnDecl(i)).ToArray())))
            ' Dropping the connection makes the next ADO call open a fresh one after the schema
            ' change.
            moADO.Dispose() : moADO = Nothing
        End If
        For i As Integer = nFirst To oFile.asNames.Length - 1
            If Not ADO.FieldExists(sTable, oFile.asNames(i)) Then
                Execute(String.Format("ALTER TABLE [{0}] ADD COLUMN [{1}] {2}", sTable, oFile.asNames(i), oFile.ColumnDecl(i)))
                moADO.Dispose() : moADO = Nothing
            End If
            ' A field named exactly like a key is not collected; the others are added once each.
            If colFieldsUpdated IsNot Nothing AndAlso Array.IndexOf(asKeys, oFile.asNames(i)) < 0 AndAlso Not colFieldsUpdated.Contains(oFile.asNames(i)) Then colFieldsUpdated.Add(oFile.asNames(i))
            ' Key matching trims the key text and ignores case, and the indices are kept in header
            ' order.
            If Array.FindIndex(asKeys, Function(s) String.Equals(s.Trim, oFile.asNames(i), StringComparison.OrdinalIgnoreCase)) >= 0 Then anKeys.Add(i)
        Next
        ' With no key field in the header, the first data field is the key: keys "Symbol" and a
        ' header "Ticker|Close" match rows by Ticker.
        If anKeys.Count = 0 Then anKeys.Add(nFirst)

        For Each asValues As String() In oFile.oRecords
            ' Every key field joins the WHERE with AND, and each value is formatted by its field
            ' type.
            Dim sWhere As String = String.Join(" AND ", anKeys.Select(Function(k) String.Format("[{0}]={1}", oFile.asNames(k), oFile.SQLValue(k, asValues(k)))).ToArray())
            Dim asSets As New List(Of String), asCols As New List(Of String), asVals As New List(Of String)
            ' A short record sets only its leading fields: a 5-field header with a 3-value record
            ' writes 3 columns, and extra values past the header are ignored.
            For i As Integer = nFirst To Math.Min(oFile.asNames.Length, asValues.Length) - 1
                asSets.Add(String.Format("[{0}]={1}", oFile.asNames(i), oFile.SQLValue(i, asValues(i))))
                asCols.Add("[" & oFile.asNames(i) & "]")
                asVals.Add(oFile.SQLValue(i, asValues(i)))
            Next
            ' Update first; only when no row matched is the record inserted, so files can repeat
            ' rows without creating duplicates.
            If Execute(String.Format("UPDATE [{0}] SET {1} WHERE {2}", sTable, String.Join(",", asSets.ToArray()), sWhere)) = 0 Then
                Execute(String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", sTable, String.Join(",", asCols.ToArray()), String.Join(",", asVals.ToArray())))
            End If
        Next
    End Sub

    Public Sub UpdateTableDataDAO(ByVal sFile As String, ByVal sTable As String, ByVal bSubscriptions As Boolean, ByVal colFieldsUpdated As StringCollection)
        ' Plain data files are always merged by Symbol into the given table.
        ApplyDataFile(New CDataFile(sFile), sTable, "Symbol", colFieldsUpdated)
    End Sub

    ''' <summary>A generic file (the fundamentals history, the generic updates) names its table and keys.</summary>
    Public Sub UpdateTableDataGenericDAO(ByVal sFile As String, ByVal colFieldsUpdated As StringCollection)
        Dim oFile As New CDataFile(sFile)
        ' Without a table line the records go to FundamentalsHistory, keyed by period end date and
        ' symbol.
        ApplyDataFile(oFile, If(oFile.sTable, "FundamentalsHistory"), If(oFile.sKeys, "PeriodEndDate,Symbol"), colFieldsUpdated)
    End Sub

    Public Sub UpdateTableDataGeneric(ByVal sFile As String, ByVal colFieldsUpdated As StringCollection)
        Dim oFile As New CDataFile(sFile)
        ' Without a table line the file name picks the table, so a file named Options.dat fills
        ' Options, keyed by Symbol.
        ApplyDataFile(oFile, If(oFile.sTable, Path.GetFileNameWithoutExtension(sFile)), If(oFile.sKeys, "Symbol"), colFieldsUpdated)
    End Sub

    Public Sub UpdateIndustryGroupInfo(ByVal sFile As String, ByVal sTable As String, ByVal sKeys As String)
        ' The reference-table updates pass no collection, so their fields are never reported as
        ' updated.
        ApplyDataFile(New CDataFile(sFile), sTable, sKeys, Nothing)
    End Sub

    Public Sub UpdateListsInfo(ByVal sFile As String, ByVal sTable As String, ByVal sKeys As String)
        ApplyDataFile(New CDataFile(sFile), sTable, sKeys, Nothing)
    End Sub

    Public Sub UpdateFoldersInfo(ByVal sFile As String, ByVal sTable As String, ByVal sKeys As String)
        ApplyDataFile(New CDataFile(sFile), sTable, sKeys, Nothing)
    End Sub

    Public Sub UpdateFundamentalCriteriaInfo(ByVal sFile As String, ByVal sTable As String, ByVal sKeys As String)
        ApplyDataFile(New CDataFile(sFile), sTable, sKeys, Nothing)
    End Sub

    ''' <summary>
    ''' The corporate actions of a day: the symbols' records (added or updated by symbol) and their
    ''' renames ("R|old|new|date"), which are applied and handed back in atRenameRecs.
    ''' </summary>
    Public Sub UpdateSymbolInfo(ByVal sFile As String, ByVal dUpdateDate As Date, ByVal bRemoveProcessedCommand As Boolean, ByRef atRenameRecs() As TypeRenameRec, ByRef nNumRenameRecs As Integer)
        Dim oFile As New CDataFile(sFile)
        ' Records are merged before any rename runs.
        If oFile.asNames.Length > 0 Then ApplyDataFile(oFile, "Symbols", "Symbol", Nothing)
        nNumRenameRecs = 0
        ' With no renames this is a zero-length array and the count stays 0.
        ReDim atRenameRecs(oFile.oRenames.Count - 1)
        For Each asRename As String() In oFile.oRenames
            ' Replaces the old symbol (value 1) with the new one (value 2) on every matching row.
            Execute(String.Format("UPDATE [Symbols] SET [Symbol]={1} WHERE [Symbol]={0}", Quote(asRename(1)), Quote(asRename(2))))
            ' Both records take this database's country and type, with an empty exchange.
            atRenameRecs(nNumRenameRecs).tOldSym = New TypeSymbol(asRename(1), msCountry, "", mnSymbolType)
            atRenameRecs(nNumRenameRecs).tNewSym = New TypeSymbol(asRename(2), msCountry, "", mnSymbolType)
            atRenameRecs(nNumRenameRecs).dRenameDate = DateStringToUS(asRename(3))
            nNumRenameRecs += 1
        Next
    End Sub

    ''' <summary>The server's table and field definitions for this database (CADOConnection's format).</summary>
    Public Sub UpdateDatabaseDefinition(ByVal sFile As String)
        ' The whole file is read first, then handed to CADOConnection with | as the separator.
        ADO.UpdateDatabaseDef(New StringReader(File.ReadAllText(sFile)), "|"c)
    End Sub

    ''' <summary>A SQL commands file: its version line, then one statement a line.</summary>
    Public Sub ProcessSQLCommands(ByVal sFile As String)
        For Each sLine As String In File.ReadAllLines(sFile)
            ' Blank lines and the version line are skipped; each remaining line runs as one DAO
            ' statement, and an exception stops the loop with earlier statements already applied.
            If sLine.Trim.Length = 0 OrElse sLine.StartsWith("Version=", StringComparison.OrdinalIgnoreCase) Then Continue For
            Execute(sLine)
        Next
    End Sub
#End Region

End Class
