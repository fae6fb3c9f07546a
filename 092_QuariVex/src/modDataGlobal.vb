' Holds the process-wide market-data state: a main file database (goDBCD), an update database
' (goDBUpdates, under the Updates folder), a per-symbol-type cache of dated quote, correction,
' split and dividend files, and the OmniScans objects. InitializeDataGlobals must run first. The
' cache fills lazily through LoadAllDataFiles when a type is first needed. LoadHistory and its
' variants stitch bars from the main database, the update database and the cached daily files into
' one oldest-to-newest array, then apply cached splits, dividends and corrections. The write paths
' change the cached lists in place and save changed files to goDBUpdates.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports QuariVex.modPrilaVikMain
Imports QuariVex.modPrilaVikStorage
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtilityMain

Public Module modDataGlobal

    ''' <summary>
    ''' Profile database name used by the symbol list manager. TerminateOmniScans clears it to an
    ''' empty string, so InitializeOmniScans saves it before tearing down and puts it back when it
    ''' re-enables the scans.
    ''' </summary>
    Public gsProfileDatabase As String = ""

    Public Const ONEFILE_MAX_BARS As Integer = 250
    Public Const OMNISCANS_ALL As String = "OS:All"
    Public Const OMNISCANS_STOCKS As String = "OS:Stock"

    Public Const FUTURES_ENTILEMENT As String = "EOD:Future"

    ''' <summary>
    ''' Cache root. The key is the symbol type and the value is a CCachedData. For a type with no
    ''' entry, the SortedList indexer returns Nothing. The update, delete, rename and apply methods
    ''' treat Nothing as nothing cached and return. LoadCachedHistory and GetCachedInfo load the
    ''' type instead. InitializeDataGlobals replaces this with an empty list, which discards
    ''' everything loaded before.
    ''' </summary>
    Private moListCachedTypes As New SortedList

    ''' <summary>
    ''' Main file database rooted at gsRootPath, which supplies the oldest bars in LoadHistory.
    ''' goDBUpdates is a second instance rooted at the Updates subfolder. It receives the
    ''' cached-file saves and the history bars newer than the main database's last history date.
    ''' </summary>
    Public goDBCD As CFileDatabase
    Public goDBUpdates As CFileDatabase

    ''' <summary>
    ''' Date part of the main database's last complete date for stocks. Only a non-maintenance
    ''' InitializeDataGlobals sets it, and only when the stock database for GlobalCountry is
    ''' installed. Otherwise it keeps its previous value.
    ''' </summary>
    Public gdStocksLastCompleteDate As Date

    Friend goOneHistoryFile As COneHistoryFile
    Friend goTechnicalScans As CTechnicalScans
    Friend WithEvents goFundamentalScans As CFundamentalScans

    Public gbOmniScanInstalled As Boolean
    Public gbOmniScanEntitled As Boolean

    Public gsCountry As String
    Public gnSymbolType As ZenveLor.enuSymbolType

    Private mbIsFullOmniScan As Boolean
    ''' <summary>
    ''' Guard for InitializeDataGlobals and TerminateDataGlobals. It is raised only after every
    ''' initialization step succeeded. A failed initialization therefore leaves it False, and the
    ''' next call retries even without bForce.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Guard for the OmniScans objects. It is set only when InitializeOmniScans completes with
    ''' bEnable True, and TerminateOmniScans clears it.
    ''' </summary>
    Private mbOmniScansInitialized As Boolean

    ''' <summary>
    ''' Builds both file databases, the one-history-file cache and an empty per-type cache. A second
    ''' call is ignored unless bForce is True, in which case TerminateDataGlobals runs first.
    ''' bMaintenance skips reading the stock database's completion date and OmniScan install state.
    ''' Exceptions that FilterNativeException accepts are logged and not rethrown, so a failure only
    ''' shows as mbInitialized staying False.
    ''' </summary>
    Public Sub InitializeDataGlobals(ByVal bMaintenance As Boolean, ByVal bForce As Boolean)
        Const ksSHADOW_COUNTRY As String = "US"

        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim bNeedSub As Boolean = False
            Dim bLoadDAWeekly As Boolean = True

            If mbInitialized Then
                If Not bForce Then
                    Exit Sub
                Else
                    TerminateDataGlobals()
                End If
            End If

            goDBCD = New CFileDatabase
            goDBCD.Initialize(gsRootPath, GlobalCountry, True, False, bNeedSub, False, bLoadDAWeekly)

            ' True only when GlobalCountry is "US", the US stock database is installed and the
            ' OmniData feed is selected. GlobalCountry returns "US", so only the last two
            ' conditions can vary.
            mbIsFullOmniScan = (GlobalCountry() = ksSHADOW_COUNTRY AndAlso goDBCD.IsDatabaseInstalled(ksSHADOW_COUNTRY, ZenveLor.enuSymbolType.enuSymbolTypeStock, True) AndAlso goGlobals.OmniDataFeedSelected)

            If Not bMaintenance Then
                If goDBCD.IsDatabaseInstalled(GlobalCountry, ZenveLor.enuSymbolType.enuSymbolTypeStock, False) Then
                    gdStocksLastCompleteDate = goDBCD.LastCompleteDate(GlobalCountry, ZenveLor.enuSymbolType.enuSymbolTypeStock).Date
                    ' COmniScans.IsInstalled inspects the stock symbols database. In maintenance
                    ' mode, or when no stock database is installed, the flag keeps its old value.
                    gbOmniScanInstalled = COmniScans.IsInstalled(goDBCD.GetSymbolsDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock))
                End If
            End If

            goDBUpdates = New CFileDatabase
            goDBUpdates.Initialize(gsRootPath & "\Updates", GlobalCountry, False, False, bNeedSub, False, False)

            ' The scans' history cache of the stocks (the last ONEFILE_MAX_BARS bars of each), which
            ' the batch download updates and the technical scans read.
            goOneHistoryFile = New COneHistoryFile(gsRootPath, ksSHADOW_COUNTRY, ZenveLor.enuSymbolType.enuSymbolTypeStock, ONEFILE_MAX_BARS)

            ' InitializeVendorUtils runs before the cache is reset and the flag raised. If it
            ' throws, mbInitialized stays False and the old cache list remains.
            Call InitializeVendorUtils()
            ' Starting from an empty cache means data cached before a forced reinitialization is
            ' reloaded on first use rather than reused.
            moListCachedTypes = New SortedList
            mbInitialized = True

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            ' A Catch with a When filter only catches exceptions for which FilterNativeException
            ' returns True; any other exception propagates to the caller. The stack text given to
            ' the filter is appended after the managed stack trace in the log. The same pattern
            ' closes nearly every public routine in this module.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Releases only the two file databases. goOneHistoryFile, the per-type cache and the OmniScans
    ''' objects are left as they are. Calling it when not initialized does nothing.
    ''' </summary>
    Public Sub TerminateDataGlobals()
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            If Not mbInitialized Then Exit Sub
            ' goDBCD is terminated before goDBUpdates. If the first Terminate throws, the second
            ' database and the flag are left untouched.
            goDBCD.Terminate()
            goDBCD = Nothing
            goDBUpdates.Terminate()
            goDBUpdates = Nothing
            mbInitialized = False

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up (bEnable True) or tears down (bEnable False) the technical scans, fundamental scans
    ''' and symbol list manager for one symbol type. Returns False when the symbol list manager
    ''' fails to initialize. It also returns False after a caught exception, because a Function that
    ''' leaves through its Catch returns the default Boolean. In maintenance mode the objects are
    ''' created but their Initialize steps are skipped, and the scans still count as initialized.
    ''' </summary>
    Public Function InitializeOmniScans(ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bEnable As Boolean, ByVal bForce As Boolean, ByVal bMaintenance As Boolean) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Log(String.Format("Initializing OmniScans: SymbolType={0}, ProfileDb={1}, Enable={2}, Force={3}", nSymbolType, gsProfileDatabase, bEnable, bForce))

            ' Check if already initialized...
            If bEnable And mbOmniScansInitialized And Not bForce Then
                Log("OmniScan already initialized.")
                Return True
            End If

            ' Reached when disabling, when forcing, or when nothing was initialized yet. The And
            ' operators evaluate all three operands, and in each of these cases a full teardown
            ' comes first.
            TraceInfo("Reseting previous initialization...")
            ' Terminate if already initialized...
            Dim sProfileDatabase As String = gsProfileDatabase
            ' TerminateOmniScans empties gsProfileDatabase, which is why its value was copied just
            ' above. When bEnable is False the saved copy is not restored, so a previously
            ' initialized profile stays cleared.
            TerminateOmniScans()
            TraceInfo("Previous initialization reset successfull.")

            If bEnable Then
                gsProfileDatabase = sProfileDatabase

                TraceInfo("Initializing OmniData cache...")
                ' Fills the per-type cache unless it is already present; funds map to the stock
                ' cache. A failure there is logged inside InitializeCache and does not stop this
                ' method.
                InitializeCache(nSymbolType)
                TraceInfo("Initialize OmniData cache complete.")

                goTechnicalScans = New CTechnicalScans(nSymbolType)
                ' Assigning to the WithEvents field hooks any Handles clauses in this module to
                ' the new object.
                goFundamentalScans = New CFundamentalScans(nSymbolType)

                goSymbolListManager = New CSymbolListManager

                If Not bMaintenance Then

                    TraceInfo("Initializing Symbols List Manager...")

                    ' Returning False here leaves mbOmniScansInitialized False, although the three
                    ' scan fields already hold the newly created objects.
                    If Not goSymbolListManager.Initialize(True) Then
                        Log("Initialize Symbols List Manager failed.")
                        Return False
                    End If

                    TraceInfo("Initialize Symbols List Manager completed.")

                    TraceInfo("Initializing Symbols List Manager for Profile...")

                    ' InitializeProfile runs only after a successful Initialize, and it receives
                    ' the restored profile name.
                    goSymbolListManager.InitializeProfile(gsProfileDatabase)
                    TraceInfo("Initialize Symbols List Manager for Profile completed.")

                    TraceInfo("Initializing Fundamental Scans Manager...")

                    goFundamentalScans.Initialize()
                    TraceInfo("Initialize Fundamental Scans Manager completed.")

                End If

                mbOmniScansInitialized = True
            End If

            Return True

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try

    End Function

    ''' <summary>
    ''' Terminates the technical scans, fundamental scans and symbol list manager in that order. It
    ''' then resets the profile name to empty and gsCountry to "US". It does nothing unless
    ''' InitializeOmniScans previously completed. If one Terminate throws, the later steps and the
    ''' flag reset are skipped and the flag stays True.
    ''' </summary>
    Public Sub TerminateOmniScans()
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            If Not mbOmniScansInitialized Then
                Exit Sub
            End If

            goTechnicalScans.Terminate()
            goFundamentalScans.Terminate()

            goSymbolListManager.Terminate()

            gsProfileDatabase = ""

            gsCountry = "US"

            mbOmniScansInitialized = False

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a type's cache only if it is not already present, so repeated calls are cheap;
    ''' RefreshCache picks up changed files instead. Fund requests are redirected to the stock
    ''' cache. Data is read for "US" whatever gsCountry holds.
    ''' </summary>
    Public Sub InitializeCache(ByVal nSymbolType As enuSymbolType)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            If nSymbolType = enuSymbolType.enuSymbolTypeFund Or nSymbolType = enuSymbolType.enuSymbolTypeFund Then
                nSymbolType = enuSymbolType.enuSymbolTypeStock
            End If

            ' While gbServerScans is set, LoadAllDataFiles adds no entry. This check then stays
            ' False, and every call tries again.
            If Not moListCachedTypes.Contains(nSymbolType) Then
                LoadAllDataFiles("US", nSymbolType)
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Drops one type's cached files, with funds again mapping to the stock entry. ForceGC is
    ''' called only when an entry was actually removed.
    ''' </summary>
    Public Sub TerminateCache(ByVal nSymbolType As enuSymbolType)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            If nSymbolType = enuSymbolType.enuSymbolTypeFund Or nSymbolType = enuSymbolType.enuSymbolTypeFund Then
                nSymbolType = enuSymbolType.enuSymbolTypeStock
            End If

            If moListCachedTypes.Contains(nSymbolType) Then
                moListCachedTypes.Remove(nSymbolType)
                ForceGC()
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Drops every cached type and calls ForceGC unconditionally. The next cache reader reloads on
    ''' demand.
    ''' </summary>
    Public Sub TerminateCache()
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            moListCachedTypes.Clear()
            ForceGC()

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike InitializeCache, this always calls LoadAllDataFiles. That call rereads only new,
    ''' changed and newest files, and drops files gone from disk. The one-history file is refreshed
    ''' only when three things hold: the OmniScan entitlement is set, bOneHistoryFile is True, and
    ''' the type (after folding funds to stocks) equals gnSymbolType.
    ''' </summary>
    Public Sub RefreshCache(ByVal nSymbolType As enuSymbolType, ByVal bOneHistoryFile As Boolean)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            If nSymbolType = enuSymbolType.enuSymbolTypeFund Or nSymbolType = enuSymbolType.enuSymbolTypeFund Then
                nSymbolType = enuSymbolType.enuSymbolTypeStock
            End If

            LoadAllDataFiles("US", nSymbolType)

            If gbOmniScanEntitled Then
                If bOneHistoryFile AndAlso nSymbolType = gnSymbolType Then
                    goOneHistoryFile.RefreshCache()
                End If
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a symbol's freshly loaded bars into the cached daily quote files and saves each
    ''' changed file to goDBUpdates. The first pass handles every cached file whose date matches a
    ''' bar: that bar's quote is inserted or replaced, and the file is saved only when the quote
    ''' differs. The second pass handles the bars after the last match, treating them as later dates
    ''' that no cached file covered yet.
    ''' </summary>
    Public Sub UpdateCachedQuotes(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nBar As Integer
            Dim nIdx As Integer
            Dim nFirstNoOverlap As Integer
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData = CType(moListCachedTypes(nType), CCachedData)
            Dim oCachedFile As CCachedFile

            If oData Is Nothing Then
                Exit Sub
            End If

            ' -1 means no cached file matched any bar. The second pass is then skipped entirely,
            ' so no new daily files are created from these bars.
            nFirstNoOverlap = -1

            For nIdx = 0 To oData.QuoteFiles.Count - 1

                oCachedFile = CType(oData.QuoteFiles.GetByIndex(nIdx), CCachedFile)
                nBar = FindBar(atBars, nNumBars, oCachedFile.FileDate, True)

                If nBar >= 0 Then

                    Dim oSymbolQuote As CSymbolQuote = CType(oCachedFile.Data(tSymbol.sSymbol), CSymbolQuote)

                    If oSymbolQuote Is Nothing Then
                        oSymbolQuote = New CSymbolQuote
                        oSymbolQuote.tSymbol = tSymbol
                        oSymbolQuote.tQuote = atBars(nBar).tQuote
                        ' dDatePosted records when this process posted the quote, not the bar's
                        ' date.
                        oSymbolQuote.dDatePosted = Now
                        oCachedFile.Data.Add(tSymbol.sSymbol, oSymbolQuote)
                        oCachedFile.Save(goDBUpdates)
                    ElseIf oSymbolQuote.tQuote.CompareTo(atBars(nBar).tQuote) <> 0 Then
                        oSymbolQuote.tQuote = atBars(nBar).tQuote
                        oSymbolQuote.dDatePosted = Now
                        oCachedFile.Save(goDBUpdates)
                    End If

                    ' QuoteFiles iterates in ascending date order, so after the loop this holds
                    ' the bar index for the newest matched file. Example: cached files for D1..D3
                    ' and bars D1..D5 leave nFirstNoOverlap = 2, and the second pass handles bars
                    ' 3 and 4 (D4, D5).
                    nFirstNoOverlap = nBar

                End If

            Next nIdx

            If nFirstNoOverlap >= 0 Then
                For nIdx = nFirstNoOverlap + 1 To nNumBars - 1
                    Dim oSymbolQuote As CSymbolQuote = New CSymbolQuote
                    oSymbolQuote.tSymbol = tSymbol
                    oSymbolQuote.tQuote = atBars(nIdx).tQuote
                    oSymbolQuote.dDatePosted = Now
                    ' The bar's date is looked up as a key, and Nothing means no cached file
                    ' exists for that day. The quote is then saved on its own with SaveQuote.
                    ' AddFilesToCache reads the resulting file back into the cache; its bRemoveOld
                    ' True replaces any stale entry under that date.
                    oCachedFile = CType(oData.QuoteFiles(atBars(nIdx).dDate), CCachedFile)
                    If oCachedFile Is Nothing OrElse oCachedFile.Data Is Nothing Then
                        goDBUpdates.SaveQuote(atBars(nIdx).dDate, oSymbolQuote)
                        Dim tFileInfo As TypeFileInfo
                        tFileInfo.dFileDate = atBars(nIdx).dDate
                        tFileInfo.sFileName = goDBUpdates.GetQuotesFileName(tSymbol.sCountry, tSymbol.nType, atBars(nIdx).dDate)
                        tFileInfo.dLastUpdated = Now
                        AddFilesToCache(oData.QuoteFiles, tSymbol.sCountry, tSymbol.nType, enuFileType.enuQuote, tFileInfo, True)
                    Else
                        ' A cached file already exists for the date. The symbol's entry is
                        ' inserted or updated and the whole file is saved, except when the quote
                        ' is unchanged.
                        Dim oLoadQuote As CSymbolQuote = CType(oCachedFile.Data(tSymbol.sSymbol), CSymbolQuote)
                        If oLoadQuote Is Nothing Then
                            oCachedFile.Data.Add(tSymbol.sSymbol, oSymbolQuote)
                            oCachedFile.Save(goDBUpdates)
                        ElseIf oLoadQuote.tQuote.CompareTo(oSymbolQuote.tQuote) <> 0 Then
                            oLoadQuote.tQuote = oSymbolQuote.tQuote
                            oLoadQuote.dDatePosted = Now
                            oCachedFile.Save(goDBUpdates)
                        End If
                    End If
                Next nIdx
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a symbol's existing corrections in line with newly loaded bars. Each correction whose
    ''' date has a bar in atBars and whose quote differs takes that whole bar. A correction file
    ''' with at least one change is saved through SaveCorrection. bCacheCorr picks the
    ''' cache-correction list. No correction is added or removed, and corrections for dates without
    ''' a bar are left alone.
    ''' </summary>
    Public Sub UpdateCachedCorrections(ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim bChanges As Boolean
            Dim nNewBar As Integer
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData = CType(moListCachedTypes(nType), CCachedData)
            Dim lstCorr As SortedList
            Dim lstData As SortedList
            Dim dDate As Date
            Dim oCorrections As CSymbolCorrection

            If oData Is Nothing Then
                Exit Sub
            End If

            If bCacheCorr Then
                lstCorr = oData.CacheCorrectionFiles
            Else
                lstCorr = oData.CorrectionFiles
            End If

            For nIdx = 0 To lstCorr.Count - 1
                lstData = CType(lstCorr.GetByIndex(nIdx), CCachedFile).Data
                ' The list key is the file date, which SaveCorrection receives to write the
                ' symbol's corrections back to that file.
                dDate = CType(lstCorr.GetKey(nIdx), Date)
                oCorrections = CType(lstData(tSymbol.sSymbol), CSymbolCorrection)
                If oCorrections IsNot Nothing Then
                    bChanges = False
                    For nCorrIdx As Integer = 0 To oCorrections.nNumCorrections - 1
                        nNewBar = FindBar(atBars, nNumBars, oCorrections.atCorrections(nCorrIdx).tBar.dDate, True)
                        If nNewBar >= 0 AndAlso oCorrections.atCorrections(nCorrIdx).tBar.tQuote.CompareTo(atBars(nNewBar).tQuote) <> 0 Then
                            oCorrections.atCorrections(nCorrIdx).tBar = atBars(nNewBar)
                            bChanges = True
                        End If
                    Next nCorrIdx
                    If bChanges Then
                        goDBUpdates.SaveCorrection(dDate, bCacheCorr, oCorrections)
                    End If
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Applies symbol renames to one type's cached files. For each rename record, the qualifying
    ''' files get a copy of the old symbol's entry under the new symbol: quote, correction,
    ''' cache-correction (when entitled), split and dividend files dated on or before the rename
    ''' date. The copy is skipped where the new symbol already has an entry. The old entry is kept.
    ''' Each file that gained an entry is saved whole to goDBUpdates with its current time-stamp
    ''' setting. The cache entry is looked up with nSymbolType as passed.
    ''' </summary>
    Public Sub RenameCachedData(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal atRenRecs() As TypeRenameRec, ByVal nNumRenRecs As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim nRecIdx As Integer
            Dim bChanges As Boolean
            Dim bArchive As Boolean
            Dim dFileDate As Date
            Dim bTimeStamps As Boolean
            Dim oData As CCachedData = CType(moListCachedTypes(nSymbolType), CCachedData)
            Dim lstData As SortedList
            Dim oQuote, oLoadQuote As CSymbolQuote
            Dim oSplit, oLoadSplit As CSymbolSplit

            If oData Is Nothing Then
                Exit Sub
            End If

            ' Quotes files...
            For nIdx = 0 To oData.QuoteFiles.Count - 1
                lstData = CType(oData.QuoteFiles.GetByIndex(nIdx), CCachedFile).Data
                dFileDate = CType(oData.QuoteFiles.GetKey(nIdx), Date)
                bChanges = False
                For nRecIdx = 0 To nNumRenRecs - 1
                    ' The test is <=, so a file dated on the rename day itself is included. Files
                    ' dated after the rename date are not touched.
                    If dFileDate <= atRenRecs(nRecIdx).dRenameDate Then
                        oLoadQuote = CType(lstData(atRenRecs(nRecIdx).tOldSym.sSymbol), CSymbolQuote)
                        If oLoadQuote IsNot Nothing Then
                            oQuote = CType(lstData(atRenRecs(nRecIdx).tNewSym.sSymbol), CSymbolQuote)
                            ' An entry already present under the new symbol wins; the old one is
                            ' never copied over it.
                            If oQuote Is Nothing Then
                                oQuote = New CSymbolQuote
                                oQuote.tSymbol = atRenRecs(nRecIdx).tNewSym
                                oLoadQuote.CopyTo(oQuote)
                                lstData.Add(oQuote.tSymbol.sSymbol, oQuote)
                                bChanges = True
                            End If
                        End If
                    End If
                Next nRecIdx
                If bChanges Then
                    ' The file's current time-stamp flag is read from goDBUpdates, so the file is
                    ' rewritten with the same setting.
                    bTimeStamps = goDBUpdates.QuotesTimeStamps(sCountry, nSymbolType, dFileDate)
                    goDBUpdates.SaveQuotes(sCountry, nSymbolType, dFileDate, bTimeStamps, lstData)
                End If
            Next nIdx

            ' Corrections...
            RenameCorrectionsCachedData(sCountry, nSymbolType, False, oData, atRenRecs, nNumRenRecs)

            If gbOmniScanEntitled Then
                RenameCorrectionsCachedData(sCountry, nSymbolType, True, oData, atRenRecs, nNumRenRecs)
            End If

            ' Splits files...
            For nIdx = 0 To oData.SplitFiles.Count - 1
                lstData = CType(oData.SplitFiles.GetByIndex(nIdx), CCachedFile).Data
                ' Split and dividend files carry an archive flag. It is passed with the date to
                ' SplitsTimeStamps and SaveSplits.
                bArchive = CType(oData.SplitFiles.GetByIndex(nIdx), CCachedFile).Archive
                dFileDate = CType(oData.SplitFiles.GetKey(nIdx), Date)
                bChanges = False
                For nRecIdx = 0 To nNumRenRecs - 1
                    If dFileDate <= atRenRecs(nRecIdx).dRenameDate Then
                        oLoadSplit = CType(lstData(atRenRecs(nRecIdx).tOldSym.sSymbol), CSymbolSplit)
                        If oLoadSplit IsNot Nothing Then
                            oSplit = CType(lstData(atRenRecs(nRecIdx).tNewSym.sSymbol), CSymbolSplit)
                            If oSplit Is Nothing Then
                                oSplit = New CSymbolSplit
                                oSplit.tSymbol = atRenRecs(nRecIdx).tNewSym
                                oLoadSplit.CopyTo(oSplit)
                                lstData.Add(oSplit.tSymbol.sSymbol, oSplit)
                                bChanges = True
                            End If
                        End If
                    End If
                Next nRecIdx
                If bChanges Then
                    bTimeStamps = goDBUpdates.SplitsTimeStamps(sCountry, nSymbolType, dFileDate, bArchive, False)
                    goDBUpdates.SaveSplits(sCountry, nSymbolType, dFileDate, bArchive, False, bTimeStamps, lstData)
                End If
            Next nIdx

            ' Dividend files hold CSymbolSplit records and follow the same steps as the split
            ' loop. The only difference is the final argument to SplitsTimeStamps and SaveSplits,
            ' which is True here and False for split files.
            For nIdx = 0 To oData.DividendFiles.Count - 1
                lstData = CType(oData.DividendFiles.GetByIndex(nIdx), CCachedFile).Data
                dFileDate = CType(oData.DividendFiles.GetKey(nIdx), Date)
                bArchive = CType(oData.DividendFiles.GetByIndex(nIdx), CCachedFile).Archive
                bChanges = False
                For nRecIdx = 0 To nNumRenRecs - 1
                    If dFileDate <= atRenRecs(nRecIdx).dRenameDate Then
                        oLoadSplit = CType(lstData(atRenRecs(nRecIdx).tOldSym.sSymbol), CSymbolSplit)
                        If oLoadSplit IsNot Nothing Then
                            oSplit = CType(lstData(atRenRecs(nRecIdx).tNewSym.sSymbol), CSymbolSplit)
                            If oSplit Is Nothing Then
                                oSplit = New CSymbolSplit
                                oSplit.tSymbol = atRenRecs(nRecIdx).tNewSym
                                oLoadSplit.CopyTo(oSplit)
                                lstData.Add(oSplit.tSymbol.sSymbol, oSplit)
                                bChanges = True
                            End If
                        End If
                    End If
                Next nRecIdx
                If bChanges Then
                    bTimeStamps = goDBUpdates.SplitsTimeStamps(sCountry, nSymbolType, dFileDate, bArchive, True)
                    goDBUpdates.SaveSplits(sCountry, nSymbolType, dFileDate, bArchive, True, bTimeStamps, lstData)
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Same copy-under-new-symbol rule as RenameCachedData, applied to either the regular or the
    ''' cache correction files. It has no exception handler, so a failure reaches RenameCachedData's
    ''' filtered Catch and skips the split and dividend passes.
    ''' </summary>
    Private Sub RenameCorrectionsCachedData(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal oCache As CCachedData, ByVal atRenRecs() As TypeRenameRec, ByVal nNumRenRecs As Integer)
        Dim nRecIdx As Integer
        Dim bChanges As Boolean
        Dim bTimeStamps As Boolean
        Dim dFileDate As Date
        Dim lstCorr As SortedList
        Dim lstData As SortedList
        Dim oCorrections As CSymbolCorrection
        Dim oLoadCorrections As CSymbolCorrection

        If bCacheCorr Then
            lstCorr = oCache.CacheCorrectionFiles
        Else
            lstCorr = oCache.CorrectionFiles
        End If

        For nCorrIdx As Integer = 0 To lstCorr.Count - 1
            lstData = CType(lstCorr.GetByIndex(nCorrIdx), CCachedFile).Data
            dFileDate = CType(lstCorr.GetKey(nCorrIdx), Date)
            bChanges = False
            For nRecIdx = 0 To nNumRenRecs - 1
                If dFileDate <= atRenRecs(nRecIdx).dRenameDate Then
                    oLoadCorrections = CType(lstData(atRenRecs(nRecIdx).tOldSym.sSymbol), CSymbolCorrection)
                    If oLoadCorrections IsNot Nothing Then
                        oCorrections = CType(lstData(atRenRecs(nRecIdx).tNewSym.sSymbol), CSymbolCorrection)
                        If oCorrections Is Nothing Then
                            oCorrections = New CSymbolCorrection
                            oCorrections.tSymbol = atRenRecs(nRecIdx).tNewSym
                            oLoadCorrections.CopyTo(oCorrections)
                            lstData.Add(oCorrections.tSymbol.sSymbol, oCorrections)
                            bChanges = True
                        End If
                    End If
                End If
            Next nRecIdx
            If bChanges Then
                bTimeStamps = goDBUpdates.CorrectionsTimeStamps(sCountry, nSymbolType, bCacheCorr, dFileDate)
                goDBUpdates.SaveCorrections(sCountry, nSymbolType, bCacheCorr, dFileDate, bTimeStamps, lstData)
            End If
        Next nCorrIdx

    End Sub

    ''' <summary>
    ''' Removes the symbol from every cached quote file dated up to today, and from every correction
    ''' file.
    ''' </summary>
    Public Sub DeleteCachedData(ByVal tSymbol As TypeSymbol)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            DeleteCachedData(tSymbol, Date.MinValue, Date.Today)

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the symbol from cached quote files whose date lies between dStartDate and dEndDate,
    ''' both ends inclusive, and saves each changed file to goDBUpdates. Corrections are then
    ''' removed from every regular correction file, and from the cache-correction files when
    ''' entitled, whatever their dates. The range applies only to quotes.
    ''' </summary>
    Public Sub DeleteCachedData(ByVal tSymbol As TypeSymbol, ByVal dStartDate As Date, ByVal dEndDate As Date)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim bChanges As Boolean
            Dim dFileDate As Date
            Dim bTimeStamps As Boolean
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData = CType(moListCachedTypes(nType), CCachedData)
            Dim lstData As SortedList

            If oData Is Nothing Then
                Exit Sub
            End If

            For nIdx = 0 To oData.QuoteFiles.Count - 1
                lstData = CType(oData.QuoteFiles.GetByIndex(nIdx), CCachedFile).Data
                dFileDate = CType(oData.QuoteFiles.GetKey(nIdx), Date)
                ' Contains is checked first so files without the symbol are not rewritten.
                If dFileDate >= dStartDate AndAlso dFileDate <= dEndDate AndAlso lstData.Contains(tSymbol.sSymbol) Then
                    lstData.Remove(tSymbol.sSymbol)
                    bTimeStamps = goDBUpdates.QuotesTimeStamps(tSymbol.sCountry, tSymbol.nType, dFileDate)
                    goDBUpdates.SaveQuotes(tSymbol.sCountry, tSymbol.nType, dFileDate, bTimeStamps, lstData)
                End If
            Next nIdx

            DeleteCorrectionsCachedData(oData, False, tSymbol)

            If gbOmniScanEntitled Then
                DeleteCorrectionsCachedData(oData, True, tSymbol)
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the symbol's corrections from each file in the chosen list and saves only the files
    ''' that held them. It has no exception handler of its own, so errors reach the caller's Catch.
    ''' </summary>
    Private Sub DeleteCorrectionsCachedData(ByVal oCache As CCachedData, ByVal bCacheCorr As Boolean, ByVal tSymbol As TypeSymbol)
        Dim bChanges As Boolean
        Dim bTimeStamps As Boolean
        Dim dFileDate As Date
        Dim oCorrections As CSymbolCorrection
        Dim lstCorr As SortedList
        Dim lstData As SortedList
        Dim nCorrIdx As Integer
        Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)

        If bCacheCorr Then
            lstCorr = oCache.CacheCorrectionFiles
        Else
            lstCorr = oCache.CorrectionFiles
        End If
        For nCorrIdx = 0 To lstCorr.Count - 1
            lstData = CType(lstCorr.GetByIndex(nCorrIdx), CCachedFile).Data
            dFileDate = CType(lstCorr.GetKey(nCorrIdx), Date)
            If lstData.Contains(tSymbol.sSymbol) Then
                lstData.Remove(tSymbol.sSymbol)
                bTimeStamps = goDBUpdates.CorrectionsTimeStamps(tSymbol.sCountry, tSymbol.nType, bCacheCorr, dFileDate)
                goDBUpdates.SaveCorrections(tSymbol.sCountry, tSymbol.nType, bCacheCorr, dFileDate, bTimeStamps, lstData)
            End If
        Next nCorrIdx

    End Sub

    ''' <summary>
    ''' Splits a symbol's bars between the two databases. Bars up to the main database's last
    ''' history date go to goDBCD and newer ones to goDBUpdates. Example: 10 bars with FindBar
    ''' returning 6 give nNumHistBars = 10 - 6 - 1 = 3. Bars 7..9 then go to goDBUpdates, and
    ''' nLastBar + 1 = 7 bars (0..6) to goDBCD. When the main database is not installed, or FindBar
    ''' returns a negative index, every bar goes to goDBUpdates.
    ''' </summary>
    Public Sub SaveNewHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bUpdateCache As Boolean)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim nNumHistBars As Integer
            Dim nLastBar As Integer = -1
            Dim dHistEndDate As Date
            Dim atDestBars() As TypeBar

            If goDBCD.IsDatabaseInstalled(tSymbol.sCountry, tSymbol.nType, False) Then
                dHistEndDate = goDBCD.LastHistDate(tSymbol.sCountry, tSymbol.nType).Date
                nLastBar = FindBar(atBars, nNumBars, dHistEndDate, False)
            End If

            If nLastBar >= 0 Then
                nNumHistBars = nNumBars - nLastBar - 1
                If nNumHistBars > 0 Then
                    ReDim atDestBars(nNumHistBars - 1)
                    Array.Copy(atBars, nLastBar + 1, atDestBars, 0, nNumHistBars)
                    goDBUpdates.SaveHistory(tSymbol, atDestBars, nNumHistBars, False)
                End If
                goDBCD.SaveHistory(tSymbol, atBars, nLastBar + 1, False)
            Else
                goDBUpdates.SaveHistory(tSymbol, atBars, nNumBars, False)
            End If

            ' Update cached data...
            If bUpdateCache Then
                ' With bUpdateCache, the cached quote files and corrections are brought in line
                ' with the same bars. The main database's history info is refreshed last, from the
                ' full bar set.
                UpdateCachedQuotes(tSymbol, atBars, nNumBars)
                UpdateCachedCorrections(tSymbol, False, atBars, nNumBars)

                If gbOmniScanEntitled Then
                    UpdateCachedCorrections(tSymbol, True, atBars, nNumBars)
                End If

                goDBCD.SetHistoryInfo(tSymbol, atBars, nNumBars, True, False)
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Loads all history up to today and counts back from the end. With 100 bars, nNumBarsBack = 1
    ''' gives atBars(99), the newest date, and 100 gives atBars(0). Returns Date.MinValue when no
    ''' history loads, when fewer than nNumBarsBack bars exist, or after a caught exception, since
    ''' that is the default Date.
    ''' </summary>
    Public Function GetDateNBarsAgo(ByVal tSymbol As TypeSymbol, ByVal nNumBarsBack As Integer) As Date
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim atBars() As TypeBar
            Dim nNumBars As Integer
            Dim dReturnValue As Date = Date.MinValue

            If Not LoadHistory(tSymbol, Date.Today, Integer.MaxValue, atBars, nNumBars) Then
                Return dReturnValue
            End If

            If nNumBarsBack <= nNumBars Then
                Return atBars(nNumBars - nNumBarsBack).dDate
            Else
                Return dReturnValue
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Removes a symbol's history from dDeleteAfterDate through today, in this order: the cache,
    ''' the update database, then the main database. LoadHistory serves only as a presence test;
    ''' when no bars up to dDeleteAfterDate load, nothing is deleted. The cache range is inclusive,
    ''' so cached quotes dated exactly dDeleteAfterDate are removed too, and corrections are removed
    ''' for every date.
    ''' </summary>
    Public Sub DeleteHistory(ByVal tSymbol As TypeSymbol, ByVal dDeleteAfterDate As Date)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim atBars() As TypeBar
            Dim nNumBars As Integer

            If Not LoadHistory(tSymbol, dDeleteAfterDate, Integer.MaxValue, atBars, nNumBars) Then
                Exit Sub
            End If


            DeleteCachedData(tSymbol, dDeleteAfterDate, Date.Today)
            goDBUpdates.DeleteHistory(tSymbol, dDeleteAfterDate, Date.Today)
            goDBCD.DeleteHistory(tSymbol, dDeleteAfterDate, Date.Today)

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Loads or refreshes every file list of one type's cache from goDBUpdates, creating the cache
    ''' entry on first use. While gbServerScans is set it does nothing and creates no entry. Splits
    ''' and dividends must be loaded before the adjustment steps, because those steps rewrite the
    ''' correction bars in memory from the loaded records. Cache corrections are loaded and adjusted
    ''' only under the OmniScan entitlement. Their dividend step also runs when only the
    ''' distributions setting is on.
    ''' </summary>
    Public Sub LoadAllDataFiles(ByVal sCountry As String, ByVal nType As ZenveLor.enuSymbolType)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim oCache As CCachedData

            If gbServerScans Then
                Exit Sub
            End If

            oCache = GetCacheDataObject(nType)

            LoadDataFiles(sCountry, nType, enuFileType.enuQuote, oCache.QuoteFiles)
            LoadDataFiles(sCountry, nType, enuFileType.enuCorrections, oCache.CorrectionFiles)
            LoadDataFiles(sCountry, nType, enuFileType.enuSplits, oCache.SplitFiles)
            LoadDataFiles(sCountry, nType, enuFileType.enuDividends, oCache.DividendFiles)

            If goGlobals.OmniDataSplitAdjustment Then
                ApplySplitsFilesToCorrectionsFiles(oCache.SplitFiles, oCache.CorrectionFiles, False)
            End If

            If goGlobals.OmniDataDividendsAdjustment Then
                ApplySplitsFilesToCorrectionsFiles(oCache.DividendFiles, oCache.CorrectionFiles, True)
            End If

            If gbOmniScanEntitled Then
                LoadDataFiles(sCountry, nType, enuFileType.enuCacheCorrections, oCache.CacheCorrectionFiles)

                If goGlobals.OmniDataSplitAdjustment Then
                    ApplySplitsFilesToCorrectionsFiles(oCache.SplitFiles, oCache.CacheCorrectionFiles, False)
                End If

                If goGlobals.OmniDataDividendsAdjustment OrElse goGlobals.OmniDataDistributionsAdjustment Then
                    ApplySplitsFilesToCorrectionsFiles(oCache.DividendFiles, oCache.CacheCorrectionFiles, True)
                End If

            End If
        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Syncs one cached file list with the files goDBUpdates reports. Listed files are handled as
    ''' follows: absent ones are dropped, ones whose LastUpdated differs are dropped and reloaded,
    ''' uncached ones are loaded, and the newest previously cached date is reloaded every time.
    ''' Example: cached D1, D2, D3 against disk D2 (changed), D3, D4 leaves D1 removed, D2 and D3
    ''' reloaded, and D4 added.
    ''' </summary>
    Private Sub LoadDataFiles(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nFileType As enuFileType, ByVal lstCachedFiles As SortedList)
        Dim tFileInfo() As TypeFileInfo
        Dim nFoundFiles As Integer
        Dim nIdx As Integer
        Dim bCached As Boolean
        Dim bExists As Boolean
        Dim dLastFileDate As Date

        If lstCachedFiles.Count > 0 Then
            ' The newest key is read before CleanupNotFoundFiles runs, so it reflects the cache as
            ' it stood when the call began.
            dLastFileDate = CType(lstCachedFiles.GetKey(lstCachedFiles.Count - 1), Date)
        Else
            dLastFileDate = Date.MinValue
        End If

        goDBUpdates.GetFileInfo(nFileType, sCountry, nSymbolType, Date.MinValue, False, tFileInfo, nFoundFiles)
        CleanupNotFoundFiles(lstCachedFiles, tFileInfo, nFoundFiles)
        For nIdx = 0 To nFoundFiles - 1
            ' bExists marks the newest date held before this call. AddFilesToCache then removes
            ' the old entry first, because SortedList.Add throws on a key that is already present.
            bExists = (tFileInfo(nIdx).dFileDate = dLastFileDate)
            bCached = lstCachedFiles.Contains(tFileInfo(nIdx).dFileDate)
            If bCached Then
                Dim oFoundCF As CCachedFile = CType(lstCachedFiles(tFileInfo(nIdx).dFileDate), CCachedFile)
                If oFoundCF.LastUpdated <> tFileInfo(nIdx).dLastUpdated Then
                    lstCachedFiles.Remove(tFileInfo(nIdx).dFileDate)
                    bCached = False
                End If
            End If
            If bExists OrElse Not bCached Then
                AddFilesToCache(lstCachedFiles, sCountry, nSymbolType, nFileType, tFileInfo(nIdx), bExists)
            End If
        Next nIdx

    End Sub

    ''' <summary>
    ''' Get-or-create for the per-type cache entry, and the only place entries are added to
    ''' moListCachedTypes.
    ''' </summary>
    Private Function GetCacheDataObject(ByVal nSymbolType As ZenveLor.enuSymbolType) As CCachedData
        Dim oReturnValue As CCachedData = CType(moListCachedTypes(nSymbolType), CCachedData)

        If oReturnValue Is Nothing Then
            oReturnValue = New CCachedData
            moListCachedTypes.Add(nSymbolType, oReturnValue)
        End If

        Return oReturnValue
    End Function

    ''' <summary>
    ''' Reads one file from goDBUpdates into tFileInfo.colData and stores it under its file date
    ''' only when LoadData reports success; otherwise the list is unchanged. With bRemoveOld the
    ''' existing entry is removed first; SortedList.Remove on a missing key does nothing. Any
    ''' exception is reported through goDBCD.HandleDecodingException, labelled as a US quote file,
    ''' and then rethrown. This ends the surrounding LoadAllDataFiles or UpdateCachedQuotes pass.
    ''' </summary>
    Private Sub AddFilesToCache(ByVal lstCachedFiles As SortedList, ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nFileType As enuFileType, ByVal tFileInfo As TypeFileInfo, ByVal bRemoveOld As Boolean)

        Try
            If goDBUpdates.LoadData(nFileType, sCountry, nSymbolType, tFileInfo.dFileDate, tFileInfo.bArchive, tFileInfo.bTimeStamps, tFileInfo.colData) Then
                If bRemoveOld Then
                    lstCachedFiles.Remove(tFileInfo.dFileDate)
                End If
                lstCachedFiles.Add(tFileInfo.dFileDate, New CCachedFile(sCountry, nSymbolType, nFileType, tFileInfo))
            End If
        Catch ex As Exception

            goDBCD.HandleDecodingException("LoadDataFiles", ex, "US", nSymbolType, tFileInfo.sFileName, enuFileType.enuQuote)

            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Builds up to nMaxNumBars bars ending at dEndDate from three sources, in order of priority:
    ''' the cached daily quote files, the update database's history, then the main database's
    ''' history. Each lower-priority source is cut at the first date of the one above it, so a date
    ''' present in several sources comes from the highest. The result runs oldest to newest, is
    ''' adjusted for splits, dividends and corrections, and is trimmed to the newest nMaxNumBars.
    ''' Returns False with an empty array when no bars result.
    ''' </summary>
    Public Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim atLoadServerBars1() As TypeBar
            Dim atLoadServerBars2() As TypeBar
            Dim atCombineBars() As TypeBar
            Dim nNumLoadServerBars1 As Integer
            Dim nNumLoadServerBars2 As Integer
            Dim nNumCombineBars As Integer
            Dim nIdx As Integer
            Dim nBarsToDelete As Integer
            Dim sFileName As String

            nNumBars = 0
            ' Outputs start empty, so an early False return still leaves a zero-length array.
            ReDim atBars(-1)

            ' Load the cached bars first...
            LoadCachedHistory(tSymbol, dEndDate.Date, nMaxNumBars, atLoadServerBars1, nNumLoadServerBars1)

            ' Load bars from our update data...
            Try
                ' A decode failure in the update history is reported and swallowed, and loading
                ' continues with the other sources.
                goDBUpdates.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atCombineBars, nNumCombineBars)
                If nNumCombineBars > 0 Then
                    ' Sorted because Array.BinarySearch below needs ascending order. Array.Sort
                    ' uses TypeBar's own comparison.
                    Array.Sort(atCombineBars)
                End If
            Catch ex As Exception
                sFileName = goDBUpdates.GetHistoryFileName(tSymbol)
                goDBCD.HandleDecodingException("INSLoadSave.LoadData", ex, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
            End Try

            ' If we have both sources, the combined bars are those not in the cached data...
            If nNumCombineBars > 0 And nNumLoadServerBars1 > 0 Then
                ' BinarySearch returns the first cached bar's index, or its bitwise complement
                ' when that date is absent. After Not, it is therefore the count of update bars
                ' dated before the first cached bar, and only those are kept. Example: cached
                ' D10..D12 and update D5..D11 give 5, keeping D5..D9.
                nNumCombineBars = Array.BinarySearch(atCombineBars, atLoadServerBars1(0))
                If nNumCombineBars < 0 Then
                    nNumCombineBars = Not nNumCombineBars
                End If
            End If

            ' Load the server bar just to complete the number we need...
            If nNumLoadServerBars1 + nNumCombineBars < nMaxNumBars Then
                ' The main database is read only when the first two sources fall short of
                ' nMaxNumBars; otherwise nNumLoadServerBars2 stays 0.
                goDBCD.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atLoadServerBars2, nNumLoadServerBars2)
                ' This early exit needs all three sources to be empty.
                If nNumLoadServerBars2 = 0 And nNumCombineBars = 0 And nNumLoadServerBars1 = 0 Then
                    Return False
                End If
                ' See if we have common bars between the server bars and the combined...
                If nNumLoadServerBars2 > 0 Then
                    If nNumCombineBars > 0 Then
                        ' Main-database bars are cut at the first kept update bar, or at the first
                        ' cached bar when no update bars are kept. Continuing the example with
                        ' main bars D1..D8, searching D5 gives 4 and keeps D1..D4, for 12 bars in
                        ' all.
                        nNumLoadServerBars2 = Array.BinarySearch(atLoadServerBars2, atCombineBars(0))
                        If nNumLoadServerBars2 < 0 Then
                            nNumLoadServerBars2 = Not nNumLoadServerBars2
                        End If
                    Else
                        If nNumLoadServerBars1 > 0 Then
                            nNumLoadServerBars2 = Array.BinarySearch(atLoadServerBars2, atLoadServerBars1(0))
                            If nNumLoadServerBars2 < 0 Then
                                nNumLoadServerBars2 = Not nNumLoadServerBars2
                            End If
                        End If
                    End If
                End If
            End If

            ' Allocate DestBars and load the data...
            nNumBars = nNumLoadServerBars2 + nNumCombineBars + nNumLoadServerBars1
            ' Concatenated oldest to newest: main-database bars, then update bars, then cached
            ' bars. ApplyCorrections and the trim below depend on this ascending order.
            ReDim atBars(nNumBars - 1)
            For nIdx = 0 To nNumLoadServerBars2 - 1
                atBars(nIdx) = atLoadServerBars2(nIdx)
            Next nIdx
            For nIdx = 0 To nNumCombineBars - 1
                atBars(nNumLoadServerBars2 + nIdx) = atCombineBars(nIdx)
            Next nIdx
            For nIdx = 0 To nNumLoadServerBars1 - 1
                atBars(nNumLoadServerBars2 + nNumCombineBars + nIdx) = atLoadServerBars1(nIdx)
            Next nIdx

            If goGlobals.OmniDataSplitAdjustment OrElse tSymbol.nType = enuSymbolType.enuSymbolTypeFund Then ApplySplits(tSymbol, atBars, nNumBars)
            ' And binds tighter than OrElse. Dividends therefore apply to a stock when the
            ' dividend setting is on, or to a fund when the distribution setting is on. Splits
            ' apply to funds regardless of the split setting.
            If tSymbol.nType = enuSymbolType.enuSymbolTypeStock And goGlobals.OmniDataDividendsAdjustment OrElse tSymbol.nType = enuSymbolType.enuSymbolTypeFund And goGlobals.OmniDataDistributionsAdjustment Then ApplyDividends(tSymbol, atBars, nNumBars)
            ' Corrections run last and with Date.MinValue, so a correction dated before the first
            ' bar is still inserted at the front. Corrections can also add or remove bars, which
            ' changes nNumBars.
            ApplyCorrections(tSymbol, False, Date.MinValue, atBars, nNumBars)

            If nNumBars > nMaxNumBars Then
                nBarsToDelete = nNumBars - nMaxNumBars
                ' Trimming comes after the adjustments, so bars added by corrections count toward
                ' the limit. With 12 bars and nMaxNumBars = 10, two are dropped and bars 2..11
                ' move to 0..9.
                Array.Copy(atBars, nBarsToDelete, atBars, 0, nNumBars - nBarsToDelete)
                nNumBars = nMaxNumBars
                ReDim Preserve atBars(nNumBars - 1)
            End If

            atLoadServerBars2 = Nothing
            atLoadServerBars2 = Nothing
            atCombineBars = Nothing
            atCombineBars = Nothing
            atLoadServerBars1 = Nothing
            atLoadServerBars1 = Nothing

            Return nNumBars > 0

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Like LoadHistory but without the cached daily quote files. Update-database bars take
    ''' precedence over main-database bars from the first update date on. The main database is asked
    ''' for only nMaxNumBars minus the number of update bars. Cached adjustments are applied only
    ''' when bApplyCachedData is True. Here the dividend step runs when either the dividend or the
    ''' distribution setting is on, for any symbol type.
    ''' </summary>
    Public Function LoadSavedHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByVal bApplyCachedData As Boolean, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim atLoadServerBars() As TypeBar
            Dim atCombineBars() As TypeBar
            Dim nNumLoadServerBars As Integer
            Dim nNumCombineBars As Integer
            Dim nIdx As Integer
            Dim sFileName As String

            ' Load bars from our update data...
            Try
                goDBUpdates.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atCombineBars, nNumCombineBars)
                If nNumCombineBars > 0 Then
                    Array.Sort(atCombineBars)
                End If
            Catch ex As Exception
                sFileName = goDBUpdates.GetHistoryFileName(tSymbol)
                goDBCD.HandleDecodingException("INSLoadSave.LoadData", ex, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
            End Try

            ' Load the server bars ...
            goDBCD.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars - nNumCombineBars, atLoadServerBars, nNumLoadServerBars)
            If nNumLoadServerBars = 0 And nNumCombineBars = 0 Then
                Return False
            End If

            ' If we have overlap between both sets of bars, then the update data bars completely obsolete the server data bars...
            If nNumCombineBars > 0 And nNumLoadServerBars > 0 Then
                ' Main-database bars dated on or after the first update bar are dropped:
                ' BinarySearch's index, or its complement, becomes the new count. Example: main
                ' D1..D8 and update D6..D9 keep D1..D5, giving 9 bars.
                nNumLoadServerBars = Array.BinarySearch(atLoadServerBars, atCombineBars(0))
                If nNumLoadServerBars < 0 Then
                    nNumLoadServerBars = Not nNumLoadServerBars
                End If
            End If

            ' Allocate DestBars and load the data...
            nNumBars = nNumLoadServerBars + nNumCombineBars
            ReDim atBars(nNumBars - 1)
            For nIdx = 0 To nNumLoadServerBars - 1
                atBars(nIdx) = atLoadServerBars(nIdx)
            Next nIdx
            For nIdx = 0 To nNumCombineBars - 1
                atBars(nNumLoadServerBars + nIdx) = atCombineBars(nIdx)
            Next nIdx

            If bApplyCachedData Then
                If goGlobals.OmniDataSplitAdjustment OrElse tSymbol.nType = enuSymbolType.enuSymbolTypeFund Then ApplySplits(tSymbol, atBars, nNumBars)
                If goGlobals.OmniDataDividendsAdjustment OrElse goGlobals.OmniDataDistributionsAdjustment Then ApplyDividends(tSymbol, atBars, nNumBars)
                ApplyCorrections(tSymbol, False, Date.MinValue, atBars, nNumBars)
            End If

            atLoadServerBars = Nothing
            atLoadServerBars = Nothing
            atCombineBars = Nothing
            atCombineBars = Nothing

            Return nNumBars > 0

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest nMaxNumBars bars drawn from the full histories of both databases, with
    ''' update-database bars taking precedence. When the update history alone has at least
    ''' nMaxNumBars bars, only its newest nMaxNumBars are used and the main database is not read.
    ''' </summary>
    Public Function LoadSavedHistoryEx(ByVal tSymbol As TypeSymbol, ByVal nMaxNumBars As Integer, ByVal bApplyCachedData As Boolean, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim atLoadServerBars() As TypeBar
            Dim atCombineBars() As TypeBar
            Dim nNumLoadServerBars As Integer
            Dim nNumCombineBars As Integer
            Dim nIdx As Integer
            Dim sFileName As String
            Dim nNumBarsNotNeeded As Integer
            Dim nStartLoadServerBar As Integer

            ' Load bars from our update data...
            Try
                goDBUpdates.LoadHistory(tSymbol, atCombineBars, nNumCombineBars)
                If nNumCombineBars > 0 Then
                    Array.Sort(atCombineBars)
                End If
            Catch ex As Exception
                sFileName = goDBUpdates.GetHistoryFileName(tSymbol)
                goDBCD.HandleDecodingException("INSLoadSave.LoadData", ex, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
            End Try

            ' If we already have enought data in current data files
            ' there is no need to load server data files ...
            If nNumCombineBars >= nMaxNumBars Then
                ' Example: 15 update bars and nMaxNumBars = 10 give nNumBarsNotNeeded = 5, and the
                ' copy below takes update bars 5..14.
                nNumBarsNotNeeded = nNumCombineBars - nMaxNumBars
                nNumCombineBars = nNumCombineBars - nNumBarsNotNeeded
            Else
                ' Load the server bars ...
                goDBCD.LoadHistory(tSymbol, atLoadServerBars, nNumLoadServerBars)
                If nNumLoadServerBars = 0 And nNumCombineBars = 0 Then
                    Return False
                End If
            End If

            ' If we have overlap between both sets of bars, then the update data bars completely obsolete the server data bars...
            If nNumCombineBars > 0 And nNumLoadServerBars > 0 Then
                nNumLoadServerBars = Array.BinarySearch(atLoadServerBars, atCombineBars(0))
                If nNumLoadServerBars < 0 Then
                    nNumLoadServerBars = Not nNumLoadServerBars
                End If
                ' Max number of bars to copy starts from this index
                nStartLoadServerBar = nNumLoadServerBars - (nMaxNumBars - nNumCombineBars)
                ' Check if that index is negative, if so, then set first index to zero
                ' and set deviation to that zero, so combine starts after data server bars ...
                If nStartLoadServerBar < 0 Then
                    nStartLoadServerBar = 0
                Else
                    ' Example: nMaxNumBars = 10, update bars D20..D23 and main bars D1..D22. The
                    ' search for D20 gives 19, and the start is 19 - (10 - 4) = 13. Main bars
                    ' 13..18 (six bars) then precede the four update bars, for ten in all.
                    nNumLoadServerBars = nNumLoadServerBars - nStartLoadServerBar
                End If
            Else
                ' With no update bars, the newest nMaxNumBars main-database bars are kept: 30 bars
                ' with a limit of 10 start at index 20.
                If nNumLoadServerBars > nMaxNumBars Then
                    nStartLoadServerBar = nNumLoadServerBars - nMaxNumBars
                    nNumLoadServerBars = nNumLoadServerBars - nStartLoadServerBar
                End If
            End If

            ' Allocate DestBars and load the data...
            nNumBars = nNumLoadServerBars + nNumCombineBars
            ReDim atBars(nNumBars - 1)
            For nIdx = 0 To nNumLoadServerBars - 1
                atBars(nIdx) = atLoadServerBars(nStartLoadServerBar + nIdx)
            Next nIdx
            For nIdx = 0 To nNumCombineBars - 1
                ' nNumBarsNotNeeded is nonzero only when the update bars alone filled the limit,
                ' so the update bars are read from that offset. nStartLoadServerBar stays 0 unless
                ' set above.
                atBars(nNumLoadServerBars + nIdx) = atCombineBars(nNumBarsNotNeeded + nIdx)
            Next nIdx

            If bApplyCachedData Then
                If goGlobals.OmniDataSplitAdjustment OrElse tSymbol.nType = enuSymbolType.enuSymbolTypeFund Then ApplySplits(tSymbol, atBars, nNumBars)
                If goGlobals.OmniDataDividendsAdjustment OrElse goGlobals.OmniDataDistributionsAdjustment Then ApplyDividends(tSymbol, atBars, nNumBars)
                ApplyCorrections(tSymbol, False, Date.MinValue, atBars, nNumBars)
            End If

            atLoadServerBars = Nothing
            atLoadServerBars = Nothing
            atCombineBars = Nothing
            atCombineBars = Nothing

            Return nNumBars > 0

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Builds bars for one symbol from the cached daily quote files: one bar per file that holds
    ''' the symbol, dated by the file's key. The type's cache is loaded first if missing. Files are
    ''' walked in ascending date order. The walk stops at the first file that holds the symbol and
    ''' is dated after dEndDate. Only the newest nMaxNumBars bars are kept; with 8 bars and a limit
    ''' of 5, bars 3..7 move to 0..4.
    ''' </summary>
    Public Function LoadCachedHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim lstData As SortedList
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData
            Dim oSymQuote As CSymbolQuote

            If Not moListCachedTypes.Contains(nType) Then
                LoadAllDataFiles("US", nType)
            End If

            oData = CType(moListCachedTypes(nType), CCachedData)
            ' Sized for the case where the symbol appears in every file. nNumBars counts the slots
            ' actually filled.
            ReDim atBars(oData.QuoteFiles.Count - 1)
            nNumBars = 0
            For nIdx = 0 To oData.QuoteFiles.Count - 1
                lstData = CType(oData.QuoteFiles.GetByIndex(nIdx), CCachedFile).Data
                oSymQuote = CType(lstData(tSymbol.sSymbol), CSymbolQuote)
                If oSymQuote IsNot Nothing Then
                    ' The date goes into the next slot before the end-date test. When the test
                    ' exits, nNumBars is not advanced, so that slot lies outside the returned
                    ' count.
                    atBars(nNumBars).dDate = CType(oData.QuoteFiles.GetKey(nIdx), Date)
                    If atBars(nNumBars).dDate > dEndDate Then
                        Exit For
                    End If
                    atBars(nNumBars).tQuote = oSymQuote.tQuote
                    nNumBars += 1
                End If
            Next nIdx

            ' When no trimming is needed the array can be longer than nNumBars, so callers must go
            ' by nNumBars.
            If nNumBars > nMaxNumBars Then
                Array.Copy(atBars, nNumBars - nMaxNumBars, atBars, 0, nMaxNumBars)
                nNumBars = nMaxNumBars
                ReDim Preserve atBars(nNumBars - 1)
            End If

            Return nNumBars > 0

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Adjusts parallel price and volume arrays for every cached split of the symbol, across all
    ''' split files, with one AdjustForSplit call per split record. Nothing changes when nNumRec is
    ''' 0 or the symbol's type has no cache entry; this method does not load the cache.
    ''' </summary>
    Public Sub ApplySplits(ByVal tSymbol As TypeSymbol, ByVal nNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData
            Dim oSplits As CSymbolSplit
            Dim lstData As SortedList
            Dim dDate As Date

            If nNumRec = 0 Then
                Exit Sub
            End If

            oData = CType(moListCachedTypes(nType), CCachedData)
            If oData Is Nothing Then
                Exit Sub
            End If

            For nIdx = 0 To oData.SplitFiles.Count - 1
                lstData = CType(oData.SplitFiles.GetByIndex(nIdx), CCachedFile).Data
                oSplits = CType(lstData(tSymbol.sSymbol), CSymbolSplit)
                dDate = CType(oData.SplitFiles.GetKey(nIdx), Date)
                If oSplits IsNot Nothing Then
                    For nSplitIdx As Integer = 0 To oSplits.nNumSplits - 1
                        modSplitUtils.AdjustForSplit(adDate, afOpen, afHigh, afLow, afClose, afVolume, nNumRec, oSplits.atSplits(nSplitIdx).dDate, oSplits.atSplits(nSplitIdx).fRatio, False, False)
                    Next nSplitIdx
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the array overload but works on TypeBar values, and passes the symbol type on to
    ''' AdjustForSplit. The three history loaders call it before dividends and corrections.
    ''' </summary>
    Public Sub ApplySplits(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim nIdx As Integer
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData
            Dim oSplits As CSymbolSplit
            Dim lstData As SortedList
            Dim dDate As Date

            If nNumBars = 0 Then
                Exit Sub
            End If

            oData = CType(moListCachedTypes(nType), CCachedData)
            If oData Is Nothing Then
                Exit Sub
            End If

            For nIdx = 0 To oData.SplitFiles.Count - 1
                lstData = CType(oData.SplitFiles.GetByIndex(nIdx), CCachedFile).Data
                oSplits = CType(lstData(tSymbol.sSymbol), CSymbolSplit)
                dDate = CType(oData.SplitFiles.GetKey(nIdx), Date)
                If oSplits IsNot Nothing Then
                    For nSplitIdx As Integer = 0 To oSplits.nNumSplits - 1
                        modSplitUtils.AdjustForSplit(atBars, 0, nNumBars, oSplits.atSplits(nSplitIdx).dDate, oSplits.atSplits(nSplitIdx).fRatio, False, False, tSymbol.nType)
                    Next nSplitIdx
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Applies every cached dividend of the symbol through AdjustForSplit with the dividend flag
    ''' set. Before each is applied, its ratio is multiplied by the ratio of every cached split
    ''' dated strictly after it, across all split files. Example: a dividend on D5 with ratio r and
    ''' splits on D3 (ratio 3) and D8 (ratio 2) is applied with r × 2. The D3 split is ignored
    ''' because it precedes the dividend.
    ''' </summary>
    Public Sub ApplyDividends(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim nIdx As Integer
            Dim nSplitIdx As Integer, nOtherDivIdx As Integer
            Dim fRatio As Single
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData
            Dim oDividends As CSymbolSplit, oSplits As CSymbolSplit
            Dim lstData As SortedList, lstSplitData As SortedList

            If nNumBars = 0 Then
                Exit Sub
            End If

            oData = CType(moListCachedTypes(nType), CCachedData)
            If oData Is Nothing Then
                Exit Sub
            End If

            For nIdx = 0 To oData.DividendFiles.Count - 1
                lstData = CType(oData.DividendFiles.GetByIndex(nIdx), CCachedFile).Data
                oDividends = CType(lstData(tSymbol.sSymbol), CSymbolSplit)
                If oDividends IsNot Nothing Then
                    For nDivIdx As Integer = 0 To oDividends.nNumSplits - 1
                        fRatio = oDividends.atSplits(nDivIdx).fRatio
                        For nOtherDivIdx = 0 To oData.SplitFiles.Count - 1
                            lstSplitData = CType(oData.SplitFiles.GetByIndex(nOtherDivIdx), CCachedFile).Data
                            ' ContainsKey skips split files that do not mention the symbol, which
                            ' would otherwise yield a Nothing record here.
                            If lstSplitData.ContainsKey(tSymbol.sSymbol) Then
                                oSplits = CType(lstSplitData(tSymbol.sSymbol), CSymbolSplit)
                                For nSplitIdx = 0 To oSplits.nNumSplits - 1
                                    If oDividends.atSplits(nDivIdx).dDate < oSplits.atSplits(nSplitIdx).dDate Then
                                        fRatio = fRatio * oSplits.atSplits(nSplitIdx).fRatio
                                    End If
                                Next nSplitIdx
                            End If
                        Next nOtherDivIdx
                        modSplitUtils.AdjustForSplit(atBars, 0, nNumBars, oDividends.atSplits(nDivIdx).dDate, fRatio, True, False, tSymbol.nType)
                    Next nDivIdx
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Overlays the symbol's cached corrections (regular or cache, chosen by bCacheCorr) on an
    ''' ascending bar array, resizing it as needed. An empty correction quote deletes the bar for
    ''' its date. A non-empty one replaces that bar, or inserts it at its sorted position when
    ''' missing. A missing bar that would go at the very front is inserted only if the correction
    ''' date is on or after dMinDate. After a bar is placed, following bars with the same calendar
    ''' date are overwritten too.
    ''' </summary>
    Public Sub ApplyCorrections(ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByVal dMinDate As Date, ByRef atBars() As TypeBar, ByRef nNumBars As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            Dim nIdx As Integer
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tSymbol.nType)
            Dim oData As CCachedData
            Dim oCorrections As CSymbolCorrection
            Dim lstData As SortedList
            Dim lstCorr As SortedList
            Dim nNewBar As Integer

            oData = CType(moListCachedTypes(nType), CCachedData)
            If oData Is Nothing Then
                Exit Sub
            End If


            If bCacheCorr Then
                lstCorr = oData.CacheCorrectionFiles
            Else
                lstCorr = oData.CorrectionFiles
            End If

            For nIdx = 0 To lstCorr.Count - 1
                lstData = CType(lstCorr.GetByIndex(nIdx), CCachedFile).Data
                oCorrections = CType(lstData(tSymbol.sSymbol), CSymbolCorrection)
                If oCorrections IsNot Nothing Then
                    For nCorrIdx As Integer = 0 To oCorrections.nNumCorrections - 1
                        ' BinarySearch yields the matching index, or the complement of the
                        ' insertion point. Example: bars D1, D2, D4 and a correction for D3 give
                        ' Not 2. After Not, the array grows to four, D4 shifts to index 3, and D3
                        ' is written at 2.
                        nNewBar = Array.BinarySearch(atBars, oCorrections.atCorrections(nCorrIdx).tBar.dDate)
                        ' Emptiness is judged with the price type derived from the symbol's type.
                        If oCorrections.atCorrections(nCorrIdx).tBar.tQuote.IsEmpty(SymbolTypeToPriceType(tSymbol.nType)) Then
                            If nNewBar >= 0 Then
                                ' Deleting shifts the tail left by one and shrinks the array;
                                ' deleting the only bar leaves an empty array.
                                Array.Copy(atBars, nNewBar + 1, atBars, nNewBar, nNumBars - nNewBar - 1)
                                nNumBars -= 1
                                ' -1 skips the write-back step below after a deletion.
                                nNewBar = -1
                                ReDim Preserve atBars(nNumBars - 1)
                            End If
                        Else
                            If nNewBar < 0 Then
                                nNewBar = Not nNewBar
                                ' An insertion point of 0 means the correction predates every bar,
                                ' and dMinDate decides whether it extends the series backwards.
                                ' Date.MinValue, which LoadHistory passes, allows every such
                                ' insertion.
                                If nNewBar <= 0 Then
                                    If oCorrections.atCorrections(nCorrIdx).tBar.dDate >= dMinDate Then
                                        nNewBar = 0
                                    Else
                                        nNewBar = -1
                                    End If
                                End If
                                If nNewBar >= 0 Then
                                    ' Growing by one and then shifting the tail right opens a slot
                                    ' at nNewBar.
                                    ReDim Preserve atBars(nNumBars)
                                    Array.Copy(atBars, nNewBar, atBars, nNewBar + 1, nNumBars - nNewBar)
                                    nNumBars += 1
                                End If
                            End If
                        End If
                        If nNewBar >= 0 Then
                            atBars(nNewBar) = oCorrections.atCorrections(nCorrIdx).tBar
                            nNewBar += 1
                            ' Later bars sharing the correction's calendar date receive the same
                            ' corrected bar.
                            While nNewBar < nNumBars AndAlso atBars(nNewBar).dDate.Date = oCorrections.atCorrections(nCorrIdx).tBar.dDate
                                atBars(nNewBar) = oCorrections.atCorrections(nCorrIdx).tBar
                                nNewBar += 1
                            End While
                        End If
                    Next nCorrIdx
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Array form of ApplyCorrections: it converts the parallel arrays to TypeBar values, applies
    ''' the corrections, then writes the result back. All arrays are ByRef because insertions and
    ''' deletions change their length and nNumBars.
    ''' </summary>
    Public Sub ApplyCorrections(ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByVal dMinDate As Date, ByRef nNumBars As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim atBars() As TypeBar
            ConvertArraysToBars(adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumBars, atBars)
            ApplyCorrections(tSymbol, bCacheCorr, dMinDate, atBars, nNumBars)
            ConvertBarsToArrays(atBars, nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

        Catch ex As Exception When _
                FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Returns history info for a symbol from the main database, extended with the cached daily
    ''' quotes. When the main database does not know the symbol, each type in goDBCD.SymbolTypes is
    ''' tried against the cache in order. The first type with cached quotes wins, and that type is
    ''' left in tInfo.tSymbol.nType. An empty or Nothing symbol returns False without touching
    ''' tInfo.
    ''' </summary>
    Public Function GetSymbolInfo(ByVal sCountry As String, ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            If sSymbol Is Nothing OrElse sSymbol.Length = 0 Then
                Return False
            End If

            If Not goDBCD.GetSymbolInfo(sCountry, sSymbol, tInfo) Then
                Dim bFoundSymbol As Boolean
                tInfo.tSymbol.sSymbol = sSymbol
                tInfo.tSymbol.sCountry = sCountry
                For nSymbolTypeIdx As Integer = 0 To goDBCD.SymbolTypes.Length - 1
                    tInfo.tSymbol.nType = goDBCD.SymbolTypes(nSymbolTypeIdx)
                    If GetCachedInfo(tInfo) Then
                        bFoundSymbol = True
                        Exit For
                    End If
                Next nSymbolTypeIdx
                If Not bFoundSymbol Then
                    Return False
                End If
                Return True
            Else
                ' The cache lookup's result is ignored here. Where the cache holds quotes, its
                ' values still overwrite the last bar, previous close and end date returned by the
                ' main database.
                GetCachedInfo(tInfo)
                Return True
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetSymbolInfo, except that the main-database lookup uses GetSymbolInfoDirect.
    ''' </summary>
    Public Function GetSymbolInfoDirect(ByVal sCountry As String, ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            If sSymbol Is Nothing OrElse sSymbol.Length = 0 Then
                Return False
            End If

            If Not goDBCD.GetSymbolInfoDirect(sCountry, sSymbol, tInfo) Then
                Dim bFoundSymbol As Boolean
                tInfo.tSymbol.sSymbol = sSymbol
                tInfo.tSymbol.sCountry = sCountry
                For nSymbolTypeIdx As Integer = 0 To goDBCD.SymbolTypes.Length - 1
                    tInfo.tSymbol.nType = goDBCD.SymbolTypes(nSymbolTypeIdx)
                    If GetCachedInfo(tInfo) Then
                        bFoundSymbol = True
                        Exit For
                    End If
                Next nSymbolTypeIdx
                If Not bFoundSymbol Then
                    Return False
                End If
                Return True
            Else
                GetCachedInfo(tInfo)
                Return True
            End If

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try

    End Function


    ''' <summary>
    ''' Fills tInfo from the cached daily quote files of the symbol's type, loading that cache if
    ''' needed. Dates are walked in ascending order. Each file holding the symbol sets tLastBar and
    ''' dEndDate, and the previous hit's close becomes fPrevClose. dStartDate takes the first hit's
    ''' date only if it was on or before 1/1/1900 beforehand. Example: hits on D1, D2, D3 with
    ''' closes c1, c2, c3 give tLastBar from D3, fPrevClose = c2, dEndDate = D3.
    ''' </summary>
    Public Function GetCachedInfo(ByRef tInfo As TypeHistoryInfo) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim lstData As SortedList
            Dim nType As ZenveLor.enuSymbolType = SymbolTypeToFileType(tInfo.tSymbol.nType)
            Dim oData As CCachedData
            Dim oSymQuote As CSymbolQuote
            Dim fPrevClose As Single

            If Not moListCachedTypes.Contains(nType) Then
                LoadAllDataFiles("US", nType)
            End If

            oData = CType(moListCachedTypes(nType), CCachedData)

            GetCachedInfo = False
            ' Single.MinValue marks that no previous hit exists yet, so with a single hit
            ' fPrevClose keeps whatever tInfo held.
            fPrevClose = Single.MinValue
            For nIdx = 0 To oData.QuoteFiles.Count - 1
                lstData = CType(oData.QuoteFiles.GetByIndex(nIdx), CCachedFile).Data
                oSymQuote = CType(lstData(tInfo.tSymbol.sSymbol), CSymbolQuote)
                If oSymQuote IsNot Nothing Then
                    If tInfo.dStartDate <= #1/1/1900# Then
                        tInfo.dStartDate = CType(oData.QuoteFiles.GetKey(nIdx), Date)
                    End If
                    tInfo.tLastBar = oSymQuote.tQuote
                    If fPrevClose <> Single.MinValue Then
                        tInfo.fPrevClose = fPrevClose
                    End If
                    fPrevClose = tInfo.tLastBar.fClose
                    tInfo.dEndDate = CType(oData.QuoteFiles.GetKey(nIdx), Date)
                    GetCachedInfo = True
                End If
            Next nIdx

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Removes from a date-keyed file list every key absent as a dFileDate among the first
    ''' nNumFiles entries of atFileInfo. Keys are collected first and removed afterwards, because
    ''' removing while walking by index would shift the remaining indexes and skip entries. The cost
    ''' is the list size times nNumFiles.
    ''' </summary>
    Public Sub CleanupNotFoundFiles(ByVal oListFiles As SortedList, ByVal atFileInfo() As TypeFileInfo, ByVal nNumFiles As Integer)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            ' Sized for every key being stale; nNumKeys counts the slots used.
            Dim aoKeys(oListFiles.Count - 1) As Object
            Dim bFound As Boolean
            Dim dKey As Date
            Dim nIdx As Integer
            Dim nFileIdx As Integer
            Dim nNumKeys As Integer

            For nIdx = 0 To oListFiles.Count - 1
                dKey = CType(oListFiles.GetKey(nIdx), Date)
                bFound = False
                For nFileIdx = 0 To nNumFiles - 1
                    If atFileInfo(nFileIdx).dFileDate = dKey Then
                        bFound = True
                        Exit For
                    End If
                Next nFileIdx
                If Not bFound Then
                    aoKeys(nNumKeys) = dKey
                    nNumKeys += 1
                End If
            Next nIdx

            For nIdx = 0 To nNumKeys - 1
                oListFiles.Remove(aoKeys(nIdx))
            Next nIdx

        Catch ex As Exception When _
           FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Applies every split or dividend record of one split file to the matching symbol's
    ''' corrections in one correction file. The non-short-circuit Or runs the call for each record
    ''' even after an earlier one reported a change. Returns False when either list is Nothing.
    ''' </summary>
    Public Function ApplySplitsToCorrectionsData(ByVal colSplits As SortedList, ByVal dSplitsDate As Date, ByVal bDividends As Boolean, ByVal colCorrData As SortedList, ByVal dCorrDate As Date) As Boolean
        Dim nSub As Integer
        Dim bChanged As Boolean
        Dim sStack As String = String.Empty

        Try

            If colCorrData Is Nothing OrElse colSplits Is Nothing Then Return False

            ' Each value is one symbol's split record, and its symbol selects the correction
            ' record to adjust.
            For Each oSplit As CSymbolSplit In colSplits.Values
                bChanged = bChanged Or ApplySplitToCorrectionsData(oSplit, dSplitsDate, bDividends, colCorrData, dCorrDate)
            Next oSplit

            Return bChanged

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Adjusts each non-empty correction of the split's symbol once per split entry, but only when
    ''' the split file's date is later than the correction file's date. The individual split dates
    ''' inside oSplit are not compared. Example: a split file dated D10 with two entries adjusts
    ''' every non-empty correction in a file dated D7 twice, and none in a file dated D12. Returns
    ''' True if anything was adjusted.
    ''' </summary>
    Public Function ApplySplitToCorrectionsData(ByVal oSplit As CSymbolSplit, ByVal dSplitsDate As Date, ByVal bDividends As Boolean, ByVal colCorrData As SortedList, ByVal dCorrDate As Date) As Boolean
        Dim nSub As Integer
        Dim bChanged As Boolean
        Dim sStack As String = String.Empty

        Try
            Dim nCorrIdx As Integer, nSplitIdx As Integer
            Dim oCorr As CSymbolCorrection = CType(colCorrData(oSplit.tSymbol.sSymbol), CSymbolCorrection)

            If oCorr Is Nothing OrElse oCorr.nNumCorrections = 0 Then
                Return False
            End If

            For nSplitIdx = 0 To oSplit.nNumSplits - 1
                For nCorrIdx = 0 To oCorr.nNumCorrections - 1
                    If (Not oCorr.atCorrections(nCorrIdx).tBar.tQuote.IsEmpty(SymbolTypeToPriceType(oSplit.tSymbol.nType))) AndAlso (dSplitsDate > dCorrDate) Then
                        modSplitUtils.AdjustForSplit(oCorr.atCorrections(nCorrIdx).tBar.tQuote, oSplit.atSplits(nSplitIdx).fRatio, bDividends, False)
                        bChanged = True
                    End If
                Next nCorrIdx
            Next nSplitIdx

            Return bChanged

        Catch ex As Exception When _
            FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function

    ''' <summary>
    ''' Pairs every split file with every correction file and applies the split records to the
    ''' corrections. The function name holds the accumulated result, combined with a
    ''' non-short-circuit Or so every pair is processed. Corrections change in memory only; this
    ''' routine saves nothing itself.
    ''' </summary>
    Private Function ApplySplitsFilesToCorrectionsFiles(ByVal colSplitFiles As SortedList, ByVal colCorrFiles As SortedList, ByVal bDividends As Boolean) As Boolean
        Dim oSF As CCachedFile
        Dim oCF As CCachedFile

        For Each oSF In colSplitFiles.Values
            For Each oCF In colCorrFiles.Values
                ApplySplitsFilesToCorrectionsFiles = ApplySplitsFilesToCorrectionsFiles Or ApplySplitsToCorrectionsData(oSF.Data, oSF.FileDate, bDividends, oCF.Data, oCF.FileDate)
            Next oCF
        Next oSF

    End Function

    ''' <summary>
    ''' Merges two date-ordered bar arrays like a merge step; on equal dates the bar from atBars1 is
    ''' kept and the one from atBars2 is skipped. Example: atBars1 D1, D3 and atBars2 D2, D3, D4
    ''' give D1, D2, D3 (from atBars1), D4. That is four bars, so the output shrinks from its
    ''' initial five slots. Returns False when both inputs are empty.
    ''' </summary>
    Public Function CombineBars(ByVal atBars1() As TypeBar, ByVal nNumBars1 As Integer, ByVal atBars2() As TypeBar, ByVal nNumBars2 As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim nBar1 As Integer
            Dim nBar2 As Integer
            Dim nCompare As Integer

            nNumBars = 0
            ' Sized for the case with no shared dates, and shrunk at the end when duplicates were
            ' dropped.
            ReDim atBars(nNumBars1 + nNumBars2 - 1)

            While nBar1 < nNumBars1 And nBar2 < nNumBars2
                nCompare = CompareDates(atBars1(nBar1).dDate, atBars2(nBar2).dDate)
                If nCompare = 0 Then
                    atBars(nNumBars) = atBars1(nBar1)
                    nBar1 += 1
                    nBar2 += 1
                    nNumBars += 1
                ElseIf nCompare < 0 Then
                    atBars(nNumBars) = atBars1(nBar1)
                    nBar1 += 1
                    nNumBars += 1
                Else
                    atBars(nNumBars) = atBars2(nBar2)
                    nBar2 += 1
                    nNumBars += 1
                End If
            End While

            While nBar1 < nNumBars1
                atBars(nNumBars) = atBars1(nBar1)
                nBar1 += 1
                nNumBars += 1
            End While

            While nBar2 < nNumBars2
                atBars(nNumBars) = atBars2(nBar2)
                nBar2 += 1
                nNumBars += 1
            End While

            If nNumBars <> nNumBars1 + nNumBars2 Then
                ReDim Preserve atBars(nNumBars - 1)
            End If

            Return nNumBars > 0

        Catch ex As Exception When _
                FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Function


    ''' <summary>
    ''' Closes the objects held open on a symbols database: the client database's objects, the
    ''' symbol list manager's database objects when bLists is True, and the OmniScans control's
    ''' database. Each part is skipped when its object is Nothing. CompactDatabase calls this before
    ''' compacting, and AcquireDatabase reopens the same parts.
    ''' </summary>
    Public Sub ReleaseDatabase(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bLists As Boolean)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim oDB As CClientDatabase

            oDB = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
            If oDB IsNot Nothing Then oDB.ReleaseObjects()
            If bLists AndAlso goSymbolListManager IsNot Nothing Then goSymbolListManager.ReleaseDatabaseObjects()
            If gctlOmniScans IsNot Nothing Then gctlOmniScans.ReleaseDatabase()

        Catch ex As Exception When _
           FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of ReleaseDatabase: it reopens the same three parts in the same order, skipping
    ''' any that is Nothing.
    ''' </summary>
    Public Sub AcquireDatabase(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bLists As Boolean)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try
            Dim oDB As CClientDatabase

            oDB = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
            If oDB IsNot Nothing Then oDB.OpenObjects()
            If bLists AndAlso goSymbolListManager IsNot Nothing Then goSymbolListManager.OpenDatabaseObjects()
            If gctlOmniScans IsNot Nothing Then gctlOmniScans.ReOpenDatabase()

        Catch ex As Exception When _
           FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub


    ''' <summary>
    ''' The Finally reopens the database objects even when the compaction throws. The exception then
    ''' reaches the outer filtered Catch.
    ''' </summary>
    Public Sub CompactDatabase(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType)
        Dim nSub As Integer
        Dim sStack As String = String.Empty

        Try

            ReleaseDatabase(sCountry, nSymbolType, True)
            Try
                goDBCD.CompactDatabase(sCountry, nSymbolType)
            Finally
                AcquireDatabase(sCountry, nSymbolType, True)
            End Try

        Catch ex As Exception When _
           FilterNativeException(Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed to "US", matching the per-type cache, which is loaded for "US" as well.
    ''' </summary>
    Friend Function GlobalCountry() As String
        Return "US"
    End Function

    Friend Function IsFullOmniScan() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Wraps one loaded data file: its country, symbol type, file type, and the TypeFileInfo whose
    ''' colData holds the records keyed by symbol. Data returns that SortedList itself, so callers
    ''' change records in place and then call Save to write the whole list back.
    ''' </summary>
    Private Class CCachedFile
        Private msCountry As String
        Private mnSymbolType As ZenveLor.enuSymbolType
        Private mnFileType As enuFileType
        Private mtFileInfo As TypeFileInfo

        Public Sub New(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nFileType As enuFileType, ByVal tFileInfo As TypeFileInfo)
            msCountry = sCountry
            mnSymbolType = nSymbolType
            mnFileType = nFileType
            mtFileInfo = tFileInfo
        End Sub

        Public ReadOnly Property Data() As SortedList
            Get
                Return mtFileInfo.colData
            End Get
        End Property

        Public ReadOnly Property LastUpdated() As Date
            Get
                Return mtFileInfo.dLastUpdated
            End Get
        End Property

        Public ReadOnly Property FileDate() As Date
            Get
                Return mtFileInfo.dFileDate
            End Get
        End Property

        Public ReadOnly Property Archive() As Boolean
            Get
                Return mtFileInfo.bArchive
            End Get
        End Property

        ''' <summary>
        ''' Writes with the file type, country, symbol type, date, archive and time-stamp settings
        ''' captured at load time. The target is whichever database the caller passes; in this
        ''' module that is goDBUpdates.
        ''' </summary>
        Public Sub Save(ByVal oDB As CFileDatabase)
            oDB.SaveData(mnFileType, msCountry, mnSymbolType, mtFileInfo.dFileDate, mtFileInfo.bArchive, mtFileInfo.bTimeStamps, mtFileInfo.colData)
        End Sub
    End Class

    ''' <summary>
    ''' All cached files of one symbol type, grouped by kind. Each list maps a file date to a
    ''' CCachedFile. SortedList orders by key, so every loop over these lists visits files from
    ''' oldest to newest.
    ''' </summary>
    Private Class CCachedData
        Private moListQuoteFiles As New SortedList
        Private moListCorrectionFiles As New SortedList
        Private moListCacheCorrectionFiles As New SortedList
        Private moListSplitFiles As New SortedList
        Private moListDividendFiles As New SortedList

        Public ReadOnly Property QuoteFiles() As SortedList
            Get
                Return moListQuoteFiles
            End Get
        End Property

        Public ReadOnly Property CorrectionFiles() As SortedList
            Get
                Return moListCorrectionFiles
            End Get
        End Property

        Public ReadOnly Property CacheCorrectionFiles() As SortedList
            Get
                Return moListCacheCorrectionFiles
            End Get
        End Property

        Public ReadOnly Property SplitFiles() As SortedList
            Get
                Return moListSplitFiles
            End Get
        End Property

        Public ReadOnly Property DividendFiles() As SortedList
            Get
                Return moListDividendFiles
            End Get
        End Property
    End Class

End Module
