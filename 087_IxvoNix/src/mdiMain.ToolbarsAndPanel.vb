' Keeps the main window's toolbars in step with the View menu and the settings file, and passes
' raw mouse and handle events from the central drawing panel on to goConverted. Each toolbar menu
' handler flips its own check mark and writes the new state to the "Toolbars" section of
' goGlobals.goIni. It then moves that toolbar into the top panel before showing or hiding it. The
' TradeView handlers first check goGlobals.TradeViewFeature and then delegate to goBrokerManager,
' while a timer redraws the connection icon from the manager's state. The panel handlers share one
' guard and identify the window to the receiver by mnWindowID, and every handler wraps its body in
' the same exception filter and logging pattern.
Imports System.Math
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTProcess110
Imports VelnoMex
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Runtime.Serialization.Formatters

Partial Public Class mdiMain
    Inherits frmDirectX
    Implements INSMouseForm, IVTMDIMainUI, IVTEXE, IWindowInfo

#Region "Class Members - Toolbars"

    ''' <summary>
    ''' Shows all four docking panels of ToolStripContainer at once. Individual toolbars keep their
    ''' own Visible values and check marks, so only the toolbars that were individually visible
    ''' reappear. The single "Visible" key under "Toolbars" records this panel-wide state.
    ''' </summary>
    Private Sub ShowAllToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ShowAllToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "ShowAllToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            ToolStripContainer.LeftToolStripPanelVisible = True
            ToolStripContainer.TopToolStripPanelVisible = True
            ToolStripContainer.RightToolStripPanelVisible = True
            ToolStripContainer.BottomToolStripPanelVisible = True
            goGlobals.goIni.SaveData("Toolbars", "Visible", True)


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            ' The When filter runs while the exception is still being dispatched, before the stack
            ' unwinds, which is when Marshal.GetExceptionPointers describes it. lsNativeStackInfo,
            ' handed to the filter, is appended to the managed stack trace in the log. If the
            ' filter returns False the Catch is skipped and the exception keeps propagating to the
            ' caller. The same pattern closes every handler below.
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
    ''' <summary>
    ''' Mirror of the Show All handler: it hides every docking panel and saves False under the same
    ''' key. Per-toolbar check marks are left alone, so a later Show All brings back the previous
    ''' mix of toolbars.
    ''' </summary>
    Private Sub HideAllToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles HideAllToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "HideAllToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            ToolStripContainer.LeftToolStripPanelVisible = False
            ToolStripContainer.TopToolStripPanelVisible = False
            ToolStripContainer.RightToolStripPanelVisible = False
            ToolStripContainer.BottomToolStripPanelVisible = False
            goGlobals.goIni.SaveData("Toolbars", "Visible", False)


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles one toolbar. The same four steps recur in each toolbar handler below, differing only
    ''' in the menu item, the toolbar and the INI key.
    ''' </summary>
    Private Sub ChartOptionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ChartOptionsToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "ChartOptionsToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            ' The check mark is flipped first because both the saved value and the toolbar's
            ' visibility are read from it. For example, an unchecked item becomes checked, True is
            ' saved under ChartOptionsVisible and the toolbar is shown.
            ChartOptionsToolStripMenuItem.Checked = Not ChartOptionsToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "ChartOptionsVisible", ChartOptionsToolStripMenuItem.Checked)

            ' Parent is reset on every click, so a toolbar the user docked on another side comes
            ' back in the top panel when it is toggled. If Hide All has hidden the top panel, the
            ' toolbar stays out of sight even though its item is checked.
            ToolBarChartOptions.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarChartOptions.Visible = ChartOptionsToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
    ''' <summary>
    ''' Same toggle pattern for ToolBarAllSessions, stored under AllSessionsVisible.
    ''' </summary>
    Private Sub AllSessionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles AllSessionsToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "AllSessionsToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            AllSessionsToolStripMenuItem.Checked = Not AllSessionsToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "AllSessionsVisible", AllSessionsToolStripMenuItem.Checked)

            ToolBarAllSessions.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarAllSessions.Visible = AllSessionsToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same toggle pattern for ToolBarDrawings, stored under DrawingsVisible.
    ''' </summary>
    Private Sub DrawingsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles DrawingsToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "DrawingsToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            DrawingsToolStripMenuItem.Checked = Not DrawingsToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "DrawingsVisible", DrawingsToolStripMenuItem.Checked)

            ToolBarDrawings.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarDrawings.Visible = DrawingsToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
    ''' <summary>
    ''' Same toggle pattern for ToolBarOptionFinder, stored under OptionFinderVisible.
    ''' </summary>
    Private Sub OptionFinderToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles OptionFinderToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "OptionFinderToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            OptionFinderToolStripMenuItem.Checked = Not OptionFinderToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "OptionFinderVisible", OptionFinderToolStripMenuItem.Checked)

            ToolBarOptionFinder.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarOptionFinder.Visible = OptionFinderToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same toggle pattern for ToolBarFulcrum, stored under FulcrumVisible.
    ''' </summary>
    Private Sub FulcrumToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles FulcrumToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "FulcrumToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            FulcrumToolStripMenuItem.Checked = Not FulcrumToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "FulcrumVisible", FulcrumToolStripMenuItem.Checked)

            ToolBarFulcrum.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarFulcrum.Visible = FulcrumToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
    ''' <summary>
    ''' Same toggle pattern for ToolBarTradeThrottle, though the menu item and the INI key are
    ''' spelled TradeThrotle. Renaming the key would leave values already stored under the existing
    ''' spelling unread.
    ''' </summary>
    Private Sub TradeThrotleToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles TradeThrotleToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "TradeThrotleToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            TradeThrotleToolStripMenuItem.Checked = Not TradeThrotleToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "TradeThrotleVisible", TradeThrotleToolStripMenuItem.Checked)

            ToolBarTradeThrottle.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarTradeThrottle.Visible = TradeThrotleToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
  
    ''' <summary>
    ''' Same toggle pattern for ToolBarPrivoTra, stored under PrivoTraVisible.
    ''' </summary>
    Private Sub PrivoTraToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles PrivoTraToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "PrivoTraToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            PrivoTraToolStripMenuItem.Checked = Not PrivoTraToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "PrivoTraVisible", PrivoTraToolStripMenuItem.Checked)

            ToolBarPrivoTra.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarPrivoTra.Visible = PrivoTraToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
    ''' <summary>
    ''' Same toggle pattern for ToolBarDynamicProfit, stored under DynamicProfitVisible.
    ''' </summary>
    Private Sub DynamicProfitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles DynamicProfitToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "DynamicProfitToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            DynamicProfitToolStripMenuItem.Checked = Not DynamicProfitToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "DynamicProfitVisible", DynamicProfitToolStripMenuItem.Checked)

            ToolBarDynamicProfit.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarDynamicProfit.Visible = DynamicProfitToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same toggle pattern for ToolBarTradeView, stored under TradeViewVisible.
    ''' </summary>
    Private Sub TradeViewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles TradeViewToolStripMenuItem.Click

        Const cM_EVENT_NAME As String = "TradeViewToolStripMenuItem_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try

            TradeViewToolStripMenuItem.Checked = Not TradeViewToolStripMenuItem.Checked
            goGlobals.goIni.SaveData("Toolbars", "TradeViewVisible", TradeViewToolStripMenuItem.Checked)

            ToolBarTradeView.Parent = ToolStripContainer.TopToolStripPanel
            ToolBarTradeView.Visible = TradeViewToolStripMenuItem.Checked


        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub
    ''' <summary>
    ''' Turns TradeView on or off from the toolbar button, taking the button's Checked state as the
    ''' requested state.
    ''' </summary>
    Private Sub ToolStripButtonTradeViewEnabled_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ToolStripButtonTradeViewEnabled.Click
        Const cmEVENT_NAME As String = "Tool_Click"
        Dim lsNativeStackInfo As String = String.Empty
        Try

            ' The entitlement check comes first, so without the feature neither the button's
            ' caption nor goBrokerManager is touched.
            If Not goGlobals.TradeViewFeature Then
                MessageBox.Show(TL("Not entitled for TradeView."), TL("TradeView Error"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' Caption, tooltip and icon are refreshed before the broker call, so the button
            ' already shows the new state even if EnableTradeView throws.
            SetToolStripButtonTradeViewEnabled()
            goBrokerManager.EnableTradeView(ToolStripButtonTradeViewEnabled.Checked, True)

        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Derives the enable button's text, tooltip and icon from its Checked state alone, so it can
    ''' be called after any change to Checked. It has no exception handling of its own and relies on
    ''' its caller's.
    ''' </summary>
    Private Sub SetToolStripButtonTradeViewEnabled()

        ' The caption names the action a click would take rather than the current state: a checked
        ' button reads Disable and an unchecked one reads Enable.
        ToolStripButtonTradeViewEnabled.Text = If(ToolStripButtonTradeViewEnabled.Checked, TL("Disable"), TL("Enable"))
        ToolStripButtonTradeViewEnabled.ToolTipText = If(ToolStripButtonTradeViewEnabled.Checked, TL("TradeView Is Enabled. Click to Disable."), TL("TradeView Is Disabled. Click to Enable."))
        ' The image keys TradeViewEnabled and TradeViewDisabled must exist in imgListToolbars. A
        ' key lookup that finds nothing returns Nothing, which leaves the button without an image
        ' rather than raising an error.
        ToolStripButtonTradeViewEnabled.Image = If(ToolStripButtonTradeViewEnabled.Checked, imgListToolbars.Images("TradeViewEnabled"), imgListToolbars.Images("TradeViewDisabled"))

    End Sub

    ''' <summary>
    ''' Opens the TradeView window from either the toolbar button or the View menu item, since both
    ''' Click events are routed here. It uses the same entitlement check as the enable button.
    ''' </summary>
    Private Sub ToolStripButtonTradeViewShowUI_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ToolStripButtonTradeViewShowUI.Click, _
                mnuViewTradeView.Click

        Const cmEVENT_NAME As String = "ToolStripButtonTradeViewShowUI_Click"
        Dim lsNativeStackInfo As String = String.Empty
        Try

            If Not goGlobals.TradeViewFeature Then
                MessageBox.Show(TL("Not entitled for TradeView."), TL("TradeView Error"), _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            goBrokerManager.ShowTradeViewUI(Me)

        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Restores the default toolbar layout by wiping the stored toolbar settings and then reloading
    ''' from the emptied sections.
    ''' </summary>
    Private Sub ToolStripMenuItemResetToolbars_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles ToolStripMenuItemResetToolbars.Click

        Const cM_EVENT_NAME As String = "ToolStripMenuItemResetToolbars_Click"
        Dim lsNativeStackInfo As String = String.Empty

        Try
            ' Lists the nine toolbars whose per-toolbar sections are cleared. A toolbar missing
            ' from this array keeps its saved section across a reset.
            Dim larrTolbarStrips() As ToolStrip = { _
                ToolBarChartOptions, _
                ToolBarAllSessions, _
                ToolBarDrawings, _
                ToolBarTradeThrottle, _
                ToolBarOptionFinder, _
                ToolBarDynamicProfit, _
                ToolBarFulcrum, _
                ToolBarTradeView, _
                ToolBarPrivoTra _
                }

            ' Removes the visibility keys written by the menu handlers above, including the
            ' panel-wide Visible key.
            goGlobals.goIni.DeleteSection("Toolbars")

            For Each loBar As ToolStrip In larrTolbarStrips
                ' Each toolbar also has a section named after its Name property, so renaming a
                ' toolbar control changes which section is cleared here.
                goGlobals.goIni.DeleteSection(loBar.Name)
            Next

            ' Reloading only after both deletions means LoadToolbarSettings finds no stored values
            ' for these toolbars.
            LoadToolbarSettings(False, goGlobals.goIni)

        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Polls goBrokerManager on each tick and redraws the status button, so the icon can trail the
    ''' real connection state by up to one timer interval.
    ''' </summary>
    Private Sub tmrUpdateTradeViewConnectionStatus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles tmrUpdateTradeViewConnectionStatus.Tick

        Const cmEVENT_NAME As String = "tmrUpdateTradeViewConnectionStatus_Tick"
        Dim lsNativeStackInfo As String = String.Empty

        Try
            ' A missing goBrokerManager is shown as disconnected, and AndAlso keeps EliteConnected
            ' from being read on Nothing.
            If goBrokerManager IsNot Nothing AndAlso goBrokerManager.EliteConnected Then

                ToolStripButtonTradeViewStatus.Image = imgListToolbars.Images("TradeViewConnected")
                ToolStripButtonTradeViewStatus.ToolTipText = "Connected to TradeView Server"

            Else

                ToolStripButtonTradeViewStatus.Image = imgListToolbars.Images("TradeViewDisconnected")
                ToolStripButtonTradeViewStatus.ToolTipText = "Not Connected to TradeView Server"

            End If

        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a double click on the drawing panel to goConverted, which identifies this window by
    ''' mnWindowID.
    ''' </summary>
    Private Sub MainPanel_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainPanel.DoubleClick
        Const cM_EVENT_NAME As String = "MainPanel_DoubleClick"
        Dim lsNativeStackInfo As String = String.Empty
        Try
            ' The guard order matters. goGlobals is tested for Nothing before gbExit is read, and
            ' once gbExit is set events are dropped so nothing reaches goConverted during
            ' shutdown. The same guard appears in each panel handler below.
            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then goConverted.FormDblClick(mnWindowID)
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the panel's native handle to goConverted. HandleCreated fires again whenever the
    ''' control's handle is recreated, so the receiver is told of each new handle.
    ''' </summary>
    Private Sub MainPanel_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainPanel.HandleCreated
        Const cM_EVENT_NAME As String = "MainPanel_HandleCreated"
        Dim lsNativeStackInfo As String = String.Empty
        Try
            ' IntPtr.ToInt32 raises OverflowException in a 64-bit process when the handle value
            ' does not fit in 32 bits. That exception would pass through the filter below.
            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then _
                goConverted.HandleCreated(mnWindowID, MainPanel.Handle.ToInt32)
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the WinForms mouse arguments into small button and shift codes plus Single
    ''' coordinates before forwarding them.
    ''' </summary>
    Private Sub MainPanel_MouseDown(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles MainPanel.MouseDown
        Const cM_EVENT_NAME As String = "MainPanel_MouseDown"
        Dim lsNativeStackInfo As String = String.Empty
        Try
            ' MouseButtons flags sit at multiples of 1048576, so integer division maps them to
            ' small codes. Left (1048576) gives 1, Right (2097152) gives 2, Middle (4194304) gives
            ' 4, and no button gives 0.
            Dim lnButton As Short = CShort(eventArgs.Button \ 1048576)
            ' Keys.Shift, Keys.Control and Keys.Alt are 65536, 131072 and 262144, so dividing
            ' ModifierKeys by 65536 yields 1, 2 and 4. Combinations add, so Shift plus Ctrl gives
            ' 3.
            Dim lnShift As Short = CShort(Control.ModifierKeys \ 65536)
            Dim lnX As Single = eventArgs.X
            Dim lnY As Single = eventArgs.Y

            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then _
                goConverted.FormMouseDown(mnWindowID, lnButton, lnShift, lnX, lnY)
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Tells goConverted that the pointer has left the panel; no button, shift or coordinates are
    ''' passed.
    ''' </summary>
    Private Sub MainPanel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainPanel.MouseLeave
        Const cM_EVENT_NAME As String = "MainPanel_MouseLeave"
        Dim lsNativeStackInfo As String = String.Empty
        Try
            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then _
                goConverted.FormMouseLeave(mnWindowID)
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same conversion as MouseDown, run for every move. Button is 0 when the mouse moves with no
    ''' button pressed.
    ''' </summary>
    Private Sub MainPanel_MouseMove(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles MainPanel.MouseMove
        Const cM_EVENT_NAME As String = "MainPanel_MouseMove"
        Dim lsNativeStackInfo As String = String.Empty
        Try
            Dim lnButton As Short = CShort(eventArgs.Button \ 1048576)
            Dim lnShift As Short = CShort(Control.ModifierKeys \ 65536)
            Dim lnX As Single = eventArgs.X
            Dim lnY As Single = eventArgs.Y

            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then _
                goConverted.FormMouseMove(mnWindowID, lnButton, lnShift, lnX, lnY)
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same conversion as MouseDown, where Button holds the released button, so releasing Left
    ''' gives 1.
    ''' </summary>
    Private Sub MainPanel_MouseUp(ByVal sender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles MainPanel.MouseUp
        Const cM_EVENT_NAME As String = "MainPanel_MouseUp"
        Dim lsNativeStackInfo As String = String.Empty
        Try
            Dim lnButton As Short = CShort(eventArgs.Button \ 1048576)
            Dim lnShift As Short = CShort(Control.ModifierKeys \ 65536)
            Dim lnX As Single = eventArgs.X
            Dim lnY As Single = eventArgs.Y

            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then _
                goConverted.FormMouseUp(mnWindowID, lnButton, lnShift, lnX, lnY)
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards wheel turns using the same button code as the other mouse handlers but a different
    ''' shift encoding.
    ''' </summary>
    Private Sub MainPanel_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MainPanel.MouseWheel

        Const cmEVENT_NAME As String = "MainPanel_MouseWheel"
        Dim lsNativeStackInfo As String = String.Empty

        Try
            ' The shift code starts at 0 and is built from keyboard state instead of ModifierKeys,
            ' so Alt is never reported here.
            Dim lnShift As Short = 0

            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then
                ' Here Shift sets 4 and Ctrl sets 8, unlike the 1 and 2 the other panel handlers
                ' derive, so Shift plus Ctrl gives 12.
                If My.Computer.Keyboard.ShiftKeyDown Then lnShift = lnShift Or 4
                If My.Computer.Keyboard.CtrlKeyDown Then lnShift = lnShift Or 8

                ' e.Delta is signed and comes in multiples of 120 per notch on standard wheels:
                ' one notch away from the user gives +120 and one notch toward gives -120. The
                ' coordinates are passed as integers, as received.
                goConverted.FormMouseWheel(mnWindowID, CShort(e.Button \ 1048576), lnShift, e.Delta, e.X, e.Y)
            End If
        Catch loException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsNativeStackInfo)
            LogError(loException, Err.Number, Err.Description, loException.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & lsNativeStackInfo, True)
        End Try
    End Sub


#End Region

End Class
