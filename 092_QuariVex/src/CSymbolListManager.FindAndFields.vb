' Builds and edits criteria rules for symbol lists, adds or removes static symbols, searches the
' folder tree for folders and lists, generates unused names, interpolates field data points and
' manages per-list integer columns in the Symbols table. Rule edits write SQLText and RuleText,
' and static-symbol changes are followed by UpdateOmniScript and rolled back if it reports
' failure. The folder lookups default a Nothing collection to the Folders property. The list
' lookups recurse into each list's own finder. Methods with a Catch log exceptions that
' FilterNativeException accepts and then return their type's default value, while the two
' AddListDBField members let exceptions reach the caller.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports ZenveLor
Imports VelnoMex.VBA
Imports ZenveLor.VBA
Imports ZenveLor.GrapeCity
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports VelnoMex.modDBUtils
Imports ZenveLor.constants
Imports ZenveLor.modOrderImpl
Imports ICSharpCode.SharpZipLib.Zip

Imports VTNDSServices110.CNDSServices
Imports VTNDSServices110.CLicense
Imports VTNDSServices110.modTELDARELServices
Imports VTNDSServices110.modTELDARELErrorCodes
Imports VTNDSServices110.CVVPSvrData
Imports VelnoMex.VBA.modVBAUtils
Imports ZenveLor.GrapeCity.VTBase
Imports ZenveLor.GrapeCity.VTEditor
Imports ZenveLor.CClientCommand

Partial Public Class CSymbolListManager

#Region "Symbol List Methods"

    ''' <summary>
    ''' Only indexes below CriteriaRules.Count reach the rule-based overload, so an index equal to
    ''' or past the count returns Nothing and leaves the list unchanged.
    ''' </summary>
    Public Function UpdateRule_Range(ByVal oSymbolList As CSymbolList,
                                 ByVal nRuleIndex As Integer,
                                 ByVal enuRuleType As enuCriteriaRuleType,
                                 ByVal sFieldShortName As String,
                                 ByVal sFieldDisplayName As String,
                                 ByVal decLowerValue As Decimal,
                                 ByVal decUpperValue As Decimal) As CCriteriaRule

        ' sEndMark is passed to FilterNativeException, and its contents are appended after the
        ' native-exception header when the error is logged.
        Dim sEndMark As String = String.Empty

        Try

            If nRuleIndex < oSymbolList.CriteriaRules.Count Then

                UpdateRule_Range =
                    UpdateRule_Range(oSymbolList.CriteriaRules(nRuleIndex),
                        enuRuleType, sFieldShortName, sFieldDisplayName,
                        decLowerValue, decUpperValue)

            Else

                UpdateRule_Range = Nothing

            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the rule in place and returns the same object, so callers holding the rule see the
    ''' change. Name, display name and type are always set, but SQLText, RuleText and the bounds
    ''' change only for the three range types, so any other type keeps the old texts.
    ''' </summary>
    Public Function UpdateRule_Range(ByVal oCriteriaRule As CCriteriaRule,
                                    ByVal enuRuleType As enuCriteriaRuleType,
                                    ByVal sFieldShortName As String,
                                    ByVal sFieldDisplayName As String,
                                    ByVal decLowerValue As Decimal,
                                    ByVal decUpperValue As Decimal) As CCriteriaRule

        Dim sEndMark As String = String.Empty

        Try

            With oCriteriaRule

                .FieldShortName = sFieldShortName
                .FieldDisplayName = sFieldDisplayName
                .CriteriaRuleType = enuRuleType

                Select Case enuRuleType

                    Case enuCriteriaRuleType.enuFundamentalRangeBoth

                        .LowerValue = decLowerValue
                        .UpperValue = decUpperValue

                        ' The field is bracketed and repeated for each test. For field PE with
                        ' bounds 5 and 20 this gives "[PE] >= 5 AND [PE] <= 20 AND [PE] IS NOT
                        ' NULL", with the numbers formatted by NumericToUS rather than the current
                        ' culture.
                        .SQLText =
                            String.Format("[{0}] >= {1} AND [{0}] <= {2} AND [{0}] IS NOT NULL",
                            sFieldShortName,
                            modDBUtils.NumericToUS(decLowerValue),
                            modDBUtils.NumericToUS(decUpperValue))

                        ' IsUsingPercentage is read from the rule itself, not passed in, so it
                        ' must already be set before this call for the % text to appear. For the
                        ' same example the text reads "PE 5% To 20%".
                        If .IsUsingPercentage Then

                            .RuleText =
                                String.Format("{0} {1}% To {2}%",
                                sFieldDisplayName,
                                decLowerValue.ToString(),
                                decUpperValue.ToString())

                        Else

                            ' RuleText uses Decimal.ToString, which follows the current culture,
                            ' so it is display text only and differs from the numbers in SQLText.
                            .RuleText = _
                                sFieldDisplayName & " " &
                                decLowerValue.ToString() & " To " &
                                decUpperValue.ToString()

                        End If

                    Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly

                        ' Only LowerValue is written here, so a previously stored UpperValue stays
                        ' on the rule even though SQLText no longer uses it.
                        .LowerValue = decLowerValue

                        .SQLText =
                            String.Format("[{0}] >= {1} AND [{0}] IS NOT NULL",
                            sFieldShortName,
                            modDBUtils.NumericToUS(decLowerValue))

                        If .IsUsingPercentage Then

                            .RuleText =
                                String.Format("{0} >= {1}%",
                                sFieldDisplayName,
                                decLowerValue.ToString())

                        Else

                            .RuleText = _
                                sFieldDisplayName & " >= " &
                                decLowerValue.ToString()

                        End If

                    Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly

                        ' Mirrors the lower-only case: LowerValue keeps whatever it held before.
                        .UpperValue = decUpperValue

                        .SQLText =
                            String.Format("[{0}] <= {1} AND [{0}] IS NOT NULL",
                            sFieldShortName,
                            modDBUtils.NumericToUS(decUpperValue))

                        If .IsUsingPercentage Then

                            .RuleText =
                                String.Format("{0} <= {1}%",
                                sFieldDisplayName,
                                decUpperValue.ToString())

                        Else

                            .RuleText = _
                                sFieldDisplayName & " <= " &
                                decUpperValue.ToString()

                        End If

                End Select

            End With

            UpdateRule_Range = oCriteriaRule

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Adds every given symbol and then asks UpdateOmniScript to rebuild. If that returns False,
    ''' the same symbols are removed again so the list matches its script, and False is returned.
    ''' </summary>
    Public Function AddStaticSymbol(oSymbolList As CSymbolList, sStaticSymbols() As String) As Boolean

        Dim sEndMark As String = String.Empty

        Try

            Dim sStaticSymbol As String

            For Each sStaticSymbol In sStaticSymbols

                oSymbolList.StaticSymbols.Add(sStaticSymbol)

            Next sStaticSymbol

            ' The second argument False is passed to UpdateOmniScript, and its result alone
            ' decides whether the change is kept.
            If UpdateOmniScript(oSymbolList, False) Then

                AddStaticSymbol = True
                Exit Function

            Else

                For Each sStaticSymbol In sStaticSymbols

                    oSymbolList.StaticSymbols.Remove(sStaticSymbol)

                Next sStaticSymbol

                AddStaticSymbol = False

            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Mirror of AddStaticSymbol: symbols are removed first, and if UpdateOmniScript fails each one
    ''' is added back before returning False.
    ''' </summary>
    Public Function DeleteStaticSymbol(oSymbolList As CSymbolList, sStaticSymbols() As String) As Boolean

        Dim sEndMark As String = String.Empty

        Try

            Dim sStaticSymbol As String

            For Each sStaticSymbol In sStaticSymbols

                oSymbolList.StaticSymbols.Remove(sStaticSymbol)

            Next sStaticSymbol

            If UpdateOmniScript(oSymbolList, False) Then

                DeleteStaticSymbol = True

                Exit Function

            Else

                For Each sStaticSymbol In sStaticSymbols

                    oSymbolList.StaticSymbols.Add(sStaticSymbol)

                Next sStaticSymbol

                DeleteStaticSymbol = False

            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

#End Region

#Region "Folder and List Methods"

    ''' <summary>
    ''' Scans only the given collection, not nested folders, and returns the first folder whose
    ''' FolderID equals the ID, or Nothing.
    ''' </summary>
    Public Function FindFolderByID(ByVal colFolders As CSymbolListFolderCollection,
                                   ByVal sFolderID As String) As CSymbolListFolder

        Dim sEndMark As String = String.Empty

        Try

            Dim oFolder As CSymbolListFolder

            If colFolders Is Nothing Then

                ' A Nothing collection means the manager's top-level Folders, a default shared by
                ' the other folder helpers here.
                colFolders = Folders

            End If

            For Each oFolder In colFolders

                If oFolder.FolderID = sFolderID Then

                    Return oFolder

                End If

            Next oFolder

            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Same single-level scan as FindFolderByID but matched on FolderName. The first match wins if
    ''' names repeat.
    ''' </summary>
    Public Function FindFolderByName(ByVal colFolders As CSymbolListFolderCollection,
                                     ByVal sFolderName As String) As CSymbolListFolder

        Dim sEndMark As String = String.Empty

        Try

            Dim oFolder As CSymbolListFolder

            If colFolders Is Nothing Then

                colFolders = Folders

            End If

            For Each oFolder In colFolders

                If oFolder.FolderName = sFolderName Then

                    Return oFolder

                End If

            Next oFolder

            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Searches depth first. Each list is compared before its own FindListByID is asked to search
    ''' below it, so a match higher in a folder beats one nested in an earlier list's children only
    ''' if it comes first in order.
    ''' </summary>
    Public Function FindListByID(ByVal colFolders As CSymbolListFolderCollection,
                                 ByVal sListID As String) As CSymbolList

        Dim sEndMark As String = String.Empty

        Try

            Dim oReturnList As CSymbolList
            Dim oFolder As CSymbolListFolder
            Dim oList As CSymbolList

            ' A Nothing ID returns at once, before any prefix handling or comparison.
            If sListID Is Nothing Then

                Return Nothing

            End If

            If colFolders Is Nothing Then

                colFolders = Folders

            End If

            ' IDs that IsMGSymbol accepts carry a two-character prefix. It is dropped so the
            ' remainder can be compared with ListID.
            If IsMGSymbol(sListID) Then
                sListID = sListID.Substring(2)
            End If

            For Each oFolder In colFolders

                For Each oList In oFolder.Lists

                    If oList.ListID = sListID Then

                        Return oList

                    End If

                    ' Delegates into the list's own FindListByID, and a non-Nothing result ends
                    ' the whole search.
                    oReturnList = oList.FindListByID(sListID)

                    If oReturnList IsNot Nothing Then

                        Return oReturnList

                    End If

                Next oList

            Next oFolder

            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Like FindListByID, but a list matches only when both ListID and ListName agree, and the
    ''' search always starts from the top-level Folders with no prefix stripping.
    ''' </summary>
    Public Function FindListByIDForImport(ByVal sListID As String, ByVal sListName As String) As CSymbolList

        Dim sEndMark As String = String.Empty

        Try

            Dim oReturnList As CSymbolList
            Dim oFolder As CSymbolListFolder
            Dim oList As CSymbolList

            For Each oFolder In Folders

                For Each oList In oFolder.Lists

                    If oList.ListID = sListID And oList.ListName = sListName Then

                        Return oList

                    End If

                    oReturnList = oList.FindListByIDForImport(sListID, sListName)

                    If oReturnList IsNot Nothing Then

                        Return oReturnList

                    End If

                Next oList

            Next oFolder

            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Depth-first search on ListName alone across all Folders, returning the first list found or
    ''' Nothing.
    ''' </summary>
    Public Function FindListByName(ByVal sListName As String) As CSymbolList

        Dim sEndMark As String = String.Empty

        Try

            Dim oReturnList As CSymbolList
            Dim oFolder As CSymbolListFolder
            Dim oList As CSymbolList

            For Each oFolder In Folders

                For Each oList In oFolder.Lists

                    If oList.ListName = sListName Then

                        Return oList

                    End If

                    oReturnList = oList.FindListByName(sListName)

                    If oReturnList IsNot Nothing Then

                        Return oReturnList

                    End If

                Next oList

            Next oFolder

            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Produces a list name for which ListNameExists is False. Without copy mode it tries the
    ''' default name and then "Name (2)", "Name (3)" and so on. In copy mode it tries "Copy of Name"
    ''' first, then "Copy (2) of Name", "Copy (3) of Name" and so on.
    ''' </summary>
    Public Function FindNewListName(ByVal sDefaultName As String, ByVal bForCopy As Boolean) As String

        Dim sEndMark As String = String.Empty

        Try

            Dim nIndex As Integer = 1
            Dim sNewListName As String = sDefaultName
            Dim bHasAltName As Boolean = False
            Dim sFormat As String

            ' IIf returns Object, and Option Strict Off lets it convert to String. Placeholder {0}
            ' is the default name and {1} the counter.
            sFormat = IIf(bForCopy, "Copy ({1}) of {0}", "{0} ({1})")

            ' When "Copy of Name" is taken, the loop below starts from that taken name, so it runs
            ' at least once and the first numbered copy is "Copy (2) of Name".
            If bForCopy = True Then
                sNewListName = String.Format("Copy of {0}", sNewListName)
                If ListNameExists(sNewListName) = False Then
                    FindNewListName = sNewListName
                    Exit Function
                End If
            End If

            ' nIndex starts at 1 and is bumped before formatting, so numbering begins at 2. For
            ' example, with "Report" and "Report (2)" both taken, the result is "Report (3)".
            Do While ListNameExists(sNewListName) = True

                nIndex += 1
                sNewListName = String.Format(sFormat, sDefaultName, nIndex)

            Loop

            '**Return...
            FindNewListName = sNewListName

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' True only when a list in some folder matches both the name and the file name that
    ''' CSymbolList.ListFileName derives from it, each compared ignoring case. Only the lists
    ''' directly in each folder are checked, not lists nested inside them.
    ''' </summary>
    Public Function ListNameExists(ByVal sListName As String) As Boolean

        Dim sEndMark As String = String.Empty

        Try

            Dim oFolder As CSymbolListFolder
            Dim oList As CSymbolList
            Dim sListFileName As String = CSymbolList.ListFileName(sListName)

            For Each oFolder In Folders

                For Each oList In oFolder.Lists

                    If String.Compare(oList.ListName, sListName, True) = 0 AndAlso
                        String.Compare(oList.ListFileName, sListFileName, True) = 0 Then

                        Return True

                    End If

                Next oList

            Next oFolder

            Return False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Returns the default folder name, or "New Folder" if it is blank, with " (n)" appended from 1
    ''' upward until FolderNameExists is False. For example, if "New Folder" and "New Folder (1)"
    ''' exist, the result is "New Folder (2)".
    ''' </summary>
    Public Function FindNewFolderName(ByVal colFolders As CSymbolListFolderCollection,
                                      ByVal sDefaultFolderName As String) As String

        Dim sEndMark As String = String.Empty

        Try

            Dim nIndex As Integer = 0
            Dim sFolderName As String

            If colFolders Is Nothing Then

                colFolders = Folders

            End If

            ' Whitespace-only names count as blank, so "   " also becomes "New Folder".
            If sDefaultFolderName.Trim.Length = 0 Then

                sDefaultFolderName = "New Folder"

            End If

            sFolderName = sDefaultFolderName

            ' Uniqueness is checked only within the chosen collection, the same scope
            ' FolderNameExists uses.
            Do While FolderNameExists(colFolders, sFolderName)

                nIndex += 1
                sFolderName = String.Format("{0} ({1})", sDefaultFolderName, nIndex)

            Loop

            Return sFolderName

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Compares FolderName with the = operator across one collection level, unlike ListNameExists,
    ''' which uses explicit case-insensitive compares.
    ''' </summary>
    Public Function FolderNameExists(ByVal colFolders As CSymbolListFolderCollection,
                                     ByVal sFolderName As String) As Boolean

        Dim sEndMark As String = String.Empty

        Try

            Dim oFolder As CSymbolListFolder

            If colFolders Is Nothing Then

                colFolders = Folders

            End If

            For Each oFolder In colFolders

                If oFolder.FolderName = sFolderName Then

                    Return True

                End If

            Next oFolder

            Return False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Fills adDataPoints through ByRef with the adPointValues array of the first omni field whose
    ''' abbreviation matches. When there is no match the caller's array is left as passed in and
    ''' False is returned.
    ''' </summary>
    Public Function GetFieldDataPoints(ByRef adDataPoints() As Double, ByVal sFieldShortName As String) As Boolean

        Dim sEndMark As String = String.Empty
        Dim astFields() As TypeOmniField

        Try

            Dim stField As TypeOmniField

            ' GetFields fills astFields with the current fundamental-scan field definitions, which
            ' are then matched on sAbbreviation.
            goFundamentalScans.GetFields(astFields)

            For Each stField In astFields

                ' String.Compare without an ignore-case flag is a case-sensitive comparison.
                If String.Compare(stField.sAbbreviation, sFieldShortName) = 0 Then

                    adDataPoints = stField.adPointValues
                    Return True

                End If

            Next stField

            Return False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Reads a field value at a percentage position by linear interpolation between neighbouring
    ''' data points, rounded to three decimals. The array must hold an entry at the truncated index,
    ''' plus the next entry when the value has a positive fraction.
    ''' </summary>
    Public Function GetDataPointValue(ByVal adDataPoints() As Double, ByVal decValue As Decimal) As Double

        Dim sEndMark As String = String.Empty

        Try

            Dim nPercentIndex As Integer
            Dim dDiff As Double
            Dim dDataPointValue As Double
            Dim decFrac As Decimal

            ' Fix truncates toward zero, giving the point index and leaving the fractional part.
            ' For example, 12.25 gives index 12 and fraction 0.25.
            nPercentIndex = Fix(decValue)
            decFrac = decValue - Fix(decValue)

            If decValue < 0 Then

                decValue = 0

            ElseIf decValue > 100 Then

                decValue = 100

            End If

            ' With a positive fraction the result lies between two points. If point 12 is 10 and
            ' point 13 is 14, then 12.25 gives 10 + 4 * 0.25 = 11. Whole or negative-fraction
            ' values read the point at the truncated index directly.
            If decFrac > 0 Then

                dDataPointValue = adDataPoints(nPercentIndex)

                dDiff = adDataPoints(nPercentIndex + 1)

                ' The absolute gap is scaled by the fraction and added to the lower point.
                dDataPointValue += (Math.Abs(dDiff - dDataPointValue) * decFrac)

                Return Math.Round(dDataPointValue, 3)

            Else

                Return Math.Round(adDataPoints(nPercentIndex), 3)

            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

#End Region

#Region " DB Field Methods "

    ''' <summary>
    ''' A list's column counts as available if it already exists in Symbols. Otherwise the answer
    ''' depends on whether the table still has room for another column.
    ''' </summary>
    Public Function IsDBFieldAvailable(ByVal oList As CSymbolList) As Boolean

        Dim sEndMark As String = String.Empty

        Try

            If DBSystemLists.FieldExists("Symbols", oList.ListShortName) Then

                Return True

            End If

            Return IsDBFieldAvailable()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' GetFieldCount returns -1 here as a failure signal, so only a count of zero or more that is
    ''' still below MAX_ACCESS_FIELDS reports room for a new column.
    ''' </summary>
    Public Function IsDBFieldAvailable() As Boolean

        Dim sEndMark As String = String.Empty

        Try

            Dim nCount As Integer

            nCount = DBSystemLists.GetFieldCount("Symbols")

            Return nCount > -1 AndAlso nCount < MAX_ACCESS_FIELDS

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Adds an INTEGER column, defaulting to 0, named after the list's short name, only if it is
    ''' missing, and optionally resets its values. There is no Catch, so a failed ALTER propagates
    ''' to the caller.
    ''' </summary>
    Friend Sub AddListDBField(ByVal oList As CSymbolList, ByVal bResetValues As Boolean)

        If Not DBSystemLists.FieldExists("Symbols", oList.ListShortName) Then

            '**Release DB...
            ReleaseDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock, False)

            Try

                ' The short name goes through SQLFixup, and any ] left over is stripped so it
                ' cannot close the bracketed column identifier early.
                Dim sSQL As String =
                    "ALTER TABLE [Symbols] ADD " &
                    "[" & Replace(modDBUtils.SQLFixup(oList.ListShortName), "]", "") & "] " &
                    "INTEGER DEFAULT 0"

                DBSystemLists.ExecuteNonQuery(sSQL)

            Finally

                ' Reacquiring in Finally keeps the database held again even when the ALTER throws.
                AcquireDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock, False)

            End Try

        End If

        ' The reset runs whenever requested, whether the column was just created or already
        ' existed.
        If bResetValues Then

            ResetListDBField(oList)

        End If

    End Sub

    ''' <summary>
    ''' Thin wrapper that checks a column name against the Symbols table and returns False if a
    ''' caught exception occurs.
    ''' </summary>
    Public Function FieldExists(ByVal sField As String) As Boolean

        Dim sEndMark As String = String.Empty

        Try

            FieldExists = DBSystemLists.FieldExists("Symbols", sField)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEndMark)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEndMark, False)

        End Try

    End Function

    ''' <summary>
    ''' Unlike the Sub overload, this does not release or reacquire the database. With bForce the
    ''' ALTER runs even when the column already exists, and True means the ALTER was executed, not
    ''' that the column is new.
    ''' </summary>
    Friend Function AddListDBField(ByVal sListShortName As String, ByVal bForce As Boolean) As Boolean

        If bForce OrElse Not DBSystemLists.FieldExists("Symbols", sListShortName) Then

            Dim sSQL As String =
                "ALTER TABLE [Symbols] ADD " &
                "[" & Replace(modDBUtils.SQLFixup(sListShortName), "]", "") & "] " &
                "INTEGER DEFAULT 0"

            DBSystemLists.ExecuteNonQuery(sSQL)

            Return True

        End If

        Return False

    End Function

#End Region

End Class
