Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

Partial Public Class CSymbolListManager

#Region " Methods "

#Region " Symbol Lists Backup "

#End Region

#Region " Symbol Lists Import/Export - Public "

    ''' <summary>
    '''   Imports a list from a saved file.
    ''' </summary>
    ''' <param name="oFolder">The folder in which the symbols will be imported into.</param>
    ''' <returns>A reference to the newly created list.</returns>
    Public Function ImportSymbolList(ByRef oFolder As CSymbolListFolder) As CSymbolList
        ' This string is not the start-list report (that is sLocalStartLists). It is passed to the
        ' exception filter and logged under the native-exception heading. Exceptions the filter
        ' rejects are not caught here and propagate to the caller. After a logged exception the
        ' function ends without a Return, so it yields Nothing.
        Dim sStartListsNotFound As String = String.Empty

        Try
            Dim oList As CSymbolList
            Dim xmlNode As XmlNode
            Dim sFileName As String = ""
            Dim oStreamReader As StreamReader : Dim sXMLText As String = "" : Dim sLocalStartLists As String = ""

            If GetOpenFileName(sFileName, GetOmniScanApplicationDataPath()) Then

                oStreamReader = New StreamReader(sFileName)
                sXMLText = oStreamReader.ReadToEnd
                oStreamReader.Close()
                oStreamReader = Nothing

                If Not IsValidOmniScanXML(sXMLText, xmlNode) Then
                    Call NSMsgBox(TL("Error importing OmniScan List: Invalid OmniScan XML definition"), MsgBoxStyle.Critical, "OmniScan Import")
                    Return Nothing
                End If

                If xmlNode.SelectNodes("SymbolList").Count > 0 Then
                    ' Only the first SymbolList under the root is imported. Any further ones in
                    ' the file are ignored.
                    xmlNode = xmlNode.SelectSingleNode("SymbolList")

                    'XMLNode would now contain only a SymbolList definition
                    oList = CreateListFromXML(xmlNode, sLocalStartLists, False)

                    If oList IsNot Nothing Then
                        oList.FolderID = oFolder.FolderID
                        ' The imported list always gets a fresh ID, because CreateListFromXML is
                        ' called with bForRestore False and so never reads the file's listID.
                        oList.ListID = Convert.ToString(GetNewID(True, enuListType.enuCustomList))
                        oList.ParentListID = oList.ListID
                        ' The filter is rebuilt from the short name rather than taken from the
                        ' file. For example, a short name of ABC gives "[ABC] <> 0".
                        oList.SQLText = String.Format("[{0}] <> 0", oList.ListShortName)
                        ' Always selected here, whereas ImportScanFromFile takes this from
                        ' bSelectInProfile.
                        oList.IsAnalyzed = True

                        ' The list joins the folder only after the database insert succeeds. On
                        ' failure the object is discarded and nothing is added.
                        If AddListToDB(oList) Then
                            oFolder.Lists.AddList(oList)

                            ' sLocalStartLists holds one tab-indented line per start list that
                            ' could not be resolved. It is reported only once the list has been
                            ' saved.
                            If sLocalStartLists.Length > 0 Then
                                Call NSMsgBox(TL("Unable to load all of the Starting Population lists.  The following lists were" + ControlChars.NewLine + _
                                   "not loaded from the imported file definition:" & ControlChars.NewLine & sLocalStartLists & ControlChars.NewLine + ControlChars.NewLine + _
                                   "These Starting Population lists can be added manually, if available."), _
                                   MsgBoxStyle.Information, "OmniScan Import")
                            End If

                            Return (oList)
                        Else
                            Call NSMsgBox(TL("The imported List could not be added to the database."), MsgBoxStyle.Critical, "OmniScan Import")
                            Return Nothing
                        End If

                    Else
                        Call NSMsgBox(TL("The file '" & sFileName & "'" + ControlChars.NewLine + "could not be imported correctly."), MsgBoxStyle.Exclamation, "OmniScan Import")
                        Return Nothing
                    End If

                Else
                    Call NSMsgBox(TL("The file '" & sFileName & "'" + ControlChars.NewLine + "does not contain a valid List to import."), MsgBoxStyle.Exclamation, "OmniScan Import")
                    Return Nothing
                End If

            Else
                Return Nothing
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sStartListsNotFound)
            Call modOTError.LogError(ex, Err().Number, Err().Description, _
                                     ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                                     "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + _
                                     sStartListsNotFound, False)
        End Try
    End Function

    ''' <summary>
    '''   Imports a list from a saved file.
    ''' </summary>
    ''' <param name="oFolder">The folder in which the symbols will be imported into.</param>
    ''' <param name="sFileName">The location and name of the file that contains the list to be imported.</param>
    ''' <param name="bSelectInProfile">True to have the imported list selected in the relative profile.</param>
    Public Function ImportScanFromFile(ByVal oFolder As CSymbolListFolder, ByVal sFileName As String, ByVal bSelectInProfile As Boolean) As CSymbolList
        Dim sStartListsNotFound As String = String.Empty

        Try
            Dim oList As CSymbolList
            Dim xmlNode As XmlNode
            Dim oStreamReader As StreamReader : Dim sXMLText As String = "" : Dim sLocalStartLists As String = ""

            oStreamReader = New StreamReader(sFileName)
            sXMLText = oStreamReader.ReadToEnd
            oStreamReader.Close()
            oStreamReader = Nothing

            If Not IsValidOmniScanXML(sXMLText, xmlNode) Then
                Call NSMsgBox(TL("Error importing OmniScan List: Invalid OmniScan XML definition"), MsgBoxStyle.Critical, "OmniScan Import")
                Return Nothing
            End If

            ' Same rules as ImportSymbolList: only the first SymbolList is taken.
            If xmlNode.SelectNodes("SymbolList").Count > 0 Then
                xmlNode = xmlNode.SelectSingleNode("SymbolList")

                'XMLNode would now contain only a SymbolList definition
                oList = CreateListFromXML(xmlNode, sLocalStartLists, False)

                If oList IsNot Nothing Then
                    oList.FolderID = oFolder.FolderID
                    oList.ListID = Convert.ToString(GetNewID(True, enuListType.enuCustomList))
                    oList.ParentListID = oList.ListID
                    oList.SQLText = String.Format("[{0}] <> 0", oList.ListShortName)
                    oList.IsAnalyzed = bSelectInProfile
                    ' The imported list carries no calculation time over from the file.
                    oList.LastCalculated = Nothing

                    If AddListToDB(oList) Then
                        oFolder.Lists.AddList(oList)

                        If sLocalStartLists.Length > 0 Then
                            Call NSMsgBox(TL("Unable to load all of the Starting Population lists.  The following lists were" + ControlChars.NewLine + _
                               "not loaded from the imported file definition:" & ControlChars.NewLine & sLocalStartLists & ControlChars.NewLine + ControlChars.NewLine + _
                               "These Starting Population lists can be added manually, if available."), _
                               MsgBoxStyle.Information, "OmniScan Import")
                        End If

                        Return (oList)
                    Else
                        Call NSMsgBox(TL("The imported List could not be added to the database."), MsgBoxStyle.Critical, "OmniScan Import")
                        Return Nothing
                    End If

                Else
                    Call NSMsgBox(TL("The file '" & sFileName & "'" + ControlChars.NewLine + "could not be imported correctly."), MsgBoxStyle.Exclamation, "OmniScan Import")
                    Return Nothing
                End If

            Else
                Call NSMsgBox(TL("The file '" & sFileName & "'" + ControlChars.NewLine + "does not contain a valid List to import."), MsgBoxStyle.Exclamation, "OmniScan Import")
                Return Nothing
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sStartListsNotFound)
            Call modOTError.LogError(ex, Err().Number, Err().Description, _
                                     ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                                     "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + _
                                     sStartListsNotFound, False)
        End Try
    End Function

#End Region

#Region " Symbol Lists Import/Export - Private "

    ''' <summary>
    '''   Shows an Open File Dialog to the user asking for a file location.
    ''' </summary>
    ''' <param name="sFileName">The path and file name of the file selected by the user.</param>
    ''' <param name="sDefaultPath">The default path for the dialog to be set.</param>
    ''' <returns>True if the user selected a valid file, false otherwise.</returns>
    Private Function GetOpenFileName(ByRef sFileName As String, ByVal sDefaultPath As String) As Boolean
        Dim fDialog As New OpenFileDialog

        With fDialog
            .InitialDirectory = sDefaultPath
            .AddExtension = True
            .DefaultExt = "otl"
            .Title = "OmniScan List Export"
            .Filter = "OmniTrader Symbol List files (*.otl)|*.otl"

            ' sFileName is not cleared here, so the result depends on callers passing an empty
            ' string. Cancelling then returns False.
            If .ShowDialog() = DialogResult.OK Then sFileName = .FileName
        End With

        Return (sFileName.Length > 0)

    End Function

    ''' <summary>
    '''   Verifies is the given XML text will yield a valid OmniScan object.
    ''' </summary>
    ''' <param name="sXMLText">The XML text that defines the object.</param>
    ''' <param name="oOmniScanNode">The node to which the OmniScan object will be loaded to.</param>
    ''' <returns>True if the text was successfully parsed into the object definition, False otherwise.</returns>
    Private Function IsValidOmniScanXML(ByVal sXMLText As String, ByRef oOmniScanNode As XmlNode) As Boolean
        Dim oXMLDOC As New XmlDocument
        ' With no resolver, external DTDs and entities referenced by the file are not fetched
        ' while it loads.
        oXMLDOC.XmlResolver = Nothing

        ' The text must begin exactly with "<?xml" or "<OmniScan", so leading whitespace fails the
        ' check. A leading UTF-8 byte order mark does not, because StreamReader strips it while
        ' reading. If the check fails, oOmniScanNode is left as the caller passed it, and the
        ' callers pass an unset variable, so the result is False.
        If sXMLText.Length > 0 AndAlso (sXMLText.StartsWith("<?xml") Or sXMLText.StartsWith("<OmniScan")) Then
            'The text includes the XML document tag
            Try
                oXMLDOC.LoadXml(sXMLText)
                ' The root must be named OmniScan. Well-formed XML with any other root yields
                ' Nothing, so the file is rejected.
                oOmniScanNode = oXMLDOC.SelectSingleNode("/OmniScan")
            Catch
                oOmniScanNode = Nothing
                Return False
            End Try
        End If
        oXMLDOC = Nothing

        'For now, validate OmniScan XML just by having a node
        Return oOmniScanNode IsNot Nothing

    End Function

    ''' <summary>
    '''   Recreates all of the Folders and Lists from the given OmniScan XML definition.
    ''' </summary>
    ''' <param name="oOmniScanNode">XML node with the OmniScan definition.</param>
    ''' <param name="bForRestore">Indicates if function was called for restore purposes.</param>
    ''' <returns>True if all the objects were successfully created.</returns>
    Private Function CreateOmniScanObjectsFromXML(ByVal oOmniScanNode As XmlNode, ByVal bForRestore As Boolean) As Boolean
        ' lIndex starts at 0, so restored folders go to the front of Folders, in file order, ahead
        ' of folders already there.
        Dim lIndex As Integer
        Dim oFolder As CSymbolListFolder : Dim xmlFolder As XmlNode : Dim xmlList As XmlNode
        Dim oList As CSymbolList

        For Each xmlFolder In oOmniScanNode.SelectNodes("Folder")

            oFolder = CreateFolderFromXML(xmlFolder, bForRestore)

            If oFolder IsNot Nothing Then
                ' Folders always get a new ID, even on restore, while lists keep the listID from
                ' the file on restore.
                oFolder.FolderID = Convert.ToString(GetNewID_DAO(False, enuListType.enuCustomList))
                If AddFolderToDB(oFolder) Then 'Add the folder to the DB
                    Folders.Insert(lIndex, oFolder)
                    lIndex += 1

                    'Add the Lists defined in XMLNode.SelectNodes("SymbolList") here
                    For Each xmlList In xmlFolder.SelectNodes("SymbolList")
                        ' Unresolved start-list names are discarded here. In restore mode start
                        ' lists are stored by ID, name and profile without any lookup anyway.
                        oList = Me.CreateListFromXML(xmlList, "", bForRestore)

                        If oList IsNot Nothing Then
                            oList.FolderID = oFolder.FolderID
                            ' A new ID is assigned only when the file supplied none. Restored
                            ' lists otherwise keep their original IDs.
                            If oList.ListID.Length <= 0 Then oList.ListID = Convert.ToString(GetNewID(True, enuListType.enuCustomList))
                            oList.ParentListID = oList.ListID

                            oList.LastCalculated = Nothing
                            oList.SQLText = String.Format("[{0}] <> 0", oList.ListShortName)
                            ' A list whose insert fails is skipped silently. A folder whose insert
                            ' fails takes all of its lists with it.
                            If AddListToDB(oList) Then oFolder.AddList(oList)
                        End If
                    Next
                End If
            End If
        Next

        'Let's make sure the start lists are converted to objects.
        'Technically in the normal use those lists must exist as lists when the file is loaded 
        'therefore they should be normally found in this case once everything else is loaded.
        ConvertStartListsToObjects(Folders, True)

        ' Always True. Individual folder or list failures are not reported.
        Return True

    End Function

    ''' <summary>
    '''   Creates a Folder object based on the given XML definition.
    ''' </summary>
    ''' <param name="oFolderNode">XML node that will contain the Folder definition.</param>
    ''' <returns>The Folder object reference.</returns>
    Private Function CreateFolderFromXML(ByVal oFolderNode As XmlNode, ByVal bForRestore As Boolean) As CSymbolListFolder
        Dim oFolder As New CSymbolListFolder(FindNewFolderName(Me.Folders, (GetXMLValue(oFolderNode, "@folderName"))))

        ' Any value other than "0" reads as True, including the "-1" that CreateXMLFolderNode
        ' writes.
        oFolder.IsViewable = GetXMLValue(oFolderNode, "isViewable") <> "0"
        oFolder.IsEditable = GetXMLValue(oFolderNode, "isEditable") <> "0"
        oFolder.IsDeletable = GetXMLValue(oFolderNode, "isDeletable") <> "0"

        Return oFolder
    End Function

    Private Function CreateListFromXML(ByVal xmlSymbolListNode As XmlNode, ByRef sStartListsNotFound As String, ByVal bForRestore As Boolean) As CSymbolList
        Dim oList As New CSymbolList(FindNewListName(GetXMLValue(xmlSymbolListNode, "@listName"), False))
        Dim xmlStartList As XmlElement, xmlCriteriaRule As XmlElement, xmlOScript As XmlNode
        Dim sListID As String, sListName As String
        Dim oCriteriaRule As CCriteriaRule
        Dim sProfile As String, sValue As String
        Dim oTempList As CSymbolList

        ' The file's listID is kept only for a restore. An import leaves ListID to be assigned by
        ' the caller.
        If bForRestore Then oList.ListID = GetXMLValue(xmlSymbolListNode, "@listID")
        oList.ListType = enuListType.enuCustomList
        oList.Description = oList.ListName
        oList.Count = 0
        oList.BasedOn = GetXMLValue(xmlSymbolListNode, "@basedOn")

        sValue = GetXMLValue(xmlSymbolListNode, "@periodicity")
        ' Non-numeric or absent values leave the constructor's periodicity and compression in
        ' place.
        If IsNumeric(sValue) Then oList.Periodicity = CType(CInt(sValue), enuPeriodicity)
        sValue = GetXMLValue(xmlSymbolListNode, "@compression")
        If IsNumeric(sValue) Then oList.Compression = CInt(sValue)

        oList.IsViewable = GetXMLValue(xmlSymbolListNode, "isViewable") <> "0"
        oList.IsEditable = GetXMLValue(xmlSymbolListNode, "isEditable") <> "0"
        oList.IsDeletable = GetXMLValue(xmlSymbolListNode, "isDeletable") <> "0"
        oList.IsAnalyzed = True
        oList.IsAlwaysAnalyzed = False

        For Each xmlStartList In xmlSymbolListNode.SelectNodes("OmniScript/StartLists/StartList")
            sListID = GetXMLValue(xmlStartList, "@listID")
            sListName = GetXMLValue(xmlStartList, "@listName")
            sProfile = GetXMLValue(xmlStartList, "@profile")

            ' A restore records start lists as stored. An import resolves them now: by profile
            ' when one is given, otherwise by a positive numeric ID.
            If bForRestore Then
                oList.AddStartList(sListID, sListName, sProfile)
            Else
                If sProfile <> String.Empty Then
                    oTempList = CreateMySymbolsListFromProfile(sListID, sListName, sProfile)
                Else
                    ' "0", a negative number or a non-numeric ID counts as not found and is
                    ' reported by name. A numeric ID too large for Integer makes CInt throw
                    ' OverflowException.
                    If IsNumeric(sListID) AndAlso CInt(sListID) > 0 Then
                        oTempList = FindListByIDForImport(sListID, sListName)
                    Else
                        oTempList = Nothing
                    End If
                End If

                If oTempList IsNot Nothing Then
                    oList.StartLists.AddList(oTempList)
                Else
                    'The Start List will not be automatically created. This means that the user will
                    'need to this manually.
                    sStartListsNotFound = sStartListsNotFound & vbTab & sListName + ControlChars.NewLine
                End If
            End If
        Next

        'Add All of the CriteriaRules
        For Each xmlCriteriaRule In xmlSymbolListNode.SelectNodes("OmniScript/CriteriaRules/CriteriaRule")
            oCriteriaRule = New CCriteriaRule("")
            oCriteriaRule = CreateCriteriaRuleFromXML(xmlCriteriaRule, True)
            ' Symbol counts from the file are not carried over.
            oCriteriaRule.SymbolCount = 0
            oList.CriteriaRules.Add(oCriteriaRule)
        Next

        ' A restore keeps the stored OmniScript XML verbatim. An import regenerates it from the
        ' rebuilt list, after its start lists and criteria rules are in place.
        If bForRestore Then
            oList.Script = xmlSymbolListNode.SelectSingleNode("OmniScript").OuterXml
        Else
            oList.Script = CreateOmniScript(oList, True)
        End If

        xmlOScript = xmlSymbolListNode.SelectSingleNode("OmniScript")

        'Add the Sort Member Criterias
        sValue = VelnoMex.modXmlUtils.GetXMLValue(xmlOScript, "@updateInterval")
        If sValue <> String.Empty Then
            oList.UpdateInterval = VelnoMex.modDBUtils.StringToIntegerUS(sValue)
        Else
            ' Defaults when the attribute is absent: 300 for the interval, periodic updates only
            ' when BasedOn is "T" or "M", "ASC" for the sort order, and 50 top members.
            oList.UpdateInterval = 300
        End If

        sValue = VelnoMex.modXmlUtils.GetXMLValue(xmlOScript, "@updatePeriodically")
        If sValue <> String.Empty Then
            oList.UpdatePeriodically = VelnoMex.modDBUtils.StringToIntegerUS(sValue) <> 0
        Else
            oList.UpdatePeriodically = VelnoMex.modUtility.TIIf(oList.BasedOn = "T" Or oList.BasedOn = "M", True, False)
        End If

        sValue = VelnoMex.modXmlUtils.GetXMLValue(xmlOScript, "@sortOrder")
        If sValue <> String.Empty Then
            ' The sort order is stored as given, without checking it against ASC or DESC.
            oList.SortOrder = sValue
        Else
            oList.SortOrder = "ASC"
        End If

        sValue = VelnoMex.modXmlUtils.GetXMLValue(xmlOScript, "@topMembers")
        If sValue <> String.Empty Then
            oList.TopSymbolsCount = VelnoMex.modDBUtils.StringToIntegerUS(sValue)
        Else
            oList.TopSymbolsCount = 50
        End If

        'Load the OmniScan SortCriterias
        Me.LoadOmniScriptSortCriteria(xmlSymbolListNode.SelectSingleNode("OmniScript/SortCriterias"), oList, False)

        Return oList

    End Function


    ''' <summary>
    '''   Backs up all the SymbolLists into a file.
    ''' </summary>
    ''' <param name="oFolderColl">The collection with the Folders to be backed up.</param>
    ''' <returns>True if the OmniScan lists were successfully backed up, False otherwise.</returns>
    Private Function BackupSymbolLists(ByVal oFolderColl As CSymbolListFolderCollection, ByVal bManual As Boolean) As Boolean
        Dim sBackupText As String = "" : Dim sFileName As String = "" : Dim oStreamWriter As StreamWriter

        ' Both failure paths show a message and fall through without a Return, so the function
        ' yields False.
        If Not CreateXMLListDefinition(sBackupText, oFolderColl) Then
            Call NSMsgBox("The OmniScan lists failed to export correctly." + ControlChars.NewLine + ControlChars.NewLine +
                          "OmniScan List backup was not performed.", MsgBoxStyle.Exclamation, "OmniScan Backup")
        Else
            If DirectoryExists(GetOmniScanApplicationDataPath()) Then
                ' Manual and automatic backups use separate fixed names. Each run overwrites only
                ' the previous backup of the same kind.
                sFileName = GetOmniScanApplicationDataPath() + TIIf(bManual, "OmniScanListBackup_Manual.osb", "OmniScanListBackup_Auto.osb")

                ' This StreamWriter overload replaces an existing file rather than appending to
                ' it.
                oStreamWriter = New StreamWriter(sFileName)
                oStreamWriter.Write(sBackupText)
                oStreamWriter.Flush()
                oStreamWriter.Close()
                oStreamWriter = Nothing

                Return True
            Else
                Call NSMsgBox("Export path not found. The OmniScan lists failed to export correctly." +
                              ControlChars.NewLine + ControlChars.NewLine + "OmniScan List backup was not performed.",
                              MsgBoxStyle.Exclamation, "OmniScan Backup")
            End If
        End If

    End Function

    Private Function ExportSymbolLists(ByVal oSymbolList As CSymbolList, ByVal bSilent As Boolean) As Boolean
        Call NSMsgBox("The OmniScan list '" & oSymbolList.ListName + "'" + ControlChars.NewLine + _
                      "failed to export correctly.", MsgBoxStyle.Exclamation, "OmniScan Export")

    End Function

    ''' <summary>
    '''   Exports the given symbol lists into an XML file.
    ''' </summary>
    ''' <param name="oSymbolListCol">The collection of lists to be exported.</param>
    ''' <returns>True if the lists were successfully exported.</returns>
    Private Function ExportSymbolLists(ByVal oSymbolListCol As CSymbolListCollection, ByVal bSilent As Boolean) As Boolean
        Dim sBackupText As String = "", sFileName As String = ""

        If Not CreateXMLListDefinition(sBackupText, oSymbolListCol) Then
            Call NSMsgBox("The OmniScan lists failed to export correctly." + ControlChars.NewLine + ControlChars.NewLine + _
                          "OmniScan List backup was not performed.", MsgBoxStyle.Exclamation, "OmniScan Export")
        Else
            ' At least one list is expected. Several lists share a generic file name, and a single
            ' list suggests its own ListFileName.
            If oSymbolListCol.Count > 1 Then
                sFileName = "OmniScanListBackup"
            Else
                sFileName = oSymbolListCol(0).ListFileName
            End If

            If SaveXMLListDefinition(sBackupText, sFileName, False) Then
                Return True
            End If
        End If

    End Function

    Private Function SaveXMLListDefinition(ByVal sXMLListDefinition As String, ByVal sDefaultFileName As String, ByVal bEncode As Boolean) As Boolean
        Dim sFileName As String = "" : Dim oStreamWriter As StreamWriter

        ' A cancelled dialog writes nothing and yields False.
        If GetSaveFileName(sFileName, GetOmniScanApplicationDataPath(), sDefaultFileName) Then
            oStreamWriter = New StreamWriter(sFileName)
            oStreamWriter.Write(sXMLListDefinition)
            oStreamWriter.Flush()
            oStreamWriter.Close()

            Return True
        End If
    End Function

    Private Function GetOmniScanApplicationDataPathV1() As String
        ' Same fallback rule as GetOmniScanApplicationDataPath, but rooted at AppPath().
        Dim sPath As String = AppPath() + "\OmniScan\"

        If Not Directory.Exists(sPath) Then
            Try
                Directory.CreateDirectory(sPath)
            Catch
                sPath = AppPath()
            End Try
        End If

        Return sPath
    End Function

    ''' <summary>
    '''   Returns the default path for OmniScan lists.
    ''' </summary>
    ''' <returns>The path to the OmniScan lists, if it cannot set the data path, it returns the regular application path.</returns>
    Private Function GetOmniScanApplicationDataPath() As String
        ' The path ends with a separator so callers can append a file name directly. If the folder
        ' cannot be created, AppPath() is used instead.
        Dim sPath As String = GetCommonApplicationDirectory() & "\OmniScan\"

        If Not Directory.Exists(sPath) Then
            Try
                Directory.CreateDirectory(sPath)
            Catch
                sPath = AppPath()
            End Try
        End If

        Return sPath
    End Function

    ''' <summary>
    '''   Shows a Save File Dialog to the user asking for a file name to be saved.
    ''' </summary>
    ''' <param name="sFileName">The path and file name of the file selected by the user.</param>
    ''' <param name="sDefaultPath">The default path for the dialog to be set.</param>
    ''' <param name="sDefaultFileName">The default file name to be used in the dialog.</param>
    ''' <returns>True if the user selected a valid file, false otherwise.</returns>
    Private Function GetSaveFileName(ByRef sFileName As String, ByVal sDefaultPath As String, ByVal sDefaultFileName As String) As Boolean
        Dim fDialog As New SaveFileDialog

        ' Cleared first so a cancelled dialog returns False even when the caller passed a name in.
        sFileName = ""
        With fDialog
            .InitialDirectory = sDefaultPath
            .AddExtension = True
            .DefaultExt = "otl"
            .Title = "OmniScan List Export"
            .FileName = sDefaultFileName
            .Filter = "OmniTrader Symbol List files (*.otl)|*.otl"

            If .ShowDialog() = DialogResult.OK Then sFileName = .FileName
        End With

        Return (sFileName.Length > 0)
    End Function

    ''' <summary>
    '''   Creates an XML text reprezentation of the current given list collection.
    ''' </summary>
    ''' <param name="sXMLListDefinition">The variable to which the XML text will be written to.</param>
    ''' <param name="oSymbolLists">The collection with the lists to be exported.</param>
    ''' <returns>True if the XML representation list collection was successfully created, false otherwise.</returns>
    Private Function CreateXMLListDefinition(ByRef sXMLListDefinition As String, ByVal oSymbolLists As CSymbolListCollection) As Boolean
        Dim oDocumentStream As New MemoryStream() : Dim oSymbolList As CSymbolList : Dim oStreamReader As StreamReader
        Dim oXmlTextWriter As New XmlTextWriter(oDocumentStream, System.Text.Encoding.UTF8) : Dim oWrite As XmlTextWriter = oXmlTextWriter

        Call CreateXMLOmniScanNode(oXmlTextWriter)

        For Each oSymbolList In oSymbolLists
            Call CreateXMLSymbolListNode(oXmlTextWriter, oSymbolList, True, True)
        Next

        ' Closes every element still open, including the OmniScan root.
        oWrite.WriteEndDocument()
        oWrite = Nothing
        oXmlTextWriter.Flush()
        oStreamReader = New StreamReader(oDocumentStream)
        ' The writer leaves the stream positioned at its end, so it must be flushed and rewound
        ' before reading. The reader drops the UTF-8 byte order mark the writer emits, which lets
        ' the text start with "<?xml" as IsValidOmniScanXML requires.
        oDocumentStream.Seek(0, SeekOrigin.Begin)
        sXMLListDefinition = oStreamReader.ReadToEnd()
        ' Closing the writer also closes the underlying MemoryStream, so this must come after the
        ' text has been read.
        oXmlTextWriter.Close()

        ' Only an entirely empty result counts as failure.
        Return sXMLListDefinition.Length > 0
    End Function

    ''' <summary>
    '''   Creates an XML text reprezentation of the current given FolderCollection.
    ''' </summary>
    ''' <param name="sXMLListDefinition">The variable to which the XML text will be written to.</param>
    ''' <param name="oFolderColl">The collection with the Folders to be exported.</param>
    ''' <returns>True if the XML representation list collection was successfully created, false otherwise.</returns>
    Private Function CreateXMLListDefinition(ByRef sXMLListDefinition As String, ByVal oFolderColl As CSymbolListFolderCollection) As Boolean
        Dim oDocumentStream As New MemoryStream() : Dim oFolder As CSymbolListFolder : Dim oStreamReader As StreamReader
        Dim oXmlTextWriter As New XmlTextWriter(oDocumentStream, System.Text.Encoding.UTF8) : Dim oWrite As XmlTextWriter = oXmlTextWriter

        Call CreateXMLOmniScanNode(oXmlTextWriter)

        For Each oFolder In oFolderColl
            Call CreateXMLFolderNode(oXmlTextWriter, oFolder, True, True)
        Next

        oWrite.WriteEndDocument()
        oWrite = Nothing
        oXmlTextWriter.Flush()
        oStreamReader = New StreamReader(oDocumentStream)
        oDocumentStream.Seek(0, SeekOrigin.Begin)
        sXMLListDefinition = oStreamReader.ReadToEnd()
        oXmlTextWriter.Close()

        Return sXMLListDefinition.Length > 0

    End Function

    ''' <summary>
    '''   Creates an XML text reprezentation of the OmniScan definition.
    ''' </summary>
    ''' <param name="xmlWriter">The existing XML writer to be used.</param>
    Private Function CreateXMLOmniScanNode(ByRef xmlWriter As XmlTextWriter) As Boolean
        Dim oStream As New MemoryStream()

        Try
            With xmlWriter
                ' The declaration comes first, and the OmniScan element is left open for the
                ' folder or list nodes that follow. WriteEndDocument in the caller closes it.
                .WriteStartDocument()
                .WriteStartElement("OmniScan")
                .WriteAttributeString("version", "1.0")
                .WriteAttributeString("lastUpdated", DateFormatToUS(Now))
            End With

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    '''    Creates an XML text representation of the given Folder.
    ''' </summary>
    ''' <param name="xmlWriter">The existing XML writer to be used.</param>
    ''' <param name="oFolder">The Folder to generate the XML definition for.</param>
    ''' <param name="bAddChildren">True to add the SymbolLists of the given folder, false to add only the Folder.</param>
    ''' <returns>True if the XML representation list collection was successfully created, false otherwise.</returns>
    Private Function CreateXMLFolderNode(ByRef xmlWriter As XmlTextWriter, ByVal oFolder As CSymbolListFolder, ByVal bAddChildren As Boolean, ByVal bCloseNode As Boolean) As Boolean
        Dim oSymbolList As CSymbolList

        Try
            With xmlWriter

                .WriteStartElement("Folder")
                .WriteAttributeString("folderName", oFolder.FolderName)
                .WriteAttributeString("folderID", oFolder.FolderID)
                ' Booleans are written as "-1" or "0". The readers treat anything but "0" as True.
                .WriteAttributeString("isViewable", IIf(oFolder.IsViewable, "-1", "0"))
                .WriteAttributeString("isEditable", IIf(oFolder.IsEditable, "-1", "0"))
                .WriteAttributeString("isDeletable", IIf(oFolder.IsDeletable, "-1", "0"))
                .WriteAttributeString("isAnalyzed", IIf(oFolder.IsAnalyzed, "-1", "0"))

                If bAddChildren AndAlso oFolder.Lists.Count > 0 Then
                    For Each oSymbolList In oFolder.Lists
                        Call CreateXMLSymbolListNode(xmlWriter, oSymbolList, True, True)
                    Next
                End If

                ' Passing False leaves the Folder element open so the caller can write more into
                ' it.
                If bCloseNode Then .WriteEndElement()

            End With

            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    '''   Creates an XML text reprezentation of the given symbollist.
    ''' </summary>
    ''' <param name="xmlWriter">The existing XML writer to be used.</param>
    ''' <param name="oSymbolList">The SymbolList to generate the XML definition for.</param>
    ''' <param name="bAddChildren">True to add the children of the given list, false to add only the SymbolLists.</param>
    Private Sub CreateXMLSymbolListNode(ByRef xmlWriter As XmlTextWriter, ByVal oSymbolList As CSymbolList, ByVal bAddChildren As Boolean, ByVal bCloseNode As Boolean)
        Dim oChildList As CSymbolList

        With xmlWriter

            .WriteStartElement("SymbolList")
            .WriteAttributeString("listName", oSymbolList.ListName)
            .WriteAttributeString("listID", oSymbolList.ListID)
            .WriteAttributeString("count", oSymbolList.CountText)
            .WriteAttributeString("basedOn", oSymbolList.BasedOn)
            .WriteAttributeString("compression", oSymbolList.Compression.ToString)
            .WriteAttributeString("periodicity", CInt(oSymbolList.Periodicity).ToString)
            .WriteAttributeString("isViewable", IIf(oSymbolList.IsViewable, "-1", "0"))
            .WriteAttributeString("isEditable", IIf(oSymbolList.IsEditable, "-1", "0"))
            .WriteAttributeString("isDeletable", IIf(oSymbolList.IsDeletable, "-1", "0"))
            .WriteAttributeString("isClonable", IIf(oSymbolList.IsClonable, "-1", "0"))
            .WriteAttributeString("isAnalyzed", IIf(oSymbolList.IsAnalyzed, "-1", "0"))
            .WriteAttributeString("isAlwaysAnalyzed", IIf(oSymbolList.IsAlwaysAnalyzed, "-1", "0"))

            ' On import, SQLText is rebuilt from the short name, so this value is not read back.
            .WriteElementString("SQLText", oSymbolList.SQLTextBasic)

            'Add the Criterias
            .WriteRaw(Me.CreateOmniScript(oSymbolList, False))

            ' Child lists are written recursively inside their parent's SymbolList element.
            If bAddChildren AndAlso oSymbolList.HasChildren Then
                For Each oChildList In oSymbolList.Lists
                    Call Me.CreateXMLSymbolListNode(xmlWriter, oChildList, True, True)
                Next
            End If

            If bCloseNode Then .WriteEndElement()
        End With

    End Sub

    ''' <summary>
    '''   General function to support the automated backup (required for saving fine tuned starting population lists).
    ''' </summary>
    ''' <returns>True if the backup was successful</returns>
    Public Function BackupOmniScan(ByVal bManual As Boolean) As Boolean
        Dim sStartListsNotFound As String = String.Empty

        Try
            ' Only exceptions accepted by the filter are logged. In that case the function returns
            ' False.
            Return Me.ExportAllCustomLists(bManual)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sStartListsNotFound)
            Call modOTError.LogError(ex, Err().Number, Err().Description, _
                                     ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + _
                                     "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + _
                                     sStartListsNotFound, False)
        End Try

    End Function

#End Region

#End Region

End Class
