' Implements IOmniScans over the process-wide list manager goSymbolListManager, the database
' catalog goDBCD and goFundamentalScans. Initialize sets up the data globals and then the scans,
' recording whether the scans started in mbInitialized. The list methods pass straight through to
' the list manager, while the fundamentals methods read a symbol's FundamentalsHistory rows once
' and cache them until Terminate or ResetFundamentalsCache. Several instance methods call
' goSymbolListManager without checking it, so Initialize must run first; UpdateLists is the only
' method that initializes on demand.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor

''' <summary>
''' The OmniScans that the program, the data process (004) and the maintenance (044) use: it
''' brings up the local store and the list manager (modDataGlobal), evaluates the scan lists, and
''' answers for the lists and the fundamentals, from the symbols database of the stocks.
''' </summary>
Public Class COmniScans
    Implements IOmniScans

    ''' <summary>
    ''' Set only by Initialize from InitializeOmniScans' result and cleared by Terminate;
    ''' UpdateLists reads it to initialize lazily.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>The fundamentals history rows a symbol, by PeriodEndDate, read once a symbol.</summary>
    Private ReadOnly moFundamentalsCache As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

#Region " The database's state "
    ''' <summary>OmniScans come with the symbols database when it holds the scan lists.</summary>
    Public Shared Function IsInstalled(ByVal oDB As CClientDatabase) As Boolean
        ' Both tables must exist, and a missing database yields False rather than an error.
        Return oDB IsNot Nothing AndAlso oDB.TableExists("Lists") AndAlso oDB.TableExists("Folders")
    End Function

    ''' <summary>
    ''' The checks run in order, so a missing install outranks entitlement. A database whose last
    ''' entitled date is on or before 1 Jan 1900 reports just installed even when the user is
    ''' entitled.
    ''' </summary>
    Public Shared Function GetOmniScanStatus(ByVal oDB As CClientDatabase) As enuOmniScanStatus
        If Not IsInstalled(oDB) Then Return enuOmniScanStatus.enuNotInstalled
        If Not gbOmniScanEntitled Then Return enuOmniScanStatus.enuNotEntitled
        If oDB.LastOmniScanEntitledDate <= New Date(1900, 1, 1) Then Return enuOmniScanStatus.enuJustInstalled
        Return enuOmniScanStatus.enuOK
    End Function

    Public Function IsInstalled() As Boolean
        ' Looks only at the stock symbols database of the global country, whatever symbol type the
        ' scans were initialized for.
        Return IsInstalled(goDBCD.GetSymbolsDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock))
    End Function

    Public ReadOnly Property IsInitialized() As Boolean Implements IOmniScans.IsInitialized
        Get
            Return mbInitialized
        End Get
    End Property
#End Region

#Region " Start and stop "
    ''' <summary>
    ''' Opens the local store and the scans of nSymbolType; sProfileDatabase names the profile whose
    ''' lists are analyzed (empty keeps the current one).
    ''' </summary>
    Public Sub Initialize(ByVal sProfileDatabase As String, ByVal nSymbolType As enuSymbolType, ByVal bMaintenance As Boolean) Implements IOmniScans.Initialize
        ' A null or empty name keeps gsProfileDatabase as it is, so a later call reuses the
        ' profile chosen before.
        If sProfileDatabase IsNot Nothing AndAlso sProfileDatabase.Length > 0 Then gsProfileDatabase = sProfileDatabase
        InitializeDataGlobals(bMaintenance, False)
        ' mbInitialized reflects only whether the scans started; a failure here still leaves the
        ' data globals set up.
        mbInitialized = InitializeOmniScans(nSymbolType, True, False, bMaintenance)
    End Sub

    Public Sub Terminate()
        ' The cache is cleared so that rows read in this session are not served after a later
        ' Initialize.
        ResetFundamentalsCache()
        TerminateOmniScans()
        mbInitialized = False
    End Sub
#End Region

#Region " The lists "
    ''' <summary>
    ''' Evaluates the scan lists of a symbol type after new data came: the selected (analyzed) ones
    ''' only when bSelectedScansOnly, the user's only when bCustomOnly.
    ''' </summary>
    Public Shared Sub AnalyzeSymbolLists(ByVal nSymbolType As enuSymbolType, ByVal bSelectedScansOnly As Boolean, ByVal bReloadLists As Boolean, ByVal bCustomOnly As Boolean, _
                                         ByVal bShowProgress As Boolean, ByVal bSaveCounts As Boolean, ByVal colFieldsUpdated As Specialized.StringCollection, _
                                         ByVal dProgressFraction As Double, ByVal oProgressForm As frmBatchDownload)
        ' Without a list manager nothing is evaluated and no error is raised.
        If goSymbolListManager Is Nothing Then Return
        If bReloadLists Then goSymbolListManager.LoadAllLists()
        ' The progress form reaches the manager only when bShowProgress is set.
        goSymbolListManager.AnalyzeAllLists(bSelectedScansOnly, bCustomOnly, If(bShowProgress, oProgressForm, Nothing))
    End Sub

    ''' <summary>Evaluates the lists again (the scan buttons of the OmniScans window).</summary>
    Public Sub UpdateLists(ByVal nSymbolType As enuSymbolType, ByVal bReloadLists As Boolean, ByVal bCustomOnly As Boolean, ByVal bSelectedScansOnly As Boolean)
        ' Initializes lazily with the current profile and maintenance off when Initialize has not
        ' succeeded yet.
        If Not mbInitialized Then Initialize("", nSymbolType, False)
        AnalyzeSymbolLists(nSymbolType, bSelectedScansOnly, bReloadLists, bCustomOnly, False, True, Nothing, 1, Nothing)
    End Sub

    Public Function GetListsReferences(ByVal bAnalyzedOnly As Boolean, ByVal sBasedOn As String) As CSymbolListCollection
        Return goSymbolListManager.GetLists(bAnalyzedOnly, sBasedOn)
    End Function

    Public Function GetOmniScansLists(ByVal bSelectedOnly As Boolean) As List(Of IOmniScansList) Implements IOmniScans.GetOmniScansLists
        Dim oLists As New List(Of IOmniScansList)
        ' bSelectedOnly is passed as the analyzed-only flag, so selected here means analyzed, and
        ' each CSymbolList is returned through its IOmniScansList interface.
        For Each oList As CSymbolList In GetListsReferences(bSelectedOnly, "")
            oLists.Add(oList)
        Next
        Return oLists
    End Function

    Public Function ListIdFromListName(ByVal sListName As String) As String Implements IOmniScans.ListIdFromListName
        Dim oList As CSymbolList = goSymbolListManager.FindListByName(sListName)
        ' An unknown name yields an empty ID rather than Nothing.
        Return If(oList Is Nothing, "", oList.ListID)
    End Function

    ''' <summary>The filter of the list's members; empty when the list does not exist.</summary>
    Public Function GetListFilter(ByVal sListID As String, ByVal bAnalyzedOnly As Boolean, ByRef bStaticList As Boolean, ByRef bListExists As Boolean) As String Implements IOmniScans.GetListFilter
        Dim oList As CSymbolList = goSymbolListManager.FindListByID(Nothing, sListID)
        ' With bAnalyzedOnly set, a list that exists but is not analyzed counts as missing.
        bListExists = oList IsNot Nothing AndAlso (Not bAnalyzedOnly OrElse oList.IsAnalyzed)
        ' bStaticList is left untouched when the list counts as missing.
        If Not bListExists Then Return ""
        bStaticList = oList.IsStatic
        Return oList.SQLText
    End Function

    Public Function GetStaticListsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String Implements IOmniScans.GetStaticListsAnalyzedSQL
        ' dbProfile is not passed on here, unlike GetScanListsAnalyzedSQL below.
        Return goSymbolListManager.GetStaticListsAnalyzedSQL()
    End Function

    Public Function GetScanListsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String Implements IOmniScans.GetScanListsAnalyzedSQL
        Return goSymbolListManager.GetScanListsAnalyzedSQL(dbProfile)
    End Function

    Public Function GetPositionsAnalyzedSQL() As String Implements IOmniScans.GetPositionsAnalyzedSQL
        Return goSymbolListManager.GetPositionsListsAnalyzedSQL()
    End Function

    Public ReadOnly Property ETFDataReady() As Boolean Implements IOmniScans.ETFDataReady
        Get
            ' Returns False rather than failing when the scans are not initialized.
            Return goSymbolListManager IsNot Nothing AndAlso goSymbolListManager.ETFDataReady
        End Get
    End Property

    Public Function GetETFFamilies(ByRef anETFFamilyIDs() As Integer, ByRef asETFFamilyNames() As String) As Integer Implements IOmniScans.GetETFFamilies
        Return goFundamentalScans.GetETFFamilies(anETFFamilyIDs, asETFFamilyNames)
    End Function

    Public Function GetETFCategories(ByRef anETFCategoryIDs() As Integer, ByRef asETFCategoryNames() As String) As Integer Implements IOmniScans.GetETFCategories
        Return goFundamentalScans.GetETFCategories(anETFCategoryIDs, asETFCategoryNames)
    End Function
#End Region

#Region " Fundamentals "
    ''' <summary>A symbol's fundamental field (e.g. SHRS, its shares) from the symbols database.</summary>
    Public Function GetFieldDouble(ByVal tSymbol As tSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean
        Dim tSym As New TypeSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType)
        ' Returns False, leaving dValue untouched, when goDBCD is missing; otherwise it returns
        ' goDBCD's own result.
        Return goDBCD IsNot Nothing AndAlso goDBCD.GetFieldDouble(tSym, sField, dValue)
    End Function

    Public Sub ResetFundamentalsCache()
        ' Locks on the dictionary itself, the same lock GetFundamentals takes, so a clear never
        ' overlaps a load.
        SyncLock moFundamentalsCache
            moFundamentalsCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The field's value in force on each date: that of the last period ended by then (Nothing
    ''' before the first).
    ''' </summary>
    Private Function GetFundamentals(ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFundamental As enuFundamentalHistoricalField, ByVal adDates() As Date, ByVal nNumRec As Integer) As Object()
        ' Negative counts are clamped to zero, so nNumRec 0 gives an empty array. Entries stay
        ' Nothing wherever no period applies.
        Dim aoValues(Math.Max(nNumRec, 0) - 1) As Object
        Dim dtRows As DataTable = Nothing
        Dim oDB As CClientDatabase = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
        ' The enum member's name is used as the column name in FundamentalsHistory.
        Dim sField As String = nFundamental.ToString()

        ' Without the table every entry stays Nothing.
        If oDB Is Nothing OrElse Not oDB.TableExists("FundamentalsHistory") Then Return aoValues
        SyncLock moFundamentalsCache
            ' The cache is keyed by symbol alone, ignoring case, so the same symbol in another
            ' country or symbol type reuses the rows loaded first until the cache is reset.
            If Not moFundamentalsCache.TryGetValue(sSymbol, dtRows) Then
                dtRows = New DataTable
                ' Rows are sorted by PeriodEndDate, which the early exit in the loop below depends
                ' on; the symbol goes through SQLFixup before it is placed in the query.
                dtRows.Load(oDB.GetDataReaderEx("SELECT * FROM [FundamentalsHistory] WHERE [Symbol]='" & SQLFixup(sSymbol) & "' ORDER BY [PeriodEndDate]"))
                moFundamentalsCache(sSymbol) = dtRows
            End If
        End SyncLock
        ' Checked after caching, so an unknown field still loads and caches the rows.
        If Not dtRows.Columns.Contains(sField) Then Return aoValues
        ' For each date the rows are walked from the earliest, keeping the last value whose period
        ' ended on or before that date. With periods ending on days 10 and 20, a date on day 15
        ' gets the day-10 value, day 20 gets the day-20 value, and day 5 stays Nothing.
        For i As Integer = 0 To nNumRec - 1
            For Each oRow As DataRow In dtRows.Rows
                If CDate(oRow("PeriodEndDate")) > adDates(i) Then Exit For
                aoValues(i) = oRow(sField)
            Next
        Next
        Return aoValues
    End Function

    Public Function GetFundamentalsSingle(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nFundamental As enuFundamentalHistoricalField, ByVal adDates() As Date, ByVal nNumRec As Integer) As Single() Implements IOmniScans.GetFundamentalsSingle
        ' Nothing and DBNull both become 0, so a missing value reads the same as a real zero.
        Return Array.ConvertAll(GetFundamentals(sSymbol, sCountry, nSymbolType, nFundamental, adDates, nNumRec), Function(o) If(o Is Nothing OrElse IsDBNull(o), 0.0F, CSng(o)))
    End Function

    Public Function GetFundamentalsDate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nFundamental As enuFundamentalHistoricalField, ByVal adDates() As Date, ByVal nNumRec As Integer) As Date() Implements IOmniScans.GetFundamentalsDate
        ' Nothing and DBNull become Date.MinValue.
        Return Array.ConvertAll(GetFundamentals(sSymbol, sCountry, nSymbolType, nFundamental, adDates, nNumRec), Function(o) If(o Is Nothing OrElse IsDBNull(o), Date.MinValue, CDate(o)))
    End Function
#End Region

End Class
