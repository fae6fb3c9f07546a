' Sets the visible captions and hover tips of the options dialog, one assignment per control,
' grouped by tab and frame. Each literal or constant is passed to TL, and whatever TL returns
' becomes the control's Text or its ToolTip1 entry. TranslateForm reads no settings and changes no
' option values; it only rewrites display text, so calling it again simply overwrites the same
' properties. Because it overrides a member of frmBase, any call made through the base class runs
' this version. Option Strict Off permits implicit narrowing conversions and late binding in this
' part of frmOptions, while Option Explicit On still requires every variable to be declared.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTProcess110
Imports VTVotingEngine110
Imports VTUIControls110

Partial Public Class frmOptions
    Inherits frmBase

#Region "Constructors, Destructors and Overloads"


    ''' <summary>
    ''' translate the form controls.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub TranslateForm()
        ' The form title and the General tab take their text from constants rather than literals,
        ' so they show whatever those constants hold; the Remote tab caption below works the same
        ' way.
        Text = TL(INI_SECT_OPTIONS)
        tabGeneral.Text = TL(INI_SECT_GENERAL)
        'Startup options
        fraStartup.Text = TL("Startup Options")
        ' On WinForms buttons, check boxes and labels, the & before a letter marks an access key,
        ' so Alt+Q activates this box when mnemonics are shown. The same marker appears in other
        ' captions, such as the OK and Cancel buttons.
        chkQuickStart.Text = TL("Display &Quickstart tutorial on startup.")
        chkFoliofnStartup.Text = TL("Launch FOLIOfn on startup.")
        chkUserInteractionOptimizations.Text = TL("Enable user interaction optimizations during real-time sessions.")
        optStartupOpenLastProfile.Text = TL("Open the last profile.")
        optStartupChooseProfile.Text = TL("Let me choose what profile to open.")

        'Product options
        fraProductOptions.Text = TL("Product Options")
        chkParticipateInFeedback.Text = TL("&Submit errors to Northwind Labs.")
        lblInformNew.Text = TL("Inform me about new:")

        'Misc options
        fraMisc.Text = TL("Misc")
        ' The connection-timeout caption and its "seconds." unit are separate labels placed around
        ' txtConnectTime, so each piece goes to TL on its own. The text box's own hint is set
        ' among the tooltips further down.
        lblInternetConnection.Text = TL("Timout for internet connection attempts:")
        lblSeconds.Text = TL("seconds.")
        chkFLSeparate.Text = TL("&Focus List is separate from OT.")
        lblRealtimeStartUp.Text = TL("Realtime starts:")
        chkBoostPriority.Text = TL("Boost CPU priority while backtesting/voting.")
        chkAskRTConnect.Text = TL("Ask whether to connect to the realtime datafeed on startup.")
        chkConfirmClose.Text = TL("Confirm on closing of VT?")

        'Template options
        fraTemplateOptions.Text = TL("Template Options")
        optEditChartUpdateTemplate.Text = TL("When editing a chart, update the template.")
        optEditChartCreateCustom.Text = TL("When editing a chart, create a custom template.")
        optEditChartAsk.Text = TL("When editing a chart, ask what to do.")
        chkAutomaticChartTemplate.Text = TL("Enable Automatic OmniScan List Chart Template feature.")

        'MTC
        fraMTCZoom.Text = TL("")
        ' These captions describe the mouse-wheel zoom settings. The text boxes they label
        ' (txtMTCNumRecIncrement, txtMTCPixelsToSwitch, txtMinMTCPixelsPerBar) get their tooltips
        ' further down, and the units "%" and "pixels." are separate labels beside them.
        chkMTZAutomatic.Text = TL("Zoom activated by MouseWheel.")
        lblMTCNumRecIncrement.Text = TL("Mouse wheel changes number of displayed bars by:")
        lblMTCNumRecIncrementPERC.Text = TL("%")
        lblMTCPixelsToSwitch.Text = TL("Switch timeframes when bar reaches a width of:")
        lblMTCPixelsToSwitchPX.Text = TL("pixels.")
        chkMTCEnabled.Text = TL("Display Multi Timeframe Candles")
        lblMinMTCPixelsPerBar.Text = TL("Minimum width of Multi Timeframe Candles:")
        lblMinMTCPixelsPerBarPX.Text = TL("pixels.")
        lblMTCActivates.Text = TL("MouseWheel activates:")

        ' These two options name what the mouse wheel drives and complete the "MouseWheel
        ' activates:" label set just above. Their tooltips below repeat the same choice.
        optMultiTimeframeZoom.Text = TL("Multi Timeframe Zooming")
        optMultiTimeframeCandles.Text = TL("Multi Timeframe Candles")

        'Import Option
        fraImportOption.Text = TL("Import Option")
        chkImportOnePlate.Text = TL("Import symbols into one plate")

        'Signal
        fraSignalOptions.Text = TL("Signal Options")
        lblSigTolerance.Text = TL("Lookback for Signal:")
        lblSigToleranceBars.Text = TL("bars.")

        tabRemote.Text = TL(INI_SECT_REMOTE)

        'Mobile Device Settings
        fraDeviceSettings.Text = TL("Remote Device Settings")
        lblWidth.Text = TL("Device Screen Width:")
        lblHeight.Text = TL("Device Screen Height:")
        lblZoom.Text = TL("Device Zoom %:")

        'OT Remote sizing options
        fraOTRemoteSizing.Text = TL("OT Sizing")
        lblFLFontSize.Text = TL("FL Font Size:")
        lblToolbarButtonSize.Text = TL("Toolbar Button Size:")

        ' The three size options take short captions here and all share one tooltip text below.
        optToolbarButtonSmall.Text = TL("Small")
        optToolbarButtonMedium.Text = TL("Medium")
        optToolbarButtonLarge.Text = TL("Large")

        ' Unlike the General and Remote tabs, this tab caption is a literal, so it does not depend
        ' on a section constant.
        tabChartOptions.Text = TL("Chart Options")
        'Charts option tab
        fraCharts.Text = TL("Charts")
        chkAutoAdjustMargin.Text = TL("Adjust price scale margin automatically.")
        chkSyncChrosshairs.Text = TL("Synchronize Crosshairs.")
        chkDisableCrossHairs.Text = TL("Disable Crosshairs.")
        chkEnableChartTabs.Text = TL("Enable Chart Tabs.")
        chkNewsFundamentals.Text = TL("Download News and Fundamentals.")

        tabToolbars.Text = TL("Drawing Toolbar")
        chkDrawingTBQuickClick.Text = TL("Remember last used drawing command during this session.")

        fraChartSpeed.Text = TL("Chart Speed for End-of-Day")
        ' These four chart-speed captions are short. The tooltips further down explain how each
        ' choice handles caching of data, voteline and systems area.
        optChartSpeedAnalyzeEntireChart.Text = TL("Analyze entire chart each time.")
        optChartSpeedVoteLineOnly.Text = TL("Show vote line only.")
        optChartSpeedCacheAllSignals.Text = TL("Cache data and signals in memory.")
        optChartSpeedFocusListSignalOnly.Text = TL("Focus List signal only.")

        tabPlayback.Text = TL("Playback")

        'Playback
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        fraPlayback.Text = TL("Playback Mode")
        fraOptions.Text = TL("Playback Options")
        chkPlaySort.Text = TL("Sort in between bars")
        optPlaybackHistoryBar.Text = TL("Display a &History bar on the charts.")
        optPlaybackRightDate.Text = TL("Adjust the &Right date of charts.")

        fraSim.Text = TL("Playback/Simulation Mode")
        ' Both playback check boxes receive identical text, so the caption alone does not tell
        ' them apart; only the control names differ.
        chkFutureBars.Text = TL("Allow completed bars (future data) to be visible in other time frames")
        chkFutureBarsLabMode.Text = TL("Allow completed bars (future data) to be visible in other time frames")

        tabGroupSignal.Text = TL("Group View")
        fraGroupSignal.Text = TL("Group Signals")
        fraMeas.Text = TL("Group Measurements")
        optChart.Text = TL("Display based on group chart")
        optConsensus.Text = TL("Display based on group consensus")
        optMeasChart.Text = TL("Calculated from group chart")
        optMeasConsensus.Text = TL("Calculated from average of the group members")
        lblLookbackPeriod.Text = TL("Member symbols lookback period:")
        lblBars.Text = TL("Bars")


        fraVotingMethod.Text = TL("Voting Method")
        optVoteAll.Text = TL("All member symbols must fire long or short")
        ' The strings for optVoteAtLeast and lblAtLeast are worded to join into one sentence. For
        ' example, with 60 entered the two read as "At least 60 % of member symbols fire long or
        ' short."
        optVoteAtLeast.Text = TL("At least")
        optVoteMajority.Text = TL("Majority of longs(or shorts)")
        lblAtLeast.Text = TL("% of member symbols fire long or short")

        ' The tab object is named tabFocusList, but the caption it shows is "Opportunity List".
        tabFocusList.Text = TL("Opportunity List")
        optNormal.Text = TL("Normal")
        optExtended.Text = TL("Extended")
        fraLeadingIndicator.Text = TL("Leading Indicator")
        ' The literal ends with a space, and that space is part of the text handed to TL. Editing
        ' the literal, even its trailing space, changes what TL receives.
        lblViewMode.Text = TL("Display leading indicator as ")

        chkDisableZoomWithSymDblClick.Text = TL("Disable zoom to plate with symbol double-click.")
        chkEnableSymbolTargeting.Text = TL("Enable symbol targeting in the opportunity list.")

        'Option Modeling Data
        fraOptionsModelingData.Text = TL("Options Modeling Batch Data Updating")
        optModelingDataWhenOpenProfile.Text = TL("When Opening the Map")
        chkSyncMarketScans.Text = TL("Sync MarketScans Groups")
        optModelingDataFirstUse.Text = TL("Only If Option Trade Plan is Present In Strategy")
        optModelingDataManual.Text = TL("Manual via To-Do List")


        'Tooltips
        ToolTip1.SetToolTip(Me.chkQuickStart, TL("On startup ask whether you want to view the quickstart tutorial."))
        ' SetToolTip links a hint to a control, and the hint appears when the pointer rests on
        ' that control. Calling it again for the same control replaces the earlier hint rather
        ' than adding a second one.
        ToolTip1.SetToolTip(Me.chkFoliofnStartup, TL("On startup, launch the FOLIOfn interface."))
        ToolTip1.SetToolTip(Me.chkParticipateInFeedback, TL("Submit errors to Northwind Labs, to help improve the product"))
        ToolTip1.SetToolTip(Me.cmbInformMeAbout, TL("Select whether you want to be informed about new releases/pre-release."))
        ToolTip1.SetToolTip(Me.txtConnectTime, TL("How many seconds will OT wait to determine whether an internet connection is available."))
        ToolTip1.SetToolTip(Me.chkFLSeparate, TL("Does the Focus List minimize and maximize separately from OT?"))
        ToolTip1.SetToolTip(Me.cmbRealtimeStartup, TL("Select when OT connects to the Realtime datafeed."))
        ToolTip1.SetToolTip(Me.chkBoostPriority, TL("Boost CPU priority when voting?"))
        ToolTip1.SetToolTip(Me.chkAskRTConnect, TL("On startup, should VT ask whether to connect to the RT datafeed, or just do it?"))
        ToolTip1.SetToolTip(Me.chkUserInteractionOptimizations, TL("Priotize user interaction versus data retrieval."))
        ToolTip1.SetToolTip(Me.chkConfirmClose, TL("On closing VT with the X button, VT will ask if you are sure."))
        ToolTip1.SetToolTip(Me.cmbFLFontSize, TL("Set the font size for grids."))

        'temlate options
        ToolTip1.SetToolTip(Me.optEditChartUpdateTemplate, TL("When editing a chart, update the attached template automatically."))
        ToolTip1.SetToolTip(Me.optEditChartCreateCustom, TL("When editing a chart, create a new custom template."))
        ToolTip1.SetToolTip(Me.optEditChartAsk, TL("When editing a chart, ask what to do."))

        'MTC Tooltip
        ToolTip1.SetToolTip(Me.optMultiTimeframeZoom, TL("MouseWheel activates Multi Timeframe Zooming."))
        ToolTip1.SetToolTip(Me.optMultiTimeframeCandles, TL("MouseWheel activates Multi Timeframe Candles."))
        ToolTip1.SetToolTip(Me.chkMTZAutomatic, TL("Zooming is activated automatically by scrolling the mousewheel."))
        ToolTip1.SetToolTip(Me.txtMTCNumRecIncrement, TL("Enter by how much the number of displayed bars in the chart change, when scrolling the mousewheel one click."))
        ToolTip1.SetToolTip(Me.txtMTCPixelsToSwitch, TL("Enter how wide the bar is when switching to the next higher or lower timeframe."))
        ToolTip1.SetToolTip(Me.chkMTCEnabled, TL("Display lower timeframe candles in the main candle (candle charts only)."))
        ToolTip1.SetToolTip(Me.txtMinMTCPixelsPerBar, TL("Minimum width of Multi Timeframe Candles:"))
        'End MTC Tooltip


        'Signal
        ToolTip1.SetToolTip(txtSigTolerance, TL("Set the lockback periods for signals."))

        'Remote
        ToolTip1.SetToolTip(Me.cmbWidth, TL("Select the screen width of your mobile device."))
        ToolTip1.SetToolTip(Me.cmbHeight, TL("Select the screen height of your mobile device."))
        ToolTip1.SetToolTip(Me.txtZoom, TL("Set the zoom percentage you're using."))

        ' cmbFLFontSize already received a tip among the startup tooltips. This later call
        ' replaces it, so this text is the one shown on hover, and the order of the two calls
        ' decides the result.
        ToolTip1.SetToolTip(Me.cmbFLFontSize, TL("Set the font size you want to use for the FL"))

        ' The three toolbar-size options share one tooltip text, so hovering any of them shows the
        ' same hint.
        ToolTip1.SetToolTip(Me.optToolbarButtonSmall, TL("Select the size of the toolbar buttons."))
        ToolTip1.SetToolTip(Me.optToolbarButtonMedium, TL("Select the size of the toolbar buttons."))
        ToolTip1.SetToolTip(Me.optToolbarButtonLarge, TL("Select the size of the toolbar buttons."))

        ToolTip1.SetToolTip(Me.chkAutoAdjustMargin, TL("When pulling up the voteline, adjust the margin automatically to view the strategy names."))
        ToolTip1.SetToolTip(Me.chkSyncChrosshairs, TL("Crosshairs are enabled and disabled on all charts, and are synchronized to the same date."))
        ToolTip1.SetToolTip(Me.chkDisableCrossHairs, TL("Disable/enable crosshairs and data window on all charts."))
        ToolTip1.SetToolTip(Me.chkEnableChartTabs, TL("Enable Chart Tabs in the Chart control."))
        ToolTip1.SetToolTip(Me.chkNewsFundamentals, TL("Download News and Fundamentals when loading a chart."))

        ' txtMarketSymbol gets a hint here, but this method sets no caption for it.
        ToolTip1.SetToolTip(Me.txtMarketSymbol, TL("Use the specified symbol when referring to Market calculations."))

        ToolTip1.SetToolTip(Me.chkDrawingTBQuickClick, TL("Click on drawing toolbar remembers last used menu. Right click to select another drawing tool."))
        ToolTip1.SetToolTip(Me.optChartSpeedAnalyzeEntireChart, TL("Analyze symbol completely. Caching is disabled."))
        ToolTip1.SetToolTip(Me.optChartSpeedVoteLineOnly, TL("Cache voteline only. When cached information is used, do not display the systems area."))
        ToolTip1.SetToolTip(Me.optChartSpeedCacheAllSignals, TL("Cache data, voteline and systems area in memory."))
        ToolTip1.SetToolTip(Me.optChartSpeedFocusListSignalOnly, TL("Generate FocusList signal only. Voteline is not displayed."))

        ToolTip1.SetToolTip(Me.cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel the changes."))

        'Playback
        ToolTip1.SetToolTip(Me.chkPlaySort, TL("Sort in between bars when using playback mode"))
        ToolTip1.SetToolTip(Me.optPlaybackHistoryBar, TL("A history bar in the chart is used to mark the playback date and time."))
        ToolTip1.SetToolTip(Me.optPlaybackRightDate, TL("The right date of the chart is used to mark the playback date and time."))
        ' These two hints sit under the Playback heading in the code but are attached to the
        ' leading-indicator view options captioned on the Opportunity List tab.
        ToolTip1.SetToolTip(Me.optExtended, TL("The extended view of leading indicator."))
        ToolTip1.SetToolTip(Me.optNormal, TL("The normal view of leading indicator."))

        'group
        ToolTip1.SetToolTip(Me.optChart, TL("Display the signals generated based on group chart"))
        ToolTip1.SetToolTip(Me.optConsensus, TL("Display the consensus of signals generated from all symbols in this group"))
        ToolTip1.SetToolTip(Me.optMeasChart, TL("Calculate the measurement  from the group chart"))
        ToolTip1.SetToolTip(Me.optMeasConsensus, TL("Calculate the average of measurements  from all symbols in this group"))
        ToolTip1.SetToolTip(Me.optVoteMajority, TL("Vote the group signal on majority of longs/shorts from member symbols"))
        ToolTip1.SetToolTip(Me.optVoteAtLeast, TL("Vote the group signal if at least certain percentage of member symbols fire long or short "))
        ToolTip1.SetToolTip(Me.optVoteAll, TL("Vote the group signal if all member symbols fire long or short"))
        ' The label gets the same hint as optVoteAtLeast, so hovering either part of the "at
        ' least" sentence shows the same explanation.
        ToolTip1.SetToolTip(Me.lblAtLeast, TL("Vote the group signal if at least certain percentage of member symbols fire long or short "))

        ' The three sentences are joined with + before TL is called, so TL receives them as one
        ' string, line breaks included. The single vbCrLf starts a new line, and the doubled
        ' vbCrLf leaves a blank line before the paragraph about the disabled case.
        ToolTip1.SetToolTip(Me.chkRunAnalysisRegardlessOfNewTick, TL("When enabled, analysis will run for all symbols when a new bar begins regardless if a tick has been received or not." + vbCrLf +
                                                                    "Analysis will run again for those symbols once a new tick is received." + vbCrLf + vbCrLf +
                                                                    "When disabled, analysis will only run per symbol when a new tick is received for each bar."))
    End Sub

#End Region

End Class 'Form
