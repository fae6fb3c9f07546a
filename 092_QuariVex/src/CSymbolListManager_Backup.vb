' Manages backup and restore of the OmniScan custom lists and folders, plus helpers for the lists
' database and schema. RestoreFromBackup is the entry point. It first copies the live list and
' folder tables into backup tables. It then deletes the user folders, rebuilds them from the
' chosen backup file through RestoreBackupFile, and copies the backup tables back if either step
' fails. The progress form is created only in non-silent runs, so every progress update goes
' through SetProgressOverall and SetStatusMessage, which ignore a missing form.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Xml

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modFileUtils

Partial Public Class CSymbolListManager

#Region "OmniScan Backup/Restore methods"

    Public Function OmniScanBackupExists(ByVal bManual As Boolean) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            ' The manual or the auto backup file is chosen by bManual, and its name is appended
            ' directly to the application data path.
            Return System.IO.File.Exists(GetOmniScanApplicationDataPath() & VelnoMex.modUtility.TIIf(bManual, "OmniScanListBackup_Manual.osb", "OmniScanListBackup_Auto.osb"))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the restore runs through to the end. Every refusal or failure jumps
    ''' to InvalidExit and returns False, including a missing file, a declined prompt, a folder that
    ''' can't be deleted and an invalid XML file.
    ''' </summary>
    Public Function RestoreFromBackup(ByVal bManual As Boolean, ByVal bForce As Boolean, ByVal bSilent As Boolean, ByVal bRecalculate As Boolean, ByVal bCleanupListsFields As Boolean, ByVal bOTBackup As Boolean) As Boolean
        Dim colFieldsToAdd, colFieldsToRemove As StringCollection
        Dim sNativeError As String = String.Empty

        Try
            'set vars to nothing for proper cleanup
            Dim frmProgress As frmBatchDownload = Nothing
            Dim sBackupFilePath As String

            If bOTBackup Then
                sBackupFilePath = GetOmniScanApplicationDataPath() & TIIf(bManual, "OmniScanListBackup_Manual.osb", "OmniScanListBackup_Auto.osb")
            Else
                sBackupFilePath = GetOmniScanApplicationDataPath() & TIIf(bManual, "OmniScanListBackup_Manual.osb", "OmniScanListBackup_Auto.osb")
            End If

            ' A missing file is reported to the user only in non-silent mode; a silent run just
            ' returns False.
            If Not System.IO.File.Exists(sBackupFilePath) Then
                If Not bSilent Then ShowRestoreFailedMessage("No OmniScan backup file was found.")
                GoTo InvalidExit
            End If

            'show warning only in the frontend
            If Not bSilent And Not bForce Then
                Dim nResult As MsgBoxResult
                ' Under automated testing, set either by the global flag or by the AutoTest key in
                ' the ini file, the prompt is skipped and treated as Yes. In interactive use,
                ' DefaultButton2 makes No the default answer.
                If goGlobals.AutoTesting Or CIni.LoadStringBooleanFromIni(gsDalrizaINI, "Internal", "AutoTest", False) Then
                    nResult = MsgBoxResult.Yes
                Else
                    nResult = NSMsgBox("The OmniScan Restore process will revert your custom scans" & vbNewLine & "and folders to the last saved backup definition." & vbNewLine & vbNewLine & _
                             "Any changes made since the last backup will be lost." & vbNewLine & vbNewLine & "Do you want to continue?", _
                              MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "OmniScan Restore")
                End If
                If nResult <> MsgBoxResult.Yes Then GoTo InvalidExit
            End If

            goProcess.ProcessMajor = TL("Performing OmniScan restore...")
            goMouse.Busy()
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            If Not bSilent Then
                'setup progress form
                frmProgress = New frmBatchDownload
                frmProgress.Initialize(TL("Import OmniScan Lists"), Nothing)
                frmProgress.ProgressFileEnabled = False
                frmProgress.SetCancelable(False)
                frmProgress.SetCancelVisible(False)
                SetParent(frmProgress.Handle, gnAppWindow)
                CenterWindow(frmProgress.Handle, gnAppWindow, True)

                frmProgress.Show()
                frmProgress.Refresh()

                ' The main window is disabled while the progress form is shown, and it is
                ' re-enabled in the Finally block below.
                If gnAppWindow.ToInt32 <> 0 Then EnableWindow(gnAppWindow, False)
            End If

            Try
                Dim lIndex As Integer
                Dim oFolder As CSymbolListFolder

                ' Overall progress starts at 0 and rises by 10 for the cleanup step (only when
                ' bCleanupListsFields is set), then by 5 after the backup, 5 after the deletion
                ' and 5 after the restore. That ends at 25, or 15 without cleanup, before
                ' AnalyzeAllLists continues with the same form.
                SetProgressOverall(frmProgress, 0)
                'Cleanup lists db, remove unwanted fields
                If bCleanupListsFields Then
                    SetStatusMessage(frmProgress, TL("Cleaning up the database..."))
                    'First fill the collections with the unused fields
                    If CleanupListFields(colFieldsToAdd, colFieldsToRemove) Then
                        'Add/remove the fields
                        AddRemoveFields(colFieldsToAdd, colFieldsToRemove)
                    Else
                        'Compact the main database
                        CompactDatabase(GlobalCountry(), enuSymbolType.enuSymbolTypeStock)
                    End If
                    If frmProgress IsNot Nothing Then SetProgressOverall(frmProgress, frmProgress.ProgressOverall + 10)
                End If

                'create backup tables
                SetStatusMessage(frmProgress, TL("Backing up the existing data..."))
                ' The live tables are copied before anything is deleted, so a failure in the
                ' deletion loop or in RestoreBackupFile can put them back with
                ' RestoreBackupDBTables.
                CreateBackupDBTables()
                If frmProgress IsNot Nothing Then SetProgressOverall(frmProgress, frmProgress.ProgressOverall + 5)
                SetStatusMessage(frmProgress, TL("Removing existing custom lists and folders..."))


                'delete current lists
                For lIndex = (Folders.Count - 1) To 0 Step -1
                    ' Walking from the last index down keeps the remaining indices valid if
                    ' DeleteFolder removes the folder from Folders.
                    oFolder = Folders.Item(lIndex)
                    'ignore special folders
                    If IsNumeric(oFolder.FolderID) Then
                        ' Only folders with a numeric, negative FolderID are deleted. For example,
                        ' "-3" is removed, while "5" or a non-numeric ID is left in place.
                        If CInt(oFolder.FolderID) < 0 Then
                            If Not DeleteFolder(oFolder, True) Then
                                RestoreBackupDBTables()
                                If bSilent Then
                                    Log("Error accessing user database..")
                                Else : ShowRestoreFailedMessage("Error accessing user database..")
                                End If
                                GoTo InvalidExit
                            End If
                        End If
                    End If
                Next
                If frmProgress IsNot Nothing Then SetProgressOverall(frmProgress, frmProgress.ProgressOverall + 5)
                SetStatusMessage(frmProgress, TL("Restoring the lists from the backup file..."))

                'load lists
                If Not RestoreBackupFile(sBackupFilePath) Then
                    RestoreBackupDBTables()
                    If bSilent Then
                        Log("Invalid OmniScan XML definition")
                    Else : ShowRestoreFailedMessage("Invalid OmniScan XML definition")
                    End If
                    GoTo InvalidExit
                Else
                    SetStatusMessage(frmProgress, TL("Deleting the backup data..."))
                    DeleteBackupDBTables()
                End If
                If frmProgress IsNot Nothing Then SetProgressOverall(frmProgress, frmProgress.ProgressOverall + 5)

                If bRecalculate Then AnalyzeAllLists(True, True, frmProgress)
            Finally
                ' Runs even when a GoTo InvalidExit leaves the inner Try, so the cursor, busy
                ' state, progress form and main window are always restored.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                goMouse.Done()

                If Not bSilent Then
                    frmProgress.Terminate()
                    frmProgress.Dispose()
                    If gnAppWindow.ToInt32 <> 0 Then EnableWindow(gnAppWindow, True)
                End If
            End Try

            RestoreFromBackup = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
        Exit Function

InvalidExit:
        RestoreFromBackup = False
    End Function


    ''' <summary>
    ''' Returns False both when the file is missing and when IsValidOmniScanXML rejects its
    ''' contents. Otherwise it returns the result of CreateOmniScanObjectsFromXML for the scan node
    ''' that the validation call filled in.
    ''' </summary>
    Private Function RestoreBackupFile(ByVal sFilePath As String) As Boolean
        Dim oStrmReader As System.IO.StreamReader
        Dim sFileContents As String = ""
        Dim oXmlScanNode As XmlNode = Nothing
        Dim sFileName As String = ""

        If System.IO.File.Exists(sFilePath) Then
            oStrmReader = New System.IO.StreamReader(sFilePath)
            sFileContents = oStrmReader.ReadToEnd()
            oStrmReader.Close()
            oStrmReader = Nothing

            If Not IsValidOmniScanXML(sFileContents, oXmlScanNode) Then Exit Function

            RestoreBackupFile = CreateOmniScanObjectsFromXML(oXmlScanNode, True)
        End If
    End Function

    ''' <summary>
    ''' SELECT INTO creates a new table, so any backup tables left from an earlier run are dropped
    ''' first.
    ''' </summary>
    Private Sub CreateBackupDBTables()
        Dim sSQL As String

        'in case the tables were already created
        DeleteBackupDBTables()

        sSQL = "SELECT * INTO [" & msSQLSymbolListTableBackup & "] FROM [" & msSQLSymbolListTable & "]"
        DBSystemLists.ExecuteNonQuery(sSQL)

        sSQL = "SELECT * INTO [" & msSQLSymbolFolderTableBackup & "] FROM [" & msSQLSymbolFolderTable & "]"
        DBSystemLists.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Empties the live list and folder tables, refills them from the backup copies, and only then
    ''' drops the backups. Dropping earlier would lose the saved rows.
    ''' </summary>
    Private Sub RestoreBackupDBTables()
        Dim sSQL As String

        sSQL = "DELETE * FROM [" & msSQLSymbolListTable & "]"
        DBSystemLists.ExecuteNonQuery(sSQL)

        sSQL = "DELETE * FROM [" & msSQLSymbolFolderTable & "]"
        DBSystemLists.ExecuteNonQuery(sSQL)

        sSQL = "INSERT INTO [" & msSQLSymbolListTable & "] SELECT * FROM [" & msSQLSymbolListTableBackup & "]"
        DBSystemLists.ExecuteNonQuery(sSQL)

        sSQL = "INSERT INTO [" & msSQLSymbolFolderTable & "] SELECT * FROM [" & msSQLSymbolFolderTableBackup & "]"
        DBSystemLists.ExecuteNonQuery(sSQL)

        DeleteBackupDBTables()
    End Sub

    ''' <summary>
    ''' Each DROP runs only if its table exists, so this can be called when no backup was made or
    ''' when only one of the two tables is present.
    ''' </summary>
    Private Sub DeleteBackupDBTables()
        Dim sSQL As String
        If DBSystemLists.TableExists(msSQLSymbolListTableBackup) Then
            sSQL = "DROP TABLE [" & msSQLSymbolListTableBackup & "]"
            DBSystemLists.ExecuteNonQuery(sSQL)
        End If

        If DBSystemLists.TableExists(msSQLSymbolFolderTableBackup) Then
            sSQL = "DROP TABLE [" & msSQLSymbolFolderTableBackup & "]"
            DBSystemLists.ExecuteNonQuery(sSQL)
        End If
    End Sub

    Private Sub ShowRestoreFailedMessage(ByVal sReason As String)
        ' An empty reason adds no blank lines, so the fixed text follows the header directly.
        If sReason.Length > 0 Then sReason &= vbNewLine & vbNewLine
        NSMsgBox("The OmniScan Restore process failed." & vbNewLine & vbNewLine & sReason & "For help with this feature, please contact Customer Support.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "OmniScan Restore")
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds mcolTimeframes from scratch with one entry per distinct criteria timeframe across
    ''' all folders, lists and rules. Each entry is a new CPeriod built from the rule's periodicity
    ''' and compression, and it is stored as both key and value.
    ''' </summary>
    Private Sub UpdateTimeframesCollection()
        Dim oCriteria As CCriteriaRule
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList
        Dim oTempCriteriaTF As CPeriod

        mcolTimeframes.Clear()

        For Each oFolder In Folders
            For Each oList In oFolder.Lists
                For Each oCriteria In oList.CriteriaRules
                    If Not mcolTimeframes.ContainsKey(oCriteria.Timeframe) Then
                        oTempCriteriaTF = New CPeriod(oCriteria.Timeframe.Periodicity, oCriteria.Timeframe.Compression)
                        mcolTimeframes.Add(oTempCriteriaTF, oTempCriteriaTF)
                    End If
                Next
            Next
        Next
    End Sub

#Region "dao wrapper functions"

    ''' <summary>
    ''' A date default given as a string is converted with DateStringToUS before it is assigned.
    ''' nSize is applied only to text fields, and the field is appended to the table's Fields at the
    ''' end.
    ''' </summary>
    Private Sub DAOCreateField(ByVal tbTable As dao.TableDef, ByVal sName As String, ByVal nType As dao.DataTypeEnum, ByVal nSize As Integer, ByVal bRequired As Boolean, ByVal oDefaultValue As Object)
        Dim oField As dao.Field

        oField = tbTable.CreateField(sName, nType)

        oField.Required = bRequired
        If nType = dao.DataTypeEnum.dbDate And TypeOf oDefaultValue Is String Then
            oField.DefaultValue = DateStringToUS(oDefaultValue)
        Else : oField.DefaultValue = oDefaultValue
        End If

        If nType = dao.DataTypeEnum.dbText Then oField.Size = nSize
        tbTable.Fields.Append(oField)
    End Sub

    ''' <summary>
    ''' The comparison ignores case. If no table matches, the function falls through and returns the
    ''' default False.
    ''' </summary>
    Private Function DAOTableExists(ByVal oDatabase As dao.Database, ByVal sTableName As String) As Boolean
        For Each oTable As dao.TableDef In oDatabase.TableDefs
            If String.Compare(oTable.Name, sTableName, True) = 0 Then Return True
        Next
    End Function

    <CLSCompliant(False)> _
    Public Function DAOFieldExists(ByVal td As dao.TableDef, ByVal sField As String) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            Dim i As Integer
            Dim sUCField As String

            ' Both names are upper-cased so the match ignores case. The result stays False if no
            ' field matches.
            sUCField = UCase(sField)

            For i = 0 To td.Fields.Count - 1
                If UCase(td.Fields(i).Name) = sUCField Then
                    DAOFieldExists = True
                    Exit For
                End If
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    <CLSCompliant(False)> _
    Public Function DAOIndexExists(ByVal td As dao.TableDef, ByVal sIndex As String) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            Dim i As Integer
            Dim sUCField As String

            ' The same case-insensitive search as DAOFieldExists, run over the table's indexes.
            sUCField = UCase(sIndex)

            For i = 0 To td.Indexes.Count - 1
                If UCase(td.Indexes(i).Name) = sUCField Then
                    DAOIndexExists = True
                    Exit For
                End If
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function

    <CLSCompliant(False)> _
    Public Sub DAOCreateIndex(ByVal db As dao.Database, ByVal sIndexName As String, ByVal sTableName As String, ByVal sFieldName As String, ByVal bUnique As Boolean, ByVal bPrimary As Boolean, ByVal bDisallowNull As Boolean, ByVal bIgnoreNull As Boolean)
        Dim sNativeError As String = String.Empty

        Try
            Dim sSQL As String

            ' Builds Jet DDL, and WITH appears only if at least one option flag is set. For
            ' example, index IX on table T, field F, with bUnique and bDisallowNull set gives
            ' "CREATE UNIQUE INDEX IX ON T ([F] ASC) WITH DISALLOW NULL ".
            sSQL = "CREATE " & IIf(bUnique, "UNIQUE ", "") & "INDEX " & sIndexName & " ON " & sTableName & " ([" & sFieldName & "] ASC)" & IIf(bPrimary Or bDisallowNull Or bIgnoreNull, " WITH ", "") & IIf(bPrimary, "PRIMARY ", "") & IIf(bDisallowNull, "DISALLOW NULL ", "") & IIf(bIgnoreNull, "IGNORE NULL ", "")

            db.Execute(sSQL)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

#End Region

    Private Sub ConvertListsBackupV1ToV2()
        ' The whole V1 folder is copied into the current data path, overwriting existing files,
        ' and then the V1 folder is deleted with all its contents.
        CopyDirectory(GetOmniScanApplicationDataPathV1(), False, GetOmniScanApplicationDataPath(), False, True, enuOverwriteMode.enuAlwaysOverwrite)
        System.IO.Directory.Delete(GetOmniScanApplicationDataPathV1(), True)

        Dim sOSLBackupFilePath, sOSLBackupFilePathAuto, sOSLBackupFilePathManual As String
        sOSLBackupFilePath = GetOmniScanApplicationDataPath() & "OmniScanListBackup.osb"
        sOSLBackupFilePathAuto = GetOmniScanApplicationDataPath() & "OmniScanListBackup_Auto.osb"
        sOSLBackupFilePathManual = GetOmniScanApplicationDataPath() & "OmniScanListBackup_Manual.osb"

        ' A single legacy backup file is split into the auto and manual files, without replacing
        ' either if it already exists, and is then deleted.
        If System.IO.File.Exists(sOSLBackupFilePath) Then
            If Not System.IO.File.Exists(sOSLBackupFilePathAuto) Then System.IO.File.Copy(sOSLBackupFilePath, sOSLBackupFilePathAuto)
            If Not System.IO.File.Exists(sOSLBackupFilePathManual) Then System.IO.File.Copy(sOSLBackupFilePath, sOSLBackupFilePathManual)
            System.IO.File.Delete(sOSLBackupFilePath)
        End If
    End Sub

    Private Sub SetProgressOverall(ByVal progressForm As frmBatchDownload, ByVal nProgress As Integer)
        ' The form is Nothing in silent restores, so progress calls become no-ops.
        If progressForm Is Nothing Then Exit Sub

        progressForm.SetProgressOverall(nProgress)
    End Sub

    Private Sub SetStatusMessage(ByVal progressForm As frmBatchDownload, ByVal sMessage As String)
        ' Like SetProgressOverall, this does nothing when no progress form was created.
        If progressForm Is Nothing Then Exit Sub

        progressForm.SetStatusMessage(sMessage)
    End Sub
End Class
