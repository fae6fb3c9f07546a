' Switches the strategy flowchart control between an editing layout and a vote-probe layout, and
' keeps the chart in step when blocks change. InitEditMode builds the palette of block labels that
' goSecurity allows, stacks the visible ones and sizes the frames and flowchart panel around them.
' InitVoteProbeMode stores a data object, its signals and a record number, asks GetBlockSignal for
' each block's signals at that record, then hides the palette through HideControls. Both call
' Initialize first, and the mode flag and insert delegate they set decide whether
' InitializeSDKMenus and AddSDKBlock_Click do anything. ReInitialize rebuilds the drawing but
' keeps block signals and scroll position; CheckBlock uses it after toggling blocks, and GetValues
' hands the voting tree and strategy path back.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VTVotingEngineResource110
Imports ZenveLor.modGlobals
Imports VTVotingEngine110.CVotingEngineLib
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex
Imports VelnoMex.modUtilities
Imports VelnoMex.modUtilitiesInterop
Imports System.Runtime.InteropServices
Imports VTEditor110.CBlockEditor


Partial Public Class ctlStrategyFlowChart
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Prepares the control for editing a strategy, or for inserting blocks when delAddBlock is
    ''' given. It picks the mode, shows only the palette labels the user is authorized for, stacks
    ''' them, then lays out the setup, chart template and timeframe frames and the flowchart panel.
    ''' Every layout value depends on which labels are visible, so the visibility steps must come
    ''' before the positioning steps.
    ''' </summary>
    Public Sub InitEditMode(ByVal sStrategyPath As String, _
                            ByVal sProfilePath As String, _
                            ByVal sResultsPath As String, _
                            ByVal oTree As CVotingTree, _
                            ByVal sProfileName As String, _
                            ByVal sStrategyName As String, _
                            ByVal colAllTimeFrames As SortedList, _
                            ByVal colEnabledTimeFrames As SortedList, _
                            ByVal bAllTimeFrames As Boolean, _
                            ByVal sSetup As String, _
                            ByVal sTemplate As String, _
                            ByVal bDynOptimized As Boolean, _
                            ByVal sTitle As String, _
                            ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter, _
                            ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock)

        Const sPROC As String = "InitEditMode"
        Dim bEnabled As Boolean
        Dim oLast As Control
        Dim m_aoBlocks() As ctlBlockLabel
        Dim nBlock As Integer

        Dim sSaveError As String = String.Empty

        Try

            'Set the flowchart mode
            mbEditMode = (delAddParam Is Nothing)

            'save the insert modes
            mdelAddBlock = delAddBlock
            ' Edit mode is on when no parameter delegate is passed or when an insert delegate is
            ' passed. Only a parameter delegate with no insert delegate leaves the chart
            ' read-only.
            If Not mdelAddBlock Is Nothing Then mbEditMode = True

            'Initialize some vars
            Initialize(sStrategyPath, sProfilePath, sResultsPath, oTree, sProfileName, sStrategyName, colAllTimeFrames, colEnabledTimeFrames, bAllTimeFrames, sSetup, sTemplate, bDynOptimized, delAddParam)

            'Reset data object
            moDP = Nothing

            'Security
            moSymbol = Nothing
            ' Clearing the probe data, and setting mnRec to -1, leaves no record selected, so
            ' nothing from an earlier vote-probe call carries into edit mode.
            moSignals = Nothing
            moResult = Nothing
            mnRec = -1

            ' One permission governs every label: without it the labels still appear, but disabled
            ' and drawn plainly by SetComponent.
            bEnabled = goSecurity.AuthorizedEditFlowchart

            'Set up each of the blocks
            SetComponent(ctlBlockSystemTesting, "VTVotingEngine110.CBlockSystemTesting", bEnabled)
            SetComponent(ctlBlockPerformance, "VTVotingEngine110.CBlockSystemRanking", bEnabled)
            SetComponent(ctlBlockVoting, "VTVotingEngine110.CBlockClassicOTVoting", bEnabled)
            SetComponent(ctlBlockOrders, "VTVotingEngine110.CBlockStops", bEnabled)
            SetComponent(ctlBlockConfirmation, "VTVotingEngine110.CBlockClassicConfirmation", bEnabled)
            SetComponent(ctlBlockFilters, "VTVotingEngine110.CBlockFilter", bEnabled)
            SetComponent(ctlBlockSeasonality, "VTVotingEngine110.CBlockSeasonality", bEnabled)
            SetComponent(ctlBlockTradePlans, "VTVotingEngine110.CBlockTradePlans", bEnabled)
            SetComponent(ctlBlockFulcrum, "VTVotingEngine110.CBlockFulcrum", bEnabled)

            ' Optional blocks are hidden first, so they become visible only when one of the
            ' authorization checks below calls SetComponent for them.
            ctlBlockARM2R2.Visible = False
            ctlBlockARM2R3.Visible = False
            ctlBlockScoring.Visible = False
            ctlBlockGASignals.Visible = False
            ctlBlockConsensus.Visible = False

            'Show the ARM2 blocks
            If goSecurity.AuthorizedARM2Stocks() Or goSecurity.AuthorizedARM2Futures() Or goSecurity.AuthorizedARM2Funds Then
                ' The two ARM2 voting blocks need an ARM2 authorization and at least one of the
                ' three knowledge base files in the application folder. The scoring block needs
                ' only the authorization.
                If IO.File.Exists(AppPath() & "\Stocks1.kb") OrElse IO.File.Exists(AppPath() & "\Funds1.kb") OrElse IO.File.Exists(AppPath() & "\Futures2.kb") Then

                    SetComponent(ctlBlockARM2R2, "VTVotingEngine110.CBlockClassicARM2R2Voting", bEnabled)
                    SetComponent(ctlBlockARM2R3, "VTVotingEngine110.CBlockClassicARM2R3Voting", bEnabled)
                End If
                SetComponent(ctlBlockScoring, "VTVotingEngine110.CBlockScoring", bEnabled)
            End If
            'Show the ARM3 blocks
            If goSecurity.AuthorizedARM3Stocks() Or goSecurity.AuthorizedARM3Futures() Or goSecurity.AuthorizedARM3Funds() Then

                SetComponent(ctlBlockGASignals, "VTVotingEngine110.CBlockGASignals", bEnabled)
            End If
            'Show the consensus block
            If goSecurity.AuthorizedARM4Stocks() Or goSecurity.AuthorizedARM4Futures() Or goSecurity.AuthorizedARM4Funds() Then

                SetComponent(ctlBlockConsensus, "VTVotingEngine110.CBlockConsensus", bEnabled)
            End If

            ' The NSP labels follow the same pattern: hidden, then shown one by one as each
            ' authorization passes.
            ctlBlockNSP31.Visible = False
            ctlBlockNSP33.Visible = False
            ctlBlockNSP35.Visible = False
            ctlBlockNSP41.Visible = False

            'Show the NSP
            If goSecurity.AuthorizedNSP31 Then SetComponent(ctlBlockNSP31, "VTVotingEngine110.CBlockNSP", bEnabled)
            If goSecurity.AuthorizedNSP33 Then SetComponent(ctlBlockNSP33, "VTVotingEngine110.CBlockNSP33", bEnabled)
            If goSecurity.AuthorizedNSP35 Then SetComponent(ctlBlockNSP35, "VTVotingEngine110.CBlockNSP35", bEnabled)
            If goSecurity.AuthorizedNSP41 Then SetComponent(ctlBlockNSP41, "VTVotingEngine110.CBlockNSP41", bEnabled)

            'Show seasonality
            ctlBlockSeasonality.Visible = False
            ' Seasonality and fulcrum were already set up with the core blocks, but hiding them
            ' here means they end up visible only when their own authorization passes. Calling
            ' SetComponent a second time is harmless because it detaches the drag handlers before
            ' attaching them.
            If goSecurity.AuthorizedSeasonality2() Then
                SetComponent(ctlBlockSeasonality, "VTVotingEngine110.CBlockSeasonality", bEnabled)
            End If

            'Show fulcrum
            ctlBlockFulcrum.Visible = False
            If goSecurity.AuthorizedFulcrumBlock() Then SetComponent(ctlBlockFulcrum, "VTVotingEngine110.CBlockFulcrum", bEnabled)

            ctlBlockRTTrading.Visible = False
            If goSecurity.AuthorizedRTX3() Then SetComponent(ctlBlockRTTrading, "VTVotingEngine110.CBlockRTTrading", bEnabled)

            ctlBlockTradeScope.Visible = False
            If goSecurity.AuthorizedTradeScope2() Then SetComponent(ctlBlockTradeScope, "VTVotingEngine110.CBlockTradeScope", bEnabled)

            'Position the blocks
            oLast = Nothing
            ' The local array and maoLbl must list the blocks in the same order, because the
            ' positioning loop pairs them by index.
            ReDim m_aoBlocks(19)
            m_aoBlocks(0) = ctlBlockSystemTesting
            m_aoBlocks(1) = ctlBlockPerformance
            m_aoBlocks(2) = ctlBlockVoting
            m_aoBlocks(3) = ctlBlockOrders
            m_aoBlocks(4) = ctlBlockConfirmation
            m_aoBlocks(5) = ctlBlockFilters
            m_aoBlocks(6) = ctlBlockSeasonality
            m_aoBlocks(7) = ctlBlockTradePlans
            m_aoBlocks(8) = ctlBlockFulcrum
            m_aoBlocks(9) = ctlBlockARM2R2
            m_aoBlocks(10) = ctlBlockARM2R3
            m_aoBlocks(11) = ctlBlockScoring
            m_aoBlocks(12) = ctlBlockGASignals
            m_aoBlocks(13) = ctlBlockConsensus
            m_aoBlocks(14) = ctlBlockNSP31
            m_aoBlocks(15) = ctlBlockNSP33
            m_aoBlocks(16) = ctlBlockNSP35
            m_aoBlocks(17) = ctlBlockNSP41
            m_aoBlocks(18) = ctlBlockRTTrading
            m_aoBlocks(19) = ctlBlockTradeScope

            ' maoLbl is kept at class level, in the same order as m_aoBlocks.
            ReDim maoLbl(19)
            maoLbl(0) = lblctlBlockSystemTesting
            maoLbl(1) = lblctlBlockPerformance
            maoLbl(2) = lblctlBlockVoting
            maoLbl(3) = lblctlBlockOrders
            maoLbl(4) = lblctlBlockConfirmation
            maoLbl(5) = lblctlBlockFilters
            maoLbl(6) = lblctlBlockSeasonality
            maoLbl(7) = lblctlBlockTradePlans
            maoLbl(8) = lblctlBlockFulcrum
            maoLbl(9) = lblctlBlockARM2R2
            maoLbl(10) = lblctlBlockARM2R3
            maoLbl(11) = lblctlBlockScoring
            maoLbl(12) = lblctlBlockGASignals
            maoLbl(13) = lblctlBlockConsensus
            maoLbl(14) = lblctlBlockNSP31
            maoLbl(15) = lblctlBlockNSP33
            maoLbl(16) = lblctlBlockNSP35
            maoLbl(17) = lblctlBlockNSP41
            maoLbl(18) = lblctlBlockRTTrading
            maoLbl(19) = lblctlBlockTradeScope

            ' The first label keeps its designer position and every later visible block's label is
            ' stacked 28 pixels below the previous one. For example, with the first label at Top
            ' 10 and blocks 1 and 3 visible, label 1 goes to 38 and label 3 to 66, while label 2
            ' is not moved. oLast ends as the lowest placed label.
            oLast = maoLbl(0)
            For nBlock = 1 To m_aoBlocks.Length - 1
                If m_aoBlocks(nBlock).Visible Then
                    maoLbl(nBlock).Top = oLast.Top + 28
                    maoLbl(nBlock).Width = REGWIDTH
                    maoLbl(nBlock).Left = oLast.Left
                    oLast = maoLbl(nBlock)
                End If
            Next

            ' Without an insert delegate the palette shrinks to end at the lowest label. In insert
            ' mode it fills the control height less 10 pixels, and the setup, template and
            ' timeframe frames are hidden.
            If mdelAddBlock Is Nothing Then
                pnlBlocks.Height = oLast.Top + oLast.Height
                pnlBlocks.Visible = True
                fraTimeFrames.Visible = True
                fraSetup.Visible = True
                fraChartTemplate.Visible = True
            Else
                pnlBlocks.Height = Me.Height - 10
                pnlBlocks.Visible = True
                fraTimeFrames.Visible = False
                fraSetup.Visible = False
                fraChartTemplate.Visible = False
            End If

            'Set the location of the top of the setup frame
            fraSetup.Top = pnlBlocks.Bottom + 5
            ' The frames are stacked under the palette: setup 5 pixels below it with a fixed
            ' height of 41, then the chart template 5 below that.
            fraSetup.Height = 41

            'Set the location of the top of the chart template frame
            fraChartTemplate.Top = fraSetup.Bottom + 5
            ' The chart template frame is always hidden and set to zero height here, so the
            ' timeframes frame effectively starts 13 pixels below the setup frame.
            fraChartTemplate.Visible = False
            fraChartTemplate.Height = 0

            'Set the location of the top of the timeframes frame
            fraTimeFrames.Top = fraChartTemplate.Bottom + 8
            ' The timeframes frame takes the rest of the height down to 8 pixels from the bottom.
            ' For example, a control 600 high with the frame at Top 313 gives it a height of 279.
            fraTimeFrames.Height = Me.Height - 8 - fraTimeFrames.Top

            Dim nOffset As Integer = pnlFlowChart.Top - (lblAdvisorVoting.Top + lblAdvisorVoting.Height)

            If delAddParam Is Nothing Then
                ' With no parameter delegate the flowchart stops short of the palette, keeping its
                ' left margin twice over. Otherwise it spans the whole width less 8 pixels and
                ' both margins.
                pnlFlowChart.Width = pnlBlocks.Left - pnlFlowChart.Left * 2
            Else
                pnlFlowChart.Width = Me.Size.Width - 8 - (pnlFlowChart.Left * 2)
            End If
            pnlFlowChart.Top = pnlBlocks.Top
            ' The flowchart runs from the palette top to the bottom of the timeframes frame, so
            ' both columns share one vertical extent.
            pnlFlowChart.Height = fraTimeFrames.Bottom - pnlFlowChart.Top

            lblAdvisorVoting.Text = ""
            lblAdvisorVoting.Visible = False
            lblAdvisorVoting.Width = pnlFlowChart.Width

            ' Anchoring to all four sides makes the flowchart grow and shrink with the control
            ' after this layout.
            pnlFlowChart.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

            ' Insert mode hides the frames a second time, after the layout code above made the
            ' chart template frame hidden anyway. It also trims the flowchart to the palette
            ' height.
            If Not mdelAddBlock Is Nothing Then
                fraSetup.Visible = False
                fraChartTemplate.Visible = False
                fraTimeFrames.Visible = False
                chkDynamicOptimization.Visible = False
                pnlFlowChart.Height = pnlBlocks.Height
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSaveError)
            ' The filter runs before the stack unwinds, so FilterNativeException can record native
            ' exception details into sSaveError. Only when it returns True is the exception caught
            ' and logged, with that text added after the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sSaveError)

        End Try
    End Sub

    ''' <summary>
    ''' Prepares the control to show how each block voted at record nRec of oDP. The chart is never
    ''' editable here, and the palette and frames are hidden once every block has its signals.
    ''' </summary>
    Public Sub InitVoteProbeMode(ByVal sStrategyPath As String, _
                            ByVal sProfilePath As String, _
                            ByVal sResultsPath As String, _
                            ByVal oTree As CVotingTree, _
                            ByVal sProfileName As String, _
                            ByVal sStrategyName As String, _
                            ByVal colAllTimeFrames As SortedList, _
                            ByVal colEnabledTimeframes As SortedList, _
                            ByVal bAllTimeframes As Boolean, _
                            ByVal bDynOptimized As Boolean, _
                            ByVal oDP As ZenveLor.CNSDPBase, _
                            ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                            ByVal oSymbol As ZenveLor.INSSymbol, _
                            ByVal oResult As ZenveLor.CVotingResultBase, _
                            ByVal nRec As Integer, _
                            ByVal tSettings As ZenveLor.TypeAnalyzeSettings, _
                            ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock)

        Const sPROC As String = "InitVoteProbeMode"
        Dim nBlock As Integer
        Dim nFirstSignal As enuSignals
        Dim nSecondSignal As enuSignals

        Dim sSaveError As String = String.Empty

        Try

            mbEditMode = False
            mdelAddBlock = delAddBlock
            mtAnalyzeSettings = tSettings

            ' Setup, template and parameter delegate are not used in probe mode, so empty strings
            ' and Nothing are passed.
            Initialize(sStrategyPath, sProfilePath, sResultsPath, oTree, sProfileName, sStrategyName, colAllTimeFrames, colEnabledTimeframes, bAllTimeframes, "", "", bDynOptimized, Nothing)

            ' These must be stored before the layout code and the loop run, because the caption
            ' reads the data object and the loop reads moSignals.
            moDP = oDP
            moSymbol = oSymbol
            mnRec = nRec
            moSignals = oSignals
            moResult = oResult

            pnlFlowChart.Width = Me.Size.Width - (pnlFlowChart.Left * 2)
            ' With an insert delegate the flowchart starts level with the palette, fills the
            ' height less 28 pixels, and has no caption. Otherwise it sits 8 pixels below a
            ' caption naming the record's date.
            If Not delAddBlock Is Nothing Then
                pnlFlowChart.Top = pnlBlocks.Top
                pnlFlowChart.Height = Me.Height - 28
                lblAdvisorVoting.Visible = False
            Else
                pnlFlowChart.Top = lblAdvisorVoting.Top + lblAdvisorVoting.Height + 8
                lblAdvisorVoting.Text = "Advisor voting for " & VB.Format(moDP.Date(nRec), "Long Date")
                lblAdvisorVoting.Visible = True
                lblAdvisorVoting.Width = pnlFlowChart.Width
            End If

            pnlFlowChart.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

            'Get the signal for each block
            For nBlock = 0 To pnlFlowChart.Controls.Count - 1
                ' Each block control on the flowchart gets its first and second signals at nRec.
                ' Other controls on the panel are skipped, and in insert mode no signals are
                ' computed at all.
                If TypeOf pnlFlowChart.Controls(nBlock) Is ctlBlock Then
                    Dim ctlBlock As ctlBlock
                    ctlBlock = pnlFlowChart.Controls(nBlock)
                    If delAddBlock Is Nothing Then
                        Dim oVotingSignals As ZenveLor.CVotingSignalsBase
                        ' A block's signals are looked up by the control's Name, so the names must
                        ' match the keys moSignals uses.
                        oVotingSignals = moSignals.GetSignals(ctlBlock.Name)
                        GetBlockSignal(oDP, oVotingSignals, nRec, nFirstSignal, nSecondSignal)
                        ctlBlock.FirstSignal = nFirstSignal
                        ctlBlock.SecondSignal = nSecondSignal
                    End If
                End If
            Next

            ' The palette and frames are hidden only after the signals are set, and the Refresh
            ' that follows repaints the blocks with them.
            HideControls()

            pnlFlowChart.Refresh()
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSaveError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sSaveError)
        End Try
    End Sub

    ''' <summary>
    ''' Hides all twenty palette labels together with the palette panel, the three frames and the
    ''' dynamic optimization check box. This leaves only the flowchart visible.
    ''' </summary>
    Private Sub HideControls()
        ctlBlockSystemTesting.Visible = False
        ctlBlockPerformance.Visible = False
        ctlBlockVoting.Visible = False
        ctlBlockOrders.Visible = False
        ctlBlockConfirmation.Visible = False
        ctlBlockFilters.Visible = False
        ctlBlockSeasonality.Visible = False
        ctlBlockARM2R2.Visible = False
        ctlBlockARM2R3.Visible = False
        ctlBlockScoring.Visible = False
        ctlBlockGASignals.Visible = False
        ctlBlockConsensus.Visible = False
        ctlBlockNSP31.Visible = False
        ctlBlockNSP33.Visible = False
        ctlBlockNSP35.Visible = False
        ctlBlockNSP41.Visible = False
        ctlBlockTradePlans.Visible = False
        ctlBlockFulcrum.Visible = False
        ctlBlockRTTrading.Visible = False
        ctlBlockTradeScope.Visible = False

        pnlBlocks.Visible = False
        fraTimeFrames.Visible = False
        fraSetup.Visible = False
        fraChartTemplate.Visible = False
        chkDynamicOptimization.Visible = False
    End Sub

    ''' <summary>
    ''' Builds the SDK context menu only in editable mode with no parameter delegate. The menu is a
    ''' Paste item, a separator, then one Add item per registered strategy block.
    ''' </summary>
    Private Sub InitializeSDKMenus()
        Dim mnuItem As MenuItem
        Dim sPath As String
        Dim sProgID As String
        If Not mdelAddParam Is Nothing Then Return
        If Not mbEditMode Then Return

        mnuItem = ContextMenuSDK.MenuItems.Add("Paste", New EventHandler(AddressOf BlockPaste_Click))

        'Add the rest of the menu items for all existing SDK vote blocks
        mnuItem = ContextMenuSDK.MenuItems.Add("-")
        For Each sProgID In modSDK.gcolAllStrategyBlocksPath.Keys

            sPath = modSDK.gcolAllStrategyBlocksPath.Item(sProgID)
            ' InStr returns 0 when the text is absent, and the match ignores case. So only ProgIDs
            ' without "VotingEngine" are listed; the built-in blocks come from the palette
            ' instead.
            If InStr(sProgID, "VotingEngine", CompareMethod.Text) = 0 Then
                mnuItem = ContextMenuSDK.MenuItems.Add("Add " & sProgID, New EventHandler(AddressOf AddSDKBlock_Click))
                ' AddSDKBlock_Click reads the ProgID back from this Tag.
                mnuItem.Tag = sProgID
            End If

        Next sProgID

    End Sub

    ''' <summary>
    ''' Handles an SDK menu Add item: it creates the block named by the item's ProgID and inserts it
    ''' between the blocks recorded in msLastParentBlockID and msLastChildBlockID.
    ''' </summary>
    Private Sub AddSDKBlock_Click(ByVal sender As Object, ByVal e As EventArgs)
        Const sPROC As String = "AddSDKBlock_Click"
        Dim sMsg As String
        Dim oStrategyBlock As CStrategyBlockBase

        Dim sSaveError As String = String.Empty

        Try

            ' Both the edit permission and edit mode are required; failing either one ignores the
            ' click.
            If Not goSecurity.AuthorizedEditFlowchart Or Not mbEditMode Then Return

            'Get the progID from the menu item
            msAddProgID = CType(CType(sender, System.Windows.Forms.MenuItem).Tag, String)
            ' A menu item with no ProgID in its Tag does nothing.
            If Len(msAddProgID) = 0 Then Return

            'Create the block
            oStrategyBlock = CreateStrategyBlock(msAddProgID)

            'Add the block to the chart
            sMsg = DragAddBlock(oStrategyBlock, msLastChildBlockID, msLastParentBlockID)

            ' When DragAddBlock returns any text, the block's stored settings are deleted and
            ' reloaded from the strategy file, and its description is redrawn. The flag passed is
            ' True unless the block has both mechanical exits and no optimization.
            If Len(sMsg) > 0 Then
                'Delete the block settings in the strategy file
                oStrategyBlock.DeleteSettings(msStrategyPath)

                'Reload the block in the strategy file
                oStrategyBlock.LoadSettings(msStrategyPath, msProfilePath, msResultsPath, "")

                'Update the block description
                UpdateBlockDescription(oStrategyBlock.UniqueID, oStrategyBlock.Description(), Not oStrategyBlock.MechanicalExits() Or Not oStrategyBlock.NoOptimization())

            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSaveError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sSaveError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the signals a block produced at record nRec, at the data object's periodicity and
    ''' compression. Both outputs start as None. The tracks are scanned only when the block has no
    ''' vote, and a signal from the voted list at nRec then overrides nFirstSig. On a logged
    ''' exception the outputs keep whatever was set before it.
    ''' </summary>
    Public Shared Sub GetBlockSignal(ByVal oDP As ZenveLor.CNSDPBase, _
                                     ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                     ByVal nRec As Integer, _
                                     ByRef nFirstSig As enuSignals, _
                                     ByRef nSecondSig As enuSignals)

        Const sPROC As String = "GetBlockSignal"
        Dim bHasVote As Boolean
        Dim bIntraDayOrders As Boolean
        Dim tPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nRecs() As Integer
        Dim nSig() As Integer
        Dim nCompressions() As Short
        Dim nStocks As Integer
        Dim nTotal As Integer
        Dim nTracks As Integer
        Dim nTrack As Integer
        Dim nVoteSignal As enuSignals
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression2 As Short

        Dim sSaveError As String = String.Empty

        Try

            'Get the data object settings
            nCompression = oDP.Compression
            tPeriodicity = oDP.Periodicity

            'Loop through the tracks
            nFirstSig = enuSignals.enuSignalsNone
            ' Within each track the entries are read in order. The first entry at nRec whose track
            ' reports a vote or intraday orders supplies a signal, and an entry past nRec ends the
            ' scan, which relies on nRecs being ascending. For example, recs 5, 10, 12 with nRec
            ' 10 stop at index 1.
            nSecondSig = enuSignals.enuSignalsNone
            If Not oSignals.HasVote Then
                nTracks = oSignals.NumTracks(tPeriodicity, nCompression)
                For nTrack = 0 To nTracks - 1
                    ' TrackSignals returns the entry count and fills nSig, nRecs, bHasVote and
                    ' bIntraDayOrders for the track. A count of 0 skips the track.
                    For nTotal = 0 To oSignals.TrackSignals(tPeriodicity, nCompression, nTrack, Nothing, bHasVote, bIntraDayOrders, nPeriodicity, nCompression2, nSig, nRecs, nStocks) - 1
                        If (CInt(nRecs.GetValue(nTotal)) = nRec) And (bHasVote Or bIntraDayOrders) Then

                            nVoteSignal = SignalEnum(nSig.GetValue(nTotal))
                            ' The first matching track fills nFirstSig and any later one
                            ' overwrites nSecondSig. So with three matching tracks, the second
                            ' signal comes from the last one scanned.
                            If nFirstSig = enuSignals.enuSignalsNone Then
                                nFirstSig = nVoteSignal
                            Else
                                nSecondSig = nVoteSignal
                            End If
                            Exit For

                        ElseIf CInt(nRecs.GetValue(nTotal)) > nRec Then
                            Exit For
                        End If
                    Next nTotal

                    ' With Option Strict Off the enum converts to Boolean and is True for any
                    ' non-zero value, so a non-zero second signal stops the track loop.
                    If nSecondSig Then
                        Exit For
                    End If
                Next nTrack
            End If

            ' This runs whether or not the block has a vote. An entry at nRec replaces nFirstSig
            ' and leaves nSecondSig as it is.
            For nTotal = 0 To oSignals.VotedSignals(tPeriodicity, nCompression, nSig, nRecs, nCompressions, nCompressions) - 1
                If CInt(nRecs.GetValue(nTotal)) = nRec Then
                    nVoteSignal = SignalEnum(nSig.GetValue(nTotal))
                    nFirstSig = nVoteSignal
                    Exit For
                ElseIf CInt(nRecs.GetValue(nTotal)) > nRec Then
                    Exit For
                End If
            Next nTotal

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSaveError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sSaveError)

        End Try

    End Sub


    ''' <summary>
    ''' Returns the control's voting tree through oTree, creating an empty one when none exists, and
    ''' stamps it with the settings date, setup and chart template. It also returns the current
    ''' strategy path.
    ''' </summary>
    Public Sub GetValues(ByRef oTree As CVotingTree, ByRef sNewStrategyPath As String)

        Const sPROC As String = "GetValues"
        'No voting tree created in probe mode
        'Return the voting tree
        Dim sSaveError As String = String.Empty

        Try

            If moTree Is Nothing Then
                oTree = New CVotingTree
            Else
                ' The caller gets the same tree object the control holds, so the fields written
                ' below also change the control's tree.
                oTree = moTree
            End If

            'Store the settings date
            oTree.mdSettingsDate = mdSettingsDate

            'Store the setup in the tree
            oTree.msSetup = Setup

            'Store the templates in the tree
            oTree.msTemplate = ChartTemplate

            sNewStrategyPath = msStrategyPath

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSaveError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sSaveError)
        End Try
    End Sub

    ''' <summary>
    ''' Marks a palette label as a draggable source for the block class named by sProgID. The ProgID
    ''' is kept in Tag for the drag handlers, and the label is shown, enabled or disabled.
    ''' </summary>
    Private Sub SetComponent(ByVal oBlockLabel As ctlBlockLabel, ByVal sProgID As String, ByVal bEnabled As Boolean)

        oBlockLabel.Tag = sProgID
        oBlockLabel.Visible = True
        oBlockLabel.Enabled = bEnabled

        'Set the appearance of the label
        If Not bEnabled Then
            ' Disabled labels lose their highlight: regular font and the control's own background.
            oBlockLabel.Font = New System.Drawing.Font(Me.Font, FontStyle.Regular)
            oBlockLabel.BackColor = Me.BackColor
        End If

        'Set up a drag event
        RemoveHandler oBlockLabel.MouseDown, AddressOf LabelMouseDown
        ' Removing before adding means a label set up more than once still has each drag handler
        ' attached exactly once. Removing a handler that is not attached does nothing.
        RemoveHandler oBlockLabel.MouseMove, AddressOf LabelMouseMove
        RemoveHandler oBlockLabel.MouseUp, AddressOf LabelMouseUp
        AddHandler oBlockLabel.MouseDown, AddressOf LabelMouseDown
        AddHandler oBlockLabel.MouseMove, AddressOf LabelMouseMove
        AddHandler oBlockLabel.MouseUp, AddressOf LabelMouseUp

    End Sub

    ''' <summary>
    ''' Rebuilds the flowchart through InitDrawing and puts back each block's first and second
    ''' signals by block name. The scroll position is saved and restored, so the rebuild looks
    ''' seamless to the user.
    ''' </summary>
    Private Sub ReInitialize(ByVal sUniqueID As String)

        Dim nBlock As Integer
        Dim sBlocks() As String
        Dim sFirstSignal() As enuSignals
        Dim sSecondSignal() As enuSignals
        Dim ctl As Control
        Dim ctlBlock As ctlBlock
        Dim nCount As Integer = 0
        Dim position As New Point
        Dim ctlBlockPt As Point = pnlFlowChart.AutoScrollPosition 'Save the current position of the autoscroll panel.
        position.X = Math.Abs(ctlBlockPt.X) 'When a scroll bar is being used, AutoScrollPosition is a negative number.
        position.Y = Math.Abs(pnlFlowChart.AutoScrollPosition.Y) 'In order to use it to position a scroll bar, it must be made positive.

        ' The arrays are sized to the starting control count. The loop runs once per control, so
        ' nCount never passes that bound; slots for non-block controls are left empty.
        ReDim sBlocks(pnlFlowChart.Controls.Count - 1)
        ReDim sFirstSignal(pnlFlowChart.Controls.Count - 1)
        ReDim sSecondSignal(pnlFlowChart.Controls.Count - 1)

        ' The collection of strategy blocks is replaced with an empty one before the chart is
        ' redrawn.
        mcolStrategies = New SortedList

        'Save the locations of the first and second signals
        Do While nBlock <= pnlFlowChart.Controls.Count - 1
            ' Removing a block shifts the collection down, so nBlock stays put after a removal and
            ' advances only past non-block controls. Each removed block has all its chart handlers
            ' detached, so they are not attached twice after the rebuild.
            ctl = pnlFlowChart.Controls(nBlock)
            If TypeOf ctl Is ctlBlock Then
                ctlBlock = ctl
                sBlocks(nCount) = ctlBlock.Name
                sFirstSignal(nCount) = ctlBlock.FirstSignal
                sSecondSignal(nCount) = ctlBlock.SecondSignal

                'Remove the control
                pnlFlowChart.Controls.Remove(ctlBlock)
                RemoveHandler ctlBlock.Click, AddressOf BlockClick
                RemoveHandler ctlBlock.DoubleClick, AddressOf BlockDoubleClick
                RemoveHandler ctlBlock.CheckChanged, AddressOf BlockCheckedChanged
                RemoveHandler ctlBlock.MouseUp, AddressOf BlockMouseUp
                RemoveHandler ctlBlock.MouseDown, AddressOf BlockMouseDown
                RemoveHandler ctlBlock.MouseMove, AddressOf BlockMouseMove
                RemoveHandler ctlBlock.DeleteBlock, AddressOf DeleteBlock
            Else
                nBlock = nBlock + 1
            End If
            nCount = nCount + 1
        Loop

        'Initialize hash tables and collections
        nBlock = 0
        ' InitDrawing receives the given ID; CheckBlock passes an empty string.
        InitDrawing(sUniqueID)

        'Reset the signals
        Do While nBlock <= pnlFlowChart.Controls.Count - 1
            ctl = pnlFlowChart.Controls(nBlock)
            If TypeOf ctl Is ctlBlock Then
                ctlBlock = ctl

                ' Rebuilt blocks are matched to the saved ones by Name. A block with no saved name
                ' keeps whatever signals InitDrawing gave it.
                For nCount = 0 To sBlocks.GetLength(0) - 1
                    If ctlBlock.Name = sBlocks(nCount) Then
                        ctlBlock.FirstSignal = sFirstSignal(nCount)
                        ctlBlock.SecondSignal = sSecondSignal(nCount)
                        Exit For
                    End If
                Next

            End If
            nBlock = nBlock + 1
        Loop

        pnlFlowChart.Refresh()
        pnlFlowChart.SuspendLayout()
        ' The saved position is the positive form of the old AutoScrollPosition. For example, a
        ' view scrolled 120 pixels down reads -120 and is restored as 120.
        pnlFlowChart.AutoScrollPosition = position
        pnlFlowChart.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Sets BlockChecked on every strategy block whose Name equals sType, not just the first, and
    ''' rebuilds the chart only if at least one matched. It returns an empty string on success, or
    ''' Nothing after a logged exception because the result is never assigned.
    ''' </summary>
    Public Function CheckBlock(sType As String, bChecked As Boolean) As String

        Const sPROC As String = "CheckBlock"
        Dim sSaveError As String = String.Empty
        Dim nCount As Integer
        Dim blnUpdate As Boolean

        Try
            Dim ctlControl As Control
            Dim ctlBlock As ctlBlock
            Dim oBlock As CStrategyBlockBase

            For nCount = 0 To pnlFlowChart.Controls.Count - 1
                ctlControl = pnlFlowChart.Controls(nCount)
                If TypeOf ctlControl Is ctlBlock Then
                    ctlBlock = CType(ctlControl, ctlBlock)
                    ' Blocks are looked up by control name. A name missing from mcolStrategies
                    ' gives Nothing, and reading its Name then throws into the handler below.
                    oBlock = mcolStrategies.Item(ctlBlock.Name)
                    If oBlock.Name = sType Then
                        oBlock.BlockChecked = bChecked
                        blnUpdate = True
                    End If
                End If

            Next nCount

            If blnUpdate Then ReInitialize("")
            CheckBlock = ""

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSaveError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sSaveError)
        End Try

    End Function

End Class
