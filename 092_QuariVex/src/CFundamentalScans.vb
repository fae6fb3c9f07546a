' Loads the definitions of fundamental screening fields and several ID/name lookup lists (industry
' sectors, groups and subgroups, and ETF families and categories) from the system-lists database,
' and screens symbol collections against SQL rule text. Initialize fills the member arrays, the
' Get functions hand them out, and GetFields runs Initialize first if it has not yet succeeded.
' Evaluate and Evaluate2 narrow a caller-owned passed collection by moving symbols that fail a
' rule into a failed collection. UpdateFieldDataPoints recomputes one field's minimum, maximum and
' percentile points and writes them back to the criteria table. RaiseFieldsUpdatedEvent rereads
' the fields and notifies listeners.
Imports ZenveLor
Imports QuariVex.modPrilaVikMain
Imports QuariVex.modPrilaVikStorage
Imports ZenveLor.modOTError
Imports VelnoMex.modDBUtils
Imports OleDb
Imports System.Runtime.InteropServices

Public Class CFundamentalScans
    Private mbInitialized As Boolean
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Table holding one row per screening field; ReadFields reads it and UpdateFieldDataPoints
    ''' writes back to it.
    ''' </summary>
    Private msFundamentalCriteriaTable As String = "FundamentalCriteria"
    ''' <summary>
    ''' Field definitions kept compact: after ReadFields, only rows whose column was found and whose
    ''' data points parsed are present, and mnNumFields equals the array length.
    ''' </summary>
    Private matFields() As TypeOmniField
    Private mnNumFields As Integer

    ''' <summary>
    ''' ID lists for the three industry levels, each parallel by index to the matching name array
    ''' below; the name arrays carry one extra trailing slot.
    ''' </summary>
    Private maIndSectorID As ArrayList
    Private maIndGroupID As ArrayList
    Private maIndSubGroupID As ArrayList

    Private maIndSectorName() As String
    Private maIndGroupName() As String
    Private maIndSubGroupName() As String

    ''' <summary>
    ''' ETF lookup pairs, parallel by index and exactly as long as the source table after
    ''' ReadIdNameTable.
    ''' </summary>
    Private manETFFamilyID() As Integer
    Private masETFFamilyName() As String

    Private manETFCategoryID() As Integer
    Private masETFCategoryName() As String

    Public Event FundamentalFieldsChanged()

    ''' <summary>
    ''' The symbol type is passed to every symbol-list query in Evaluate and Evaluate2, so one
    ''' instance screens only one kind of symbol.
    ''' </summary>
    Public Sub New(ByVal nSymbolType As enuSymbolType)
        mnSymbolType = nSymbolType
    End Sub

    Public Sub Initialize()
        Dim sLastMethod As String = ""
        Try
            ' Clears the previous field list before rereading; the reads that follow do not depend
            ' on one another's results.
            Terminate()

            ReadFields()
            ReadIndustryGroups()
            ReadIdNameTable("Category", manETFCategoryID, masETFCategoryName)
            ReadIdNameTable("Family", manETFFamilyID, masETFFamilyName)
            ' The flag is set only when every read finishes without an exception, so GetFields
            ' will retry Initialize on its next call after a failure.
            mbInitialized = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Sub
    Public Sub Terminate()
        Dim sLastMethod As String = ""

        Try
            ' Does nothing before the first successful Initialize.
            If Not mbInitialized Then Return
            matFields = {}
            mnNumFields = 0



        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Sub
    Public Function ParseScript(oRule As CCriteriaRule, ByRef sErrors As String) As Boolean
        Dim sLastMethod As String = ""

        Try

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function
    ''' <summary>
    ''' Removes from colPassed every symbol that matches the list criteria but not the rule, and
    ''' records it in colFailed. The function returns True on success; after a logged exception it
    ''' falls through and returns False.
    ''' </summary>
    Public Function Evaluate(sListCriteria As String, ByVal nTotalSymbols As Integer, oRule As CCriteriaRule, colPassed As SortedList, _
                             colFailed As SortedList) As Boolean
        Dim sLastMethod As String = ""

        Try
            Dim sSQLAnd As String
            Dim aFailed() As TypeSymbol
            Dim nNumSymbolFailed As Integer
            Dim i As Integer
            ' For list criteria "Type=1" and rule "PE<10" this gives "(Type=1) AND NOT (PE<10)".
            ' Under SQL three-valued logic a row where the rule is NULL is not returned, so such
            ' symbols stay in colPassed here, whereas Evaluate2 fails them.
            sSQLAnd = "(" & sListCriteria & ") AND NOT (" & oRule.SQLText & ")"
            modDataGlobal.goDBCD.GetSymbolListSQL("US", Me.mnSymbolType, sSQLAnd, True, aFailed, nNumSymbolFailed)
            For i = 0 To nNumSymbolFailed - 1
                ' SortedList.Add throws on a duplicate key, so a symbol already failed by an
                ' earlier rule is left as it is.
                If Not colFailed.Contains(aFailed(i).sSymbol) Then
                    colFailed.Add(aFailed(i).sSymbol, aFailed(i))
                End If
                ' SortedList.Remove ignores a missing key, so symbols that were never in colPassed
                ' need no check.
                colPassed.Remove(aFailed(i).sSymbol)
            Next i


            ' The rule's count reflects the symbols still passing after this rule and all the
            ' rules applied before it.
            oRule.SymbolCount = colPassed.Count

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function
    ''' <summary>
    ''' Keeps in colPassed only symbols that the combined query returns, moving the rest to
    ''' colFailed with their existing values. An empty colPassed skips the query and only sets the
    ''' count to zero.
    ''' </summary>
    Public Function Evaluate2(sListCriteria As String, ByVal nTotalSymbols As Integer, oRule As CCriteriaRule, colPassed As SortedList, _
                             colFailed As SortedList) As Boolean
        Dim sLastMethod As String = ""

        Try
            If colPassed.Count > 0 Then

                Dim colNewList As New ArrayList(colPassed.Count)
                Dim sSymbol As String, sSQLAnd As String
                Dim aPassed() As TypeSymbol
                Dim nNumSymbol As Integer
                Dim i As Integer


                ' Unlike Evaluate, this selects the passing symbols, so a symbol for which the
                ' rule is NULL is not returned and ends up failed.
                sSQLAnd = "(" & sListCriteria & ") AND (" & oRule.SQLText & ")"
                modDataGlobal.goDBCD.GetSymbolListSQL("US", Me.mnSymbolType, sSQLAnd, True, aPassed, nNumSymbol)
                For i = 0 To nNumSymbol - 1

                    ' Symbols returned by the query but absent from colPassed are ignored, so
                    ' colNewList is always a subset of colPassed, and equal counts mean nothing
                    ' failed.
                    If colPassed.Contains(aPassed(i).sSymbol) Then
                        colNewList.Add(aPassed(i).sSymbol)
                    End If
                Next i

                If colPassed.Count <> colNewList.Count Then
                    ' Walks backwards so that RemoveAt does not shift the indexes still to be
                    ' visited. ArrayList.Contains is a linear search, so this pass costs about the
                    ' product of the two list sizes.
                    For i = colPassed.Count - 1 To 0 Step -1
                        sSymbol = System.Convert.ToString(colPassed.GetKey(i))
                        If Not colNewList.Contains(sSymbol) Then
                            If Not colFailed.Contains(sSymbol) Then
                                colFailed.Add(sSymbol, colPassed.GetByIndex(i))
                            End If
                            colPassed.RemoveAt(i)
                        End If
                    Next i
                End If

            End If

            oRule.SymbolCount = colPassed.Count

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds matFields from the criteria table, keeping only fields whose ShortName is a column of
    ''' Symbols or SymbolStats. A missing table leaves an empty array and a count of zero.
    ''' </summary>
    Public Sub ReadFields()
        Dim bFieldValid As Boolean
        Dim sWhere As String
        Dim oFundCrit As DataTable
        Dim oFundamentals As DataTable
        Dim oSymbolStats As DataTable
        Dim oStatsColumns As DataColumnCollection
        Dim oSymbolsColumns As DataColumnCollection
        Dim oColumn As DataColumn
        Dim sDataPointsSplit() As String
        Dim sLastMethod As String = ""

        Try
            ' Resetting first means that an early exit or an exception still leaves an empty,
            ' consistent field list rather than stale entries.
            ReDim matFields(-1)
            mnNumFields = 0
            Dim nRow As Integer
            Dim i, nActualFields As Integer

            If Not goSymbolListManager.DBSystemLists.TableExists(msFundamentalCriteriaTable) Then
                Log("Initialize", "{0}: Table does not exists. Upgrade to OmniScan with dbu files.", msFundamentalCriteriaTable)
                Exit Sub
            End If

            'first Read the fields from FundamentalCriteria
            sWhere = String.Format("SELECT * FROM {0} ORDER BY [FullName] ASC", msFundamentalCriteriaTable)
            oFundCrit = goSymbolListManager.DBSystemLists.GetDataTable(sWhere, msFundamentalCriteriaTable)

            mnNumFields = oFundCrit.Rows.Count
            ' Sized for every row; rows rejected below are overwritten in place and the tail is
            ' trimmed afterwards.
            ReDim matFields(mnNumFields - 1)

            'Get which fields exist in SymbolStats and which in Symbols
            sWhere = "SELECT TOP 1 * FROM Symbols"
            ' TOP 1 is enough because only the column schema is used, to learn each column's type
            ' and width.
            oFundamentals = goSymbolListManager.DBSystemLists.GetDataTable(sWhere, "Symbols")
            oSymbolsColumns = oFundamentals.Columns

            sWhere = "SELECT TOP 1 * FROM [SymbolStats]"
            oSymbolStats = goSymbolListManager.DBSystemLists.GetDataTable(sWhere, "SymbolStats")
            oStatsColumns = oSymbolStats.Columns


            'Load the Data.
            For nRow = 0 To mnNumFields - 1
                bFieldValid = True
                matFields(nActualFields).sName = CStr(oFundCrit.Rows(nRow).Item("FullName"))
                matFields(nActualFields).sDescription = CStr(oFundCrit.Rows(nRow).Item("Description"))
                matFields(nActualFields).sAbbreviation = CStr(oFundCrit.Rows(nRow).Item("ShortName"))
                matFields(nActualFields).decMin = CDec(oFundCrit.Rows(nRow).Item("MinimumValue"))
                matFields(nActualFields).decMax = CDec(oFundCrit.Rows(nRow).Item("MaximumValue"))

                ' DataColumnCollection returns Nothing for an unknown name, so a Symbols column
                ' wins over a SymbolStats column of the same name, and a name found in neither
                ' table drops the field.
                oColumn = oSymbolsColumns(matFields(nActualFields).sAbbreviation)
                If oColumn Is Nothing Then oColumn = oStatsColumns(matFields(nActualFields).sAbbreviation) 'Look in Stats
                If oColumn Is Nothing Then
                    bFieldValid = False
                Else
                    matFields(nActualFields).nType = GetColumnData(oColumn)
                    matFields(nActualFields).nDisplayType = CInt(oFundCrit.Rows(nRow).Item("DisplayType"))
                    matFields(nActualFields).nWidth = GetColumnWidth(oColumn)

                    If matFields(nActualFields).IsNumeric Then
                        ' A NULL point count reads as zero, which is only logged and leaves the
                        ' field valid without points. A negative count, which
                        ' UpdateFieldDataPoints writes when it could compute no points, matches
                        ' neither branch and also leaves the field without points.
                        matFields(nActualFields).nNumPoints = CInt(ScreenForNull(oFundCrit.Rows(nRow).Item("NumDataPoints"), 0))
                        If matFields(nActualFields).nNumPoints = 0 Then
                            modPrilaVikStorage.LogMsg("ReadFields", " *{0}: No data points for this field.", matFields(nActualFields).sName)
                        ElseIf matFields(nActualFields).nNumPoints > 0 Then
                            sDataPointsSplit = Split(ScreenForNull(oFundCrit.Rows(nRow).Item("DataPointsValues"), ""), ",")
                            ' The stored count must equal the number of comma-separated values.
                            ' For example, a count of 3 with "1.5,2,3" loads three values, while a
                            ' count of 3 with "1,2" rejects the whole field.
                            If sDataPointsSplit.Length <> matFields(nActualFields).nNumPoints Then
                                modPrilaVikStorage.LogMsg("ReadFields", " *{0}: Invalid number of data points for this field.", matFields(nActualFields).sName)
                                bFieldValid = False
                            Else
                                ReDim matFields(nActualFields).adPointValues(matFields(nActualFields).nNumPoints - 1)
                                For i = 0 To sDataPointsSplit.Length - 1
                                    matFields(nActualFields).adPointValues(i) = StringToNumericUS(sDataPointsSplit(i))
                                Next i
                            End If
                        End If
                    Else
                        matFields(nActualFields).nNumPoints = 0
                    End If
                End If
                ' nActualFields advances only for valid rows, so an invalid row's slot is reused
                ' by the next row. With 5 rows where row 2 fails, the array ends with 4 entries.
                If bFieldValid Then nActualFields = nActualFields + 1
            Next nRow

            'Make sure that the mnNumFields and actual fields found on fundamentals matchs
            If nActualFields <> mnNumFields Then
                mnNumFields = nActualFields
                ' If every row is invalid, this resizes to bound -1, which gives an empty array.
                ReDim Preserve matFields(mnNumFields - 1)
            End If
            oSymbolStats.Dispose()
            oFundCrit.Dispose()
            oFundamentals.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try

    End Sub

    ''' <summary>
    ''' Splits the IndustryGroups rows into three levels by the size of the ID: below 10 is a
    ''' sector, 10 to 99 is a group, and 100 to 999 is a subgroup. IDs of 1000 or more are skipped.
    ''' Does nothing if no symbol list manager exists.
    ''' </summary>
    Private Sub ReadIndustryGroups()
        Dim sTable As String = "IndustryGroups"
        If goSymbolListManager Is Nothing Then Return
        Dim n As Integer, nGroupID As Integer, sName As String

        Dim sWhere As String = String.Format("SELECT * FROM {0} ", sTable)
        Dim dtIndGroups As DataTable = goSymbolListManager.DBSystemLists.GetDataTable(sWhere, sTable)

        ' Each level starts empty, its name array sized for every row (trimmed below).
        maIndSectorID = New ArrayList
        maIndGroupID = New ArrayList
        maIndSubGroupID = New ArrayList
        ReDim maIndSectorName(dtIndGroups.Rows.Count)
        ReDim maIndGroupName(dtIndGroups.Rows.Count)
        ReDim maIndSubGroupName(dtIndGroups.Rows.Count)

        For n = 0 To dtIndGroups.Rows.Count - 1
            nGroupID = CInt(dtIndGroups.Rows(n)("GroupID"))
            sName = CStr(dtIndGroups.Rows(n)("GroupName"))
            If (nGroupID < 10) Then
                maIndSectorID.Add(nGroupID)
                ' Each name is stored at the index its ID just took in the matching list. For rows
                ' with IDs 3, 45 and 7, the sector IDs are [3, 7] with names at indexes 0 and 1,
                ' and the group IDs are [45].
                maIndSectorName.SetValue(sName, maIndSectorID.Count - 1)
            ElseIf (nGroupID < 100) Then
                maIndGroupID.Add(nGroupID)
                maIndGroupName.SetValue(sName, maIndGroupID.Count - 1)
            ElseIf (nGroupID < 1000) Then
                maIndSubGroupID.Add(nGroupID)
                maIndSubGroupName.SetValue(sName, maIndSubGroupID.Count - 1)
            End If
        Next n
        'Add one element to the arrays for external use.
        ReDim Preserve maIndSectorName(maIndSectorID.Count)
        ReDim Preserve maIndGroupName(maIndGroupID.Count)

        ReDim Preserve maIndSubGroupName(maIndSubGroupID.Count)
    End Sub

    ''' <summary>
    ''' Fills parallel ID and name arrays from any table with Id and Name columns. An empty table
    ''' gives empty arrays, and a missing manager leaves the arrays untouched.
    ''' </summary>
    Private Sub ReadIdNameTable(ByVal sTable As String, ByRef anIds() As Integer, _
                                     ByRef asNames() As String)
        If goSymbolListManager Is Nothing Then Return
        Dim n As Integer
        Dim sWhere As String = String.Format("SELECT * FROM [{0}]", sTable)
        Dim dtCat As DataTable = goSymbolListManager.DBSystemLists.GetDataTable(sWhere, sTable)

        ReDim anIds(dtCat.Rows.Count - 1)
        ReDim asNames(dtCat.Rows.Count - 1)

        For n = 0 To dtCat.Rows.Count - 1
            anIds(n) = CInt(dtCat.Rows(n)("Id"))
            asNames(n) = CStr(dtCat.Rows(n)("Name"))
        Next n
    End Sub

    ''' <summary>
    ''' Returns the subgroup count and fills the two ByRef arrays, each one slot longer than the
    ''' count. Returns 0 and leaves the arrays alone when no subgroups were loaded.
    ''' </summary>
    Public Function GetSubGroups(ByRef anSubGroupIDs() As Integer, _
                                 ByRef anSubGroupNames() As String) As Integer
        'Returns the IDs and names of all Value Option SubGroups
        Dim sLastMethod As String = ""

        Try
            If maIndSubGroupID Is Nothing OrElse maIndSubGroupID.Count < 1 Then _
                    Return 0

            ' Count+1 matches the length of maIndSubGroupName, and CopyTo throws if the
            ' destination is shorter than the source. ArrayList.CopyTo unboxes the stored integers
            ' into the Integer array.
            ReDim Preserve anSubGroupIDs(maIndSubGroupID.Count)
            ReDim Preserve anSubGroupNames(maIndSubGroupID.Count)

            maIndSubGroupID.CopyTo(anSubGroupIDs, 0)
            maIndSubGroupName.CopyTo(anSubGroupNames, 0)

            Return maIndSubGroupID.Count

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try

    End Function
    ''' <summary>
    ''' Same contract as GetSubGroups, applied to the group level.
    ''' </summary>
    Public Function GetGroups(ByRef anGroupIDs() As Integer, _
                                 ByRef anGroupNames() As String) As Integer
        'Returns the IDs and names of all Value Option Groups
        Dim sLastMethod As String = ""


        Try
            If maIndGroupID Is Nothing OrElse maIndGroupID.Count < 1 Then _
                    Return 0

            ReDim Preserve anGroupIDs(maIndGroupID.Count)
            ReDim Preserve anGroupNames(maIndGroupID.Count)

            maIndGroupID.CopyTo(anGroupIDs, 0)
            maIndGroupName.CopyTo(anGroupNames, 0)

            Return maIndGroupID.Count

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try

    End Function
    ''' <summary>
    ''' Same contract as GetSubGroups, applied to the sector level.
    ''' </summary>
    Public Function GetSectors(ByRef anSectorIDs() As Integer, _
                                 ByRef anSectorNames() As String) As Integer
        'Returns the IDs and names of all Value Option Sectors
        Dim sLastMethod As String = ""

        Try
            If maIndSectorID Is Nothing OrElse maIndSectorID.Count < 1 Then _
                    Return 0

            ReDim Preserve anSectorIDs(maIndSectorID.Count)
            ReDim Preserve anSectorNames(maIndSectorID.Count)

            maIndSectorID.CopyTo(anSectorIDs, 0)
            maIndSectorName.CopyTo(anSectorNames, 0)

            Return maIndSectorID.Count

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the family count and fills new arrays one slot longer than the count, leaving the
    ''' last slot at its default. A plain ReDim discards any previous contents of the caller's
    ''' arrays.
    ''' </summary>
    Public Function GetETFFamilies(ByRef anETFFamilyIDs() As Integer, _
                                  ByRef asETFFamilyNames() As String) As Integer
        Dim sLastMethod As String = ""

        Try
            If manETFFamilyID Is Nothing OrElse manETFFamilyID.Length = 0 Then Return 0

            ReDim anETFFamilyIDs(manETFFamilyID.Length)
            ReDim asETFFamilyNames(manETFFamilyID.Length)

            manETFFamilyID.CopyTo(anETFFamilyIDs, 0)
            masETFFamilyName.CopyTo(asETFFamilyNames, 0)

            Return manETFFamilyID.Length

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function
    ''' <summary>
    ''' Same contract as GetETFFamilies, applied to ETF categories.
    ''' </summary>
    Public Function GetETFCategories(ByRef anETFCategoryIDs() As Integer, _
                                  ByRef asETFCategoryNames() As String) As Integer
        Dim sLastMethod As String = ""

        Try
            If manETFCategoryID Is Nothing OrElse manETFCategoryID.Length = 0 Then Return 0

            ReDim anETFCategoryIDs(manETFCategoryID.Length)
            ReDim asETFCategoryNames(manETFCategoryID.Length)

            manETFCategoryID.CopyTo(anETFCategoryIDs, 0)
            masETFCategoryName.CopyTo(asETFCategoryNames, 0)

            Return manETFCategoryID.Length

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function

    ''' <summary>
    ''' Accepts "MG" followed by a number (for example "MG12" gives 12) or a plain number (for
    ''' example "123"). Any other non-empty text is returned unchanged, and an empty string returns
    ''' "". Only the subgroup list is searched, and an ID that is not found gives "".
    ''' </summary>
    Public Function GetSubGroupName(ByVal sSubGroupID As String) As String
        Dim sLastMethod As String = ""

        Try
            Dim nID As Integer
            'Determine if the ID is for a main group  
            If sSubGroupID.StartsWith("MG") Then
                nID = Integer.Parse(sSubGroupID.Substring(2))
            Else
                'Otherwise, determine if the ID is for a subgroup
                If sSubGroupID.Length > 0 Then
                    If IsNumeric(sSubGroupID) Then
                        nID = Integer.Parse(sSubGroupID)
                    Else
                        Return sSubGroupID
                    End If
                Else
                    Return ""
                End If
            End If
            Dim n As Integer
            For n = 0 To maIndSubGroupID.Count - 1
                If CInt(maIndSubGroupID(n)) = nID Then Return maIndSubGroupName(n)
            Next n
            Return ""

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try

    End Function
    ''' <summary>
    ''' Maps a column's .NET type to a field type; Short and Integer both map to the Long field
    ''' type. Any other type, such as Decimal, raises an ApplicationException naming the type, which
    ''' is handled by this method's own filtered Catch.
    ''' </summary>
    Public Shared Function GetColumnData(ByVal dcColumn As DataColumn) As enuFieldType
        Dim sLastMethod As String = ""

        Try

            Select Case dcColumn.DataType
                Case GetType(DateTime)
                    Return enuFieldType.enuFieldTypeDate
                Case GetType(Boolean)
                    Return enuFieldType.enuFieldTypeBoolean
                Case GetType(String)
                    Return enuFieldType.enuFieldTypeString
                Case GetType(Integer)
                    Return enuFieldType.enuFieldTypeLong
                Case GetType(Single)
                    Return enuFieldType.enuFieldTypeSingle
                Case GetType(Double)
                    Return enuFieldType.enuFieldTypeDouble
                Case GetType(Short)
                    Return enuFieldType.enuFieldTypeLong
                Case Else
                    Throw New ApplicationException(String.Format("Column type not handled: {0}", dcColumn.DataType))
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function

    Public Shared Function GetColumnWidth(ByVal dcColumn As DataColumn) As Integer
        Dim sLastMethod As String = ""

        Try
            ' DataColumn.MaxLength is -1 when no limit applies, as for non-string columns, so
            ' widths are never negative.
            If dcColumn.MaxLength < 0 Then Return 0
            Return dcColumn.MaxLength

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Function

    ''' <summary>
    ''' Initializes on first use, then hands out the member array itself, since arrays are reference
    ''' types. The caller keeps the old array after a later ReadFields, because ReadFields allocates
    ''' a new one.
    ''' </summary>
    Public Function GetFields(ByRef atFields() As TypeOmniField) As Integer
        Dim sLastMethod As String = ""

        Try
            If Not mbInitialized Then
                Initialize()
            End If

            atFields = matFields
            Return mnNumFields
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try

    End Function

    ''' <summary>
    ''' Recomputes a field's range and 101 percentile points from the stock rows of Symbols and
    ''' writes them to the field's criteria row. It always ends with the UPDATE, even when no points
    ''' could be computed.
    ''' </summary>
    Public Sub UpdateFieldDataPoints(ByVal tField As TypeOmniField)
        Dim sLastMethod As String = ""

        Try
            ' Bound 100 gives the 101 slots, indexes 0 to 100, that the loop and the final step
            ' can fill.
            Dim adPoints(100) As Double
            Dim dMax As Double, dMin As Double, dValue As Double
            Dim rFields As OleDbDataReader
            Dim nAdded As Integer, nGroup As Integer, nTotRows As Integer
            Dim i As Integer, j As Integer
            Dim sDataPoints As String

            Dim sWhere As String
            With goSymbolListManager.DBSystemLists
                If Not tField.IsNumeric Then
                    i = -1
                    sDataPoints = ""
                Else
                    ' Both the count and the reader below use this filter: non-null values, stock
                    ' symbols only, and no symbol ending in ".A", ".B" or ".C". This keeps
                    ' nTotRows equal to the number of rows read.
                    sWhere = " WHERE ([" & tField.sAbbreviation & "] IS NOT NULL AND [Type]=" & NumericToUS(enuSymbolType.enuSymbolTypeStock) & " AND Right(Symbol,2) NOT IN ('.A','.B','.C'))"

                    nTotRows = CInt(.ExecuteScalar("SELECT Count([" & tField.sAbbreviation & "]) FROM SYMBOLS " & sWhere))
                    If nTotRows = 0 Then
                        i = -1
                        sDataPoints = ""
                    Else
                        rFields = .GetDataReader("SELECT [" & tField.sAbbreviation & "] FROM SYMBOLS " & sWhere & " ORDER BY [" & tField.sAbbreviation & "] ASC")

                        ' Point i is stored once i percent of the ascending values are read, so
                        ' the 101 points span the list: for 250 rows, point 1 is row 2, point 50
                        ' row 124 and point 100 row 249. Fewer than 100 rows gives nGroup 0 and
                        ' no points.
                        nGroup = nTotRows \ 100

                        If nGroup = 0 Then
                            Log(tField.sAbbreviation & ": Two few values to calculate data points (" & CStr(nTotRows) & ")")
                            i = -1
                            sDataPoints = ""
                        Else
                            dMin = Double.MaxValue
                            dMax = Double.MinValue
                            While rFields.Read()
                                If i < 101 Then
                                    ' The test runs before the current row is loaded, so point i
                                    ' takes row nAdded-1. On the first Read the test passes for
                                    ' i=0 while dValue is still 0, which is why adPoints(0) is
                                    ' overwritten with dMin afterwards.
                                    If nAdded * 100 >= i * nTotRows Then
                                        adPoints(i) = dValue
                                        i = i + 1
                                    End If
                                End If
                                dValue = rFields.Item(tField.sAbbreviation)
                                If dValue < dMin Then dMin = dValue
                                If dValue > dMax Then dMax = dValue
                                nAdded = nAdded + 1
                            End While
                            ' Stores the final value, the 101st point: the loop stores the first
                            ' 100.
                            If i < 101 Then
                                If nAdded > 0 Then
                                    If nAdded * 100 >= i * nTotRows Then
                                        adPoints(i) = dValue
                                        i = i + 1
                                    End If
                                End If
                            End If

                            ' With 101 points stored, i is 101 here, so index 100 gets the rounded
                            ' maximum and index 0 the minimum, pinning both ends of the list to
                            ' the real extremes.
                            adPoints(i - 1) = Math.Round(dMax, 4)
                            adPoints(0) = dMin

                            ' The comma-joined text is the format that ReadFields splits and
                            ' parses with StringToNumericUS.
                            sDataPoints = NumericToUS(Math.Round(adPoints(0), 4))
                            For j = 1 To i - 1
                                sDataPoints = sDataPoints & "," & NumericToUS(Math.Round(adPoints(j), 4))
                            Next j
                        End If
                        rFields.Close()
                    End If
                End If
                ' When the field is not numeric, or when fewer than 100 rows exist, dMin and dMax
                ' are never assigned and stay 0. In that case i is -1 and the list is empty, so
                ' the row gets 0, 0, -1 and '', and ReadFields then loads no points for it.
                sWhere = String.Format("UPDATE {0} SET [MinimumValue] = " & NumericToUS(dMin) & _
                                              ",[MaximumValue] = " & NumericToUS(dMax) & _
                                              ",[NumDataPoints] = " & NumericToUS(i) & _
                                              ",[DataPointsValues] = '" & sDataPoints & _
                                              "' WHERE [ShortName] = '" & SQLFixup(tField.sAbbreviation) & "'", msFundamentalCriteriaTable)
                .ExecuteNonQuery(sWhere)
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rereads the fields before raising the event, so handlers that call GetFields receive the
    ''' refreshed list.
    ''' </summary>
    Public Sub RaiseFieldsUpdatedEvent()

        Dim sLastMethod As String = ""

        Try
            ReadFields()
            RaiseEvent FundamentalFieldsChanged()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastMethod)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sLastMethod, False)
        End Try
    End Sub

End Class
