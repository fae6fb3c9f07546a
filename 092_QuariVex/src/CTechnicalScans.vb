' Runs stored scan formulas against one symbol's daily history at a time. Before evaluating, the
' class makes sure a shared history cache file is ready and that a single data-provider object
' exists. LoadDPData then pulls the symbol's bars out of the cache and refills that same object,
' and the Evaluate overloads hand it to a compiled formula. Formulas are kept as text files in a
' folder per list under the script IDE's lists path: SaveFormulaToVBAPath writes them, Compile
' compiles them and the delete methods remove them. Every public member logs exceptions accepted
' by FilterNativeException instead of throwing them, so a failing call returns False, Nothing or
' simply ends.
Option Explicit On
Option Strict Off

Imports VelnoMex.modStringUtils
Imports System.IO
Imports VelnoMex.modGlobals
Imports VelnoMex.modUtilityMain
Imports VTVBA110.modGlobals
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports VTVendorUtils110.modVendorUtils
Imports ZenveLor.modTextFiles

Public Class CTechnicalScans

#Region "Enums"
    ''' <summary>
    ''' Kind of formula text to save. SaveFormulaToVBAPath writes a matching header line for the
    ''' technical, float and boolean kinds, and no header for enuInvalid or enuNone.
    ''' </summary>
    Public Enum enuScanFormulaType
        enuInvalid
        enuTechnicalFormula
        enuFloatArray
        enuBoolArray
        enuNone
    End Enum
#End Region

    ''' <summary>
    ''' The formula files' extension, the script IDE's own (it compiles a list's folder's "*.txt"
    ''' files, and names them so in its error lines).
    ''' </summary>
    Friend Const FORMULA_EXTENSION As String = VTVBA110.CIDE.VBA_EXTENSION

#Region "Private Variables"
    ''' <summary>
    ''' Set by Initialize only once the data-provider object exists. Evaluate, Compile and
    ''' SaveFormulaToVBAPath call Initialize while it is False.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Set by InitializeCacheFile. TerminateCacheFile does nothing until it is True.
    ''' </summary>
    Private mbCacheFileInitialized As Boolean
    Private mnSymbolType As ZenveLor.enuSymbolType
    Private msVBAPath As String
    ''' <summary>
    ''' The single data-provider object that every LoadDPData call clears and refills. A caller
    ''' still holding it from one symbol sees the next symbol's bars after another load.
    ''' </summary>
    Private moDP As ZenveLor.COTDPBase
#End Region

    Public Sub New(ByVal nSymbolType As ZenveLor.enuSymbolType)
        mnSymbolType = nSymbolType
        ' The script IDE's folder of the scan lists (CIDE compiles a list's folder there as the
        ' list's project); the formulas are written in a folder a list.
        msVBAPath = VelnoMex.modAppUtils.UserAppPath & "\VBA\Lists"
    End Sub

#Region "Public Methods"
    Public Sub Initialize(ByVal bLoadCacheFile As Boolean)

        Dim sNativeError As String = String.Empty

        Try

            ' Runs first so that a repeated Initialize releases the cache file before preparing it
            ' again.
            Terminate()

            'Load our historical file
            If Not gbServerScans Then
                ' bLoadCacheFile is False for Compile and SaveFormulaToVBAPath, which only touch
                ' files, and True for Evaluate. In server-scan mode this step leaves the cache
                ' file alone.
                If bLoadCacheFile Then InitializeCacheFile()
            End If

            ' Without a data-provider manager the method leaves mbInitialized False, so the next
            ' Evaluate, Compile or save tries again.
            If goDPMgr Is Nothing Then Exit Sub

            'Create our dp (does not need to load the cache file)
            moDP = goDPMgr.CreateDP("DELL", "US", "NASDAQ", ZenveLor.enuSymbolType.enuSymbolTypeStock, New VelnoMex.CPeriod(ZenveLor.enuPeriodicity.enuPeriodDaily, 1))
            ' Set only after moDP exists, so it is True only when LoadDPData can write into
            ' moDP.
            mbInitialized = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the cache through goOneHistoryFile. Only a full omni scan creates a missing cache file
    ''' or loads an existing one here; otherwise loading waits for LoadDPData. The flag is set in
    ''' both cases, so Evaluate does not call this again.
    ''' </summary>
    Private Sub InitializeCacheFile()

        TerminateCacheFile()
        goOneHistoryFile.Initialize(True)

        If IsFullOmniScan() Then
            If Not goOneHistoryFile.Exists() Then
                goOneHistoryFile.Create()
            Else
                If Not goOneHistoryFile.Loaded Then goOneHistoryFile.Load()
            End If
        End If
        mbCacheFileInitialized = True

    End Sub

    Public Sub Terminate()

        Dim sNativeError As String = String.Empty

        Try

            ' Before the first successful Initialize, the cache file is left as it is.
            If Not mbInitialized Then Exit Sub

            'Clean up
            TerminateCacheFile()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub

    Private Sub TerminateCacheFile()

        If Not mbCacheFileInitialized Then Exit Sub

        ' Matches Initialize, which does not open the history file in server-scan mode.
        If Not gbServerScans Then
            goOneHistoryFile.Terminate()
        End If

    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property IsInitialized() As Boolean
        Get

            Dim sNativeError As String = String.Empty

            Try

                IsInitialized = mbInitialized

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try

        End Get
    End Property
#End Region

#Region "Evaluate"
    ''' <summary>
    ''' Sets up the class and cache on demand, loads the symbol's bars into the shared data-provider
    ''' object, and evaluates the formula over every loaded bar, index 0 to NumRec - 1. Returns
    ''' False when no usable history is found. It also returns False when a caught exception leaves
    ''' the function without a return value.
    ''' </summary>
    Public Function Evaluate(ByVal tSymbol As TypeSymbol, ByVal oFormula As VTVBA110.CVBATechnicalFormula) As Boolean

        Dim sNativeError As String = String.Empty

        Try

            If Not mbInitialized Then Initialize(True)
            If Not mbCacheFileInitialized Then InitializeCacheFile()
            If Not IsFullOmniScan() Then goProcess.ProcessMajor = TL(tSymbol.sSymbol & ": Evaluating technical criterias...")

            'Load dp data
            Dim oDP As ZenveLor.COTDPBase
            If Not LoadDPData(tSymbol, 250, False, oDP) Then Return False

            'Evaluate
            Return oFormula.Evaluate(oDP, 0, oDP.NumRec - 1, goIndiLib, False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the formula's float series and reports its last element through fValue. For a
    ''' 250-element series that is afValue(249). fValue keeps its old value whenever False is
    ''' returned.
    ''' </summary>
    Public Function Evaluate(ByVal tSymbol As TypeSymbol, ByVal oFormula As VTVBA110.CVBAFuncFloat, ByRef fValue As Single) As Boolean

        Dim sNativeError As String = String.Empty

        Try

            If Not mbInitialized Then Initialize(True)
            If Not mbCacheFileInitialized Then InitializeCacheFile()
            If Not IsFullOmniScan() Then goProcess.ProcessMajor = TL(tSymbol.sSymbol & ": Calculating sort value...")

            'Load dp data
            Dim oDP As ZenveLor.COTDPBase
            If Not LoadDPData(tSymbol, 250, False, oDP) Then Return False

            'Evaluate
            Dim afValue() As Single
            If oFormula.GetFloatData(oDP, goIndiLib, afValue) Then
                ' An empty or missing series counts as failure even though GetFloatData reported
                ' success.
                If afValue Is Nothing OrElse afValue.Length = 0 Then Return False
                fValue = afValue(afValue.Length - 1)
                Return True

            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function
#End Region

#Region "Compile"
    ''' <summary>
    ''' Compiles the list's formula folder as a script-IDE project and returns the errors as text in
    ''' sCompileErrors. Initialize(False) skips the cache file, which compiling does not use. If
    ''' goIDE is Nothing, sCompileErrors is left unchanged.
    ''' </summary>
    Public Sub Compile(ByVal sListName As String, ByRef sCompileErrors As String)

        Dim sNativeError As String = String.Empty

        Try

            If Not mbInitialized Then Initialize(False)
            If goIDE Is Nothing Then Exit Sub

            goIDE.Compile(ZenveLor.enuVBACompileProject.enuCompileLists, sListName, False, False, True, False, Nothing, sCompileErrors)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the formula to msVBAPath\sListName\sFormulaName.txt and overwrites any existing
    ''' file. Returns True only when the write completes.
    ''' </summary>
    Public Function SaveFormulaToVBAPath(ByVal sListName As String, ByVal nFormulaType As enuScanFormulaType, ByVal sFormulaName As String, ByVal sFormulaText As String) As Boolean

        Dim sNativeError As String = String.Empty

        Try

            If Not mbInitialized Then Initialize(False)

            Dim oWriter As StreamWriter
            Dim sText As String
            Dim sPath As String = msVBAPath & "\" & sListName

            ' The per-list folder is created on the first save. Directory.CreateDirectory also
            ' creates msVBAPath if it is missing.
            If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)

            'Write the formula file
            oWriter = New StreamWriter(sPath & "\" & sFormulaName & FORMULA_EXTENSION, False)
            ' Line breaks become spaces so the whole formula follows "Return " as one expression.
            ' For example, a technical formula "Close > 10" & vbCrLf & "And Volume > 0" is saved
            ' as "#TechnicalFormula", a line break, then "Return Close > 10 And Volume > 0".
            If nFormulaType = enuScanFormulaType.enuTechnicalFormula Then
                sText = "#TechnicalFormula" & vbCrLf & "Return " & sFormulaText.Replace(vbCrLf, " ")
            ElseIf nFormulaType = enuScanFormulaType.enuFloatArray Then
                sText = "#Float" & vbCrLf & "Return " & sFormulaText.Replace(vbCrLf, " ")
            ElseIf nFormulaType = enuScanFormulaType.enuBoolArray Then
                sText = "#Boolean" & vbCrLf & "Return " & sFormulaText.Replace(vbCrLf, " ")
            Else
                sText = "Return " & sFormulaText.Replace(vbCrLf, " ")
            End If
            oWriter.Write(sText)
            oWriter.Close()

            ' Reached only after Close succeeds, so a failed open or write leaves the function's
            ' default value of False.
            SaveFormulaToVBAPath = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function

    Public Sub DeleteList(ByVal oList As CSymbolList)

        Dim sNativeError As String = String.Empty

        Try

            Dim aoFiles() As FileInfo
            Dim nFile As Integer
            Dim oDir As New DirectoryInfo(msVBAPath & oList.ListFileName & "\")

            ' A missing folder ends the method without error.
            If Not oDir.Exists Then Exit Sub

            ' Only files named ListFileName_*.txt are removed. The directory itself and any
            ' other files are kept.
            aoFiles = oDir.GetFiles(oList.ListFileName & "_*" & FORMULA_EXTENSION)
            ' Any failed delete ends the loop and the exception goes to the outer handler, so the
            ' remaining files are kept.
            For nFile = 0 To aoFiles.Length - 1
                File.Delete(aoFiles(nFile).FullName)
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub

    Public Sub DeleteAllTechnicalFormulaLists()

        Dim sNativeError As String = String.Empty

        Try

            Dim aoFiles() As FileInfo
            Dim nFile As Integer
            Dim oDir As New DirectoryInfo(msVBAPath)

            If Not oDir.Exists Then Exit Sub

            ' Only *.txt files directly in msVBAPath are removed. Subdirectories are left
            ' alone.
            aoFiles = oDir.GetFiles("*" & FORMULA_EXTENSION)
            For nFile = 0 To aoFiles.Length - 1
                ' Only access-denied failures are skipped file by file. Any other exception stops
                ' the loop and is handled by the outer Catch.
                Try
                    File.Delete(aoFiles(nFile).FullName)
                Catch exAccess As UnauthorizedAccessException
                    'Skip files we are not allowed to delete
                End Try
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Sub
#End Region

#Region "LoadDPData"
    ''' <summary>
    ''' Fills the shared data-provider object with the symbol's cached daily bars and returns it
    ''' through oDP. Returns False in four cases: the cache has no history, the newest bar is too
    ''' old for the trading-day filter, Initialize has not created the object yet, or no bars were
    ''' added.
    ''' </summary>
    Public Function LoadDPData(ByVal tSymbol As TypeSymbol, ByVal nNumBarsToLoad As Integer, ByVal bForceLoadRegular As Boolean, ByRef oDP As ZenveLor.COTDPBase) As Boolean

        Dim sNativeError As String = String.Empty

        Try

            ' End date for the history lookup. It is the application's own clock when a fixed
            ' market date or lab mode is active, and the real clock otherwise.
            Dim dtLastPrevDay As Date = If((goProfile IsNot Nothing AndAlso goProfile.FixedMarketDate) Or goGlobals.LabModeBegin, goGlobals.OT_Now(), Date.Now)

            'Load our cache file if not done already
            If Not goOneHistoryFile.Loaded Then goOneHistoryFile.Load()

            'Load from our cache file ALWAYS
            Dim dtDates() As Date
            Dim afOpen() As Single
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            Dim afVolume() As Single
            Dim afAdjClose() As Single
            Dim nNumBarsFound As Integer
            If Not goOneHistoryFile.LoadHistory(tSymbol, dtLastPrevDay, 250, dtDates, afVolume, afOpen, afHigh, afLow, afClose, afAdjClose, nNumBarsFound) Then
                Return False
            End If
            ' A negative filter value turns the age check off. The age is counted in calendar days
            ' between the last date and the newest bar. With a filter of 3, a last complete date
            ' on a Friday and a newest bar on the Monday before give 4 days, so the symbol is
            ' rejected.
            If goGlobals.OmniScanFilterTradingDays >= 0 Then
                Dim dtLastDate As Date = If((goProfile IsNot Nothing AndAlso goProfile.FixedMarketDate) Or goGlobals.LabModeBegin, dtLastPrevDay.Date, gdStocksLastCompleteDate.Date)
                If dtLastDate.Subtract(dtDates(nNumBarsFound - 1).Date).TotalDays > goGlobals.OmniScanFilterTradingDays Then Return False
            End If

            'Populate our dp object
            If moDP Is Nothing Then Return False
            moDP.SetSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nType)
            moDP.OptionData = New COptionable(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange)
            ' Clears the previous symbol's calculations and bars before the new bars go in, so
            ' nothing from that symbol mixes with this one.
            moDP.RemoveCalculations(True)
            moDP.SetNumRec(0)
            moDP.AddBarsToDP(nNumBarsFound, afVolume, afOpen, afHigh, afLow, afClose, dtDates, afAdjClose, True, False)
            oDP = moDP

            'Must have something
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return False
            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & StrDup(2, vbNewLine) & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try

    End Function
#End Region

End Class
