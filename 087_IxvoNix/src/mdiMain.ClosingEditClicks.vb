' Hosts the main window's close handling, the close-confirmation dialog, a toolbar drop-down that
' switches the PrivoTra method, menu caption localization, and a set of menu click handlers.
' Almost every handler forwards its work to the shared goConverted object, so this form mostly
' routes events rather than doing the work itself. Closing is intercepted: the standard close is
' cancelled and shutdown is sent through mnuFileExit_Click, unless goGlobals is missing or
' goGlobals.gbExit is already set. Each handler uses the same guard: a Try whose Catch runs only
' when FilterNativeException accepts the exception, after which the error is logged along with the
' native details collected in sExcept.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports IxvoNix.modMain

Partial Public Class mdiMain
	Inherits frmDirectX

    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached with AddHandler. It tests goConverted
    ''' for Nothing first, so a display change that arrives while goConverted is unset does nothing.
    ''' </summary>
    Private Sub DisplaySettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sExcept As String = String.Empty
        Try
            If Not goConverted Is Nothing Then goConverted.DisplayChanged()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            ' The log text is the managed stack trace, a blank line, a header, and then sExcept.
            ' Err.Number and Err.Description come from the Visual Basic Err object, which the
            ' Catch fills from ex. An exception the filter rejects is not caught here and
            ' propagates out of the handler.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    ''' <summary>
    ''' Turns every close request into a call to mnuFileExit_Click, except when the user cancels at
    ''' the confirmation prompt. The window only closes through the normal mechanism when this
    ''' handler returns before setting Cancel.
    ''' </summary>
    Private Sub mdiMain_FormClosing(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim sExcept As String = String.Empty
        Dim bCloseVT As Boolean, bDoNotAskAgain As Boolean
        Try
            ' In both early returns Cancel is still False, so the form closes without saving
            ' toolbars, prompting, or running the exit routine.
            If goGlobals Is Nothing Then Exit Sub
            If goGlobals.gbExit Then Exit Sub

            ' Runs before any prompt, so toolbar settings are saved even when the user then
            ' decides not to close.
            SaveToolbarSettings()

            ' Cancel stays True on every path below, including the task-manager path. Any real
            ' shutdown therefore happens only through the mnuFileExit_Click call at the end.
            eventArgs.Cancel = True 'Cancel using the standard mechanism

            ' A task-manager close never prompts. It writes a marker line, submits the logs, and
            ' then falls through to the exit routine.
            If eventArgs.CloseReason = CloseReason.TaskManagerClosing Then
                Log("--- TaskManager exit ---")
                goConverted.SubmitLogs()
            ElseIf eventArgs.CloseReason = CloseReason.UserClosing Then
                ' Only UserClosing can show the prompt. Other close reasons, such as
                ' WindowsShutDown or MdiFormClosing, skip both branches and go straight to the
                ' exit routine. With ConfirmClose read as False, a user close also goes straight
                ' to the exit routine.
                If goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "ConfirmClose", True) = True Then
                    InitCloseConfirm(bCloseVT, bDoNotAskAgain)
                    ' This runs before bCloseVT is checked. If the user ticks the box and answers
                    ' No, the window stays open, but ConfirmClose is now False, so the next user
                    ' close exits without a prompt.
                    If bDoNotAskAgain = True Then goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "ConfirmClose", False)
                    ' Leaving here keeps Cancel True, so the window stays open and
                    ' mnuFileExit_Click is not called.
                    If bCloseVT = False Then Exit Sub 'User stated they do not want to close...return
                End If
            End If

            'Shut down .exe
            mnuFileExit_Click(eventSender, New System.EventArgs())
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    ''' <summary>
    ''' The handler takes plain EventArgs and casts it to ToolStripItemClickedEventArgs. That cast
    ''' holds because the DropDownItemClicked event supplies that type.
    ''' </summary>
    Private Sub ToolStripButtonSwitchPrivoTra_DropDownItemClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripDropDownSwitchPrivoTra.DropDownItemClicked
        Dim sExcept As String = String.Empty
        Try
            'Get button clicked
            Dim keyClicked As String = CType(e, System.Windows.Forms.ToolStripItemClickedEventArgs).ClickedItem.Text
            ' The clicked item's display text is used three ways: as the drop-down caption, as the
            ' stored CurrentMethod value, and as the state that exists just before
            ' mnuViewPrivoTraMethodClick runs.
            Me.ToolStripDropDownSwitchPrivoTra.Text = keyClicked
            ' The choice is written before mnuViewPrivoTraMethodClick runs. If goProfileIni is
            ' Nothing, the caption and switch still happen but the choice is not kept.
            If Not goProfileIni Is Nothing Then goProfileIni.SaveData("PrivoTra", "CurrentMethod", keyClicked)
            goConverted.mnuViewPrivoTraMethodClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the confirmation dialog modally and returns two answers through ByRef parameters. It
    ''' does not save the do-not-ask choice itself; FormClosing does that.
    ''' </summary>
    Public Sub InitCloseConfirm(ByRef bCloseVT As Boolean, ByRef bDoNotAskAgain As Boolean)
        Dim sExcept As String = String.Empty
        Try
            Dim dlgResult As DialogResult
            Dim frmClose As New CyraLia.frmConfirmClose
            dlgResult = frmClose.ShowDialog()
            ' Only Yes counts as consent to close. No, Cancel, or dismissing the dialog in any
            ' other way gives False.
            bCloseVT = (dlgResult = Windows.Forms.DialogResult.Yes)
            ' The checkbox state is read after ShowDialog returns but before Dispose, while the
            ' dialog object is still usable. The form must be disposed explicitly because a form
            ' shown with ShowDialog is not disposed when it closes.
            bDoNotAskAgain = frmClose.DoNotAskAgain()
            frmClose.Dispose()
            frmClose = Nothing
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            ' If an exception is caught before the assignments above, the ByRef outputs keep their
            ' incoming values. From FormClosing both start False, so a failed dialog aborts the
            ' close and leaves ConfirmClose unchanged. Unlike the other handlers here, this call
            ' passes False as the last LogError argument.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, False)
        End Try
    End Sub

    ''' <summary>
    ''' Overrides the base form's hook and sets every caption from the English source text passed
    ''' through TL. In WinForms menu text, an ampersand before a letter marks that letter as the Alt
    ''' access key, so the ampersand position travels with each string given to TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        mnuFile.Text = TL("&File")
        mnuFileNew.Text = TL("&New...")
        mnuFileOpen.Text = TL("&Open...")
        mnuFileMainImport.Text = TL("&Import Symbols")
        mnuFileImportBrowse.Text = TL("&browse...")
        mnuFileSaveAs.Text = TL("&Save As...")
        mnuFileDelete.Text = TL("&Delete")
        mnuFileExit.Text = TL("&Exit")
        mnuEdit.Text = TL("&Edit")
        mnuEditDataSettings.Text = TL("&Data Settings...")
        mnuEditSymbolList.Text = TL("&Symbol List...")
        mnuEditServerSettings.Text = TL("S&erver Settings...")
        mnuEditChartOptions.Text = TL("&Chart Options...")
        mnuEditMapOptions.Text = TL("&Map Options...")
        mnuEditLeadingIndicator.Text = TL("&Leading Indicator...")
        mnuEditTransform.Text = TL("&Transform...")
        mnuView.Text = TL("&View")
        mnuViewCharts.Text = TL("&Charts")
        mnuViewList.Text = TL("&List")
        mnuViewList2.Text = TL("&Second List")
        mnuViewPlaybackFeature.Text = TL("&Playback Feature")
        mnuViewBrokerage.Text = TL("&Brokerage")
        mnuViewPositions.Text = TL("P&ositions")
        mnuViewFulcrumManager.Text = TL("&Fulcrum Trading Manager")
        mnuViewTradeThrottle.Text = TL("&Trade Throttle")
        mnuTools.Text = TL("&Tools")
        mnuToolsInitializeDatafeed.Text = TL("&Connect to Datafeed")
        mnuToolsDisconnect.Text = TL("&Disconnect from Datafeed")
        mnuToolsEnableGeometryServer.Text = TL("Enable &Geometry Server")
        mnuToolsDisableGeometryServer.Text = TL("D&isable Geometry Server")
        mnuEditBackupGroupsLocation.Text = TL("&Backup Group Location")
        mnuEditRestoreGroupsLocation.Text = TL("Restore &Group Location")
        mnuEditResetGroupsLocation.Text = TL("&Reset Group Location")
        mnuViewReset.Text = TL("&Reset View")
        mnuViewCheckSpeed.Text = TL("&Check Video Card &Speed")
        mnuToolsOptions.Text = TL("&Options...")

        ' The Window menu items are set before their parent mnuWindow. Order does not matter here,
        ' because each assignment only sets the Text property.
        mnuWindowTileVerticle.Text = TL("Tile &Vertical")
        mnuWindowTileHorizontal.Text = TL("Tile &Horizontal")
        mnuWindowHideShowCharts.Text = TL("Hide/&Show Charts")
        mnuWindowCloseAllCharts.Text = TL("Close &All Charts")
        mnuWindow.Text = TL("&Window")
        mnuHelp.Text = TL("&Help")
        mnuHelpContents.Text = TL("&Contents...")
        mnuHelpIndicatorsSystems.Text = TL("&Indicators And Systems...")
        mnuHelpTutorials.Text = TL("&Tutorials")
        mnuHelpManuals.Text = TL("&Manuals")
        mnuHelpDalrizaOnTheWeb.Text = TL("&Dalriza On The Web")
        mnuHelpVelmeVikHome.Text = TL("&VelmeVik Home")
        mnuHelpGXTraderQuickStart.Text = TL("Quick Start")
        mnuHelpTechnicalSupport.Text = TL("&Technical Support")
        mnuHelpRegistration.Text = TL("&Registration...")
        mnuHelpAbout.Text = TL("&About")
        'grid popup
        mnuPopupAddToWatchList.Text = TL("Add to &WatchList")
        ' The grid pop-up has two reload captions, one for the selected row's data and one for all
        ' data. Only their text is set here; the actions live in their click handlers.
        mnuPopupReload.Text = TL("&Reload Data")
        mnuPopupReloadAllData.Text = TL("Reload &All Data")
        'alert pop up menu
        mnuPopupAlertsEdit.Text = TL("Edit")
        mnuPopupAlertsDelete.Text = TL("Delete")
        mnuPopupAlertsDeleteAll.Text = TL("Delete All Alerts")
        mnuPopupAlertsDeleteAllUnacknowledged.Text = TL("Delete All UnAcknowledged Alerts")
        mnuPopupAlertsDeleteAllAcknowledged.Text = TL("Delete All Acknowledged Alerts")
        mnuPopupAlertsDeleteAllWatchlistItems.Text = TL("Delete All WatchList items")
        'chartbook(tab) pop up menu
        mnuPopupChartBookAdd.Text = TL("&Add Layout")
        mnuPopupChartBookDelete.Text = TL("&Delete")
        mnuPopupChartBookRename.Text = TL("&Rename")
        mnuPopupChartBookCopyLayout.Text = TL("&Copy to New Layout")
        'leading indicators pop up
        mnuPopupLeadingIndicatorEnable.Text = TL("&Enable Alert")
        mnuPopupLeadingIndicatorSilence.Text = TL("&Silence Alert")
        mnuPopupLeadingIndicatorProperties.Text = TL("&Alert Properties...")
        mnuPopupLeadingIndicatorAddClocks.Text = TL("&Add")
        mnuPopupLeadingIndicatorNewClock.Text = TL("&New")
        mnuPopupLeadingIndicatorRemoveClock.Text = TL("&Remove")
        'playback pop up
        mnuPopupPlaybackPlay.Text = TL("&Play")
        mnuPopupPlaybackPause.Text = TL("P&ause")
        mnuPopupPlaybackStop.Text = TL("&Stop")
        mnuPopupPlaybackProperties.Text = TL("P&roperties...")
        'Transofrm Multiplier pop up
        mnuPopupEditTransformMultiplier.Text = TL("&Edit Transform Multiplier")
    End Sub

    ''' <summary>
    ''' This and most of the handlers below share one shape: call the goConverted method named after
    ''' the menu item with Click appended, and log any exception the filter accepts. The menu action
    ''' itself happens inside goConverted.
    ''' </summary>
    Public Sub mnuEditBrokerSettings_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuEditBrokerSettings.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditBrokerSettingsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    Public Sub mnuEditTradePlans_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuEditTradePlans.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditTradePlansClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    Public Sub mnuEditPatterns_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuEditPatterns.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditPatternsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    Public Sub mnuEditToDoList_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuEditToDoList.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditToDoListClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    ''' <summary>
    ''' Declared Private, unlike most neighbouring handlers. The Handles clause still wires it to
    ''' the menu item, because Handles does not depend on the method's accessibility.
    ''' </summary>
    Private Sub mnuEditEliteTrader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditEliteTrader.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditEliteTraderClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    Public Sub mnuEditVotePCs_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuEditVotePCs.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditVotePCsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    Public Sub mnuEditVBA_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuEditVBA.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuEditVBAClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    ''' <summary>
    ''' This is the only handler in the group that calls goEasySetupManager instead of goConverted.
    ''' The Boolean returned by Edit is tested, but nothing happens on either result.
    ''' </summary>
    Private Sub mnuEditSetups_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditSetups.Click
        Dim sExcept As String = String.Empty
        Try
            If goEasySetupManager.Edit() = True Then
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    Public Sub mnuExchangeEdit_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuExchangeEdit.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuExchangeEditClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to goConverted.mnuFileImportDataClick. This item is not among the captions set in
    ''' TranslateForm, so its text is not passed through TL there.
    ''' </summary>
    Public Sub mnuFileImportData_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuFileImportData.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuFileImportDataClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    Public Sub mnuPrintReports_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuPrintReports.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuPrintReportsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    ''' <summary>
    ''' Handles Click on the top-level Tools menu, so it runs when that menu is clicked open, before
    ''' the user picks any item in it.
    ''' </summary>
    Public Sub mnuTools_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuTools.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuToolsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    ''' <summary>
    ''' Like mnuEditBrokerSettings, this item is not among the captions set in TranslateForm.
    ''' </summary>
    Public Sub mnuHelpDalrizaClub_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpDalrizaClub.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuHelpDalrizaClubClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    Public Sub mnuHolidayEdit_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuHolidayEdit.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuHolidayEditClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub

    Public Sub mnuViewBrokerage_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuViewBrokerage.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuViewBrokerageClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
    ''' <summary>
    ''' Declared Private like mnuEditEliteTrader_Click. It forwards to
    ''' goConverted.mnuViewQuickTradeClick in the same guarded way as the public handlers.
    ''' </summary>
    Private Sub mnuViewQuickTrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewQuickTrade.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuViewQuickTradeClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub


    ''' <summary>
    ''' Has the same shape as mnuViewBrokerage_Click, with a different goConverted entry point. Both
    ''' menu captions are set in TranslateForm.
    ''' </summary>
    Public Sub mnuViewPositions_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuViewPositions.Click
        Dim sExcept As String = String.Empty
        Try
            goConverted.mnuViewPositionsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub


    Private Sub mnuViewToolbars_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewToolbars.Click
        Dim sExcept As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sExcept)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sExcept, True)
        End Try
    End Sub
End Class
