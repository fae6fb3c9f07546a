' Keeps a registry of pattern detector objects with one settings entry each, runs the enabled
' detectors over a price series, grades and prices what they find, stores the hits in a shared
' results store, and answers queries for the latest final pattern at each strength level.
' Initialize fills the global registry and opens the classification databases. LoadSettings then
' reads the settings file, rebuilds the settings array through LoadPatternInfo and loads
' classification strengths on a worker thread, which WaitLoadSettingsDeferred can wait for.
' AnalyzePatterns uses SetupAnalysis to choose a full or incremental run per detector, then
' SetStrengths, CalculateProfitStats and AddToFinalResults, and finally saves everything and calls
' GetFinalPatterns. The registry, the security object and the manager instance are globals, and
' several calls on the results store are wrapped in SyncLock.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The two GUID strings fix the COM class and interface identities under which this class is
''' registered, so COM clients bound to them stop finding it if either is changed.
''' </summary>
<ComClass("034F285E-943F-4EB2-8980-D2D4BC538907", "B8ED67EA-0161-4C8F-BFD5-353CC69B3F81")>
Public Class CPatternManager
      ''' <summary>
      ''' Holds one row of classification data for a pattern key: how many times that key occurred
      ''' and its average profit. LoadClassificationsDoIt fills each settings entry's colStrength
      ''' with these, and SetStrengths and LoadSystemStrengths test both numbers against five
      ''' threshold pairs to grade results.
      ''' </summary>
      Friend Class CPatternStrength
        Public nHits As Integer
        Public fAvgProfit As Single

        Public Sub New(ByVal nHits As Integer, ByVal fAvgProfit As Single)

            Me.nHits = nHits
            Me.fAvgProfit = fAvgProfit

        End Sub
    End Class
#Region "Member variables"

    ''' <summary>
    ''' Relative to modAppUtils.UserAppPath. OpenBasicDatabase opens it only if the file exists, so
    ''' moBasicDB can stay Nothing for the life of the object.
    ''' </summary>
    Private Const DB_BASIC As String = "Database\Assistants.otd"
    ''' <summary>
    ''' Also relative to the user application path and opened only when present. SetupAnalysis
    ''' refuses to run library or CPRM3 detectors while this connection is missing.
    ''' </summary>
    Private Const DB_PCRM As String = "Patterns.otd"
    ''' <summary>
    ''' Table read by LoadClassificationsDoIt. ClassificationsDB writes the same table name directly
    ''' into its own query text, so renaming the table means changing both places.
    ''' </summary>
    Private Const PATTERNS_TABLE As String = "Classifications"
    Private Const INDEX_PK As String = "PrimaryKey"
    ''' <summary>
    ''' Default for mnMaxBars when the settings file has no MaxBars value. The bar cap limits how
    ''' far back analysis starts and how wide the final-pattern window can be.
    ''' </summary>
    Private Const MAXBARS As Integer = 250

    ''' <summary>
    ''' Connection to the basic classification database; Nothing when the file was absent at
    ''' Initialize. ClassificationsDB consults it first.
    ''' </summary>
    Private moBasicDB As CADOConnection
    ''' <summary>
    ''' Connection to the second classification database, consulted for CPRM3 patterns or when the
    ''' basic one has no row. Dispose closes both connections and sets them to Nothing.
    ''' </summary>
    Private moPRCMDB As CADOConnection

    ''' <summary>
    ''' Results store shared by analysis, plotting and the query methods. Symbol selection, result
    ''' saving and stats saving during AnalyzePatterns are wrapped in SyncLock on this object.
    ''' </summary>
    Private moResults As CPatternResults
    ''' <summary>
    ''' Passed to moResults and to the stats calls. When True, DeletePatternResults leaves the
    ''' symbol's stats alone.
    ''' </summary>
    Private mbMemoryDatabase As Boolean
    Private msSettingsPath As String

    Private moDisplaySettings As INSDisplaySettings
    ''' <summary>
    ''' One settings entry per registry object in gcolPatterns, in the sorted key order of that
    ''' list. LoadPatternInfo rebuilds it, AddCustomPattern appends to it and DeleteCustomPattern
    ''' removes from it. AnalyzePatterns, ValidFinalPattern and SetStrengths index into it directly.
    ''' </summary>
    Private matPatternInfo As CPatternSettings()
    ''' <summary>
    ''' False from the moment LoadSettings queues the background classification load until
    ''' LoadClassificationsDoIt finishes; WaitLoadSettingsDeferred polls it.
    ''' </summary>
    Private mbClassificationsLoaded As Boolean
    Private mnAssistantVisibility As CPatternPlotManager.enuPatternVisibility
    Private mnPatternVisibility As CPatternPlotManager.enuPatternVisibility
    ''' <summary>
    ''' Count of entries with bEnabled set. LoadPatternInfo and EditSettings recompute it and copy
    ''' it to moResults.NumPatterns; EnableCustomPattern does not change it.
    ''' </summary>
    Private mnNumPatternsEnabled As Integer
    ''' <summary>
    ''' Number of most recent bars searched for final patterns when visibility is right-edge. This
    ''' initial value also serves as the default when the settings file has no RightEdge value.
    ''' </summary>
    Private mnRightEdge As Integer = 5
    Private mnPivotTerm As enuTerm
    Private mbDisplayForming As Boolean
    Private mnAssistantTextColor As Integer
    Private mbFibonacciST As Boolean
    Private mbFibonacciMT As Boolean
    Private mbFibonacciLT As Boolean

    ''' <summary>
    ''' These minimums are loaded, handed to the CPRM3 dialog and saved back (saved only with CPRM4
    ''' authorization); no other code here reads them.
    ''' </summary>
    Private mnMinPatterns As Integer
    Private mfMinPPT As Single
    Private mfMinHR As Single
    Private mfMinAPR As Single
    Private mfMaxADD As Single
    Private mbFilterAll As Boolean

    ''' <summary>
    ''' Time stamp of the last settings change that invalidates stored results. SetupAnalysis allows
    ''' an incremental run only when a detector's stored stats are newer than this value, so moving
    ''' it forward forces full re-analysis.
    ''' </summary>
    Private mdSettingsDate As Date
    ''' <summary>
    ''' Bar cap loaded from settings, also pushed into each detector's NumBarsToRun.
    ''' </summary>
    Private mnMaxBars As Integer

#End Region

#Region "Public Interface"

    ''' <summary>
    ''' Releases the database connections, the results store and the display settings. It then
    ''' clears the global goPatternMgr only if it still points at this instance, so disposing an
    ''' older manager does not unhook a newer one.
    ''' </summary>
    Public Sub Dispose()
        Dim sSave As String = String.Empty
        Try

            If moBasicDB IsNot Nothing Then
                moBasicDB.Close()
                moBasicDB = Nothing
            End If

            If moPRCMDB IsNot Nothing Then
                moPRCMDB.Close()
                moPRCMDB = Nothing
            End If

            If moResults IsNot Nothing Then moResults.Dispose()

            If moDisplaySettings IsNot Nothing Then
                CType(moDisplaySettings, CNSDisplaySettings).Dispose()
                moDisplaySettings = Nothing
            End If

            If goPatternMgr Is Me Then
                goPatternMgr = Nothing
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            ' The When filter runs FilterNativeException before the stack unwinds, so native
            ' exception details can be captured into sSave. Exceptions for which it returns False
            ' are not caught here and reach the caller. Every public member below uses the same
            ' pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before LoadSettings. It publishes this instance as goPatternMgr, prepares
    ''' goSecurity, builds a fresh pattern registry and results store, and opens whichever
    ''' classification databases exist.
    ''' </summary>
    Public Function Initialize() As Boolean
        Dim sSave As String = String.Empty
        Try

            goPatternMgr = Me

            If goSecurity Is Nothing Then goSecurity = New CSecurity
            goSecurity.Initialize()
            ' A new list replaces any previous registry, so calling Initialize twice does not hit
            ' duplicate-key errors on Add. SortedList keeps entries ordered by key, not by the
            ' order they are added below, and matPatternInfo later follows that sorted order.
            gcolPatterns = New SortedList

            moResults = New CPatternResults
            mbMemoryDatabase = False
            moResults.MemoryDatabase = mbMemoryDatabase

            ' Built-in keys are plain class names. Custom patterns get a "class;name" key, and
            ' other methods tell the two kinds apart by the semicolon.
            gcolPatterns.Add("CyvoVio.CPatternCandle", New CyvoVio.CPatternCandle)
            gcolPatterns.Add("VTPatternsThree110.CPatternCandle3", New VTPatternsThree110.CPatternCandle3)
            gcolPatterns.Add("CyvoVio.CPatternFibonacci", New CyvoVio.CPatternFibonacci)
            gcolPatterns.Add("VTPatternsThree110.CPatternFibonacci3", New VTPatternsThree110.CPatternFibonacci3)
            gcolPatterns.Add("CyvoVio.CPatternGap", New CyvoVio.CPatternGap)
            gcolPatterns.Add("VTPatternsThree110.CPatternGap3", New VTPatternsThree110.CPatternGap3)
            gcolPatterns.Add("CyvoVio.CPatternSaucer", New CyvoVio.CPatternSaucer)
            gcolPatterns.Add("VTPatternsThree110.CPatternSaucer3", New VTPatternsThree110.CPatternSaucer3)
            gcolPatterns.Add("CyvoVio.CPatternVolume", New CyvoVio.CPatternVolume)
            gcolPatterns.Add("VTPatternsThree110.CPatternVolume3", New VTPatternsThree110.CPatternVolume3)
            gcolPatterns.Add("CyvoVio.CPatternSupportResistance", New CyvoVio.CPatternSupportResistance)
            gcolPatterns.Add("VTPatternsThree110.CPatternSupportResistance3", New VTPatternsThree110.CPatternSupportResistance3)
            gcolPatterns.Add("CyvoVio.CPatternConsolidations", New CyvoVio.CPatternConsolidations)
            gcolPatterns.Add("VTPatternsThree110.CPatternConsolidations3", New VTPatternsThree110.CPatternConsolidations3)
            gcolPatterns.Add("CyvoVio.CPatternTrendlines", New CyvoVio.CPatternTrendlines)
            gcolPatterns.Add("VTPatternsThree110.CPatternTrendlines3", New VTPatternsThree110.CPatternTrendlines3)

            ' These six detectors are registered only with CPRM4 authorization, so the registry
            ' size and every index into it depend on the authorization state at Initialize.
            If goSecurity.AuthorizedCPRM4() Then
                gcolPatterns.Add("VTPatternsFour110.CPatternHeadShoulders", New VTPatternsFour110.CPatternHeadShoulders)
                gcolPatterns.Add("VTPatternsFour110.CPatternTopBottom", New VTPatternsFour110.CPatternTopBottom)
                gcolPatterns.Add("VTPatternsFour110.CPatternCupHandle", New VTPatternsFour110.CPatternCupHandle)
                gcolPatterns.Add("VTPatternsFour110.CPatternChannels", New VTPatternsFour110.CPatternChannels)
                gcolPatterns.Add("VTPatternsFour110.CPatternScallops", New VTPatternsFour110.CPatternScallops)
                gcolPatterns.Add("VTPatternsFour110.CPatternRanges", New VTPatternsFour110.CPatternRanges)
            End If

            ' Both openers do nothing when their file is missing; the connection field then stays
            ' Nothing and later lookups skip that source.
            OpenBasicDatabase()
            OpenPCRMDatabase()

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            ' A logged exception ends the function without a Return, so Initialize then returns
            ' False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Sets the enabled flag of the settings entry located by CPatternUtils.PatternIndex. The
    ''' enabled count and moResults.NumPatterns are not refreshed here; they change only in
    ''' EditSettings and LoadPatternInfo.
    ''' </summary>
    Public Function EnableCustomPattern(sPatternID As String, bEnable As Boolean) As Boolean

        Dim sSave As String = String.Empty
        Try

            Dim nIndex As Integer = CPatternUtils.PatternIndex(matPatternInfo, sPatternID)
            matPatternInfo(nIndex).bEnabled = bEnable
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Registers a custom detector under the key sPatternClass &amp; ";" &amp; its CustomName and
    ''' appends a matching settings entry. Returns False without changes when that key is already
    ''' registered, e.g. a second detector of the same class with the same custom name.
    ''' </summary>
    Public Function AddCustomPattern(sPatternClass As String, oPattern As CPatternBase) As Boolean

        Dim sSave As String = String.Empty
        Try

            Dim tSettings As CPatternSettings

            If gcolPatterns.Contains(sPatternClass & ";" & oPattern.CustomName) Then
                Return False
            End If

            gcolPatterns.Add(sPatternClass & ";" & oPattern.CustomName, oPattern)

            If matPatternInfo Is Nothing Then
                ' ReDim to upper bound 0 on a missing array creates one slot. ReDim Preserve to
                ' the current Length adds exactly one slot at the end, e.g. 22 entries become 23
                ' and the new one is index 22.
                ReDim matPatternInfo(0)
            Else
                ReDim Preserve matPatternInfo(matPatternInfo.Length)
            End If
            ' The entry's plottable is the passed object itself, with the class string as ProgID
            ' so LoadPatternInfo and EditSettings can rebuild the same key later. When
            ' LoadPatternInfo calls this method, the array appended to here is replaced right
            ' afterwards by its full rebuild.
            tSettings = New CPatternSettings
            tSettings.bCustom = True
            tSettings.bCPRM3 = True

            tSettings.oPlotInfo = New CPlotTemplate(enuPlotType.enuPlotTypePatterns)
            tSettings.oPlotInfo.Plottable = oPattern
            tSettings.oPlotInfo.ProgID = sPatternClass

            matPatternInfo(matPatternInfo.Length - 1) = tSettings

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same key form as AddCustomPattern, so the answer depends on the object's current
    ''' CustomName.
    ''' </summary>
    Public Function ContainsCustomPattern(sPatternClass As String, oPattern As CPatternBase) As Boolean

        Dim sSave As String = String.Empty
        Try

            Return gcolPatterns.Contains(sPatternClass & ";" & oPattern.CustomName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Removes a custom detector from the registry and its settings entry from matPatternInfo. The
    ''' registry key is built from oPattern.ToString, so it only matches when that yields the same
    ''' class string given to AddCustomPattern. Returns True once the registry entry is gone, even
    ''' when no settings entry matched the custom name.
    ''' </summary>
    Public Function DeleteCustomPattern(oPattern As CPatternBase) As Boolean

        Dim sSave As String = String.Empty
        Dim x As Integer
        Try

            If gcolPatterns.Contains(oPattern.ToString & ";" & oPattern.CustomName) Then
                gcolPatterns.Remove(oPattern.ToString & ";" & oPattern.CustomName)

                Dim nIndex As Integer = CPatternUtils.PatternIndex(matPatternInfo, oPattern.CustomName)
                If nIndex >= 0 Then

                    ' Shifts every later entry down one place, then drops the last slot. Example:
                    ' five entries and nIndex 2 copy 3 to 2 and 4 to 3, and ReDim Preserve to 3
                    ' leaves four entries; a single-entry array becomes empty because the upper
                    ' bound is -1.
                    For x = nIndex To matPatternInfo.Length - 2
                        matPatternInfo(x) = matPatternInfo(x + 1)
                    Next x

                    ReDim Preserve matPatternInfo(matPatternInfo.Length - 2)

                End If

                Return True

            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Renames a custom detector: it finds the first registry object whose CustomName matches
    ''' sOldName exactly (the comparison is case-sensitive), removes its key, sets the new name and
    ''' re-adds it through AddCustomPattern, whose result is returned. Objects with a matching name
    ''' but no semicolon in their key are built-ins and are passed over. AddCustomPattern also
    ''' appends a new settings entry for the renamed object.
    ''' </summary>
    Public Function EditCustomName(sOldName As String, sNewName As String) As Boolean

        Dim sSave As String = String.Empty
        Try

            Dim x As Integer
            Dim oPattern As CPatternBase
            Dim sKey As String, sClass As String

            For x = 0 To gcolPatterns.Count - 1
                If String.Compare(CType(gcolPatterns(gcolPatterns.GetKey(x)), CPatternBase).CustomName, sOldName, False) = 0 Then
                    oPattern = gcolPatterns(gcolPatterns.GetKey(x))
                    sKey = gcolPatterns.GetKey(x)
                    If sKey.IndexOf(";") >= 0 Then
                        sClass = Left(sKey, sKey.IndexOf(";"))
                        ' The old key must go before re-adding, because the key embeds the name.
                        ' Returning right after also avoids continuing a loop over a list whose
                        ' indices just shifted.
                        gcolPatterns.RemoveAt(x)
                        oPattern.CustomName = sNewName
                        Return AddCustomPattern(sClass, oPattern)
                    End If
                End If
            Next x

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs each enabled, authorized detector over the series in oDP, grades and prices what it
    ''' finds, stores everything in moResults, and then fills oPatternInfo with the most recent
    ''' final patterns. Requires Initialize and LoadSettings first, since matPatternInfo is indexed
    ''' directly. sProfileName is not used in the body.
    ''' </summary>
    Public Sub AnalyzePatterns(sProfileName As String, ByVal oDP As CNSDPBase, _
                                ByVal oIndicatorLib As CIndicatorLibBase, oPatternInfo As CPatternInfo)

        Dim sSave As String = String.Empty
        Try

            Dim x As Integer, tPattern As CPatternBase
            Dim atPriorResults() As CPatternBase.TypePatternResult
            Dim atResults() As CPatternBase.TypePatternResult
            Dim atFinalResults() As CPatternBase.TypePatternResult
            Dim sPattern As String, bInitializedResults As Boolean
            Dim nFromRec As Integer, nStartRec As Integer

            ' If there are no patterns enabled, then no need to process any patterns.
            If mnNumPatternsEnabled = 0 AndAlso Not goSecurity.AuthorizedCPRM5() Then
                ' With CPRM5 authorization the loop still runs when the enabled count is zero, so
                ' custom patterns can still be analysed.
                Return
            ElseIf moBasicDB Is Nothing And moPRCMDB Is Nothing Then
                ' Neither classification database was found, so there is nothing to grade results
                ' against.
                Return

            ElseIf oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return

                ' Find the record after which to process patterns.  Consider the maximum
                ' number of fractals to keep in the pattern manager's copy.
            Else
                ' nFromRec is the oldest bar whose results are kept for detectors that reuse prior
                ' results. Example: 400 bars and mnMaxBars 250 give 400 - 1 - 250 = 149, so stored
                ' results formed before bar 149's date are discarded below.
                nFromRec = 0
                If oDP.NumRec - 1 > mnMaxBars Then
                    nFromRec = oDP.NumRec - 1 - mnMaxBars
                End If
            End If

            ' The symbol index chosen here tells moResults which symbol the later loads, deletes
            ' and saves refer to.
            SyncLock moResults
                moResults.SymbolIndex = moResults.GetSymbolIndex(oDP.Symbol, oDP.Country, oDP.Exchange, _
                                                                 oDP.SymbolType, oDP.Periodicity, oDP.Compression)
            End SyncLock

            Dim sPeriod As String = oDP.Period.DescriptionTL

            For x = 0 To matPatternInfo.Length - 1

                ' Lets queued UI work run between detectors during a long analysis. The progress
                ' text below shows x over the registry count, e.g. entry 10 of 22 shows 45%.
                goProcess.DoEvents(True)
                tPattern = matPatternInfo(x).Pattern

                ' A detector runs in only two cases: it is CPRM3 and CPRM3 is authorized, or it is
                ' not CPRM3, CPRM3 is not authorized and its library is authorized. Holding CPRM3
                ' authorization therefore skips every non-CPRM3 detector.
                If Not matPatternInfo(x).bEnabled Then Continue For

                ' Check if the profile contains this pattern.
                If tPattern.CPRM3 AndAlso goSecurity.AuthorizedCPRM3() Then
                ElseIf tPattern.CPRM3 = False AndAlso goSecurity.AuthorizedCPRM3() = False AndAlso _
                        goSecurity.AuthorizedSystem(CType(tPattern, CPlottableBase).LibraryID) Then
                    ' Standard system, non CPRM.
                Else
                    Continue For
                End If

                ' Results and stats are keyed by this name: the custom name for custom entries,
                ' the UniqueID otherwise. IIf evaluates both branches before choosing.
                sPattern = IIf(matPatternInfo(x).bCustom, matPatternInfo(x).Pattern.CustomName, tPattern.UniqueID)
                If matPatternInfo(x).bCustom Then tPattern.SystemRun = True

                ' Locking the detector keeps two analyses from driving the same object at once;
                ' setup, detection, grading and stats saving all happen inside the lock.
                SyncLock tPattern
                    ' When SetupAnalysis returns True the detector is run from nStartRec;
                    ' otherwise stored results are reused as they stand.
                    If SetupAnalysis(oDP, tPattern, nStartRec) Then

                        ' Calculate new results.
                        goProcess.ProcessMajor = ZenveLor.modLocalize.TL("%1: Analyzing Patterns %2 (%3%)...", _
                                        oDP.Symbol, sPeriod, CInt((100.0F * x) / gcolPatterns.Count))
                        ' Prior results must be read before DeleteResultsByPattern clears them,
                        ' because an incremental run continues from them. Custom entries never use
                        ' prior results.
                        atPriorResults = Nothing
                        If tPattern.UsesPriorResults AndAlso Not matPatternInfo(x).bCustom Then
                            atPriorResults = moResults.LoadResults(sPattern, oDP)
                        End If
                        moResults.DeleteResultsByPattern(sPattern, oDP)
                        ' The detector searches from nStartRec to the last bar, and its returned
                        ' array takes the place of what was just deleted.
                        atResults = tPattern.FindPatterns(oDP, oIndicatorLib, atPriorResults, nStartRec, oDP.NumRec - 1)

                        ' Load the old results.
                    Else

                        ' Get the results that were already found through a previous analysis.
                        atResults = Nothing
                        ' For entries that do not reuse prior results there is nothing stored to
                        ' pick up, so atResults stays Nothing and no results are added for this
                        ' detector.
                        If tPattern.UsesPriorResults AndAlso Not matPatternInfo(x).bCustom Then
                            atResults = moResults.LoadResults(sPattern, oDP)
                        End If
                    End If

                    ' Add new results collection to final result collection.  Collection
                    '   goes by strength, so assign strength to each pattern.
                    If atResults IsNot Nothing AndAlso atResults.Length > 0 Then
                        ' Only detectors that carry old results forward need trimming to the
                        ' nFromRec window.
                        If tPattern.UsesPriorResults AndAlso Not matPatternInfo(x).bCustom Then
                            DiscardOldPatterns(oDP.Date(nFromRec), atResults)
                        End If

                        ' Grading must come before AddToFinalResults, which copies the entries
                        ' into the combined array.
                        SetStrengths(x, atResults)

                        ' Profit, bars in trade, APR and drawdown are written into atResults in
                        ' place; the returned exit data is not kept.
                        If goSecurity.AuthorizedCPRM4() Then
                            CalculateProfitStats(oDP, oIndicatorLib, atResults)
                        End If

                        ' Appends to the combined array and stamps each copy with sPattern, the
                        ' custom flag and, for custom entries, the custom name as description.
                        AddToFinalResults(sPattern, atResults, atFinalResults, matPatternInfo(x).bCustom, matPatternInfo(x).Pattern.CustomName)
                        bInitializedResults = True
                    End If

                    ' Recorded for every detector that passed the checks, even when SetupAnalysis
                    ' declined. The stored last-bar date is what SetupAnalysis compares on the
                    ' next run to decide whether an incremental run is possible.
                    SaveAnalysisStats(sPattern, oDP.Date(oDP.NumRec - 1), Now, oDP)

                End SyncLock ' tPattern

            Next x

            ' Save the pattern results.
            SyncLock moResults
                ' All detectors' results are saved in one call after the loop; atFinalResults is
                ' Nothing when no detector produced anything.
                moResults.SaveResults(atFinalResults, oDP.Symbol, oDP.Country, oDP.Exchange, _
                                        oDP.SymbolType, oDP.Periodicity, oDP.Compression)
            End SyncLock

            ' Calls the two-argument overload, which ends the search at the last bar.
            GetFinalPatterns(oDP, oPatternInfo)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Drops results whose form date precedes dMinDate, taking the array as ordered by form date.
    ''' It finds the last old result counting from the end and keeps only what follows it.
    ''' </summary>
    Private Sub DiscardOldPatterns(ByVal dMinDate As Date, ByRef atResults() As CPatternBase.TypePatternResult)

        Dim x As Integer
        Dim atResults2(-1) As CPatternBase.TypePatternResult


        ' An empty array has nothing to discard, and indexing element 0 below would fail.
        If atResults.Length <= 0 Then Return

        ' Search backwards in the result array until a form date found that is before the minimum
        '   allowed form date for continuing the analysis.
        For x = atResults.Length - 1 To 1 Step -1
            ' If no old result is found, the loop leaves x at 0 and the check below decides
            ' element 0 alone. With a single result the loop body never runs and x is also 0.
            If atResults(x).dFormDate < dMinDate Then
                Exit For
            End If
        Next x

        ' What did we find?
        If atResults(x).dFormDate >= dMinDate Then
        Else
            ' Record x has a form date that is before the minimum form date to be allowed.
            ' So discard the results from index x and return the rest of the array.
            ReDim atResults2(atResults.Length - x - 2)
            ' Example: five results whose last old one is index 3 keep 5 - 3 - 1 = 1 result, index
            ' 4, and the ReDim to upper bound 5 - 3 - 2 = 0 made that one slot. If the only result
            ' of a single-element array is old, the upper bound is -1 and the array becomes empty.
            Array.Copy(atResults, x + 1, atResults2, 0, atResults.Length - (x + 1))
            atResults = atResults2
        End If

    End Sub

    ''' <summary>
    ''' Orders two result arrays. Both Nothing are equal, and exactly one Nothing gives 1 whichever
    ''' side it is. Otherwise the shorter array is smaller, and equal lengths are decided by the
    ''' first differing element counted from the end.
    ''' </summary>
    Private Function CompareResults(atResults1 As CPatternBase.TypePatternResult(), atResults2 As CPatternBase.TypePatternResult()) As Integer

        Dim nResult As Integer, x As Integer

        If atResults1 Is Nothing And atResults2 Is Nothing Then
            Return 0
        ElseIf (atResults1 Is Nothing) <> (atResults2 Is Nothing) Then
            Return 1
        Else

            ' Checkt he array lengths first.
            nResult = atResults1.Length.CompareTo(atResults2.Length)
            ' A nonzero Integer converts to True, so any unequal comparison returns at once.
            If nResult Then Return nResult

            ' Iterate through results in descending order, because the first difference encountered indicates
            '   the total array difference.
            For x = atResults1.Length - 1 To 0 Step -1
                nResult = atResults1(x).CompareTo(atResults2(x))
                If nResult Then Return nResult
            Next x

            Return 0

        End If

    End Function

    ''' <summary>
    ''' Builds a plot manager from the current display state and attaches it to the price zone of
    ''' oPlot; detection itself was done earlier by AnalyzePatterns. sPatternName, sPatternKey,
    ''' nStrength and the date range are passed through for the plotter to use.
    ''' </summary>
    Public Sub PlotPatterns(sProfileName As String, ByVal oDP As CNSDPBase, _
                                ByVal oIndicatorLib As CIndicatorLibBase, _
                                ByVal oPlot As IOTSystemPlotEx, ByVal nStrength As enuPatternPower, _
                                ByVal dStartDate As Date, ByVal dEndDate As Date, _
                                ByVal sPatternName As String, ByVal sPatternKey As String)


        Dim sSave As String = String.Empty
        Try

            ' Validate the settings.
            If oDP.NumRec <= 0 Then Return

            ' Create the setting structure and a pattern plot manager.
            Dim tPlotSettings As New CPatternPlotManager.TypePatternPlotSettings
            Dim oPlotMgr As CPatternPlotManager

            tPlotSettings.sProfileName = sProfileName
            tPlotSettings.dStartDate = dStartDate
            tPlotSettings.dEndDate = dEndDate
            tPlotSettings.nStrength = nStrength
            tPlotSettings.sPatternName = sPatternName
            tPlotSettings.sPatternKey = sPatternKey
            tPlotSettings.oIndicatorLib = oIndicatorLib
            ' Array assignment passes a reference, so the plotter sees the manager's live settings
            ' array and results store. A later rebuild by LoadPatternInfo creates a new array that
            ' this plot does not see.
            tPlotSettings.atPatternsToPlot = matPatternInfo
            tPlotSettings.oDisplaySettings = moDisplaySettings
            tPlotSettings.nAssistantVisibility = mnAssistantVisibility
            tPlotSettings.nPatternVisibility = mnPatternVisibility
            tPlotSettings.nRightEdge = mnRightEdge
            tPlotSettings.nPivotTerm = mnPivotTerm
            tPlotSettings.bDisplayForming = mbDisplayForming
            tPlotSettings.nAssistantTextColor = mnAssistantTextColor
            tPlotSettings.oResults = moResults

            oPlotMgr = New CPatternPlotManager
            oPlotMgr.PatternPlotSettings = tPlotSettings

            ' Add it to the graph.
            oPlot.AddGraph(oPlotMgr, enuPCDChartZone.enuChartZonePricePlot)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Fills oPatternInfo with one slot per bar, giving for each strength level the latest formed
    ''' result that ended on or before that bar. Leaves oPatternInfo unchanged when the series is
    ''' empty, and returns an empty array when nothing is enabled.
    ''' </summary>
    Public Sub GetAllPatterns(ByVal oDP As CNSDPBase, ByRef oPatternInfo() As CPatternInfo)

        Dim sSave As String = String.Empty
        Try

            Dim x As Integer, nStrength As enuPatternPower, y As Integer
            Dim atResults() As CPatternBase.TypePatternResult


            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return

            ElseIf mnNumPatternsEnabled = 0 Then
                ReDim oPatternInfo(-1)
                Return

            Else

                ' Create an array that is to hold the pattern information for each bar.
                ReDim oPatternInfo(oDP.NumRec - 1)

                ' Cycle thorugh each strength
                For nStrength = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5

                    ' Each strength level is loaded and mapped separately. y restarts at the last
                    ' bar for every level, and each level writes its own slot, so one bar can hold
                    ' up to five entries.
                    goProcess.DoEvents(True)

                    ' Get all patterns based upon the realistic expectation filter.
                    atResults = moResults.LoadResults(oDP.Date(0), oDP.Date(oDP.NumRec - 1), nStrength, oDP)

                    ' Determine which patterns appear after which bars.  We will do this
                    '   backward.
                    y = oDP.NumRec - 1

                    ' Walking results and bars from the end, each bar from y downward takes the
                    ' current result until a bar dated before that result's end is reached; the
                    ' next earlier result then continues from that bar. Example: bars dated 1 to
                    ' 10 and formed results ending at 4 and 7 give bars 10 to 7 the second result,
                    ' bars 6 to 4 the first, and bars 1 to 3 nothing. A result that is not formed
                    ' leaves y where it is.
                    If atResults IsNot Nothing AndAlso atResults.Length > 0 Then
                        For x = atResults.Length - 1 To 0 Step -1
                            Do While (y >= 0 AndAlso oDP.Date(y) >= atResults(x).dEndDate) And _
                                    atResults(x).nType = CPatternBase.enuPatternType.enuPatternFormed
                                ' Check if there is a pattern already here.
                                If oPatternInfo(y) Is Nothing Then oPatternInfo(y) = New CPatternInfo

                                ' Assign the pattern and reduce time by 1 so that we can find the next
                                '   last before this one.
                                oPatternInfo(y).FinalPattern(nStrength) = atResults(x).sPatternName
                                oPatternInfo(y).FinalDescription(nStrength) = atResults(x).sDescription
                                oPatternInfo(y).FinalShortName(nStrength) = _
                                        CPatternUtils.PatternShortName(atResults(x).sPatternName)
                                oPatternInfo(y).FinalStrength(nStrength) = atResults(x).nStrength
                                oPatternInfo(y).FinalDirection(nStrength) = _
                                        CPatternUtils.DetermineDirection(atResults(x).nDirection)
                                oPatternInfo(y).FinalDate(nStrength) = atResults(x).dEndDate

                                ' Moving y down after each assignment is what ends the Do loop for
                                ' this result and hands the remaining earlier bars to the next
                                ' result.
                                y -= 1

                            Loop
                        Next x
                    End If

                Next nStrength

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Finds, for each strength level 1 to 5, the latest valid formed result ending between
    ''' nStartRec and nEndRec and writes it into oPatternInfo. Results are loaded once with the
    ''' lowest strength filter, and ValidFinalPattern accepts any result at or above the level, so a
    ''' strong result can fill several levels.
    ''' </summary>
    Public Sub GetFinalPatterns(ByVal oDP As CNSDPBase, ByVal oPatternInfo As CPatternInfo, _
                                ByVal nEndRec As Integer)

        Dim sSave As String = String.Empty
        Try

            Dim x As Integer, nStrength As enuPatternPower
            Dim atResults() As CPatternBase.TypePatternResult
            Dim nStartRec As Integer

            ' Cleared first so the early returns below leave no values from a previous call.
            oPatternInfo.Reset()

            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return
            ElseIf mnPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone Then
                Return
            End If

            ' An end beyond the series is pulled back to the last bar.
            If nEndRec > oDP.NumRec - 1 Then nEndRec = oDP.NumRec - 1

            ' Right-edge visibility looks only at the last mnRightEdge bars up to nEndRec: with
            ' nEndRec 99 and an edge of 5 the window is 95 to 99, and near the start of the series
            ' it is clipped at 0. Any other visibility starts at bar 0.
            If mnPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge Then
                If nEndRec - mnRightEdge + 1 > 0 Then
                    nStartRec = nEndRec - mnRightEdge + 1
                Else
                    nStartRec = 0
                End If
            End If

            ' The window never exceeds mnMaxBars bars: nEndRec 399 with mnMaxBars 250 moves the
            ' start to 150.
            If nEndRec - nStartRec + 1 > mnMaxBars Then nStartRec = nEndRec - mnMaxBars + 1

            ' Get all patterns based upon the realistic expectation filter.
            atResults = moResults.LoadResults(oDP.Date(nStartRec), oDP.Date(nEndRec), _
                                                enuPatternPower.enuPatternPower1, oDP)
            ' No stored results in the window means every level stays as Reset left it.
            If atResults Is Nothing OrElse atResults.Length = 0 Then Return

            ' Loop through the different strengths and pick the most recently formed.
            For nStrength = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5

                ' Find the most recent pattern formed of this type.
                For x = atResults.Length - 1 To 0 Step -1

                    ' Scanning from the end of the array takes the last qualifying entry, then
                    ' moves on to the next level.
                    If ValidFinalPattern(oDP, atResults(x), nStrength, nStartRec, nEndRec) Then

                        ' Found it.
                        oPatternInfo.FinalPattern(nStrength) = atResults(x).sDescription
                        ' FinalPattern receives the description in this method, whereas
                        ' GetAllPatterns stores the pattern name in that slot.
                        oPatternInfo.FinalShortName(nStrength) = _
                                CPatternUtils.PatternShortName(atResults(x).sPatternName)
                        oPatternInfo.FinalStrength(nStrength) = atResults(x).nStrength
                        oPatternInfo.FinalDirection(nStrength) = _
                                CPatternUtils.DetermineDirection(atResults(x).nDirection)
                        oPatternInfo.FinalDate(nStrength) = atResults(x).dEndDate

                        ' Get out of this look and find for the next strength.
                        Exit For
                    End If
                Next x
            Next nStrength

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Searches up to the last bar of oDP; AnalyzePatterns calls this overload after saving.
    ''' </summary>
    Public Sub GetFinalPatterns(ByVal oDP As CNSDPBase, ByRef oPatternInfo As CPatternInfo)
        Dim sSave As String = String.Empty
        Try

            GetFinalPatterns(oDP, oPatternInfo, oDP.NumRec - 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether one stored result may be shown as a final pattern for a given level and
    ''' window. The checks are cumulative: an enabled entry, the term and display rules for its
    ''' tier, formed type, strength at least nStrength, a non-negative start bar, and an end bar
    ''' inside nStartRec to nEndRec.
    ''' </summary>
    Private Function ValidFinalPattern(ByVal oDP As CNSDPBase, ByVal tResult As CPatternBase.TypePatternResult, _
                                        ByVal nStrength As enuPatternPower, _
                                        ByVal nStartRec As Integer, ByVal nEndRec As Integer) As Boolean

        Dim bValid As Boolean = True
        Dim nIndex As Integer, nStart As Integer, nEnd As Integer
        Dim sPatternKey As String, tPatternSub As CSubPatternSettings

        ' Check if this pattern is enabled.
        nIndex = CPatternUtils.PatternIndex(matPatternInfo, tResult.sPatternName)
        ' Results whose name no longer maps to a settings entry, or whose entry is disabled, are
        ' rejected outright.
        If nIndex < 0 OrElse matPatternInfo(nIndex).bEnabled = False Then Return False

        ' Verify that the form location is within the realistic expectation flag or term.
        nStart = oDP.FindRecordByDate(tResult.dStartDate)
        ' The term tests below measure length as nEnd - nStart; a result running from bar 40 to
        ' bar 52 is checked as 12.
        nEnd = oDP.FindRecordByDate(tResult.dEndDate)

        ' CPRM3 results need CPRM3 authorization; without it they are always rejected.
        If matPatternInfo(nIndex).Pattern.CPRM3 Then

            If goSecurity.AuthorizedCPRM3() Then

                If matPatternInfo(nIndex).Pattern.Custom Then
                    ' Custom CPRM3 entries skip the sub-pattern checks; only the common checks at
                    ' the end apply.
                    bValid = True

                Else

                    ' The result key is reduced to a sub-pattern code and looked up among the
                    ' sub-pattern settings that LoadPatternInfo built from the detector's codes.
                    ' An unknown code rejects the result.
                    sPatternKey = matPatternInfo(nIndex).Pattern.GetPatternCodeFromKey(tResult.sPatternKey)
                    If matPatternInfo(nIndex).colSubPatterns.ContainsKey(sPatternKey) Then
                        tPatternSub = CType(matPatternInfo(nIndex).colSubPatterns(sPatternKey), CSubPatternSettings)

                        bValid = bValid AndAlso tPatternSub.Enabled AndAlso tPatternSub.DisplayInFL AndAlso _
                                CPatternUtils.WithinTerm(nEnd - nStart, tPatternSub.PatternTerm)
                    Else
                        bValid = False
                    End If
                End If

            Else
                bValid = False
            End If
        Else

            ' Standard system, non-CPRM3.
            bValid = bValid And (matPatternInfo(nIndex).bDisplayInFL)
            ' Non-CPRM3 results use the entry-level display flag and term instead of
            ' per-sub-pattern settings.
            bValid = bValid And (CPatternUtils.WithinTerm(nEnd - nStart, matPatternInfo(nIndex).nPatternTerm))
        End If

        ' Flag O Fractal chart patterns
        bValid = bValid And (tResult.nType = CPatternBase.enuPatternType.enuPatternFormed)

        ' Make sure strength criteria met.
        bValid = bValid And (tResult.nStrength >= nStrength)

        ' Make sure locations are valid.
        bValid = bValid And (nStart >= 0)
        ' The end bar, not the start, must fall inside the window, so a pattern that began before
        ' nStartRec still counts.
        bValid = bValid And (nEnd >= nStartRec)
        bValid = bValid And (nEnd <= nEndRec)

        Return bValid

    End Function

    ''' <summary>
    ''' Stamps a new settings date in memory and in the settings file. Stats recorded earlier then
    ''' fail SetupAnalysis's newer-than-settings test, so the next analysis of any symbol reruns
    ''' every detector from the start. Does nothing before LoadSettings has supplied a path.
    ''' </summary>
    Public Sub ResetPatternAnalysis()

        Dim sSave As String = String.Empty
        Try

            If msSettingsPath Is Nothing OrElse msSettingsPath.Length = 0 Then Return

            Dim oIni As New CIni(msSettingsPath, "Ini")
            mdSettingsDate = Now
            oIni.SaveData("Patterns", "SettingsDate", mdSettingsDate)
            oIni.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes only the stored analysis stats for the symbol; stored results are not touched here.
    ''' Without stats SetupAnalysis leaves the start at bar 0, so the next analysis of that symbol
    ''' is a full rerun.
    ''' </summary>
    Public Sub ResetSymbolAnalysis(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                     ByVal nSymbolType As enuSymbolType)

        Dim sSave As String = String.Empty
        Try

            moResults.DeleteSymbolStat(sSymbol, sCountry, sExchange, nSymbolType)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the symbol's stored results, and its stats too unless the memory-database flag is
    ''' set.
    ''' </summary>
    Public Sub DeletePatternResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                     ByVal nSymbolType As enuSymbolType)

        Dim sSave As String = String.Empty
        Try

            moResults.DeleteResultsBySymbol(sSymbol, sCountry, sExchange, nSymbolType)
            If mbMemoryDatabase = False Then moResults.DeleteSymbolStat(sSymbol, sCountry, sExchange, nSymbolType)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every display and filter setting from the settings file at sPath, rebuilds
    ''' matPatternInfo and the registry's custom entries, starts the classification load on a worker
    ''' thread and clears the results cache. Current field values act as defaults for missing keys,
    ''' so a first call falls back to initial values such as an edge of 5.
    ''' </summary>
    Public Sub LoadSettings(ByVal sPath As String)

        Dim sSave As String = String.Empty
        Try

            Dim oIni As CIni

            ' Kept for ResetPatternAnalysis, EditSettings and LoadPatternInfo, which all reopen
            ' the file by this path.
            msSettingsPath = sPath
            oIni = New CIni(msSettingsPath, "Ini")
            oIni.SwitchToMemory()

            ' Load the display settings.
            If moDisplaySettings IsNot Nothing Then CType(moDisplaySettings, CNSDisplaySettings).Dispose()
            moDisplaySettings = New CNSDisplaySettings(oIni)
            mnAssistantVisibility = oIni.LoadData("Patterns", "AssistantVisibility", mnAssistantVisibility)

            ' For CPRM3, must allow viewing all patterns for now so that disabled patterns can be skipped in FindPatterns.
            If goSecurity.AuthorizedPatterns() = True Or goSecurity.AuthorizedCPRM3() Then
                ' Without pattern or CPRM3 authorization the stored visibility is ignored and
                ' right-edge visibility is forced; the edge width is read in both branches.
                mnPatternVisibility = oIni.LoadData("Patterns", "PatternVisibility", mnPatternVisibility)
                mnRightEdge = oIni.LoadData("Patterns", "RightEdge", mnRightEdge)
            Else
                mnPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
                mnRightEdge = oIni.LoadData("Patterns", "RightEdge", mnRightEdge)
            End If

            mnPivotTerm = oIni.LoadData("Patterns", "PivotTerm", mnPivotTerm)
            mbDisplayForming = oIni.LoadData("Patterns", "DisplayForming", mbDisplayForming)
            ' Stored as a Win32 color integer, with navy as the default when none is saved.
            mnAssistantTextColor = oIni.LoadData("Patterns", "AssistantTextColor", _
                                                    System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Navy))
            mbFibonacciST = oIni.LoadData("Patterns", "FibonacciST", False)
            mbFibonacciMT = oIni.LoadData("Patterns", "FibonacciMT", False)
            mbFibonacciLT = oIni.LoadData("Patterns", "FibonacciLT", False)

            ' CPRM4 parameters.
            mnMinPatterns = oIni.LoadData("Patterns", "MinPatterns", 0)
            mfMinPPT = oIni.LoadData("Patterns", "MinPPT", 0.0#)
            mfMinHR = oIni.LoadData("Patterns", "MinHR", 0.0#)
            mfMinAPR = oIni.LoadData("Patterns", "MinAPR", 0.0#)
            mfMaxADD = oIni.LoadData("Patterns", "MaxADD", 10.0#)
            mbFilterAll = oIni.LoadData("Patterns", "FilterAll", False)

            ' A missing stamp falls back to a fixed early date, so any stats saved later count as
            ' newer than the settings.
            mdSettingsDate = oIni.LoadData("Patterns", "SettingsDate", New Date(1970, 1, 1))
            ' A missing value uses MAXBARS. It must be loaded before LoadPatternInfo, which copies
            ' it into every detector's NumBarsToRun.
            mnMaxBars = oIni.LoadData("Patterns", "MaxBars", MAXBARS)

            ' Load the pattern info.
            LoadPatternInfo(matPatternInfo)

            ' Load the pre-computed strengths.  This list is used for selecting the strength of new
            '   pattern needs as well as determining the "Pattern strength" filter value.
            mbClassificationsLoaded = False
            ' The flag is cleared before queuing so WaitLoadSettingsDeferred cannot see True left
            ' from an earlier load. The worker reads matPatternInfo as just rebuilt, and
            ' SetStrengths depends on the colStrength lists it fills.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf LoadClassificationsDoIt)

            ' Cached results may reflect the previous settings.
            moResults.ResetCache()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Only clears the results cache; databases and settings stay loaded.
    ''' </summary>
    Public Sub CloseProfile()

        Dim sSave As String = String.Empty
        Try

            If moResults IsNot Nothing Then moResults.ResetCache()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try


    End Sub

    ''' <summary>
    ''' Shows the settings dialog that matches the user's authorization, writes the edited values to
    ''' the settings files, and reports through bChangedPatterns whether analysis must be redone and
    ''' through bChangedDisplay whether any display value changed. Requires LoadSettings first for
    ''' msSettingsPath and matPatternInfo.
    ''' </summary>
    Public Sub EditSettings(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                ByRef aoDP() As IOTDP, ByRef oIndicators As INSIndicatorLib, _
                                ByRef bChangedPatterns As Boolean, ByRef bChangedDisplay As Boolean, _
                                oSignalWatch As IOTSignalWatch)

        Dim sSave As String = String.Empty
        Try

            Dim tPattern As CPatternBase
            Dim oCustomPattern As CPatternBase

            Dim tSubPattern As CSubPatternSettings
            Dim oIni As CIni, x As Integer, y As Integer
            Dim oCustomIni As CIni
            Dim sID As String, sName As String, sSection As String, sType As String
            Dim oPlottable As CPlottableBase
            Dim frmPattern3 As frmPatternsCPRM3, frmPattern As frmPatterns, frmPatternNoPRCM As frmPatternsNoPRCM
            Dim sSubSection As String
            Dim tCurrent() As CPatternSettings
            Dim dAssistantVisibility As CPatternPlotManager.enuPatternVisibility
            Dim dPatternVisibility As CPatternPlotManager.enuPatternVisibility
            Dim nRightEdge As Integer, nPivotTerm As enuTerm, bDisplayForming As Boolean

            Dim nMaxBars As Integer, nAssistantTextColor As Integer

            Dim bFibonacciST As Boolean, bFibonacciMT As Boolean, bFibonacciLT As Boolean

            oIni = New CIni(msSettingsPath, "Ini")

            ' The custom pattern list is kept in its own table. Its Pattern section is cleared
            ' here and rewritten from the current custom entries in the save loop, so entries
            ' removed in the dialog disappear from the file.
            oCustomIni = New CIni(msSettingsPath, "CustomPatterns")
            If oCustomIni.TableExists("CustomPatterns") Then oCustomIni.DeleteSection("Pattern")

            bChangedPatterns = False
            bChangedDisplay = False

            ' Save the current state to compare with the new state to see if anything needs to be reloaded/refreshed.
            tCurrent = matPatternInfo.Clone
            ' tCurrent starts as a copy of the array, and each entry is then replaced by its own
            ' Clone, so the comparison after the dialog has a separate snapshot of each entry.
            For x = 0 To tCurrent.Length - 1
                If tCurrent(x) IsNot Nothing Then tCurrent(x) = tCurrent(x).Clone
            Next x
            ' Display values are snapshotted too; they decide bChangedDisplay at the end.
            dAssistantVisibility = mnAssistantVisibility
            dPatternVisibility = mnPatternVisibility
            nRightEdge = mnRightEdge
            nPivotTerm = mnPivotTerm
            bDisplayForming = mbDisplayForming
            nAssistantTextColor = mnAssistantTextColor
            bFibonacciST = mbFibonacciST
            bFibonacciMT = mbFibonacciMT
            bFibonacciLT = mbFibonacciLT
            nMaxBars = mnMaxBars

            ' Display the settings dialog.
            If goSecurity.AuthorizedCPRM3() = True Then
                ' The dialogs receive the manager's fields and hand edits back through
                ' GetDisplaySettings. The CPRM3 form also carries the CPRM4 minimums and returns
                ' matPatternInfo.
                frmPattern3 = New frmPatternsCPRM3
                frmPattern3.Initialize(msSettingsPath, matPatternInfo, mnAssistantVisibility, mnPatternVisibility, _
                                      mnMaxBars, mnRightEdge, mnPivotTerm, mbDisplayForming, mnAssistantTextColor, _
                                      mbFibonacciST, mbFibonacciMT, mbFibonacciLT, _
                                      mnMinPatterns, mfMinPPT, mfMinHR, mfMinAPR, mfMaxADD, mbFilterAll, _
                                      nPeriodicity, nCompression, aoDP, oIndicators, oSignalWatch)
                frmPattern3.ShowDialog()

                frmPattern3.GetDisplaySettings(mnAssistantVisibility, mnPatternVisibility, _
                                      mnMaxBars, mnRightEdge, mnPivotTerm, mbDisplayForming, mnAssistantTextColor, _
                                      mbFibonacciST, mbFibonacciMT, mbFibonacciLT, _
                                      mnMinPatterns, mfMinPPT, mfMinHR, mfMinAPR, mfMaxADD, mbFilterAll, matPatternInfo)


                frmPattern3.Dispose()
            ElseIf goSecurity.AuthorizedPatterns() Then
                frmPattern = New frmPatterns
                frmPattern.Initialize(msSettingsPath, matPatternInfo, mnAssistantVisibility, mnPatternVisibility, _
                                      mnMaxBars, mnRightEdge, mnPivotTerm, mbDisplayForming, mnAssistantTextColor, _
                                      mbFibonacciST, mbFibonacciMT, mbFibonacciLT)
                frmPattern.ShowDialog()

                frmPattern.GetDisplaySettings(mnAssistantVisibility, mnPatternVisibility, _
                                      mnMaxBars, mnRightEdge, mnPivotTerm, mbDisplayForming, mnAssistantTextColor, _
                                      mbFibonacciST, mbFibonacciMT, mbFibonacciLT)

                frmPattern.Dispose()
            Else
                ' This form returns neither pattern visibility nor the bar cap, so those keep
                ' their values from LoadSettings.
                frmPatternNoPRCM = New frmPatternsNoPRCM
                frmPatternNoPRCM.Initialize(msSettingsPath, matPatternInfo, mnAssistantVisibility, mnPatternVisibility, _
                                            mnRightEdge, mnPivotTerm, mbDisplayForming, mnAssistantTextColor, _
                                            mbFibonacciST, mbFibonacciMT, mbFibonacciLT)
                frmPatternNoPRCM.ShowDialog()

                frmPatternNoPRCM.GetDisplaySettings(mnAssistantVisibility, _
                                                    mnRightEdge, mnPivotTerm, mbDisplayForming, mnAssistantTextColor, _
                                                    mbFibonacciST, mbFibonacciMT, mbFibonacciLT)

                frmPatternNoPRCM.Dispose()
            End If

            ' Busy cursor while the settings are written; Done is called near the end.
            goMouse.Busy()

            ' Save the program settings.
            oIni.SaveData("Patterns", "MaxBars", mnMaxBars)
            oIni.SaveData("Patterns", "AssistantVisibility", mnAssistantVisibility)
            oIni.SaveData("Patterns", "PatternVisibility", mnPatternVisibility)
            oIni.SaveData("Patterns", "RightEdge", mnRightEdge)
            oIni.SaveData("Patterns", "PivotTerm", mnPivotTerm)
            oIni.SaveData("Patterns", "DisplayForming", mbDisplayForming)
            oIni.SaveData("Patterns", "AssistantTextColor", mnAssistantTextColor)
            oIni.SaveData("Patterns", "FibonacciST", mbFibonacciST)
            oIni.SaveData("Patterns", "FibonacciMT", mbFibonacciMT)
            oIni.SaveData("Patterns", "FibonacciLT", mbFibonacciLT)

            ' The minimums are written only with CPRM4 authorization, although the CPRM3 dialog
            ' may have edited them.
            If goSecurity.AuthorizedCPRM4() Then
                oIni.SaveData("Patterns", "MinPatterns", mnMinPatterns)
                oIni.SaveData("Patterns", "MinPPT", mfMinPPT)
                oIni.SaveData("Patterns", "MinHR", mfMinHR)
                oIni.SaveData("Patterns", "MinAPR", mfMinAPR)
                oIni.SaveData("Patterns", "MaxADD", mfMaxADD)
                oIni.SaveData("Patterns", "FilterAll", mbFilterAll)
            End If

            ' If the program max bars changed, then need to make sure that each pattern's max bars is properly adjusted, too.
            If mnMaxBars <> nMaxBars Then
                ' Registry objects and settings-entry objects are updated separately because
                ' LoadPatternInfo gives each entry its own instance made with CreateObject.
                For Each tPattern In gcolPatterns.Values
                    tPattern.NumBarsToRun = mnMaxBars
                Next
                For x = 0 To matPatternInfo.Length - 1
                    matPatternInfo(x).Pattern.NumBarsToRun = mnMaxBars
                Next x
            End If

            ' Update counters of number of patterns used and number of patterns enabled.
            mnNumPatternsEnabled = 0

            ' Recounted after the dialog, since it may have switched entries on or off.
            For x = 0 To matPatternInfo.Length - 1
                If matPatternInfo(x).bEnabled Then mnNumPatternsEnabled = mnNumPatternsEnabled + 1
            Next x

            moResults.NumPatterns = mnNumPatternsEnabled

            ' Now save the pattern settings.
            For x = 0 To matPatternInfo.Length - 1

                ' Can't save and restore arrays with DAO.
                oPlottable = matPatternInfo(x).oPlotInfo.Plottable
                tPattern = oPlottable

                ' Section names encode the entry kind: custom entries use Custom_Patterns_ plus
                ' the custom name, CPRM3 entries CPRM3_Patterns_ plus the UniqueID, and others
                ' Patterns_ plus the UniqueID. LoadPatternInfo builds the same names, so both must
                ' change together.
                sName = ""
                sType = ""

                If matPatternInfo(x).bCustom Then
                    sType = "Custom_"
                    sID = tPattern.CustomName
                    sName = tPattern.CustomName
                Else
                    If matPatternInfo(x).bCPRM3 Then sType = "CPRM3_"
                    sID = tPattern.UniqueID
                    sName = oPlottable.Name
                End If

                sSection = sType & "Patterns_"
                ' The plottable's own settings go to the same section that LoadPatternInfo passes
                ' to LoadPlottable.
                CPlottableUtil.SavePlottable(oPlottable, False, True, oIni, sSection & sID)

                ' Skip saving the enabled state of patterns if logged in as a lesser authroized user.
                ' PatternsEnabled state is saved in the BATCH section.
                If tPattern.CPRM3 AndAlso goSecurity.AuthorizedCPRM3() Then
                ElseIf tPattern.CPRM3 Then
                    ' For CPRM3 entries without CPRM3 authorization the GoTo skips only the
                    ' Enabled write; the section values below are still saved, and the loop after
                    ' this one reloads the stored Enabled flag.
                    GoTo SKIP_SAVE
                End If

                ' Before saving a plottable, consider changing to memory.
                oIni.SaveData("Patterns_" & sName, "Enabled", matPatternInfo(x).bEnabled)
SKIP_SAVE:
                ' Enabled is stored under Patterns_ plus the display name, while these values go
                ' to the kind-specific section.
                oIni.SaveData(sSection & sID, "DisplayInFL", matPatternInfo(x).bDisplayInFL)
                oIni.SaveData(sSection & sID, "Term", matPatternInfo(x).nPatternTerm)
                oIni.SaveData(sSection & sID, "CPRM3", matPatternInfo(x).bCPRM3)

                If matPatternInfo(x).bCustom Then
                    ' Key is the class string and value the custom name; LoadPatternInfo reads
                    ' this list back to recreate the custom detectors.
                    oCustomIni.SaveData("Pattern", matPatternInfo(x).Pattern.ToString, matPatternInfo(x).Pattern.CustomName)
                    oIni.SaveData(sSection & sID, "CustomName", matPatternInfo(x).Pattern.CustomName)
                    ' Parameters are saved as Parameter0, Parameter1 and so on, in the order
                    ' LoadPatternInfo reads them.
                    For y = 0 To CType(matPatternInfo(x).Pattern, CPlottableBase).NumParameters - 1
                        oIni.SaveData(sSection & sID, "Parameter" & y, CType(matPatternInfo(x).Pattern, CPlottableBase).ParameterValue(y))
                    Next y
                Else
                    ' Thresholds for levels 1 to 5 are written as MinHits1 to MinHits5 and
                    ' MinProfit1 to MinProfit5 from array slots 0 to 4.
                    If goSecurity.AuthorizedPatterns() = True Or goSecurity.AuthorizedCPRM3() Then
                        ' Save custom strength information.
                        oIni.SaveData(sSection & sID, "CustomStrength", matPatternInfo(x).bCustomStrength)

                        ' Save the minimums.
                        For y = 1 To 5
                            oIni.SaveData(sSection & sID, "MinHits" & y, matPatternInfo(x).anMinHits(y - 1))
                            oIni.SaveData(sSection & sID, "MinProfit" & y, matPatternInfo(x).afMinProfit(y - 1))
                        Next y
                    End If

                    If goSecurity.AuthorizedCPRM3() Then
                        ' Save sub-pattern stuff.
                        With matPatternInfo(x)
                            ' Each sub-pattern has its own section: the entry section plus an
                            ' underscore and the sub-pattern code, matching what LoadPatternInfo
                            ' reads.
                            For Each tSubPattern In .colSubPatterns.Values
                                sSubSection = sSection & sID & "_" & tSubPattern.PatternCode
                                oIni.SaveData(sSubSection, "Enabled", tSubPattern.Enabled)
                                oIni.SaveData(sSubSection, "DisplayInFL", tSubPattern.DisplayInFL)
                                oIni.SaveData(sSubSection, "Term", tSubPattern.PatternTerm)
                            Next
                        End With
                    End If
                End If
            Next x

            ' Without CPRM3 authorization the in-memory enabled flag of non-custom CPRM3 entries
            ' is reset to what the file holds (False if absent), discarding any change made in the
            ' dialog.
            For x = 0 To matPatternInfo.Length - 1
                tPattern = CType(matPatternInfo(x).oPlotInfo.Plottable, CPatternBase)
                If tPattern.CPRM3 And goSecurity.AuthorizedCPRM3() = False And matPatternInfo(x).bCustom = False Then
                    matPatternInfo(x).bEnabled = oIni.LoadData("Patterns_" & CType(tPattern, CPlottableBase).Name, _
                            "Enabled", False)
                End If
            Next x

            ' Update the custom patterns.
            If goSecurity.AuthorizedCPRM5() Then
                ' With CPRM5 authorization a change in entry count already means the patterns
                ' changed. Custom flags and names are then copied from the registry objects onto
                ' the matching settings entries.
                bChangedPatterns = (matPatternInfo.Length <> tCurrent.Length)
                For x = 0 To matPatternInfo.Length - 1
                    If matPatternInfo(x).bCustom AndAlso _
                        gcolPatterns.Contains(matPatternInfo(x).Pattern.ToString & ";" & matPatternInfo(x).Pattern.CustomName) Then

                        oCustomPattern = gcolPatterns(matPatternInfo(x).Pattern.ToString & ";" & matPatternInfo(x).Pattern.CustomName)
                        oCustomPattern.Custom = True

                        matPatternInfo(x).Pattern.Custom = True
                        matPatternInfo(x).Pattern.CustomName = oCustomPattern.CustomName
                    End If
                Next x
            End If

            ' If the pattern settings are the same, then take no further action.
            If Not bChangedPatterns Then

                ' Entries are compared one by one only when the counts match, since tCurrent(x)
                ' could otherwise be out of range; the first difference ends the loop.
                For x = 0 To matPatternInfo.Length - 1
                    bChangedPatterns = (matPatternInfo(x).CompareTo(tCurrent(x)) <> 0)
                    If bChangedPatterns Then Exit For
                Next x

            End If

            ' A new bar cap also counts as a pattern change.
            bChangedPatterns = bChangedPatterns OrElse mnMaxBars <> nMaxBars ' *** if ChangedPatterns, then launch a whole re-analysis

            ' Make sure all settings that would invalidate any cached results have the time stamp updated.
            If bChangedPatterns Then
                ' Only these changes stamp a new settings date, which forces full re-analysis
                ' through SetupAnalysis.
                mdSettingsDate = Now
                oIni.SaveData("Patterns", "SettingsDate", mdSettingsDate)
            End If

            ' Release the custom pattern settings INI file.
            oCustomIni.Dispose()

            ' Update the display settings.
            oIni.SwitchToMemory()
            ' Display settings are recreated from the file that now holds the saved values.
            If moDisplaySettings IsNot Nothing Then CType(moDisplaySettings, CNSDisplaySettings).Dispose()
            moDisplaySettings = New CNSDisplaySettings(oIni)

            ' A new edge width requests a refresh but was not part of the settings-date stamp
            ' above, so stored stats stay usable. The display comparison that follows leaves out
            ' the bar cap and the CPRM4 minimums.
            bChangedPatterns = bChangedPatterns Or Not (mnRightEdge = nRightEdge)

            ' Cheksum: any changes
            bChangedDisplay = Not ( _
                    mnRightEdge = nRightEdge AndAlso _
                    mnAssistantVisibility = dAssistantVisibility AndAlso mnPatternVisibility = dPatternVisibility AndAlso _
                    mnPivotTerm = nPivotTerm AndAlso mbDisplayForming = bDisplayForming AndAlso _
                    mnAssistantTextColor = nAssistantTextColor AndAlso mbFibonacciST = bFibonacciST AndAlso _
                    mbFibonacciMT = bFibonacciMT AndAlso mbFibonacciLT = bFibonacciLT)

            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the output arrays with symbols, dates and keys of stored formed results matching a
    ''' description and strength for the given periodicity and compression, and returns the count
    ''' moResults reports. The arrays are emptied first so callers get empty arrays when moResults
    ''' is missing; asKeys is not reset here.
    ''' </summary>
    Public Function GetPatternExamples(ByVal sPatternDesc As String, ByVal nStrength As enuPatternPower, _
                                        ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                        ByRef asSymbol() As String, ByRef asCountry() As String, _
                                        ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, _
                                        ByRef adStartDate() As Date, ByRef adEndDate() As Date, _
                                        ByRef asKeys() As String) As Integer

        Dim sSave As String = String.Empty
        Try

            Dim oKeys As ArrayList

            ReDim asSymbol(-1)
            ReDim asCountry(-1)
            ReDim asExchange(-1)
            ReDim anSymbolType(-1)
            ReDim adStartDate(-1)
            ReDim adEndDate(-1)

            If moResults Is Nothing Then Return 0

            Return moResults.LoadResults(sPatternDesc, nStrength, CPatternBase.enuPatternType.enuPatternFormed, _
                                        nPeriodicity, nCompression, asSymbol, asCountry, asExchange, _
                                        anSymbolType, adStartDate, adEndDate, asKeys, oKeys)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Asks moResults for formed results of every description at strength 1 or more for the
    ''' periodicity and compression, passing Nothing for the per-result arrays, and returns only the
    ''' key list it fills. Returns Nothing after a logged exception.
    ''' </summary>
    Public Function GetPatternsForStats(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ArrayList

        Dim sSave As String = String.Empty
        Try

            Dim oKeys As ArrayList

            moResults.LoadResults("", enuPatternPower.enuPatternPower1, CPatternBase.enuPatternType.enuPatternFormed, _
                                nPeriodicity, nCompression, Nothing, Nothing, Nothing, Nothing, Nothing, _
                                Nothing, Nothing, oKeys)

            Return oKeys

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns a new array whose entries are each settings entry's Clone, so callers do not receive
    ''' the manager's own entry objects.
    ''' </summary>
    Public Function GetPatternInfo() As CPatternSettings()

        Dim sSave As String = String.Empty
        Try

            Dim tReturn(gcolPatterns.Count - 1) As CPatternSettings, x As Integer

            tReturn = matPatternInfo.Clone
            For x = 0 To tReturn.Length - 1
                tReturn(x) = tReturn(x).Clone
            Next x

            Return tReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns clones of the entries that are enabled and belong to the tier the user can run: only
    ''' CPRM3 entries with CPRM3 authorization, only non-CPRM3 entries without it. Unlike
    ''' AnalyzePatterns it does not check library authorization. Returns Nothing rather than an
    ''' empty array when no entry qualifies.
    ''' </summary>
    Public Function GetEnabledPatternInfo() As CPatternSettings()

        Dim sSave As String = String.Empty
        Try

            Dim tPatterns(gcolPatterns.Count - 1) As CPatternSettings, x As Integer
            Dim tResults() As CPatternSettings, y As Integer

            tPatterns = matPatternInfo.Clone
            For x = 0 To tPatterns.Length - 1
                tPatterns(x) = tPatterns(x).Clone
            Next x

            ' Only return those patterns that are enabled.
            For x = 0 To tPatterns.Length - 1
                If tPatterns(x).bEnabled AndAlso CBool(IIf(goSecurity.AuthorizedCPRM3(), _
                                            tPatterns(x).bCPRM3, Not tPatterns(x).bCPRM3)) Then
                    ' Grows the result by one slot per match; y counts the matches so far.
                    ReDim Preserve tResults(y)
                    tResults(y) = tPatterns(x).Clone
                    y = y + 1
                End If
            Next x

            Return tResults

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the settings array from the registry and the settings file. With CPRM5
    ''' authorization it first removes custom keys and recreates custom detectors from the
    ''' CustomPatterns table. Then every registry key, built-in or custom, gets a new entry with a
    ''' fresh detector instance, sub-pattern settings, strength thresholds and plottable settings,
    ''' and the enabled count is recomputed.
    ''' </summary>
    Private Sub LoadPatternInfo(ByRef atPatternInfo() As CPatternSettings)

        Dim x As Integer, y As Integer, z As Integer
        Dim sClass As String, sType As String
        Dim oIni As CIni, oCustomIni As CIni
        Dim sPatternID As String, sPatternName As String, asPatternCodes() As String
        Dim oSubPattern As CSubPatternSettings, tPattern As CPatternBase
        Dim sSubSection As String, sKey As String, sShortClass As String, tCustomPattern As CPatternBase

        oIni = New CIni(msSettingsPath, "Ini")
        mnNumPatternsEnabled = 0

        If goSecurity.AuthorizedCPRM5() Then

            ' Remove any previously loaded custom patterns.
            For x = 0 To gcolPatterns.Count - 1
                ' The For bound is fixed at the starting count, so this guard stops the loop once
                ' removals shrink the list; stepping x back after RemoveAt rechecks the key that
                ' moved into slot x. Example: keys A, B;1, B;2, C remove B;1 at x = 1, recheck x =
                ' 1 and remove B;2, then keep C and exit at x = 2.
                If x >= gcolPatterns.Count Then Exit For
                sKey = gcolPatterns.GetKey(x)
                If sKey.IndexOf(";") >= 0 Then
                    gcolPatterns.RemoveAt(x)
                    x = x - 1
                End If
            Next x

            ' Load the custom patterns entirely before loading any other patterns.
            oCustomIni = New CIni(msSettingsPath, "CustomPatterns")
            Dim slKeys As SortedList

            slKeys = New SortedList
            ' The section maps class strings to custom names; only classes from the two detector
            ' libraries named below are recreated.
            If oCustomIni.GetItemListInSection("Pattern", slKeys) Then
                For x = 0 To slKeys.Count - 1
                    sClass = slKeys.GetKey(x).ToString
                    If sClass.StartsWith("VTPatternsThree110") OrElse sClass.StartsWith("VTPatternsFour110") Then

                        ' Add the custom pattern.
                        sShortClass = Right(sClass, sClass.Length - sClass.IndexOf(".") - 1)
                        ' sShortClass is the text after the first dot of the class string, and it
                        ' selects which detector type to create.
                        If sShortClass = "CPatternFibonacci3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternFibonacci3
                        ElseIf sShortClass = "CPatternCandle3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternCandle3
                        ElseIf sShortClass = "CPatternGap3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternGap3
                        ElseIf sShortClass = "CPatternSaucer3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternSaucer3
                        ElseIf sShortClass = "CPatternVolume3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternVolume3
                        ElseIf sShortClass = "CPatternSupportResistance3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternSupportResistance3
                        ElseIf sShortClass = "CPatternConsolidations3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternConsolidations3
                        ElseIf sShortClass = "CPatternTrendlines3" Then
                            tCustomPattern = New VTPatternsThree110.CPatternTrendlines3
                        ElseIf sShortClass = "CPatternHeadShoulders" Then
                            tCustomPattern = New VTPatternsFour110.CPatternHeadShoulders
                        ElseIf sShortClass = "CPatternTopBottom" Then
                            tCustomPattern = New VTPatternsFour110.CPatternTopBottom
                        ElseIf sShortClass = "CPatternCupHandle" Then
                            tCustomPattern = New VTPatternsFour110.CPatternCupHandle
                        ElseIf sShortClass = "CPatternChannels" Then
                            tCustomPattern = New VTPatternsFour110.CPatternChannels
                        ElseIf sShortClass = "CPatternScallops" Then
                            tCustomPattern = New VTPatternsFour110.CPatternScallops
                        ElseIf sShortClass = "CPatternRanges" Then
                            tCustomPattern = New VTPatternsFour110.CPatternRanges
                        End If
                        ' Flags are set before registering so the registry key and the later loads
                        ' treat the detector as custom. AddCustomPattern appends to
                        ' matPatternInfo, but that array is replaced by the rebuild below.
                        tCustomPattern.SystemRun = True
                        tCustomPattern.Custom = True
                        tCustomPattern.CustomName = slKeys.GetValueList()(x).ToString
                        AddCustomPattern(sClass, tCustomPattern)
                    End If
                Next x
            End If

            oCustomIni.Dispose()

        End If

        ' Now pick up all the rest of the patterns.
        ReDim atPatternInfo(gcolPatterns.Count - 1)
        ' x tracks position within the For Each: the Values of a SortedList enumerate in key
        ' order, so GetKey(x) names the key of the current value.
        x = 0

        For Each tPattern In gcolPatterns.Values
            tPattern.NumBarsToRun = mnMaxBars

            atPatternInfo(x) = New CPatternSettings
            With atPatternInfo(x)
                .oPlotInfo = New CPlotTemplate(enuPlotType.enuPlotTypePatterns)

                sClass = gcolPatterns.GetKey(x)
                ' Custom keys carry the class before the semicolon, and that class string becomes
                ' the ProgID.
                If sClass.IndexOf(";") >= 0 Then
                    sShortClass = Left(sClass, sClass.IndexOf(";"))
                    .oPlotInfo.ProgID = sShortClass
                    .bCustom = True
                Else
                    .oPlotInfo.ProgID = gcolPatterns.GetKey(x)
                End If
                ' CreateObject makes a new instance from the ProgID, so the entry's detector is a
                ' separate object from the registry one; the custom name is copied over from the
                ' registry object next.
                tPattern = CreateObject(.oPlotInfo.ProgID)
                tPattern.NumBarsToRun = mnMaxBars
                .oPlotInfo.Plottable = tPattern

                .Pattern.CustomName = CType(gcolPatterns(sClass), CPatternBase).CustomName
                .bCPRM3 = tPattern.CPRM3

                sType = ""
                If .bCustom Then
                    sType = "Custom_"
                    sPatternID = tPattern.CustomName
                    sPatternName = tPattern.CustomName
                Else
                    If .bCPRM3 Then sType = "CPRM3_"
                    sPatternID = tPattern.UniqueID
                    sPatternName = tPattern.Name
                End If
                .sPatternID = sPatternID
                ' Produces the Custom_Patterns_, CPRM3_Patterns_ or Patterns_ prefix, the same
                ' section names EditSettings writes.
                sType = sType & "Patterns_"

                If .bCustom Then
                    ' Must first allow the custom pattern methods to "know" that they are custom.
                    tPattern.Custom = True
                    ' The saved custom name and parameters override the values copied from the
                    ' registry object; missing keys keep those values.
                    .Pattern.CustomName = oIni.LoadData(sType & sPatternID, "CustomName", .Pattern.CustomName)
                    For z = 0 To CType(.Pattern, CPlottableBase).NumParameters - 1
                        CType(.Pattern, CPlottableBase).ParameterValue(z) = _
                                oIni.LoadData(sType & sPatternID, "Parameter" & z, CType(.Pattern, CPlottableBase).ParameterValue(z))
                    Next z
                End If

                ' Always replace all the sub-patterns with the current sub-pattern info.
                asPatternCodes = tPattern.GetAllPatternCodes
                ' Sub-pattern settings are rebuilt from the detector's current codes every time,
                ' so codes it no longer reports lose their settings, and new codes start enabled,
                ' with DisplayInFL True and the enuPatternTermSML term.
                For y = 0 To asPatternCodes.Length - 1
                    oSubPattern = New CSubPatternSettings
                    oSubPattern.PatternCode = asPatternCodes(y)
                    sSubSection = sType & sPatternID & "_" & oSubPattern.PatternCode
                    oSubPattern.Name = tPattern.PatternDescriptionFromCode(asPatternCodes(y))
                    oSubPattern.UniqueID = sPatternID
                    oSubPattern.Enabled = oIni.LoadData(sSubSection, "Enabled", True)
                    oSubPattern.DisplayInFL = oIni.LoadData(sSubSection, "DisplayInFL", True)
                    oSubPattern.PatternTerm = oIni.LoadData(sSubSection, "Term", CPatternPlotManager.enuPatternTerm.enuPatternTermSML)
                    .colSubPatterns.Add(oSubPattern.PatternCode, oSubPattern)
                Next y

                ' Enabled comes from the Patterns_ plus name section with a default of False, so
                ' an entry with no saved flag stays off.
                .bEnabled = oIni.LoadData("Patterns_" & sPatternName, "Enabled", False)
                .nPatternTerm = oIni.LoadData(sType & sPatternID, "Term", CPatternPlotManager.enuPatternTerm.enuPatternTermSML)
                .bDisplayInFL = oIni.LoadData(sType & sPatternID, "DisplayInFL", True)
                .bCPRM3 = tPattern.CPRM3

                ' Load the strength custom flag and load the minimums.
                .bCustomStrength = oIni.LoadData(sType & sPatternID, "CustomStrength", False)
                ReDim .anMinHits(4)
                ReDim .afMinProfit(4)

                ReDim .anMinHitsAuto(4)
                ReDim .afMinProfitAuto(4)

                ' User thresholds default to 5 hits at every level and to profits of 2 * (z - 1),
                ' i.e. 0, 2, 4, 6 and 8 for levels 1 to 5. The automatic thresholds come from the
                ' detector's own defaults.
                For z = 1 To 5
                    .anMinHits(z - 1) = oIni.LoadData(sType & sPatternID, "MinHits" & z, 5)
                    .afMinProfit(z - 1) = oIni.LoadData(sType & sPatternID, "MinProfit" & z, CSng(2 * (z - 1)))

                    .anMinHitsAuto(z - 1) = tPattern.MinHitsDefault(z - 1)
                    .afMinProfitAuto(z - 1) = tPattern.MinProfitDefault(z - 1)
                Next z


                ' Loads the plottable settings from the same section EditSettings saves them to.
                CPlottableUtil.LoadPlottable(atPatternInfo(x).oPlotInfo.Plottable, True, True, oIni, sType & sPatternID)

                If .bEnabled Then mnNumPatternsEnabled = mnNumPatternsEnabled + 1

            End With

            x = x + 1

        Next
        ' moResults.NumPatterns mirrors the enabled count.
        moResults.NumPatterns = mnNumPatternsEnabled

        oIni.Dispose()

    End Sub

    ''' <summary>
    ''' Blocks the caller until the background classification load has finished or 30 seconds have
    ''' passed since the call, polling every 10 ms. It returns the same way in both cases, so
    ''' callers cannot tell a timeout from completion.
    ''' </summary>
    Public Sub WaitLoadSettingsDeferred()

        Dim sSave As String = String.Empty
        Try

            Dim dTimeOut As Date

            dTimeOut = Now

            Do While Not mbClassificationsLoaded AndAlso dTimeOut.AddSeconds(30).CompareTo(Now) > 0
                Threading.Thread.Sleep(10)
            Loop

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Sub

    ''' <summary>
    ''' Thread pool worker queued by LoadSettings. For each non-custom entry it picks a database
    ''' with ClassificationsDB, replaces colStrength with a new SortedList and fills it with hit
    ''' counts and average profits keyed by PatternKey. An entry with no database gets an empty
    ''' list, which makes SetStrengths leave strengths untouched. Sets mbClassificationsLoaded at
    ''' the end.
    ''' </summary>
    Private Sub LoadClassificationsDoIt(ByVal oState As Object)

        Dim tPattern As CPatternSettings
        Dim oDB As CADOConnection, sSQL As String, oRS As IDataReader, bBasic As Boolean

        ' Load the strength list for each pattern.
        For Each tPattern In matPatternInfo
            With tPattern
                ' Do not loading ranking data for the custom patterns.
                If .bCustom Then
                    ' Custom entries keep whatever colStrength they had; SetStrengths gives them
                    ' the top level without reading it.
                    Continue For
                End If

                oDB = ClassificationsDB(.sPatternID, tPattern.bCPRM3, bBasic)
                .colStrength = New SortedList
                If oDB IsNot Nothing Then
                    ' The name passes through SQLFixup before it is placed in the query. The CPRM3
                    ' filter is added only when the rows come from the second database, the same
                    ' one ClassificationsDB queries with that filter.
                    sSQL = String.Format("SELECT [PatternKey], [Hits], [AvgProfit] FROM [{0}] WHERE [PatternName]='{1}'", _
                                            PATTERNS_TABLE, modDBUtils.SQLFixup(.sPatternID))
                    If Not bBasic Then
                        sSQL = sSQL & String.Format(" And [CPRM3] = {0}", .bCPRM3)
                    End If
                    oRS = oDB.GetDataReader(sSQL)
                    Using oRS
                        Do While oRS.Read
                            ' SortedList.Add raises an exception if a PatternKey appears twice for
                            ' the same pattern.
                            .colStrength.Add(CStr(oRS("PatternKey")), _
                                             New CPatternStrength(oRS("Hits"), oRS("AvgProfit")))
                        Loop
                    End Using
                End If
            End With
        Next tPattern

        mbClassificationsLoaded = True

    End Sub

    ''' <summary>
    ''' Maps a term to its Fibonacci flag; any other term returns False.
    ''' </summary>
    Public Function FibonacciEnabled(ByVal nTerm As enuTerm) As Boolean

        Dim sSave As String = String.Empty
        Try

            Select Case nTerm
                Case enuTerm.enuTermShort
                    Return mbFibonacciST
                Case enuTerm.enuTermMedium
                    Return mbFibonacciMT
                Case enuTerm.enuTermLong
                    Return mbFibonacciLT
                Case Else
                    Return False
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try

    End Function

#Region "Private Interface"

    ''' <summary>
    ''' Decides whether a detector should run now and from which bar. Returns False when moPRCMDB,
    ''' which library or CPRM3 detectors need, is missing, or when the computed start lies outside
    ''' the series; AnalyzePatterns then reuses stored results. nStartRec is 0 for a full run, one
    ''' past the last analysed bar for an incremental run, and never more than mnMaxBars bars before
    ''' the last bar.
    ''' </summary>
    Private Function SetupAnalysis(ByVal oDP As CNSDPBase, ByVal oPattern As CPatternBase, _
                                    ByRef nStartRec As Integer) As Boolean

        nStartRec = 0

        If CType(oPattern, CPlottableBase).LibraryID > 0 OrElse oPattern.CPRM3 Then
            If moPRCMDB Is Nothing Then Return False
        End If

        ' Determine if the pattern results is to be entirely redone or picked up from a previous run.  This
        '   decision is based upon the fact that most patterns require a minimum of one bar after the pattern
        '   is formed to allow it to be confirmed.  This rule is not quite true (for instance moving average
        '   crossover pattern require the lines to cross; if this occurs on the current bar, this pattern
        '   has been complete even if they cross on the current bar).  So, the rule will generally be that
        '   if a pattern was "forming" on the last bar in a stat's file for a symbol and the symbol has
        '   not updated since (the last date in the stats file matches the last bar in the price data file),
        '   then the pattern's analysis will be rerun only on those bars after the stats file's date.  In
        '   all other cases, the entire analysis will be rerun.
        '
        '   For example consider a symbol analyzed with patterns previously; the last bar in the symbol's
        '   pricedata was "12" month and the top pattern on the exponential moving average's "top formation"
        '   pattern was on the "10" month.  If no additional prices were downloaded for this symbol and no
        '   settings were changed, then the pattern can be rerun from bar 11.  Once prices were downloaded
        '   or a setting is changed, then the pattern must be reanalyzed from the beginning (bar 0) of the
        '   price file.
        Dim bStats As Boolean, dSettings As Date, dLastBar As Date
        Dim sKey As String

        sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(oDP.Symbol, oDP.Country, oDP.Exchange, _
                                            oDP.SymbolType, oDP.Periodicity, oDP.Compression)
        moResults.SymbolIndex = moResults.GetSymbolIndex(oDP.Symbol, oDP.Country, oDP.Exchange, _
                                                         oDP.SymbolType, oDP.Periodicity, oDP.Compression)

        ' bStats is False when nothing is stored for this detector and symbol, which leaves
        ' nStartRec at 0.
        bStats = moResults.GetStatInfo(oPattern.UniqueID, dLastBar, dSettings, mbMemoryDatabase, sKey)

        ' Custom patterns must always completely rerun since their behavior can change drastically
        ' without user's knowing about it.
        If bStats AndAlso oPattern.UsesPriorResults AndAlso Not oPattern.Custom Then

            ' All three must hold: the last analysed bar lies after the first bar and not after
            ' the last bar, and the stats are newer than mdSettingsDate. Example: bars 0 to 99
            ' with the last analysed bar equal to bar 90 start at 91; with no new bars the last
            ' analysed bar is bar 99, the start becomes 100, and the range check below returns
            ' False.
            If dLastBar > oDP.Date(0) And _
                dLastBar <= oDP.Date(oDP.NumRec - 1) And _
                dSettings > mdSettingsDate Then

                nStartRec = oDP.FindRecordByDate(dLastBar) + 1
            Else
                nStartRec = 0
            End If
        End If

        ' Example: 400 bars and a start of 0 give 399 - 0 > 250, so the start moves to 149 when
        ' mnMaxBars is 250.
        If oDP.NumRec - 1 - nStartRec > mnMaxBars Then
            nStartRec = oDP.NumRec - 1 - mnMaxBars
        End If

        ' Rejecting a start at or past NumRec is how an up-to-date series skips re-running.
        If nStartRec >= oDP.NumRec OrElse nStartRec < 0 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Records, under the results lock, the date of the last analysed bar and the analysis time;
    ''' SetupAnalysis reads these back on the next run.
    ''' </summary>
    Private Sub SaveAnalysisStats(ByVal sPatternName As String, ByVal dLastBarDate As Date, _
                                        ByVal dAnalysisDate As Date, _
                                        oDP As CNSDPBase)

        SyncLock moResults
            moResults.SaveAnalysisStats(sPatternName, dLastBarDate, dAnalysisDate, mbMemoryDatabase, oDP)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Opens the basic classification database from the user application folder if the file exists;
    ''' otherwise moBasicDB stays Nothing.
    ''' </summary>
    Private Sub OpenBasicDatabase()

        Dim sPath As String, tFile As System.IO.FileInfo

        sPath = modAppUtils.UserAppPath & "\" & DB_BASIC
        tFile = New System.IO.FileInfo(sPath)

        If tFile.Exists Then
            moBasicDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            moBasicDB.Open()
        End If

    End Sub

    ''' <summary>
    ''' Opens the second classification database the same way; moPRCMDB stays Nothing when the file
    ''' is missing.
    ''' </summary>
    Private Sub OpenPCRMDatabase()

        Dim sPath As String, tFile As System.IO.FileInfo

        sPath = modAppUtils.UserAppPath & "\" & DB_PCRM
        tFile = New System.IO.FileInfo(sPath)

        If tFile.Exists Then
            moPRCMDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            moPRCMDB.Open()
        End If

    End Sub

    ''' <summary>
    ''' Grades each result into levels 1 to 5. Custom entries always get level 5. Others start at
    ''' level 1 and take the highest level whose hit and profit minimums are both met by the
    ''' classification data for the result's key, using the user minimums when bCustomStrength is
    ''' set and the detector defaults otherwise. With no classification data at all, strengths are
    ''' left as they came.
    ''' </summary>
    Private Sub SetStrengths(ByVal nPatternIndex As Integer, ByRef atResults() As CPatternBase.TypePatternResult)

        Dim afMinProfit() As Single, anMinHits() As Integer
        Dim y As Integer, x As Integer
        Dim oStrength As CPatternStrength

        If matPatternInfo(nPatternIndex).bCustom Then
            ' Custom patterns always get the highest strength.
            For x = 0 To atResults.Length - 1
                atResults(x).nStrength = enuPatternPower.enuPatternPower5
            Next x
        Else
            If matPatternInfo(nPatternIndex).colStrength.Count = 0 Then Return

            ' Pick either the user's minimums or the automatic minimums.
            With matPatternInfo(nPatternIndex)
                If .bCustomStrength Then
                    anMinHits = .anMinHits
                    afMinProfit = .afMinProfit
                Else
                    anMinHits = .anMinHitsAuto
                    afMinProfit = .afMinProfitAuto
                End If
            End With

            ' Compute the final strength of each pattern.
            For x = 0 To atResults.Length - 1
                atResults(x).nStrength = enuPatternPower.enuPatternPower1
                ' The non-generic SortedList indexer returns Nothing for an unknown key, so keys
                ' absent from the classification data stay at level 1.
                oStrength = matPatternInfo(nPatternIndex).colStrength(atResults(x).sPatternKey)
                If oStrength IsNot Nothing Then
                    oStrength = matPatternInfo(nPatternIndex).colStrength(atResults(x).sPatternKey)
                    ' Later levels overwrite earlier ones, so the highest passing level wins even
                    ' if a lower one failed. Example: 12 hits and 5.0 average profit against
                    ' minimum hits of 5 and minimum profits 0, 2, 4, 6, 8 pass levels 1 to 3 and
                    ' give level 3.
                    For y = 0 To anMinHits.Length - 1
                        If oStrength.nHits >= anMinHits(y) And oStrength.fAvgProfit >= afMinProfit(y) Then
                            atResults(x).nStrength = y + 1
                        End If
                    Next y
                End If
            Next x
        End If

    End Sub

    ' Search the functions that assign this array.
    Public Structure TypePatternExitData
        ''' <summary>
        ''' Entry and exit bars and trade statistics for one pattern result, filled by the private
        ''' CalculateProfitStats; the structure's own method computes fProfit, fAPR and fWDD.
        ''' </summary>
        Public nEntryRec As Integer
        Public nExitRec As Integer
        Public fProfit As Single
        Public fAPR As Single
        Public fWDD As Single
        Public nBars As Integer

        ''' <summary>
        ''' Fills fProfit and fAPR from a profit calculation between the entry and exit bars and
        ''' raises fWDD to the largest adverse move after entry. Does nothing when the direction is
        ''' none, leaving the fields as they were. The profit call uses the structure's own
        ''' nEntryRec and nExitRec while the drawdown loop uses the parameters; the caller passes
        ''' the same values for both.
        ''' </summary>
        Public Sub CalculateProfitStats(ByVal fEntryPrice As Single, ByVal fExitPrice As Single, _
                                                ByVal nEntryRec As Integer, ByVal nExitRec As Integer, _
                                                ByVal oDP As CNSDPBase, _
                                                ByVal nDirection As VelnoMex.modSignals.enuSigSign)

            Dim sSave As String = String.Empty
            Try

                Dim nTBO() As Integer
                Dim fWDD As Single, x As Integer, nBarsPerYear As Integer, oDPEx As IOTDP
                Dim oPData As IProfitData, tProfit As VelnoMex.modProfit.TypeProfit

                If nDirection = VelnoMex.modSignals.enuSigSign.enuNone Then Return

                oDPEx = oDP
                nBarsPerYear = oDPEx.TradePeriodPC.NumBarsPerYear
                nTBO = oDPEx.ArrTBO
                oPData = oDP.ProfitData

                tProfit.Calculate(nTBO, nBarsPerYear, oPData, 0, nDirection, Me.nEntryRec, _
                                    fEntryPrice, Me.nExitRec, fExitPrice)

                ' The net percentage and net APR are taken from the computed profit record.
                fProfit = tProfit.fPctNet
                fAPR = tProfit.fAPRNet

                ' Drawdown is measured against the entry bar's close for each bar after entry up
                ' to the exit: long is (close - low) / close * 100, short is (high - close) /
                ' close * 100, and negatives count as 0. Example: an entry close of 50 and a later
                ' low of 45 give 10 for a long trade.
                For x = nEntryRec + 1 To nExitRec

                    ' Save the maximum "drawdown" from the entry price within this trade.
                    If nDirection = VelnoMex.modSignals.enuSigSign.enuLong Then
                        fWDD = Math.Max((oDP.Close(nEntryRec) - oDP.Low(x)) / oDP.Close(nEntryRec) * 100, 0)
                    Else
                        fWDD = Math.Max((oDP.High(x) - oDP.Close(nEntryRec)) / oDP.Close(nEntryRec) * 100, 0)
                    End If
                    ' fWDD only rises, so it ends holding the worst bar; a fresh array element
                    ' starts it at 0.
                    If fWDD > Me.fWDD Then Me.fWDD = fWDD
                Next x

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Sub

    End Structure

    ''' <summary>
    ''' Simulates a trade for each result: entry at the close of the pattern's end bar, exit chosen
    ''' by a pivot stop whose term depends on the pattern's length, and exit at the last bar when no
    ''' stop signal fires. The statistics are written back into atPatternResult, which is what
    ''' AnalyzePatterns keeps; the returned array holds the per-result exit data.
    ''' </summary>
    Private Function CalculateProfitStats(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, _
                                            ByRef atPatternResult() As CPatternBase.TypePatternResult) As TypePatternExitData()

        Dim atReturn(atPatternResult.Length - 1) As TypePatternExitData
        Dim fExitPrice As Single, fEntryPrice As Single, x As Integer, nBarsInTrade As Integer
        Dim nNextPivot As CStopBase, nDefined As CStopBase, nSystem As CStopBase
        Dim tExit As INSStops.TypeExitInfo

        ' All three stop objects are the same class and differ only in term, plus the medium one's
        ' entry and price settings below.
        nNextPivot = New VTStops110.CStops_NextPivotPoint
        nDefined = New VTStops110.CStops_NextPivotPoint
        nSystem = New VTStops110.CStops_NextPivotPoint

        nNextPivot.Term = enuTerm.enuTermShort
        nDefined.Term = enuTerm.enuTermMedium
        nSystem.Term = enuTerm.enuTermLong

        ' Set to match exit defaults.
        nDefined.EntryCalcOption = INSStops.enuEntryCalcOptions.enuHighLow
        nDefined.UseClosePrice = True
        nDefined.Unit = enuPriceUnit.enuPriceUnitPercent

        Try

            For x = 0 To atPatternResult.Length - 1

                ' Get the definition of a short/medium/long-term pattern.  This is defined
                ' here as the number of bars form the first bar of the pattern to the last bar
                ' of the pattern.  The term is about the optimum stop for the pattern.
                nBarsInTrade = oDP.FindRecordByDate(atPatternResult(x).dEndDate) - _
                                    oDP.FindRecordByDate(atPatternResult(x).dStartDate) + 1

                ' Enter the patern on the last date and exit when one is found unless a pivot is made in the 
                'oposite dirction beforen the first found exit.
                atReturn(x).nEntryRec = oDP.FindRecordByDate(atPatternResult(x).dEndDate)
                atReturn(x).nExitRec = oDP.NumRec - 1
                fEntryPrice = oDP.Close(atReturn(x).nEntryRec)
                ' The exit record starts at the last bar and is handed to the chosen stop's
                ' CalculateExit.
                tExit.nExitBar = atReturn(x).nExitRec

                ' Length counts bars inclusively from start to end: a pattern from bar 10 to bar
                ' 20 is 11 bars. Up to 16 bars uses the short-term stop, 33 or more the long-term
                ' stop, and 17 to 32 the medium one.
                If nBarsInTrade <= 16 Then

                    ' Short term patterns use the next opposite pivot point as the exit.
                    nNextPivot.CalculateExit(atPatternResult(x).nDirection, _
                        oDP, oIndicatorLib, atReturn(x).nEntryRec, oDP.Close(atReturn(x).nEntryRec), False, Nothing, Nothing, tExit)

                ElseIf nBarsInTrade >= 33 Then

                    ' Long term patterns use the system exits.

                    nSystem.CalculateExit(atPatternResult(x).nDirection, _
                        oDP, oIndicatorLib, atReturn(x).nEntryRec, oDP.Close(atReturn(x).nEntryRec), False, Nothing, Nothing, tExit)

                Else

                    ' Medium term patterns use the defined exits.
                    nDefined.CalculateExit(atPatternResult(x).nDirection, _
                        oDP, oIndicatorLib, atReturn(x).nEntryRec, oDP.Close(atReturn(x).nEntryRec), False, Nothing, Nothing, tExit)

                End If

                With atReturn(x)
                    .nExitRec = tExit.nExitBar
                    ' A nonzero exit signal means the stop fired and its exit bar is used;
                    ' otherwise the trade stays open to the last bar.
                    If tExit.nSigExit <> CType(0, enuStops) Then
                        fExitPrice = oDP.Close(.nExitRec)
                    Else
                        ' Exit on the long term exit as if it is still the last pattern.
                        .nExitRec = oDP.NumRec - 1
                        fExitPrice = oDP.Close(.nExitRec)
                    End If

                    .CalculateProfitStats(fEntryPrice, fExitPrice, .nEntryRec, .nExitRec, oDP, _
                                            atPatternResult(x).nDirection)

                    ' Bars held, e.g. entry at bar 80 and exit at bar 95 give 15. The signal is
                    ' cleared next because tExit is reused for the following result.
                    .nBars = .nExitRec - .nEntryRec

                    ' Reset the exit flag if it was one idnicating a pivot stop.
                    tExit.nSigExit = CType(0, enuStops)

                    ' Set values in the pattern result to these profit stats.
                    atPatternResult(x).fProfit = .fProfit
                    atPatternResult(x).nBarsInTrade = .nBars
                    atPatternResult(x).fAPR = .fAPR
                    atPatternResult(x).fWDD = .fWDD
                End With

            Next x

        Catch ex As Exception
            Throw ex
        Finally
        End Try

        Return atReturn

    End Function

    ''' <summary>
    ''' Grades results for one detector with that detector's default minimums rather than the
    ''' user's, using classification data already loaded into the matching settings entry. Leaves
    ''' the results untouched when no classification database has the detector or no settings entry
    ''' matches its Name.
    ''' </summary>
    Public Sub LoadSystemStrengths(ByVal oPattern As CPatternBase, ByRef atResults() As CPatternBase.TypePatternResult)
        Dim sSave As String = String.Empty
        Try

            Dim bBasic As Boolean
            Dim oID As CADOConnection, x As Integer, y As Integer, z As Integer

            oID = ClassificationsDB(oPattern.UniqueID, oPattern.CPRM3, bBasic)
            If oID Is Nothing Then Return

            ' Find the index (if possible) of the current pattern.
            For x = 0 To matPatternInfo.Length - 1
                If CType(matPatternInfo(x).Pattern, CPlottableBase).Name Is CType(oPattern, CPlottableBase).Name Then Exit For
            Next x
            ' A pattern that is not registered (its library is not licensed) has no strengths.
            If x = matPatternInfo.Length Then Return

            ' Compute the final strength of each pattern.
            For y = 0 To atResults.Length - 1

                atResults(y).nStrength = enuPatternPower.enuPatternPower1

                ' Keys absent from the loaded data stay at level 1; otherwise the highest of the
                ' five levels whose hit and profit defaults are both met wins, as in SetStrengths.
                If matPatternInfo(x).colStrength.ContainsKey(atResults(y).sPatternKey) Then
                    For z = 0 To 4
                        If (CType(matPatternInfo(x).colStrength(atResults(y).sPatternKey), CPatternStrength).nHits >= oPattern.MinHitsDefault(z) And _
                                CType(matPatternInfo(x).colStrength(atResults(y).sPatternKey), CPatternStrength).fAvgProfit >= oPattern.MinProfitDefault(z)) Then

                            atResults(y).nStrength = z + 1
                        End If
                    Next z
                End If

            Next y
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends atResults to atFinalResults and stamps each appended entry with the pattern name and
    ''' custom flag, plus the custom name as description for custom entries. Empty input changes
    ''' nothing.
    ''' </summary>
    Private Sub AddToFinalResults(ByVal sPatternName As String, ByRef atResults() As CPatternBase.TypePatternResult, _
                        ByRef atFinalResults() As CPatternBase.TypePatternResult, ByVal bCustom As Boolean, _
                        ByVal sCustomName As String)

        Dim nStart As Integer, nAdd As Integer

        If atResults Is Nothing OrElse atResults.Length <= 0 Then

        Else

            If atFinalResults Is Nothing Then
                ReDim atFinalResults(atResults.Length - 1)
                nStart = 0
            Else
                nStart = atFinalResults.Length
                ' Example: seven existing entries and three new ones grow the array to upper bound
                ' 9, and the new entries land at 7, 8 and 9.
                ReDim Preserve atFinalResults(nStart + atResults.Length - 1)
            End If

            ' Finally, set the pattern name and save to final file.
            For nAdd = 0 To atResults.Length - 1

                atFinalResults(nStart + nAdd) = atResults(nAdd)
                atFinalResults(nStart + nAdd).sPatternName = sPatternName
                atFinalResults(nStart + nAdd).bCustom = bCustom

                If bCustom Then
                    atFinalResults(nStart + nAdd).sDescription = sCustomName
                End If

            Next nAdd
        End If

    End Sub

    ''' <summary>
    ''' Chooses which classification database has rows for a pattern. The basic database is checked
    ''' first; the second is checked when the basic one had no row or the pattern is CPRM3, and a
    ''' match there wins and clears bBasic. bBasic is True whenever the basic connection exists,
    ''' even without a row, and Nothing is returned when neither database has the pattern.
    ''' </summary>
    Private Function ClassificationsDB(ByVal sPatternName As String, bCPRM3 As Boolean, ByRef bBasic As Boolean) As CADOConnection

        Dim oID As CADOConnection, sSQL As String

        sSQL = "Select Top 1 [PatternName] From Classifications Where [PatternName] = '" & modDBUtils.SQLFixup(sPatternName) & "'"

        ' Check for basic pattern data.
        If moBasicDB IsNot Nothing Then
            bBasic = True
            Using oRS As OleDb.OleDbDataReader = moBasicDB.GetDataReader(sSQL)
                If oRS.Read Then oID = moBasicDB
            End Using
        End If

        ' The CPRM3 filter applies only to the second database; a Boolean concatenated into the
        ' string appears as True or False.
        sSQL = sSQL & " And [CPRM3] = " & bCPRM3
        If oID Is Nothing OrElse bCPRM3 Then
            If moPRCMDB IsNot Nothing Then
                Using oRS As OleDb.OleDbDataReader = moPRCMDB.GetDataReader(sSQL)
                    If oRS.Read Then
                        oID = moPRCMDB
                        bBasic = False
                    End If
                End Using
            End If
        End If

        Return oID

    End Function

    ''' <summary>
    ''' Case-insensitive search for a table name among the DAO table definitions of oDB.
    ''' </summary>
    Private Function TableExists(ByVal oDB As dao.Database, ByVal sTableName As String) As Boolean

        Dim x As Integer

        For x = 0 To oDB.TableDefs.Count - 1
            If StrComp(oDB.TableDefs(x).Name, sTableName, CompareMethod.Text) = 0 Then
                Return True
            End If
        Next x

        Return False

    End Function

    ''' <summary>
    ''' The setter mirrors the flag into moResults, so it can only be set after Initialize has
    ''' created the store. The flag also controls stats saving, stats lookup and whether
    ''' DeletePatternResults deletes stats.
    ''' </summary>
    Public Property MemoryDatabase() As Boolean

        Get
            Dim sSave As String = String.Empty
            Try

                Return mbMemoryDatabase

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            mbMemoryDatabase = Value
            moResults.MemoryDatabase = mbMemoryDatabase
        End Set
    End Property

    ''' <summary>
    ''' Counts registry objects, custom ones included; returns 0 before Initialize.
    ''' </summary>
    Public ReadOnly Property NumPatterns() As Integer
        Get
            Dim sSave As String = String.Empty
            Try

                If gcolPatterns IsNot Nothing Then
                    Return gcolPatterns.Count
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reflects the count from the last LoadPatternInfo or EditSettings.
    ''' </summary>
    Public ReadOnly Property PatternsEnabled() As Boolean
        Get
            Dim sSave As String = String.Empty
            Try

                Return mnNumPatternsEnabled > 0

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The index follows the sorted key order of the registry, the same order matPatternInfo has
    ''' after LoadPatternInfo; indices past the end return Nothing.
    ''' </summary>
    Public ReadOnly Property PatternID(ByVal nIndex As Integer) As String
        Get
            Dim sSave As String = String.Empty
            Try

                If gcolPatterns IsNot Nothing AndAlso nIndex <= gcolPatterns.Count - 1 Then
                    Return CType(gcolPatterns.GetByIndex(nIndex), CPatternBase).UniqueID
                Else
                    Return Nothing
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Get
    End Property

    Public ReadOnly Property RightEdge() As Integer
        Get
            Dim sSave As String = String.Empty
            Try

                Return mnRightEdge

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Get
    End Property

    Public ReadOnly Property PatternVisibility() As CPatternPlotManager.enuPatternVisibility
        Get
            Dim sSave As String = String.Empty
            Try

                Return mnPatternVisibility

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Stored stats must be newer than this stamp for SetupAnalysis to allow an incremental run.
    ''' </summary>
    Public ReadOnly Property SettingsDate() As Date
        Get
            Dim sSave As String = String.Empty
            Try

                Return mdSettingsDate

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try


        End Get
    End Property

    Public ReadOnly Property MaxBarsToRun() As Integer
        Get
            Dim sSave As String = String.Empty
            Try

                Return mnMaxBars

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Builds a new list mapping each registry object's UniqueID to its registry key.
    ''' SortedList.Add raises an exception on a repeated UniqueID; it is logged and the list stays
    ''' partly filled.
    ''' </summary>
    Public Sub GetSDKCollections(ByRef colAllPatterns As SortedList)

        Dim sSave As String = String.Empty
        Try

            Dim x As Integer, tPattern As CPatternBase

            colAllPatterns = New SortedList

            For x = 0 To gcolPatterns.Count - 1
                tPattern = gcolPatterns.GetByIndex(x)
                colAllPatterns.Add(tPattern.UniqueID, gcolPatterns.GetKey(x))
            Next x

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSave)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSave, False)
        End Try


    End Sub

#End Region


#End Region

End Class
