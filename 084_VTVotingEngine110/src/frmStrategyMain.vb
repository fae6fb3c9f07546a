' Hosts the strategy flow chart control in a dialog that runs in edit mode, set up by
' InitEditMode, or in vote-probe mode, set up by InitVoteProbeMode. One of these must be called
' before the form is shown, because Load and Closed read the profile path it stores. Most buttons
' forward to the flow chart control. Closing decides whether to save by checking block Dirty
' flags, comparing the tree with its original copy and asking the user. Upload checks the block
' tree recursively against server rules, copies the strategy and profile into Upload folders,
' rewrites market orders as market-on-open in the copy, strips the profile database and passes
' everything to the strategy runner manager with an XML summary.
#Region "Imports"
Imports System.Xml

Imports VelnoMex
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VTReportingEngine110

#End Region

Friend Class frmStrategyMain
    Inherits frmBase

    ''' <summary>
    ''' Passed to CStrategyManager.GetNewPath when Save As picks a new strategy path and name.
    ''' </summary>
    Friend Const ALLSTRATEGIES As String = "All Strategies"

    ''' <summary>
    ''' Profile database path, set by InitEditMode or InitVoteProbeMode. Load, Closed, Reports,
    ''' upload and the profile copy all read it, and Closed skips saving the window position when it
    ''' is empty.
    ''' </summary>
    Dim msProfilePath As String
    ''' <summary>
    ''' Results path given to InitEditMode and used only when the uploaded copy's blocks reload
    ''' their settings; vote-probe mode never sets it.
    ''' </summary>
    Dim msResultsPath As String
    ''' <summary>
    ''' Dynamic optimization flag exactly as passed to InitEditMode, kept apart from the control's
    ''' own DynamicOptimization property.
    ''' </summary>
    Dim mbDynamicOptimizedOrig As Boolean

#Region "Initialize functions"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The icon file is read from the Bitmaps folder under the application path at
        ' construction, before any mode is set up.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath + "\Bitmaps\VelmeVik.ico")

    End Sub

    ''' <summary>
    ''' True when InitEditMode receives no parameter delegate; TranslateForm then captions the main
    ''' button OK instead of Close.
    ''' </summary>
    Dim mbShowOK As Boolean


    ''' <summary>
    ''' Localizes every caption and tool tip through TL. The main button's caption depends on
    ''' mbShowOK, so it reflects the mode only if InitEditMode has already run when this is called.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        If mbShowOK Then
            cmdOK.Text = TL("&OK")
        Else
            cmdOK.Text = TL("&Close")
        End If
        cmdSaveAs.Text = TL("&Save As")

        cmdCancel.Text = TL("&Cancel")
        cmdReports.Text = TL("&Reports")

        cmdZoomIn.Text = TL("Zoom I&n")
        cmdZoomOut.Text = TL("Zoom Ou&t")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdSaveAs, TL("Save the strategy under a new name."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdZoomIn, TL("Zoom-in on the blocks."))
        ToolTip1.SetToolTip(cmdZoomOut, TL("Zoom-out on the blocks."))
        ToolTip1.SetToolTip(cmdReports, TL("Performance report for current strategy."))
    End Sub

    ''' <summary>
    ''' Reads the saved window position from the profile's Ini table. Zoom-in starts disabled, and
    ''' the upload button follows the global upload entitlement.
    ''' </summary>
    Private Sub frmStrategyMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sStack As String = String.Empty

        Try

            Dim oProfileIni As New CIni(msProfilePath, "Ini")

            Me.cmdZoomIn.Enabled = False

            ' If we have enough entitlements to upload strategies
            cmdUploadStrategy.Enabled = goGlobals.EntitledForStrategyUpload

            'restore form position/size from previous session
            If Screen.GetBounds(Me).Width > 940 Then
                ' On screens wider than 940 pixels the size argument is 940 by 512.
                oProfileIni.RestoreFormPosition(Me, Me.Location, New Size(940, 512))
            Else
                ' Narrower screens get the screen width less 20, so an 800-pixel screen gives 780
                ' by 512 and the form stays inside the screen.
                oProfileIni.RestoreFormPosition(Me, Me.Location, New Size(Screen.GetBounds(Me).Width - 20, 512))
            End If

            oProfileIni.Dispose()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            ' Only exceptions accepted by FilterNativeException land here; sStack, passed to the
            ' filter, carries native stack text that is appended to the managed trace before
            ' logging. Any other exception propagates to the caller. Every handler in this form
            ' uses the same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the form background clears the flow chart's selected block and repaints its panel
    ''' so the selection highlight goes away; with no block selected nothing happens.
    ''' </summary>
    Private Sub frmStrategyMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        Dim sStack As String = String.Empty

        Try

            If Len(Me.CtlStrategyFlowChart.BlockID) > 0 Then
                Me.CtlStrategyFlowChart.BlockID = ""
                Me.CtlStrategyFlowChart.pnlFlowChart.Invalidate()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only in edit mode; other modes return at once and close without any save logic.
    ''' </summary>
    Private Sub frmStrategyMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim bENABLED As Boolean = True
        Dim bChanges As Boolean
        Dim bSave As Boolean
        Dim sStack As String = String.Empty
        Try

            If Me.CtlStrategyFlowChart.EditMode = False Then Exit Sub

            ' A Cancel result prompts the user only when something changed: a block reports Dirty,
            ' or the tree's structure differs from the original tree kept by the control.
            If Me.DialogResult = Windows.Forms.DialogResult.Cancel Then
                'See if any blocks have unsaved changes
                Dim colStrategies As SortedList = CtlStrategyFlowChart.BlockTree.GetStrategies
                Dim oS As ZenveLor.CStrategyBlockBase

                For Each oS In colStrategies.Values
                    If oS.Dirty Then
                        ' bENABLED is always True, so this sets bChanges as soon as any block is
                        ' dirty.
                        bChanges = bChanges Or bENABLED
                    End If
                Next
                'See if blocks have been added, deleted or moved
                If CtlStrategyFlowChart.BlockTree.CompareTo(CtlStrategyFlowChart.OriBlockTree) <> 0 Then
                    bChanges = bChanges Or bENABLED
                End If
                If bChanges Then
                    ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, the YesNoCancel style, so the
                    ' box returns Yes, No or Cancel. Cancel keeps the form open, Yes saves, and No
                    ' lets it close without saving.
                    Dim Ans As MsgBoxResult = MsgBox(TL("Would you like to save the changes?"), MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, TL("Save Strategy Changes"))
                    If Ans = MsgBoxResult.Cancel Then
                        e.Cancel = True
                        Exit Sub
                    ElseIf Ans = MsgBoxResult.Yes Then
                        bSave = True
                    End If
                End If
            ElseIf Me.DialogResult = Windows.Forms.DialogResult.OK Then
                ' An OK result always goes on to save, without asking.
                bSave = True
            End If
            If bSave Then
                ' SaveChanges sets the final outcome: Cancel keeps the form open, Yes leaves the
                ' result as OK, and any other answer changes the result to Cancel.
                Dim AnsSave As MsgBoxResult = Me.CtlStrategyFlowChart.SaveChanges()
                If AnsSave = MsgBoxResult.Cancel Then
                    e.Cancel = True
                ElseIf AnsSave = MsgBoxResult.Yes Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                Else
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Hands the profile Ini to the flow chart's Terminate and then stores the window position.
    ''' With no profile path, Terminate receives Nothing and no position is saved.
    ''' </summary>
    Private Sub frmStrategyMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Dim sStack As String = String.Empty

        Try
            Dim oIni As CIni = Nothing

            'save form's window position and size for next session
            If Len(msProfilePath) > 0 Then
                oIni = New CIni(msProfilePath, "Ini")
            End If
            CtlStrategyFlowChart.Terminate(oIni)
            If oIni IsNot Nothing Then
                oIni.SaveFormPosition(Me)

                oIni.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' OK and Cancel only set DialogResult and close; the Closing handler then applies the save
    ''' rules for that result.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sStack As String = String.Empty

        Try

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sStack As String = String.Empty

        Try

            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Save As validates the strategy first. A validation message is shown in the same
    ''' Yes/No/Cancel box as in Closing, and only Yes continues.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveAs.Click
        Dim sStack As String = String.Empty

        Try
            Dim sValidateStrategyError As String = CtlStrategyFlowChart.ValidateStrategy()
            If Len(sValidateStrategyError) > 0 Then
                Dim Ans As MsgBoxResult = MsgBox(sValidateStrategyError & _
                                                 vbNewLine & vbNewLine & TL("Would you like to save anyway?"), MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, TL("Invalid Strategy"))
                If Ans <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If

            Dim sStrategyPath As String = Nothing
            Dim sStrategyName As String = Nothing

            ' When GetNewPath returns False nothing is changed and the form stays open.
            If CStrategyManager.GetNewPath(CtlStrategyFlowChart.StrategyName, ALLSTRATEGIES, sStrategyPath, sStrategyName) Then
                ' save the strategy settings to the path that user chooses and close the form so that user can go and restart with the new strategy
                CtlStrategyFlowChart.StrategyPath = sStrategyPath
                CtlStrategyFlowChart.StrategyName = sStrategyName
                ' Path and name are switched before SaveTimeframes so the timeframes go to the new
                ' location. The OK result then sends Closing through SaveChanges as well.
                CtlStrategyFlowChart.SaveTimeframes()
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both zoom handlers pass the two buttons' Enabled states to the control; zoom-in starts
    ''' disabled at load.
    ''' </summary>
    Private Sub cmdZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdZoomIn.Click
        Dim sStack As String = String.Empty

        Try

            Me.CtlStrategyFlowChart.ZoomIn(Me.cmdZoomIn.Enabled, Me.cmdZoomOut.Enabled)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdZoomOut.Click
        Dim sStack As String = String.Empty

        Try

            Me.CtlStrategyFlowChart.ZoomOut(Me.cmdZoomIn.Enabled, Me.cmdZoomOut.Enabled)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Report setup covers only the current strategy: a one-element name array, plus the flow
    ''' chart's timeframes and profile name. Using disposes the dialog once it is closed.
    ''' </summary>
    Private Sub cmdReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReports.Click
        Dim sStack As String = String.Empty

        Try

            Using oReportSetup As New frmReportSetup
            Dim colTimeFrames As SortedList = CtlStrategyFlowChart.TimeframesCollection
            Dim asStrategiesToAnalyze(0) As String
            asStrategiesToAnalyze(0) = CtlStrategyFlowChart.StrategyName

            oReportSetup.Initialize(msProfilePath, CtlStrategyFlowChart.ProfileName, asStrategiesToAnalyze, colTimeFrames, Nothing)
            oReportSetup.ShowDialog()
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the tree against server rules and collects its systems and stops for the settings
    ''' dialog. It then works on a copy in the Upload folder: the copy is saved from the on-screen
    ''' tree, reloaded as a separate tree, has its market orders switched to market-on-open, and is
    ''' re-saved. Finally it is sent with a trimmed profile copy and an XML summary.
    ''' </summary>
    Private Sub cmdUploadStrategy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUploadStrategy.Click
        Dim sStack As String = String.Empty

        Try
            Using oUploadStrategySettings As New frmUploadStrategySettings
            Dim bOptimized As Boolean
            Dim bUsesOptions As Boolean
            Dim bNoTradePlanBlock As Boolean
            Dim bHasOrdersNotSupported As Boolean
            Dim bUsesTimeFramesConfirmation As Boolean
            Dim sSymbolsUsedInStrategyBlocks As New Text.StringBuilder
            Dim sErrorInfo As String = String.Empty
            Dim bUploadAllVBACode As Boolean
            Dim asVBASources() As String
            ' Case-insensitive sets, so a system or stop used in several blocks is listed once
            ' whatever its casing.
            Dim colSystemsUsed As Collections.Generic.HashSet(Of String) = New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
            Dim colStopsUsed As Collections.Generic.HashSet(Of String) = New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
            Dim sStrategySolutionPath As String
            Dim dDataStartDate As Date
            Dim bPrivoTraVBAStrategy As Boolean

            ' Each failed rule adds one line that completes the sentence "It must:". For example,
            ' an optimized tree that also has a limit order produces two lines.
            If Not CheckServerStrategyRequirements(CtlStrategyFlowChart.BlockTree, sSymbolsUsedInStrategyBlocks, bOptimized, bUsesOptions, bNoTradePlanBlock, bHasOrdersNotSupported, bUsesTimeFramesConfirmation) Then
                If bOptimized Then
                    sErrorInfo &= "- be a mechanical strategy, so no optimization of any kind." & vbNewLine
                End If
                If bNoTradePlanBlock Then
                    sErrorInfo &= "- contain a trade plan block instead of an orders block." & vbNewLine
                End If
                If bUsesOptions Then
                    sErrorInfo &= "- not be using an options trade plan." & vbNewLine
                End If
                If bHasOrdersNotSupported Then
                    sErrorInfo &= "- only use these order types: market & market-on-open." & vbNewLine
                End If
                If bUsesTimeFramesConfirmation Then
                    sErrorInfo &= "- not contain any timeframe confirmation (Current+1, Current-1, etc)." & vbNewLine
                End If
                MessageBox.Show(TL("This strategy doesn’t meet the following requirements necessary to be uploaded to the server. It must:") & vbNewLine & vbNewLine & _
                sErrorInfo, TL("Strategy Doesn't Meet the Requirements"), Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' GetStrategyInfo leaves a "|" after every symbol, so removing the last character
            ' turns "SPY|QQQ|" into "SPY|QQQ". An empty builder is left as it is.
            If sSymbolsUsedInStrategyBlocks.Length > 0 Then
                sSymbolsUsedInStrategyBlocks.Remove(sSymbolsUsedInStrategyBlocks.Length - 1, 1)
            End If

            GetStrategyObjects(CtlStrategyFlowChart.BlockTree, colSystemsUsed, colStopsUsed)

            'Initialize Omniscans.
            If Not goOmniScans.IsInitialized Then goOmniScans.Initialize("", enuSymbolType.enuSymbolTypeStock, False)

            ' The settings dialog receives the strategy's file name without extension, the
            ' OmniScans lists, and the systems and stops found in the tree.
            oUploadStrategySettings.Initialize(System.IO.Path.GetFileNameWithoutExtension(CtlStrategyFlowChart.StrategyPath), goOmniScans.GetOmniScansLists(False), colSystemsUsed, colStopsUsed)
            ' Any result other than OK abandons the upload before anything is copied or written.
            If oUploadStrategySettings.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub

            Dim sServerStrategyName As String = oUploadStrategySettings.txtServerStrategyName.Text.Trim
            Dim sSystemsType As String = oUploadStrategySettings.cmbSystemType.Text
            Dim sSystemDirection As String = oUploadStrategySettings.cmbSystemDirection.Text
            ' The OmniVest strategy and portfolio names are sent as empty strings unless their
            ' check boxes are ticked.
            Dim sOmniVestStrategy As String = TIIf(oUploadStrategySettings.chkCreateOmniVestStrategy.Checked, oUploadStrategySettings.txtOmniVestStrategy.Text, String.Empty)
            Dim sOmniVestPortfolio As String = TIIf(oUploadStrategySettings.chkCreateOmniVestPortfolio.Checked, oUploadStrategySettings.txtOmniVestPortfolio.Text, String.Empty)
            ' The data start is January 1 of the chosen year, so 2012 gives 1 Jan 2012. The
            ' selected item must convert to an Integer.
            dDataStartDate = New Date(CType(oUploadStrategySettings.cmbStartYear.SelectedItem, Integer), 1, 1)

            bPrivoTraVBAStrategy = oUploadStrategySettings.chkPrivoTraVBAStrategy.Checked

            ' Copies the original strategy file to Upload\<server name>.ots, replacing any older
            ' copy. Every later step uses this returned path.
            sStrategySolutionPath = PrepareStrategyForUpload(CtlStrategyFlowChart.StrategyPath, sServerStrategyName)
            'Retrieve VBA paths.
            bUploadAllVBACode = oUploadStrategySettings.optUploadAllVBACode.Checked
            ' asVBASources stays Nothing when all VBA code is uploaded; otherwise it holds the
            ' files picked in the dialog.
            If Not bUploadAllVBACode Then asVBASources = oUploadStrategySettings.GetSelectedVBAFiles() Else asVBASources = Nothing

            'Ensure all mechanical parameters are set properly
            CtlStrategyFlowChart.BlockTree.msSetup = Setup
            CtlStrategyFlowChart.BlockTree.msTemplate = ChartTemplate

            'Make a copy of the Strategy in the strategy upload directory and load the block tree from that copy
            SaveStrategyAs(CtlStrategyFlowChart.BlockTree, sStrategySolutionPath)

            ' A fresh tree is loaded from the copy, so its blocks and settings files belong to the
            ' Upload folder and the order rewrite below never touches the on-screen blocks.
            Dim oStrategy As CVotingTree = New CVotingTree
            oStrategy.Load(sStrategySolutionPath, "_VotingTree", String.Empty) 'Load with copied strategy path so blocks are created in the upload directory
            For Each oBlock As CStrategyBlockBase In oStrategy.GetStrategies.Values
                oBlock.LoadSettings(sStrategySolutionPath, msProfilePath, msResultsPath, String.Empty) 'Load with copied strategy path so block settings files are loaded from upload directory
            Next

            'Replace all MarketOrders by MarketOnOpenOrders to avoid upsell.
            ReplaceMarketOrdersWithMarketOnOpenOrders(oStrategy)
            ' The second save writes the market-on-open changes into the copy's block settings.
            SaveStrategyAs(oStrategy, sStrategySolutionPath) 'Save with copied strategy path so blocks maintain location to upload directory

            'Upload the strategy parameters to the server for validation.
            Dim oSymbolList As IOmniScansList = CType(CType(oUploadStrategySettings.cmbSymbolListToRunOn.SelectedItem, ListItem).oData, IOmniScansList)
            ' ProcessIsDone and the busy cursor bracket the upload, and both the success and error
            ' paths restore them. The symbol list combo must hold ListItem entries whose oData is
            ' an IOmniScansList.
            goProcess.ProcessIsDone = False
            goMouse.Busy()
            Try
                Dim sStrategyInfo As String = BuildStrategyInfoXML(sStrategySolutionPath, sServerStrategyName, sSystemsType, sSystemDirection, dDataStartDate, oSymbolList, sSymbolsUsedInStrategyBlocks.ToString, bPrivoTraVBAStrategy)
                Dim sUploadProfilePath As String = Nothing
                ' The profile copy keeps only the FocusList rows tagged with the chosen list's Id.
                PrepareProfileForUpload(msProfilePath, sServerStrategyName, oSymbolList.Id, sUploadProfilePath)
                Dim lId As Integer = goStrategyRunnerManager.UploadStrategy(sStrategySolutionPath, sServerStrategyName,
                                                       sOmniVestStrategy, sOmniVestPortfolio, sUploadProfilePath,
                                                       AppPath & "\VBA",
                                                       bUploadAllVBACode, asVBASources, sStrategyInfo)

                goProcess.ProcessIsDone = True
                goMouse.Done()
                ' A positive id means the server accepted the strategy. A zero or negative id ends
                ' silently, with no message.
                If lId > 0 Then
                    MessageBox.Show(TL("The strategy has been approved and uploaded to the server."), TL("Strategy Upload Successful"))
                End If
            Catch ex As Exception
                ' Upload failures are logged without the native filter and shown to the user; the
                ' form stays open.
                LogException(ex, False)
                goProcess.ProcessIsDone = True
                goMouse.Done()
                MessageBox.Show(TL("Error: %1", ex.Message), TL("Strategy Upload Error"))
            End Try
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when none of the five flags comes back set. bNoTradePlanBlock starts True
    ''' and stays True unless GetStrategyInfo finds a trade plan block somewhere in the tree. The
    ''' other flags are only OR-ed, so they start from the caller's values; upload passes fresh
    ''' False locals.
    ''' </summary>
    Private Function CheckServerStrategyRequirements(ByVal oStrategyTree As CVotingTree, ByVal sSymbolsUsedInStrategyBlocks As Text.StringBuilder, ByRef bOptimized As Boolean, ByRef bUsesOptions As Boolean, ByRef bNoTradePlanBlock As Boolean, ByRef bHasOrdersNotSupported As Boolean, ByRef bUsesTimeframesConfirmation As Boolean) As Boolean
        bNoTradePlanBlock = True
        GetStrategyInfo(oStrategyTree, bOptimized, bUsesOptions, bNoTradePlanBlock, bHasOrdersNotSupported, bUsesTimeframesConfirmation, sSymbolsUsedInStrategyBlocks)

        If bOptimized OrElse bUsesOptions OrElse bNoTradePlanBlock OrElse bHasOrdersNotSupported OrElse bUsesTimeframesConfirmation Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks the tree depth first, visiting moBlock and then each child in maoTree. Each flag is
    ''' OR-ed, so one offending block anywhere marks the whole tree. Symbols are appended with a
    ''' trailing "|" and never de-duplicated, so two blocks on SPY give "SPY|SPY|".
    ''' </summary>
    Private Sub GetStrategyInfo(ByVal oStrategyTree As CVotingTree, ByRef bOptimized As Boolean, ByRef bUsesOptions As Boolean, ByRef bNoTradeBlock As Boolean, ByRef bHasOrdersNotSupported As Boolean, ByRef bUsesTimeframesConfirmation As Boolean, ByRef sSymbolsUsedInStrategyBlocks As Text.StringBuilder)
        ' A block counts as optimized whenever its NoOptimization is False.
        bOptimized = bOptimized Or (Not oStrategyTree.moBlock.NoOptimization)
        bUsesOptions = bUsesOptions Or oStrategyTree.moBlock.UsesOptions()
        ' Any non-zero Timeframe sets the timeframe-confirmation flag, and so does a non-zero
        ' TimeframeEx on filter and classic-confirmation blocks.
        bUsesTimeframesConfirmation = bUsesTimeframesConfirmation Or (oStrategyTree.moBlock.Timeframe <> 0)
        ' Filter and classic-confirmation blocks carry a SymbolEx and TimeframeEx, which are
        ' checked the same way as the block's own symbol and timeframe.
        If TypeOf oStrategyTree.moBlock Is CBlockFilter Then
            bUsesTimeframesConfirmation = bUsesTimeframesConfirmation Or (CType(oStrategyTree.moBlock, CBlockFilter).TimeframeEx <> 0)
            If CType(oStrategyTree.moBlock, CBlockFilter).SymbolEx <> String.Empty Then
                sSymbolsUsedInStrategyBlocks.Append(CType(oStrategyTree.moBlock, CBlockFilter).SymbolEx)
                sSymbolsUsedInStrategyBlocks.Append("|")
            End If
        End If
        If TypeOf oStrategyTree.moBlock Is CBlockClassicConfirmation Then
            bUsesTimeframesConfirmation = bUsesTimeframesConfirmation Or (CType(oStrategyTree.moBlock, CBlockClassicConfirmation).TimeframeEx <> 0)
            If CType(oStrategyTree.moBlock, CBlockClassicConfirmation).SymbolEx <> String.Empty Then
                sSymbolsUsedInStrategyBlocks.Append(CType(oStrategyTree.moBlock, CBlockClassicConfirmation).SymbolEx)
                sSymbolsUsedInStrategyBlocks.Append("|")
            End If
        End If
        ' Any trade plan block clears bNoTradeBlock, and only trade plan blocks are checked for
        ' unsupported order types.
        If TypeOf oStrategyTree.moBlock Is CBlockTradePlans Then
            bNoTradeBlock = False
            bHasOrdersNotSupported = bHasOrdersNotSupported Or TradePlanHasOrdersNotSuportedOnServer(CType(oStrategyTree.moBlock, CBlockTradePlans))
        End If

        If oStrategyTree.moBlock.Symbol <> String.Empty Then
            sSymbolsUsedInStrategyBlocks.Append(oStrategyTree.moBlock.Symbol)
            sSymbolsUsedInStrategyBlocks.Append("|")
        End If
        ' Recursion stops at blocks whose maoTree is empty; maoTree must be an array, not Nothing,
        ' for Length to be read.
        For i As Integer = 0 To oStrategyTree.maoTree.Length - 1
            GetStrategyInfo(oStrategyTree.maoTree(i), bOptimized, bUsesOptions, bNoTradeBlock, bHasOrdersNotSupported, bUsesTimeframesConfirmation, sSymbolsUsedInStrategyBlocks)
        Next
    End Sub

    ''' <summary>
    ''' Collects system names from system-testing blocks and stop names from both system-testing and
    ''' trade plan blocks across the whole tree. The case-insensitive sets keep one entry per name.
    ''' </summary>
    Private Sub GetStrategyObjects(ByVal oStrategyTree As CVotingTree, ByRef colSystems As Collections.Generic.HashSet(Of String), ByRef colStops As Collections.Generic.HashSet(Of String))
        If TypeOf oStrategyTree.moBlock Is CBlockSystemTesting Then
            Dim oSystemBlock As CBlockSystemTesting = CType(oStrategyTree.moBlock, CBlockSystemTesting)
            For Each oSystem As ZenveLor.CSystemBase In oSystemBlock.Systems
                If Not colSystems.Contains(oSystem.Name) Then colSystems.Add(oSystem.Name)
            Next
            For Each oStop As ZenveLor.CStopBase In oSystemBlock.Stops
                If Not colStops.Contains(oStop.Name) Then colStops.Add(oStop.Name)
            Next
        End If

        If TypeOf oStrategyTree.moBlock Is CBlockTradePlans Then
            Dim oTradeBlock As CBlockTradePlans = CType(oStrategyTree.moBlock, CBlockTradePlans)
            For Each oStop As ZenveLor.CStopBase In oTradeBlock.Stops
                If Not colStops.Contains(oStop.Name) Then colStops.Add(oStop.Name)
            Next
        End If

        For i As Integer = 0 To oStrategyTree.maoTree.Length - 1
            GetStrategyObjects(oStrategyTree.maoTree(i), colSystems, colStops)
        Next
    End Sub

    ''' <summary>
    ''' Returns True at the first order, in any condition of any step of the long or short plan,
    ''' whose type is neither market nor market-on-open. A template with no orders returns False.
    ''' Only TradePlanTemplate is examined here, not BaseTemplate.
    ''' </summary>
    Private Function TradePlanHasOrdersNotSuportedOnServer(ByVal oTradePlan As CBlockTradePlans) As Boolean
        ' Verify first that all orders available from the template will fall into the categories supported by the server

        For Each oStep As ZenveLor.ITradeStep In oTradePlan.TradePlanTemplate.LongPlan.Steps
            For Each oCondition As ZenveLor.ITradeCondition In oStep.Conditions
                For Each oOrder As ZenveLor.ITradePlanOrder In oCondition.Orders
                    If oOrder.OrderType <> ZenveLor.IOrder.enuOrderType.enuMarket AndAlso _
                    oOrder.OrderType <> ZenveLor.IOrder.enuOrderType.enuMarketOpen Then
                        Return True
                    End If
                Next
            Next
        Next
        For Each oStep As ZenveLor.ITradeStep In oTradePlan.TradePlanTemplate.ShortPlan.Steps
            For Each oCondition As ZenveLor.ITradeCondition In oStep.Conditions
                For Each oOrder As ZenveLor.ITradePlanOrder In oCondition.Orders
                    If oOrder.OrderType <> ZenveLor.IOrder.enuOrderType.enuMarket AndAlso _
                    oOrder.OrderType <> ZenveLor.IOrder.enuOrderType.enuMarketOpen Then
                        Return True
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Changes order objects in place, which is why upload applies it only to the reloaded copy.
    ''' Every trade plan block in the tree is visited, and other order types are left untouched.
    ''' </summary>
    Private Sub ReplaceMarketOrdersWithMarketOnOpenOrders(ByVal oStrategyTree As CVotingTree)
        ' Replace all Market Orders by Market-On-Open to avoid upsell.

        If TypeOf oStrategyTree.moBlock Is CBlockTradePlans Then
            Dim oTemplate As ZenveLor.ITradePlanTemplate
            oTemplate = CType(oStrategyTree.moBlock, CBlockTradePlans).TradePlanTemplate

            For Each oStep As ZenveLor.ITradeStep In oTemplate.LongPlan.Steps
                For Each oCondition As ZenveLor.ITradeCondition In oStep.Conditions
                    For Each oOrder As ZenveLor.ITradePlanOrder In oCondition.Orders
                        If oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarket Then
                            oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarketOpen
                        End If
                    Next
                Next
            Next
            For Each oStep As ZenveLor.ITradeStep In oTemplate.ShortPlan.Steps
                For Each oCondition As ZenveLor.ITradeCondition In oStep.Conditions
                    For Each oOrder As ZenveLor.ITradePlanOrder In oCondition.Orders
                        If oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarket Then
                            oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarketOpen
                        End If
                    Next
                Next
            Next

            ' BaseTemplate receives the same long and short rewrite, so both templates of a block
            ' end up with market-on-open where they had market.
            oTemplate = CType(oStrategyTree.moBlock, CBlockTradePlans).BaseTemplate

            For Each oStep As ZenveLor.ITradeStep In oTemplate.LongPlan.Steps
                For Each oCondition As ZenveLor.ITradeCondition In oStep.Conditions
                    For Each oOrder As ZenveLor.ITradePlanOrder In oCondition.Orders
                        If oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarket Then
                            oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarketOpen
                        End If
                    Next
                Next
            Next
            For Each oStep As ZenveLor.ITradeStep In oTemplate.ShortPlan.Steps
                For Each oCondition As ZenveLor.ITradeCondition In oStep.Conditions
                    For Each oOrder As ZenveLor.ITradePlanOrder In oCondition.Orders
                        If oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarket Then
                            oOrder.OrderType = ZenveLor.IOrder.enuOrderType.enuMarketOpen
                        End If
                    Next
                Next
            Next
        End If

        For i As Integer = 0 To oStrategyTree.maoTree.Length - 1
            ReplaceMarketOrdersWithMarketOnOpenOrders(oStrategyTree.maoTree(i))
        Next
    End Sub

    ''' <summary>
    ''' Creates the Upload folder under UserAppPath if needed. The old copy is deleted first because
    ''' File.Copy without the overwrite flag throws when the target exists. The original strategy
    ''' file is only read.
    ''' </summary>
    Public Function PrepareStrategyForUpload(sOrigStrategyPath As String, ByVal sStrategyName As String) As String
        Dim sStrategyDir As String = UserAppPath & "\Strategies\Upload\"
        ' For example, server name Trend gives ...\Strategies\Upload\Trend.ots. The name is used
        ' as typed, so it must be valid in a file name.
        Dim sStrategyPath As String = sStrategyDir & sStrategyName & ".ots"

        'Create the directory if it doesn't exist
        If Not System.IO.Directory.Exists(sStrategyDir) Then System.IO.Directory.CreateDirectory(sStrategyDir)
        'Delete the strategy in the upload directory if it already exists
        If System.IO.File.Exists(sStrategyPath) Then System.IO.File.Delete(sStrategyPath)
        'Copy from original path to upload path
        System.IO.File.Copy(sOrigStrategyPath, sStrategyPath)

        Return sStrategyPath
    End Function

    ''' <summary>
    ''' Uses the same copy pattern for the profile under Profiles\Upload with an .otp extension and
    ''' returns the path through sUploadProfilePath. The copy is then stripped, and the user's own
    ''' profile file is only read.
    ''' </summary>
    Public Sub PrepareProfileForUpload(ByVal sProfilePath As String, ByVal sStrategyName As String, sListToKeep As String, ByRef sUploadProfilePath As String)
        Dim sProfileDir As String

        sProfileDir = UserAppPath & "\Profiles\Upload"
        'Create the directory if it doesn't exist
        If Not System.IO.Directory.Exists(sProfileDir) Then System.IO.Directory.CreateDirectory(sProfileDir)
        sUploadProfilePath = sProfileDir & "\" & sStrategyName & ".otp"
        'Delete the profile in the upload directory if it already exists
        If System.IO.File.Exists(sUploadProfilePath) Then
            System.IO.File.Delete(sUploadProfilePath)
        End If
        'Copy from original path to upload path
        System.IO.File.Copy(sProfilePath, sUploadProfilePath)

        CleanupProfile(sUploadProfilePath, sListToKeep)
    End Sub

    ''' <summary>
    ''' Opens the profile copy as a Jet database and drops every user table except Ini,
    ''' PeriodSettings, _StrategyManager and FocusList, comparing names without regard to case. It
    ''' then deletes the focus-list rows not tied to the kept list. Finally closes the connection
    ''' before the file is compacted.
    ''' </summary>
    Private Sub CleanupProfile(profilePath As String, ByVal sListToKeep As String)
        Dim sSQL As String
        Dim sTableName As String
        Dim oDataRow As DataRow
        Dim oDataTable As DataTable
        Dim oADOConnection As New CADOConnection()

        oADOConnection.Open(CADOConnection.FormatDSNJET(profilePath))

        Try
            'Delete all of the irrelevant tables/queries from the strategy
            oDataTable = oADOConnection.Connection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For Each oDataRow In oDataTable.Rows
                sTableName = CStr(oDataRow("TABLE_NAME"))

                If String.Compare(sTableName, "Ini", True) <> 0 AndAlso _
                String.Compare(sTableName, "PeriodSettings", True) <> 0 AndAlso _
                String.Compare(sTableName, "_StrategyManager", True) <> 0 AndAlso _
                String.Compare(sTableName, "FocusList", True) <> 0 Then
                    oADOConnection.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")
                End If
            Next

            ' Jet's LIKE uses * as its wildcard, so for list 42 the pattern '*|42|*' keeps a row
            ' whose StaticLists is "|7|42|" and deletes one holding "|7|". An id matches only when
            ' pipes wrap it on both sides. The value passes through SQLFixup before it goes into
            ' the pattern.
            sSQL = String.Format("DELETE * FROM [FocusList] WHERE [StaticLists] NOT LIKE '*|{0}|*'", modDBUtils.SQLFixup(sListToKeep))
            oADOConnection.ExecuteNonQuery(sSQL)

        Finally
            oADOConnection.Close()
        End Try

        'Compact it to reorganize pages
        DBCompact(profilePath)
    End Sub

    ''' <summary>
    ''' Writes one StrategyInfo element with attributes as UTF-8 into a memory stream and reads it
    ''' back as a string. strategyName fills Name, Profile and StrategyFile. With no symbol list,
    ''' the list name and script are empty and SymbolListId is "0".
    ''' </summary>
    Private Function BuildStrategyInfoXML(strategyPath As String, ByVal strategyName As String, ByVal sSystemType As String, ByVal sSystemDirection As String, ByVal dStartDate As Date, ByVal oSymbolList As IOmniScansList, ByVal sSymbolsUsedInStrategyBlocks As String, ByVal bPrivoTraVBAStrategy As Boolean) As String
        Dim bMechanical As Boolean
        Dim oStringStream As New IO.MemoryStream
        Dim bOptimized As Boolean
        Dim oTextReader As IO.StreamReader = Nothing
        Dim sNewStrategyProperties As String
        Dim oXMLwrite As New XmlTextWriter(oStringStream, System.Text.Encoding.UTF8)

        sNewStrategyProperties = Nothing
        ' Both flags are fixed to True, so Mechanical is always written as "1" and Optimized as
        ' "0". Strategies only get here after CheckServerStrategyRequirements has rejected
        ' optimized trees.
        bMechanical = True
        bOptimized = True

        'Build XML content for user temporarily settings in XML schema and to be uploaded to server during the strategy save
        oXMLwrite.WriteStartElement("StrategyInfo")
        oXMLwrite.WriteAttributeString("Name", strategyName)
        oXMLwrite.WriteAttributeString("Profile", strategyName)
        oXMLwrite.WriteAttributeString("SymbolList", If(oSymbolList Is Nothing, String.Empty, oSymbolList.Name))
        oXMLwrite.WriteAttributeString("SymbolListId", If(oSymbolList Is Nothing, "0", oSymbolList.Id))
        oXMLwrite.WriteAttributeString("SymbolListScript", If(oSymbolList Is Nothing, String.Empty, oSymbolList.Script))
        oXMLwrite.WriteAttributeString("DataStartDate", DateFormatToUS(dStartDate))
        oXMLwrite.WriteAttributeString("StrategyFile", strategyName)
        oXMLwrite.WriteAttributeString("SymbolsUsedInStrategyBlocks", sSymbolsUsedInStrategyBlocks)
        ' Periodicity is "HeikinAshi" only when the global main periodicity is Heikin-Ashi; every
        ' other periodicity is reported as "Daily".
        oXMLwrite.WriteAttributeString("Periodicity", If(goGlobals.MainPeriodicity = enuPeriodicity.enuPeriodHeikinAshi, "HeikinAshi", "Daily"))
        oXMLwrite.WriteAttributeString("Direction", sSystemDirection)
        oXMLwrite.WriteAttributeString("Type", sSystemType)
        oXMLwrite.WriteAttributeString("Mechanical", TIIf(bMechanical, "1", "0"))
        oXMLwrite.WriteAttributeString("Optimized", TIIf(bOptimized, "0", "1"))
        oXMLwrite.WriteAttributeString("PrivoTraVBA", TIIf(bPrivoTraVBAStrategy, "1", "0"))

        oXMLwrite.WriteEndElement()
        ' Flush pushes the writer's buffered output into the stream before it is rewound; without
        ' it the string read back could be empty or cut short.
        oXMLwrite.Flush()
        oTextReader = New IO.StreamReader(oStringStream)
        oStringStream.Seek(0, IO.SeekOrigin.Begin)
        ' Reading must finish before the writer is closed, because closing an XmlTextWriter also
        ' closes the memory stream under it.
        sNewStrategyProperties = oTextReader.ReadToEnd()

        'Close file
        oXMLwrite.Close()
        oTextReader.Dispose()

        Return sNewStrategyProperties
    End Function

    ''' <summary>
    ''' Sets every block to one daily timeframe with multiplier 1 and writes its settings against
    ''' sStrategyPath. Then saves the tree structure under "_VotingTree". Blocks are changed in
    ''' place, so passing the on-screen tree also resets that tree's timeframes.
    ''' </summary>
    Public Sub SaveStrategyAs(ByVal oTree As CVotingTree, ByVal sStrategyPath As String)
        Dim eaTF() As enuPeriodicity = {enuPeriodicity.enuPeriodDaily}
        Dim naMult() As Short = {1}
        For Each oS As CStrategyBlockBase In oTree.GetStrategies.Values
            'Save periodicity As daily by default for all newly saved strategies.
            oS.SetTimeFrames(CShort(eaTF.Length), eaTF, naMult)
            oS.SaveSettings(sStrategyPath, False)
        Next
        oTree.Save(sStrategyPath, "_VotingTree")
    End Sub

    ''' <summary>
    ''' The probe buttons forward to the flow chart with the window title; they are visible only
    ''' after HideControls(True), that is in vote-probe mode.
    ''' </summary>
    Private Sub cmdProbeNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProbeNext.Click
        Dim sStack As String = String.Empty

        Try
            Call CtlStrategyFlowChart.ProbeNext(Me.Text)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub cmdProbeBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProbeBack.Click
        Dim sStack As String = String.Empty

        Try
            Call CtlStrategyFlowChart.ProbeBack(Me.Text)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up vote-probe mode. The control receives the data, signals, symbol, result, record
    ''' index and analysis settings; the form is fitted to the control's width; and only the probe
    ''' buttons remain among the optional buttons.
    ''' </summary>
    Public Sub InitVoteProbeMode(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal oTree As CVotingTree, ByVal sProfileName As String, ByVal sStrategyName As String, ByVal colAllTimeFrames As SortedList, ByVal colEnabledTimeframes As SortedList, ByVal bAllTimeframes As Boolean, ByVal bDynOptimized As Boolean, ByVal sTitle As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal nRec As Integer, ByVal tSettings As TypeAnalyzeSettings)
        Me.Text = sTitle
        Call Me.CtlStrategyFlowChart.InitVoteProbeMode(sStrategyPath, sProfilePath, sResultsPath, oTree, sProfileName, sStrategyName, colAllTimeFrames, colEnabledTimeframes, bAllTimeframes, bDynOptimized, oDP, oSignals, oSymbol, oResult, nRec, tSettings, Nothing)
        msProfilePath = sProfilePath
        ' The width is the control's width plus its left offset twice, giving equal side margins;
        ' a control 900 wide at Left 6 gives 912.
        Me.Width = Me.CtlStrategyFlowChart.Width + (Me.CtlStrategyFlowChart.Left * 2)
        HideControls(True)
    End Sub

    ''' <summary>
    ''' Sets up edit mode. The control is initialized first, and then the form keeps the title,
    ''' paths and original optimization flag. Reports is always hidden here. When either delegate is
    ''' supplied, HideControls(False) also hides Save As and Cancel, leaving only the main button.
    ''' </summary>
    Public Sub InitEditMode(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal oTree As CVotingTree, ByVal sProfileName As String, ByVal sStrategyName As String, ByVal colAllTimeFrames As SortedList, ByVal colEnabledTimeFrames As SortedList, ByVal bAllTimeFrames As Boolean, sSetup As String, ByVal sTemplate As String, ByVal bDynOptimized As Boolean, ByVal sTitle As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock)
        Call Me.CtlStrategyFlowChart.InitEditMode(sStrategyPath, sProfilePath, sResultsPath, oTree, sProfileName, sStrategyName, colAllTimeFrames, colEnabledTimeFrames, bAllTimeFrames, sSetup, sTemplate, bDynOptimized, sTitle, delAddParam, delAddBlock)
        mbDynamicOptimizedOrig = bDynOptimized
        Me.Text = sTitle
        msProfilePath = sProfilePath
        msResultsPath = sResultsPath

        If (delAddParam Is Nothing) Then
            mbShowOK = True
        Else
            mbShowOK = False
        End If
        ' The minimum size is the control's size plus 65 pixels of height, so a control of 900 by
        ' 450 gives 900 by 515.
        Me.MinimumSize = New Size(Me.CtlStrategyFlowChart.Width, Me.CtlStrategyFlowChart.Height + 65)

        ' In deep optimization cancel and save as should never happen
        Me.cmdReports.Visible = False
        If ((Not delAddParam Is Nothing) Or (Not delAddBlock Is Nothing)) Then
            HideControls(False)
        End If
    End Sub

    ''' <summary>
    ''' Shared, so it needs no form instance. It forwards record nRec's data and signals to the flow
    ''' chart control's GetBlockSignal and returns both signals through the ByRef arguments.
    ''' </summary>
    Public Shared Sub GetBlockSignal(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer, ByRef nFirstSig As enuSignals, ByRef nSecondSig As enuSignals)
        Call ctlStrategyFlowChart.GetBlockSignal(oDP, oSignals, nRec, nFirstSig, nSecondSig)
    End Sub


    ''' <summary>
    ''' Read-only passthroughs of the flow chart control's current settings; upload copies Setup and
    ''' ChartTemplate into the block tree before saving the copy.
    ''' </summary>
    Friend ReadOnly Property AllTimeframes() As Boolean
        Get
            Return CtlStrategyFlowChart.AllTimeframes
        End Get
    End Property

    Friend ReadOnly Property DynamicOptimization() As Boolean
        Get
            Return CtlStrategyFlowChart.DynamicOptimization
        End Get
    End Property

    Friend ReadOnly Property Setup() As String
        Get
            Return CtlStrategyFlowChart.Setup
        End Get
    End Property

    Friend ReadOnly Property ChartTemplate() As String
        Get
            Return CtlStrategyFlowChart.ChartTemplate
        End Get
    End Property



#End Region
#Region "'Get' the results"
    ''' <summary>
    ''' Passes the control's tree and new strategy path back through the ByRef arguments.
    ''' </summary>
    Public Sub GetValues(ByRef oTree As CVotingTree, ByRef sNewStrategyPath As String)
        Call Me.CtlStrategyFlowChart.GetValues(oTree, sNewStrategyPath)
    End Sub
#End Region
#Region "Hide controls"
    ''' <summary>
    ''' Save As, Cancel and Reports are always hidden; bVoteProbe only decides whether the probe
    ''' buttons show. Vote-probe mode passes True, and edit mode with delegates passes False.
    ''' </summary>
    Public Sub HideControls(ByVal bVoteProbe As Boolean)
        ' Depending on whether in vote probe mode or not we need to show different buttons
        Me.cmdSaveAs.Visible = False
        Me.cmdCancel.Visible = False
        Me.cmdReports.Visible = False
        Me.cmdProbeNext.Visible = bVoteProbe
        Me.cmdProbeBack.Visible = bVoteProbe
    End Sub
#End Region
#Region "Acrobatic Add/Delete"
    ''' <summary>
    ''' Add, delete and move tests are forwarded to the flow chart control, identified by ProgID or
    ''' block ID.
    ''' </summary>
    Public Sub TestAddingBlock(ByVal sProgID As String)
        Call CtlStrategyFlowChart.TestAddingBlock(sProgID)
    End Sub

    Public Sub TestDeletingBlock(ByVal sBlockID As String)
        Call CtlStrategyFlowChart.TestDeletingBlock(sBlockID)
    End Sub

    Public Sub TestMovingBlock(ByVal sBlockID As String, ByVal sStartChild As String, ByVal sStartParent As String, _
    ByVal sLastChild As String, ByVal sLastParent As String)
        Call CtlStrategyFlowChart.TestMovingBlock(sBlockID, sStartChild, sStartParent, sLastChild, sLastParent)
    End Sub

#End Region

End Class
