' Runs a modal dialog that imports settings from an older installed version of the product into
' the current application folder. Initialize fills the version list and resets the check boxes.
' DisplayForm shows the dialog and blocks until Import or Cancel hides it. Import runs
' ImportSettings, which walks the checked categories in a fixed order and stops at the first step
' that returns False. Each import method sets its matching mb field as it starts, and DisplayForm
' hands those fields back through its ByRef arguments. Both buttons copy the country and exchange
' defaults first, so they get written even when the user cancels.
Imports System.IO
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The two GUIDs are the COM class and interface identifiers. COM clients registered against them
''' would lose the form if either one changed.
''' </summary>
<ComClass("A9194923-7671-49AE-897F-B61263DD3BE5", "9B9C8144-A56C-414F-AF91-B3CFCF9E925B")> _
Public Class frmImportSettings
    Inherits ZenveLor.frmBase

#Region "Import from prior product"

#Region "Declarations and properties"

#Region "Constants"

    ''' <summary>
    ''' Written to the application folder by ImportVBAScripts. It is deleted and recreated on each
    ''' run, so it only ever records the latest script import.
    ''' </summary>
    Private Const VBA_IMPORT_LOG_FILE As String = "VBAImport.log"

#End Region

#Region "Data members"

    ''' <summary>
    ''' None of these flags is set to True by the dialog itself. Each import method sets its own
    ''' flag as soon as it runs, even if the copy later fails or copies nothing, and DisplayForm
    ''' reads the flags after ShowDialog returns.
    ''' </summary>
    Private mbDataSettings As Boolean
    Private mbStrategies As Boolean
    Private mbProfiles As Boolean
    Private mbPortfolio As Boolean
    Private mbChartTemplates As Boolean
    Private mbTradePlans As Boolean
    Private mbVBAScripts As Boolean
    Private mbChartNotes As Boolean

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Cancel still writes country and exchange settings, taken from the newest of the three
    ''' versions GetLatestPriorProductPath checks. If none of them is installed, fixed defaults are
    ''' written instead.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const S_FUNC As String = "cmdCancel_Click"
        Dim sError As String = String.Empty

        Try

            Dim sPriorProductPath As String = GetLatestPriorProductPath()
            ImportCountryAndExchange(sPriorProductPath)
            Hide()

        Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            ' This catch takes only exceptions for which FilterNativeException returns True; any
            ' others propagate to the caller. The same pattern appears in every handler below.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Hide ends the ShowDialog call in DisplayForm, which then reads the flags. If ImportSettings
    ''' throws, Hide is skipped and the dialog stays open.
    ''' </summary>
    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click
        Const S_FUNC As String = "cmdImport_Click"
        Dim sError As String = String.Empty

        Try

            ImportSettings()
            Hide()

        Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only the script check box depends on the selected version: the oldest listed version
    ''' unchecks and disables it, and every other version re-enables it without changing its checked
    ''' state. The chart-notes box is always cleared and disabled here, so ImportChartNotes cannot
    ''' run from the dialog once a selection has been made.
    ''' </summary>
    Private Sub cmbProduct_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbProduct.SelectedValueChanged
        Const S_FUNC As String = "cmbProduct_SelectedValueChanged"
        Dim sError As String = String.Empty

        Try

            Dim b03 As Boolean
            Dim b04 As Boolean
            Dim b05 As Boolean
            Dim b06 As Boolean
            Dim b07 As Boolean

            b03 = (StrComp(cmbProduct.Text, "OT2004", CompareMethod.Text) = 0)
            b04 = (StrComp(cmbProduct.Text, "OT2005", CompareMethod.Text) = 0)
            b05 = (StrComp(cmbProduct.Text, "OT2006", CompareMethod.Text) = 0)
            b06 = (StrComp(cmbProduct.Text, "OT2007", CompareMethod.Text) = 0)
            b07 = (StrComp(cmbProduct.Text, "VelmeVik30", CompareMethod.Text) = 0)

            ' OmniScripts are unchecked and disabled only for VelmeVik30.
            If (b07) Then
                chkVBAScripts.Checked = False
                chkVBAScripts.Enabled = False
            Else
                chkVBAScripts.Enabled = True
            End If
            chkNotes.Enabled = False
            chkNotes.Checked = False

        Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when at least one prior version is installed. If it returns False, the
    ''' list is empty and there is nothing to import. When an exception is caught, the function's
    ''' return value is left at its default of False.
    ''' </summary>
    Public Function Initialize(ByVal bFirstTime As Boolean, ByVal bEnableDataFeedImporting As Boolean) As Boolean
        Const S_FUNC As String = "Initialize"
        Dim sError As String = String.Empty

        Try

            Dim nIndex As Integer

            ' Data settings are pre-checked only on a first run with feed importing allowed. When
            ' importing is not allowed, the box is also disabled, so the user cannot check it.
            chkDataSettings.Checked = bFirstTime And bEnableDataFeedImporting
            chkDataSettings.Enabled = bEnableDataFeedImporting
            chkProfiles.Checked = False
            chkStrategies.Checked = False
            chkPortfolio.Checked = False
            chkChartTemplates.Checked = False
            chkTradePlans.Checked = False
            chkVBAScripts.Checked = False
            cmbProduct.Items.Clear()

            ' Walks from newest to oldest, so the first list entry, selected below, is the newest
            ' installed prior version. With the 110 cutoff the list runs VelmeVik100 down to
            ' VelmeVik30.
            For nIndex = 200 To 30 Step -10
                'Skip this product's own version and any later one
                If nIndex >= CInt("110") Then Continue For
                ' A version counts as installed when InstallPath returns a non-empty string for
                ' it. With a step of 10 from 200 and the cutoff, at most eight versions are
                ' probed: 100, 90 and so on down to 30.
                If Not (InstalledVersion("VelmeVik" & nIndex)) Then Continue For
                cmbProduct.Items.Add("VelmeVik" & nIndex)
            Next

            ' Selecting index 0 raises SelectedValueChanged, which sets the check box states for
            ' that version.
            If (cmbProduct.Items.Count > 0) Then cmbProduct.SelectedIndex = 0

            Initialize = (cmbProduct.Items.Count > 0)

        Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sError, False)
        End Try

    End Function
#End Region

#Region "Methods"

#Region "Public interface methods"

    ''' <summary>
    ''' Must be called after Initialize. The ByRef arguments receive True only for categories whose
    ''' import method actually ran, so a step skipped after an earlier failure reports False. Close
    ''' runs after the values are copied, because ShowDialog returns when Import or Cancel hides the
    ''' form.
    ''' </summary>
    Public Sub DisplayForm(ByRef bDataSettings As Boolean, ByRef bProfiles As Boolean, ByRef bStrategies As Boolean, ByRef bPortfolio As Boolean, ByRef bChartTemplates As Boolean, ByRef bTradePlans As Boolean, ByRef bVBAScripts As Boolean, ByRef bChartNotes As Boolean)
        Const S_FUNC As String = "DisplayForm"
        Dim sError As String = String.Empty

        Try

            ShowDialog()

            ' save values
            bDataSettings = mbDataSettings
            bStrategies = mbStrategies
            bProfiles = mbProfiles
            bPortfolio = mbPortfolio
            bChartTemplates = mbChartTemplates
            bTradePlans = mbTradePlans
            bVBAScripts = mbVBAScripts
            bChartNotes = mbChartNotes
            Close()

        Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sError, False)
        End Try

    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Country and exchange always go first. After that, each checked category runs only while
    ''' every earlier step has returned True. Only two steps can return False: CopyFiles when the
    ''' user cancels a replace prompt, and chart notes when the source file is missing. Files
    ''' already copied are kept when a step stops the chain.
    ''' </summary>
    Private Sub ImportSettings()
        Const S_FUNC As String = "ImportSettings"

        Dim sProduct As String
        Dim sInstallPath As String
        Dim bOldPortfolio As Boolean
        Dim bResult As Boolean

        goMouse.Busy()
        Try

        sProduct = cmbProduct.Text
        sInstallPath = modAppUtils.InstallPath(sProduct)
        ' The portfolio layout is chosen by the selected text. The list from Initialize holds only
        ' names of the form "VelmeVik" plus a number, so this test is True only if the combo text
        ' is set some other way.
        bOldPortfolio = (sProduct = "OT2005" Or sProduct = "OT2004")

        bResult = True
        bResult = ImportCountryAndExchange(sInstallPath)

        If (bResult And chkDataSettings.Checked) Then
            bResult = ImportDataSettings(sInstallPath)
        End If

        If (bResult And chkProfiles.Checked) Then
            bResult = ImportProfiles(sInstallPath)
        End If
        If (bResult And chkStrategies.Checked) Then
            bResult = ImportStrategies(sInstallPath)
        End If
        If (bResult And chkPortfolio.Checked) Then
            bResult = ImportPortfolio(sInstallPath, bOldPortfolio)
        End If
        If (bResult And chkChartTemplates.Checked) Then
            bResult = ImportChartTemplates(sInstallPath)
        End If
        If (bResult And chkTradePlans.Checked) Then
            bResult = ImportTradePlans(sInstallPath)
        End If
        If (bResult And chkVBAScripts.Checked) Then
            bResult = ImportVBAScripts(sInstallPath)
        End If
        If (bResult And chkNotes.Checked) Then
            bResult = ImportChartNotes(sInstallPath)
        End If

        Finally
            ' Restores the cursor even when an import step throws. The exception then reaches
            ' cmdImport_Click.
            goMouse.Done()
        End Try
    End Sub

    ''' <summary>
    ''' Checks only three version names, newest first, and returns the install path of the first one
    ''' found. It returns an empty string when none is installed, which ImportCountryAndExchange
    ''' treats as the cue to write defaults.
    ''' </summary>
    Private Function GetLatestPriorProductPath() As String

        Dim sProduct As String = ""
        Dim sProductPath As String = ""

        If (InstalledVersion("VelmeVik50")) Then
            sProduct = "VelmeVik50"
        ElseIf (InstalledVersion("VelmeVik40")) Then
            sProduct = "VelmeVik40"
        ElseIf (InstalledVersion("VelmeVik30")) Then
            sProduct = "VelmeVik30"
        Else
            sProductPath = ""
        End If

        If (sProduct.Length > 0) Then
            sProductPath = modAppUtils.InstallPath(sProduct)
        End If

        Return sProductPath

    End Function

    ''' <summary>
    ''' The target is the VelmeVik.otd file in the application folder. A blank or whitespace-only
    ''' path writes hard-coded country and exchange values. Otherwise the two keys are copied from
    ''' the prior file's Options section, with CountrySymbolsDB passed along to the copy. This
    ''' method always returns True.
    ''' </summary>
    Private Function ImportCountryAndExchange(ByVal sPriorProductPath As String) As Boolean

        Dim oIni As CIni

        oIni = New CIni(modAppUtils.AppPath & "\VelmeVik.otd", "Ini")

        If (sPriorProductPath.Trim().Length = 0) Then
            oIni.SaveData("Options", "Default Country", "US")
            oIni.SaveData("Options", "Default Exchange Name", "NASDAQ")
        Else
            oIni.CopyCountryAndExchange(sPriorProductPath & "\VelmeVik.otd", "Options", "Default Country", "Default Exchange Name", "CountrySymbolsDB")
        End If

        oIni.Dispose()
        oIni = Nothing

        Return True

    End Function


    Private Function InstalledVersion(ByVal sProduct As String) As Boolean
        Return (modAppUtils.InstallPath(sProduct).Length > 0)
    End Function

    ''' <summary>
    ''' Copies the whole Data Settings section from the prior file into the current one.
    ''' UpdateDataProvider then rewrites provider entries through the same CIni object, so it must
    ''' run before Dispose.
    ''' </summary>
    Private Function ImportDataSettings(ByVal sPriorProductPath As String) As Boolean
        Dim oIni As CIni

        oIni = New CIni(modAppUtils.AppPath & "\VelmeVik.otd", "Ini")
        mbDataSettings = True

        oIni.CopySection(sPriorProductPath & "\VelmeVik.otd", "Data Settings", "Data Settings")
        UpdateDataProvider(oIni)

        oIni.Dispose()
        oIni = Nothing

        Return True
    End Function

    Private Function ImportProfiles(ByVal sPriorProductPath As String) As Boolean

        mbProfiles = True
        ' The "_" ignore prefix skips any .vtp file whose name starts with an underscore. The
        ' strategy, trade plan and chart template imports pass an empty prefix and take every file
        ' with the extension.
        Return CopyFiles(sPriorProductPath & "\Profiles", modAppUtils.AppPath & "\PROFILES", ".vtp", "_", TL("Confirm Profile Replace"), TL("The profile '%1' already exists."), TL("Would you like to overwrite the existing profile?"))

    End Function

    Private Function ImportStrategies(ByVal sPriorProductPath As String) As Boolean

        mbStrategies = True
        Return CopyFiles(sPriorProductPath & "\Strategies", modAppUtils.AppPath & "\Strategies", ".ots", "", TL("Confirm Strategy Replace"), TL("The strategy '%1' already exists."), TL("Would you like to overwrite the existing strategy?"))
    End Function

    Private Function ImportChartNotes(ByVal sPriorProductPath As String) As Boolean
        mbChartNotes = True

        Dim sOldNotes As String
        Dim sNewNotes As String

        ' This path uses forward slashes, unlike the other imports. The prior Notes.otd overwrites
        ' the current one without asking.
        sOldNotes = sPriorProductPath & "/Notes.otd"
        sNewNotes = modAppUtils.AppPath & "/Notes.otd"

        If Not File.Exists(sOldNotes) Then
            Log("File not found: " & sOldNotes)
            Return False
        End If

        File.Copy(sOldNotes, sNewNotes, True)

        Return True
    End Function

    Private Function ImportPortfolio(ByVal sPriorProductPath As String, ByVal bOldPortfolio As Boolean) As Boolean

        mbPortfolio = True

        Dim sSourcePath As String
        Dim sDestinationPath As String

        ' For the old layout, Portfoli\portfoli.otd is copied to Brokerage\portfoli.otd. Otherwise
        ' Brokerage\Brokerage.otd keeps the same relative path. Either way the existing file is
        ' overwritten.
        sSourcePath = sPriorProductPath & CStr(IIf(bOldPortfolio, "\Portfoli\portfoli.otd", "\Brokerage\Brokerage.otd"))
        sDestinationPath = modAppUtils.AppPath & CStr(IIf(bOldPortfolio, "\Brokerage\portfoli.otd", "\Brokerage\Brokerage.otd"))
        ' A prior install without a portfolio has nothing to import; the later steps still run.
        If Not File.Exists(sSourcePath) Then Return True
        ' Creates the Brokerage folder if it does not exist, because File.Copy does not create the
        ' target folder.
        Directory.CreateDirectory(modAppUtils.AppPath & "\Brokerage")
        System.IO.File.Copy(sSourcePath, sDestinationPath, True)

        If (bOldPortfolio) Then 'Also, copy over the VelmeVik.otd file for it has needed overwrites
            System.IO.File.Copy(sPriorProductPath & "\VelmeVik.otd", modAppUtils.AppPath & "\Brokerage\VelmeVik.otd", True)
        End If

        Return True

    End Function

    Private Function ImportTradePlans(ByVal sPriorProductPath As String) As Boolean

        mbTradePlans = True
        Return CopyFiles(sPriorProductPath & "\TradePlans", modAppUtils.AppPath & "\TradePlans", ".ott", "", TL("Confirm Trade Plan Replace"), TL("The trade plan '%1' already exists."), TL("Would you like to overwrite the existing trade plan?"))

    End Function

    Private Function ImportVBAScripts(ByVal sPriorProductPath As String) As Boolean

        Dim fiLog As System.IO.FileInfo
        Dim swLog As StreamWriter

        Dim colFiles As New SortedList
        Dim oFileNode As FileInfo

        ' The log goes in the application folder, is truncated on every call, and lists each
        ' script with its outcome.
        fiLog = New System.IO.FileInfo(modAppUtils.AppPath & "\" & VBA_IMPORT_LOG_FILE)
        mbVBAScripts = True

        If (fiLog.Exists) Then
            fiLog.Delete()
        End If

        swLog = fiLog.CreateText()

        Try
            ' Both passes share colFiles. A SortedList keyed on full path means files are copied
            ' in path order, with .txt and .vb files mixed together.
            GetVBAFiles(sPriorProductPath & "\VBA", ".txt", colFiles)
            GetVBAFiles(sPriorProductPath & "\VBA", ".vb", colFiles)

            If (colFiles.Count > 0) Then
                For Each oFileNode In colFiles.Values
                    Dim sDirectoryPath As String
                    Dim sTargetPath As String

                    ' The prior install path is replaced case-insensitively with the application
                    ' path, so each script keeps its relative folder under the new root. The
                    ' folder path and the file path are mapped the same way, so the created
                    ' directory matches the copy target.
                    sDirectoryPath = Replace(oFileNode.DirectoryName, sPriorProductPath, modAppUtils.AppPath & "\", 1, -1, CompareMethod.Text)
                    sTargetPath = Replace(oFileNode.FullName, sPriorProductPath, modAppUtils.AppPath & "\", 1, -1, CompareMethod.Text)
                    ' Existing scripts are never overwritten, only logged. This differs from
                    ' CopyFiles, which asks before replacing.
                    If (Not System.IO.File.Exists(sTargetPath)) Then

                        If (Not System.IO.Directory.Exists(sDirectoryPath)) Then
                            System.IO.Directory.CreateDirectory(sDirectoryPath)
                        End If

                        oFileNode.CopyTo(sTargetPath)
                        swLog.WriteLine(sTargetPath & TL(" - imported."))
                    Else
                        swLog.WriteLine(sTargetPath & TL(" - not imported; script already exists."))
                    End If

                Next
            End If

        Catch exc As Exception

            Throw exc

        Finally

            ' Closes the log even when a copy throws, so lines already written are flushed before
            ' the exception moves on.
            swLog.Close()

        End Try

        Return (True)

    End Function

    Private Function ImportChartTemplates(ByVal sPriorProductPath As String) As Boolean
        mbChartTemplates = True
        Return CopyFiles(sPriorProductPath & "\ChartTemplates", modAppUtils.AppPath & "\ChartTemplates", ".vtd", "", TL("Confirm Chart-Template Replace"), TL("The chart template '%1' already exists."), TL("Would you like to overwrite the existing chart template?"))
    End Function

    ''' <summary>
    ''' Copies top-level files whose extension matches case-insensitively, skipping names that start
    ''' with sIgnore when it is non-empty. Returns True when the source folder is missing. Returns
    ''' False only when the user cancels a replace prompt, which leaves files already copied in
    ''' place.
    ''' </summary>
    Private Function CopyFiles(ByVal sSourcePath As String, ByVal sDestinationPath As String, ByVal sExtension As String, ByVal sIgnore As String, ByVal sTitle As String, ByVal sQuestion As String, ByVal sAdditionalInfo As String) As Boolean

        Dim saFiles() As String
        Dim sTargetFile As String
        Dim sName As String
        Dim bConfirmReplace As Boolean
        Dim bAllowed As Boolean
        Dim bCancel As Boolean
        Dim nIndex As Integer
        Dim oDirectory As New DirectoryInfo(sSourcePath)
        Dim fConfirm As frmConfirmReplace

        ' Starts in prompt mode. If the dialog's GetValues sets this to False, every later file in
        ' the same folder is copied without asking, through the else branch, and overwrites any
        ' existing target.
        bConfirmReplace = True

        If (oDirectory.Exists) Then
            saFiles = Directory.GetFiles(sSourcePath)
            For nIndex = 0 To saFiles.Length - 1
                If ((StrComp(Path.GetExtension(saFiles(nIndex)), sExtension, CompareMethod.Text) = 0) AndAlso ((sIgnore.Length = 0) Or (Not (Path.GetFileName(saFiles(nIndex))).StartsWith(sIgnore)))) Then
                    sName = Path.GetFileName(saFiles(nIndex)).Trim()
                    ' Removes a space before the strategy extension. For example, "Trend .ots"
                    ' becomes "Trend" plus ".ots", giving "Trend.ots". The test needs the space at
                    ' index above 0, so a name that is only " .ots" is left unchanged.
                    If sName.IndexOf(" .ots") > 0 Then sName = Path.GetFileNameWithoutExtension(sName).Trim() & ".ots"
                    sTargetFile = sDestinationPath & "\" & sName
                    If (bConfirmReplace And System.IO.File.Exists(sTargetFile)) Then
                        bAllowed = True
                        fConfirm = New frmConfirmReplace
                        ' sQuestion holds a "%1" placeholder and is passed to TL with the file
                        ' name. The title and extra text are already translated by the caller.
                        fConfirm.Initialize(sTitle, TL(sQuestion, sName), sAdditionalInfo)
                        fConfirm.ShowDialog()
                        fConfirm.GetValues(bConfirmReplace, bAllowed, bCancel)
                        fConfirm.Dispose()
                        fConfirm = Nothing
                        If (bCancel) Then Return False
                    Else
                        bAllowed = True
                    End If
                    ' Copies with overwrite on. bAllowed can be False here only when the prompt
                    ' refused this one file.
                    If (bAllowed) Then System.IO.File.Copy(saFiles(nIndex), sTargetFile, True)
                End If
            Next
        End If

        Return (True)

    End Function

    ''' <summary>
    ''' Walks the tree depth-first, recursing into subfolders before collecting the current folder's
    ''' files. Any folder named "Temp" is skipped together with everything beneath it, whatever its
    ''' case. The Contains check keeps a file from being added twice, because SortedList.Add throws
    ''' on a duplicate key.
    ''' </summary>
    Private Sub GetVBAFiles(ByVal sSourcePath As String, ByVal sExtension As String, ByVal colFiles As SortedList)

        Dim aoDirectories() As DirectoryInfo
        Dim oDirectory As DirectoryInfo
        Dim oParentDir As New DirectoryInfo(sSourcePath)
        Dim aoFiles() As FileInfo
        Dim oFile As FileInfo
        Dim nOuterIndex As Integer
        Dim nInnerIndex As Integer

        'Exclude temp directories from search
        If (StrComp(oParentDir.Name, "Temp", CompareMethod.Text) = 0) Then Exit Sub

        aoDirectories = oParentDir.GetDirectories
        For nOuterIndex = 0 To aoDirectories.Length - 1
            oDirectory = aoDirectories(nOuterIndex)
            GetVBAFiles(oDirectory.FullName, sExtension, colFiles)
        Next

        aoFiles = oParentDir.GetFiles
        For nInnerIndex = 0 To aoFiles.Length - 1
            oFile = aoFiles(nInnerIndex)
            ' Version.txt is excluded by name, whatever its case.
            If (StrComp(oFile.Extension, sExtension, CompareMethod.Text) = 0 _
                And Not StrComp(oFile.Name, "Version.txt", CompareMethod.Text) = 0 _
                AndAlso Not colFiles.Contains(oFile.FullName)) Then
                colFiles.Add(oFile.FullName, oFile)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets every caption and tooltip through TL, so the visible text follows the current language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Text = TL("Import Settings")
        lblProduct.Text = TL("Import settings from:")
        chkDataSettings.Text = TL("Data Settings")
        chkProfiles.Text = TL("Profiles")
        chkStrategies.Text = TL("Strategies")
        chkPortfolio.Text = TL("Portfolio")
        chkChartTemplates.Text = TL("Chart Template")
        chkTradePlans.Text = TL("Trade Plans")
        chkVBAScripts.Text = TL("OmniScripts")
        cmdImport.Text = TL("&Import")
        cmdCancel.Text = TL("&Cancel")
        chkNotes.Text = TL("Chart Notes")

        ToolTip1.SetToolTip(Me.cmdImport, TL("Import the selected settings from a prior product."))
        ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel importing."))
        ToolTip1.SetToolTip(Me.cmbProduct, TL("Select the product to import settings from."))
        ToolTip1.SetToolTip(Me.chkDataSettings, TL("Import data settings from a prior product."))
        ToolTip1.SetToolTip(Me.chkStrategies, TL("Import strategies from a prior product."))
        ToolTip1.SetToolTip(Me.chkProfiles, TL("Import profiles from a prior product."))
        ToolTip1.SetToolTip(Me.chkPortfolio, TL("Import portfolio from a prior product."))
        ToolTip1.SetToolTip(Me.chkChartTemplates, TL("Import chart templates from a prior product."))
        ToolTip1.SetToolTip(Me.chkNotes, TL("Import chart notes"))

    End Sub

#End Region

    ''' <summary>
    ''' Reads four provider keys from the Data Settings section, treating a missing key as "None".
    ''' Any key holding the one provider name matched here, compared case-insensitively, is
    ''' rewritten to the replacement name. All other values are left unchanged.
    ''' </summary>
    Private Sub UpdateDataProvider(ByVal oIni As CIni)
        Dim saServiceList() As String
        Dim sProvider As String

        saServiceList = New String() {"cmbRealService", "cmbService", "Service_1", "Service_2"}

        For nReplace As Integer = 0 To saServiceList.Length - 1
            sProvider = oIni.LoadData("Data Settings", saServiceList(nReplace), "None")
            If StrComp(sProvider, "Quote.com", CompareMethod.Text) = 0 Then
                oIni.SaveData("Data Settings", saServiceList(nReplace), "DBC")
            End If
        Next

    End Sub


#End Region

#End Region

End Class
