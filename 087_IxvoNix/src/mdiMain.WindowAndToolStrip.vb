' These members keep the main window's menus, toolbar and caption in step with the current mode
' and open profile, and present MainPanel to other code through IWindowInfo. Most click handlers
' do no work of their own: they forward to goConverted, either to a matching click routine or to
' DrawCommand with a drawing tool. Every handler uses the same catch, which logs through LogError
' only when FilterNativeException accepts the exception, with sExceptionInfo appended under a
' native-exception heading; a rejected exception is not caught here. Menu enable state is written
' from two places, EnableMenusForLabmode and MainMenu1_MenuActivate, and the latter recomputes
' from goGlobals.Mode on every activation, so it can overwrite the items the two share. The
' IWindowInfo members report MainPanel's handle and size, fix the scale origin at zero, and use
' mbClosed and mnWindowID as the window's closed flag and id.
#Region "Imports"

Imports VB = Microsoft.VisualBasic
Imports System.Diagnostics

Imports System.Math
Imports ZenveLor
Imports ZenveLor.modTypes
Imports ZenveLor.modMessages
Imports ZenveLor.modConstants
Imports ZenveLor.modGlobals

Imports ZenveLor.modUserAppInterfaces
Imports ZenveLor.modGlobalInterfaces
Imports ZenveLor.modTrading
Imports ZenveLor.modVTControls
Imports ZenveLor.modOptionsTrading
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modMethodMgr
Imports ZenveLor.modVTEXE
Imports VTProcess110.modMain
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports VB6 = VelnoMex.Microsoft.VisualBasic.Compatibility.VB6
#End Region

Partial Public Class mdiMain
    Inherits frmDirectX
    Implements ZenveLor.IVTMDIMainUI, ZenveLor.IWindowInfo

    ''' <summary>
    ''' Switches one fixed set of File, Edit and Tools items, plus the symbol text box, on or off
    ''' together from bEnable. Several of these items are set again from goGlobals.Mode when the
    ''' menu bar activates, so their state here lasts only until then. Items it does not share with
    ''' MainMenu1_MenuActivate keep this value: mnuEditDataSettings, mnuToolsInitializeDatafeed,
    ''' mnuToolsDisconnect and txtSymbol.
    ''' </summary>
    Private Sub IVTMDIMainUI_EnableMenusForLabmode(ByVal bEnable As Boolean) Implements ZenveLor.IVTMDIMainUI.EnableMenusForLabmode

        Dim lIndexEnd As Integer
        Dim lIndexStart As Integer
        Dim lIndex As Integer

        'this is the function that disallows all menus and buttons

        'File Menu
        Me.mnuFileNew.Enabled = bEnable
        Me.mnuFileDelete.Enabled = bEnable
        Me.mnuFileMainImport.Enabled = bEnable
        Me.mnuFileOpen.Enabled = bEnable
        Me.mnuFileSaveAs.Enabled = bEnable

        ' The loop below treats lIndexStart and lIndexEnd as the positions of the two separators
        ' and touches only the items strictly between them. For example, separators at 4 and 8
        ' switch items 5, 6 and 7. When the separators are adjacent, start+1 exceeds end-1 and
        ' nothing changes.
        GetMenuBounds(Me.mnuFile, mnuFileOpenSeparatorPre, mnuFileOpenSeparatorPost, lIndexStart, lIndexEnd)

        For lIndex = lIndexStart + 1 To lIndexEnd - 1
            Me.mnuFile.DropDownItems.Item(lIndex).Enabled = bEnable
        Next lIndex


        ' other Dialogs
        Me.mnuEditSymbolList.Enabled = bEnable
        Me.mnuEditDataSettings.Enabled = bEnable
        Me.mnuEditVotePCs.Enabled = bEnable
        Me.mnuExchangeEdit.Enabled = bEnable
        Me.mnuEditBrokerSettings.Enabled = bEnable
        Me.mnuHolidayEdit.Enabled = bEnable
        Me.mnuToolsInitializeDatafeed.Enabled = bEnable

        Me.mnuToolsDisconnect.Enabled = bEnable
        Me.txtSymbol.Enabled = bEnable
        ' The back colour follows the enable state, white when enabled and ControlDark when
        ' disabled, so the box's look matches whether it accepts input.
        Me.txtSymbol.BackColor = VelnoMex.modUtility.TIIf(bEnable, Color.White, System.Drawing.SystemColors.ControlDark)

    End Sub

    ''' <summary>
    ''' Rebuilds the whole caption from the base title on every call rather than appending to the
    ''' current one, so repeated calls never stack suffixes. For example, profile "Main",
    ''' LabModeBegin True, bOpen True and a subscriptions string "X" give "&lt;base&gt; - Main
    ''' SIMULATOR - X". With an empty profile and no lab mode, only the base title and any
    ''' subscriptions part remain.
    ''' </summary>
    Private Sub IVTMDIMainUI_SetProfileCaption(ByVal sProfile As String, ByVal sProfilePath As String, ByVal bOpen As Boolean) Implements ZenveLor.IVTMDIMainUI.SetProfileCaption
        'this function sets the caption of the application - typically with the current profile name or simulator mode.

        Dim sText As String

        Try
            Me.Text = "VelmeVik 11.0"
            ' When goGlobals is Nothing, only the profile suffix is added, because the simulator
            ' check has to read goGlobals.LabModeBegin.
            If (goGlobals Is Nothing) Then
                Me.Text = Me.Text & VelnoMex.modUtility.TIIf(VB.Len(sProfile) > 0, " - " & sProfile, "")
            Else
                Me.Text = Me.Text _
                & VelnoMex.modUtility.TIIf(VB.Len(sProfile) > 0, " - " & sProfile, "") _
                & VelnoMex.modUtility.TIIf(goGlobals.LabModeBegin = True, " SIMULATOR", "")
            End If

            If bOpen Then        'append data feed info to the caption of the app assuming we have an open workspace

                ' The data-feed part is added only for an open workspace, and an empty result adds
                ' nothing, not even the separator.
                sText = goConverted.FormatSubscriptionsInfo()

                If sText <> "" Then
                    Me.Text = Me.Text & " - " & sText
                End If

            End If

            ' These six items follow bOpen alone, whatever the mode. MainMenu1_MenuActivate later
            ' recomputes mnuEditSymbolList, mnuFileSaveAs and mnuFileMainImport from the mode and
            ' goWorld.
            mnuEditSymbolList.Enabled = bOpen
            mnuFileSaveAs.Enabled = bOpen
            mnuFileMainImport.Enabled = bOpen
            mnuEditBackupGroupsLocation.Enabled = bOpen
            mnuEditRestoreGroupsLocation.Enabled = bOpen
            mnuEditResetGroupsLocation.Enabled = bOpen

            ' The recent-file list is updated with sProfilePath only when a workspace was opened,
            ' not when one closes.
            If bOpen Then
                IVTMDIMainUI_UpdateRecentFileList(sProfilePath)
            End If

        Catch exp As System.Exception

            ' Unlike the event handlers below, which log through LogError, failures here are shown
            ' to the user in a message box.
            MsgBox(exp.ToString)

        End Try

    End Sub
    ''' <summary>
    ''' Hands the path to CUtility.PlaySound and does nothing else.
    ''' </summary>
    Private Sub IVTMDIMainUI_PlayWAVFile(ByVal sPath As String) Implements ZenveLor.IVTMDIMainUI.PlayWAVFile

        Call VelnoMex.CUtility.PlaySound(sPath)

    End Sub

    Private Sub IVTMDIMainUI_StopWAVFile() Implements ZenveLor.IVTMDIMainUI.StopWAVFile

    End Sub

    ''' <summary>
    ''' Reloads the tile choice from the profile's "Window" section each time the menu opens,
    ''' defaulting to horizontal when nothing is stored. The vertical check is always the opposite
    ''' of the horizontal one, so exactly one of the two is marked.
    ''' </summary>
    Private Sub mnuWindow_DropDownOpening(sender As Object, e As EventArgs) Handles mnuWindow.DropDownOpening
        Dim sExceptionInfo As String = String.Empty
        Try

            mnuWindowTileHorizontal.Checked = goProfileIni.LoadData("Window", "TileHorizontally", True)
            mnuWindowTileVerticle.Checked = Not mnuWindowTileHorizontal.Checked

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub mnuWindowCloseAllCharts_Click(sender As Object, e As EventArgs) Handles mnuWindowCloseAllCharts.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuWindowCloseAllChartsClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub mnuWindowHideShowCharts_Click(sender As Object, e As EventArgs) Handles mnuWindowHideShowCharts.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuWindowHideShowChartsClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' The checks are set before goConverted is called, so they change even if that call throws.
    ''' Because DropDownOpening reloads both checks from the stored setting, these marks last only
    ''' until the menu next opens, unless that setting changes.
    ''' </summary>
    Private Sub mnuWindowTileHorizontal_Click(sender As Object, e As EventArgs) Handles mnuWindowTileHorizontal.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            mnuWindowTileHorizontal.Checked = True
            mnuWindowTileVerticle.Checked = False
            goConverted.mnuWIndowTileHorizontalClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' This is the mirror of the horizontal handler: it sets the opposite checks, then asks
    ''' goConverted for the vertical layout.
    ''' </summary>
    Private Sub mnuWindowTileVerticle_Click(sender As Object, e As EventArgs) Handles mnuWindowTileVerticle.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            mnuWindowTileHorizontal.Checked = False
            mnuWindowTileVerticle.Checked = True
            goConverted.mnuWindowTileVerticalClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub mnuPopupLeadingIndicatorEnableAll_Click(sender As Object, e As EventArgs) Handles mnuPopupLeadingIndicatorEnableAll.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuPopupLeadingIndicatorEnableAllClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub mnuPopupLeadingIndicatorSilenceAll_Click(sender As Object, e As EventArgs) Handles mnuPopupLeadingIndicatorSilenceAll.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuPopupLeadingIndicatorSilenceAllClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub mnuHelpGXTraderQuickStart_Click(sender As Object, e As EventArgs) Handles mnuHelpGXTraderQuickStart.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuHelpGXTraderQuickStartClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the enable state of the File and Edit items each time the menu bar activates, so
    ''' every menu the user opens reflects the current mode and world. bProfileMode is True for
    ''' every mode except LAB_MODE.
    ''' </summary>
    Private Sub MainMenu1_MenuActivate(sender As Object, e As EventArgs) Handles MainMenu1.MenuActivate
        Dim sExceptionInfo As String = String.Empty
        Try
            Dim lIndexEnd As Integer
            Dim lIndexStart As Integer
            Dim lIndex As Integer

            Dim bProfileMode As Boolean = (goGlobals.Mode <> enuMode.LAB_MODE)

            Me.mnuFileNew.Enabled = bProfileMode
            Me.mnuFileDelete.Enabled = bProfileMode
            ' Import also needs a world whose symbol list is editable. AndAlso stops at the first
            ' False, so IsSymbolsListEditable is called only when goWorld exists.
            Me.mnuFileMainImport.Enabled = bProfileMode AndAlso Not goWorld Is Nothing AndAlso goWorld.IsSymbolsListEditable()
            Me.mnuFileOpen.Enabled = bProfileMode
            Me.mnuFileSaveAs.Enabled = bProfileMode

            ' Uses the same separator-bounded range as EnableMenusForLabmode, so the items between
            ' the two open separators follow bProfileMode.
            GetMenuBounds(Me.mnuFile, mnuFileOpenSeparatorPre, mnuFileOpenSeparatorPost, lIndexStart, lIndexEnd)

            For lIndex = lIndexStart + 1 To lIndexEnd - 1
                Me.mnuFile.DropDownItems.Item(lIndex).Enabled = bProfileMode
            Next lIndex

            Me.mnuEditSymbolList.Enabled = Not goWorld Is Nothing AndAlso goGlobals.Mode <> enuMode.LAB_MODE
            ' Broker settings is always made visible here; whether it is usable is decided below
            ' by the mode.
            Me.mnuEditBrokerSettings.Visible = True

            Me.mnuEditPatterns.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            Me.mnuEditSetups.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            Me.mnuEditToDoList.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            Me.mnuEditTransform.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            Me.mnuExchangeEdit.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            Me.mnuHolidayEdit.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            Me.mnuEditBrokerSettings.Enabled = goGlobals.Mode <> enuMode.LAB_MODE
            ' VBA editing stays enabled in every mode, including lab mode.
            Me.mnuEditVBA.Enabled = True
            Me.mnuEditVotePCs.Enabled = goGlobals.Mode <> enuMode.LAB_MODE

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Every IWindowInfo geometry member describes MainPanel rather than the form, so callers get
    ''' the panel's handle and size. The handle is narrowed to Integer through IntPtr.ToInt32.
    ''' </summary>
    Private ReadOnly Property IWindowInfo_Handle() As Integer Implements IWindowInfo.Handle
        Get
            Return MainPanel.Handle.ToInt32
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Left() As Integer Implements IWindowInfo.Left
        Get
            Return MainPanel.Left
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Top() As Integer Implements IWindowInfo.Top
        Get
            Return MainPanel.Top
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Width() As Integer Implements IWindowInfo.Width
        Get
            Return MainPanel.Width
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_Height() As Integer Implements IWindowInfo.Height
        Get
            Return MainPanel.Height
        End Get
    End Property

    ''' <summary>
    ''' The scale origin is fixed at 0,0 and the scale size equals the panel's pixel size, so one
    ''' scale unit is one panel pixel; for a 800x600 panel the scale area runs from 0,0 to 800,600.
    ''' </summary>
    Private ReadOnly Property IWindowInfo_ScaleLeft() As Integer Implements IWindowInfo.ScaleLeft
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_ScaleTop() As Integer Implements IWindowInfo.ScaleTop
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_ScaleWidth() As Integer Implements IWindowInfo.ScaleWidth
        Get
            Return MainPanel.Width
        End Get
    End Property

    Private ReadOnly Property IWindowInfo_ScaleHeight() As Integer Implements IWindowInfo.ScaleHeight
        Get
            Return MainPanel.Height
        End Get
    End Property

    ''' <summary>
    ''' Converts to and from FormWindowState by its numeric value: 0 is Normal, 1 is Minimized and 2
    ''' is Maximized.
    ''' </summary>
    Private Property IWindowInfo_WindowState() As Short Implements IWindowInfo.WindowState
        Get
            Return CShort(Me.WindowState)
        End Get
        Set(value As Short)
            Me.WindowState = CType(value, FormWindowState)
        End Set
    End Property

    ''' <summary>
    ''' Repaints the form first, then the panel that the geometry members describe.
    ''' </summary>
    Private Sub IWindowInfo_Refresh() Implements IWindowInfo.Refresh
        Me.Refresh()
        MainPanel.Refresh()
    End Sub

    ''' <summary>
    ''' mbClosed is set before Close, so anything that runs during Close, such as closing events,
    ''' already sees IsFormClosed as True.
    ''' </summary>
    Private Sub IWindowInfo_Close() Implements IWindowInfo.Close
        mbClosed = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Moves and sizes the form itself, while the read-only geometry members report MainPanel.
    ''' Values read back afterwards therefore differ from the ones passed in by the form's border,
    ''' menus and toolbars.
    ''' </summary>
    Private Sub IWindowInfo_MoveIt(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer) Implements IWindowInfo.MoveIt

        Me.Location = New System.Drawing.Point(nLeft, nTop)
        Me.Size = New System.Drawing.Size(nWidth, nHeight)

    End Sub

    ''' <summary>
    ''' Only stores and returns mnWindowID; none of the members shown here read it.
    ''' </summary>
    Private Property IWindowInfo_WindowID() As Short Implements IWindowInfo.WindowID
        Get
            Return mnWindowID
        End Get

        Set(ByVal Value As Short)
            mnWindowID = Value

        End Set

    End Property

    Private ReadOnly Property IWindowInfo_IsFormClosed() As Boolean Implements IWindowInfo.IsFormClosed
        Get
            Return mbClosed
        End Get
    End Property

    ''' <summary>
    ''' The toolbar label and its button share this handler, so clicking either opens the chart
    ''' options.
    ''' </summary>
    Private Sub ToolStripChartOptions_Click(sender As Object, e As EventArgs) Handles ToolStripChartOptionsLabel.Click, ToolStripToolStripChartOptions.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuEditChartOptionsClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub
    ''' <summary>
    ''' Reads the button's Checked state at the time of the click; the menu check, the icon, both
    ''' tooltips, the global flag and the data server all mirror it. When checked, the icon shows
    ''' "AllSessionsDisabled" and the tooltip offers "View Floor Sessions", the view that clicking
    ''' again would switch to.
    ''' </summary>
    Private Sub ToolStripButtonAllSessions_Click(sender As Object, e As EventArgs) Handles ToolStripButtonAllSessions.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Me.mnuViewAllSessions.Checked = Me.ToolStripButtonAllSessions.Checked
            Me.ToolStripButtonAllSessions.Image = _
                If(Me.ToolStripButtonAllSessions.Checked, Me.imgListToolbars.Images("AllSessionsDisabled"), _
                Me.imgListToolbars.Images("AllSessionsEnabled"))
            ToolStripButtonAllSessions.ToolTipText = If(Me.ToolStripButtonAllSessions.Checked, TL("View Floor Sessions"), TL("View All Sessions"))
            Me.ToolStripAllSessionsLabel.ToolTipText = Me.ToolStripButtonAllSessions.ToolTipText
            ' The global flag is updated before the data server is told, so anything the server
            ' triggers reads the new value.
            goGlobals.AllSessions = Me.ToolStripButtonAllSessions.Checked
            goDataServer.UpdateAllSessions(Me.ToolStripButtonAllSessions.Checked)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' The label and the button share this handler, so both toggle the trade throttle view through
    ''' goConverted.
    ''' </summary>
    Private Sub ToolStripButtonTradeThrottle_Click(sender As Object, e As EventArgs) Handles ToolStripTradeThrottleLabel.Click, ToolStripButtonTradeThrottle.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.mnuViewTradeThrottleClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' The button and its label share this handler and call the method routine, which is a
    ''' different routine from the one behind ToolStripButtonSwitchPrivoTra.
    ''' </summary>
    Private Sub ToolStripButtonPrivoTraMethod_Click(sender As Object, e As EventArgs) Handles ToolStripButtonPrivoTra.Click, ToolStripPrivoTraLabel.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Call goConverted.mnuViewPrivoTraMethodClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub ToolStripButtonSwitchPrivoTra_Click(sender As Object, e As EventArgs) Handles ToolStripButtonSwitchPrivoTra.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Call goConverted.mnuViewPrivoTraClick()

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Starts the support/resistance drawing tool; this button's image stays the same.
    ''' </summary>
    Private Sub ToolStripButtonSupportResistance_Click(sender As Object, e As EventArgs) Handles ToolStripButtonSupportResistance.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.DrawCommand(enuDrawCommand.enuDrawSupport)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub ToolStripButtonResetToPointer_Click(sender As Object, e As EventArgs) Handles ToolStripButtonResetToPointer.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            ' enuDrawCommand.enuDrawPointer ends any drawing tool and returns to the pointer.
            goConverted.DrawCommand(enuDrawCommand.enuDrawPointer)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' The trendline dropdown takes on the picked item's image, so it shows the last trendline tool
    ''' chosen. The Ray and Line handlers below do the same.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawSegment_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDrawSegment.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Me.ToolStripDropDownButtonTrendlines.Image = ToolStripMenuItemDrawSegment.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawSegment)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub ToolStripMenuItemDrawRay_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDrawRay.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Me.ToolStripDropDownButtonTrendlines.Image = ToolStripMenuItemDrawRay.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawRay)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    Private Sub ToolStripMenuItemDrawLine_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDrawLine.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Me.ToolStripDropDownButtonTrendlines.Image = ToolStripMenuItemDrawLine.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawLine)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' This handles a click on the alerts dropdown button itself, not on one of its items, and
    ''' starts alert drawing directly.
    ''' </summary>
    Private Sub ToolStripButtonDrawAlert_Click(sender As Object, e As EventArgs) Handles ToolStripDropDownButtonAlerts.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            goConverted.DrawCommand(enuDrawCommand.enuDrawAlert)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Eights and Fibonacci share the ToolStripDropDownButtonDrawEights button, which takes the
    ''' image of whichever of the two was picked last.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawEights_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDrawEights.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Me.ToolStripDropDownButtonDrawEights.Image = ToolStripMenuItemDrawEights.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawEights)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Picking Fibonacci sets the shared button's image and starts the Fibonacci retracement tool.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawFibonacci_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemDrawFibonacci.Click
        Dim sExceptionInfo As String = String.Empty
        Try

            Me.ToolStripDropDownButtonDrawEights.Image = ToolStripMenuItemDrawFibonacci.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawFibonacciRetracement)

        Catch exp As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub

End Class
