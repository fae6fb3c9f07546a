' Fills the options form's controls from INI settings and from values already held in goGlobals,
' passing a default as the third argument of each goIni.LoadData call. Paired radio buttons are
' set together so that one of each pair shows as checked. Enum settings are read as integers and
' mapped onto radio groups. Group signal settings are loaded into the mtGroupSignalSettings
' structure, and EnableSingalConsensusControls then enables or disables the consensus inputs to
' match. Loading also writes some values back: GridFontSize and OmniScanFilterTradingDays into
' goGlobals, and the modeling data update setting into the INI.
Imports VB = Microsoft.VisualBasic
Imports VelnoMex
Imports ZenveLor

Partial Public Class frmOptions
    Inherits ZenveLor.frmBase

#Region "Declarations"

#End Region


#Region "Methods"

    ''' <summary>
    ''' Takes no arguments and returns nothing, so its only effects are on the controls, on some
    ''' goGlobals values and on one INI entry.
    ''' </summary>
    Private Sub LoadOptions()

        Dim eChartSpeed As enuChartSpeed
        Dim eEditChart As CChartTemplateMgr.enuEditChart
        Dim eStartup As enuRTStartup

        chkQuickStart.Checked = goGlobals.goIni.LoadData(INI_SECT_GENERAL, QUICKSTARTINIITEM, True)

        'load font size.
        cmbFontSize.Items.Clear()
        ' The list must be filled before the selection is made further down, because that
        ' selection matches an item by its text.
        cmbFontSize.Items.Add("8")
        cmbFontSize.Items.Add("10")
        cmbFontSize.Items.Add("12")
        cmbFontSize.Items.Add("14")

        chkAskRTConnect.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "ConfirmConnection", True)

        chkConfirmClose.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "ConfirmClose", True)

        ' The value is stored in goGlobals as well as shown, so opening this form updates the grid
        ' font size even if the user later cancels.
        goGlobals.GridFontSize = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "GridFontSize", 8)
        ' The integer is turned into a string so it can match one of the text items added above,
        ' e.g. a stored 12 selects "12".
        cmbFontSize.SelectedItem = goGlobals.GridFontSize.ToString

        chkFutureBars.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "FutureBars", False)
        optNormal.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "FLClockViewNormal", True)
        ' Only one value is stored for this pair, so the other radio is set to its opposite.
        optExtended.Checked = Not optNormal.Checked
        chkImportOnePlate.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "ImportIntoOnePlate", False)
        chkAutoStockSplits.Checked = goGlobals.goIni.LoadData(INI_SECT_DATA, "AutoStockSplits", True)
        chkAutoStockDividends.Checked = goGlobals.goIni.LoadData(INI_SECT_DATA, "AutoStockDividends", False)
        chkAutoFundDistributions.Checked = goGlobals.goIni.LoadData(INI_SECT_DATA, "AutoFundDistributions", True)
        chkDisableZoomWithSymDblClick.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "DisableZoomWithSymDblClick", True)
        chkEnableSymbolTargeting.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "EnableSymbolTargeting", False)

        chkBoostPriority.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "BoostPriority", True)

        chkUserInteractionOptimizations.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "UserInteractionOptimizations", True)

        chkFoliofnStartup.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_FOLIOFN_ON_STARTUP, False)
        optStartupChooseProfile.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_STARTUP_CHOOSE_PROFILE, False)
        optStartupOpenLastProfile.Checked = Not optStartupChooseProfile.Checked

        ' The default is a Single, 5.0!, and is shown as text through CStr.
        txtConnectTime.Text = CStr(goGlobals.goIni.LoadData("WEB", "InternetTimeout", 5.0!))

        txtSigTolerance.Text = CStr(goGlobals.goIni.LoadData(INI_SECT_SIG_SETTINGS, INI_ITEM_SIG_TOLERANCE, 0))

        chkFLSeparate.Checked = goGlobals.goIni.LoadData(INI_SECT_FOCUS_LIST, INI_ITEM_SEPERATE, False)

        chkParticipateInFeedback.Checked = goGlobals.goIni.LoadData("Global", "ParticipateInFeedback", True)
        ' The stored value is used as a list position, so the default of 1 selects the second
        ' entry.
        cmbInformMeAbout.SelectedIndex = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "InformMeAboutNewReleases", 1)

        chkFoliofnStartup.Enabled = goSecurity.AuthorizedFOLIOfn()

        ' The current EditChartBehaviour of goChartTemplateMgr is the default. Each of the next
        ' three radios is checked only when the stored integer equals its enum value.
        eEditChart = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "EditChartBehaviour", CInt(goChartTemplateMgr.EditChartBehaviour))
        optEditChartUpdateTemplate.Checked = (eEditChart = CChartTemplateMgr.enuEditChart.EditChartUpdateTemplate)
        optEditChartCreateCustom.Checked = (eEditChart = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate)
        optEditChartAsk.Checked = (eEditChart = CChartTemplateMgr.enuEditChart.EditChartAsk)
        chkAutomaticChartTemplate.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, INI_ITEM_AUTOCHARTTEMPLATE, True)
        chkAutoAdjustMargin.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "AutoAdjustMargin", True)
        chkSyncChrosshairs.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "SynchCrossHairs", True)
        chkDisableCrossHairs.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "CrossHairsDisabled", False)
        chkEnableChartTabs.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "EnableChartTabs", True)
        chkNewsFundamentals.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "DownloadNewsFundamentals", True)
        ' The stored integer is compared with each of the four chart speed values in turn, and
        ' enuAnalyzeEntireChart is the default.
        eChartSpeed = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "ChartSpeed", CInt(enuChartSpeed.enuAnalyzeEntireChart))
        optChartSpeedAnalyzeEntireChart.Checked = (eChartSpeed = enuChartSpeed.enuAnalyzeEntireChart)
        optChartSpeedVoteLineOnly.Checked = (eChartSpeed = enuChartSpeed.enuVoteLineOnly)
        optChartSpeedCacheAllSignals.Checked = (eChartSpeed = enuChartSpeed.enuCacheSignals)
        optChartSpeedFocusListSignalOnly.Checked = (eChartSpeed = enuChartSpeed.enuFocusListSignalOnly)
        optMultiTimeframeZoom.Checked = goGlobals.goIni.LoadData("MTCMouseWheel", "MTZoom", False)
        optMultiTimeframeCandles.Checked = Not optMultiTimeframeZoom.Checked
        chkMTZAutomatic.Checked = goGlobals.goIni.LoadData("MTCMouseWheel", "MTZAutomatic", True)
        ' The value is stored as a fraction and shown as a percentage, so the default 0.1 appears
        ' as 10.
        txtMTCNumRecIncrement.Text = CStr(100.0! * goGlobals.goIni.LoadData("MTCMouseWheel", "NumRecIncrement", 0.1!))
        txtMTCPixelsToSwitch.Text = CStr(goGlobals.goIni.LoadData("MTCMouseWheel", "PixelsToSwitch", 6))
        txtMinMTCPixelsPerBar.Text = CStr(goGlobals.goIni.LoadData("MTCMouseWheel", "MinMTCPixelsPerBar", 2))
        chkMTCEnabled.Checked = goGlobals.goIni.LoadData("MTCMouseWheel", "MTCEnabled", True)
        chkSyncMarketScans.Checked = goGlobals.SyncMarketScansLists
        chkShowOmniVestAccounts.Checked = goGlobals.ShowOmniVestAccounts

        chkPlaySort.Checked = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "InterPlaySort", True)
        ' A single flag chooses between the history bar and the right date playback radio.
        If goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "UseHistoryBar", False) Then
            optPlaybackHistoryBar.Checked = True
        Else
            optPlaybackRightDate.Checked = True
        End If

        ' The group settings read below come from mtGroupSignalSettings after this call.
        goWorld.LoadGroupTraderSettings(False, mtGroupSignalSettings)

        optChart.Checked = mtGroupSignalSettings.bRunStrategiesOnGroupSymbols
        optConsensus.Checked = Not optChart.Checked
        txtBars.Text = CStr(mtGroupSignalSettings.nLoopBack)
        ' The voting method is kept in mnVotingMethod. Any value other than enuAll or
        ' enuPercentage selects the majority radio.
        mnVotingMethod = mtGroupSignalSettings.nVotingMethod
        If mnVotingMethod = enuGroupVotingMethod.enuAll Then
            optVoteAll.Checked = True
        ElseIf mnVotingMethod = enuGroupVotingMethod.enuPercentage Then
            optVoteAtLeast.Checked = True
        Else
            optVoteMajority.Checked = True
        End If
        ' The stored fraction is shown as a percentage, e.g. 0.6 becomes 60.
        txtPercent.Text = CStr(mtGroupSignalSettings.fPercentage * 100)
        ' This runs after optConsensus is set, so the voting inputs are enabled only when
        ' consensus mode is chosen.
        EnableSingalConsensusControls(optConsensus.Checked)
        optMeasChart.Checked = goGlobals.goIni.LoadData(INI_SECT_GROUPVIEW, "MeasChart", True)
        optMeasConsensus.Checked = Not optMeasChart.Checked

        txtMarketSymbol.Text = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "MarketSymbol", "SPY")

        fraMarketSymbol.Visible = True
        fraStartupProfile.Visible = False

        ' Both pages are removed from the tab control every time the options load.
        TabControlMain.TabPages.Remove(tabRemote)
        TabControlMain.TabPages.Remove(tabLabMode)

        cmbMultiWindowMap.SelectedIndex = goGlobals.goIni.LoadData(INI_SECT_MULTIWINDOW, "Map", 0)
        cmbMultiWindowCharts.SelectedIndex = goGlobals.goIni.LoadData(INI_SECT_MULTIWINDOW, "Charts", 0)
        cmbMultiWindowPositions.SelectedIndex = goGlobals.goIni.LoadData(INI_SECT_MULTIWINDOW, "Positions", 0)
        ' The bad tick radios are set only when a page keyed "tabData" is present. Any filter
        ' value that does not match a listed case selects the no filter radio.
        If TabControlMain.TabPages.ContainsKey("tabData") Then

            Select Case goGlobals.BadTicksFilter
                Case enuBadTicksFilter.enuDefault
                    optFilterBadTicks.Checked = True
                Case enuBadTicksFilter.enuOT2008
                    optFilterBadTicksOT2008.Checked = True
                Case enuBadTicksFilter.enuVT7
                    optFilterBadTicksVT7.Checked = True
                Case Else 'default don't use badtick filter
                    optDontFilterBadTicks.Checked = True
            End Select
        End If

        updownUpdateChainFrequency.Value = goGlobals.goIni.LoadData(INI_SECT_DATA_OPTIONS, "OptionChainUpdateFrequencyEx2", 3)

        ' Any value that does not match a listed case falls back to the first use radio, the same
        ' as enuOnFirstUse.
        Select Case goGlobals.ModelingDataUpdate
            Case enuModelingDataUpdate.enuOnFirstUse
                optModelingDataFirstUse.Checked = True
            Case enuModelingDataUpdate.enuOpenProfile
                optModelingDataWhenOpenProfile.Checked = True
            Case enuModelingDataUpdate.enuManual
                optModelingDataManual.Checked = True
            Case Else
                optModelingDataFirstUse.Checked = True
        End Select
        ' The current goGlobals value is written back to the INI whenever the options load,
        ' whether or not the user changes it.
        goGlobals.goIni.SaveData(INI_SECT_DATA_OPTIONS, "OptionsModelingDataUpdate", CInt(goGlobals.ModelingDataUpdate))

        ' The sign of this stored number picks the scan mode: a negative value means scan all,
        ' zero means the last trading day, and a positive value means that many recent days.
        goGlobals.OmniScanFilterTradingDays = goGlobals.goIni.LoadData(INI_SECT_DATA_OPTIONS, "OmniScanFilterTradingDays", 0)
        ' For a stored 5, the last branch checks optScanRecent and sets the spinner to 5. The
        ' other two branches reset the spinner to 1.
        If goGlobals.OmniScanFilterTradingDays < 0 Then
            optScanAll.Checked = True
            optScanRecent.Checked = False
            optScanLastTradingDay.Checked = False
            numScanTradingDays.Value = 1
        ElseIf goGlobals.OmniScanFilterTradingDays = 0 Then
            optScanLastTradingDay.Checked = True
            optScanRecent.Checked = False
            optScanAll.Checked = False
            numScanTradingDays.Value = 1
        Else
            optScanRecent.Checked = True
            optScanAll.Checked = False
            optScanLastTradingDay.Checked = False
            numScanTradingDays.Value = goGlobals.OmniScanFilterTradingDays
        End If

        chkDownloadPremiumSubscriptions.Checked = goGlobals.DownloadPremiumSubscriptions
        chkDownloadCurrentFundamentalData.Checked = goGlobals.DownloadCurrentFundamentals
        chkDownloadHistoricalFundamentalData.Checked = goGlobals.DownloadHistoricalFundamentals

        ' Holding any one of the three options module authorizations enables the checkbox and
        ' shows its stored value. Without any of them, the checkbox is unchecked and disabled.
        If goSecurity.AuthorizedOptionsModule() OrElse goSecurity.AuthorizedOptionsModule2() OrElse goSecurity.AuthorizedOptionsModule3() Then
            chkDownloadOptionsModelingData.Enabled = True
            chkDownloadOptionsModelingData.Checked = goGlobals.DownloadOptionsModelingData
        Else
            chkDownloadOptionsModelingData.Enabled = False 'If user isn't authorized disable the setting
            chkDownloadOptionsModelingData.Checked = False
        End If

        'RunAnalysisRegardlessOfNewTick
        chkRunAnalysisRegardlessOfNewTick.Checked = goGlobals.RunAnalysisRegardlessOfNewTick

    End Sub

    ''' <summary>
    ''' Turns the bar count, percentage, voting radios, their labels and the voting frame on or off
    ''' together according to bEnable.
    ''' </summary>
    Private Sub EnableSingalConsensusControls(ByVal bEnable As Boolean)
        lblAtLeast.Enabled = bEnable
        lblBars.Enabled = bEnable
        lblAtLeast.Enabled = bEnable
        txtBars.Enabled = bEnable
        txtPercent.Enabled = bEnable
        optVoteAll.Enabled = bEnable
        optVoteAtLeast.Enabled = bEnable
        optVoteMajority.Enabled = bEnable
        fraVotingMethod.Enabled = bEnable
    End Sub


#End Region

End Class
