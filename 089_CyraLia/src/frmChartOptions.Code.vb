' Holds the logic of the chart options form around one working template, moTemplate. Init and
' InitTabs fill every tab with mbInit set, so the change events of the controls are ignored while
' loading. From then on, each handler writes its part back into moTemplate and calls
' RefreshIfDirty, which redraws only when the template reports itself dirty. Indicators, systems
' and heatmaps work on a list of the template's plots that is changed and then set back whole. The
' colour chart grid is a flat table of pane, area and rule rows, kept in step by the template's
' ColorChart events. Switching templates and closing both go through SaveTemplate, so pending
' edits are written first.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports VelnoMex
Imports VelnoMex.modDBUtils

''' <summary>
''' The chart options: the settings of a chart template, one tab for each part of them. Init opens
''' a template of a template manager; every change goes into the template at once and the charts
''' that use it redraw (the template's Refresh); closing the form saves a changed template. The
''' template chooser above the tabs switches to another template, Save As copies the template
''' under a new name, and Copy to Custom puts the chosen named template's settings into the custom
''' template of the chart being edited.
''' </summary>
Partial Friend Class frmChartOptions

#Region "State"
    Private moTemplateMgr As CChartTemplateMgr
    Private mnCategory As CChartTemplateMgr.enuTemplateCategory
    Private mnMode As enuMode
    ''' <summary>The custom template of the chart being edited (Nothing when a named one is).</summary>
    Private moCustomTemplate As CChartTemplate
    ''' <summary>A colour label of the Colors tab and the template colour it shows.</summary>
    Private Class TColorLink
        ''' <summary>
        ''' fnGet and fnSet read and write the OLE colour integer of one template property. Load,
        ''' save and scheme code can then loop over the links instead of naming each colour.
        ''' </summary>
        Public oLabel As Label
        Public fnGet As Func(Of CChartTemplate, Integer)
        Public fnSet As Action(Of CChartTemplate, Integer)
    End Class
    ''' <summary>
    ''' Built once by BuildColorLinks. Every use either loops over all links or searches them by
    ''' label name, so the order of the links does not matter.
    ''' </summary>
    Private mcolColors As List(Of TColorLink)
    ''' <summary>
    ''' Element n edits RTField(n). InitStatisticsTab and UpdateStatisticsTab loop over this array,
    ''' so its order fixes which field slot each combo shows.
    ''' </summary>
    Private mcolFieldCombos As ComboBox()
    ''' <summary>
    ''' Parallel arrays: element n of the check boxes and of the text boxes both belong to the
    ''' template's target n (0 to 2).
    ''' </summary>
    Private mcolTargetChecks As CheckBox()
    Private mcolTargetTexts As TextBox()

    ''' <summary>
    ''' Section of the settings file that holds this form's custom colours.
    ''' </summary>
    Private Const SECTION_SETTINGS As String = "ChartOptions"
    ''' <summary>
    ''' Column names shared by every plot table; the ProgID column stays hidden and identifies the
    ''' plottable for each row.
    ''' </summary>
    Private Const COL_ENABLED As String = "Enabled"
    Private Const COL_PROGID As String = "ProgID"
#End Region

#Region "Opening"
    ''' <summary>
    ''' Shows oTemplate of oMgr: fills every tab from it and selects the tab of nCategory.
    ''' sSettingsPath is the settings file where the form keeps its custom colours and grid widths.
    ''' </summary>
    Friend Sub Init(ByVal oMgr As CChartTemplateMgr, ByVal oTemplate As CChartTemplate, ByVal sSettingsPath As String, ByVal nCategory As CChartTemplateMgr.enuTemplateCategory, ByVal nMode As enuMode)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Set first, so every control filled below, including InitTabs, runs without writing
            ' back into the template. The Finally clears it even after an error has been logged.
            mbInit = True
            moTemplateMgr = oMgr
            moTemplate = oTemplate
            msSettingsPath = sSettingsPath
            mnCategory = nCategory
            mnMode = nMode
            ' A custom template means the form edits one chart's own template. The template
            ' chooser then only picks the source for Copy to Custom and does not switch the
            ' template being edited.
            If Not oTemplate Is Nothing AndAlso oTemplate.Custom Then
                moCustomTemplate = oTemplate
                msCustomTemplate = oTemplate.Name
            End If

            ' Global lists that are not set become empty lists, so the grids come up empty instead
            ' of failing.
            mcolAllIndicators = If(VTVotingEngine110.modSDK.gcolAllIndicators, New SortedList)
            mcolAllSystems = If(VTVotingEngine110.modSDK.gcolAllSystems, New SortedList)
            mcolAllStops = If(VTVotingEngine110.modSDK.gcolAllStops, New SortedList)

            ' These arrays must exist before FillLists and InitTabs, which loop over them.
            mcolFieldCombos = New ComboBox() {cmbField01, cmbField02, cmbField03, cmbField04, cmbField05, cmbField06, cmbField07, cmbField08, cmbField09, cmbField10, cmbField11, cmbField12, cmbField13, cmbField14}
            mcolTargetChecks = New CheckBox() {chkTarget1, chkTarget2, chkTarget3}
            mcolTargetTexts = New TextBox() {txtTarget1, txtTarget2, txtTarget3}
            BuildColorLinks()
            FillLists()

            ' Wrapping each grid in CGrid provides the SelectionChanged events that
            ' PlotGrid_SelectionChanged handles to keep the buttons up to date.
            moGridIndicators = New CGrid(tdbIndicators, CGrid.enuMultiSelect.enuMultiSelectSimple, True)
            moGridSystems = New CGrid(tdbSystems, CGrid.enuMultiSelect.enuMultiSelectSimple, True)
            moGridStops = New CGrid(tdbStops, CGrid.enuMultiSelect.enuMultiSelectSimple, True)
            moGridPanes = New CGrid(tdbPanes, CGrid.enuMultiSelect.enuMultiSelectSimple, False)
            moGridHeatmaps = New CGrid(tdbHeatmaps, CGrid.enuMultiSelect.enuMultiSelectSimple, True)

            ' Restores the saved custom colours and grid layouts before InitTabs binds data to the
            ' grids.
            LoadSettings()

            ' TradeScope settings belong to its licence.
            If Not goSecurity.AuthorizedTradeScope Then tabsMain.TabPages.Remove(tabTradeScopes)

            ' The chooser starts on the template being shown. With no manager it stays empty and
            ' disabled.
            If Not moTemplateMgr Is Nothing Then InitializeTemplatesTreeView(cmbTemplates.TreeView, moTemplateMgr.TemplateTree, moTemplateMgr.DefaultTemplate, If(moTemplate Is Nothing, Nothing, moTemplate.Name))
            cmbTemplates.Enabled = Not moTemplateMgr Is Nothing
            ' Runs while mbInit is still True, so filling the tabs writes nothing back.
            InitTabs()

            ' Only the Trades category opens on its own tab; every other category opens on the
            ' Chart tab.
            Select Case nCategory
                Case CChartTemplateMgr.enuTemplateCategory.enuTrades
                    tabsMain.SelectedTab = tabTrades
                Case Else
                    tabsMain.SelectedTab = tabChart
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            mbInit = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills a tree view with the templates of oTree (folders as branches, each node's Tag its
    ''' CDirectoryTree item); the default template is shown bold, sSelect (when given) is selected.
    ''' </summary>
    Friend Shared Sub InitializeTemplatesTreeView(ByVal tvw As TreeView, ByVal oTree As CDirectoryTree, ByVal sDefault As String, ByVal sSelect As String)
        ' BeginUpdate and EndUpdate in a Try/Finally stop the tree from redrawing for each node,
        ' and drawing is turned back on even if filling fails.
        tvw.BeginUpdate()
        Try
            tvw.Nodes.Clear()
            If Not oTree Is Nothing Then AddTreeNodes(tvw, tvw.Nodes, oTree, sDefault, sSelect)
            ' Every folder is expanded, so the selected template is visible without any clicking.
            tvw.ExpandAll()
        Finally
            tvw.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Walks oTree depth first: folders recurse into their own node collection, and templates
    ''' become leaf nodes. Names are compared without regard to case.
    ''' </summary>
    Private Shared Sub AddTreeNodes(ByVal tvw As TreeView, ByVal colNodes As TreeNodeCollection, ByVal oTree As CDirectoryTree, ByVal sDefault As String, ByVal sSelect As String)
        For nIndex As Integer = 0 To oTree.NumItems - 1
            Dim oItem As CDirectoryTree = oTree.Item(nIndex)
            Dim oNode As TreeNode = colNodes.Add(oItem.Name)
            oNode.Tag = oItem
            If oItem.IsDirectory Then
                AddTreeNodes(tvw, oNode.Nodes, oItem, sDefault, sSelect)
            Else
                ' Each template whose name matches the default gets a bold copy of the tree's
                ' font.
                If String.Compare(oItem.Name, sDefault, True) = 0 Then oNode.NodeFont = New Font(tvw.Font, FontStyle.Bold)
                ' If several leaves share the selected name, the last one met stays selected.
                If Not sSelect Is Nothing AndAlso String.Compare(oItem.Name, sSelect, True) = 0 Then tvw.SelectedNode = oNode
            End If
        Next
    End Sub

    ''' <summary>The lists of the combos, which don't depend on the template.</summary>
    Private Sub FillLists()
        ' The item order must follow enuChartType, because the Chart tab uses the selected index
        ' directly as the chart type.
        cmbChartStyle.Items.Clear()
        cmbChartStyle.Items.AddRange(New Object() {TL("Bar"), TL("Candle"), TL("Line"), TL("Auto")})

        cmbColorScheme.Items.Clear()
        ' Lists the schemes in enum order from Custom to the last one. InitColorsTab and
        ' SelectedColorScheme convert between index and scheme by offsetting with the Custom
        ' value, so index 0 is Custom.
        For nScheme As Integer = enuChartColorScheme.enuChartColorSchemeCustom To enuChartColorScheme.enuChartColorLast
            cmbColorScheme.Items.Add(enuChartColorSchemeToString(CType(nScheme, enuChartColorScheme)))
        Next

        cmbDateScaleOffset.Items.Clear()
        ' Offsets from 0 to 20 pixels; the item index equals the offset, which InitChartTab and
        ' UpdateChartTab rely on.
        For nOffset As Integer = 0 To 20
            cmbDateScaleOffset.Items.Add(CStr(nOffset))
        Next

        cmbTargetMethod.Items.Clear()
        ' In the order of enuTargetMethod, the dynamic target's presets.
        cmbTargetMethod.Items.AddRange(New Object() {TL("Fibonacci"), TL("Tirone"), TL("Fibonacci extensions"), TL("Custom")})

        ' Every field combo has None at index 0 and the fields after it in enum order, starting
        ' from Open. A stored RTField is therefore the combo index minus 1, and None is stored as
        ' -1.
        For Each oCombo As ComboBox In mcolFieldCombos
            oCombo.Items.Clear()
            oCombo.Items.Add(TL("None"))
            For nField As Integer = enuChartField.enuChartFieldOpen To enuChartField.enuChartFieldLastField
                oCombo.Items.Add(ChartFieldName(CType(nField, enuChartField)))
            Next
        Next
    End Sub

    ''' <summary>The name of a real-time field as the statistics tab lists it ("Prev Close", "52 Week High").</summary>
    Friend Shared Function ChartFieldName(ByVal nField As enuChartField) As String
        ' Builds a display name from the enum member name: the prefix is dropped and spaces are
        ' put in at word boundaries.
        Dim sName As String = [Enum].GetName(GetType(enuChartField), nField)
        ' A value with no member name is shown as its number.
        If sName Is Nothing Then Return CStr(nField)
        sName = sName.Replace("enuChartField", "")
        Dim oText As New System.Text.StringBuilder
        For nChar As Integer = 0 To sName.Length - 1
            Dim c As Char = sName(nChar)
            ' A capital that follows a non-capital starts a new word: "PrevClose" gives "Prev
            ' Close". A run of capitals stays together.
            If nChar > 0 AndAlso Char.IsUpper(c) AndAlso Not Char.IsUpper(sName(nChar - 1)) Then oText.Append(" "c)
            ' A letter that comes straight after a digit is also split off with a space.
            If nChar > 0 AndAlso Char.IsDigit(sName(nChar - 1)) AndAlso Char.IsLetter(c) Then oText.Append(" "c)
            oText.Append(c)
        Next
        Return oText.ToString
    End Function

    ''' <summary>
    ''' Scheme names for the combo. A value outside the listed schemes is shown as its number.
    ''' </summary>
    Friend Function enuChartColorSchemeToString(ByVal nScheme As enuChartColorScheme) As String
        Select Case nScheme
            Case enuChartColorScheme.enuChartColorSchemeCustom : Return TL("Custom")
            Case enuChartColorScheme.enuChartColorSchemeNormal : Return TL("Normal")
            Case enuChartColorScheme.enuChartColorSchemeGrey : Return TL("Grey")
            Case enuChartColorScheme.enuChartColorSchemeReversed : Return TL("Reversed")
            Case enuChartColorScheme.enuChartColorSchemeClasssicOT : Return TL("Classic")
            Case enuChartColorScheme.enuChartColorSchemeBlackWhite : Return TL("Black and White")
            Case Else : Return CStr(nScheme)
        End Select
    End Function

    ''' <summary>Fills every tab from the template.</summary>
    Private Sub InitTabs()
        ' The caller's mbInit is kept and restored. InitTabs can then run inside Init, where the
        ' flag is already True, or after a template switch, where it is False, and leave the flag
        ' as it was.
        Dim bInit As Boolean = mbInit
        mbInit = True
        Try
            ' With no template, the tabs keep what they showed; the Finally still restores the
            ' flag.
            If moTemplate Is Nothing Then Exit Sub
            Me.Text = TL("Chart Options") & " - " & moTemplate.Name
            ' Checked when this template's name is the manager's default, compared without regard
            ' to case.
            chkDefaultTemplate.Checked = Not moTemplateMgr Is Nothing AndAlso String.Compare(moTemplateMgr.DefaultTemplate, moTemplate.Name, True) = 0
            ' A custom template cannot be made the default, and without a manager there is no
            ' default to set.
            chkDefaultTemplate.Enabled = Not moTemplate.Custom AndAlso Not moTemplateMgr Is Nothing
            ' Enabled only while a chart's custom template is being edited and another template is
            ' shown. cmbTemplates_AfterSelect also enables it when a source is picked.
            cmdCopyToCustom.Enabled = Not moCustomTemplate Is Nothing AndAlso Not moTemplate Is moCustomTemplate
            InitChartTab()
            InitColorsTab()
            InitStatisticsTab()
            InitIndicatorsTab()
            InitSystemsTab()
            InitHeatmapsTab()
            InitTradesTab(Nothing)
            ' The stops grid is bound to mdtStops as it stands, and its ProgID column is hidden,
            ' as on the other plot grids.
            tdbStops.SetDataBinding(mdtStops, "", True)
            tdbStops.Splits(0).DisplayColumns(COL_PROGID).Visible = False
            InitTargetsTab()
            InitColorChartsTab()
            InitTradeScopesTab()
            ' Runs after every grid is bound, because it reads their row counts and selections.
            UpdateButtons()
        Finally
            mbInit = bInit
        End Try
    End Sub
#End Region

#Region "Settings of the form"
    Private Function SettingsIni() As CIni
        ' Without a settings path, the form neither loads nor saves its own settings.
        If String.IsNullOrEmpty(msSettingsPath) Then Return Nothing
        Return New CIni(msSettingsPath, "Ini")
    End Function

    Private Sub LoadSettings()
        Dim oIni As CIni = SettingsIni()
        If oIni Is Nothing Then Exit Sub
        Dim sColors As String = oIni.LoadData(SECTION_SETTINGS, "CustomColors", "")
        If sColors.Length > 0 Then
            ' The custom colours are stored as comma-separated integers; Val reads a bad item as 0
            ' instead of failing.
            Dim asColors() As String = sColors.Split(","c)
            ' The array is replaced only when something was stored. Otherwise manCustomColors
            ' keeps its value, and the colour dialog keeps its own custom colours.
            ReDim manCustomColors(asColors.Length - 1)
            For nIndex As Integer = 0 To asColors.Length - 1
                manCustomColors(nIndex) = CInt(Val(asColors(nIndex)))
            Next
        End If
        CGrid.LoadGrid(oIni, tdbIndicators, New Integer() {60, 300})
        CGrid.LoadGrid(oIni, tdbSystems, New Integer() {60, 300})
        CGrid.LoadGrid(oIni, tdbHeatmaps, New Integer() {60, 300})
        CGrid.LoadGrid(oIni, tdbStops, New Integer() {300})
    End Sub

    Private Sub SaveSettings()
        Dim oIni As CIni = SettingsIni()
        If oIni Is Nothing Then Exit Sub
        ' Custom colours are written only once they exist, that is, after LoadSettings read them
        ' or the colour dialog set them.
        If Not manCustomColors Is Nothing Then
            Dim asColors(manCustomColors.Length - 1) As String
            For nIndex As Integer = 0 To manCustomColors.Length - 1
                asColors(nIndex) = CStr(manCustomColors(nIndex))
            Next
            oIni.SaveData(SECTION_SETTINGS, "CustomColors", String.Join(",", asColors))
        End If
        CGrid.SaveGrid(oIni, tdbIndicators)
        CGrid.SaveGrid(oIni, tdbSystems)
        CGrid.SaveGrid(oIni, tdbHeatmaps)
        CGrid.SaveGrid(oIni, tdbStops)
    End Sub
#End Region

#Region "Chart tab"
    Private Sub InitChartTab()
        ' The template value is clamped into the list: a chart type of 7 with 4 items shows index
        ' 3 (Auto), and a negative type shows index 0.
        cmbChartStyle.SelectedIndex = Math.Max(0, Math.Min(cmbChartStyle.Items.Count - 1, CInt(moTemplate.ChartType)))
        chkLogScale.Checked = moTemplate.LogScale
        chkDisplayGrid.Checked = moTemplate.ShowGrid
        chkMarkBacktest.Checked = moTemplate.MarkBacktest
        chkMarkForwardTest.Checked = moTemplate.MarkForwardTest
        chkShowVolume.Checked = moTemplate.ShowVolume
        chkMarkEarnings.Checked = moTemplate.MarkEarnings
        chkPriceScalePosition.Checked = moTemplate.ScaleAtLeft
        ' An offset above 20 shows as 20 and a negative one as 0. The clamped value is what
        ' UpdateChartTab writes back on the next change on this tab.
        cmbDateScaleOffset.SelectedIndex = Math.Max(0, Math.Min(cmbDateScaleOffset.Items.Count - 1, moTemplate.DateScalePixelOffset))
        lblFontDisplay.Text = FontText(moTemplate.Font)
        lblChevronFontDisplay.Text = FontText(moTemplate.ChevronFont)
    End Sub

    ''' <summary>
    ''' Example: a 9 point bold Arial font gives "Arial, 9pt, Bold". With no font, the result is
    ''' empty.
    ''' </summary>
    Private Shared Function FontText(ByVal oFont As stdole.Font) As String
        If oFont Is Nothing Then Return String.Empty
        Return oFont.Name & ", " & CSng(oFont.Size) & "pt" & If(oFont.Bold, ", " & TL("Bold"), "") & If(oFont.Italic, ", " & TL("Italic"), "")
    End Function

    ''' <summary>Takes the chart tab into the template and redraws the charts when it changed.</summary>
    Friend Sub UpdateChartTab()
        ' Ignored while the tabs load or when there is no template, so filling the controls never
        ' changes the template.
        If mbInit OrElse moTemplate Is Nothing Then Exit Sub
        ' No selection counts as index 0.
        moTemplate.ChartType = CType(Math.Max(0, cmbChartStyle.SelectedIndex), enuChartType)
        moTemplate.LogScale = chkLogScale.Checked
        moTemplate.ShowGrid = chkDisplayGrid.Checked
        moTemplate.MarkBacktest = chkMarkBacktest.Checked
        moTemplate.MarkForwardTest = chkMarkForwardTest.Checked
        moTemplate.ShowVolume = chkShowVolume.Checked
        moTemplate.MarkEarnings = chkMarkEarnings.Checked
        moTemplate.ScaleAtLeft = chkPriceScalePosition.Checked
        moTemplate.DateScalePixelOffset = Math.Max(0, cmbDateScaleOffset.SelectedIndex)
        ' Every Chart tab field is written on each change; RefreshIfDirty redraws only if the
        ' template reports itself dirty afterwards.
        RefreshIfDirty()
    End Sub

    ''' <summary>
    ''' One handler for every Chart tab control, because UpdateChartTab writes the whole tab back on
    ''' any change.
    ''' </summary>
    Private Sub ChartTab_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles chkDisplayGrid.CheckedChanged, chkLogScale.CheckedChanged, chkMarkBacktest.CheckedChanged, chkMarkEarnings.CheckedChanged, chkMarkForwardTest.CheckedChanged, chkPriceScalePosition.CheckedChanged, chkShowVolume.CheckedChanged, cmbChartStyle.SelectedIndexChanged, cmbDateScaleOffset.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty
        Try
            UpdateChartTab()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdFont_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFont.Click, cmdChevronFont.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' One handler serves both font buttons; the sender decides whether the chevron font or
            ' the main font is edited.
            Dim bChevron As Boolean = sender Is cmdChevronFont
            Dim oFont As stdole.Font = If(bChevron, moTemplate.ChevronFont, moTemplate.Font)
            ' With no font in the template, the dialog opens on whatever font it last had.
            If Not oFont Is Nothing Then
                ' The OLE font is converted to a .NET font, so the dialog starts on the current
                ' face, size, bold and italic.
                FontDialog1.Font = New Font(oFont.Name, CSng(oFont.Size), If(oFont.Bold, FontStyle.Bold, FontStyle.Regular) Or If(oFont.Italic, FontStyle.Italic, FontStyle.Regular))
            End If
            If FontDialog1.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The pick goes back as a new OLE StdFont, the type the template stores; the size in
            ' points becomes a Decimal.
            Dim oNew As New OleAut.StdFont
            oNew.Name = FontDialog1.Font.Name
            oNew.Size = CDec(FontDialog1.Font.SizeInPoints)
            oNew.Bold = FontDialog1.Font.Bold
            oNew.Italic = FontDialog1.Font.Italic
            If bChevron Then
                moTemplate.ChevronFont = oNew
                lblChevronFontDisplay.Text = FontText(oNew)
            Else
                moTemplate.Font = oNew
                lblFontDisplay.Text = FontText(oNew)
            End If
            ' Redraws only if the font assignment left the template dirty.
            RefreshIfDirty()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Colors tab"
    Private Sub AddColorLink(ByVal oLabel As Label, ByVal fnGet As Func(Of CChartTemplate, Integer), ByVal fnSet As Action(Of CChartTemplate, Integer))
        mcolColors.Add(New TColorLink With {.oLabel = oLabel, .fnGet = fnGet, .fnSet = fnSet})
    End Sub

    ''' <summary>
    ''' One link for each colour label of the Colors tab. ColorLabelOf finds labels by name, so
    ''' adding a colour needs a link here and a button named cmdX for the label lblX.
    ''' </summary>
    Private Sub BuildColorLinks()
        mcolColors = New List(Of TColorLink)
        AddColorLink(lblColorBackground, Function(t) t.ColorBackground, Sub(t, n) t.ColorBackground = n)
        AddColorLink(lblColorBackgroundStatistics, Function(t) t.ColorRTStatsBackground, Sub(t, n) t.ColorRTStatsBackground = n)
        AddColorLink(lblColorText, Function(t) t.ColorText, Sub(t, n) t.ColorText = n)
        AddColorLink(lblColorTitleText, Function(t) t.ColorTitle, Sub(t, n) t.ColorTitle = n)
        AddColorLink(lblColorRTStatsText, Function(t) t.ColorRTStatsText, Sub(t, n) t.ColorRTStatsText = n)
        AddColorLink(lblColorDataValuesBackground, Function(t) t.ColorDataValuesBackground, Sub(t, n) t.ColorDataValuesBackground = n)
        AddColorLink(lblColorDataValuesText, Function(t) t.ColorDataValuesText, Sub(t, n) t.ColorDataValuesText = n)
        AddColorLink(lblColorPriceUpBar, Function(t) t.ColorPriceUpBar, Sub(t, n) t.ColorPriceUpBar = n)
        AddColorLink(lblColorPriceDownBar, Function(t) t.ColorPriceDownBar, Sub(t, n) t.ColorPriceDownBar = n)
        AddColorLink(lblColorBarEdgeUp, Function(t) t.ColorPriceBarEdgeUp, Sub(t, n) t.ColorPriceBarEdgeUp = n)
        AddColorLink(lblColorBarEdgeDown, Function(t) t.ColorPriceBarEdgeDown, Sub(t, n) t.ColorPriceBarEdgeDown = n)
        AddColorLink(lblColorVolumeUp, Function(t) t.ColorVolumeUp, Sub(t, n) t.ColorVolumeUp = n)
        AddColorLink(lblColorVolumeDown, Function(t) t.ColorVolumeDown, Sub(t, n) t.ColorVolumeDown = n)
        AddColorLink(lblColorGrid, Function(t) t.ColorGrid, Sub(t, n) t.ColorGrid = n)
        AddColorLink(lblColorDivider, Function(t) t.ColorDivider, Sub(t, n) t.ColorDivider = n)
        AddColorLink(lblColorBTMarks, Function(t) t.ColorBTMarks, Sub(t, n) t.ColorBTMarks = n)
        AddColorLink(lblColorLongSignal, Function(t) t.ColorLongSignal, Sub(t, n) t.ColorLongSignal = n)
        AddColorLink(lblColorShortSignal, Function(t) t.ColorShortSignal, Sub(t, n) t.ColorShortSignal = n)
        AddColorLink(lblColorTPMarkersStrategies, Function(t) t.ColorTPMarkersStrategies, Sub(t, n) t.ColorTPMarkersStrategies = n)
        AddColorLink(lblColorTPMarkersBrokerage, Function(t) t.ColorTPMarkersBrokerage, Sub(t, n) t.ColorTPMarkersBrokerage = n)
        AddColorLink(lblMultiColorPriceUpBar, Function(t) t.MultiColorPriceUpBar, Sub(t, n) t.MultiColorPriceUpBar = n)
        AddColorLink(lblMultiColorPriceDownBar, Function(t) t.MultiColorPriceDownBar, Sub(t, n) t.MultiColorPriceDownBar = n)
        AddColorLink(lblMultiColorBarEdgeUp, Function(t) t.MultiColorPriceBarEdgeUp, Sub(t, n) t.MultiColorPriceBarEdgeUp = n)
        AddColorLink(lblMultiColorBarEdgeDown, Function(t) t.MultiColorPriceBarEdgeDown, Sub(t, n) t.MultiColorPriceBarEdgeDown = n)
        AddColorLink(lblColorGainCurve, Function(t) t.ColorGainCurve, Sub(t, n) t.ColorGainCurve = n)
        AddColorLink(lblColorLossCurve, Function(t) t.ColorLossCurve, Sub(t, n) t.ColorLossCurve = n)
        AddColorLink(lblColorBreakevenCurve, Function(t) t.ColorBreakevenCurve, Sub(t, n) t.ColorBreakevenCurve = n)
    End Sub

    Private Sub InitColorsTab()
        For Each oLink As TColorLink In mcolColors
            ' Each label shows its template colour converted from the OLE integer.
            oLink.oLabel.BackColor = ColorTranslator.FromOle(oLink.fnGet(moTemplate))
        Next
        ' The combo index is the scheme value minus the Custom value, clamped into the list: a
        ' scheme two above Custom selects index 2.
        cmbColorScheme.SelectedIndex = Math.Max(0, Math.Min(cmbColorScheme.Items.Count - 1, CInt(moTemplate.ColorScheme) - enuChartColorScheme.enuChartColorSchemeCustom))
    End Sub

    Private ReadOnly Property SelectedColorScheme() As enuChartColorScheme
        Get
            ' No selection reads as Custom.
            If cmbColorScheme.SelectedIndex < 0 Then Return enuChartColorScheme.enuChartColorSchemeCustom
            Return CType(cmbColorScheme.SelectedIndex + enuChartColorScheme.enuChartColorSchemeCustom, enuChartColorScheme)
        End Get
    End Property

    ''' <summary>Takes the colours shown on the Colors tab (and its scheme) into the template.</summary>
    Friend Sub UpdateColorsTab()
        If mbInit OrElse moTemplate Is Nothing Then Exit Sub
        ' Every link is written, not only the changed one, so the labels decide all of the
        ' template's colours.
        For Each oLink As TColorLink In mcolColors
            oLink.fnSet(moTemplate, ColorTranslator.ToOle(oLink.oLabel.BackColor))
        Next
        moTemplate.ColorScheme = SelectedColorScheme
        RefreshIfDirty()
    End Sub

    ''' <summary>
    ''' A scheme other than Custom puts its colours on the labels: Normal those of a new template,
    ''' the others change the background, text, grid and bar colours of Normal.
    ''' </summary>
    Private Sub ApplyColorScheme(ByVal nScheme As enuChartColorScheme)
        ' Custom leaves the labels as they are.
        If nScheme = enuChartColorScheme.enuChartColorSchemeCustom Then Exit Sub
        ' A new CChartTemplate supplies every colour that the chosen case below does not set, such
        ' as the multi-colour and curve colours. Applying any scheme other than Custom therefore
        ' resets those colours too.
        Dim oScheme As New CChartTemplate
        With oScheme
            Select Case nScheme
                Case enuChartColorScheme.enuChartColorSchemeGrey
                    .ColorBackground = &HC0C0C0 : .ColorRTStatsBackground = &HC0C0C0 : .ColorDataValuesBackground = &HC0C0C0
                    .ColorGrid = &HA0A0A0 : .ColorPriceUpBar = &H404040 : .ColorPriceDownBar = &H808080
                    .ColorVolumeUp = &H404040 : .ColorVolumeDown = &H808080
                Case enuChartColorScheme.enuChartColorSchemeReversed
                    .ColorBackground = 0 : .ColorRTStatsBackground = 0 : .ColorDataValuesBackground = 0
                    .ColorText = &HFFFFFF : .ColorTitle = &HFFFFFF : .ColorRTStatsText = &HFFFFFF : .ColorDataValuesText = &HFFFFFF
                    .ColorGrid = &H404040 : .ColorPriceUpBar = &HFF00& : .ColorPriceBarEdgeUp = &HFF00& : .ColorVolumeUp = &HFF00&
                Case enuChartColorScheme.enuChartColorSchemeClasssicOT
                    .ColorBackground = &HE0FFFF : .ColorRTStatsBackground = &HE0FFFF : .ColorDataValuesBackground = &HE0FFFF
                    .ColorGrid = &HC0E0E0 : .ColorPriceUpBar = &H800000 : .ColorPriceBarEdgeUp = &H800000 : .ColorVolumeUp = &H800000
                Case enuChartColorScheme.enuChartColorSchemeBlackWhite
                    .ColorBackground = &HFFFFFF : .ColorText = 0 : .ColorTitle = 0 : .ColorGrid = &HC0C0C0 : .ColorDivider = 0
                    .ColorPriceUpBar = &HFFFFFF : .ColorPriceDownBar = 0 : .ColorPriceBarEdgeUp = 0 : .ColorPriceBarEdgeDown = 0
                    .ColorVolumeUp = 0 : .ColorVolumeDown = 0
            End Select
        End With
        ' Only the labels change here; cmbColorScheme_SelectedIndexChanged then writes them into
        ' the template.
        For Each oLink As TColorLink In mcolColors
            oLink.oLabel.BackColor = ColorTranslator.FromOle(oLink.fnGet(oScheme))
        Next
    End Sub

    Private Sub cmbColorScheme_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbColorScheme.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Filling the combo during load must not overwrite the template's colours with a
            ' scheme.
            If mbInit Then Exit Sub
            ' The labels are set first; UpdateColorsTab then reads them, together with the scheme,
            ' into the template.
            ApplyColorScheme(SelectedColorScheme)
            UpdateColorsTab()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>A colour button: the colour dialog on its label's colour; the pick makes the scheme Custom.</summary>
    Private Sub cmdColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdColorBTMarks.Click, cmdColorBackground.Click, cmdColorBackgroundStatistics.Click, cmdColorBarEdgeDown.Click, cmdColorBarEdgeUp.Click, cmdColorBreakevenCurve.Click, cmdColorDataValuesBackground.Click, cmdColorDataValuesText.Click, cmdColorDivider.Click, cmdColorGainCurve.Click, cmdColorGrid.Click, cmdColorLongSignal.Click, cmdColorLossCurve.Click, cmdColorPriceDownBar.Click, cmdColorPriceUpBar.Click, cmdColorRTStatsText.Click, cmdColorShortSignal.Click, cmdColorTPMarkersBrokerage.Click, cmdColorTPMarkersStrategies.Click, cmdColorText.Click, cmdColorTitleText.Click, cmdColorVolumeDown.Click, cmdColorVolumeUp.Click, cmdMultiColorBarEdgeDown.Click, cmdMultiColorBarEdgeUp.Click, cmdMultiColorPriceDownBar.Click, cmdMultiColorPriceUpBar.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' The label is found from the button's name, so no table of buttons is needed.
            Dim oLabel As Label = ColorLabelOf(CType(sender, Control))
            ' A button whose label has no colour link does nothing.
            If oLabel Is Nothing Then Exit Sub
            ColorDialog1.Color = oLabel.BackColor
            ' The custom colours carry over between pickers and, through SaveSettings, between
            ' sessions.
            If Not manCustomColors Is Nothing Then ColorDialog1.CustomColors = manCustomColors
            If ColorDialog1.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Stored even though the pick is applied below, so custom colours edited in the dialog
            ' are kept.
            manCustomColors = ColorDialog1.CustomColors
            SetColor(oLabel, ColorDialog1.Color)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>The label a colour button sets (cmdColorGrid sets lblColorGrid).</summary>
    Private Function ColorLabelOf(ByVal oButton As Control) As Label
        ' Replaces the three-letter prefix: "cmdColorGrid" becomes "lblColorGrid", which is then
        ' searched among the links.
        Dim sName As String = "lbl" & oButton.Name.Substring(3)
        For Each oLink As TColorLink In mcolColors
            If oLink.oLabel.Name = sName Then Return oLink.oLabel
        Next
        Return Nothing
    End Function

    ''' <summary>Shows a picked colour on a label and takes it into the template (the scheme becomes Custom).</summary>
    Friend Sub SetColor(ByVal oLabel As Label, ByVal tColor As Color)
        oLabel.BackColor = tColor
        ' The scheme combo moves to Custom (index 0) with mbInit set, so its handler does not
        ' apply a scheme over the picked colour. The previous flag value is then restored.
        Dim bInit As Boolean = mbInit
        mbInit = True
        cmbColorScheme.SelectedIndex = 0
        mbInit = bInit
        ' Writes every label and the Custom scheme into the template.
        UpdateColorsTab()
    End Sub
#End Region

#Region "Statistics tab"
    Private Sub InitStatisticsTab()
        For nIndex As Integer = 0 To mcolFieldCombos.Length - 1
            ' RTField n shows at combo index RTField + 1, clamped: -1 (None) shows index 0, and a
            ' field past the end of the list shows the last item.
            mcolFieldCombos(nIndex).SelectedIndex = Math.Max(0, Math.Min(mcolFieldCombos(nIndex).Items.Count - 1, moTemplate.RTField(nIndex) + 1))
        Next
    End Sub

    ''' <summary>Takes the real-time fields chosen on the Statistics tab into the template.</summary>
    Friend Sub UpdateStatisticsTab()
        If mbInit OrElse moTemplate Is Nothing Then Exit Sub
        For nIndex As Integer = 0 To mcolFieldCombos.Length - 1
            ' Index back to field: index 0 writes -1 for None, and index 1 writes the first field.
            moTemplate.RTField(nIndex) = mcolFieldCombos(nIndex).SelectedIndex - 1
        Next
        RefreshIfDirty()
    End Sub

    ''' <summary>
    ''' All fourteen combos share one handler, which writes every field slot back.
    ''' </summary>
    Private Sub cmbField_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbField01.SelectedIndexChanged, cmbField02.SelectedIndexChanged, cmbField03.SelectedIndexChanged, cmbField04.SelectedIndexChanged, cmbField05.SelectedIndexChanged, cmbField06.SelectedIndexChanged, cmbField07.SelectedIndexChanged, cmbField08.SelectedIndexChanged, cmbField09.SelectedIndexChanged, cmbField10.SelectedIndexChanged, cmbField11.SelectedIndexChanged, cmbField12.SelectedIndexChanged, cmbField13.SelectedIndexChanged, cmbField14.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty
        Try
            UpdateStatisticsTab()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Plot grids: indicators, systems, heatmaps"
    ''' <summary>A table of plottables (Enabled, name, ProgID) for a grid; enabled where the template plots one.</summary>
    Private Function MakePlotTable(ByVal sNameColumn As String, ByVal colAll As SortedList, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean) As DataTable
        Dim dtPlots As New DataTable
        dtPlots.Columns.Add(COL_ENABLED, GetType(Boolean))
        dtPlots.Columns.Add(sNameColumn, GetType(String))
        dtPlots.Columns.Add(COL_PROGID, GetType(String))
        ' The template's plots are read once and counted for each row.
        Dim colPlots As List(Of CPlotTemplate) = TemplatePlots()
        dtPlots.BeginLoadData()
        ' One row for each entry of colAll: the key is the display name and the value is the
        ' ProgID.
        For nIndex As Integer = 0 To colAll.Count - 1
            Dim sName As String = CStr(colAll.GetKey(nIndex))
            Dim sProgID As String = CStr(colAll.GetByIndex(nIndex))
            ' Enabled is True when the template has at least one plot with that ProgID, type and
            ' heatmap kind.
            dtPlots.Rows.Add(New Object() {CountPlots(colPlots, sProgID, nType, bHeatmap) > 0, sName, sProgID})
        Next
        dtPlots.EndLoadData()
        ' AcceptChanges marks the loaded rows as unchanged.
        dtPlots.AcceptChanges()
        Return dtPlots
    End Function

    Private Sub BindPlotGrid(ByVal tdbGrid As C1TrueDBGrid, ByVal dtPlots As DataTable, ByVal sNameColumn As String)
        CGrid.InitGrid(tdbGrid)
        tdbGrid.SetDataBinding(dtPlots, "", True)
        tdbGrid.AllowUpdate = True
        ' Only Enabled can be edited: the name is locked and the ProgID hidden.
        tdbGrid.Splits(0).DisplayColumns(sNameColumn).Locked = True
        tdbGrid.Splits(0).DisplayColumns(COL_PROGID).Visible = False
        tdbGrid.Splits(0).DisplayColumns(COL_ENABLED).Locked = False
    End Sub

    Private Sub InitIndicatorsTab()
        ' The previous table, built for the template shown before, is disposed before a new one
        ' replaces it.
        If Not mdtIndicators Is Nothing Then mdtIndicators.Dispose()
        mdtIndicators = MakePlotTable("Indicator", mcolAllIndicators, enuPlotType.enuPlotTypeIndicator, False)
        BindPlotGrid(tdbIndicators, mdtIndicators, "Indicator")
    End Sub

    Private Sub InitSystemsTab()
        If Not mdtSystems Is Nothing Then mdtSystems.Dispose()
        mdtSystems = MakePlotTable("System", mcolAllSystems, enuPlotType.enuPlotTypeSystem, False)
        BindPlotGrid(tdbSystems, mdtSystems, "System")
    End Sub

    Private Sub InitHeatmapsTab()
        If Not mdtHeatmaps Is Nothing Then mdtHeatmaps.Dispose()
        ' Heatmaps list the same indicators as the Indicators tab; only the heatmap flag checked
        ' in IsPlotOf tells them apart.
        mdtHeatmaps = MakePlotTable("Heatmap", mcolAllIndicators, enuPlotType.enuPlotTypeIndicator, True)
        BindPlotGrid(tdbHeatmaps, mdtHeatmaps, "Heatmap")
    End Sub

    ''' <summary>Copies of the template's plots.</summary>
    Private Function TemplatePlots() As List(Of CPlotTemplate)
        Dim colResult As New List(Of CPlotTemplate)
        Dim oPlots As New CPlotTemplateCollectionCore
        ' The template fills a new collection. Changes to the returned list reach the template
        ' only through SetTemplatePlots.
        moTemplate.GetPlots(oPlots)
        For nIndex As Integer = 0 To oPlots.Count - 1
            colResult.Add(oPlots.Item(nIndex))
        Next
        Return colResult
    End Function

    Private Shared Function IsPlotOf(ByVal oPlot As CPlotTemplate, ByVal sProgID As String, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean) As Boolean
        ' Type and ProgID must match, with the ProgID compared without regard to case. Then the
        ' plottable's heatmap flag must equal bHeatmap; a plot whose plottable is not a
        ' CPlottableBase counts as not a heatmap.
        If oPlot.Type <> nType OrElse String.Compare(oPlot.ProgID, sProgID, True) <> 0 Then Return False
        Dim oPlottable As CPlottableBase = TryCast(oPlot.Plottable, CPlottableBase)
        Dim bIsHeatmap As Boolean = Not oPlottable Is Nothing AndAlso oPlottable.Heatmap
        Return bIsHeatmap = bHeatmap
    End Function

    Private Shared Function CountPlots(ByVal colPlots As List(Of CPlotTemplate), ByVal sProgID As String, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean) As Integer
        Dim nCount As Integer
        For Each oPlot As CPlotTemplate In colPlots
            If IsPlotOf(oPlot, sProgID, nType, bHeatmap) Then nCount += 1
        Next
        Return nCount
    End Function

    ''' <summary>The template's plots become colPlots.</summary>
    Private Sub SetTemplatePlots(ByVal colPlots As List(Of CPlotTemplate))
        Dim oPlots As New CPlotTemplateCollectionCore
        For Each oPlot As CPlotTemplate In colPlots
            oPlots.Add(oPlot)
        Next
        ' The whole list replaces the template's plots in one call.
        moTemplate.SetPlots(oPlots)
    End Sub

    ''' <summary>A new plot of sProgID, a copy of oLike's plottable when given.</summary>
    Private Function NewPlot(ByVal sProgID As String, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean, ByVal oLike As CPlotTemplate, ByVal colPlots As List(Of CPlotTemplate)) As CPlotTemplate
        Dim oPlottable As CPlottableBase
        ' With a model plot, its plottable's settings are cloned under sProgID; otherwise a new
        ' plottable is created from the ProgID.
        If Not oLike Is Nothing AndAlso Not oLike.Plottable Is Nothing Then
            oPlottable = CChartTemplate.ClonePlottable(oLike.Plottable, sProgID)
        Else
            oPlottable = VTVotingEngine110.CVotingEngineLib.CreatePlottableObject(sProgID)
        End If
        ' A ProgID that cannot be created gives Nothing. UpdatePlotGrid then unticks the row, and
        ' DuplicatePlot does nothing.
        If oPlottable Is Nothing Then Return Nothing
        ' A plottable meant for the Heatmaps grid is turned into a heatmap if it is not one
        ' already.
        If bHeatmap AndAlso Not oPlottable.Heatmap Then oPlottable.MakeHeatmap()
        ' SubProgId is one more than the highest one used by any plot of this ProgID, whatever its
        ' type, so copies stay distinct. With plots 0 and 2 present the new plot gets 3; with none
        ' it gets 0.
        Dim nSubProgID As Integer = 0
        For Each oPlot As CPlotTemplate In colPlots
            If String.Compare(oPlot.ProgID, sProgID, True) = 0 Then nSubProgID = Math.Max(nSubProgID, oPlot.SubProgId + 1)
        Next
        ' A new plot with no model goes into no chart zone; a copy goes into the same area as its
        ' model.
        Dim nArea As enuPCDChartZone = If(oLike Is Nothing, enuPCDChartZone.enuChartZoneNone, oLike.PlotArea)
        Return New CPlotTemplate(nArea, nType, CType(oPlottable, IZalviRo), sProgID, nSubProgID)
    End Function

    ''' <summary>
    ''' Makes the template's plots of a grid follow its Enabled column: an enabled row without a
    ''' plot gets one, a disabled row loses all of its plots.
    ''' </summary>
    Private Sub UpdatePlotGrid(ByVal tdbGrid As C1TrueDBGrid, ByVal dtPlots As DataTable, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean)
        If mbInit OrElse moTemplate Is Nothing OrElse dtPlots Is Nothing Then Exit Sub
        goMouse.Busy()
        Try
            ' EndEdit commits a check box that is still being edited, so the row values read below
            ' are current.
            tdbGrid.EndEdit()
            Dim colPlots As List(Of CPlotTemplate) = TemplatePlots()
            Dim bChanged As Boolean
            For Each oRow As DataRow In dtPlots.Rows
                Dim sProgID As String = CStr(oRow(COL_PROGID))
                ' A null Enabled cell counts as off.
                Dim bEnabled As Boolean = CBool(ScreenForNull(oRow(COL_ENABLED), False))
                Dim nCount As Integer = CountPlots(colPlots, sProgID, nType, bHeatmap)
                ' An enabled row that already has plots is left alone, so extra plots added by
                ' Duplicate survive.
                If bEnabled AndAlso nCount = 0 Then
                    Dim oPlot As CPlotTemplate = NewPlot(sProgID, nType, bHeatmap, Nothing, colPlots)
                    If oPlot Is Nothing Then
                        ' A plottable that cannot be created unticks its row, so the row does not
                        ' stay on without a plot.
                        oRow(COL_ENABLED) = False
                    Else
                        colPlots.Add(oPlot)
                        bChanged = True
                    End If
                ElseIf Not bEnabled AndAlso nCount > 0 Then
                    ' Every plot of that kind is removed, copies included.
                    colPlots.RemoveAll(Function(p) IsPlotOf(p, sProgID, nType, bHeatmap))
                    bChanged = True
                End If
            Next
            ' The template is touched only when at least one row needed a change.
            If bChanged Then
                SetTemplatePlots(colPlots)
                RefreshIfDirty()
            End If
            UpdateButtons()
        Finally
            goMouse.Done()
        End Try
    End Sub

    ''' <summary>Takes the Indicators tab into the template's plots.</summary>
    Friend Sub UpdateIndicatorsTab()
        UpdatePlotGrid(tdbIndicators, mdtIndicators, enuPlotType.enuPlotTypeIndicator, False)
    End Sub

    ''' <summary>Takes the Systems tab into the template's plots.</summary>
    Friend Sub UpdateSystemsTab()
        UpdatePlotGrid(tdbSystems, mdtSystems, enuPlotType.enuPlotTypeSystem, False)
    End Sub

    Friend Sub UpdateHeatmapsTab()
        UpdatePlotGrid(tdbHeatmaps, mdtHeatmaps, enuPlotType.enuPlotTypeIndicator, True)
    End Sub

    ''' <summary>The current (or first selected) row of a grid, -1 with none.</summary>
    Private Shared Function SelectedRow(ByVal tdbGrid As C1TrueDBGrid) As Integer
        If tdbGrid.SelectedRows.Count > 0 Then Return tdbGrid.SelectedRows(0)
        Return tdbGrid.Row
    End Function

    ''' <summary>One more plot of the selected row's plottable (enabling the row when it had none).</summary>
    Private Sub DuplicatePlot(ByVal tdbGrid As C1TrueDBGrid, ByVal dtPlots As DataTable, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean)
        Dim nRow As Integer = SelectedRow(tdbGrid)
        ' nRow indexes the grid's view, so the row is taken through DefaultView, whose order can
        ' differ from the table's.
        If nRow < 0 OrElse dtPlots Is Nothing OrElse nRow >= dtPlots.DefaultView.Count Then Exit Sub
        Dim oRow As DataRow = dtPlots.DefaultView(nRow).Row
        Dim sProgID As String = CStr(oRow(COL_PROGID))
        Dim colPlots As List(Of CPlotTemplate) = TemplatePlots()
        ' The first existing plot of this kind is the model. With none, NewPlot creates a new
        ' plottable with default settings.
        Dim oLike As CPlotTemplate = colPlots.Find(Function(p) IsPlotOf(p, sProgID, nType, bHeatmap))
        Dim oPlot As CPlotTemplate = NewPlot(sProgID, nType, bHeatmap, oLike, colPlots)
        If oPlot Is Nothing Then Exit Sub
        colPlots.Add(oPlot)
        SetTemplatePlots(colPlots)
        ' The row is ticked with mbInit set, so nothing writes back while the table changes; the
        ' plot was already added above.
        Dim bInit As Boolean = mbInit
        mbInit = True
        oRow(COL_ENABLED) = True
        mbInit = bInit
        RefreshIfDirty()
    End Sub

    ''' <summary>The self-test's duplicate: the first indicator gets one more plot each call.</summary>
    Friend Sub TestDuplicateIndicator()
        If mdtIndicators Is Nothing OrElse mdtIndicators.Rows.Count = 0 Then Exit Sub
        ' Selects row 0 first, because DuplicatePlot works on the selected row.
        moGridIndicators.SelectRow(0)
        moGridIndicators.UpdateRowSelections(False)
        DuplicatePlot(tdbIndicators, mdtIndicators, enuPlotType.enuPlotTypeIndicator, False)
    End Sub

    ''' <summary>Edits the first plot of the selected row in the plot properties dialog.</summary>
    Private Sub EditPlot(ByVal tdbGrid As C1TrueDBGrid, ByVal dtPlots As DataTable, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean)
        Dim nRow As Integer = SelectedRow(tdbGrid)
        If nRow < 0 OrElse dtPlots Is Nothing OrElse nRow >= dtPlots.DefaultView.Count Then Exit Sub
        Dim oRow As DataRow = dtPlots.DefaultView(nRow).Row
        Dim sProgID As String = CStr(oRow(COL_PROGID))
        Dim colPlots As List(Of CPlotTemplate) = TemplatePlots()
        ' Only the first plot of this kind is edited; other copies keep their own settings.
        Dim oPlot As CPlotTemplate = colPlots.Find(Function(p) IsPlotOf(p, sProgID, nType, bHeatmap))
        If oPlot Is Nothing OrElse oPlot.Plottable Is Nothing Then
            ' %1 becomes the row's name, which is in column 1.
            MsgBox(TL("Turn on '%1' first to edit it.", CStr(oRow(1))), MsgBoxStyle.Information, TL("Edit"))
            Exit Sub
        End If
        Dim oDialog As New frmPlottable
        ' The dialog works on the plottable object held in colPlots.
        oDialog.Initialize(CType(oPlot.Plottable, CPlottableBase), True, False, True, VTVotingEngine110.modSDK.gcolAllIndicatorObjects)
        oDialog.ShowDialog(Me)
        oDialog.Dispose()
        ' The list is set back after the dialog so the edited plottable reaches the template. The
        ' redraw is forced whether or not the template reports itself dirty.
        SetTemplatePlots(colPlots)
        RefreshIfDirty(True)
    End Sub

    ''' <summary>Turns every row of a grid off, and its plots with them.</summary>
    Private Sub AllOff(ByVal tdbGrid As C1TrueDBGrid, ByVal dtPlots As DataTable, ByVal nType As enuPlotType, ByVal bHeatmap As Boolean)
        If dtPlots Is Nothing Then Exit Sub
        Dim bInit As Boolean = mbInit
        ' The rows are unticked with mbInit set, so nothing runs for each row. With the flag
        ' restored, a single UpdatePlotGrid call then removes all the plots.
        mbInit = True
        For Each oRow As DataRow In dtPlots.Rows
            oRow(COL_ENABLED) = False
        Next
        mbInit = bInit
        UpdatePlotGrid(tdbGrid, dtPlots, nType, bHeatmap)
    End Sub

    Private Sub tdbPlots_AfterColUpdate(ByVal sender As Object, ByVal e As ColEventArgs) Handles tdbIndicators.AfterColUpdate, tdbSystems.AfterColUpdate, tdbHeatmaps.AfterColUpdate
        Dim sNativeInfo As String = String.Empty
        Try
            ' Any sender that is neither the indicators nor the systems grid is the heatmaps grid.
            If sender Is tdbIndicators Then
                UpdateIndicatorsTab()
            ElseIf sender Is tdbSystems Then
                UpdateSystemsTab()
            Else
                UpdateHeatmapsTab()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Every wrapped grid's selection change re-runs UpdateButtons.
    ''' </summary>
    Private Sub PlotGrid_SelectionChanged() Handles moGridIndicators.SelectionChanged, moGridSystems.SelectionChanged, moGridHeatmaps.SelectionChanged, moGridStops.SelectionChanged, moGridPanes.SelectionChanged
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Double-clicking a row edits it, like the button.
    ''' </summary>
    Private Sub cmdEditIndicator_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditIndicator.Click, tdbIndicators.DoubleClick
        RunHandler(Sub() EditPlot(tdbIndicators, mdtIndicators, enuPlotType.enuPlotTypeIndicator, False))
    End Sub

    Private Sub cmdEditSystem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditSystem.Click, tdbSystems.DoubleClick
        RunHandler(Sub() EditPlot(tdbSystems, mdtSystems, enuPlotType.enuPlotTypeSystem, False))
    End Sub

    Private Sub cmdEditHeatmap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditHeatmap.Click, tdbHeatmaps.DoubleClick
        RunHandler(Sub() EditPlot(tdbHeatmaps, mdtHeatmaps, enuPlotType.enuPlotTypeIndicator, True))
    End Sub

    Private Sub cmdDuplicateIndicator_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDuplicateIndicator.Click
        RunHandler(Sub() DuplicatePlot(tdbIndicators, mdtIndicators, enuPlotType.enuPlotTypeIndicator, False))
    End Sub

    Private Sub cmdDuplicateSystem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDuplicateSystem.Click
        RunHandler(Sub() DuplicatePlot(tdbSystems, mdtSystems, enuPlotType.enuPlotTypeSystem, False))
    End Sub

    Private Sub cmdDuplicateHeatmap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDuplicateHeatmap.Click
        RunHandler(Sub() DuplicatePlot(tdbHeatmaps, mdtHeatmaps, enuPlotType.enuPlotTypeIndicator, True))
    End Sub

    Private Sub cmdAllIndicatorsOff_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAllIndicatorsOff.Click
        RunHandler(Sub() AllOff(tdbIndicators, mdtIndicators, enuPlotType.enuPlotTypeIndicator, False))
    End Sub

    Private Sub cmdAllSystemsOff_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAllSystemsOff.Click
        RunHandler(Sub() AllOff(tdbSystems, mdtSystems, enuPlotType.enuPlotTypeSystem, False))
    End Sub

    Private Sub cmdAllHeatmapsOff_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAllHeatmapsOff.Click
        RunHandler(Sub() AllOff(tdbHeatmaps, mdtHeatmaps, enuPlotType.enuPlotTypeIndicator, True))
    End Sub

    Private Sub cmdEditStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditStop.Click, tdbStops.DoubleClick
        RunHandler(AddressOf EditStop)
    End Sub

    Private Sub cmdEditFulcrum_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditFulcrum.Click
        RunHandler(AddressOf EditFulcrum)
    End Sub

    ''' <summary>The edit and duplicate buttons need a selected row.</summary>
    Private Sub UpdateButtons()
        ' These buttons only need rows, because SelectedRow falls back to the current row when
        ' nothing is selected.
        cmdEditIndicator.Enabled = tdbIndicators.RowCount > 0
        cmdDuplicateIndicator.Enabled = tdbIndicators.RowCount > 0
        cmdEditSystem.Enabled = tdbSystems.RowCount > 0
        cmdDuplicateSystem.Enabled = tdbSystems.RowCount > 0
        cmdEditHeatmap.Enabled = tdbHeatmaps.RowCount > 0
        cmdDuplicateHeatmap.Enabled = tdbHeatmaps.RowCount > 0
        ' Editing a stop needs stops to be shown and exactly one stop row to be selected.
        If Not moTemplate Is Nothing Then cmdEditStop.Enabled = moTemplate.ShowStops AndAlso tdbStops.SelectedRows.Count = 1
        ' The rule buttons and menu items need a rule row of the panes grid, not a pane or area
        ' title.
        Dim bRule As Boolean = IsRuleRow(SelectedRow(tdbPanes))
        cmdPaneEditRule.Enabled = bRule
        cmdPaneDeleteRule.Enabled = bRule
        cmdPaneMoveUpRule.Enabled = bRule
        cmdPaneMoveDownRule.Enabled = bRule
        muiEditColorChartRule.Enabled = bRule
        muiDeleteColorChartRule.Enabled = bRule
        muiMoveUpColorChartRule.Enabled = bRule
        muiMoveDownColorChartRule.Enabled = bRule
    End Sub
#End Region

#Region "Trades tab"
    Private Sub txtSignalSizeMultiplier_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtSignalSizeMultiplier.Leave
        Dim sNativeInfo As String = String.Empty
        Try
            ' Also called from the Closing handler, so the box is committed before the template is
            ' saved.
            If mbInit OrElse moTemplate Is Nothing Then Exit Sub
            Dim fValue As Single
            ' Only a positive number is taken. Anything else, such as "0" or "x", puts the
            ' template's value back in the box.
            If Single.TryParse(txtSignalSizeMultiplier.Text, fValue) AndAlso fValue > 0 Then
                moTemplate.VotedSignalSizeMultiplier = fValue
                RefreshIfDirty()
            Else
                txtSignalSizeMultiplier.Text = moTemplate.VotedSignalSizeMultiplier.ToString
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Targets tab"
    Private Sub InitTargetsTab()
        ' The target method is clamped into the four presets: a stored 9 shows Custom, a negative
        ' value shows Fibonacci.
        cmbTargetMethod.SelectedIndex = Math.Max(0, Math.Min(cmbTargetMethod.Items.Count - 1, moTemplate.TargetMethod))
        For nIndex As Integer = 0 To 2
            mcolTargetChecks(nIndex).Checked = moTemplate.Target(nIndex)
            mcolTargetTexts(nIndex).Text = moTemplate.TargetPercent(nIndex).ToString
        Next
        chkPlotWithStopLevels.Checked = moTemplate.PlotWithStopLevels
        chkShowTimeProjection.Checked = moTemplate.ShowTargetProjection
        txtLossNumerator.Text = moTemplate.LossNumerator.ToString
        txtLossDenominator.Text = moTemplate.LossDenominator.ToString
        txtATRPeriods.Text = moTemplate.ATRPeriods.ToString
        chkPlotCycles.Checked = moTemplate.ShowTargetCycles
        chkPlotCycleProjection.Checked = moTemplate.PlotCycleProjection
        chkPlotRuleOfEigths.Checked = moTemplate.ShowTargetRuleOfEights
        optAllCycles.Checked = moTemplate.AllCycles
        ' Directional cycles is the option for AllCycles being False, so exactly one of the pair
        ' is checked.
        optDirectionalCycles.Checked = Not moTemplate.AllCycles
        txtCycles.Text = moTemplate.Cycles.ToString
        txtPivotSensitivity.Text = moTemplate.PivotSensitivity.ToString
        txtHorizontalProjection.Text = moTemplate.HorizontalProjection.ToString
        txtVerticalProjection.Text = moTemplate.VerticalProjection.ToString
        ' A TargetMode outside these four leaves every option unchecked, and UpdateTargetsTab
        ' would then store None.
        optDTNone.Checked = moTemplate.TargetMode = enuTargetMode.enuNone
        optDTAuto.Checked = moTemplate.TargetMode = enuTargetMode.enuAuto
        optDTLong.Checked = moTemplate.TargetMode = enuTargetMode.enuLong
        optDTShort.Checked = moTemplate.TargetMode = enuTargetMode.enuShort
        ' Without the dynamic target licence, the whole frame is greyed out, but its values are
        ' still loaded.
        fraDynamicTarget.Enabled = goSecurity.AuthorizedDynamicTarget
        ' Enables or greys out the boxes to match the check boxes just loaded.
        EnableTargets()
    End Sub

    Private Sub EnableTargets()
        For nIndex As Integer = 0 To 2
            ' A target's percent box can be edited only while its target is ticked, and the cycle
            ' options only while cycles are plotted.
            mcolTargetTexts(nIndex).Enabled = mcolTargetChecks(nIndex).Checked
        Next
        optAllCycles.Enabled = chkPlotCycles.Checked
        optDirectionalCycles.Enabled = chkPlotCycles.Checked
        txtCycles.Enabled = chkPlotCycles.Checked
    End Sub

    ''' <summary>Takes the check boxes, options and lists of the Targets tab into the template.</summary>
    Friend Sub UpdateTargetsTab()
        If mbInit OrElse moTemplate Is Nothing Then Exit Sub
        ' No selection counts as Fibonacci (index 0).
        moTemplate.TargetMethod = Math.Max(0, cmbTargetMethod.SelectedIndex)
        For nIndex As Integer = 0 To 2
            moTemplate.Target(nIndex) = mcolTargetChecks(nIndex).Checked
        Next
        moTemplate.PlotWithStopLevels = chkPlotWithStopLevels.Checked
        moTemplate.ShowTargetProjection = chkShowTimeProjection.Checked
        moTemplate.ShowTargetCycles = chkPlotCycles.Checked
        moTemplate.PlotCycleProjection = chkPlotCycleProjection.Checked
        moTemplate.ShowTargetRuleOfEights = chkPlotRuleOfEigths.Checked
        moTemplate.AllCycles = optAllCycles.Checked
        ' The options are tested in order; with none of Auto, Long or Short checked, the mode is
        ' None.
        If optDTAuto.Checked Then
            moTemplate.TargetMode = enuTargetMode.enuAuto
        ElseIf optDTLong.Checked Then
            moTemplate.TargetMode = enuTargetMode.enuLong
        ElseIf optDTShort.Checked Then
            moTemplate.TargetMode = enuTargetMode.enuShort
        Else
            moTemplate.TargetMode = enuTargetMode.enuNone
        End If
        ' Enables or greys out the dependent boxes after the check boxes change.
        EnableTargets()
        RefreshIfDirty()
    End Sub

    ''' <summary>
    ''' Every check box, option button and the method combo of the Targets tab write the whole tab
    ''' back through UpdateTargetsTab.
    ''' </summary>
    Private Sub TargetsTab_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles chkTarget1.CheckedChanged, chkTarget2.CheckedChanged, chkTarget3.CheckedChanged, chkPlotWithStopLevels.CheckedChanged, chkShowTimeProjection.CheckedChanged, chkPlotCycles.CheckedChanged, chkPlotCycleProjection.CheckedChanged, chkPlotRuleOfEigths.CheckedChanged, optAllCycles.CheckedChanged, optDirectionalCycles.CheckedChanged, optDTNone.CheckedChanged, optDTAuto.CheckedChanged, optDTLong.CheckedChanged, optDTShort.CheckedChanged, cmbTargetMethod.SelectedValueChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' An option button that was just unchecked leaves the work to the one checked.
            If TypeOf sender Is RadioButton AndAlso Not CType(sender, RadioButton).Checked Then Exit Sub
            UpdateTargetsTab()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' A number typed on the Targets tab goes into the template when the box is left; text that
    ''' is not a number (or out of range) puts the template's value back.
    ''' </summary>
    Private Sub TargetsText_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtATRPeriods.Leave, txtCycles.Leave, txtHorizontalProjection.Leave, txtLossDenominator.Leave, txtLossNumerator.Leave, txtPivotSensitivity.Leave, txtTarget1.Leave, txtTarget2.Leave, txtTarget3.Leave, txtVerticalProjection.Leave
        Dim sNativeInfo As String = String.Empty
        Try
            If mbInit OrElse moTemplate Is Nothing Then Exit Sub
            Dim oText As TextBox = CType(sender, TextBox)
            Dim fValue As Single
            ' The text is parsed once. Each branch below applies its own lower bound and then
            ' rewrites the box from the template, so the box shows what was stored: "14.6" for ATR
            ' periods is stored by CInt as 15 and shown as 15.
            Dim bValid As Boolean = Single.TryParse(oText.Text, fValue)
            ' A box found in mcolTargetTexts gives its target index; every other box is matched
            ' one by one below.
            Dim nTarget As Integer = Array.IndexOf(mcolTargetTexts, oText)
            If nTarget >= 0 Then
                ' A target percent must be above zero, and it keeps its fraction.
                If bValid AndAlso fValue > 0 Then moTemplate.TargetPercent(nTarget) = fValue
                oText.Text = moTemplate.TargetPercent(nTarget).ToString
            ElseIf oText Is txtATRPeriods Then
                ' Periods, cycles and the loss ratio's parts must be at least 1 and are rounded to
                ' whole numbers.
                If bValid AndAlso fValue >= 1 Then moTemplate.ATRPeriods = CInt(fValue)
                oText.Text = moTemplate.ATRPeriods.ToString
            ElseIf oText Is txtCycles Then
                If bValid AndAlso fValue >= 1 Then moTemplate.Cycles = CInt(fValue)
                oText.Text = moTemplate.Cycles.ToString
            ElseIf oText Is txtLossNumerator Then
                If bValid AndAlso fValue >= 1 Then moTemplate.LossNumerator = CInt(fValue)
                oText.Text = moTemplate.LossNumerator.ToString
            ElseIf oText Is txtLossDenominator Then
                If bValid AndAlso fValue >= 1 Then moTemplate.LossDenominator = CInt(fValue)
                oText.Text = moTemplate.LossDenominator.ToString
            ElseIf oText Is txtPivotSensitivity Then
                ' Pivot sensitivity must be above zero and keeps its fraction.
                If bValid AndAlso fValue > 0 Then moTemplate.PivotSensitivity = fValue
                oText.Text = moTemplate.PivotSensitivity.ToString
            ElseIf oText Is txtHorizontalProjection Then
                ' Projections may be zero; the horizontal one is rounded to a whole number, the
                ' vertical one is kept as typed.
                If bValid AndAlso fValue >= 0 Then moTemplate.HorizontalProjection = CInt(fValue)
                oText.Text = moTemplate.HorizontalProjection.ToString
            ElseIf oText Is txtVerticalProjection Then
                If bValid AndAlso fValue >= 0 Then moTemplate.VerticalProjection = fValue
                oText.Text = moTemplate.VerticalProjection.ToString
            End If
            ' Runs even when a value was refused; RefreshIfDirty does nothing unless the template
            ' is dirty.
            RefreshIfDirty()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "TradeScopes tab"
    Private Sub InitTradeScopesTab()
        ' Init removes the tab when TradeScope is not licensed, and the control is then not
        ' filled.
        If Not tabsMain.TabPages.Contains(tabTradeScopes) Then Exit Sub
        ctlTradeScopeSettings1.SetControlSize(lblctlTradeScopeSettings)
        ' Initialize fills the control without raising UpdateTradeScopeTab, so loading does not
        ' write back into the template.
        ctlTradeScopeSettings1.Initialize(moTemplate.TradeScope, moTemplate.SymbolTradeScope, moTemplate.TradeScopeLowColor, moTemplate.TradeScopeMiddleColor, moTemplate.TradeScopeHighColor, moTemplate.TradeScopeLowColorValue, moTemplate.TradeScopeMiddleColorValue, moTemplate.TradeScopeHighColorValue, moTemplate.HorizontalMargin, moTemplate.AdjustVerticalScale, moTemplate.TradeScopePlotHistorical)
    End Sub

    Private Sub ctlTradeScopeSettings1_UpdateTradeScopeTab(ByVal sTradeScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nHorizontalMargin As Integer, ByVal bAdjustVerticalScale As Boolean, ByVal bPlotHistorical As Boolean) Handles ctlTradeScopeSettings1.UpdateTradeScopeTab
        Dim sNativeInfo As String = String.Empty
        Try
            ' The control already suppresses its own events while it loads; this check also covers
            ' the form's own loading.
            If mbInit OrElse moTemplate Is Nothing Then Exit Sub
            moTemplate.TradeScope = sTradeScope
            moTemplate.SymbolTradeScope = bSymbol
            moTemplate.TradeScopeLowColor = nLowColor
            moTemplate.TradeScopeMiddleColor = nMiddleColor
            moTemplate.TradeScopeHighColor = nHighColor
            moTemplate.TradeScopeLowColorValue = fLowColorValue
            moTemplate.TradeScopeMiddleColorValue = fMiddleColorValue
            moTemplate.TradeScopeHighColorValue = fHighColorValue
            moTemplate.HorizontalMargin = nHorizontalMargin
            moTemplate.AdjustVerticalScale = bAdjustVerticalScale
            moTemplate.TradeScopePlotHistorical = bPlotHistorical
            ' Every TradeScope value is assigned on each event, and the redraw happens only if the
            ' template became dirty.
            RefreshIfDirty()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Color Charts tab"
    ''' <summary>The areas of a pane that a rule can colour.</summary>
    Private Shared Function PaneAreas(ByVal nZone As enuPCDChartZone) As String()
        ' The standard areas of each pane are listed even when the pane has no rules. The first
        ' one is used by AddEditRule when a row has no area.
        Select Case nZone
            Case enuPCDChartZone.enuChartZonePricePlot : Return New String() {"Bar", "Bar Edge", "Background"}
            Case enuPCDChartZone.enuChartZoneVolumePlot : Return New String() {"Volume", "Background"}
            Case Else : Return New String() {"Background"}
        End Select
    End Function

    ''' <summary>
    ''' The rows of the colour chart grid: a title row for each pane (price, volume and the panes
    ''' the template's rules use), a title row for each of its areas, and a row for each rule.
    ''' </summary>
    Private Sub InitColorChartsTab()
        If Not mdtPanes Is Nothing Then mdtPanes.Dispose()
        ' Row Type, Pane, Chart Zone and Area place each row; Priority, Criteria Rule, Color and
        ' Symbol hold a rule's data and are null on title rows.
        mdtPanes = New DataTable
        mdtPanes.Columns.Add("Row Type", GetType(String))
        mdtPanes.Columns.Add("Pane", GetType(String))
        mdtPanes.Columns.Add("Chart Zone", GetType(Integer))
        mdtPanes.Columns.Add("Area", GetType(String))
        mdtPanes.Columns.Add("Priority", GetType(Integer))
        mdtPanes.Columns.Add("Criteria Rule", GetType(String))
        mdtPanes.Columns.Add("Color", GetType(String))
        mdtPanes.Columns.Add("Symbol", GetType(String))

        ' The price and volume panes always appear first, followed by any other zones used by the
        ' template's colour chart, in its order.
        Dim colZones As New List(Of enuPCDChartZone)(New enuPCDChartZone() {enuPCDChartZone.enuChartZonePricePlot, enuPCDChartZone.enuChartZoneVolumePlot})
        Dim oColorChart As CColorChart = moTemplate.ColorChart
        For nPane As Integer = 0 To oColorChart.Count - 1
            If Not colZones.Contains(oColorChart(nPane).ChartZone) Then colZones.Add(oColorChart(nPane).ChartZone)
        Next
        For Each nZone As enuPCDChartZone In colZones
            ' The CColorPane is built only for its display name.
            Dim oPaneName As New CColorPane(nZone)
            mdtPanes.Rows.Add(New Object() {ROW_TYPE_PANE_TITLE, oPaneName.Name, CInt(nZone), DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value})
            ' The standard areas come first, then any extra areas that the template's rules use.
            Dim colAreas As New List(Of String)(PaneAreas(nZone))
            Dim nPaneIndex As Integer = oColorChart.IndexOf(nZone)
            If nPaneIndex >= 0 Then
                For nArea As Integer = 0 To oColorChart(nPaneIndex).Count - 1
                    If Not colAreas.Contains(oColorChart(nPaneIndex)(nArea).Area) Then colAreas.Add(oColorChart(nPaneIndex)(nArea).Area)
                Next
            End If
            For Each sArea As String In colAreas
                mdtPanes.Rows.Add(New Object() {ROW_TYPE_AREA_TITLE, oPaneName.Name, CInt(nZone), sArea, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value})
                ' A pane or area without rules shows only its title row.
                If nPaneIndex < 0 Then Continue For
                Dim nAreaIndex As Integer = oColorChart(nPaneIndex).IndexOf(sArea)
                If nAreaIndex < 0 Then Continue For
                Dim oArea As CColorPaneArea = oColorChart(nPaneIndex)(nAreaIndex)
                For nRule As Integer = 0 To oArea.Count - 1
                    ' A rule row carries the priority from oArea(nRule), the rule text, the colour
                    ' as the text of its OLE integer, and the symbol.
                    mdtPanes.Rows.Add(New Object() {ROW_TYPE_DATA, oPaneName.Name, CInt(nZone), sArea, oArea(nRule), oArea.Rule(nRule), CStr(oArea.Color(nRule)), oArea.Symbol(nRule)})
                Next
            Next
        Next
        ' Marks the rows as unchanged, so the first RowState seen later reflects real edits.
        mdtPanes.AcceptChanges()

        CGrid.InitGrid(tdbPanes)
        tdbPanes.SetDataBinding(mdtPanes, "", True)
        ' Sorting is off because the meaning of a row depends on its place: each title row sits
        ' above its areas and rules.
        tdbPanes.AllowSort = False
        ' Only Priority, rule, colour and symbol are shown; the other columns stay in the table
        ' for lookups.
        For Each sHidden As String In New String() {"Row Type", "Pane", "Chart Zone", "Area"}
            tdbPanes.Splits(0).DisplayColumns(sHidden).Visible = False
        Next
        For Each sShown As String In New String() {"Priority", "Criteria Rule", "Color", "Symbol"}
            tdbPanes.Splits(0).DisplayColumns(sShown).OwnerDraw = True
            tdbPanes.Splits(0).DisplayColumns(sShown).Locked = True
        Next
        tdbPanes.Splits(0).DisplayColumns("Priority").Width = 60
        tdbPanes.Splits(0).DisplayColumns("Color").Width = 50
        tdbPanes.Splits(0).DisplayColumns("Symbol").Width = 70
    End Sub

    Private Function IsRuleRow(ByVal nRow As Integer) As Boolean
        ' The grid row number is used as the table index, which relies on the grid showing rows in
        ' table order (sorting is off).
        If mdtPanes Is Nothing OrElse nRow < 0 OrElse nRow >= mdtPanes.Rows.Count Then Return False
        Return CStr(ScreenForNull(mdtPanes.Rows(nRow)("Row Type"), "")) = ROW_TYPE_DATA
    End Function

    ''' <summary>
    ''' Adds a rule (bAdd) to the area of row nRow (the price bars when -1), or changes the rule of
    ''' row nRow, in a small dialog that starts with sRule; the template's events update the grid.
    ''' </summary>
    Friend Sub AddEditRule(ByVal nRow As Integer, ByVal bAdd As Boolean, ByVal sRule As String)
        ' Defaults for a click with no row: a new rule on the price pane's Bar area with colour
        ' &HFF& and no symbol.
        Dim nZone As enuPCDChartZone = enuPCDChartZone.enuChartZonePricePlot
        Dim sArea As String = "Bar"
        Dim nPriority As Integer
        Dim nColor As Integer = &HFF&
        Dim sSymbol As String = String.Empty
        If Not mdtPanes Is Nothing AndAlso nRow >= 0 AndAlso nRow < mdtPanes.Rows.Count Then
            Dim oRow As DataRow = mdtPanes.Rows(nRow)
            nZone = CType(CInt(oRow("Chart Zone")), enuPCDChartZone)
            ' A pane title row has no area, so the pane's first standard area is used; a price
            ' pane title adds its rule to Bar.
            sArea = CStr(ScreenForNull(oRow("Area"), PaneAreas(nZone)(0)))
            If CStr(oRow("Row Type")) = ROW_TYPE_DATA Then
                nPriority = CInt(oRow("Priority"))
                If Not bAdd Then
                    ' An sRule passed in takes priority over the row's own rule text.
                    If String.IsNullOrEmpty(sRule) Then sRule = CStr(ScreenForNull(oRow("Criteria Rule"), ""))
                    ' The colour is stored in the grid as text; Val reads it back, and an empty
                    ' cell gives 0.
                    nColor = CInt(Val(ScreenForNull(oRow("Color"), "0")))
                    sSymbol = CStr(ScreenForNull(oRow("Symbol"), ""))
                End If
            ElseIf Not bAdd Then
                ' Edit on a title row becomes an add to that row's area; nPriority stays 0, but it
                ' is unused then.
                bAdd = True
            End If
        ElseIf Not bAdd Then
            ' Edit with no row does nothing; add with no row uses the defaults above.
            Exit Sub
        End If
        ' A cancelled dialog or a blank formula changes nothing.
        If Not EditRuleDialog(sRule, nColor, sSymbol) Then Exit Sub
        If bAdd Then
            moTemplate.ColorChart.AddColorChartRule(nZone, sArea, sRule, nColor, sSymbol)
        Else
            ' The rule is found by its zone, area and priority; the template's events then update
            ' the grid row.
            moTemplate.ColorChart.ChangeColorChartRule(nZone, sArea, nPriority, sRule, nColor, sSymbol)
        End If
    End Sub

    ''' <summary>The rule dialog: formula, colour and symbol; False when cancelled or the formula is empty.</summary>
    Private Function EditRuleDialog(ByRef sRule As String, ByRef nColor As Integer, ByRef sSymbol As String) As Boolean
        ' Using disposes the temporary form and each control declared here on every exit,
        ' including the early Return.
        Using oForm As New Form, txtRule As New TextBox, lblColor As New Label, cmdColor As New Button, txtSymbol As New TextBox, cmdOK As New Button, cmdCancel As New Button
            oForm.Text = TL("Color Chart Rule")
            oForm.FormBorderStyle = FormBorderStyle.FixedDialog
            oForm.StartPosition = FormStartPosition.CenterParent
            oForm.MinimizeBox = False
            oForm.MaximizeBox = False
            oForm.ShowInTaskbar = False
            oForm.ClientSize = New Size(380, 130)
            oForm.Controls.Add(New Label With {.Text = TL("Criteria rule:"), .Location = New Point(8, 12), .Size = New Size(80, 18)})
            txtRule.SetBounds(92, 10, 280, 20)
            ' A null rule or symbol starts as empty text.
            txtRule.Text = If(sRule, "")
            oForm.Controls.Add(New Label With {.Text = TL("Color:"), .Location = New Point(8, 40), .Size = New Size(80, 18)})
            lblColor.SetBounds(92, 38, 40, 20)
            lblColor.BorderStyle = BorderStyle.FixedSingle
            lblColor.BackColor = ColorTranslator.FromOle(nColor)
            cmdColor.SetBounds(136, 38, 28, 20)
            cmdColor.Text = "..."
            ' The swatch button reuses the form's ColorDialog1, without loading the saved custom
            ' colours.
            AddHandler cmdColor.Click, Sub()
                                           ColorDialog1.Color = lblColor.BackColor
                                           If ColorDialog1.ShowDialog(oForm) = DialogResult.OK Then lblColor.BackColor = ColorDialog1.Color
                                       End Sub
            oForm.Controls.Add(New Label With {.Text = TL("Symbol:"), .Location = New Point(8, 68), .Size = New Size(80, 18)})
            txtSymbol.SetBounds(92, 66, 100, 20)
            txtSymbol.Text = If(sSymbol, "")
            cmdOK.SetBounds(212, 98, 76, 24)
            cmdOK.Text = TL("OK")
            cmdOK.DialogResult = DialogResult.OK
            cmdCancel.SetBounds(296, 98, 76, 24)
            cmdCancel.Text = TL("Cancel")
            cmdCancel.DialogResult = DialogResult.Cancel
            oForm.Controls.AddRange(New Control() {txtRule, lblColor, cmdColor, txtSymbol, cmdOK, cmdCancel})
            oForm.AcceptButton = cmdOK
            oForm.CancelButton = cmdCancel
            ' A blank formula counts as cancelled even after OK, and the ByRef values then stay as
            ' they came in.
            If oForm.ShowDialog(Me) <> DialogResult.OK OrElse txtRule.Text.Trim.Length = 0 Then Return False
            sRule = txtRule.Text.Trim
            ' The colour goes back as an OLE integer, the form the template stores.
            nColor = ColorTranslator.ToOle(lblColor.BackColor)
            sSymbol = txtSymbol.Text.Trim
            Return True
        End Using
    End Function

    ''' <summary>Moves the selected rule up (-1) or down (+1) in its area's priorities.</summary>
    Private Sub MoveRule(ByVal nDirection As Integer)
        Dim nRow As Integer = SelectedRow(tdbPanes)
        ' Only rule rows can move; title rows are ignored.
        If Not IsRuleRow(nRow) Then Exit Sub
        Dim oRow As DataRow = mdtPanes.Rows(nRow)
        ' The template reorders the rule within its area by priority; -1 moves it up and +1 moves
        ' it down.
        moTemplate.ColorChart.MoveColorChartRule(CType(CInt(oRow("Chart Zone")), enuPCDChartZone), CStr(oRow("Area")), CInt(oRow("Priority")), nDirection)
        ' The grid selection moves one row in the same direction, to follow the rule.
        moGridPanes.SelectRow(nRow + nDirection)
        moGridPanes.UpdateRowSelections(False)
        moTemplate.Refresh()
    End Sub

    ''' <summary>The grid row of a rule (its pane's zone, its area, its priority), -1 when absent.</summary>
    Private Function FindRuleRow(ByVal oTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nPriority As Integer) As Integer
        ' Matches by zone, area (compared without regard to case) and priority. Title rows have a
        ' null priority, read as 0, so a priority of 1 or more never matches them.
        Dim oPane As CColorPane = oTemplate.ColorChart(nPaneIndex)
        Dim sArea As String = oPane(nAreaIndex).Area
        For nRow As Integer = 0 To mdtPanes.Rows.Count - 1
            Dim oRow As DataRow = mdtPanes.Rows(nRow)
            ' Deleted rows cannot be read, so they are skipped.
            If oRow.RowState = DataRowState.Deleted Then Continue For
            If CInt(oRow("Chart Zone")) = oPane.ChartZone AndAlso String.Compare(CStr(ScreenForNull(oRow("Area"), "")), sArea, True) = 0 AndAlso CInt(ScreenForNull(oRow("Priority"), 0)) = nPriority Then Return nRow
        Next
        Return -1
    End Function

    Private Sub moTemplate_ColorChartRuleAdded(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer) Handles moTemplate.ColorChartRuleAdded
        Dim sNativeInfo As String = String.Empty
        Try
            ' Additions that arrive before InitColorChartsTab has built the table are ignored.
            If mdtPanes Is Nothing Then Exit Sub
            Dim oPane As CColorPane = oChartTemplate.ColorChart(nPaneIndex)
            Dim oArea As CColorPaneArea = oPane(nAreaIndex)
            ' The new rule goes below the last row of its area (or of its pane, when the area is new).
            Dim nInsert As Integer = -1
            Dim nPaneRow As Integer = -1
            ' Scans the zone's rows: nPaneRow ends on the pane's last row, and nInsert on the last
            ' row of the rule's area.
            For nRow As Integer = 0 To mdtPanes.Rows.Count - 1
                Dim oRow As DataRow = mdtPanes.Rows(nRow)
                If CInt(oRow("Chart Zone")) <> oPane.ChartZone Then Continue For
                If nPaneRow < 0 Then nPaneRow = nRow
                nPaneRow = nRow
                ' A pane title's area is null, read as an empty string, so it never matches a
                ' named area.
                If String.Compare(CStr(ScreenForNull(oRow("Area"), "")), oArea.Area, True) = 0 Then nInsert = nRow
            Next
            If nInsert < 0 Then
                ' A zone that is not in the grid yet gets its pane title at the end of the table.
                If nPaneRow < 0 Then
                    mdtPanes.Rows.Add(New Object() {ROW_TYPE_PANE_TITLE, oPane.Name, CInt(oPane.ChartZone), DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value})
                    nPaneRow = mdtPanes.Rows.Count - 1
                End If
                Dim oAreaRow As DataRow = mdtPanes.NewRow
                oAreaRow.ItemArray = New Object() {ROW_TYPE_AREA_TITLE, oPane.Name, CInt(oPane.ChartZone), oArea.Area, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value}
                ' A new area title goes straight after the pane's last row, and the rule goes
                ' right below it.
                mdtPanes.Rows.InsertAt(oAreaRow, nPaneRow + 1)
                nInsert = nPaneRow + 1
            End If
            Dim oNewRow As DataRow = mdtPanes.NewRow
            oNewRow.ItemArray = New Object() {ROW_TYPE_DATA, oPane.Name, CInt(oPane.ChartZone), oArea.Area, oArea(nRuleIndex), oArea.Rule(nRuleIndex), CStr(oArea.Color(nRuleIndex)), oArea.Symbol(nRuleIndex)}
            ' Example: a Bar title at row 1 with rules at rows 2 and 3 gives nInsert 3, so the new
            ' rule is inserted at row 4.
            mdtPanes.Rows.InsertAt(oNewRow, nInsert + 1)
            ' The new rule is selected, so the rule buttons apply to it at once.
            moGridPanes.SelectRow(nInsert + 1)
            moGridPanes.UpdateRowSelections(False)
            UpdateButtons()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moTemplate_ColorChartRuleChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String) Handles moTemplate.ColorChartRuleChanged
        Dim sNativeInfo As String = String.Empty
        Try
            If mdtPanes Is Nothing Then Exit Sub
            ' Rule indexes from the event start at 0 and grid priorities at 1, so rule index 0 is
            ' looked up as priority 1.
            Dim nRow As Integer = FindRuleRow(oChartTemplate, nPaneIndex, nAreaIndex, nRuleIndex + 1)
            If nRow >= 0 Then mdtPanes.Rows(nRow)("Criteria Rule") = oChartTemplate.ColorChart(nPaneIndex)(nAreaIndex).Rule(nRuleIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moTemplate_ColorChartColorChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldColor As Integer) Handles moTemplate.ColorChartColorChanged
        Dim sNativeInfo As String = String.Empty
        Try
            If mdtPanes Is Nothing Then Exit Sub
            Dim nRow As Integer = FindRuleRow(oChartTemplate, nPaneIndex, nAreaIndex, nRuleIndex + 1)
            ' The colour is written as text, the same form InitColorChartsTab uses.
            If nRow >= 0 Then mdtPanes.Rows(nRow)("Color") = CStr(oChartTemplate.ColorChart(nPaneIndex)(nAreaIndex).Color(nRuleIndex))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moTemplate_ColorChartSymbolChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String) Handles moTemplate.ColorChartSymbolChanged
        Dim sNativeInfo As String = String.Empty
        Try
            If mdtPanes Is Nothing Then Exit Sub
            Dim nRow As Integer = FindRuleRow(oChartTemplate, nPaneIndex, nAreaIndex, nRuleIndex + 1)
            If nRow >= 0 Then mdtPanes.Rows(nRow)("Symbol") = oChartTemplate.ColorChart(nPaneIndex)(nAreaIndex).Symbol(nRuleIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdPaneAddRule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPaneAddRule.Click, muiAddColorChartRule.Click
        ' Adds to the area of the selected row, or to the price bars when no row is selected.
        RunHandler(Sub() AddEditRule(SelectedRow(tdbPanes), True, String.Empty))
    End Sub

    Private Sub cmdPaneEditRule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPaneEditRule.Click, muiEditColorChartRule.Click
        RunHandler(Sub() AddEditRule(SelectedRow(tdbPanes), False, String.Empty))
    End Sub

    Private Sub tdbPanes_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles tdbPanes.DoubleClick
        RunHandler(Sub()
                       Dim nRow As Integer = SelectedRow(tdbPanes)
                       ' Double-clicking a title row adds a rule to its area; double-clicking a
                       ' rule row edits that rule.
                       AddEditRule(nRow, Not IsRuleRow(nRow), String.Empty)
                   End Sub)
    End Sub

    Private Sub cmdPaneMoveUpRule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPaneMoveUpRule.Click, muiMoveUpColorChartRule.Click
        RunHandler(Sub() MoveRule(-1))
    End Sub

    Private Sub cmdPaneMoveDownRule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPaneMoveDownRule.Click, muiMoveDownColorChartRule.Click
        RunHandler(Sub() MoveRule(1))
    End Sub
#End Region

#Region "Templates"
    Private Sub chkDefaultTemplate_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkDefaultTemplate.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Ignored while loading, and when there is no manager or template to set.
            If mbInit OrElse moTemplateMgr Is Nothing OrElse moTemplate Is Nothing Then Exit Sub
            If chkDefaultTemplate.Checked Then
                ' Makes this template the default by name; unticking it clears the default only if
                ' this template is the default.
                moTemplateMgr.DefaultTemplate = moTemplate.Name
            ElseIf String.Compare(moTemplateMgr.DefaultTemplate, moTemplate.Name, True) = 0 Then
                ' No default template: new charts take a plain one (the manager's own case).
                moTemplateMgr.DefaultTemplate = ""
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>Folders of the template chooser can't be chosen.</summary>
    Private Sub cmbTemplates_BeforeSelect(ByVal sender As Object, ByVal Node As TreeNode, ByRef Cancel As Boolean) Handles cmbTemplates.BeforeSelect
        ' Nodes without a tag can still be selected.
        If Node Is Nothing OrElse Node.Tag Is Nothing Then Exit Sub
        ' Cancelling the selection keeps the current template shown when a folder is clicked.
        If CType(Node.Tag, CDirectoryTree).IsDirectory Then Cancel = True
    End Sub

    ''' <summary>Another template chosen: the current one is saved when changed, the tabs show the new one.</summary>
    Private Sub cmbTemplates_AfterSelect(ByVal sender As Object) Handles cmbTemplates.AfterSelect
        Dim sNativeInfo As String = String.Empty
        Try
            ' Selections made while Init or SaveAsTemplate fill the tree are ignored.
            If mbInit OrElse moTemplateMgr Is Nothing Then Exit Sub
            Dim oNode As TreeNode = cmbTemplates.SelectedNode
            If oNode Is Nothing OrElse oNode.Tag Is Nothing OrElse CType(oNode.Tag, CDirectoryTree).IsDirectory Then Exit Sub
            ' Loads the template from the manager by the node's name.
            Dim oNew As CChartTemplate = moTemplateMgr.GetTemplate(CType(oNode.Tag, CDirectoryTree).Name, False)
            ' Picking the template already shown does nothing.
            If oNew Is Nothing OrElse oNew Is moTemplate Then Exit Sub
            If Not moCustomTemplate Is Nothing Then
                ' Editing a chart's custom template: the chooser picks what Copy to Custom copies.
                cmdCopyToCustom.Enabled = True
                Exit Sub
            End If
            ' The old template is saved before moTemplate is replaced, so its pending edits are
            ' not lost.
            SaveTemplate()
            moTemplate = oNew
            ' Refills every tab from the newly chosen template.
            InitTabs()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>The settings of the template chosen above go into the chart's custom template.</summary>
    Private Sub cmdCopyToCustom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCopyToCustom.Click
        Dim sNativeInfo As String = String.Empty
        Try
            If moCustomTemplate Is Nothing OrElse moTemplateMgr Is Nothing Then Exit Sub
            Dim oNode As TreeNode = cmbTemplates.SelectedNode
            If oNode Is Nothing OrElse oNode.Tag Is Nothing OrElse CType(oNode.Tag, CDirectoryTree).IsDirectory Then Exit Sub
            Dim oSource As CChartTemplate = moTemplateMgr.GetTemplate(CType(oNode.Tag, CDirectoryTree).Name, False)
            If oSource Is Nothing Then Exit Sub
            ' The source template is written into a CIni made without a file, and the custom
            ' template loads all its settings from there. The custom template is then saved and
            ' shown.
            Dim oIni As New CIni
            oSource.SaveEx(oIni)
            moCustomTemplate.Load(oIni)
            moCustomTemplate.Save()
            ' The form switches to the custom template, so the tabs show what was copied and Copy
            ' to Custom turns off again.
            moTemplate = moCustomTemplate
            InitTabs()
            ' Redraws the charts that use the custom template.
            moTemplate.Refresh()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the template under a new name (a new .vtd beside it) and goes on with the copy;
    ''' returns it, or Nothing when the name is taken, reserved or not a file name.
    ''' </summary>
    Friend Function SaveAsTemplate(ByVal sNewName As String, ByRef sError As String) As CChartTemplate
        sError = String.Empty
        If moTemplateMgr Is Nothing OrElse moTemplate Is Nothing Then Return Nothing
        ' A null name becomes empty and is trimmed before every check.
        sNewName = If(sNewName, "").Trim
        If sNewName.Length = 0 Then Return Nothing
        ' The strategy template's name is refused whatever its case.
        If String.Compare(sNewName, moTemplateMgr.STRATEGY_TEMPLATE, True) = 0 Then
            sError = TL("Reserved file name")
            Return Nothing
        End If
        ' ValidTemplateName fills sError when it refuses a name.
        If Not moTemplateMgr.ValidTemplateName(sNewName, sError) Then Return Nothing
        ' An existing template of that name is never overwritten.
        If Not moTemplateMgr.GetTemplate(sNewName, False) Is Nothing Then
            sError = TL("The template '%1' already exists!", sNewName)
            Return Nothing
        End If
        ' The manager makes the copy.
        moTemplateMgr.Duplicate(moTemplate, sNewName)
        ' The copy is fetched back from the manager; if it cannot be found, the form keeps the
        ' current template.
        Dim oNew As CChartTemplate = moTemplateMgr.GetTemplate(sNewName, False)
        If oNew Is Nothing Then Return Nothing
        ' From here on the form edits the copy; the template it came from is not written by this
        ' method.
        moTemplate = oNew
        ' mbInit is set while the tree is rebuilt, so selecting the new node does not trigger
        ' AfterSelect's template switch.
        mbInit = True
        InitializeTemplatesTreeView(cmbTemplates.TreeView, moTemplateMgr.TemplateTree, moTemplateMgr.DefaultTemplate, sNewName)
        mbInit = False
        InitTabs()
        Return oNew
    End Function

    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveAs.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' InputBox returns an empty string when cancelled, which the next line treats as no
            ' name.
            Dim sNewName As String = InputBox(TL("Enter the name for the template"), TL("Save Template As"))
            If sNewName.Trim.Length = 0 Then Exit Sub
            Dim sError As String = String.Empty
            ' A message appears only when SaveAsTemplate gave one; a copy that could not be
            ' fetched back stays silent.
            If SaveAsTemplate(sNewName, sError) Is Nothing AndAlso sError.Length > 0 Then
                MessageBox.Show(Me, sError, TL("Save Template As"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>Writes the template to its file when it changed.</summary>
    Private Sub SaveTemplate()
        If moTemplate Is Nothing Then Exit Sub
        ' A number still being typed counts.
        If TypeOf ActiveControl Is TextBox Then TargetsText_Leave(ActiveControl, EventArgs.Empty)
        If moTemplate.Dirty Then moTemplate.Save()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>Closing saves the changed template and the form's own settings.</summary>
    Private Sub frmChartOptions_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim sNativeInfo As String = String.Empty
        Try
            ' The signal size box is committed first, as SaveTemplate does for the active text
            ' box, so the saved template holds its value.
            txtSignalSizeMultiplier_Leave(txtSignalSizeMultiplier, EventArgs.Empty)
            SaveTemplate()
            ' The form's own settings are saved after the template: custom colours and grid
            ' layouts.
            SaveSettings()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>The selected tab's buttons follow its selection.</summary>
    Private Sub tabsMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tabsMain.SelectedIndexChanged
        ' Switching tabs refreshes the buttons for the grids.
        Dim sNativeInfo As String = String.Empty
        Try
            UpdateButtons()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>The charts of the template redraw when a change made it dirty (or always, bAlways).</summary>
    Private Sub RefreshIfDirty(Optional ByVal bAlways As Boolean = False)
        If moTemplate Is Nothing Then Exit Sub
        ' bAlways is used by EditPlot, which redraws after the dialog whether or not the template
        ' reports itself dirty.
        If bAlways OrElse moTemplate.Dirty Then moTemplate.Refresh()
    End Sub

    ''' <summary>Runs a button's work, logging what it throws.</summary>
    Private Sub RunHandler(ByVal oWork As Action)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The work runs inside the same native-exception filter and logging as the other
            ' handlers, so one click handler needs no Try block of its own.
            oWork()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>The template the form shows.</summary>
    Friend ReadOnly Property Template() As CChartTemplate
        Get
            Return moTemplate
        End Get
    End Property
#End Region

End Class
