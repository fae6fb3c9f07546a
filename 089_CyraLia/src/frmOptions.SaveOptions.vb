' Copies the options dialog's control values into the ini store through goGlobals.goIni.SaveData,
' and pushes many of them into live runtime state. That live state includes goGlobals properties,
' the chart template manager, goIDataServer, goWorld's group trader settings and the OmniVest
' callback. The single SaveOptions method runs top to bottom, turning checkbox, radio, combo and
' text values into booleans, enum values, indexes and numbers. Text boxes are converted with CSng
' or CInt as they stand, so their contents must already be numeric. A conversion error stops the
' method with the earlier keys already written and the later ones not.
Imports ZenveLor
Imports VelnoMex

Partial Public Class frmOptions
    Inherits ZenveLor.frmBase

#Region " friends and directly-usable interfaces "

    ''' <summary>
    ''' Key names used inside the ini sections; renaming any of them leaves previously saved values
    ''' under the old key, unread.
    ''' </summary>
    Private Const INI_ITEM_FOLIOFN_ON_STARTUP As String = "Launch FOLIOfn on Startup"
    Private Const INI_ITEM_STARTUP_CHOOSE_PROFILE As String = "Choose Profile on Startup"

    ''' <summary>
    ''' Section name used only for the focus-list separate flag below.
    ''' </summary>
    Private Const INI_SECT_FOCUS_LIST As String = "Focus List"
    Private Const INI_ITEM_SEPERATE As String = "Foli Seperate"
    Private Const QUICKSTARTINIITEM As String = "DisplayQuickStart"

#End Region


#Region " private members "

#End Region

    ''' <summary>
    ''' Writes every option in one pass and applies the runtime-affecting ones at once, so changes
    ''' take effect without restarting the form or application.
    ''' </summary>
    Private Sub SaveOptions()

        goGlobals.goIni.SaveData(INI_SECT_GENERAL, QUICKSTARTINIITEM, chkQuickStart.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_FOLIOFN_ON_STARTUP, chkFoliofnStartup.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_STARTUP_CHOOSE_PROFILE, optStartupChooseProfile.Checked)
        ' The timeout is stored as a Single parsed from the text box, so a fractional entry such
        ' as 2.5 is kept rather than truncated.
        goGlobals.goIni.SaveData("WEB", "InternetTimeout", CSng(txtConnectTime.Text))
        goGlobals.goIni.SaveData(INI_SECT_SIG_SETTINGS, INI_ITEM_SIG_TOLERANCE, CInt(txtSigTolerance.Text))
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ConfirmConnection", chkAskRTConnect.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "InterPlaySort", chkPlaySort.Checked)

        ' The same history-bar choice is written to both the ChartBook section and the options
        ' section, so code reading either key sees one value.
        goGlobals.goIni.SaveData("ChartBook", "UseHistoryBar", optPlaybackHistoryBar.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "UseHistoryBar", optPlaybackHistoryBar.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ConfirmClose", chkConfirmClose.Checked)

        ' If nothing is selected, CInt of Nothing yields 0 and the else branch stores the fallback
        ' size 8; a selection of "10" stores and applies 10.
        If CInt(cmbFontSize.SelectedItem) > 0 Then
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "GridFontSize", CInt(cmbFontSize.SelectedItem))
            goGlobals.GridFontSize = CInt(cmbFontSize.SelectedItem)
        Else
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "GridFontSize", 8)
            goGlobals.GridFontSize = 8
        End If


        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ImportIntoOnePlate", chkImportOnePlate.Checked)

        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "FLClockViewNormal", optNormal.Checked)
        goGlobals.goIni.SaveData(INI_SECT_GROUPVIEW, "MeasChart", optMeasChart.Checked)

        ' The group signal settings are built from a member voting method and the form's controls,
        ' then handed to goWorld as one structure. The percentage field is divided by 100, so an
        ' entry of 25 becomes 0.25.
        mtGroupSignalSettings.nVotingMethod = mnVotingMethod
        mtGroupSignalSettings.bRunStrategiesOnGroupSymbols = optChart.Checked
        mtGroupSignalSettings.fPercentage = CSng(txtPercent.Text) / 100
        mtGroupSignalSettings.nLoopBack = CInt(txtBars.Text)
        goWorld.SaveGroupTraderSettings(False, mtGroupSignalSettings)

        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "FutureBars", chkFutureBars.Checked)

        ' Globals are set alongside the ini writes so data adjustments in the running session
        ' follow the new checkboxes immediately.
        goGlobals.OmniDataSplitAdjustment = chkAutoStockSplits.Checked
        goGlobals.OmniDataDividendsAdjustment = chkAutoStockDividends.Checked
        goGlobals.OmniDataDistributionsAdjustment = chkAutoFundDistributions.Checked
        goGlobals.goIni.SaveData(INI_SECT_DATA, "AutoStockSplits", chkAutoStockSplits.Checked)
        goGlobals.goIni.SaveData(INI_SECT_DATA, "AutoStockDividends", chkAutoStockDividends.Checked)
        goGlobals.goIni.SaveData(INI_SECT_DATA, "AutoFundDistributions", chkAutoFundDistributions.Checked)

        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "DisableZoomWithSymDblClick", chkDisableZoomWithSymDblClick.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "EnableSymbolTargeting", chkEnableSymbolTargeting.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "BoostPriority", chkBoostPriority.Checked)
        ' Applied directly to the data server, so the feature switches on or off now, not only at
        ' next load.
        goIDataServer.UIDetectorFeatureEnabled = chkUserInteractionOptimizations.Checked()
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "UserInteractionOptimizations", chkUserInteractionOptimizations.Checked)
        goGlobals.goIni.SaveData(INI_SECT_FOCUS_LIST, INI_ITEM_SEPERATE, chkFLSeparate.Checked)
        goGlobals.goIni.SaveData("Global", "ParticipateInFeedback", chkParticipateInFeedback.Checked)
        ' Stores the combo's index, not its text; reordering the combo's items would change what
        ' saved values mean.
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "InformMeAboutNewReleases", cmbInformMeAbout.SelectedIndex)

        ' Declared here but only assigned by the chart speed selection further down.
        Dim enChartSpeed As enuChartSpeed
        Dim nEditChartBehaviour As CChartTemplateMgr.enuEditChart
        ' Select Case True takes the first checked radio button; if none is checked,
        ' nEditChartBehaviour keeps the enum's default value 0 and that is what gets saved.
        Select Case True
            Case optEditChartUpdateTemplate.Checked
                nEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartUpdateTemplate
            Case optEditChartCreateCustom.Checked
                nEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate
            Case optEditChartAsk.Checked
                nEditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartAsk
        End Select
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "EditChartBehaviour", nEditChartBehaviour)
        ' The template manager is updated live as well as persisted, so the next chart edit uses
        ' the new behaviour.
        goChartTemplateMgr.EditChartBehaviour = nEditChartBehaviour
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, INI_ITEM_AUTOCHARTTEMPLATE, chkAutomaticChartTemplate.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "AutoAdjustMargin", chkAutoAdjustMargin.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "SynchCrossHairs", chkSyncChrosshairs.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "CrossHairsDisabled", chkDisableCrossHairs.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "EnableChartTabs", chkEnableChartTabs.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "DownloadNewsFundamentals", chkNewsFundamentals.Checked)

        'There is no other way to change the type of enChartSpeed var.
        Select Case True
            ' As above, there is no Case Else, so with no radio checked the enum default 0 is
            ' saved.
            Case optChartSpeedAnalyzeEntireChart.Checked
                enChartSpeed = enuChartSpeed.enuAnalyzeEntireChart
            Case optChartSpeedVoteLineOnly.Checked
                enChartSpeed = enuChartSpeed.enuVoteLineOnly
            Case optChartSpeedCacheAllSignals.Checked
                enChartSpeed = enuChartSpeed.enuCacheSignals
            Case optChartSpeedFocusListSignalOnly.Checked
                enChartSpeed = enuChartSpeed.enuFocusListSignalOnly
        End Select
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ChartSpeed", enChartSpeed)

        goGlobals.goIni.SaveData("MTCMouseWheel", "MTZoom", optMultiTimeframeZoom.Checked)
        goGlobals.goIni.SaveData("MTCMouseWheel", "MTZAutomatic", chkMTZAutomatic.Checked)
        ' Entered as a percentage and stored as a fraction: 50 becomes 0.5.
        goGlobals.goIni.SaveData("MTCMouseWheel", "NumRecIncrement", CSng(txtMTCNumRecIncrement.Text) / 100)
        goGlobals.goIni.SaveData("MTCMouseWheel", "PixelsToSwitch", CInt(txtMTCPixelsToSwitch.Text))
        goGlobals.goIni.SaveData("MTCMouseWheel", "MinMTCPixelsPerBar", CInt(txtMinMTCPixelsPerBar.Text))
        goGlobals.goIni.SaveData("MTCMouseWheel", "MTCEnabled", chkMTCEnabled.Checked)
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "SyncMarketScansLists", chkSyncMarketScans.Checked)
        goGlobals.SyncMarketScansLists = chkSyncMarketScans.Checked

        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ShowOmniVestAccounts", chkShowOmniVestAccounts.Checked())
        ' The old global is compared before it is overwritten, so InitializeOmniVest or
        ' TerminateOmniVest runs once per actual change. Saving with the box unchanged calls
        ' neither.
        If goGlobals.ShowOmniVestAccounts <> chkShowOmniVestAccounts.Checked() Then
            goGlobals.ShowOmniVestAccounts = chkShowOmniVestAccounts.Checked
            If chkShowOmniVestAccounts.Checked Then
                goOTProcessCallback.InitializeOmniVest()
            Else
                goOTProcessCallback.TerminateOmniVest()
            End If
        End If

        'save multi-window info
        goGlobals.goIni.SaveData(INI_SECT_MULTIWINDOW, "Map", cmbMultiWindowMap.SelectedIndex)
        ' As with the map entry, each multi-window setting is saved as the combo's selected index.
        goGlobals.goIni.SaveData(INI_SECT_MULTIWINDOW, "Charts", cmbMultiWindowCharts.SelectedIndex)
        goGlobals.goIni.SaveData(INI_SECT_MULTIWINDOW, "Positions", cmbMultiWindowPositions.SelectedIndex)

        ' When filtering is not enabled, neither the global filter nor its ini key is touched, so
        ' the earlier setting stays in force.
        If mbFilteringEnabled Then
            ' The first checked option wins; with none of the three checked, the filter becomes
            ' enuNone.
            If optFilterBadTicks.Checked Then
                goGlobals.BadTicksFilter = enuBadTicksFilter.enuDefault
            ElseIf optFilterBadTicksOT2008.Checked Then
                goGlobals.BadTicksFilter = enuBadTicksFilter.enuOT2008
            ElseIf optFilterBadTicksVT7.Checked Then
                goGlobals.BadTicksFilter = enuBadTicksFilter.enuVT7
            Else
                goGlobals.BadTicksFilter = enuBadTicksFilter.enuNone
            End If
            goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "BadTicksFilter", goGlobals.BadTicksFilter)
            ' Records the chosen filter in readable form via CUtility, only when it was actually
            ' saved.
            Log("Bad tick filtering set to: " & (New CUtility).BadTicksFilterString(goGlobals.BadTicksFilter))
        End If

        ' An empty market symbol writes nothing, so the previously stored symbol is kept.
        If Me.txtMarketSymbol.Text.Length > 0 Then goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "MarketSymbol", Me.txtMarketSymbol.Text)

        ' Unlike the chart selections, a Case Else here guarantees a defined value: with no option
        ' checked, updates fall back to first use.
        Select Case True
            Case optModelingDataFirstUse.Checked
                goGlobals.ModelingDataUpdate = enuModelingDataUpdate.enuOnFirstUse

            Case optModelingDataWhenOpenProfile.Checked
                goGlobals.ModelingDataUpdate = enuModelingDataUpdate.enuOpenProfile

            Case optModelingDataManual.Checked
                goGlobals.ModelingDataUpdate = enuModelingDataUpdate.enuManual

            Case Else
                goGlobals.ModelingDataUpdate = enuModelingDataUpdate.enuOnFirstUse
        End Select
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "OptionsModelingDataUpdate", goGlobals.ModelingDataUpdate)

        ' The spin box value is converted with CInt, which rounds any fractional value to an
        ' integer before it is applied and saved.
        goGlobals.OptionChainUpdateInterval = CInt(updownUpdateChainFrequency.Value)
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "OptionChainUpdateFrequencyEx2", goGlobals.OptionChainUpdateInterval)

        ' The nested TIIf calls select -1 when all days are scanned, 0 for the last trading day
        ' only, and otherwise the spin box's count. CInt then turns that Single into an integer,
        ' so 5.0 is stored as 5.
        goGlobals.OmniScanFilterTradingDays = CInt(TIIf(optScanAll.Checked, -1.0F, TIIf(optScanLastTradingDay.Checked, 0.0F, CSng(Me.numScanTradingDays.Value))))
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "OmniScanFilterTradingDays", goGlobals.OmniScanFilterTradingDays)

        ' Each download flag is set on goGlobals for the current session and then persisted under
        ' the data options section.
        goGlobals.DownloadPremiumSubscriptions = Me.chkDownloadPremiumSubscriptions.Checked
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "DownloadPremiumSubscriptions", chkDownloadPremiumSubscriptions.Checked)
        goGlobals.DownloadCurrentFundamentals = Me.chkDownloadCurrentFundamentalData.Checked
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "DownloadCurrentFundamentals", chkDownloadCurrentFundamentalData.Checked)
        goGlobals.DownloadHistoricalFundamentals = Me.chkDownloadHistoricalFundamentalData.Checked
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "DownloadHistoricalFundamentals", chkDownloadHistoricalFundamentalData.Checked)
        goGlobals.DownloadOptionsModelingData = Me.chkDownloadOptionsModelingData.Checked
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "DownloadOptionsModelingData", chkDownloadOptionsModelingData.Checked)
        ' This flag is persisted under the general options section, not the data options section
        ' used by the neighbouring download flags.
        goGlobals.RunAnalysisRegardlessOfNewTick = chkRunAnalysisRegardlessOfNewTick.Checked
        goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "RunAnalysisRegardlessOfNewTick", chkRunAnalysisRegardlessOfNewTick.Checked)
    End Sub


End Class
