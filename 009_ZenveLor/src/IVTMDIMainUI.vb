' Declares what the main object can call back on its MDI window: showing and closing it, creating
' DirectX child forms, rebuilding and enabling menus, toggling timers, playing sounds, and reading
' or writing caption, size, scale and control properties. Calls go from the implementer of
' IVTMDIMain back into the form, the reverse of IVTMDIMain.
Option Explicit On

''' <summary>
''' The Guid fixes the interface's COM identity for clients that bind to it.
''' </summary>
<System.Runtime.InteropServices.Guid("4AAEF324-F500-48B2-8184-82BA6951061E")> _
Public Interface IVTMDIMainUI

   'MDI Form Methods
#Region "MDI Form Methods and Properties"
   Sub Show()
   Sub CloseMe()
   Sub CloseAllFloatingCharts()
   ''' <summary>
   ''' Returns the new form as an IWindowInfo; its Short nWindowID has the same type as the window
   ''' ID carried by IVTMDIMain's form event calls and by IWindowInfo.WindowID.
   ''' </summary>
   Function CreateDirectXForm(ByVal nWindowID As Short, ByVal sTitle As String) As IWindowInfo
   ''' <summary>
   ''' Takes back an IWindowInfo, such as one returned by CreateDirectXForm;
   ''' IWindowInfo.IsFormClosed lets a caller check afterwards whether the form has closed.
   ''' </summary>
   Sub CloseForm(ByVal oFrm As IWindowInfo)
   Sub KillTheApp()
   Function GetIWindowInfo() As IWindowInfo
   Sub Refresh()
#End Region

   'Menus
#Region "Menus"

   'File menu:
   Sub UpdateRecentFileList(ByVal sProfilePath As String)

   'Tools menu:
   Sub UpdateMenuStatus(ByVal bGeometryServer As Boolean, ByVal bFulcrum As Boolean, ByVal bNClub As Boolean, ByVal bMoneyZone As Boolean, ByVal bTradeThrottle As Boolean, ByVal bTradeScope As Boolean, ByVal bDalveDex As Boolean, ByVal bETFTrader As Boolean, ByVal bOptionModule As Boolean, ByVal bDynamicProfit As Boolean, ByVal bPrivoTra As Boolean, ByVal bTradeEqualizer As Boolean, ByVal bCPRM6 As Boolean, ByVal bDalrizaInternal As Boolean)

   'Help menu:
   Sub InitializeManuals()

   'Edit menu:
   Sub InitializeSymbolLists(ByVal bOmniScansInitialized As Boolean)

   'View menu:
   Sub InitializeProfileList()

   'Test menu:
   Sub InitializeTestMenus(ByRef asProgIDs() As String)

#End Region

   'Timers
   Sub EnableTimers(ByVal bEnable As Boolean)

   'Enable/disable menus based on user's privileges:
   Sub EnableMenus(ByVal bEnable As Boolean, ByVal bPro As Boolean, ByVal bEliteTrader As Boolean)
   Sub EnableMenusForLabmode(ByVal bEnable As Boolean)

   'Update TradeView UI:
   Sub UpdateTradeViewUI()

   'PrivoTra:
   Sub UpdatePrivoTraUI(ByRef asPrivoTraMethods() As String)
   Sub SelectPrivoTraForProfile()

   'Update profile name in VT caption:
   Sub SetProfileCaption(ByVal sProfile As String, ByVal sProfilePath As String, ByVal bOpen As Boolean)

   'Play WAV file:
   Sub PlayWAVFile(ByVal sPath As String)
   Sub StopWAVFile()

   'MDI Form properties used to manage the Dynamic Visual Profit feature (plus friends):
#Region "DVP UI Properties"
   ''' <summary>
   ''' WindowState is Integer here but Short in IWindowInfo, so moving a value between the two needs
   ''' a conversion.
   ''' </summary>
   Property WindowState() As Integer
   Property Caption() As String
   Sub Move(ByVal fX As Single, ByVal fY As Single)
   Sub Size(ByVal fWidth As Single, ByVal fHeight As Single)
   ReadOnly Property ScaleLeft() As Single
   ReadOnly Property ScaleTop() As Single
   ReadOnly Property ScaleWidth() As Single
   ReadOnly Property ScaleHeight() As Single
   ''' <summary>
   ''' Converts a coordinate between two scale modes given as Short codes; ScaleY does the same
   ''' vertically.
   ''' </summary>
   Function ScaleX(ByVal fX As Single, ByVal nFromScale As Short, ByVal nToScale As Short) As Single
   Function ScaleY(ByVal fY As Single, ByVal nFromScale As Short, ByVal nToScale As Short) As Single
#End Region
   ''' <summary>
   ''' Here the key arrives as a Short code, not as the symbol string that
   ''' IVTMDIMain.txtSymbolKeyPress takes.
   ''' </summary>
   Sub txtSymbolKeyPress(ByVal nKey As Short)
   Sub txtSymbolMove(ByVal fX As Single, ByVal fY As Single)
   Sub txtSymbolSize(ByVal fWidth As Single, ByVal fHeight As Single)
   Sub SetEnabledTimeframes(ByRef asTimeframesCaption() As String)

   'Menus:
#Region "Menu properties"
   Property mnuTestVisible() As Boolean
   Property mnuFileImportDataVisible() As Boolean
   Property mnuViewBrokerageChecked() As Boolean
   Property mnuViewPositionsChecked() As Boolean
   Property mnuViewTradeThrottleVisible() As Boolean
   Property mnuViewPrivoTraVisible() As Boolean
   Property mnuToolsInitializeDatafeedCaption() As String
   Property mnuViewChartsChecked() As Boolean
   Property mnuViewListChecked() As Boolean
   Property mnuViewList2Checked() As Boolean
   Property mnuViewPlaybackFeatureChecked() As Boolean
   Property mnuViewPatternsFeatureChecked() As Boolean
   Property mnuTestLocaleResetToEnglishChecked() As Boolean
   Property mnuTestLocaleSetToInternationalChecked() As Boolean
#End Region


   'txtSymbol
   Property txtSymbolText() As String
   Property txtSymbolEnabled() As Boolean
   Property txtSymbolVisible() As Boolean
   Property txtSymbolBackColor() As Integer

   'Timers
   Property tmrProcessCmdsEnabled() As Boolean
   Property tmrRenderEnabled() As Boolean
   Property tmrEODUpdateEnabled() As Boolean
   Property tmrTestingEnabled() As Boolean
   Property tmrTestingTag() As String
   Property tmrTestingInterval() As Integer
   Property tmrAnimationEnabled() As Boolean
   Property tmrRenderInterval() As Integer
   Property tmrProcessSymbolEnabled() As Boolean
   Property tmrExitEnabled() As Boolean

End Interface
