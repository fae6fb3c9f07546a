' Keeps a named group of market symbols in a sorted in-memory list backed by a text file that
' holds one symbol per line. Initialize fixes the folder, symbol, name and file path; Load, Save,
' Rename and Delete all work on that stored path, so Initialize has to run first. Load parses each
' line into country, exchange and symbol and fills the list. AddSymbol and RemoveSymbol change
' only memory, and Save writes the list back. Each public member routes exceptions that
' modOTError's filter accepts to LogError and does not rethrow them, so the caller then gets the
' result variable's default (Nothing, 0 or False).
Imports System.IO
Imports ZenveLor

<ComClass("C908FF68-89A5-4844-901A-A311B4A01E1E", "85F58411-13CC-4D79-8389-780992487FE4", "5B144DE9-EE27-472D-8635-99155D5AFB78")>
Public Class CCustomGroup

    ''' <summary>
    ''' Folder of the group file; Rename builds the new path from it.
    ''' </summary>
    Private msPath As String
    Private msSymbol As String
    Private msName As String
    ''' <summary>
    ''' Full path of the group file; Load reads it, Save overwrites it, Delete removes it and Rename
    ''' moves it.
    ''' </summary>
    Private msFileName As String

    ''' <summary>
    ''' Maps CNSSymbol.Key to the CNSSymbol; being a SortedList, Save and GetSymbols both produce
    ''' entries in key order, and keys are unique.
    ''' </summary>
    Private mcolSymbols As New SortedList

    ''' <summary>
    ''' The file path comes from ToFileName, which, as shown, uses only sPath and the converted
    ''' sName; sSymbol is stored but does not affect the path.
    ''' </summary>
    Public Overloads Sub Initialize(ByVal sPath As String, ByVal sSymbol As String, ByVal sName As String)

        Const METHOD_NAME As String = "Initialize"
        Dim sSource As String = String.Empty

        Try

            msPath = sPath
            msSymbol = sSymbol
            msName = sName
            msFileName = ToFileName(sPath, sSymbol, sName)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

    End Sub

    ''' <summary>
    ''' This overload takes msPath from the file's directory, and Rename builds its new file name from msPath. Symbol
    ''' and Name both come from the file name, so they are equal here.
    ''' </summary>
    Public Overloads Sub Initialize(ByVal sFileName As String)

        Const METHOD_NAME As String = "Initialize"
        Dim sSource As String = String.Empty

        Try

            ' The given path is kept as it is rather than rebuilt through ToFileName, so the group
            ' reads and writes its own file even if its name would convert differently, until
            ' Rename builds a fresh path.
            msFileName = sFileName
            msPath = Path.GetDirectoryName(sFileName)
            ParseFileName(sFileName, msSymbol, msName)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

    End Sub

    Public ReadOnly Property Symbol() As String
        Get
            Const METHOD_NAME As String = "Symbol"
            Dim sSource As String = String.Empty : Dim sRet As String

            Try

                sRet = msSymbol

            Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
                & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
                & VTVBA110.str_NewLine & sSource, False)
            End Try

            Return sRet

        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Const METHOD_NAME As String = "Name"
            Dim sSource As String = String.Empty : Dim sRet As String

            Try

                sRet = msName

            Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
                & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
                & VTVBA110.str_NewLine & sSource, False)
            End Try

            Return sRet

        End Get
    End Property

    ''' <summary>
    ''' For example, name "Tech" and symbol "TK" give "Tech (TK)"; after the file-name Initialize
    ''' both are equal, giving "Tech (Tech)".
    ''' </summary>
    Public ReadOnly Property DisplayName() As String
        Get
            Const METHOD_NAME As String = "DisplayName"
            Dim sSource As String = String.Empty : Dim sRet As String

            Try

                sRet = String.Format("{0} ({1})", msName, msSymbol)

            Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
                & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
                & VTVBA110.str_NewLine & sSource, False)
            End Try

            Return sRet

        End Get
    End Property

    ''' <summary>
    ''' Same value as GetNumSymbols.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Const METHOD_NAME As String = "Count"
            Dim sSource As String = String.Empty : Dim nRet As Integer

            Try

                nRet = mcolSymbols.Count

            Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
                & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
                & VTVBA110.str_NewLine & sSource, False)
            End Try

            Return nRet

        End Get
    End Property

    ''' <summary>
    ''' The new path keeps msPath and msSymbol and swaps only the name.
    ''' </summary>
    Public Sub Rename(ByVal sNewName As String)


        Const METHOD_NAME As String = "Rename"
        Dim sSource As String = String.Empty
        Dim sNewFileName As String

        Try

            sNewFileName = ToFileName(msPath, msSymbol, sNewName)

            ' A group never saved has no file to move; it just takes the new name, and the next
            ' Save writes to the new path.
            If (File.Exists(msFileName)) Then
                Call VelnoMex.modAppUtils.RenameFile(msFileName, sNewFileName, 3)
            End If

            ' These run only after the rename call returns, so if it throws, the group keeps its
            ' old name and path.
            msName = sNewName
            msFileName = sNewFileName

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try


    End Sub

    Public Sub Load()

        Const METHOD_NAME As String = "Load"
        Dim sSource As String = String.Empty
        Dim asLines() As String
        Dim nLine As Integer
        Dim oSR As System.IO.StreamReader
        Dim sCountry As String
        Dim sExchange As String
        Dim eType As ZenveLor.enuSymbolType
        Dim oSymbol As CNSSymbol
        Dim sContents As String
        Dim sSymbol As String

        Try

            ' Clearing first means a missing or empty file leaves the group empty instead of
            ' holding earlier entries.
            Unload()                                    'clear the collection

            If (Not File.Exists(msFileName)) Then Exit Sub      'if the file doesn't exist then don't do anything

            ' The True argument lets the reader pick the encoding from a byte-order mark if the
            ' file has one.
            oSR = New System.IO.StreamReader(msFileName, True)
            Dim FileReader = oSR
            ' The Finally closes the file even when ReadToEnd throws.
            Try
                sContents = FileReader.ReadToEnd()
            Finally
                FileReader.Close()
            End Try

            If (sContents Is Nothing OrElse sContents.Trim.Length = 0) Then Exit Sub

            ' Only CR LF separates lines, matching Save; a file with bare LF endings arrives as
            ' one line. A trailing CR LF leaves an empty last element, which ParseSymbol rejects.
            asLines = Split(sContents, vbCrLf)
            For nLine = 0 To asLines.Length - 1
                If (ParseSymbol(asLines(nLine), sSymbol, sCountry, sExchange, eType)) Then
                    oSymbol = New CNSSymbol(sSymbol, sCountry, sExchange, eType)
                    ' When a key appears twice in the file, the first line wins and later ones are
                    ' dropped.
                    If (Not mcolSymbols.Contains(oSymbol.Key)) Then
                        Call mcolSymbols.Add(oSymbol.Key, oSymbol)
                    End If
                End If
            Next nLine

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try


    End Sub

    ''' <summary>
    ''' The StreamWriter creates or truncates the file, so an empty group leaves an empty file
    ''' rather than none.
    ''' </summary>
    Public Sub Save()

        Const METHOD_NAME As String = "Save"
        Dim sSource As String = String.Empty
        Dim oSymbol As CNSSymbol
        Dim oSW As System.IO.StreamWriter

        Try

            oSW = New System.IO.StreamWriter(msFileName)
            ' A line a symbol, ended as Load splits them (CR LF on every system).
            oSW.NewLine = vbCrLf
            Dim FileWriter = oSW
            Try
                For Each oSymbol In mcolSymbols.Values
                    Call FileWriter.WriteLine(SymbolToString(oSymbol))
                Next oSymbol
            Finally
                ' Closing in Finally flushes and releases the file even if a write fails partway.
                FileWriter.Close()
            End Try

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try


    End Sub

    Public Sub Unload()

        Const METHOD_NAME As String = "Unload"
        Dim sSource As String = String.Empty

        Try

            mcolSymbols.Clear()

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try


    End Sub

    ''' <summary>
    ''' The file goes first and then memory; the path fields stay, so a later Save recreates the
    ''' file at the same place.
    ''' </summary>
    Public Sub Delete()

        Const METHOD_NAME As String = "Delete"
        Dim sSource As String = String.Empty

        Try

            If (File.Exists(msFileName)) Then File.Delete(msFileName)
            Call Unload()

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

    End Sub

    ''' <summary>
    ''' An entry whose key already exists is ignored, and the original object is kept.
    ''' </summary>
    Public Sub AddSymbol(ByVal oSymbol As CNSSymbol)

        Const METHOD_NAME As String = "AddSymbol"
        Dim sSource As String = String.Empty

        Try

            If (mcolSymbols.Contains(oSymbol.Key)) Then Exit Sub
            Call mcolSymbols.Add(oSymbol.Key, oSymbol)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try


    End Sub

    ''' <summary>
    ''' sKey must match CNSSymbol.Key for the entry; an unknown key is a silent no-op.
    ''' </summary>
    Public Sub RemoveSymbol(ByVal sKey As String)

        Const METHOD_NAME As String = "RemoveSymbol"
        Dim sSource As String = String.Empty

        Try

            If (Not mcolSymbols.Contains(sKey)) Then Exit Sub
            Call mcolSymbols.Remove(sKey)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try


    End Sub

    ''' <summary>
    ''' Checks in-memory entries only, so additions not yet saved count too.
    ''' </summary>
    Public Function SymbolExists(ByVal sKey As String) As Boolean

        Const METHOD_NAME As String = "SymbolExists"
        Dim sSource As String = String.Empty : Dim bRet As Boolean

        Try

            bRet = mcolSymbols.Contains(sKey)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Returns the count and fills the array in key order. For an empty group, ReDim to -1 gives a
    ''' zero-length array and CopyTo copies nothing, so the result is 0 with an empty array rather
    ''' than Nothing.
    ''' </summary>
    Public Function GetSymbols(ByRef aoSymbols() As CNSSymbol) As Integer

        Const METHOD_NAME As String = "GetSymbols"
        Dim sSource As String = String.Empty : Dim nRet As Integer

        Try

            ReDim aoSymbols(mcolSymbols.Count - 1)
            Call mcolSymbols.Values.CopyTo(aoSymbols, 0)
            nRet = mcolSymbols.Count

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return nRet

    End Function

    Public Function GetNumSymbols() As Integer

        Const METHOD_NAME As String = "GetNumSymbols"
        Dim sSource As String = String.Empty : Dim nRet As Integer

        Try

            nRet = mcolSymbols.Count

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return nRet

    End Function

    ''' <summary>
    ''' Shared, so callers can predict a group's file before creating it. For example, path "C:\G"
    ''' and a name that SymbolToFile leaves as "Tech" give "C:\G\Tech.TXT" in either branch.
    ''' </summary>
    Public Shared Function ToFileName(ByVal sPath As String, ByVal sSymbol As String, ByVal sName As String) As String

        Const METHOD_NAME As String = "ToFileName"
        Dim sSource As String = String.Empty : Dim sRet As String

        Try

            ' Both parts go through the same conversion, so the case-insensitive comparison below
            ' compares like with like.
            sSymbol = CFileDatabase.SymbolToFile(sSymbol)
            sName = CFileDatabase.SymbolToFile(sName)

            If (sSymbol = String.Empty OrElse String.Compare(sSymbol, sName, True) = 0) Then
                sRet = IO.Path.Combine(sPath, sName & ".TXT")
            Else
                sRet = IO.Path.Combine(sPath, sName & ".TXT")
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return sRet

    End Function

    ''' <summary>
    ''' A file name holds only one readable string, so symbol and name both get it; e.g.
    ''' "C:\G\Tech.TXT" yields "Tech" after MakeReadableFileName. It returns True unless an
    ''' exception is caught.
    ''' </summary>
    Public Shared Function ParseFileName(ByVal sFullFileName As String, ByRef sSymbol As String, ByRef sName As String) As Boolean

        Const METHOD_NAME As String = "ParseFileName"
        Dim sSource As String = String.Empty : Dim bRet As Boolean

        Try

            Dim sFileName As String

            sFileName = Path.GetFileNameWithoutExtension(sFullFileName)
            sFileName = CFileDatabase.MakeReadableFileName(sFileName)
            sSymbol = sFileName
            sName = sFileName
            bRet = True

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Produces the line format ParseSymbol reads back: "US:NYSE:IBM" with a country, "NYSE:IBM"
    ''' with only an exchange, "IBM" with neither. A country with an empty exchange gives "US::IBM",
    ''' which reloads as three parts with an empty exchange.
    ''' </summary>
    Public Shared Function SymbolToString(ByVal oSymbol As CNSSymbol) As String

        Const METHOD_NAME As String = "SymbolToString"
        Dim sSource As String = String.Empty : Dim sRet As String

        Try

            If (oSymbol.Country Is Nothing OrElse oSymbol.Country.Length = 0) Then
                If (oSymbol.Exchange Is Nothing OrElse oSymbol.Exchange.Length = 0) Then
                    sRet = oSymbol.Symbol
                Else
                    sRet = oSymbol.Exchange & ":" & oSymbol.Symbol
                End If
            Else
                ' Because Load fills missing parts from the manager defaults, a symbol read from a
                ' one-part line is written back here in three-part form whenever the default
                ' country is non-empty.
                sRet = oSymbol.Country & ":" & oSymbol.Exchange & ":" & oSymbol.Symbol
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return sRet

    End Function

    ''' <summary>
    ''' Shadows hides Object.ToString rather than overriding it, so code that holds the group as
    ''' Object still calls the base ToString, not this one.
    ''' </summary>
    Public Shadows Function ToString() As String

        Const METHOD_NAME As String = "ToString"
        Dim sSource As String = String.Empty : Dim sRet As String

        Try

            ' Joins symbol and name with VTVBA110.str_Hypen, e.g. "Tech", the separator, "Tech"
            ' after a file-name Initialize.
            sRet = msSymbol & VTVBA110.str_Hypen & msName

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace _
            & VTVBA110.str_NewLine & VTVBA110.str_NewLine & "NATIVE EXCEPTION INFO/STACK:" _
            & VTVBA110.str_NewLine & sSource, False)
        End Try

        Return sRet

    End Function

    ''' <summary>
    ''' Private and unwrapped: errors here reach Load's handler. A True result means all four ByRef
    ''' outputs were set.
    ''' </summary>
    Private Overloads Function ParseSymbol(ByVal sFullSymbol As String, ByRef sSymbol As String, _
                                          ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As ZenveLor.enuSymbolType) As Boolean

        If ((sFullSymbol Is Nothing) Or sFullSymbol.Trim.Length = 0) Then Return False

        ' Splitting on ":" inverts SymbolToString; the part count decides which fields came from
        ' the line.
        Dim asParts() As String = sFullSymbol.Split(New Char() {":"c})
        Select Case asParts.Length
            Case 1
                ' A bare symbol takes both country and exchange from CCustomGroupManager's
                ' defaults.
                sCountry = CCustomGroupManager.msDefCountry
                sExchange = CCustomGroupManager.msDefExchange
                sSymbol = asParts(0)
            Case 2
                ' Two parts are read as exchange then symbol, e.g. "NYSE:IBM", with the default
                ' country.
                sCountry = CCustomGroupManager.msDefCountry
                sExchange = asParts(0)
                sSymbol = asParts(1)
            ' Three or more parts are read as country, exchange and symbol; extra parts are
            ' dropped, so "US:NYSE:IBM:X" loads as IBM.
            Case Else
                sCountry = asParts(0)
                sExchange = asParts(1)
                sSymbol = asParts(2)
        End Select

        ' The type is derived from the symbol text alone; nothing in the line records it.
        nSymbolType = CNSSymbol.TypeFromSymbol(sSymbol)
        Return True

    End Function

End Class
