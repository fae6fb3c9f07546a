' Imports a list of symbols into the focus list from a profile file, an Excel workbook, an Access
' database or a comma-separated text file. ImportSymbolListByPath drives the flow. It builds the
' open-file dialog filter from FileFilterInfo and offers profile-type files to goOTProcessCallback
' first. Otherwise it maps the extension to an import type with FileExtentionIndex, opens the ADO
' connection with OpenFile, lets frmSelectSymbolLoc choose a table and field, reads symbols
' through GetSymbols, adds each one and releases the connection with CloseFile. The ADO connection
' held in mcnnConnection is the state these calls share, so OpenFile must come before any table,
' field or symbol read for Excel and MDB, and CloseFile after. Text files skip the connection and
' are parsed line by line, while GetSymbolsVB60 returns the same results as a plain array.
Option Strict Off
Option Explicit On

Imports ADODB 'Microsoft ActiveX Data Objects 2.6 Library

Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.modUtilityMain

''' <summary>
''' ComClass exposes the class to COM under these class and interface GUIDs, so changing them breaks
''' registrations of existing COM clients. The private connection declared below is set by OpenFile,
''' cleared by CloseFile and read by every table, field and record helper.
''' </summary>
<ComClass("CAAF90BA-E08F-4A84-BBDB-8B9C79A6768B", "A1CB9798-F092-43E9-BB77-0CD02F5A29D1")> _
Public Class CSymbolImport

    'local variable to hold reference to the connected MDB/XLS
    Private mcnnConnection As Connection

    ' * Purpose: Show import open file dialog and import symbol list
    ' * portfolio and focus lists respectively.
    ' *****************************************************************************
    Public Sub ImportSymbolListByPath(ByVal sPath As String, ByVal bOT As Boolean)
        ' Runs the whole interactive import, starting the file dialog in sPath and adding every
        ' symbol read through frmFocusListSymbolExists. bOT picks the initial filter and default
        ' extension (index 1 with otp, or index 2 with vtp). Errors accepted by the
        ' native-exception filter are logged here and not rethrown.
        Dim g_ExceptionInfo As String = String.Empty
        Try

            Dim dlg As Windows.Forms.OpenFileDialog
            Dim sFilter As String
            Dim sFile As String
            Dim sTable As String
            Dim sField As String

            Dim frm As frmSelectSymbolLoc
            Dim nSymbol As Integer
            Dim sErrList As String

            Dim colBadSymbols As SortedList(Of String, String)
            Dim nImportType As enuImportType

            dlg = New System.Windows.Forms.OpenFileDialog
            ' The two fixed entries come first so FilterIndex 1 and 2 point at them; the loop then
            ' appends FileFilterInfo for each enum value from Excel to Text, which land at indices
            ' 3 onward.
            sFilter = "OmniTrader Profiles (*.otp;*.mdb)|*.otp;*.mdb|VelmeVik Maps (*.vtp)|*.vtp"
            For nImportType = enuImportType.enuImportTypeExcel To enuImportType.enuImportTypeText
                sFilter = sFilter & "|" & FileFilterInfo(nImportType)
            Next
            dlg.Filter = sFilter
            dlg.DefaultExt = modUtility.TIIf(bOT, "otp", "vtp")
            dlg.FilterIndex = modUtility.TIIf(bOT, 1, 2)
            dlg.InitialDirectory = sPath
            dlg.FileName = ""

            ' Previous versions provided a functionality to import Symbol Profiles -VT Map,
            ' which contains only symbols. A symbol profile is a stripped down version of 
            ' OTP, with only the focus list preserved.  
            dlg.Title = modUtility.TIIf(bOT, TL("Import symbols from Profile"), TL("Import symbols from Map"))
            ' With CheckFileExists and CheckPathExists the dialog refuses missing files, so a
            ' non-empty FileName names an existing file.
            dlg.CheckPathExists = True
            dlg.CheckFileExists = True
            dlg.ShowDialog()
            ' The dialog result is not checked; a cancelled dialog leaves FileName empty as set
            ' above, which the length test turns into an early exit.
            sFile = dlg.FileName

            If Len(sFile) = 0 Then
                Exit Sub
            End If

            ' Files ending in otp, vtp or mdb are offered to the profile importer first. Only when
            ' it rejects the file does an mdb continue down the database path; otp and vtp then
            ' stop at the extension check, since FileExtentionIndex gives -1 for them.
            If IsDalrizaFileExt(sFile) Then
                If goOTProcessCallback.ValidProfileToImport(sFile, False) Then
                    goOTProcessCallback.ImportSymbols(sFile, enuScanList.enuScanListFocusList, "")
                    Exit Sub
                End If
            End If


            nImportType = FileExtentionIndex(sFile)
            ' A negative index means an unsupported extension, so the import ends without a
            ' message.
            If nImportType < 0 Then
                Exit Sub
            End If
            ' OpenFile returns False when the Excel connection fails or after it logs an error;
            ' for text files it opens nothing and returns True.
            If Not OpenFile(sFile, nImportType) Then
                Exit Sub
            End If
            frm = New frmSelectSymbolLoc
            ' If the form returns False the import is abandoned. The connection opened above must
            ' be closed here, because the Try/Finally that closes it later has not been entered
            ' yet.
            If Not frm.Display(Me, nImportType, sTable, sField) Then
                frm.Dispose()
                CloseFile()
                Exit Sub
            End If
            frm.Dispose()

            ' Busy is matched by Done in the Finally, together with CloseFile, so the cursor is
            ' restored and the connection released even if reading or adding throws.
            goMouse.Busy()
            Try
            colBadSymbols = New SortedList(Of String, String)
            ' GetSymbols can return Nothing, for example when the chosen field is not in the table
            ' or when a read error was logged, so an empty list replaces it to keep the loop
            ' valid.
            Dim colSymbols As SortedList(Of String, tSymbol) = GetSymbols(sFile, sTable, sField, nImportType, colBadSymbols)
            If colSymbols Is Nothing Then colSymbols = New SortedList(Of String, tSymbol)
            goProcess.ProcessPercent = 0
            ' Symbols are added in the sorted list's key order, not in the order they appear in
            ' the file.
            For nSymbol = 0 To colSymbols.Count - 1
                ' The status text is refreshed every tenth symbol, while the percentage changes on
                ' every pass.
                If nSymbol Mod 10 = 0 Then
                    goProcess.ProcessMajor = TL("Adding symbols to focus list...")
                End If

                ' Only the symbol text is handed to the callback, together with True; the other
                ' tSymbol members read from a file are not passed on.
                goOTProcessCallback.frmFocusListSymbolExists(colSymbols.Values(nSymbol).sSymbol, True, "")
                ' Example: with 40 symbols, index 9 gives 100*9/40 = 22.5; the value is forced to
                ' 100 after the loop.
                goProcess.ProcessPercent = 100 * nSymbol / colSymbols.Count
                ' Setting goGlobals.gbExit elsewhere stops further additions; symbols already
                ' added stay in the list.
                If goGlobals.gbExit Then
                    Exit For
                End If

            Next
            goProcess.ProcessMajor = TL("Adding symbols to focus list done.")
            goProcess.ProcessPercent = 100
            Finally
                goMouse.Done()
                ' For text imports no connection exists, and CloseFile then does nothing.
                CloseFile()
            End Try

            'report un-imported symbols
            For nSymbol = 0 To colBadSymbols.Count - 1
                ' Joins the bad-symbol values with ", " and leaves out the separator after the
                ' last one, so "A" and "B" give "A, B"; sErrList starts as Nothing, which
                ' concatenates as empty.
                sErrList = sErrList & colBadSymbols.Values(nSymbol) & modUtility.TIIf(nSymbol < colBadSymbols.Count - 1, ", ", "")
            Next

            If sErrList <> "" Then MsgBox(TL("Unable to import the following symbols because they don't exist in the database: ") & sErrList, MsgBoxStyle.Information, Nothing)

            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            ' Logs the exception, its stack and the native information gathered by the filter; the
            ' sub then returns normally.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Sub

    ' * Purpose: Describes the supported file types
    ' *****************************************************************************
    Public ReadOnly Property FileFilterInfo(ByVal nImportType As enuImportType) As String
        Get
            ' Maps an import type to one "description|patterns" dialog filter entry. The literal
            ' cases 0, 1 and 2 match the values FileExtentionIndex returns for the same formats,
            ' and any other value yields an empty string.
            Dim g_ExceptionInfo As String = String.Empty
            Try
                Select Case nImportType
                    Case 0
                        FileFilterInfo = "Excel Symbol Maps (*.xls)|*.xls"
                    Case 1
                        FileFilterInfo = "User Symbol Maps (*.mdb)|*.mdb"
                    Case 2
                        FileFilterInfo = "Comma Separated Symbol Maps (*.csv;*.txt)|*.csv;*.txt"
                    Case Else
                        FileFilterInfo = ""
                End Select

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

            End Try
        End Get
    End Property

    ' * Purpose: Determine file type from extension. Returns -1 if error.
    ' *****************************************************************************
    Public Function FileExtentionIndex(ByVal sFile As String) As enuImportType
        ' Classifies a file by its last three characters only, ignoring case. Example: "list.CSV"
        ' gives "csv" and index 2, while "book.xlsx" gives "lsx" and stays -1. The return is set
        ' to -1 first, so it also comes back -1 after a logged error.
        Dim g_ExceptionInfo As String = String.Empty
        Try
            Dim sType As String
            FileExtentionIndex = -1

            ' Five characters is the shortest name with a one-character base, a dot and a
            ' three-letter extension, such as "a.csv".
            If sFile = "" Or Len(sFile) < 5 Then
                Exit Function
            End If

            sType = Right(sFile, 3).ToLower()
            Select Case sType

                Case "xls"
                    FileExtentionIndex = 0
                Case "mdb"
                    FileExtentionIndex = 1
                Case "csv", "txt"
                    FileExtentionIndex = 2

            End Select
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Function

    ' See if the filename is of a Dalriza symbol profile

    Public Function IsDalrizaFileExt(ByVal sSymbolProfileFilename As String) As Boolean
        ' Uses the same three-character extension test as FileExtentionIndex. mdb is accepted here
        ' too, so an mdb counts both as a profile candidate and as a user symbol map, and the
        ' caller tries the profile route first.
        Dim g_ExceptionInfo As String = String.Empty
        Try
            Dim sType As String

            If sSymbolProfileFilename = "" Or Len(sSymbolProfileFilename) < 5 Then
                IsDalrizaFileExt = False
                Exit Function
            End If

            sType = Right(sSymbolProfileFilename, 3).ToLower()
            IsDalrizaFileExt = (sType = "otp") Or (sType = "vtp") Or (sType = "mdb")

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Function

    Public Function GetSymbols(ByVal sFile As String, ByVal sTable As String, ByVal sField As String, ByVal nImportType As enuImportType, ByVal colBadSymbols As SortedList(Of String, String)) As SortedList(Of String, tSymbol)
        ' Dispatches on the import type: Excel and MDB share the ADO table reader, which needs a
        ' connection opened by OpenFile, while Text reads the file directly. Any other type, or a
        ' logged error, leaves the result Nothing.
        Dim g_ExceptionInfo As String = String.Empty
        Try

            Select Case nImportType
                Case enuImportType.enuImportTypeExcel
                    GetSymbols = GetMDBExcelSymbols(sFile, sTable, sField, colBadSymbols)
                Case enuImportType.enuImportTypeMDB
                    GetSymbols = GetMDBExcelSymbols(sFile, sTable, sField, colBadSymbols)
                Case enuImportType.enuImportTypeText
                    GetSymbols = GetTextSymbols(sFile, colBadSymbols)
            End Select

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Function
    ' This function is called only by VB60 program.
    Public Function GetSymbolsVB60(ByVal sFile As String, ByVal sTable As String, ByVal sField As String, _
                                    ByVal nImportType As enuImportType, ByRef asBadSymbols() As String) As tSymbol()
        ' Performs the same dispatch as GetSymbols, then copies the sorted list into a tSymbol
        ' array. It returns a zero-length array rather than Nothing when nothing was read. Bad
        ' symbols go to a local list, and asBadSymbols is not assigned here.
        Dim g_ExceptionInfo As String = String.Empty
        Try

            Dim colBadSymbols As New SortedList(Of String, String) ' local variable
            Dim t_Sym As SortedList(Of String, tSymbol) = New SortedList(Of String, tSymbol)
            ' An upper bound of -1 gives a zero-length array, which is what the early return below
            ' hands back.
            Dim tempSymbolsByArray(-1) As tSymbol
            ' this function will be called from VB60. Therefore we should return
            ' an array of basic type, since Dictionary class can not be represented 
            ' in case of VB60.

            Select Case nImportType
                Case enuImportType.enuImportTypeExcel
                    t_Sym = GetMDBExcelSymbols(sFile, sTable, sField, colBadSymbols)
                Case enuImportType.enuImportTypeMDB
                    t_Sym = GetMDBExcelSymbols(sFile, sTable, sField, colBadSymbols)
                Case enuImportType.enuImportTypeText
                    t_Sym = GetTextSymbols(sFile, colBadSymbols)
            End Select

            If t_Sym Is Nothing OrElse t_Sym.Count() = 0 Then
                Return tempSymbolsByArray ' return empty array
            End If

            ' Values are copied in the sorted list's key order, so array index i holds the i-th
            ' key.
            ReDim tempSymbolsByArray(t_Sym.Count() - 1)
            Dim i As Integer
            For i = 0 To t_Sym.Count() - 1
                tempSymbolsByArray(i) = t_Sym.Values(i)
            Next

            Return tempSymbolsByArray

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            ' After logging, the function returns Nothing instead of an array.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Function

    ' * Purpose: Create and open the database connection
    ' *****************************************************************************
    Public Function OpenFile(ByVal sFile As String, ByVal nImportType As enuImportType) As Boolean
        ' Opens mcnnConnection through the Jet OLE DB provider for Excel and MDB files; for Text
        ' it creates nothing and still returns True. It returns False when the Excel open fails
        ' with the error number checked below, or when an error is logged, because the result then
        ' keeps its default. Callers pair each successful call with CloseFile.
        Dim g_ExceptionInfo As String = String.Empty
        Try ' VSNET


            'Open connection to text file/database.
            If nImportType < 0 Or nImportType >= enuImportType.NUMBER_IMPORT_TYPES Then
                ' An import type outside the enum range raises an error before any connection is
                ' created.
                Err.Raise(-1, "CSymbolImport", "Import Index is out of bounds.")
            End If

            Select Case nImportType
                Case enuImportType.enuImportTypeExcel

                    Try
                        mcnnConnection = New ADODB.Connection
                        With mcnnConnection
                            .Provider = "Microsoft.Jet.OLEDB.4.0"
                            ' Extended Properties Excel 8.0 makes Jet read the workbook in the
                            ' Excel 97-2003 format, where worksheets and named ranges appear as
                            ' tables.
                            .ConnectionString = "Data Source=" & sFile & ";Extended Properties=Excel 8.0;" 'older Excel "Excel 5.0;"
                            .Open()
                        End With

                    Catch exc As Exception When Err.Number = -2147467259 ' VSNET

                        ' Only the error number tested in this filter becomes a user warning and a
                        ' False return; other failures reach the outer handler.
                        MsgBox(TL("Warning:The format of the file to be imported is not supported"), MsgBoxStyle.Exclamation, TL("Unsupported file format"))
                        OpenFile = False
                        Exit Function

                    End Try

                Case enuImportType.enuImportTypeMDB
                    mcnnConnection = New ADODB.Connection
                    With mcnnConnection
                        .Provider = "Microsoft.Jet.OLEDB.4.0"
                        ' An Access database needs only its path as the data source.
                        .ConnectionString = "Data Source=" & sFile
                        .Open()
                    End With

            End Select

            OpenFile = True

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Function

    ' * Purpose: Destroy the database connection
    ' *****************************************************************************
    Public Sub CloseFile()
        ' Closes and releases the connection when one is held and does nothing otherwise. This
        ' lets ImportSymbolListByPath call it both after a cancelled selection and in its Finally.
        Dim g_ExceptionInfo As String = String.Empty
        Try ' VSNET

            'close and destroy connection 
            If mcnnConnection IsNot Nothing Then
                ' Clearing the field after Close lets later calls see that no connection is held,
                ' which the Nothing test above relies on.
                mcnnConnection.Close()
                'UPGRADE_NOTE: Object mcnnConnection may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC/commoner/redir/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                mcnnConnection = Nothing
            End If

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, g_ExceptionInfo) ' VSNET

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & g_ExceptionInfo, False)

        End Try
    End Sub

    ' * Purpose: Analyzes tables on MDB/XLS.
    ' *****************************************************************************
    Friend Function ReadTables(ByVal nImportType As enuImportType) As SortedList(Of String, String)

        ' Supplies the selectable tables: Excel and MDB read the schema of the open connection,
        ' while Text, and any value outside the three cases, returns Nothing.
        Select Case nImportType

            Case enuImportType.enuImportTypeExcel
                Return GetExcelTables()

            Case enuImportType.enuImportTypeMDB
                Return GetMDBTables

            Case enuImportType.enuImportTypeText
                Return Nothing

        End Select

    End Function

    ' * Purpose: Analyzes fields on the currently open table on MDB/XLS.
    ' *****************************************************************************
    Friend Function ReadFields(ByVal sTableName As String) As SortedList(Of String, String)

        Dim fld As ADODB.Field
        ' Lists the column names of sTableName, keyed by one-based position. Under Option Strict
        ' Off the Integer counter becomes a String key, so columns Ticker and Name give keys "1"
        ' and "2".
        ReadFields = New SortedList(Of String, String)
        Dim nFields As Integer


        ' State 1 is ADO's open state; when the connection is not open, an empty list comes back.
        If mcnnConnection.State = 1 Then
            Dim rs As ADODB.Recordset = GetData(sTableName)
            For Each fld In rs.Fields
                nFields = nFields + 1
                ReadFields.Add(nFields, fld.Name)
            Next
            ' The recordset is only needed for its field list, so it is closed once the names are
            ' copied.
            rs.Close()
        End If

    End Function

    ' * Purpose: Flag used to determine that the current file is an XLS(True)
    ' ******************************************************************************
    Friend Function IsWorksheet(ByVal nImportType As enuImportType) As Boolean
        IsWorksheet = (nImportType = enuImportType.enuImportTypeExcel)
    End Function

    ' * Purpose: Flag that the table has fields.
    ' *****************************************************************************
    Friend Function HasFields(ByVal nImportType As enuImportType) As Boolean
        ' Text is the only type without tables or fields; every other value, including ones
        ' outside the enum, reports True.
        HasFields = (nImportType <> enuImportType.enuImportTypeText)
    End Function

    ' * Purpose: Reads the symbols of the chosen table and field on MDB/XLS.
    ' *****************************************************************************
    Private Function GetMDBExcelSymbols(ByVal sFile As String, ByVal sTable As String, ByVal sField As String, ByVal colBadSymbols As SortedList(Of String, String)) As SortedList(Of String, tSymbol)


        ' Reads the chosen column of the chosen table through the open connection; sFile is not
        ' used because the connection already points at the file. It returns Nothing when the
        ' connection is not open, GetData gives Nothing or ProcessTable finds no such field. The
        ' Finally closes the recordset whether ProcessTable returns or throws.
        Dim rsTable As ADODB.Recordset

        'Open connection and recordset
        If mcnnConnection.State = 1 Then
            rsTable = GetData(sTable)

            If rsTable Is Nothing Then
                Exit Function
            End If

            'Fill colsymbols recordset
            Try
                Return ProcessTable(rsTable, sField, colBadSymbols)
            Finally
                rsTable.Close()
            End Try


        End If


    End Function
    Private Function GetTextSymbols(ByVal sFile As String, ByVal colBadSymbols As SortedList(Of String, String)) As SortedList(Of String, tSymbol)

        ' Reads the whole file into memory and walks it until the end or until gbExit is set. Only
        ' the first physical line can be a header, and only if it starts with "symbol". Lines
        ' whose field count matches the header are mapped by column; otherwise every non-blank
        ' field is taken as a bare symbol. Blank lines are skipped but still advance i.
        Dim sLines() As String
        Dim sLine As String
        Dim asFields() As String
        Dim bHasHeader As Boolean
        Dim nNumHeaderFields As Integer
        Dim colSymbols As New SortedList(Of String, tSymbol)
        Dim i As Integer

        GetTextSymbols = colSymbols

        sLines = System.IO.File.ReadAllLines(sFile)
        ' An empty file returns the empty list without touching progress.
        If sLines.Length <= 0 Then
            Return colSymbols
        End If

        goProcess.ProcessPercent = 0
        While (i < sLines.Length) And (Not goGlobals.gbExit)
            sLine = sLines(i)
            If sLine.Length = 0 Then
                i += 1
                Continue While
            End If

            If i Mod 10 = 0 Then
                goProcess.ProcessMajor = TL("Importing symbols...")
            End If

            If i = 0 Then
                nNumHeaderFields = ParseHeader(sLine, asFields)
                ' ParseHeader returns 0 for a non-header line, and under Option Strict Off any
                ' nonzero count converts to True.
                If nNumHeaderFields Then bHasHeader = True
            End If

            If i > 0 Or Not bHasHeader Then
                ParseLine(asFields, nNumHeaderFields, colSymbols, sLine, colBadSymbols)
            End If

            ' Example: with 200 lines, index 50 reports 100*50/200 = 25.
            goProcess.ProcessPercent = 100 * i / sLines.Length
            i += 1
        End While
        goProcess.ProcessMajor = TL("Import symbols done.")
        goProcess.ProcessPercent = 100
        Return colSymbols
    End Function

    ''' <summary>
    ''' Finds sFieldName among the recordset's columns and, when present, collects each non-empty
    ''' value trimmed and upper-cased. Each value is stored once, keyed by the symbol itself with an
    ''' empty subgroup, so " msft" and "MSFT" give one entry "MSFT". It returns Nothing for a
    ''' missing recordset, an empty field name or an unknown field.
    ''' </summary>
    Private Function ProcessTable(ByRef rsTable As ADODB.Recordset, ByVal sFieldName As String, ByVal colBadSymbols As SortedList(Of String, String)) As SortedList(Of String, tSymbol)

        Dim bFoundField As Boolean
        Dim nField As Integer
        Dim sSymbol As String
        Dim nRecord As Long
        Dim colSymbols As SortedList(Of String, tSymbol)
        Dim tSym As tSymbol

        If rsTable Is Nothing Or sFieldName = "" Then
            Exit Function
        End If

        colSymbols = New SortedList(Of String, tSymbol)

        '----------------------------------------------------------------------
        'verify chosen field exists in table
        Dim fld As ADODB.Field
        For Each fld In rsTable.Fields
            ' CompareMethod.Text makes the match case-insensitive, so a field chosen as "symbol"
            ' matches a column named "Symbol".
            If StrComp(fld.Name, sFieldName, CompareMethod.Text) = 0 Then
                bFoundField = True
                Exit For
            Else
                nField = nField + 1
            End If
        Next

        If bFoundField Then

            'Parse symbols from table

            'Get a sense of how many records are there
            ' QA would like more information while processing
            '  symbol list for an export/import; this was implemented
            ' as "Proces Records, x of y records"
            goProcess.ProcessPercent = 0
            Dim clsSymbol As New VTProcess110.CSymbol
            ' BOF and EOF are both true only on an empty recordset, where MoveFirst would raise an
            ' error, so the move is skipped then.
            If Not (rsTable.BOF And rsTable.EOF) Then rsTable.MoveFirst()

            While (Not rsTable.EOF) And (Not goGlobals.gbExit)

                'UPGRADE_WARNING: Couldn't resolve default property of object rsTable.Fields().Value. Couldn't resolve default property of object rsTable.Fields(). Click for more: 'ms-help://MS.VSCC/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                sSymbol = Trim(CStr(modDBUtils.ScreenForNull(rsTable.Fields(sFieldName).Value, "")))
                If nRecord Mod 10 = 0 Then
                    goProcess.ProcessMajor = TL("Importing symbols...")
                End If

                'add if no empty symbol
                If sSymbol <> "" Then

                    sSymbol = UCase(sSymbol)
                    ' When a value repeats after trimming and upper-casing, the first occurrence
                    ' is kept.
                    If Not colSymbols.ContainsKey(sSymbol) Then
                        tSym.sSymbol = sSymbol
                        tSym.sSubGroup = ""
                        colSymbols.Add(sSymbol, tSym)
                    End If
                End If

                rsTable.MoveNext()
                nRecord = nRecord + 1
                ' GetData opens a client-side static cursor, so RecordCount is known here.
                ' Example: after 30 of 120 records the percentage is 100*30/120 = 25.
                goProcess.ProcessPercent = 100 * nRecord / rsTable.RecordCount()

            End While
            clsSymbol.Dispose()

            goProcess.ProcessMajor = TL("Import symbols done.")
            goProcess.ProcessPercent = 100

            Return colSymbols

        End If

    End Function

    ' * Purpose: Parses TABLE_NAME from schema and adds it to list
    ' *****************************************************************************
    Private Function GetExcelTables() As SortedList(Of String, String)

        ' Lists every entry Jet reports in the connection's table schema without filtering by
        ' type. Each entry is keyed by its zero-based position converted to a String.
        Dim nCount As Integer
        nCount = -1
        Dim colTables As New SortedList(Of String, String)
        Dim rsTables As New Recordset

        rsTables = mcnnConnection.OpenSchema(ADODB.SchemaEnum.adSchemaTables)

        'UPGRADE_WARNING: Couldn't resolve default property of object rsTables.EOF. Click for more: 'ms-help://MS.VSCC/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Do Until rsTables.EOF
            'UPGRADE_WARNING: Couldn't resolve default property of object rsTables.Fields().Value. Couldn't resolve default property of object rsTables.Fields(). Click for more: 'ms-help://MS.VSCC/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            nCount = nCount + 1
            colTables.Add(nCount, rsTables.Fields("TABLE_NAME").Value)
            rsTables.MoveNext()
        Loop

        rsTables = Nothing

        Return colTables

    End Function

    ' * Purpose: Parses TABLE_NAME from schema and adds it to list
    ' *****************************************************************************
    Private Function GetMDBTables() As SortedList(Of String, String)

        ' Keeps only schema rows whose TABLE_TYPE equals TABLE, ignoring case, so system tables,
        ' views and the other types Jet reports are not offered. Keys are zero-based positions
        ' among the kept rows.
        Dim nCount As Integer
        nCount = -1
        Dim colTables As New SortedList(Of String, String)
        Dim rsTables As New Recordset

        'Get table names
        rsTables = mcnnConnection.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
        'UPGRADE_WARNING: Couldn't resolve default property of object rsTables.EOF. Click for more: 'ms-help://MS.VSCC/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Do Until rsTables.EOF

            'UPGRADE_WARNING: Couldn't resolve default property of object rsTables.Fields().Value. Couldn't resolve default property of object rsTables.Fields(). Click for more: 'ms-help://MS.VSCC/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            If StrComp("TABLE", CStr(rsTables.Fields("TABLE_TYPE").Value), CompareMethod.Text) = 0 Then
                nCount = nCount + 1
                colTables.Add(nCount, rsTables.Fields("TABLE_NAME").Value)
            End If

            rsTables.MoveNext()

        Loop

        rsTables = Nothing

        Return colTables

    End Function

    ' * Purpose: Opens recordset with data from table.
    ' *****************************************************************************
    Private Function GetData(ByVal sTableName As String) As ADODB.Recordset
        ' Opens the whole table as a client-side static recordset, which gives ProcessTable a
        ' usable RecordCount. The name is wrapped in brackets with each ] doubled, so names with
        ' spaces, a trailing $ or a ] still form one identifier; for example a]b becomes [a]]b].
        Dim rsData As New ADODB.Recordset

        rsData.CursorLocation = CursorLocationEnum.adUseClient
        rsData.Open("SELECT * FROM [" & Replace(sTableName, "]", "]]") & "]", mcnnConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

        GetData = rsData

    End Function

    ' * Purpose: Determine number of fields in text import file.
    ' ******************************************************************************
    Private Function ParseHeader(ByVal sLine As String, ByRef asFields() As String) As Integer
        ' Treats a line as a header only when its first six characters are "symbol" in any case.
        ' asFields then receives the raw comma-split names and their count is returned, so
        ' "Symbol,Exchange,Type" gives 3. Names are not trimmed, so a space after a comma keeps
        ' that column from matching in ParseLine. Any other line returns 0 and leaves asFields
        ' unchanged.
        If Len(sLine) >= 6 Then
            If StrComp(Left(sLine, 6), "symbol", CompareMethod.Text) = 0 Then
                asFields = Split(sLine, ",")
                ParseHeader = UBound(asFields) + 1
            End If
        End If
    End Function

    '* Purpose: Parse symbols in a single line of text
    ' ******************************************************************************
    Private Sub ParseLine(ByRef asHeaderFields() As String, ByVal nNumHeaderFields As Integer, ByVal colSymbols As SortedList(Of String, tSymbol), ByVal sLine As String, ByVal colBadSymbols As SortedList(Of String, String))
        ' Without a header, or when the field count differs from the header's, every field of the
        ' line is a bare symbol. Otherwise columns are mapped by header name into tSym, keyed
        ' through CProcessUtils.Key over symbol, country, exchange and type, and added once per
        ' key. Example: header "Symbol,Exchange" and line "IBM,NYSE" give one entry with exchange
        ' NYSE, while the line "IBM" is a bare symbol.
        Dim sFields() As String
        Dim nField As Integer
        Dim tSym As tSymbol
        Dim sKey As String
        Dim sFieldName As String

        sFields = Split(sLine, ",")
        If (nNumHeaderFields = 0) Or (nNumHeaderFields <> UBound(sFields) + 1) Then
            For nField = 0 To UBound(sFields)
                sFieldName = Trim(sFields(nField))
                ' Fields are trimmed, and empty ones are dropped before ImportSymbol sees them.
                If sFieldName <> "" Then ImportSymbol(colSymbols, sFieldName, colBadSymbols)
            Next
        Else
            tSym.sSymbol = ""

            For nField = 0 To nNumHeaderFields - 1
                sFieldName = UCase(asHeaderFields(nField))
                Select Case sFieldName
                    Case "SYMBOL"
                        ' Header-mapped values are stored as written, with no trimming or
                        ' upper-casing, unlike the bare-symbol branch, which trims.
                        tSym.sSymbol = sFields(nField)
                    Case "COUNTRY"
                        tSym.sCountry = sFields(nField)
                    Case "EXCHANGE"
                        tSym.sExchange = sFields(nField)
                    Case "TYPE"
                        ' CInt raises an error on a non-numeric TYPE value; nothing here catches
                        ' it, so it leaves GetTextSymbols and reaches the caller's handler.
                        tSym.nSymbolType = CInt(sFields(nField))
                    Case "SUBGROUP"
                        tSym.sSubGroup = sFields(nField)
                    Case "GROUP"
                        tSym.sGroup = sFields(nField)
                    Case "SECTOR"
                        tSym.sSector = sFields(nField)
                End Select

            Next

            ' Rows whose SYMBOL column is empty, or whose header has no SYMBOL column, are
            ' dropped.
            If tSym.sSymbol <> "" Then
                sKey = VTProcess110.CProcessUtils.Key(tSym.sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType)
                If Not colSymbols.ContainsKey(sKey) Then
                    colSymbols.Add(sKey, tSym)
                End If
            End If
        End If
    End Sub

    Private Sub ImportSymbol(ByVal colSymbols As SortedList(Of String, tSymbol), ByVal sSymbol As String, ByVal colBadSymbols As SortedList(Of String, String))
        Dim tSym As tSymbol

        ' A field equal to "symbol" in any case is skipped, so a header word on this path is not
        ' imported. Keys are the text as given, so "ibm" and "IBM" become separate entries.
        If StrComp(sSymbol, "symbol", CompareMethod.Text) = 0 Then Exit Sub

        If Not colSymbols.ContainsKey(sSymbol) Then
            tSym.sSymbol = sSymbol
            tSym.sSubGroup = ""
            colSymbols.Add(sSymbol, tSym)
        End If
    End Sub

End Class
