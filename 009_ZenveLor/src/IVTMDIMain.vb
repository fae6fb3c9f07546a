' Defines what the main application object must accept from its MDI window: lifecycle and
' self-test calls, raw form events tagged with a Short window ID, menu and popup clicks, overlay
' input, timer ticks and draw commands. Calls pass through it from the window into the
' implementer, while IVTMDIMainUI carries calls the other way and IVTMDIMainUIPopup holds the
' popup menu state. Most members take no arguments, so any context a click needs, such as the
' current selection, comes from state the implementer already holds rather than arriving with the
' call. The VB alias lets this file name Microsoft.VisualBasic members as VB.x.
Option Explicit On

Imports VB = Microsoft.VisualBasic

''' <summary>
''' The fixed Guid pins the interface's COM identity, so COM clients built against it keep binding
''' after a rebuild; changing the value breaks them.
''' </summary>
<System.Runtime.InteropServices.Guid("F9608321-AFE8-4FEC-BD31-A8D0AF3F43D1")> _
Public Interface IVTMDIMain

   ''' <summary>
   ''' Read-only and typed Object, so callers either use late binding or must cast; the interface
   ''' puts no type on the globals it hands back.
   ''' </summary>
   ReadOnly Property GetgoGlobals() As Object

   'Form event functions and other 3D related functions called from IVTMDIMainUI:
#Region "IVTMDIMainUI routines"
   ''' <summary>
   ''' Both flags are ByRef so the implementer can report back whether it has finished initializing
   ''' and whether it is exiting; callers should read them after the call rather than rely on what
   ''' they passed in.
   ''' </summary>
   Sub VTStatus(ByRef bInitialized As Boolean, ByRef bExiting As Boolean)
   ''' <summary>
   ''' The shutdown style comes in by value as an enumShutdownMethod; IVTWalkForward declares the
   ''' same four members from VTStatus to RunFullTest with identical signatures, so one method can
   ''' implement both interfaces through a combined Implements clause.
   ''' </summary>
   Sub CloseVT(ByVal nMethod As enumShutdownMethod)
   ''' <summary>
   ''' Pass or fail comes back as the Boolean result, while the diagnostic text and the run time as
   ''' a Single travel out through ByRef arguments.
   ''' </summary>
   Function RunSmokeTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single) As Boolean
   ''' <summary>
   ''' Same shape as RunSmokeTest plus a third ByRef string, sCulpritsEmails, which the implementer
   ''' may also fill.
   ''' </summary>
   Function RunFullTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single, ByRef sCulpritsEmails As String) As Boolean
   Sub FormLoad()
   Sub SubmitLogs()
   ''' <summary>
   ''' Receives the window ID together with the native window handle as a 32-bit Integer, the same
   ''' width IWindowInfo.Handle uses.
   ''' </summary>
   Sub HandleCreated(ByVal nWindowID As Short, ByVal hWnd As Integer)
   Sub PreventShadows(ByVal bRender As Boolean)
   Sub PresentDirectX()
   Sub DisplayChanged()
   Sub FormMove(ByVal nWindowID As Short)
   Sub FormResize(ByVal nWindowID As Short)
   Sub FormDblClick(ByVal nWindowID As Short)
   ''' <summary>
   ''' Button, shift state and coordinates are ByRef in the mouse down, move and up calls, so the
   ''' implementer may change them and the caller then sees the changed values; FormMouseWheel takes
   ''' everything by value.
   ''' </summary>
   Sub FormMouseDown(ByVal nWindowID As Short, ByRef nButton As Short, ByRef nShift As Short, ByRef fX As Single, ByRef fY As Single)
   Sub FormMouseMove(ByVal nWindowID As Short, ByRef nButton As Short, ByRef nShift As Short, ByRef fX As Single, ByRef fY As Single)
   Sub FormMouseUp(ByVal nWindowID As Short, ByRef nButton As Short, ByRef nShift As Short, ByRef fX As Single, ByRef fY As Single)
   ''' <summary>
   ''' Everything here is ByVal, and nDelta is an Integer carrying the wheel movement, so changes
   ''' made inside the implementer never reach the caller.
   ''' </summary>
   Sub FormMouseWheel(ByVal nWindowID As Short, ByVal nButton As Short, ByVal nShift As Short, ByVal nDelta As Integer, ByVal fX As Single, ByVal fY As Single)
   Sub FormMouseLeave(ByVal nWindowID As Short)
   ''' <summary>
   ''' The key code and shift state are ByRef, so a change the implementer makes is visible to the
   ''' caller once the call returns; FormKeyPress does the same for the key code alone.
   ''' </summary>
   Sub FormKeyDown(ByVal nWindowID As Short, ByRef nKeyAscii As Short, ByRef nShift As Short)
   Sub FormKeyPress(ByVal nWindowID As Short, ByRef nKeyAscii As Short)

#End Region

   'Class public methods not needing to be exposed via the XML definition file
   Function FormatSubscriptionsInfo() As String


   'Menus:
#Region "Menus"
   'Edit menu:
   Sub mnuEditBrokerSettingsClick()
   Sub mnuEditTradePlansClick()
   Sub mnuEditPatternsClick()
   Sub mnuEditToDoListClick()
   Sub mnuEditEliteTraderClick()
   Sub mnuEditVotePCsClick()
   Sub mnuEditVBAClick()
   Sub mnuExchangeEditClick()
   Sub mnuFileImportDataClick()

   'Popup menus:
   'FocusList/Holdings popup:
   Sub mnuPopupAddSymbolClick()
   Sub mnuPopupFLCopySymbolsClick()
   ''' <summary>
   ''' The nested enum carries its own Guid for COM, and its values are fixed at 0, 1 and 2, so a
   ''' caller choosing a new group passes 1; adding members must not renumber these, or callers
   ''' built against the old numbers would get the wrong action.
   ''' </summary>
   <System.Runtime.InteropServices.Guid("21EB6B60-2401-4DFC-98F8-31E0B0C26080")> _
   Enum enuPasteSymbolsAction
      enuCurrentGroup = 0
      enuNewGroup = 1
      enuAutoGroup = 2
   End Enum
   ''' <summary>
   ''' Which of the three paste actions runs is chosen only by pasteAction; the copy side,
   ''' mnuPopupFLCopySymbolsClick, takes no argument.
   ''' </summary>
   Sub mnuPopupFLPasteSymbolsClick(ByVal pasteAction As enuPasteSymbolsAction)

   'Labmode Transform menu:
   Sub mnuPopupEditTransformMultiplierClick()

   'DirectXControl (3D display) popups:
   Sub mnuPopupPlaybackBookmarksClick()
   Sub mnuPopupPlaybackLabmodeClick()
  
   'Popup position commands (where the positions are represented by
   'cylinders in the 3D area):
   Sub mnuPopupPositionsClosePositionClick()
   Sub mnuPopupPositionsPropertiesClick()
   Sub mnuPopupPositionsCreateChartBookClick()

   Sub mnuPrintReportsClick()
   Sub mnuToolsClick()
   Sub mnuHelpDalrizaClubClick()
   Sub mnuHolidayEditClick()
   Sub mnuViewBrokerageClick()
   Sub mnuViewQuickTradeClick()
   Sub mnuViewPositionsClick()
   Sub mnuViewFulcrumManagerClick()
   Sub mnuViewTradeThrottleClick()
   Sub mnuViewPrivoTraMethodClick()
   Sub mnuViewPrivoTraClick()
   ''' <summary>
   ''' Each File profile command takes the profile as a String by value; mnuFileOpenProfileClick
   ''' names its argument sProfileName while the others use sProfile.
   ''' </summary>
   Sub mnuFileDeleteClick(ByVal sProfile As String)
   Sub mnuFileNewClick(ByVal sProfile As String)
   Sub mnuFileOpenClick(ByVal sProfile As String)
   Sub mnuFileOpenProfileClick(ByVal sProfileName As String)
   Sub mnuFileImportListClick(ByVal sCaption As String)
   Sub mnuFileImportFromOtherProductsClick(ByVal bScans As Boolean, ByVal sFile As String)
   Sub mnuFileImportBrowseClick(ByVal sFile As String)
   Sub mnuFileSaveAsClick(ByVal sProfile As String)
   Sub mnuEditSymbolListClick()
   Sub mnuEditTransformClick()
   Sub mnuToolsOptionsClick()
   Sub mnuToolsImportPriorSettingsClick()
   Sub mnuToolsMoneyZoneClick()
   Sub mnuToolsTradeScopeClick()
   Sub mnuToolsInitializeDatafeedClick()
   Sub mnuToolsDisconnectClick()
   Sub mnuToolsEnableGeometryServerClick()
   Sub mnuToolsDisableGeometryServerClick()
   Sub mnuHelpManualClick(ByVal sPath As String)
   Sub mnuHelpContentsClick()
   Sub mnuHelpIndicatorsSystemsClick()
   Sub mnuWhatsNewClick()
   Sub mnuHelpTutorialsClick()
   Sub mnuHelpVelmeVikHomeClick()
   Sub mnuHelpTechnicalSupportClick()
   Sub mnuHelpForumClick()
   Sub mnuHelpRegistrationClick()
   Sub mnuHelpAboutClick()
   Sub mnuTestAllFullRunClick()
   Sub mnuTestAllShortRunClick()
   Sub mnuTestAlertsClick()
   Sub mnuTestChartBookClick()
   Sub mnuTestChartingClick()
   Sub mnuTestDataFeedsClick()
   Sub mnuTestSizingClick()
   Sub mnuTestSmokeClick()
   Sub mnuTestFullTestClick()
   Sub mnuTestTBOsClick()
   Sub mnuTestProfilesClick()
   Sub mnuTestLocaleSetToInternationalClick()
   Sub mnuTestLocaleResetToEnglishClick()
   Sub mnuTestEditListClick()
   Sub mnuTestErrorHandlingSolvedClick()
   Sub mnuTestErrorHandlingUnsolvedClick()
   Sub mnuTestErrorHandlingExchangeMgrSolvedClick()
   Sub mnuTestErrorHandlingExchangeMgrUnSolvedClick()
   Sub mnuTestErrorHandlingGraphsSolvedClick()
   Sub mnuTestErrorHandlingGraphsUnsolvedClick()
   Sub mnuTestErrorHandlingIndicatorSolvedClick()
   Sub mnuTestErrorHandlingIndicatorUnsolvedClick()
   Sub mnuTestErrorHandlingMeasureSolvedClick()
   Sub mnuTestErrorHandlingMeasureUnsolvedClick()
   Sub mnuTestErrorHandlingLoadSaveSolvedClick()
   Sub mnuTestErrorHandlingLoadSaveUnsolvedClick()
   Sub mnuTestErrorHandlingControlsSolvedClick()
   Sub mnuTestErrorHandlingControlsUnsolvedClick()
   Sub mnuTestErrorHandlingReportingEngineSolvedClick()
   Sub mnuTestErrorHandlingReportingEngineUnsolvedClick()
   Sub mnuTestExchangeInfoClick()
   Sub mnuTestFileMenusClick()
   Sub mnuTestGraphicalObjectsClick()
   Sub mnuTestIndicatorsClick()
   Sub mnuTestLinksClick()
   Sub mnuTestTransformsClick()
   Sub mnuTestMeasurementsAllShortRunClick()
   Sub mnuTestMeasurementsAllFullRunClick()
   ''' <summary>
   ''' Unlike the two measurement runs above it, this one takes the single measurement to test by
   ''' name.
   ''' </summary>
   Sub mnuTestMeasurementSpecificClick(ByVal sMeasurement As String)
   Sub mnuTestUserInterfaceRandomClick()
   Sub mnuTestUserInterfaceSpecificRandomClick()
   Sub mnuTestPageUpDownClick()
   ''' <summary>
   ''' These two timer ticks are declared among the menu handlers rather than in the Timers region;
   ''' IVTMDIMainUI declares the matching tmrEODUpdateEnabled and tmrTestingEnabled properties, plus
   ''' tmrTestingTag and tmrTestingInterval.
   ''' </summary>
   Sub tmrEODUpdateTimer()
   Sub tmrTestingTimer()
   Sub mnuPopupAlertsEditClick()
   Sub mnuPopupAlertsDeleteClick()
   Sub mnuPopupAlertsDeleteAllClick()
   Sub mnuPopupAlertsPlotFloatingChart()
   Sub mnuPopupLoadAllDataClick()
   Sub mnuPopupAlertsDeleteAllWatchlistItemsClick()
   Sub mnuPopupAlertsDeleteAllFiredClick()
   Sub mnuPopupAlertsDeleteAllAcknowledgedClick()
   Sub mnuPopupAlertsDeleteAllUnacknowledgedClick()
   Sub mnuPopupFLPlotClick()
   Sub mnuPopupFLPlotFloatingClick()
   Sub mnuPopupFLCreateChartBookClick()
   Sub mnuPopupReloadClick()
   Sub mnuPopupReloadAllDataClick()
   Sub mnuPopupLeadingIndicatorPropertiesClick()
   Sub mnuPopupLeadingIndicatorEnableClick()
   Sub mnuPopupLeadingIndicatorSilenceClick()
   Sub mnuPopupLeadingIndicatorEnableAllClick()
   Sub mnuPopupLeadingIndicatorSilenceAllClick()
   ''' <summary>
   ''' The clock to add is named by the map string, which matches what the run-time clock items in
   ''' IVTMDIMainUIPopup hold in their Tag.
   ''' </summary>
   Sub mnuPopupLeadingIndicatorAddClockClick(ByVal sMap As String)
   Sub mnuPopupLeadingIndicatorNewClockClick()
   Sub mnuPopupLeadingIndicatorRemoveClockClick()
   Sub mnuPopupLeadingIndicatorEnableGeometryServerClick()
   Sub mnuPopupLeadingIndicatorDisableGeometryServerClick()
   Sub mnuPopupPlaybackPropertiesClick()
   Sub mnuPopupPlaybackPauseClick()
   Sub mnuPopupPlaybackPlayClick()
   Sub mnuPopupPlaybackStopClick()
   Sub mnuPopupPlaybackStartGameModeClick()
   Sub mnuPopupPlaybackStartGameModeAsStudentClick()
   Sub mnuPopupTransformMultiplierEndSimulationClick()
   Sub mnuPopupAddAlertClick(ByVal bGroup As Boolean)
   Sub mnuPopupAddGroupClick()
   Sub mnuPopupAddMarketScanGroupClick()
   Sub mnuPopupAddCorrelatedGroupClick()
   Sub mnuPopupBuildETFGroupClick()
   Sub mnuPopupAddSectorClick()
   Sub mnuPopupRenameSectorClick()
   Sub mnuPopupDeleteSectorClick()
   Sub mnuPopupAddoptionGroupClick()
   Sub mnuPopupAddToWatchListClick()
   Sub mnuPopupRenameGroupClick()
   Sub mnuPopupShowDataSourceClick()
   Sub mnuPopupViewOptionChainClick()
   Sub mnuPopupTradeBasketClick()
   Sub mnuPopupCloseBasketPositionsClick()
   Sub mnuPopupFindSymbolClick()
   Sub mnuRemoveGroupOrSymbolClick()
   Sub mnuPopupChartBookAddClick()
   Sub mnuPopupChartBookDeleteClick()
   Sub mnuPopupChartBookNewPageClick()
   Sub mnuPopupChartBookCopyLayoutClick()
   Sub mnuPopupChartBookRenameClick()
   Sub mnuPopupChartBookPrintClick()
   Sub mnuFileExitClick()
   Sub mnuViewCheckSpeedClick()
   Sub mnuEditDataSettingsClick()
   Sub mnuEditBackupGroupsLocationClick()
   Sub mnuEditRestoreGroupsLocationClick()
   Sub mnuEditResetGroupsLocationClick()
   Sub mnuEditServerSettingsClick()
   Sub mnuViewChartsClick()
   Sub mnuViewListClick()
   Sub mnuViewList2Click()
   Sub mnuEditMapOptionsClick()
   Sub mnuEditChartOptionsClick()
   Sub mnuEditNewLeadingIndicatorClick()
   Sub mnuEditLeadingIndicatorClick()
   Sub mnuViewPlaybackFeatureClick()
   Sub mnuViewPatternsFeatureClick()
   Sub mnuViewResetClick()
  
#End Region

   'Overlays (windowless OCXs that reside on top of the 3D area):
#Region "Overlays"
   ''' <summary>
   ''' Takes the symbol as a String, whereas IVTMDIMainUI.txtSymbolKeyPress takes a Short key code,
   ''' so the two same-named members are not interchangeable.
   ''' </summary>
   Sub txtSymbolKeyPress(ByVal sSymbol As String)
   ''' <summary>
   ''' Both flags are Booleans passed by position, so a call that swaps bRequireInProfile and
   ''' bAddIfNotInProfile still compiles.
   ''' </summary>
   Sub ReplaceChart(ByVal sSymbol As String, ByVal bRequireInProfile As Boolean, ByVal bAddIfNotInProfile As Boolean)
#End Region

   'Timer methods to the class, so that the class can write its own
   '"tmrxxxx_Timer" handlers instead of delegating them back to the MDI
   'Main (which simply calls back to the class anyway):
#Region "Timers --- to be implemented directly by the class"
   ''' <summary>
   ''' Each tick handler here has a matching Enabled property in IVTMDIMainUI: tmrRenderEnabled,
   ''' tmrAnimationEnabled, tmrProcessSymbolEnabled and tmrProcessCmdsEnabled. Of these four, only
   ''' the render timer also exposes an interval there.
   ''' </summary>
   Sub tmrRenderTimer()
   Sub tmrAnimationTimer()
   Sub tmrProcessSymbolTimer()
   Sub tmrProcessCmdsTimer()
#End Region

   'Window menu:
   Sub mnuWindowHideShowChartsClick()
   Sub mnuWindowCloseAllChartsClick()
   Sub mnuWIndowTileHorizontalClick()
   Sub mnuWindowTileVerticalClick()

   'Columns popup:
   Sub mnuPopupColumnsAboveClick()
   Sub mnuPopupColumnsBelowClick()
   Sub mnuPopupColumnsBodyClick()
   Sub mnuPopupColumnsRoofClick()
   Sub mnuPopupColumnsSignalClick()
   Sub mnuPopupColumnsPatternClick()
   Sub mnuPopupColumnsPatternNameClick()
   Sub mnuPopupColumnsCompClick()
   Sub mnuPopupColumnsSetupClick()
   Sub mnuPopupColumnsPositionClick()
   Sub mnuPopupColumnsIndicatorClick()
   Sub mnuPopupColumnsStrategyNameClick()
   Sub mnuPopupColumnsAdvClick()
   Sub mnuPopupColumnsBarsClick()
   Sub mnuPopupColumnsBTNTClick()
   Sub mnuPopupColumnsBTNLClick()
   Sub mnuPopupColumnsBTNSClick()
   Sub mnuPopupColumnsBTHRClick()
   Sub mnuPopupColumnsBTAPRClick()
   Sub mnuPopupColumnsBTProfClick()
   Sub mnuPopupColumnsFTNTClick()
   Sub mnuPopupColumnsFTNLClick()
   Sub mnuPopupColumnsFTNSClick()
   Sub mnuPopupColumnsFTHRClick()
   Sub mnuPopupColumnsFTAPRClick()
   Sub mnuPopupColumnsFTProfClick()
   Sub mnuPopupColumnsCloseClick()
   Sub mnuPopupColumnsHighClick()
   Sub mnuPopupColumnsLowClick()
   Sub mnuPopupColumnsOpenClick()
   Sub mnuPopupColumnsVolumeClick()
   Sub mnuPopupColumnsATRClick()
   Sub mnuPopupColumnsExchangeClick()
   Sub mnuPopupColumnsNameClick()
   Sub mnuPopupColumnsDaysToEarningsClick()
   Sub mnuPopupColumnsEarningsDateClick()
   Sub mnuPopupColumnsConsensusEstimateClick()
   Sub mnuPopupColumnsAskClick()
   Sub mnuPopupColumnsBidClick()
   Sub mnuPopupColumnsLastPriceClick()
   Sub mnuPopupColumnsNetClick()
   Sub mnuPopupColumnsNetPctClick()
   Sub mnuPopupColumns52HighClick()
   Sub mnuPopupColumns52LowClick()
   Sub mnuPopupColumnsAskSizeClick()
   Sub mnuPopupColumnsBidSizeClick()
   Sub mnuPopupColumnsPrevCloseClick()
   Sub mnuPopupColumnsSTSClick()
   Sub mnuPopupColumnsRemoveClick()
   ''' <summary>
   ''' The LTime and STime column commands are numbered 1 to 7 and each takes the menu caption by
   ''' value; within a series only the digit changes, and STime7Pat is declared separately further
   ''' down, after STime7Str.
   ''' </summary>
   Sub mnuPopupColumnsLTime1Click(ByVal sCaption As String)
   Sub mnuPopupColumnsLTime2Click(ByVal sCaption As String)
   Sub mnuPopupColumnsLTime3Click(ByVal sCaption As String)
   Sub mnuPopupColumnsLTime4Click(ByVal sCaption As String)
   Sub mnuPopupColumnsLTime5Click(ByVal sCaption As String)
   Sub mnuPopupColumnsLTime6Click(ByVal sCaption As String)
   Sub mnuPopupColumnsLTime7Click(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime1SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime2SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime3SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime4SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime5SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime6SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime7SigClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime1PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime2PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime3PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime4PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime5PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime6PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime7PDClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime1PatClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime2PatClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime3PatClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime4PatClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime5PatClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime6PatClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime1PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime2PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime3PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime4PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime5PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime6PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime7PNameClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime1StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime2StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime3StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime4StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime5StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime6StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime7StrClick(ByVal sCaption As String)
   Sub mnuPopupColumnsSTime7PatClick(ByVal sCaption As String)
   ''' <summary>
   ''' EditWidth takes no caption, unlike the timeframe columns above it.
   ''' </summary>
   Sub mnuPopupColumnsEditWidthClick()
   Sub mnuHelpGXTraderQuickStartClick()
   Sub mnuPopupColumnsOVSignalClick()
   Sub mnuPopupColumnsOVSharesClick()
   Sub mnuPopupColumnsOVStrategyClick()
   Sub mnuPopupFLPlotAllFloatingClick()
   Sub mnuPopupPositionsPlotPositionAsFloatingChartClick()
   Sub mnuPopupPositionsPlotAllFloatingChartsClick()

   'Additional sub windows (only overlays remain):
#Region "Forms: VelmeVik"

   ''' <summary>
   ''' The drawing command and the target mode arrive by value as enuDrawCommand and enuTargetMode
   ''' values.
   ''' </summary>
   Sub DrawCommand(ByVal nCmd As enuDrawCommand)

   Sub DrawDynamicTarget(ByVal nMode As enuTargetMode)

#End Region
End Interface
