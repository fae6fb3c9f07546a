' Keeps an in-memory, name-sorted list of named formulas, loads it from script files on disk, and
' performs the add, edit, rename, clone and delete operations that keep the list, the files and
' the compiled global project in step. GetInstance hands out one shared manager, and Initialize
' must then be called to fill the list. Initialize parses each file returned by
' CIDE.GetScriptFiles for its symbol, description and Return lines. Technical formulas are written
' to a .txt file under the application's VBA script folder, and each change to one triggers a
' global recompile; changes to non-technical formulas touch only the list. Each successful change
' raises one of the Named* events, and names are checked against a regex pattern and looked up
' case-insensitively by binary search over the sorted keys.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports NorraVel
Imports ZenveLor
Imports VTLanguage110
Imports VelnoMex
Imports VTEditor110

Public Class CNamedFormulaMgr

    ''' <summary>
    ''' Single shared manager handed out by GetInstance, created on the first call and reused by
    ''' every later call.
    ''' </summary>
    Private Shared moCriteriaLibraryMgr As CNamedFormulaMgr

    ''' <summary>
    ''' Filled lazily by the BuildingBlocksMgr property, so the building-blocks manager is only
    ''' fetched and initialized when a reserved-name check first needs it.
    ''' </summary>
    Private moBuildingBlocksMgr As CFormulaBuildingBlocksMgr
    ''' <summary>
    ''' Holds every loaded formula keyed by FormulaName. The SortedList keeps keys ordered by its
    ''' default comparer, which lets GetAllNames return names in index order and lets NameExists and
    ''' IndexOf binary search them. The 10 is only the starting capacity.
    ''' </summary>
    Private mcolNamedFormulaColl As New SortedList(10)
    ''' <summary>
    ''' Stays False until the first Initialize call finishes populating, so the invalid-file message
    ''' box in PopulateNamedFormulasColl can appear only during that first load.
    ''' </summary>
    Private mbIsInitialized As Boolean
    ''' <summary>
    ''' Default rule for formula names: a letter first, then any mix of letters, digits and
    ''' underscores, anchored at both ends so the whole name must match. IsValidName applies it with
    ''' IgnoreCase, so "rsi_14" passes while "14rsi" and "my-name" fail.
    ''' </summary>
    Private msValidationPattern As String = "^([A-Z][_A-Z0-9]*)$"

    ''' <summary>
    ''' Each of these events carries the affected formula in NamedFormulaEventArgs and is raised
    ''' only after the collection, and for technical formulas the file, has been updated;
    ''' NamedFormulaRenamed also carries the old name.
    ''' </summary>
    Public Event NamedFormulaAdded(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)
    Public Event NamedFormulaDeleted(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)
    Public Event NamedFormulaEdited(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)
    Public Event NamedFormulaDescChange(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)
    Public Event NamedFormulaRenamed(ByVal sender As Object, ByVal e As NamedFormulaEventArgs)

    '****************************************************************************
    'Get the Collection
    '****************************************************************************
    Public ReadOnly Property NamedFormulaCollection() As SortedList
        Get
            Dim sProcName As String = "NamedFormulaCollection"
            Dim sNativeExceptionInfo As String = String.Empty

            Try
                ' Returns the live internal list rather than a copy, so a caller that adds or
                ' removes entries through it bypasses name checks, file output and the Named*
                ' events.
                Return mcolNamedFormulaColl

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ' This catch runs only when FilterNativeException returns True; after logging, the
                ' getter ends with no Return, so the caller receives Nothing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh SortedList of only the formulas whose IsTechnical is True, keyed the same way
    ''' as the main list. The list is new on every call, but its entries are the same CNamedFormula
    ''' objects the manager holds, so edits made to them are shared.
    ''' </summary>
    Public ReadOnly Property TechnicalFormulaCollection() As SortedList
        Get
            Dim sProcName As String = "TechnicalFormulaCollection"
            Dim sNativeExceptionInfo As String = String.Empty

            Try
                Dim colReturn As New SortedList
                Dim nIndex As Integer
                Dim oNamedFormula As CNamedFormula

                ' With an empty main list the range 0 To -1 runs no iterations and an empty list
                ' is returned.
                For nIndex = 0 To (mcolNamedFormulaColl.Count - 1)
                    oNamedFormula = CType(mcolNamedFormulaColl.GetByIndex(nIndex), CNamedFormula)
                    If oNamedFormula.IsTechnical Then
                        colReturn.Add(oNamedFormula.FormulaName, oNamedFormula)
                    End If
                Next

                Return colReturn

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Mirror of TechnicalFormulaCollection that collects the formulas whose IsTechnical is False
    ''' into a new SortedList.
    ''' </summary>
    Public ReadOnly Property FundamentalFormulaCollection() As SortedList
        Get
            Dim sProcName As String = "FundamentalFormulaCollection"
            Dim sNativeExceptionInfo As String = String.Empty

            Try
                Dim colReturn As New SortedList
                Dim nIndex As Integer
                Dim oNamedFormula As CNamedFormula

                For nIndex = 0 To (mcolNamedFormulaColl.Count - 1)
                    oNamedFormula = CType(mcolNamedFormulaColl.GetByIndex(nIndex), CNamedFormula)
                    If Not oNamedFormula.IsTechnical Then
                        colReturn.Add(oNamedFormula.FormulaName, oNamedFormula)
                    End If
                Next

                Return colReturn

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    '****************************************************************************
    'Get a array of upper case formula names
    '****************************************************************************
    Private ReadOnly Property UpperCaseNames() As ArrayList
        Get
            ' Collects every key upper-cased in key order, giving names that can be compared
            ' without regard to case while the keys in the collection stay unchanged.
            Dim colNames As New ArrayList
            Dim nIndex As Integer

            For nIndex = 0 To (mcolNamedFormulaColl.Count - 1)
                colNames.Add(Convert.ToString(mcolNamedFormulaColl.GetKey(nIndex)).ToUpper)
            Next

            Return colNames
        End Get
    End Property

    '****************************************************************************
    'Get/Set the validation pattern
    '****************************************************************************
    Public Property ValidationPattern() As String
        Get
            Dim sProcName As String = "ValidationPattern"
            Dim sNativeExceptionInfo As String = String.Empty

            Try
                Return msValidationPattern

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
        Set(ByVal sNewValue As String)
            ' The new pattern is stored as given with no check. IsValidName reads it through the
            ' getter on every call, so the new pattern applies from the next validation onward.
            msValidationPattern = sNewValue
        End Set
    End Property

    '****************************************************************************
    'Get an instance of the CBuildingBlocksMgr
    '****************************************************************************
    Private ReadOnly Property BuildingBlocksMgr() As CFormulaBuildingBlocksMgr
        Get
            ' Fetches and initializes the building-blocks manager on first use only; later reads
            ' reuse the cached instance without calling Initialize again.
            If moBuildingBlocksMgr Is Nothing Then
                moBuildingBlocksMgr = CFormulaBuildingBlocksMgr.GetInstance
                moBuildingBlocksMgr.Initialize()
            End If

            Return moBuildingBlocksMgr
        End Get
    End Property

    '****************************************************************************
    'Get Instance
    '****************************************************************************
    Public Shared Function GetInstance() As CNamedFormulaMgr
        Dim sProcName As String = "GetInstance"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The instance is created on the first call only and starts with an empty list, so
            ' callers still have to run Initialize before it holds anything.
            If moCriteriaLibraryMgr Is Nothing Then
                moCriteriaLibraryMgr = New CNamedFormulaMgr
            End If

            Return moCriteriaLibraryMgr

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Initialize
    '****************************************************************************
    Public Sub Initialize()
        Dim sProcName As String = "Initialize"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The list is populated before the flag is set, so the first population still sees
            ' mbIsInitialized as False and can show its message. Nothing here clears the list, and
            ' AddNamedFormulaToCollection skips keys already present, so a later call adds only
            ' new names.
            PopulateNamedFormulasColl()
            mbIsInitialized = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    '****************************************************************************
    'Populate Criteria Collection
    '****************************************************************************
    Private Sub PopulateNamedFormulasColl()
        Dim sProcName As String = "PopulateNamedFormulasColl"
        Dim asFiles() As String
        Dim oNamedFormula As CNamedFormula
        Dim sFile As String
        Dim sInvalidFiles As String

        ' When no file list comes back the method returns at once, without touching the collection
        ' or showing any message.
        asFiles = CIDE.GetScriptFiles(enumVBAScriptType.enuNamedFormulas)
        If asFiles Is Nothing Then Exit Sub

        For Each sFile In asFiles
            'Load only named formulas that have valid file names
            If CIDE.IsValidFileName(System.IO.Path.GetFileNameWithoutExtension(sFile)) Then
                ' A file becomes an entry only when parsing yields both a name and some formula
                ' text; a file failing that is dropped with no log line and no message.
                If CreateNamedFormulaFromFile(sFile, oNamedFormula) Then
                    AddNamedFormulaToCollection(oNamedFormula)
                End If
            Else
                'If the NamedFormula does not have a valid .Net file name, it is not loaded into the Collection.
                sInvalidFiles += System.IO.Path.GetFileName(sFile) & "; "
                ' Each rejected file appends its name plus a "; " separator, so two rejects give
                ' "X.txt; Y.txt; ", and each one is also logged on its own.
                Log(System.IO.Path.GetFileName(sFile) & " the name of this NamedFormula is a invalid .Net file name. Thus it is not loaded.")
            End If
        Next

        'Inform user any file fails to load (name is invalid .Net file name).
        If Not mbIsInitialized Then
            ' sInvalidFiles stays Nothing when every name was valid, so no message appears.
            ' Otherwise the last two characters are cut, turning "X.txt; Y.txt; " into "X.txt;
            ' Y.txt" before it is shown.
            If Not sInvalidFiles Is Nothing Then
                If sInvalidFiles.Length > 2 Then
                    sInvalidFiles = sInvalidFiles.Substring(0, sInvalidFiles.Length - 2)
                    MessageBox.Show(TL(String.Format("These files '{0}' have invalid file names and are not loaded", sInvalidFiles)), _
                                    "Files Not Loaded", _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Information)
                End If
            End If
        End If
    End Sub

    '****************************************************************************
    'Add a named formula to the collection
    '****************************************************************************
    Private Function AddNamedFormulaToCollection(ByVal oNamedFormula As CNamedFormula) As Boolean
        'Add the item only if the collection does not already contain it
        If Not mcolNamedFormulaColl.Contains(oNamedFormula.FormulaName) Then
            ' A duplicate name is ignored rather than replaced, so the first formula added under a
            ' key keeps it. The function returns True whether or not the item was added.
            mcolNamedFormulaColl.Add(oNamedFormula.FormulaName, oNamedFormula)
        End If

        Return True
    End Function

    '****************************************************************************
    'Create a new NamedFormula from the specify file
    '****************************************************************************
    Private Function CreateNamedFormulaFromFile(ByVal sFullPath As String, ByRef oNamedFormula As CNamedFormula) As Boolean
        ' Parses a formula script: the name comes from the file name, and the symbol, description
        ' and formula text come from prefixed lines in the body. It sets oNamedFormula and returns
        ' True only when both name and text are non-empty.
        Dim oSr As System.IO.StreamReader
        Dim sReadLine As String
        Dim sFormulaName As String
        Dim sFormulaDesc As String
        Dim sFormulaText As String
        Dim sFormulaSymbol As String
        Dim bBeginReading As Boolean
        Dim nIndex As Integer

        'Open a file
        oSr = System.IO.File.OpenText(sFullPath)
        sReadLine = ""
        sFormulaName = ""
        sFormulaDesc = ""
        sFormulaText = ""
        sFormulaSymbol = ""

        'Retrieve Formula Name
        nIndex = sFullPath.LastIndexOfAny({"\"c, IO.Path.DirectorySeparatorChar}) + 1
        ' Takes everything after the last path separator and drops the last four characters, the
        ' length of an extension such as ".txt". For a path ending in "\RSI.txt", nIndex points
        ' just past the final "\" and the name comes out as "RSI".
        sFormulaName = sFullPath.Substring(nIndex, sFullPath.Length - nIndex - 4)

        'Read from Reader
        'Loop thru the file
        Do While oSr.Peek() >= 0
            sReadLine = oSr.ReadLine()
            If sReadLine.StartsWith("'#Symbol: ") Then
                ' Each Substring offset equals the length of its prefix: 10 for "'#Symbol: ", 15
                ' for "'#Description: " and 7 for "Return ". Only the value after the prefix is
                ' kept, and a later line with the same prefix overwrites the earlier value.
                sFormulaSymbol = sReadLine.Substring(10)
            ElseIf sReadLine.StartsWith("'#Description: ") Then
                sFormulaDesc = sReadLine.Substring(15)
            ElseIf sReadLine.StartsWith("Return ") Then
                sFormulaText = sReadLine.Substring(7)
                ' A trailing " _" is a VB line continuation, and it is cut and replaced by a line
                ' break. "Return A + _" followed by "  B" therefore yields "A +" & vbCrLf & "  B".
                If sFormulaText.EndsWith(" _") Then
                    'Remove underscore at the end
                    sFormulaText = sFormulaText.Substring(0, sFormulaText.Length - 2) & vbCrLf
                End If
                ' Once set, bBeginReading is not cleared, so every later line that matches none of
                ' the prefixes is appended to the text.
                bBeginReading = True
            ElseIf bBeginReading Then
                If sReadLine.EndsWith(" _") Then
                    sFormulaText &= sReadLine.Substring(0, sReadLine.Length - 2) & vbCrLf
                Else
                    ' A line without a continuation is appended with no line break after it, so
                    ' any line that follows is joined directly onto its end.
                    sFormulaText &= sReadLine
                End If
            End If
        Loop

        'Close Reader
        oSr.Close()

        ' A file with no Return line leaves sFormulaText empty and is rejected here.
        If sFormulaName.Length > 0 AndAlso sFormulaText IsNot Nothing AndAlso sFormulaText.Length > 0 Then
            oNamedFormula = New CNamedFormula(sFullPath, sFormulaName, sFormulaText, sFormulaDesc, sFormulaSymbol)
            Return True
        End If

        ' On this path the ByRef argument is not assigned, so callers must check the result before
        ' using it.
        Return False
    End Function

    '****************************************************************************
    'Gets the matching NamedFormulaObject for the specified name
    '****************************************************************************
    Public Function GetNamedFormula(ByVal sFormulaName As String) As CNamedFormula
        Dim sProcName As String = "GetNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oNamedFormula As CNamedFormula = Nothing

            ' ContainsKey matches the key exactly as stored; the Else branch handles names that
            ' differ only in case.
            If mcolNamedFormulaColl.ContainsKey(sFormulaName) Then
                'The collection already contains the key; set result to the matching object
                oNamedFormula = CType(mcolNamedFormulaColl(sFormulaName), CNamedFormula)
            Else
                'The collection is sorted alphabetically. Use a binary search to find the index of a criteria and reuse the index to return the result.
                If NameExists(sFormulaName) Then
                    'Need to use try/catch because order of items in the collection can change, which causes problems when retrieving objects by index.
                    Try
                        ' IndexOf searches a fresh GetAllNames list whose order matches the
                        ' SortedList's index order, so the position it finds goes straight to
                        ' GetByIndex. If this step fails, oNamedFormula stays Nothing.
                        oNamedFormula = CType(mcolNamedFormulaColl.GetByIndex(IndexOf(sFormulaName)), CNamedFormula)
                    Catch
                    End Try
                End If
            End If

            ' Nothing here means no entry matched, either exactly or ignoring case.
            Return oNamedFormula

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Get all of the named formula name
    '****************************************************************************
    Public Function GetAllNames() As ArrayList
        Dim sProcName As String = "GetAllNames"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim colNames As New ArrayList
            Dim nIndex As Integer

            ' Keys come out in the SortedList's order, so the result is sorted the same way and
            ' can be binary searched. It is a new list on each call, so changing it does not
            ' affect the collection.
            For nIndex = 0 To (mcolNamedFormulaColl.Count - 1)
                colNames.Add(Convert.ToString(mcolNamedFormulaColl.GetKey(nIndex)))
            Next

            Return colNames

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Get the name of NamedFormulas referrable by Technical NamedMeasure
    '****************************************************************************
    Public Function GetTechnicalNames() As ArrayList
        Dim sProcName As String = "GetTechnicalNames"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim colNames As New ArrayList
            Dim oNamedFormula As CNamedFormula
            Dim nIndex As Integer

            ' The key is read at the same index as the value, so each name returned belongs to a
            ' formula whose IsTechnical is True.
            For nIndex = 0 To (mcolNamedFormulaColl.Count - 1)
                oNamedFormula = CType(mcolNamedFormulaColl.GetByIndex(nIndex), CNamedFormula)
                If oNamedFormula.IsTechnical Then
                    colNames.Add(Convert.ToString(mcolNamedFormulaColl.GetKey(nIndex)))
                End If
            Next

            Return colNames

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Get the name of NamedFormulas referrable by Fundamental NamedMeasure
    '****************************************************************************
    Public Function GetFundamentalNames() As ArrayList
        Dim sProcName As String = "GetFundamentalNames"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim colNames As New ArrayList
            Dim oNamedFormula As CNamedFormula
            Dim nIndex As Integer

            ' Same walk as GetTechnicalNames with the test inverted, so it returns the names of
            ' formulas whose IsTechnical is False.
            For nIndex = 0 To (mcolNamedFormulaColl.Count - 1)
                oNamedFormula = CType(mcolNamedFormulaColl.GetByIndex(nIndex), CNamedFormula)
                If Not oNamedFormula.IsTechnical Then
                    colNames.Add(Convert.ToString(mcolNamedFormulaColl.GetKey(nIndex)))
                End If
            Next

            Return colNames

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Output the character string to a new file as UTF8 format.
    '****************************************************************************
    Private Function OutputToNewFile(ByVal sFileName As String, ByVal sNewText As String) As Boolean
        Dim fs As System.IO.FileStream
        Dim toEncodeAsBytes() As Byte

        Try
            'create the file (overwrite existing)
            fs = System.IO.File.Create(sFileName)
            ' The whole text is encoded as UTF-8 and written in one call over the newly created
            ' file.
            toEncodeAsBytes = New UTF8Encoding(True).GetBytes(sNewText)
            fs.Write(toEncodeAsBytes, 0, toEncodeAsBytes.Length)
            fs.Close()

            'Compile based on the above change to updates dll
            goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Nothing, "")
        Catch
            ' Any exception from creating, writing or compiling gives False. If only the compile
            ' throws, the new file stays on disk.
            Return False
        End Try

        Return True
    End Function

    '****************************************************************************
    'Does this name exists
    '****************************************************************************
    Public Function NameExists(ByVal sFormulaName As String) As Boolean
        Dim sProcName As String = "NameExists"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Binary search needs sorted input, which GetAllNames supplies from the SortedList,
            ' and CaseInsensitiveComparer lets "rsi" find "RSI". BinarySearch returns a
            ' non-negative index on a hit and a negative number otherwise, so >= 0 means found.
            Return GetAllNames().BinarySearch(sFormulaName, New System.Collections.CaseInsensitiveComparer) >= 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Get the index of the formula with matching name
    '****************************************************************************
    Private Function IndexOf(ByVal sFormulaName As String) As Integer
        ' Existence is checked first, so a miss returns -1 instead of BinarySearch's negative
        ' complement. On a hit the name list is rebuilt and searched again to get the index.
        If NameExists(sFormulaName) Then
            Return GetAllNames.BinarySearch(sFormulaName, New System.Collections.CaseInsensitiveComparer)
        End If

        Return -1
    End Function

    '****************************************************************************
    'Verify the validity of a name
    '****************************************************************************
    Public Function IsValidName(ByVal sFormulaName As String) As Boolean
        Dim sProcName As String = "IsValidName"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' With the default pattern, "Abc_1" and "abc_1" both pass because the match ignores
            ' case.
            Return System.Text.RegularExpressions.Regex.IsMatch(sFormulaName, ValidationPattern, RegexOptions.IgnoreCase)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ' If this catch runs, the function ends with no Return and so yields False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Does this name clash with any of the reserve name in VB.Net, like variables defined in VBA required for null criterion
    '****************************************************************************
    Public Function IsReservedName(ByVal sFormulaName As String, ByRef sExistsInCategory As String) As Boolean
        Dim sProcName As String = "IsReservedName"
        Dim sNativeExceptionInfo As String = String.Empty

        ' Delegates to the building-blocks manager, which is fetched and initialized on first use.
        ' sExistsInCategory is passed on ByRef, so whatever that call writes to it reaches the
        ' caller.
        Try
            'check if the name exists as a reserve name, like variables defined in VBA
            Return BuildingBlocksMgr.NameExists(sFormulaName, True, sExistsInCategory)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Get a unique name add by 1 to the original name
    '****************************************************************************
    Public Function GetCloneName(ByVal sOrigFormulaName As String) As String
        Dim sProcName As String = "GetCloneName"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Numbering starts at 2, so "RSI" first tries "RSI2", then "RSI3" and so on. It stops
            ' at the first name that is neither in the collection (ignoring case) nor present as a
            ' file.
            Dim nInstance As Integer = 1
            Dim sNewName As String

            ' {0} is filled with each candidate name, giving the same folder and .txt layout that
            ' GetFilePath builds, so a leftover file on disk also blocks a name.
            Dim sFilePath As String = AppPath() & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuNamedFormulas, "") & "\{0}.txt"

            Do
                nInstance = nInstance + 1
                sNewName = sOrigFormulaName & CStr(nInstance)
            Loop While NameExists(sNewName) OrElse FileExists(String.Format(sFilePath, sNewName))

            Return sOrigFormulaName & CStr(nInstance)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the .txt path for a formula in the application's VBA named-formula folder and
    ''' creates that folder if it is missing, so merely computing a path can create a directory.
    ''' </summary>
    Private Function GetFilePath(ByVal sFormulaName As String) As String
        Dim sPath As String

        'If the module folder does not exists, then create one first
        sPath = AppPath() & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuNamedFormulas, "")
        If Not DirectoryExists(sPath) Then IO.Directory.CreateDirectory(sPath)

        'Construct full path
        Return sPath & "\" & sFormulaName & ".txt"
    End Function

    '****************************************************************************
    'Get a unique name based on the default name
    '****************************************************************************
    Public Function GetDefaultName(ByVal sDefaultName As String) As String
        Dim sProcName As String = "GetDefaultName"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Unlike GetCloneName, the bare default is tried first and suffixes start at 1: if
            ' "Formula" exists but "Formula1" does not, the result is "Formula1". Only the
            ' collection is checked, not files on disk.
            Dim sTempName As String = sDefaultName
            Dim nInstance As Integer

            Do While NameExists(sTempName)
                nInstance += 1
                sTempName = sDefaultName & nInstance.ToString
            Loop

            Return sTempName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Add a new named formula
    '****************************************************************************
    Public Function AddNamedFormula(ByVal sFormulaName As String, ByVal sFormulaText As String, ByVal sDescription As String, ByVal sSymbol As String) As Boolean
        Dim sProcName As String = "AddNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Starts with an empty file path; the object overload sets the real path before any
            ' check.
            Dim oNamedFormula As New CNamedFormula("", sFormulaName, sFormulaText, sDescription, sSymbol)

            Return AddNamedFormula(oNamedFormula)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Add a new named formula
    '****************************************************************************
    Public Function AddNamedFormula(ByVal oNamedFormula As CNamedFormula) As Boolean
        Dim sProcName As String = "AddNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim sFilePath As String

            'Get Path
            sFilePath = GetFilePath(oNamedFormula.FormulaName)
            oNamedFormula.FilePath = sFilePath

            ' Rejects a name that fails the pattern or whose .txt file already exists, even when
            ' the formula is not technical and would never write that file.
            If Not IsValidName(oNamedFormula.FormulaName) OrElse _
                FileExists(sFilePath) Then
                Return False
            End If

            ' A name matching an existing one while ignoring case is also rejected, because
            ' NameExists compares case-insensitively.
            If NameExists(oNamedFormula.FormulaName) Then Return False

            'Add NamedFormula file to file system...
            If oNamedFormula.IsTechnical AndAlso Not OutputToNewFile(sFilePath, oNamedFormula.CreateFileText) Then Return False

            'the new named formula is added for the user so we need to add it to the collection
            AddNamedFormulaToCollection(oNamedFormula)
            ' Only technical formulas are written to disk, which also recompiles through
            ' OutputToNewFile. A failed write returns False before the collection changes, and the
            ' event is raised only once the item is in the list.
            RaiseEvent NamedFormulaAdded(Me, New NamedFormulaEventArgs(oNamedFormula))
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Edit a NamedFormula
    '****************************************************************************
    Public Function EditNamedFormula(ByVal oNamedFormula As CNamedFormula, ByVal sNewFormulaText As String, ByVal sNewDescription As String) As Boolean
        Dim sProcName As String = "EditNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Forwards by name, so the lookup acts on whatever object the collection holds under
            ' that name, which is not necessarily the instance passed in.
            Return EditNamedFormula(oNamedFormula.FormulaName, sNewFormulaText, sNewDescription)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function
    Public Function EditNamedFormula(ByVal sFormulaName As String, ByVal sNewFormulaText As String, ByVal sNewDescription As String) As Boolean
        Dim sProcName As String = "EditNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oNamedFormula As CNamedFormula = Nothing
            Dim bFormulaTextChanged As Boolean
            Dim bDescriptionChanged As Boolean

            ' The lookup falls back to a case-insensitive match, so a name that differs only in
            ' case still finds the formula.
            oNamedFormula = GetNamedFormula(sFormulaName)
            If oNamedFormula Is Nothing Then Return False

            ' String.Compare is case-sensitive, so a change of case alone counts as a change. When
            ' neither text nor description differs, True is returned with no write and no event.
            bFormulaTextChanged = (String.Compare(oNamedFormula.FormulaText, sNewFormulaText) <> 0)
            bDescriptionChanged = (String.Compare(oNamedFormula.Description, sNewDescription) <> 0)
            If Not bFormulaTextChanged AndAlso Not bDescriptionChanged Then Return True

            'The NamedFormulaObject exists, update its values
            oNamedFormula.FormulaName = sFormulaName
            ' FormulaName takes the name as passed, which may differ in case from the collection
            ' key, and the key itself is not changed here. The in-memory values are updated before
            ' the file is written, so they stay changed even if OutputToNewFile returns False.
            oNamedFormula.FormulaText = sNewFormulaText
            oNamedFormula.Description = sNewDescription

            If oNamedFormula.IsTechnical Then
                ' A formula with no stored path gets the standard path for its name. The old file
                ' is then deleted and a new one is written from CreateFileText, which also
                ' recompiles.
                If oNamedFormula.FilePath.Length = 0 Then oNamedFormula.FilePath = GetFilePath(oNamedFormula.FormulaName)

                If FileExists(oNamedFormula.FilePath) Then System.IO.File.Delete(oNamedFormula.FilePath)
                If Not OutputToNewFile(oNamedFormula.FilePath, oNamedFormula.CreateFileText) Then Return False
            End If

            ' When both text and description change, only NamedFormulaEdited is raised;
            ' NamedFormulaDescChange is raised only for a description-only edit.
            If bFormulaTextChanged Then
                RaiseEvent NamedFormulaEdited(Me, New NamedFormulaEventArgs(oNamedFormula))
            Else
                RaiseEvent NamedFormulaDescChange(Me, New NamedFormulaEventArgs(oNamedFormula))
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Delete a NamedFormula
    '****************************************************************************
    Public Function DeleteNamedFormula(ByVal oNamedFormula As CNamedFormula) As Boolean
        Dim sProcName As String = "DeleteNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Forwards by name, like the Edit overload that takes an object.
            Return DeleteNamedFormula(oNamedFormula.FormulaName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    Public Function DeleteNamedFormula(ByVal sFormulaName As String) As Boolean
        Dim sProcName As String = "DeleteNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Uses the same case-insensitive lookup as editing; an unknown name returns False with
            ' nothing changed.
            Dim oNamedFormula As CNamedFormula = GetNamedFormula(sFormulaName)
            If oNamedFormula Is Nothing Then Return False

            'Remove the NamedFormula file from the System
            If oNamedFormula.IsTechnical AndAlso FileExists(oNamedFormula.FilePath) Then
                ' Only a technical formula whose file exists touches the disk. The global project
                ' is recompiled right after the delete, using the same compile call that
                ' OutputToNewFile makes after a write.
                System.IO.File.Delete(oNamedFormula.FilePath)
                goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Nothing, "")
            End If

            ' Removes by the object's stored name rather than the argument, so a case-insensitive
            ' match still removes the right key. The event follows the removal.
            mcolNamedFormulaColl.Remove(oNamedFormula.FormulaName)
            RaiseEvent NamedFormulaDeleted(Me, New NamedFormulaEventArgs(oNamedFormula))
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Rename a NamedFormula object
    '****************************************************************************
    Public Function RenameNamedFormula(ByVal oNamedFormula As CNamedFormula, ByVal sNewFormulaName As String) As Boolean
        Dim sProcName As String = "RenameNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return RenameNamedFormula(oNamedFormula.FormulaName, sNewFormulaName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function
    Public Function RenameNamedFormula(ByVal sOldFormulaName As String, ByVal sNewFormulaName As String) As Boolean
        Dim sProcName As String = "RenameNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oNamedFormula As CNamedFormula = GetNamedFormula(sOldFormulaName)
            ' The new path is computed before the null check, so GetFilePath may create the script
            ' folder even when the old name is not found.
            Dim sNewFilePath As String = GetFilePath(sNewFormulaName)

            If oNamedFormula Is Nothing Then Return False

            If oNamedFormula.IsTechnical Then
                Try
                    ' File.Move throws if the source is missing or the destination already exists,
                    ' and False is then returned before any in-memory change. If only the compile
                    ' throws, the file has already moved but False is still returned.
                    System.IO.File.Move(oNamedFormula.FilePath, sNewFilePath)
                    goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Nothing, "")
                Catch
                    Return False
                End Try
            End If

            ' Non-technical formulas skip the file step but still get the new FilePath.
            oNamedFormula.FormulaName = sNewFormulaName
            oNamedFormula.FilePath = sNewFilePath

            ' Remove then Add re-sorts the entry under its new key, which can shift the index
            ' positions of other entries. SortedList.Add throws if the new key is already present.
            mcolNamedFormulaColl.Remove(sOldFormulaName)
            mcolNamedFormulaColl.Add(oNamedFormula.FormulaName, oNamedFormula)

            ' The old name travels in the event args next to the renamed object, so listeners can
            ' tell which name was replaced.
            RaiseEvent NamedFormulaRenamed(Me, New NamedFormulaEventArgs(oNamedFormula, sOldFormulaName))

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Clone NamedFormula
    '****************************************************************************
    Public Function CloneNamedFormula(ByVal sOrigFormulaName As String, ByVal sOrigFormulaText As String, ByVal sOrigDescription As String, ByVal sSymbol As String) As CNamedFormula
        Dim sProcName As String = "CloneNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Wraps the values in a temporary formula that has no path and never enters the
            ' collection, then clones it. The clone gets the next free numbered name based on
            ' sOrigFormulaName.
            Dim oNamedFormula As New CNamedFormula("", sOrigFormulaName, sOrigFormulaText, sOrigDescription, sSymbol)

            Return CloneNamedFormula(oNamedFormula)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    Public Function CloneNamedFormula(ByVal oNamedFormulaOrig As CNamedFormula) As CNamedFormula
        Dim sProcName As String = "CloneNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty

        ' The clone's name comes from GetCloneName before any state is copied; cloning "RSI"
        ' yields "RSI2" when that name and its file are free.
        Try
            'Create clone
            Dim oNamedFormula As New CNamedFormula(GetCloneName(oNamedFormulaOrig.FormulaName))

            'Copy current state to the new Cloned Formula object
            oNamedFormulaOrig.CopyTo(oNamedFormula)
            ' These three flags are set to True after copying, whatever the original had, so a
            ' clone can always be edited, deleted and cloned again.
            oNamedFormula.IsEditable = True
            oNamedFormula.IsDeletable = True
            oNamedFormula.IsClonable = True
            ' The path is derived from the clone's FormulaName as it stands after CopyTo.
            oNamedFormula.FilePath = GetFilePath(oNamedFormula.FormulaName)
            If oNamedFormula.IsTechnical Then
                ' When a technical clone's file cannot be written, Nothing is returned and the
                ' clone is neither added nor announced.
                If Not OutputToNewFile(oNamedFormula.FilePath, oNamedFormula.CreateFileText) Then
                    Return Nothing
                End If
            End If
            'the new clone formula is added for the user so we need to add it to the collection
            AddNamedFormulaToCollection(oNamedFormula)
            ' No name or file checks run here, unlike AddNamedFormula; the name's uniqueness rests
            ' on GetCloneName.
            RaiseEvent NamedFormulaAdded(Me, New NamedFormulaEventArgs(oNamedFormula))
            Return oNamedFormula

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    '****************************************************************************
    'Compile the modNamedFormula file.
    '****************************************************************************
    Public Function CompileNamedFormula(ByVal sFormulaName As String, ByRef sCurrentErrors As String, ByRef sOtherErrors As String) As Boolean
        Dim sProcName As String = "CompileNamedFormula"
        Dim sNativeExceptionInfo As String = String.Empty
        ' Counts only errors found in other files, and that count decides which of them get
        ' listed.
        Dim nNumErrors As Integer

        Try
            Dim sErrorString As String
            Dim sErrorMsgs As CIDE.VBAErrorMsg()
            Dim oErrorMsg As CIDE.VBAErrorMsg
            Dim sLastErrFileName As String

            sErrorString = ""
            sLastErrFileName = ""
            ' Both ByRef outputs are reset first, so the caller gets empty strings when there are
            ' no errors.
            sCurrentErrors = ""
            sOtherErrors = ""

            goMouse.Busy()

            'Compile...
            goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, False, Nothing, sErrorString)

            'Errors in Parser
            sErrorMsgs = CIDE.GetFailedFileVBAErrorMsg(sErrorString)
            ' This compile fills sErrorString, which GetFailedFileVBAErrorMsg splits into per-file
            ' messages. An error belongs to this formula only when its file name equals the
            ' formula name plus ".txt" exactly, including case.
            For Each oErrorMsg In sErrorMsgs
                If String.Compare(oErrorMsg.sName, sFormulaName & ".txt") = 0 Then
                    'Current Formula Errors
                    sCurrentErrors += String.Format("{0}Line {1}:{0}{2}{3}", vbTab, oErrorMsg.nLine.ToString, oErrorMsg.sDescription, vbCrLf)
                Else
                    'Other Formula Errors
                    nNumErrors += 1
                    ' Errors 1 to 9 from other files are listed, the 10th adds a single
                    ' "Additional errors not shown..." note, and later ones are only counted. A
                    ' "-FileName:" header starts each run of errors from one file, with a
                    ' blank-line gap before every header but the first: two errors in A.txt then
                    ' one in B.txt give header A, two lines, a gap, header B, one line.
                    If nNumErrors < 10 Then
                        If String.Compare(sLastErrFileName, oErrorMsg.sName.ToString) <> 0 Then
                            If nNumErrors <> 1 Then sOtherErrors &= vbCrLf & vbCrLf
                            sOtherErrors &= String.Format("      -FileName: {0}{1}", oErrorMsg.sName.ToString, vbCrLf)
                        End If
                        sLastErrFileName = oErrorMsg.sName.ToString
                        ' Argument {1}, the file name, is not used by this format, because the
                        ' header above already carries it.
                        sOtherErrors &= String.Format("{0}Line {2}:{0}{3}{4}", vbTab, oErrorMsg.sName.ToString, oErrorMsg.nLine.ToString, oErrorMsg.sDescription, vbCrLf)
                    ElseIf nNumErrors = 10 Then
                        sOtherErrors &= vbCrLf & vbTab & "Additional errors not shown..."
                    End If
                End If
            Next

            If sCurrentErrors.Length > 0 Then
                ' The header for the current formula is added once, after all its error lines are
                ' gathered, and only if there were any.
                sCurrentErrors = String.Format("      -FileName: {0}{1}{2}", sFormulaName & ".txt", vbCrLf, sCurrentErrors)
            End If

            goMouse.Done()

            ' True only when neither this formula nor any other file reported an error, so errors
            ' elsewhere also make this check fail.
            Return (sCurrentErrors.Length = 0 AndAlso sOtherErrors.Length = 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

End Class
