' Implements the menu, toolbar, symbol-box and timer side of IVTMDIMainUI for the main MDI form,
' so code that holds only the interface can drive the UI without touching the controls. Most
' members are one-line properties that forward to a control's Visible, Checked, Text, Enabled or
' Interval. The larger routines rebuild dynamic menus from the INI file and from folders under
' AppPath(): the recent-file list between two File-menu separators, manuals, import lists,
' installed products, clock profiles and test ProgIDs. GetMenuBounds locates those separators for
' both UpdateRecentFileList and EnableMenus. UpdateMenuStatus turns feature flags into menu and
' toolbar visibility, keeps the flags in form fields, and calls InitializeManuals again when the
' edition flag changes.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTProcess110
Imports VelnoMex
Imports System.IO
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class mdiMain
	Inherits frmDirectX


    ''' <summary>
    ''' Interface wrapper: reading or writing this property reads or writes the Import Data item's
    ''' Visible flag directly, with no state of its own. The properties below follow the same
    ''' pattern for other controls.
    ''' </summary>
    Private Property mnuFileImportDataVisible() As Boolean Implements IVTMDIMainUI.mnuFileImportDataVisible
        Get
            Return mnuFileImportData.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuFileImportData.Visible = Value
        End Set
    End Property

    Private Property mnuViewBrokerageChecked() As Boolean Implements IVTMDIMainUI.mnuViewBrokerageChecked
        Get
            Return mnuViewBrokerage.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewBrokerage.Checked = Value
        End Set
    End Property

    Private Property mnuViewPositionsChecked() As Boolean Implements IVTMDIMainUI.mnuViewPositionsChecked
        Get
            Return mnuViewPositions.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewPositions.Checked = Value
        End Set
    End Property

    Private Property mnuViewTradeThrottleVisible() As Boolean Implements IVTMDIMainUI.mnuViewTradeThrottleVisible
        Get
            Return mnuViewTradeThrottle.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuViewTradeThrottle.Visible = Value
        End Set
    End Property

    Private Property mnuViewPrivoTraVisible() As Boolean Implements IVTMDIMainUI.mnuViewPrivoTraVisible
        Get
            Return mnuViewPrivoTra.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuViewPrivoTra.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' The caption is the menu item's Text, so any '&amp;' placed in the value becomes the item's
    ''' access-key marker.
    ''' </summary>
    Private Property mnuToolsInitializeDatafeedCaption() As String Implements IVTMDIMainUI.mnuToolsInitializeDatafeedCaption
        Get
            Return mnuToolsInitializeDatafeed.Text
        End Get
        Set(ByVal Value As String)
            mnuToolsInitializeDatafeed.Text = Value
        End Set
    End Property

    Private Property mnuViewChartsChecked() As Boolean Implements IVTMDIMainUI.mnuViewChartsChecked
        Get
            Return mnuViewCharts.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewCharts.Checked = Value
        End Set
    End Property

    Private Property mnuViewListChecked() As Boolean Implements IVTMDIMainUI.mnuViewListChecked
        Get
            Return mnuViewList.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewList.Checked = Value
        End Set
    End Property

    Private Property mnuViewList2Checked() As Boolean Implements IVTMDIMainUI.mnuViewList2Checked
        Get
            Return mnuViewList2.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewList2.Checked = Value
        End Set
    End Property

    Private Property mnuViewPlaybackFeatureChecked() As Boolean Implements IVTMDIMainUI.mnuViewPlaybackFeatureChecked
        Get
            Return mnuViewPlaybackFeature.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewPlaybackFeature.Checked = Value
        End Set
    End Property

    Private Property mnuViewPatternsFeatureChecked() As Boolean Implements IVTMDIMainUI.mnuViewPatternsFeatureChecked
        Get
            Return mnuViewPatternsFeature.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuViewPatternsFeature.Checked = Value
        End Set
    End Property

    Private Property mnuTestLocaleResetToEnglishChecked() As Boolean Implements IVTMDIMainUI.mnuTestLocaleResetToEnglishChecked
        Get
            Return mnuTestLocaleResetToEnglish.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuTestLocaleResetToEnglish.Checked = Value
        End Set
    End Property

    Private Property mnuTestLocaleSetToInternationalChecked() As Boolean Implements IVTMDIMainUI.mnuTestLocaleSetToInternationalChecked
        Get
            Return mnuTestLocaleSetToInternational.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuTestLocaleSetToInternational.Checked = Value
        End Set
    End Property

    Private Property txtSymbolText() As String Implements IVTMDIMainUI.txtSymbolText
        Get
            Return txtSymbol.Text
        End Get
        Set(ByVal Value As String)
            txtSymbol.Text = Value
        End Set
    End Property

    Private Property txtSymbolVisible() As Boolean Implements IVTMDIMainUI.txtSymbolVisible
        Get
            Return txtSymbol.Visible
        End Get
        Set(ByVal Value As Boolean)
            txtSymbol.Visible = Value
        End Set
    End Property

    Private Property txtSymbolEnabled() As Boolean Implements IVTMDIMainUI.txtSymbolEnabled
        Get
            Return txtSymbol.Enabled
        End Get
        Set(ByVal Value As Boolean)
            txtSymbol.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Colours cross the interface as 32-bit ARGB integers. The getter packs the colour with ToArgb
    ''' and the setter unpacks it with Color.FromArgb, so alpha travels in the high byte.
    ''' </summary>
    Private Property txtSymbolBackColor() As Integer Implements IVTMDIMainUI.txtSymbolBackColor
        Get
            Return txtSymbol.BackColor.ToArgb
        End Get
        Set(ByVal Value As Integer)
            txtSymbol.BackColor = Drawing.Color.FromArgb(Value)
        End Set
    End Property

    Private Sub txtSymbolKeyPress(ByVal nKey As Short) Implements IVTMDIMainUI.txtSymbolKeyPress
        ' Simulates typing by calling the KeyPress handler directly with the character for the
        ' given code. No real key event is raised, so only that handler sees the key.
        txtSymbol_KeyPress(Me.txtSymbol, New KeyPressEventArgs(Chr(nKey)))
    End Sub

    Private Sub txtSymbolMove(ByVal fX As Single, ByVal fY As Single) Implements IVTMDIMainUI.txtSymbolMove
        ' The offsets are relative to the form's scale origin, so ScaleLeft and ScaleTop are
        ' added. Under Option Strict Off the Single sums are converted implicitly to the Integer
        ' Left and Top.
        txtSymbol.Left = fX + ScaleLeft
        txtSymbol.Top = fY + ScaleTop
    End Sub

    Private Sub txtSymbolSize(ByVal fWidth As Single, ByVal fHeight As Single) Implements IVTMDIMainUI.txtSymbolSize
        ' Width and Height are Integer, so the Single arguments are converted implicitly, as in
        ' txtSymbolMove.
        txtSymbol.Width = fWidth
        txtSymbol.Height = fHeight
    End Sub

    Private Property tmrTestingEnabled() As Boolean Implements IVTMDIMainUI.tmrTestingEnabled
        Get
            Return tmrTesting.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrTesting.Enabled = Value
        End Set
    End Property

    Private Property tmrTestingTag() As String Implements IVTMDIMainUI.tmrTestingTag
        Get
            ' Tag is an Object. Under Option Strict Off it is converted implicitly to String when
            ' returned.
            Return tmrTesting.Tag
        End Get
        Set(ByVal Value As String)
            tmrTesting.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Interval is in milliseconds. Setting it to zero or less raises an
    ''' ArgumentOutOfRangeException from the Windows Forms timer.
    ''' </summary>
    Private Property tmrTestingInterval() As Integer Implements IVTMDIMainUI.tmrTestingInterval
        Get
            Return tmrTesting.Interval
        End Get
        Set(ByVal Value As Integer)
            tmrTesting.Interval = Value
        End Set
    End Property

    Private Property tmrEODUpdateEnabled() As Boolean Implements IVTMDIMainUI.tmrEODUpdateEnabled
        Get
            Return tmrEODUpdate.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrEODUpdate.Enabled = Value
        End Set
    End Property

    Private Property tmrAnimationEnabled() As Boolean Implements IVTMDIMainUI.tmrAnimationEnabled
        Get
            Return tmrAnimation.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrAnimation.Enabled = Value
        End Set
    End Property

    Private Property tmrProcessCmdsEnabled() As Boolean Implements IVTMDIMainUI.tmrProcessCmdsEnabled
        Get
            Return tmrProcessCmds.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrProcessCmds.Enabled = Value
        End Set
    End Property

    Private Property tmrRenderEnabled() As Boolean Implements IVTMDIMainUI.tmrRenderEnabled
        Get
            Return tmrRender.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrRender.Enabled = Value
        End Set
    End Property

    Private Property tmrRenderInterval() As Integer Implements IVTMDIMainUI.tmrRenderInterval
        Get
            Return tmrRender.Interval
        End Get
        Set(ByVal Value As Integer)
            tmrRender.Interval = Value
        End Set
    End Property

    Private Property tmrProcessSymbolEnabled() As Boolean Implements IVTMDIMainUI.tmrProcessSymbolEnabled
        Get
            Return tmrProcessSymbol.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrProcessSymbol.Enabled = Value
        End Set
    End Property

    Private Property tmrExitEnabled() As Boolean Implements IVTMDIMainUI.tmrExitEnabled
        Get
            Return tmrExit.Enabled
        End Get
        Set(ByVal Value As Boolean)
            tmrExit.Enabled = Value
        End Set
    End Property

    Private Sub IVTMDIMainUI_Refresh() Implements IVTMDIMainUI.Refresh
        Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds the numbered recent-profile items between mnuFileOpenSeparatorPre and
    ''' mnuFileOpenSeparatorPost. sProfilePath goes first, then the INI entries. Blank, invalid and
    ''' missing paths are dropped, duplicates are dropped case-insensitively, and the list is capped
    ''' at 10. The pruned list is written back to the INI.
    ''' </summary>
    Private Sub IVTMDIMainUI_UpdateRecentFileList(ByVal sProfilePath As String) Implements IVTMDIMainUI.UpdateRecentFileList
        Dim nStart As Integer, nFileCount As Integer
        Dim nEnd As Integer, nFirstFile As Integer
        Dim asFileList() As String, sMRUPath As String
        Dim bFound As Boolean, nNumFiles As Integer
        Dim sMessage As String = ""
        Dim oMenuItem As ToolStripMenuItem
        Dim nFile As Integer, nFrom As Integer, nTo As Integer
        Dim nIndex As Integer

        ' Without the INI object there is nothing to read or save, so the menu is left as it is.
        If goGlobals Is Nothing OrElse goGlobals.goIni Is Nothing Then Return

        'Get the range of items we can modify
        GetMenuBounds(mnuFile, mnuFileOpenSeparatorPre, mnuFileOpenSeparatorPost, nFirstFile, nEnd)
        'Remove all of the existing items
        For nIndex = 0 To nEnd - nFirstFile - 2
            ' nEnd - nFirstFile - 1 items lie between the separators. Each pass removes the item
            ' just after the Pre separator, so every pass deletes the current first entry.
            RemoveHandler mnuFile.DropDownItems.Item(nIndex).Click, AddressOf mnuFileOpenProfile_Click
            mnuFile.DropDownItems.RemoveAt(nFirstFile + 1)
        Next nIndex

        'Update the file list
        nNumFiles = goGlobals.goIni.LoadData(INI_SECT_RECENTFILES, "NumFileList", 0) + 1
        ' nNumFiles is the stored count + 1, so one extra pass covers sProfilePath before the INI
        ' entries. Index 0 of asFileList stays unused, and nFileCount never exceeds nNumFiles, so
        ' the array cannot overflow.
        ReDim asFileList(nNumFiles)
        sMRUPath = sProfilePath

        'Header the list
        For nFrom = 1 To nNumFiles
            ' Each pass tests the path loaded by the pass before and then loads the next key. With
            ' NumFileList=3 the passes test sProfilePath, then keys 1, 2 and 3; the key 4 read on
            ' the last pass is never tested.
            If (Len(sMRUPath) > 0) AndAlso ValidFileName(System.IO.Path.GetFileName(sMRUPath), sMRUPath, sMessage) AndAlso System.IO.File.Exists(sMRUPath) Then
                'Make sure this item is not already in the list
                bFound = False
                For nFile = 1 To nFileCount
                    ' StrComp with CompareMethod.Text ignores case, so "C:\A.vtp" and "c:\a.vtp"
                    ' count as one entry.
                    bFound = bFound Or (StrComp(asFileList(nFile), sMRUPath, CompareMethod.Text) = 0)
                Next nFile

                If (Not bFound) And (nFileCount < 10) Then
                    nFileCount = nFileCount + 1
                    ' The leading '&' makes the position number the access key, so Alt+1 opens the
                    ' first entry. An entry shown as "&10 ..." gets '1' as its key.
                    oMenuItem = New ToolStripMenuItem("&" & nFileCount & " " & sMRUPath)
                    ' Only the first entry can be checked, and only when it is the current profile
                    ' itself. If sProfilePath failed validation, no item is checked.
                    oMenuItem.Checked = ((nFileCount = 1) And (sMRUPath = sProfilePath))
                    AddHandler oMenuItem.Click, AddressOf mnuFileOpenProfile_Click
                    ' Position nFirstFile + nFileCount places entries in order directly after the
                    ' Pre separator.
                    mnuFile.DropDownItems.Insert(nFirstFile + nFileCount, oMenuItem)
                    asFileList(nFileCount) = sMRUPath
                End If
            End If

            sMRUPath = goGlobals.goIni.LoadData(INI_SECT_RECENTFILES, CStr(nFrom), "")
        Next nFrom

        ' The Pre separator is shown only when at least one entry was added.
        mnuFileOpenSeparatorPre.Visible = nFileCount >= 1

        'Update the .Ini listing
        goGlobals.goIni.SaveData(INI_SECT_RECENTFILES, "NumFileList", nFileCount)
        For nTo = 1 To nFileCount
            ' Only surviving entries are saved as keys 1..nFileCount. Higher numbered keys from an
            ' older, longer list stay in the INI, but the new NumFileList keeps them from being
            ' read.
            goGlobals.goIni.SaveData(INI_SECT_RECENTFILES, CStr(nTo), asFileList(nTo))
        Next nTo

    End Sub

    ''' <summary>
    ''' Applies licensed-feature flags to menus, popup items and toolbar buttons. Several flags are
    ''' also kept in form fields (mb...Enabled, mbDalveDexEdition) for other code to check. Many
    ''' items are forced visible whatever the flags say.
    ''' </summary>
    Private Sub IVTMDIMainUI_UpdateMenuStatus(ByVal bGeometryServer As Boolean, ByVal bFulcrum As Boolean, ByVal bNClub As Boolean, ByVal bMoneyZone As Boolean, ByVal bTradeThrottle As Boolean, ByVal bTradeScope As Boolean, ByVal bDalveDex As Boolean, ByVal bETFTrader As Boolean, ByVal bOptionModule As Boolean, ByVal bDynamicProfit As Boolean, ByVal bPrivoTra As Boolean, ByVal bTradeEqualizer As Boolean, ByVal bCPRM6 As Boolean, ByVal bDalrizaInternal As Boolean) Implements IVTMDIMainUI.UpdateMenuStatus

        Dim bRebuildTBInfo As Boolean

        ' The internal flag is stored on the shared globals object, not on the form.
        goGlobals.DalrizaInternal = bDalrizaInternal

        mnuPopupLeadingIndicatorSeparator2.Visible = bGeometryServer
        mnuPopupLeadingIndicatorAddClocks.Visible = bGeometryServer
        mnuPopupLeadingIndicatorEnableGeometryServer.Visible = bGeometryServer
        mnuPopupLeadingIndicatorDisableGeometryServer.Visible = bGeometryServer
        mnuToolsDisableGeometryServer.Visible = bGeometryServer

        mnuHelpDalrizaClub.Visible = bNClub

        'DO NOT MAKE VISIBLE THIS YET -- get stabilized first
        mnuEditServerSettings.Visible = False
        ' mnuToolsSeparator1 is set again further down from bMoneyZone Or bTradeScope, and that
        ' later value is the one that stays.
        mnuToolsSeparator1.Visible = False
        mnuToolsEnableGeometryServer.Visible = False

        mnuViewFulcrumManager.Visible = bFulcrum

        ' Trade Equalizer appears if either the PrivoTra or the Trade Equalizer flag is set.
        mnuViewTradeEqualizer.Visible = bPrivoTra OrElse bTradeEqualizer
        mnuViewTradeThrottle.Visible = True

        mnuPopupTradeBasket.Visible = True
        mnuPopupCloseBasket.Visible = True
        mnuPopupSeparator06.Visible = True

        mnuToolsMoneyZone.Visible = bMoneyZone
        mnuToolsTradeScope.Visible = bTradeScope
        ' The separator shows only when at least one of the two tools items above it is visible.
        mnuToolsSeparator1.Visible = bMoneyZone Or bTradeScope

        mnuPopupColumnEarningsDate.Visible = True 'prophet is a part of both editions
        mnuPopupColumnDaysToEarnings.Visible = True 'prophet is a part of both editions
        mnuPopupColumnConsensusEstimate.Visible = True 'prophet is a part of both editions
        mnuPopupColumnsPosition.Visible = True 'position is a part of both editions
        mnuPopupColumnsIndicator.Visible = True 'indicators are with both editions (both us standard and us consumer)
        mnuPopupColumnsOmniVest.Visible = True 'omnivest is with all editions
        mnuPopupStartGameMode.Visible = True
        mnuStartGameModeStudent.Visible = True

        mnuPopupPlaybackSeparator0.Visible = True
        mnuPopupTransformMultiplierSep4.Visible = True
        mnuPopupTransformMultiplierStartGameAsStudent.Visible = True
        mnuPopupTransformMultiplierEndGame.Visible = True
        mnuPopupFindSymbol.Visible = True

        ' The edition change is compared before mbDalveDexEdition is overwritten on the next line.
        ' The manuals are rebuilt only when it differs.
        bRebuildTBInfo = (mbDalveDexEdition <> bDalveDex)
        mbDalveDexEdition = bDalveDex

        mnuBuildETFGroupForSymbol.Visible = bETFTrader
        mnuBuildETFGroup.Visible = bETFTrader

        ' Each feature sets a form field, a toolbar button and a menu item together, so the three
        ' stay in step for that feature.
        mbOptionFinderEnabled = bOptionModule
        ToolBarOptionFinder.Visible = bOptionModule
        OptionFinderToolStripMenuItem.Visible = bOptionModule

        mbDynamicProfitEnabled = bDynamicProfit
        ToolBarDynamicProfit.Visible = bDynamicProfit
        DynamicProfitToolStripMenuItem.Visible = bDynamicProfit

        mbTradeThrotleEnabled = bTradeThrottle
        ToolBarTradeThrottle.Visible = bTradeThrottle
        TradeThrotleToolStripMenuItem.Visible = bTradeThrottle

        mbPrivoTraEnabled = bPrivoTra
        ToolBarPrivoTra.Visible = bPrivoTra
        PrivoTraToolStripMenuItem.Visible = bPrivoTra

        mbFulcrumEnabled = bFulcrum
        ToolBarFulcrum.Visible = bFulcrum
        FulcrumToolStripMenuItem.Visible = bFulcrum

        ToolStripButtonSwitchPrivoTra.Visible = False

        '8/7/07 - Enable columns depending on profile setting
        'CPRM can change absmax from 4 to 6 column timeframes
        mnuPopupColumnsSTime1PD.Visible = bCPRM6
        mnuPopupColumnsSTime1Pat.Visible = bCPRM6
        mnuPopupColumnsSTime1PName.Visible = bCPRM6
        mnuPopupColumnsSTime1Str.Visible = bCPRM6
        mnuPopupColumnsSTime2PD.Visible = bCPRM6
        mnuPopupColumnsSTime2Pat.Visible = bCPRM6
        mnuPopupColumnsSTime2PName.Visible = bCPRM6
        mnuPopupColumnsSTime2Str.Visible = bCPRM6
        mnuPopupColumnsSTime3PD.Visible = bCPRM6
        mnuPopupColumnsSTime3Pat.Visible = bCPRM6
        mnuPopupColumnsSTime3PName.Visible = bCPRM6
        mnuPopupColumnsSTime3Str.Visible = bCPRM6
        mnuPopupColumnsSTime4PD.Visible = bCPRM6
        mnuPopupColumnsSTime4Pat.Visible = bCPRM6
        mnuPopupColumnsSTime4PName.Visible = bCPRM6
        mnuPopupColumnsSTime4Str.Visible = bCPRM6
        mnuPopupColumnsSTime5PD.Visible = bCPRM6
        mnuPopupColumnsSTime5Pat.Visible = bCPRM6
        mnuPopupColumnsSTime5PName.Visible = bCPRM6
        mnuPopupColumnsSTime5Str.Visible = bCPRM6
        mnuPopupColumnsSTime6PD.Visible = bCPRM6
        mnuPopupColumnsSTime6Pat.Visible = bCPRM6
        mnuPopupColumnsSTime6PName.Visible = bCPRM6
        mnuPopupColumnsSTime6Str.Visible = bCPRM6
        mnuPopupColumnsSTime7PD.Visible = bCPRM6
        mnuPopupColumnsSTime7Pat.Visible = bCPRM6
        mnuPopupColumnsSTime7PName.Visible = bCPRM6
        mnuPopupColumnsSTime7Str.Visible = bCPRM6

        'In case the edition has changed
        If bRebuildTBInfo Then
            'Re-add the Manuals to the help menu
            Call IVTMDIMainUI_InitializeManuals()

        End If

    End Sub

    ''' <summary>
    ''' Fills Help &gt; Manuals from the PDF, RTF and CHM files directly in AppPath()\Manuals. The
    ''' list is sorted by full path, and each item's Tag holds its file path for
    ''' mnuHelpManual_Click. The edition flag mbDalveDexEdition picks which of two PDF variants is
    ''' hidden.
    ''' </summary>
    Private Sub IVTMDIMainUI_InitializeManuals() Implements IVTMDIMainUI.InitializeManuals
        Dim asManuals() As String
        Dim asRTFManuals() As String, asCHMManuals() As String
        Dim nIndex As Integer
        Dim oMenuItem As ToolStripItem
        Dim nBase As Integer
        Dim nFrom As Integer, nTo As Integer

        ' Directory.GetFiles throws DirectoryNotFoundException if the Manuals folder is missing,
        ' and nothing here catches it.
        asManuals = IO.Directory.GetFiles(AppPath() & "\Manuals\", "*.pdf", IO.SearchOption.TopDirectoryOnly)
        If asManuals Is Nothing Then ReDim asManuals(-1)

        'exclude the manuals of the other edition
        For nIndex = 0 To asManuals.Length - 1
            ' Matching is exact string equality on the full path that GetFiles built from the same
            ' prefix. When mbDalveDexEdition is True the plain-named guide is hidden and the "
            ' TKE" one kept; when False the " TKE" guide is hidden.
            If (asManuals(nIndex) = (AppPath() & "\Manuals\" & "Brokerage User Guide" & CStr(IIf(mbDalveDexEdition, "", " TKE")) & ".pdf")) Then
                ' Excluded entries are blanked, not removed. The loop that adds menu items skips
                ' zero-length strings.
                asManuals(nIndex) = ""
            End If

            If (asManuals(nIndex) = (AppPath() & "\Manuals\" & "Option Trader User Guide" & CStr(IIf(mbDalveDexEdition, "", " TKE")) & ".pdf")) Then
                asManuals(nIndex) = ""
            End If
        Next nIndex

        asRTFManuals = IO.Directory.GetFiles(AppPath() & "\Manuals\", "*.rtf", IO.SearchOption.TopDirectoryOnly)
        asCHMManuals = IO.Directory.GetFiles(AppPath() & "\Manuals\", "*.chm", IO.SearchOption.TopDirectoryOnly)
        If asRTFManuals Is Nothing Then ReDim asRTFManuals(-1)
        If asCHMManuals Is Nothing Then ReDim asCHMManuals(-1)

        nBase = asManuals.Length

        ' Grows the PDF array to hold all three lists. For 3 PDFs, 2 RTFs and 1 CHM the upper
        ' bound is 5: RTFs go to slots 3–4 and the CHM to slot 5.
        ReDim Preserve asManuals(asManuals.Length + asRTFManuals.Length + asCHMManuals.Length - 1)
        Array.Copy(asRTFManuals, 0, asManuals, nBase, asRTFManuals.Length)
        Array.Copy(asCHMManuals, 0, asManuals, nBase + asRTFManuals.Length, asCHMManuals.Length)
        ' Sorting after the merge interleaves the file types by full path, and blanked entries
        ' sort to the front.
        Array.Sort(asManuals)

        ' Clear empties the submenu first, so rebuilding after an edition change replaces items
        ' instead of appending to them.
        mnuHelpManuals.DropDownItems.Clear()

        For nIndex = 0 To asManuals.Length - 1
            If asManuals(nIndex).Length > 0 Then
                oMenuItem = mnuHelpManuals.DropDownItems.Add("&" & System.IO.Path.GetFileNameWithoutExtension(asManuals(nIndex)))
                oMenuItem.Tag = asManuals(nIndex)
                AddHandler oMenuItem.Click, AddressOf mnuHelpManual_Click
            End If
        Next nIndex

    End Sub

    ''' <summary>
    ''' Fills the import submenu in three bands starting at index 0: the US .vtp list files, then
    ''' one item per installed product found, then the scans item when bOmniScansInitialized is set.
    ''' nInsert tracks the next slot across all three bands.
    ''' </summary>
    Private Sub IVTMDIMainUI_InitializeSymbolLists(ByVal bOmniScansInitialized As Boolean) Implements IVTMDIMainUI.InitializeSymbolLists
        Dim nIndex As Integer, oMenuItem As ToolStripItem
        Dim nInsert As Integer
        Dim asVTPFiles() As String

        'Insert the US list files
        nInsert = 0
        ' Items are inserted at increasing indexes, so they keep the order GetFiles returns. The
        ' Tag holds the full path for mnuFileImportList_Click.
        asVTPFiles = IO.Directory.GetFiles(AppPath() & "\Lists\US\", "*.vtp", IO.SearchOption.TopDirectoryOnly)
        For nIndex = 0 To asVTPFiles.Length - 1
            oMenuItem = New ToolStripMenuItem(IO.Path.GetFileNameWithoutExtension(asVTPFiles(nIndex)))
            oMenuItem.Tag = asVTPFiles(nIndex)
            mnuFileMainImport.DropDownItems.Insert(nInsert, oMenuItem)
            AddHandler oMenuItem.Click, AddressOf mnuFileImportList_Click
            nInsert = nInsert + 1
        Next nIndex

        If asVTPFiles.Length = 0 Then
            mnuFileImportSeparator.Visible = False
        End If
        ' Skips one slot, which is taken to be mnuFileImportSeparator sitting just after the list
        ' files, so products land below it. With no list files nInsert becomes 1.
        nInsert = nInsert + 1

        ' AddInstallPath advances nInsert ByRef, so the found products stack in call order: newest
        ' first, VelmeVik before OT.
        AddInstallPath("VelmeVik80", nInsert, TL("&VelmeVik 8.0 Maps..."))
        AddInstallPath("VelmeVik70", nInsert, TL("&VelmeVik 7.0 Maps..."))
        AddInstallPath("VelmeVik50", nInsert, TL("&VelmeVik 5.0 Maps..."))
        AddInstallPath("VelmeVik40", nInsert, TL("&VelmeVik 4.0 Maps..."))
        AddInstallPath("VelmeVik30", nInsert, TL("&VelmeVik 3.0 Maps..."))
        AddInstallPath("VelmeVik", nInsert, TL("&VelmeVik 2.0 Maps..."))

        AddInstallPath("OT2012", nInsert, TL("OT201&2 Profiles..."))
        AddInstallPath("OT2011", nInsert, TL("OT201&1 Profiles..."))
        AddInstallPath("OT2010", nInsert, TL("OT201&0 Profiles..."))
        AddInstallPath("OT2009", nInsert, TL("OT200&9 Profiles..."))
        AddInstallPath("OT2008", nInsert, TL("OT200&8 Profiles..."))
        AddInstallPath("OT2007", nInsert, TL("OT200&7 Profiles..."))
        AddInstallPath("OT2006", nInsert, TL("OT200&6 Profiles..."))
        AddInstallPath("OT2005", nInsert, TL("OT200&5 Profiles..."))
        AddInstallPath("OT2004", nInsert, TL("OT200&4 Profiles..."))
        AddInstallPath("OT2003", nInsert, TL("OT200&3 Profiles..."))
        AddInstallPath("OT2002", nInsert, TL("OT2002 Profiles..."))

        If bOmniScansInitialized Then
            oMenuItem = New ToolStripMenuItem("OT Scans Groups/Lists")
            ' The Tag carries a "Scans-" string, not a folder path, although this item shares its
            ' Click handler with the product items whose Tag is an install folder.
            oMenuItem.Tag = "Scans-OT Scans Groups/Lists"
            mnuFileMainImport.DropDownItems.Insert(nInsert, oMenuItem)
            AddHandler oMenuItem.Click, AddressOf mnuFileImportFromOtherProducts_Click
            nInsert = nInsert + 1
        End If

    End Sub

    ''reflect profile list in column popup menu
    Private Sub IVTMDIMainUI_InitializeProfileList() Implements IVTMDIMainUI.InitializeProfileList
        Dim asProfiles() As String
        Dim nIndex As Integer
        Dim oMenuItem As ToolStripItem

        ' Removing index 0 until the count reaches zero empties the submenu before it is rebuilt,
        ' so repeated calls do not duplicate items.
        While mnuPopupLeadingIndicatorAddClocks.DropDownItems.Count > 0
            mnuPopupLeadingIndicatorAddClocks.DropDownItems.RemoveAt(0)
        End While

        ' No pattern other than *.vtp is used, so other files in PROFILES never appear.
        asProfiles = IO.Directory.GetFiles(AppPath() & "\PROFILES", "*.vtp", IO.SearchOption.TopDirectoryOnly)
        If asProfiles Is Nothing OrElse asProfiles.Length = 0 Then
            mnuPopupLeadingIndicatorAddClocks.Enabled = False
        Else
            mnuPopupLeadingIndicatorAddClocks.Enabled = True
        End If

        For nIndex = 0 To asProfiles.Length - 1
            oMenuItem = mnuPopupLeadingIndicatorAddClocks.DropDownItems.Add(IO.Path.GetFileNameWithoutExtension(asProfiles(nIndex)))
            oMenuItem.Tag = asProfiles(nIndex)
            AddHandler oMenuItem.Click, AddressOf mnuPopupLeadingIndicatorAddClock_Click
        Next nIndex

    End Sub

    '8/13/08 - partner submitted additional interval
    'Make sure OnClientPositionsChanged and PopupColumnInitalized are both done before this code is called
    Public Sub SetEnabledTimeframes(ByRef asTimeframeCaptions() As String) Implements IVTMDIMainUI.SetEnabledTimeframes
        ' Filled when the exception filter runs, so the log entry can include the native exception
        ' details.
        Dim sNativeError As String = String.Empty

        Try
            ' Seven timeframe slots (indexes 0–6) exist. This array holds seven Nothing captions
            ' for the hidden case.
            Dim asExtraCaptions(6) As String
            Select Case asTimeframeCaptions.Length
                Case 0
                    EnablePopupColumnsTimeframes(0, 6, False, asExtraCaptions)
                Case 7
                    EnablePopupColumnsTimeframes(0, 6, True, asTimeframeCaptions)
                Case Else
                    ' For a caption array of length n between 1 and 6, slots 0..n-1 are shown with
                    ' the given captions, and 7-n spare captions hide slots n..6. With n=4, slots
                    ' 0–3 show, and a 3-element array (upper bound 2) hides slots 4–6.
                    ReDim asExtraCaptions(7 - asTimeframeCaptions.Length - 1)
                    EnablePopupColumnsTimeframes(0, asTimeframeCaptions.Length - 1, True, asTimeframeCaptions)
                    EnablePopupColumnsTimeframes(asTimeframeCaptions.Length, 6, False, asExtraCaptions)
            End Select
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeError, False)
        End Try
    End Sub


    ''' <summary>
    ''' Sets visibility and caption for slots nStart..nEnd in both moColumnLControls and
    ''' moColumnSControls, so the two popup column sets stay identical.
    ''' </summary>
    Private Sub EnablePopupColumnsTimeframes(ByVal nStart As Integer, ByVal nEnd As Integer, ByVal bEnable As Boolean, ByVal asCaption() As String)
        Dim nSourceIndex As Integer
        Dim nDestIndex As Integer

        ' Captions are read from index 0 while controls are written from nStart. asCaption must
        ' therefore hold at least nEnd - nStart + 1 entries, or an IndexOutOfRangeException is
        ' raised.
        For nDestIndex = nStart To nEnd
            moColumnLControls(nDestIndex).Visible = bEnable
            moColumnLControls(nDestIndex).Text = asCaption(nSourceIndex)
            moColumnSControls(nDestIndex).Visible = bEnable
            moColumnSControls(nDestIndex).Text = asCaption(nSourceIndex)

            nSourceIndex = nSourceIndex + 1
        Next nDestIndex
    End Sub

    ''' <summary>
    ''' Adds an import item for sProduct only when its install folder is known and contains
    ''' sProduct.exe. nIndex is ByRef, so each hit moves the insert point down for the next call.
    ''' </summary>
    Private Sub AddInstallPath(ByVal sProduct As String, ByRef nIndex As Integer, ByVal sCaption As String)
        Dim sPath As String, bExists As Boolean, oMenuItem As ToolStripItem
        Dim oException As Exception

        ' An empty or all-blank install path means the product is not installed, and no item is
        ' added.
        sPath = (InstallPath(sProduct)).Trim
        If sPath.Length > 0 Then
            Try
                ' Any exception from the existence check is swallowed and bExists stays False, so
                ' the product is treated as not installed.
                bExists = File.Exists(sPath & "\" & sProduct & ".exe")
            Catch oException
            End Try

            If bExists Then
                oMenuItem = New ToolStripMenuItem(sCaption)
                ' The Tag holds the install folder, not the .exe path.
                oMenuItem.Tag = sPath
                AddHandler oMenuItem.Click, AddressOf mnuFileImportFromOtherProducts_Click
                mnuFileMainImport.DropDownItems.Insert(nIndex, oMenuItem)
                nIndex = nIndex + 1
            End If
        End If
    End Sub

    ''9/30/11     prepare the Test Menu based on environment
    Private Sub IVTMDIMainUI_InitializeTestMenus(ByRef asProgIDs() As String) Implements IVTMDIMainUI.InitializeTestMenus
        Dim nIndex As Integer, oMenuItem As ToolStripItem

        For nIndex = 0 To asProgIDs.Length - 1
            oMenuItem = mnuTestMeasurements.DropDownItems.Add(asProgIDs(nIndex))
            AddHandler oMenuItem.Click, AddressOf mnuTestMeasurementSpecific_Click
        Next nIndex
    End Sub

    ''' <summary>
    ''' Only the render and animation timers are switched. The command, symbol, EOD, testing and
    ''' exit timers are left as they are.
    ''' </summary>
    Private Sub IVTMDIMainUI_EnableTimers(ByVal bEnable As Boolean) Implements IVTMDIMainUI.EnableTimers
        tmrRender.Enabled = bEnable
        tmrAnimation.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Returns the indexes of the two marker items within the drop-down, compared by reference
    ''' identity. An index is -1 when its marker is not found. Callers treat the items strictly
    ''' between the two indexes as the editable range.
    ''' </summary>
    Private Sub GetMenuBounds(ByVal mnuToCheck As ToolStripMenuItem, ByVal oMenuPre As ToolStripItem, ByVal oMenuPost As ToolStripItem, ByRef nStart As Integer, ByRef nEnd As Integer)
        Dim nIndex As Integer

        nStart = -1
        nEnd = -1

        For nIndex = 0 To mnuToCheck.DropDownItems.Count - 1
            If mnuToCheck.DropDownItems.Item(nIndex) Is oMenuPre Then
                nStart = nIndex
            ElseIf mnuToCheck.DropDownItems.Item(nIndex) Is oMenuPost Then
                nEnd = nIndex
            End If
        Next nIndex
    End Sub

    ''' <summary>
    ''' Enables or disables the recent-file entries between the File-menu separators and the Edit,
    ''' View, Tools and Window menus. The rest of the File menu stays usable. bPro decides whether
    ''' the VBA item is shown.
    ''' </summary>
    Private Sub IVTMDIMainUI_EnableMenus(ByVal bEnable As Boolean, ByVal bPro As Boolean, ByVal bEliteTrader As Boolean) Implements IVTMDIMainUI.EnableMenus
        Dim nStart As Integer, nEnd As Integer, nIndex As Integer

        'Get the range of items we can modify
        GetMenuBounds(mnuFile, mnuFileOpenSeparatorPre, mnuFileOpenSeparatorPost, nStart, nEnd)

        ' From nStart + 1 to nEnd - 1 excludes both separators. If the separators are adjacent the
        ' loop runs zero times.
        For nIndex = nStart + 1 To nEnd - 1
            mnuFile.DropDownItems.Item(nIndex).Enabled = bEnable
        Next nIndex

        mnuEdit.Enabled = bEnable
        mnuView.Enabled = bEnable
        mnuTools.Enabled = bEnable
        mnuWindow.Enabled = bEnable

        mnuEditVBA.Visible = bPro
        ' The Elite Trader separator and item are always made visible, whatever the flags.
        mnuEliteTraderSeparator.Visible = True
        mnuEditEliteTrader.Visible = True

    End Sub

End Class
