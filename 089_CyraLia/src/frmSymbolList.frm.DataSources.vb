' Event handlers and helpers that fill a form's chain of pickers, from data source to country to
' list, and load the chosen list's symbols into an outline control. Choosing a data source swaps
' the shared moLoadSave and rebuilds the country combo. Choosing a country rebuilds the list combo
' and mcolListToFile, which maps each list name to the file it came from. DisplaySourceList then
' resolves that name to a table and fills the outline through InitializeTree. Lookup and open
' calls go through DAO, and the last selected list is saved to and restored from the ini file.
Option Strict On

Imports VelnoMex
Imports ZenveLor
Imports System.Math
Imports VTUIControls110
Imports VTProcess110
Imports dao
Imports ADODB
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form

    Private Sub cmdEditPaths_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditPaths.Click
        Dim sSel As String
        Dim lIndex As Integer
        Dim vRet As DialogResult

        Dim oForm As frmEditPaths
        Dim vDisplayName As String
        Dim sNativeInfo As String = String.Empty

        ' The When filter runs before the stack unwinds, so FilterNativeException can write native
        ' details into sNativeInfo before LogError uses them. If the filter returns False, the
        ' exception is not caught here and keeps propagating.
        Try
            oForm = New frmEditPaths
            ' Initialize gets the current vendor and list text and returns a display name. An
            ' empty result later skips restoring the selection.
            vDisplayName = oForm.Initialize(moLoadSave.VendorName, cmbList.Text)
            vRet = oForm.ShowDialog()

            If vRet = Windows.Forms.DialogResult.OK Then
            End If

            ' The lists are reloaded whatever the dialog result was, so the combo shows any paths
            ' changed in the dialog. The old text is saved first because GetListsForCountry clears
            ' cmbList.
            sSel = cmbList.Text
            GetListsForCountry(cmbCountry.Text)

            ' The saved text is matched again ignoring case. If it is no longer listed, the
            ' selection GetListsForCountry made stays in place.
            If Len(vDisplayName) > 0 Then
                For lIndex = 0 To cmbList.Items.Count - 1
                    If StrComp(sSel, CStr(cmbList.Items(lIndex)), vbTextCompare) = 0 Then
                        cmbList.SelectedIndex = lIndex
                        Exit Sub
                    End If
                Next
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub cmdSetDataSource_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetDataSource.Click
        Dim sNativeInfo As String = String.Empty

        Try
            Dim pt As Point

            ' The menu takes client coordinates, so the screen cursor position is converted
            ' relative to this form.
            pt = PointToClient(Windows.Forms.Cursor.Position)
            mnuPopupDataSources.Show(Me, pt.X, pt.Y)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub cmbDataSource_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbDataSource.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty

        Try
            GetCountriesForDataSource((cmbDataSource.Text))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub


    Private Sub cmbCountry_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbCountry.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty

        Try
            GetListsForCountry(cmbCountry.Text)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub InitializeDataSourceList(ByVal sInitialDataSource As String)
        Dim lIndex As Integer
        Dim lMenu As Integer
        Dim oMenus As CMenuItem
        Dim sMenu As String
        Dim oLoadSave As INSLoadSave

        ' Both the combo and the popup menu are rebuilt from nothing on each call.
        oMenus = New CMenuItem
        cmbDataSource.Items.Clear()

        'Add Menu items for each data source that is not directory based
        oMenus.Initialize("DataSourceMenu", "DataSource", False)
        ' The first entry is the display name for Dalriza. The loop skips Dalriza so it is not
        ' listed twice, and index 0 is the fallback selection.
        cmbDataSource.Items.Add(msDisplayDataSource)
        ' lMenu starts at 0, so menu keys run DataSource0, DataSource1, and so on with no gaps.
        ' For example, with sources {"Dalriza", "OmniData", X} where X is directory based, the
        ' combo gets the display name, the OmniData display name and X, but the menu gets only
        ' DataSource0 and DataSource1.
        oMenus.AddItem(msDisplayDataSource, "DataSource" & CStr(lMenu), False)
        lMenu = lMenu + 1

        For lIndex = 0 To maColAllLoadSave.Length - 1
            'OTNote: this is really a data source.
            '        In many cases the data source is the same as the LoadSave name
            sMenu = maColAllLoadSave(lIndex)
            'need to exclude because of VolRegime/KpiCache and because it's irrelevant.
            If String.Compare(sMenu, "Dalriza", True) = 0 Then
                Continue For
            End If

            ' The load-save object is fetched only to test DirectoryBased. The combo entry itself
            ' uses the display name.
            oLoadSave = goOTProcessCallback.GetLoadSave((sMenu), AppPath)

            sMenu = GetDisplayDataSource(sMenu, True)
            cmbDataSource.Items.Add(sMenu)

            ' Every source goes into the combo, but only sources that are not directory based get
            ' a popup menu entry.
            If oLoadSave.DirectoryBased = False Then
                oMenus.AddItem(sMenu, "DataSource" & CStr(lMenu), False)
                lMenu = lMenu + 1
            End If
        Next

        mnuPopupDataSources.Initialize(oMenus)

        ' cmbDataSource was cleared above, so setting any index changes the selection and raises
        ' cmbDataSource_SelectedIndexChanged. That handler loads the countries, which in turn load
        ' the lists.
        For lIndex = 0 To cmbDataSource.Items.Count - 1
            If StrComp(CStr(cmbDataSource.Items(lIndex)), sInitialDataSource, vbTextCompare) = 0 Then
                cmbDataSource.SelectedIndex = lIndex
                Exit Sub
            End If
        Next

        cmbDataSource.SelectedIndex = 0

    End Sub
    ''' <summary>
    ''' Maps Dalriza and OmniData to their display names in both directions, ignoring case. Any
    ''' other name is returned unchanged.
    ''' </summary>
    Private Function GetDisplayDataSource(ByVal sDataSource As String, ByVal bTODisplayName As Boolean) As String

        If bTODisplayName = True Then
            If StrComp(sDataSource, "Dalriza", vbTextCompare) = 0 Then
                Return msDisplayDataSource
            ElseIf StrComp(sDataSource, "OmniData", vbTextCompare) = 0 Then
                Return msDisplayOmniDataEODSource
            End If
        Else
            If StrComp(sDataSource, msDisplayDataSource, vbTextCompare) = 0 Then
                Return "Dalriza"
            ElseIf StrComp(sDataSource, msDisplayOmniDataEODSource, vbTextCompare) = 0 Then
                Return "OmniData"
            End If
        End If

        Return sDataSource

    End Function
    Private Sub GetCountriesForDataSource(ByVal sDataSource As String)
        Dim sCountryCode As String

        ' The combo holds display names, but GetLoadSave needs the internal source name, so the
        ' name is mapped back first.
        sDataSource = GetDisplayDataSource(sDataSource, False)

        moLoadSave = goOTProcessCallback.GetLoadSave(sDataSource, AppPath)
        ' msDataSource is what InitializeTree checks when deciding whether to record group
        ' positions.
        msDataSource = moLoadSave.VendorName

        If moLoadSave.DirectoryBased = True Then
            lblList.Text = TL("Directory:")
        Else
            lblList.Text = TL("List:")
        End If

        'allow symbol adds into RealTime watchlist only at the moment
        cmdAddAll.Enabled = (StrComp(moLoadSave.VendorName, "Dalriza", vbTextCompare) = 0)

        ' Only directory-based sources have paths to edit, so the button is shown only for them.
        cmdEditPaths.Visible = moLoadSave.DirectoryBased

        ' The starting country comes from the ini key CountryEditList, with "US" as the default.
        sCountryCode = goGlobals.goIni.LoadData("General", "CountryEditList", "US")
        InitializeCountryList(sCountryCode)

    End Sub

    Private Sub InitializeCountryList(ByVal sInitialCountryCode As String)
        Dim lIndex As Integer
        Dim sDirectory As String

        cmbCountry.Items.Clear()

        If StrComp(moLoadSave.VendorName, "Dalriza", vbTextCompare) = 0 Then
            cmbCountry.Enabled = True

            ' Dir with the Directory attribute also returns plain files, so each name is tested
            ' again with Directory.Exists. Only two-character names are kept as country folders.
            sDirectory = Dir(AppPath & "\Lists\", FileAttribute.Directory)
            Do Until Len(sDirectory) <= 0
                ' Not binds tighter than And, so each test is negated on its own before the
                ' results are combined.
                If Not sDirectory = "." And Not sDirectory = ".." And Len(sDirectory) = 2 Then
                    If System.IO.Directory.Exists(AppPath & "\Lists\" & sDirectory) Then
                        cmbCountry.Items.Add(sDirectory)
                    End If
                End If
                sDirectory = Dir()
            Loop

            'Set the combo list with the default country from the system ini file
            For lIndex = 0 To cmbCountry.Items.Count - 1
                If StrComp(CStr(cmbCountry.Items(lIndex)), sInitialCountryCode, vbTextCompare) = 0 Then
                    cmbCountry.SelectedIndex = lIndex
                    Exit Sub
                End If
            Next
            ' If the ini country has no folder, the text is set to "US" directly instead of
            ' picking an index.
            cmbCountry.Text = "US"
        Else
            ' Other sources get a single fixed "US" entry and the combo is disabled. Clear left
            ' the index at -1, so setting 0 changes the selection and raises
            ' cmbCountry_SelectedIndexChanged, which loads the lists.
            mnDisplayType = CType(0, enuSymbolType)
            cmbCountry.Items.Add("US")
            cmbCountry.SelectedIndex = 0
            cmbCountry.Enabled = False
        End If
    End Sub

    Private Sub GetListsForCountry(ByVal sCountryCode As String)
        Dim maListName() As String
        Dim sWatchList As String
        Dim sList As String
        Dim lNumLists As Integer
        Dim lIndex As Integer
        Dim sDirName As String
        Dim oListNames As New SortedList(System.StringComparer.CurrentCultureIgnoreCase)

        ' Every path out of this method calls goMouse.Done to balance this Busy call, including
        ' the early exit once the saved list is found.
        goMouse.Busy()

        cmbList.Items.Clear()
        otlSource.Clear()
        ' The map is rebuilt with a case-insensitive comparer on each reload, so old file mappings
        ' never outlive the country they came from.
        mcolListToFile = New SortedList(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)

        ' DataSourceSelList is the list name DisplaySourceList saves for the Dalriza source. It is
        ' tried first when choosing the selection below.
        sWatchList = goGlobals.goIni.LoadData("General", "DataSourceSelList", "")

        If moLoadSave.VendorName = "Dalriza" Then
            ' Every file in the country folder is passed on, and AddListToSourceLists keeps only
            ' profile and .vtd files. The path is passed with a trailing backslash because the
            ' stored file path joins folder and file name directly.
            sList = Dir(AppPath & "\Lists\" & sCountryCode & "\", vbNormal)
            Do Until Len(sList) <= 0
                AddListToSourceLists((AppPath & "\Lists\" & sCountryCode & "\"), sList, False)
                sList = Dir()
            Loop

        ElseIf moLoadSave.DirectoryBased = True Then
            ' Directory-based sources keep their folders in their own ini section as
            ' NumDirectories plus Dir_0 to Dir_(n-1). A count of 0 adds nothing.
            lNumLists = goGlobals.goIni.LoadData(moLoadSave.VendorName, "NumDirectories", 0)
            For lIndex = 0 To lNumLists - 1
                sDirName = goGlobals.goIni.LoadData(moLoadSave.VendorName, "Dir_" & CStr(lIndex), "")
                ' The case-insensitive SortedList drops repeats and sorts the names, so
                ' Dir_0="C:\A" and Dir_1="c:\a" give one entry.
                If Len(sDirName) > 0 And Not oListNames.ContainsKey(sDirName) Then
                    oListNames.Add(sDirName, Nothing)
                End If
            Next
            For lIndex = 0 To oListNames.Count - 1
                cmbList.Items.Add(oListNames.GetKey(lIndex))
            Next


        Else
            ' -1 as the symbol type asks the load-save object for its lists without filtering by
            ' type. lNumLists says how many entries of maListName to read.
            moLoadSave.GetLists(CType(-1, enuSymbolType), lNumLists, maListName)
            For lIndex = 0 To lNumLists - 1
                cmbList.Items.Add(maListName(lIndex))
            Next

            If String.Compare(moLoadSave.VendorName, "OmniData", True) = 0 Then
                sList = Dir(AppPath & "\Lists\" & sCountryCode & "\", vbNormal)
                Do Until Len(sList) <= 0
                    ' List files from the country folder are added on top of the vendor's own
                    ' lists, except any file whose name contains SYMBOLS32.VTD, checked in upper
                    ' case.
                    If Not sList.ToUpper.Contains("SYMBOLS32.VTD") Then
                        AddListToSourceLists(AppPath & "\Lists\" & sCountryCode & "\", sList, False)
                    End If
                    sList = Dir()
                Loop
            End If
        End If

        If cmbList.Items.Count > 0 Then
            For lIndex = 0 To cmbList.Items.Count - 1
                If StrComp(CStr(cmbList.Items(lIndex)), sWatchList, vbTextCompare) = 0 Then
                    cmbList.SelectedIndex = lIndex
                    goMouse.Done()
                    Exit Sub
                End If
            Next
            ' If the saved name is not found, the first list is selected. An empty combo keeps no
            ' selection.
            cmbList.SelectedIndex = 0
        End If
        goMouse.Done()

    End Sub

    Private Sub AddListToSourceLists(ByVal sPath As String, ByVal sFile As String, ByVal bProfile As Boolean)
        Dim sFullFileName As String
        Dim oRS As dao.Recordset
        Dim sName As String

        ' sFullFileName is used only to read the extension and open the database. The map stores
        ' sPath & sFile.
        sFullFileName = sPath & "\" & sFile

        If StrComp(Path.GetExtension(sFullFileName), (PROFILE_EXT), vbTextCompare) = 0 Or StrComp(Path.GetExtension(sFullFileName), ".vtd", vbTextCompare) = 0 Then
            ' Whenever a name is already in the combo, it is skipped, so the first file that
            ' supplies a name keeps its mapping.
            If bProfile = True Then
                sName = "Profile: " & sFile
                If cmbList.Items.Contains(sName) = False Then
                    cmbList.Items.Add(sName)
                    mcolListToFile.Add(sName, sPath & sFile)
                End If

            ElseIf StrComp(Path.GetExtension(sFullFileName), (PROFILE_EXT), vbTextCompare) = 0 Then
                ' A profile file not flagged as a profile is listed under its file name without
                ' the extension.
                sName = Path.GetFileNameWithoutExtension(sFullFileName)
                If cmbList.Items.Contains(sName) = False Then
                    cmbList.Items.Add(sName)
                    mcolListToFile.Add(sName, sPath & sFile)
                End If

            Else
                ' The previous list database is closed before another is opened, unless it is the
                ' shared global symbols database. The newly opened one stays in mdbListSymbols
                ' after this method returns.
                If mdbListSymbols IsNot Nothing AndAlso mdbListSymbols IsNot goGlobals.gdbSymbols Then mdbListSymbols.Close()
                mdbListSymbols = goDBEngine.OpenDatabase(sFullFileName)
                ' A .vtd file can hold many lists. Each DisplayName row becomes a combo entry, and
                ' all of them map to this same file.
                Dim sQuery As String = "SELECT * FROM Lists ORDER By DisplayName"
                oRS = mdbListSymbols.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenDynaset)
                Do Until oRS.EOF = True
                    sName = CStr(oRS.Fields("DisplayName").Value)
                    'Do not add GXTrader to list
                    If String.Compare(sName, "GXTrader", True) <> 0 Then
                        If cmbList.Items.Contains(sName) = False Then
                            cmbList.Items.Add(sName)
                            mcolListToFile.Add(sName, sPath & sFile)
                        End If
                    End If
                    oRS.MoveNext()
                Loop
                oRS.Close()

                ' "GXTrader" is skipped while reading the table and added after the loop only for
                ' authorized users, so it always comes after the sorted rows.
                If goSecurity.AuthorizedGXTrader() Then
                    'Add on GXTrader
                    sName = "GXTrader"
                    If cmbList.Items.Contains(sName) = False Then
                        cmbList.Items.Add(sName)
                        mcolListToFile.Add(sName, sPath & sFile)
                    End If
                End If
            End If
        End If
    End Sub

    'This adds symbol name under the display name of list instead of filename

    Private Sub DisplaySourceList()
        ' Fills otlSource for the list named in cmbList. For the Dalriza source it also sets the
        ' edit buttons by symbol type and saves the choice to the ini file.
        Dim sDBPath As String
        Dim sTable As String

        ToolTip1.SetToolTip(cmbList, cmbList.Text)

        goMouse.Busy()
        'Default setting
        cmdAddAll.Enabled = True
        EnableEditSourceList(False)
        If StrComp(moLoadSave.VendorName, "Dalriza", vbTextCompare) = 0 Then
            msDataPath = ""

            ' For Dalriza the selected name must be a key of mcolListToFile, or Item throws.
            sDBPath = mcolListToFile.Item(cmbList.Text)
            ' The table name is looked up by display name in the list file. An empty result leaves
            ' the outline as it was.
            sTable = ConvertListToTableName(sDBPath, cmbList.Text)

            mnDisplayType = GetSymbolTypeFromDisplayName(False)

            If Len(sTable) > 0 Then
                InitializeTree(sDBPath, sTable, (String.Compare(cmbList.Text, "GXTrader", True) = 0), otlSource)
            End If

            ' Commodity and forex-base lists can be edited but not added in bulk, and the
            ' "GXTrader" list also blocks adding and removing. Stock, index, future, fund and
            ' forex lists can be edited. Any other type keeps the edit buttons off from the
            ' default above.
            Select Case mnDisplayType
                Case enuSymbolType.enuSymbolTypeCommodity, enuSymbolType.enuSymbolTypeForexBase
                    cmdAddAll.Enabled = False
                    EnableEditSourceList(True)

                    If String.Compare(cmbList.Text, "GXTrader", True) = 0 Then
                        cmdAddListSymbol.Enabled = False
                        cmdRemoveListSym.Enabled = False
                    End If

                Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeForex
                    EnableEditSourceList(True)
            End Select

            ' Only the Dalriza source saves its choice, which GetListsForCountry reads back as
            ' DataSourceSelList.
            goGlobals.goIni.SaveData("General", "DataSourceSelList", cmbList.Text.Trim)

            InitPopupAddButton(mnDisplayType)
        Else
            EnableEditSourceList(False)

            ' For directory-based sources the list entry is itself a folder path, so it becomes
            ' msDataPath.
            If moLoadSave.DirectoryBased Then
                msDataPath = cmbList.Text
            Else
                msDataPath = ""
            End If

            ' Names that came from files, such as OmniData list files, are loaded from their
            ' table. All other names are passed to InitializeTreeByDataSource to be resolved by
            ' the source.
            If mcolListToFile.ContainsKey(cmbList.Text) Then
                sDBPath = mcolListToFile.Item(cmbList.Text)
                sTable = ConvertListToTableName(sDBPath, cmbList.Text)

                mnDisplayType = GetSymbolTypeFromDisplayName(False)

                If Len(sTable) > 0 Then
                    InitializeTree(sDBPath, sTable, False, otlSource)
                End If
            Else
                InitializeTreeByDataSource(cmbList.Text, otlSource)
            End If
        End If
        goMouse.Done()
    End Sub 'Display the selection from the Source list

    Private Sub EnableEditSourceList(ByVal bFlag As Boolean)
        Me.cmdAddListSymbol.Enabled = bFlag
        Me.cmdRemoveListSym.Enabled = bFlag
        Me.cmdEditListSymbol.Enabled = bFlag
    End Sub

    Private Function ConvertListToTableName(ByVal sDBPath As String, ByVal sList As String) As String
        Dim sQuery As String
        Dim oRS As dao.Recordset
        Dim odb As dao.Database
        Dim oQuery As dao.QueryDef

        ' If the file is missing, no Return is reached and the function gives Nothing. Callers
        ' read that as empty through Len.
        If Len(Dir(sDBPath, vbNormal)) > 0 And Len(sDBPath) > 0 Then
            ' When the last four characters of the path equal PROFILE_EXT, the file is a profile
            ' and "FocusList" is returned without opening it.
            If StrComp(Strings.Right(sDBPath, 4), PROFILE_EXT, vbTextCompare) = 0 Then
                Return "FocusList"
            End If

            odb = goDBEngine.OpenDatabase(sDBPath)
            ' The display name is bound as a query parameter rather than pasted into the SQL, so
            ' quotes inside list names do not break the query.
            sQuery = "PARAMETERS [pDisplayName] Text; SELECT * FROM Lists WHERE DisplayName=[pDisplayName]"
            oQuery = odb.CreateQueryDef("", sQuery)
            oQuery.Parameters("pDisplayName").Value = sList
            oRS = oQuery.OpenRecordset(dao.RecordsetTypeEnum.dbOpenDynaset)
            Dim sTableName As String
            ' If no row matches, an empty string is returned, and DisplaySourceList then skips
            ' loading the outline.
            If Not oRS.EOF Then
                sTableName = CStr(oRS.Fields("TableName").Value)
            Else
                sTableName = ""
            End If
            oRS.Close()
            odb.Close()
            Return sTableName
        End If
    End Function

    Public Sub InitializeTree(ByVal sPath As String, ByVal sTable As String, ByVal bGXTrader As Boolean, ByVal oOutline As AxMSOutl.AxOutline)
        Dim sNVIndustry As String
        Dim sLastNVIndustry As String
        Dim sGroup As String
        Dim sQuery As String
        Dim oRs As dao.Recordset
        Dim sSymbol As String
        Dim lNumNVIndustries As Integer
        Dim bIsSourceOutline As Boolean
        Dim bAddGroupToSouceList As Boolean
        Dim bIsOneGroup As Boolean
        Dim lIndex As Integer

        Dim lNumRecords As Integer
        Dim lNumSymbols As Integer
        Dim nSymbolType As enuSymbolType
        Dim oDB As dao.Database
        Dim sNativeInfo As String = String.Empty

        goMouse.Busy()

        Try
            ' Checking which outline was passed decides both whether group positions may be
            ' recorded and whether rows show the name column.
            If oOutline Is otlSource Then
                bIsSourceOutline = True
            End If


            ' Group positions are collected only for the source outline of the Dalriza source, and
            ' only when a specific symbol type is shown (not 0 or -1).
            If bIsSourceOutline = True AndAlso StrComp(msDataSource, "Dalriza", vbTextCompare) = 0 AndAlso Me.mnDisplayType <> CType(0, enuSymbolType) AndAlso Me.mnDisplayType <> CType(-1, enuSymbolType) Then
                bAddGroupToSouceList = True
                moSourceGroupList.Clear()
            End If

            'if this is coming out as null fails to register that this is the "Recently Viewed" Search so set to Symbol Name default
            If sTable.StartsWith("FocusList", StringComparison.CurrentCultureIgnoreCase) = True Then
                ' FocusList tables are always grouped by NVIndustry like plain symbols, whatever
                ' the current display type is.
                nSymbolType = CType(-1, enuSymbolType)
            Else
                nSymbolType = GetSymbolTypeFromDisplayName(True)
            End If

            ' The profile database is shared and stays open. The Finally block runs the same path
            ' comparison so it closes only a database opened here.
            If StrComp(msProfilePath, sPath, vbTextCompare) = 0 Then
                oDB = goGlobals.gdbProfile
            Else
                oDB = goDBEngine.OpenDatabase(sPath)
            End If

            ' Each branch first counts distinct groups and then builds a main query that aliases
            ' its columns to Symbol and NVIndustry, so the loop reads the same fields for every
            ' type.
            If nSymbolType = CType(-1, enuSymbolType) Then 'symbol
                sQuery = "SELECT NVIndustry as NumGroups FROM [" & sTable & "] group by NVIndustry"
                oRs = oDB.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenDynaset)
                ' A DAO dynaset's RecordCount counts only rows visited so far, so MoveLast is
                ' needed for the full group count.
                If Not oRs.EOF Then oRs.MoveLast()
                lNumNVIndustries = oRs.RecordCount
                oRs.Close()
                sQuery = "SELECT * FROM [" & sTable & "] ORDER BY NVIndustry ASC, Symbol ASC, Exchange ASC"
            ElseIf nSymbolType = enuSymbolType.enuSymbolTypeCommodity Then
                sQuery = "SELECT ComGroup as NumGroups FROM [" & sTable & "] WHERE CommoditySubType= " & CInt(nSymbolType)
                If bGXTrader = True Then
                    sQuery = sQuery & " AND [Tag] = 'GX'"
                End If
                sQuery = sQuery & " group by ComGroup"
                oRs = oDB.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenDynaset)
                If Not oRs.EOF Then oRs.MoveLast()
                lNumNVIndustries = oRs.RecordCount
                oRs.Close()
                sQuery = "SELECT Commodity As Symbol, ComGroup As NVIndustry, * FROM [" & sTable & "] WHERE CommoditySubType = " & CInt(nSymbolType)
                If bGXTrader = True Then
                    sQuery = sQuery & " AND [Tag] = 'GX'"
                End If
                sQuery = sQuery & "  ORDER BY ComGroup ASC, Commodity ASC, Exchange ASC"
            ElseIf nSymbolType = enuSymbolType.enuSymbolTypeForexBase Then
                ' Forex base rows are grouped by the first three characters of Commodity, so
                ' "EURUSD" falls under "EUR".
                sQuery = "SELECT LEFT(Commodity,3) FROM [" & sTable & "] WHERE CommoditySubType = " & CInt(nSymbolType) & " GROUP BY LEFT(Commodity,3)"
                oRs = oDB.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenDynaset)
                If Not oRs.EOF Then oRs.MoveLast()
                lNumNVIndustries = oRs.RecordCount
                oRs.Close()

                sQuery = "SELECT Commodity As Symbol, LEFT(Commodity,3) As NVIndustry, * FROM [" & sTable & "] WHERE CommoditySubType = " & CInt(nSymbolType) & "  ORDER BY LEFT(Commodity,3) ASC, Commodity ASC, Exchange ASC"
            ElseIf nSymbolType = enuSymbolType.enuSymbolTypeForex OrElse nSymbolType = enuSymbolType.enuSymbolTypeFuture Then
                sQuery = "SELECT NVIndustry as NumGroups FROM [" & sTable & "] WHERE FutureSubType=" & CInt(nSymbolType) & "  group by NVIndustry"
                oRs = oDB.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenDynaset)
                If Not oRs.EOF Then oRs.MoveLast()
                lNumNVIndustries = oRs.RecordCount
                oRs.Close()
                sQuery = "SELECT * FROM [" & sTable & "] WHERE FutureSubType=" & CInt(nSymbolType) & "  ORDER BY NVIndustry ASC, symbol ASC, Exchange ASC"

            End If

            oRs = Nothing
            oRs = oDB.OpenRecordset(sQuery, dao.RecordsetTypeEnum.dbOpenDynaset)
            ' MoveLast fills RecordCount, and MoveFirst goes back to the start for the loop.
            If Not oRs.EOF Then
                oRs.MoveLast()
                oRs.MoveFirst()
            End If
            lNumRecords = oRs.RecordCount

            oOutline.Clear()

            'OT85 - don't add group name
            '        which is "CommInter" because they don't want to see symbols organized by interval.

            If lNumNVIndustries = 1 AndAlso CStr(oRs.Fields("NVIndustry").Value).Length = 0 Then
                'OT85 - I removed the code that adds the industry and instead just skip
                '       the processing of the industry, but include all the records.
                '       This is easier then removing the code below - excluding all symbols from the 
                '       list rather then just disable the group processing
                bIsOneGroup = True
            End If

            ' lNumSymbols counts group headers as well as symbols, so the outline stops at 16000
            ' items in total.
            Do While Not oRs.EOF And lNumSymbols < 16000
                ' The stored group name is used when there are several groups, or one named group
                ' with fewer than 1000 records. Otherwise rows are bucketed by one letter of the
                ' symbol. For example, 2000 records all in "Tech" are grouped by first letter, and
                ' index symbols use their second character, so "XABC" goes under "A".
                If lNumNVIndustries > 1 Or (lNumRecords < 1000 AndAlso lNumNVIndustries = 1 AndAlso CStr(oRs.Fields("NVIndustry").Value).Length > 0) Then
                    sNVIndustry = CStr(oRs.Fields("NVIndustry").Value)
                ElseIf Me.mnDisplayType = enuSymbolType.enuSymbolTypeIndex Then
                    sNVIndustry = Mid(CStr(oRs.Fields("Symbol").Value), 2, 1)
                Else
                    sNVIndustry = Strings.Left(CStr(oRs.Fields("Symbol").Value), 1)
                End If

                ' An empty group name would give a header with no text, so it is replaced by a
                ' translated "Misc Group".
                If Len(sNVIndustry) = 0 Then
                    sNVIndustry = TL("Misc Group")
                End If

                ' The query is sorted by group, so a header is added only when the key changes,
                ' ignoring case. sLastNVIndustry starts as Nothing, which StrComp treats as empty,
                ' and the key is never empty here, so the first row always adds a header.
                If StrComp(sLastNVIndustry, sNVIndustry, vbTextCompare) <> 0 Then
                    sGroup = sNVIndustry
                    lNumSymbols = lNumSymbols + 1
                    oOutline.AddItem(sGroup)
                    oOutline.Indent(CShort(oOutline.ListCount - 1)) = 1
                    ' Each trimmed group name maps to the outline index of its first header, so a
                    ' repeated name keeps its first position.
                    If bAddGroupToSouceList AndAlso Not moSourceGroupList.ContainsKey(sGroup.Trim) Then
                        moSourceGroupList.Add(sGroup.Trim, CShort(oOutline.ListCount - 1))
                    End If
                    sLastNVIndustry = sNVIndustry
                End If

                lNumSymbols = lNumSymbols + 1
                sSymbol = CStr(oRs.Fields("Symbol").Value).Trim

                ' The source outline shows the symbol padded to 10 characters, then a tab and the
                ' name. Other outlines show only the symbol.
                If oOutline Is otlSource Then
                    oOutline.AddItem(String.Format("{0, -10}", sSymbol) & vbTab & CStr(oRs.Fields("Name").Value).Trim)
                Else
                    oOutline.AddItem(sSymbol)
                End If

                oOutline.Indent(CShort(oOutline.ListCount - 1)) = 2
                oRs.MoveNext()
            Loop

            'List open
            If lNumNVIndustries = 1 AndAlso lNumSymbols < 1000 AndAlso Not bIsOneGroup Then
                ' Groups are expanded only for a single named group with fewer than 1000 items.
                ' Letter buckets and the empty-name case stay collapsed.
                For lIndex = 0 To oOutline.ListCount - 1
                    oOutline.Expand(CShort(lIndex)) = True
                Next
            End If

            If oOutline.ListCount > 0 Then
                oOutline.ListIndex = 0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            ' Cleanup runs on success and after a logged error alike, and always ends with
            ' goMouse.Done to balance the Busy call above.
            If oRs IsNot Nothing Then oRs.Close()
            If oDB IsNot Nothing AndAlso StrComp(msProfilePath, sPath, vbTextCompare) <> 0 Then oDB.Close()
            goMouse.Done()
        End Try

    End Sub

End Class
