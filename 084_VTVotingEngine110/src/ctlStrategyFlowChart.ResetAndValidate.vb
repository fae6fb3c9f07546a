' Part of a flow-chart control for building voting strategies: it clears the chart, fills the
' timeframe grid and the setup and chart-template lists, and saves the chosen timeframes. It also
' checks the block tree before use, changes the zoom level, moves the probe through data records
' and offers test hooks that drive the mouse handlers directly. The blocks on the chart are
' ctlBlock controls in pnlFlowChart; moTree holds the block tree with its root as the last block.
' Zoom and probe changes save their state in fields and then rebuild the view with ReInitialize or
' InitVoteProbeMode. Most public methods catch native exceptions and log them instead of passing
' them on.
Imports C1.Win.C1TrueDBGrid

Imports VTConsensusMatrixSolver110
Imports VTNeuralNetworkSolver110
Imports VTGeneticAlgorithmSolver110
Imports ZenveLor
Imports VTStops110
Imports VTDataStoreAPI110
Imports VelnoMex
Imports VTLanguage110
Imports VTEditor110
Imports VTVBA110
Imports VTReportingEngine110
Imports VTIndicators110
Imports QuareRo
Imports VTGraphs110

Partial Public Class ctlStrategyFlowChart
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Handler signature for a change in the block count: the block type as a string and whether a
    ''' block was added (True) or removed (False).
    ''' </summary>
    Public Delegate Sub NumBlockChangedEventHandler(ByVal sType As String, ByVal bAdded As Boolean)


    ''' <summary>
    ''' Takes every ctlBlock off the panel, unhooks its events and marks the control as not
    ''' initialized. The panel keeps its scroll position through the reset.
    ''' </summary>
    Public Sub ResetFlowChart()
        Dim sNativeInfo As String = String.Empty
        Dim nItem As Integer
        Dim oBlock As ctlBlock
        Dim oControl As Control
        Dim oScroll As Point
        Dim nIterations As Integer

        Try

            ' AutoScrollPosition reads back as negative offsets but must be set with positive
            ' ones, so the absolute values are saved for the restore at the end.
            With pnlFlowChart.AutoScrollPosition
                oScroll = New Point(Math.Abs(.X), Math.Abs(pnlFlowChart.AutoScrollPosition.Y))
            End With

            ' The scroll position is read before this check, but when the control was never
            ' initialized nothing is cleared and the position is not written back.
            If Not mbInitialized Then Exit Sub
            mcolStrategies = New SortedList

            nItem = 0
            ' The index only moves on for controls that are not blocks. Removing a block shifts
            ' the next control into the same slot, so with [Label, Block, Block] the index stays
            ' at 1 for two passes and the Label remains.
            Do While nItem <= pnlFlowChart.Controls.Count - 1
                oControl = pnlFlowChart.Controls(nItem)

                If TypeOf oControl Is ctlBlock Then
                    oBlock = oControl
                    pnlFlowChart.Controls.Remove(oBlock)
                    RemoveHandler oBlock.Click, AddressOf BlockClick
                    RemoveHandler oBlock.DoubleClick, AddressOf BlockDoubleClick
                    RemoveHandler oBlock.CheckChanged, AddressOf BlockCheckedChanged
                    RemoveHandler oBlock.MouseUp, AddressOf BlockMouseUp
                    RemoveHandler oBlock.MouseDown, AddressOf BlockMouseDown
                    RemoveHandler oBlock.MouseMove, AddressOf BlockMouseMove
                    RemoveHandler oBlock.DeleteBlock, AddressOf DeleteBlock
                Else
                    nItem = nItem + 1
                End If

                nIterations = nIterations + 1
            Loop

            ' Clearing this flag makes a later ResetFlowChart return at once until the control is
            ' initialized again.
            mbInitialized = False


            pnlFlowChart.AutoScrollPosition = oScroll

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a two-column table (Enabled, TimeFrame) with one row per known period and sets up the
    ''' grid's saved layout from the ini. The option buttons follow mbAllTimeFrames.
    ''' </summary>
    Private Sub InitializeTimeframes(ByVal oIni As CIni)
        Dim aType() As Integer = {27, 30}
        Dim bOptimized As Boolean
        Dim oPeriod As CPeriod

        mdtTimeFrames = New DataTable

        optTimeframeAll.Checked = mbAllTimeFrames
        optTimeFrameCustom.Checked = Not (mbAllTimeFrames)

        mdtTimeFrames.Columns.Add("Enabled", System.Type.GetType("System.Boolean"))
        mdtTimeFrames.Columns.Add("TimeFrame", System.Type.GetType("System.String"))

        CGrid.InitGrid(tdbTimeframes)
        CGrid.LoadGrid(oIni, tdbTimeframes, aType)

        ' Users can only tick the Enabled column; the period descriptions cannot be edited.
        tdbTimeframes.Splits(0).DisplayColumns("TimeFrame").Locked = True

        tdbTimeframes.MultiSelect = MultiSelectEnum.None
        tdbTimeframes.MarqueeStyle = MarqueeEnum.DottedCellBorder

        ' A row is ticked when its period object is in the enabled collection, so the match is by
        ' object, not by description.
        For Each oPeriod In mcolAllTimeFrames.Values
            bOptimized = mcolEnabledTimeFrames.Contains(oPeriod)
            mdtTimeFrames.Rows.Add(bOptimized, oPeriod.Description)
        Next

        ' The table is bound to the grid only in custom mode; in "all timeframes" mode the rows
        ' are built but the grid is left unbound.
        If optTimeFrameCustom.Checked Then
            tdbTimeframes.SetDataBinding(mdtTimeFrames, "", True)
        End If


    End Sub


    ''' <summary>
    ''' Fills the setup combo with a "(Default)" entry whose key is an empty string, then one entry
    ''' per known setup. The entry named by sCurrentSetup is selected, compared without regard to
    ''' case.
    ''' </summary>
    Private Sub InitializeSetups(ByVal sCurrentSetup As String)
        Dim oItem As modAppUtils.ListItem
        Dim oSetup As IEasySetup

        cmbSetup.Items.Clear()

        With cmbSetup.Items
            oItem = New modAppUtils.ListItem("", "(Default)")
            .Add(oItem)
        End With

        For Each oSetup In goEasySetupManager.Setups
            oItem = New modAppUtils.ListItem(oSetup.Name, oSetup.Name)
            cmbSetup.Items.Add(oItem)
            If String.Compare(sCurrentSetup, oSetup.Name, True) = 0 Then
                cmbSetup.SelectedItem = oItem
            End If
        Next

        ' If no setup name matched, including an empty or unknown sCurrentSetup, the "(Default)"
        ' entry at index 0 is selected.
        If cmbSetup.SelectedIndex < 0 Then cmbSetup.SelectedIndex = 0

    End Sub

    Private Sub InitializeChartTemplates(ByVal sCurrentTemplate As String)
        Dim sNames As String()
        Dim nTemplate, nTemplates As Integer
        Dim oItem As modAppUtils.ListItem
        Dim sDefaultTemplate As String

        cmbChartTemplate.Items.Clear()

        ' GetTemplateNames fills sNames through its argument and returns the count used as the
        ' loop bound.
        nTemplates = goChartTemplateManager.GetTemplateNames(sNames)

        For nTemplate = 0 To nTemplates - 1
            oItem = New modAppUtils.ListItem(sNames(nTemplate), sNames(nTemplate))
            cmbChartTemplate.Items.Add(oItem)
            ' The comparison ignores case, so "Default" selects a template listed as "DEFAULT".
            If String.Compare(sCurrentTemplate, sNames(nTemplate), True) = 0 Then
                cmbChartTemplate.SelectedItem = oItem
            End If
        Next

        ' When no listed name matched, the code assigns a new ListItem built from the manager's
        ' default template name. That object is not one of the items added above.
        If cmbChartTemplate.SelectedIndex < 0 Then
            sDefaultTemplate = goChartTemplateManager.GetDefaultTemplate
            oItem = New modAppUtils.ListItem(sDefaultTemplate, sDefaultTemplate)
            cmbChartTemplate.SelectedItem = oItem
        End If

    End Sub

    ''' <summary>
    ''' Saves the grid layout to the profile's ini and rebuilds mcolEnabledTimeFrames from the
    ''' ticked rows of mdtTimeFrames. It also stores the all/custom choice in mbAllTimeFrames.
    ''' </summary>
    Public Sub SaveTimeframes()
        Dim sNativeInfo As String = String.Empty
        Dim bEnabled As Boolean
        Dim nRow As Integer
        Dim oPeriod As CPeriod
        Dim oIni As CIni

        Try
            oIni = New CIni(msProfilePath, "Ini")

            CGrid.SaveGrid(oIni, tdbTimeframes)

            mbAllTimeFrames = optTimeframeAll.Checked
            ' The enabled set is rebuilt from scratch, so a period whose row is unticked drops out
            ' even if it was enabled before.
            mcolEnabledTimeFrames.Clear()
            For nRow = 0 To mdtTimeFrames.Rows.Count - 1
                bEnabled = CBool(mdtTimeFrames.Rows(nRow).Item("Enabled"))
                If bEnabled Then
                    For Each oPeriod In mcolAllTimeFrames.Values
                        ' Rows are matched back to periods by description text. Only the first
                        ' period with that description is added, since Exit For stops the search.
                        If CStr(mdtTimeFrames.Rows(nRow).Item("TimeFrame")) = oPeriod.Description Then
                            mcolEnabledTimeFrames.Add(oPeriod, oPeriod)
                            Exit For
                        End If
                    Next
                End If
            Next
            oIni.Dispose()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a block ID not yet used in the current or the original tree. The cleaned base name
    ''' is tried first, then the same name with 1, 2, 3 and so on added.
    ''' </summary>
    Private Function NewUniqueID(ByVal sBaseName As String) As String
        Dim bExists As Boolean
        Dim nIndex As Integer
        Dim sNewID As String

        sBaseName = SafeTableName(sBaseName)
        ' Underscores are stripped after SafeTableName. A name that comes back as "My_Block"
        ' becomes "MyBlock", and candidates are then "MyBlock", "MyBlock1", "MyBlock2"…
        sBaseName = sBaseName.Replace("_", "")

        Do
            ' nIndex starts at 0, so the first try has no number; each pass adds one before the
            ' exists check is repeated.
            sNewID = sBaseName & IIf(nIndex > 0, nIndex.ToString, "")
            bExists = False
            If moTree IsNot Nothing Then
                bExists = moTree.Exists(sNewID)
            End If
            ' An ID counts as taken if either tree has it, so a block deleted since the original
            ' was loaded does not give its ID to a new block.
            If moTreeOriginal IsNot Nothing Then
                bExists = bExists Or moTreeOriginal.Exists(sNewID)
            End If
            nIndex = nIndex + 1
        Loop Until Not (bExists)

        NewUniqueID = sNewID

    End Function

    ''' <summary>
    ''' Finds the first ctlBlock whose control Name equals sBlockID, sets its label and colors its
    ''' border red when optimized or white otherwise. With no match nothing changes.
    ''' </summary>
    Private Sub UpdateBlockDescription(ByVal sBlockID As String, ByVal sDescription As String, ByVal bOptimized As Boolean)
        Dim oItem As Control
        Dim oBlock As ctlBlock

        For Each oItem In pnlFlowChart.Controls

            If TypeOf oItem Is ctlBlock Then
                If oItem.Name = sBlockID Then
                    oBlock = oItem
                    oBlock.lblDescription.Text = sDescription
                    oBlock.fraBorder.BackColor = IIf(bOptimized, Color.Red, Color.White)
                    Exit Sub
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns a translated error message for the first rule the tree breaks, or Nothing when every
    ''' check passes. If an exception is caught and logged, no message has been assigned and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function ValidateStrategy() As String
        Dim sNativeInfo As String = String.Empty
        Dim oNode As CVotingTree
        Dim nBranch As Integer
        Dim bBlock As Boolean         'Indicates that a block is found
        Dim sLastBlock As String
        Dim colTree As SortedList

        Try

            ' The collection holds every node of moTree. Each of the loops below checks all of
            ' them, whatever branch they are in.
            colTree = moTree.GetTreeCollection

            If colTree.Count = 0 Then
                ValidateStrategy = TL("The strategy does not contain any blocks!")
                Exit Function
            End If

            ' These licence flags only change the wording of the message about the first block,
            ' not which block types are accepted.
            Dim bNN As Boolean = goSecurity.AuthorizedARM2Funds Or _
                goSecurity.AuthorizedARM2Futures Or _
                goSecurity.AuthorizedARM2Stocks
            Dim bGA As Boolean = goSecurity.AuthorizedARM3Funds Or _
                goSecurity.AuthorizedARM3Futures Or _
                goSecurity.AuthorizedARM3Stocks
            Dim bConsensus As Boolean = goSecurity.AuthorizedARM4Funds Or _
                goSecurity.AuthorizedARM4Futures Or _
                goSecurity.AuthorizedARM4Stocks
            Dim bNSP As Boolean = goSecurity.AuthorizedNSP31 Or _
                goSecurity.AuthorizedNSP33 Or _
                goSecurity.AuthorizedNSP35 Or _
                goSecurity.AuthorizedNSP41

            For Each oNode In colTree.Values

                ' A node with no child trees is a leaf, meaning the first block of a branch,
                ' because the tree is rooted at the last block.
                If oNode.maoTree.GetLength(0) = 0 Then
                    'Any system block can go at the end of a binary tree
                    If TypeOf oNode.moBlock Is CBlockSystemTesting Or _
                    TypeOf oNode.moBlock Is CBlockGASignals Or _
                    TypeOf oNode.moBlock Is CBlockScoring Or _
                    TypeOf oNode.moBlock Is CBlockConsensus Or _
                    TypeOf oNode.moBlock Is CBlockNSPBase Then
                    Else
                        Dim sError As String = "The first block of all branches needs to be "
                        ' The short "a Systems block" wording is used when NN, GA and NSP are all
                        ' unlicensed, even if Consensus is licensed. For example, with only NN
                        ' licensed the text reads "one of the following blocks: Systems, NN Score.
                        ' Otherwise no signals are generated."
                        If bNN = False And bGA = False And bNSP = False Then
                            sError += "a Systems block"
                        Else
                            sError += "one of the following blocks: Systems"
                            If bNN Then
                                sError += ", NN Score"
                            End If
                            If bGA Then
                                sError += ", GA Signals"
                            End If
                            If bConsensus Then
                                sError += ", Consensus"
                            End If
                            If bNSP Then
                                sError += ", NSP"
                            End If

                        End If
                        sError += ". Otherwise no signals are generated."
                        ValidateStrategy = TL(sError)
                        Exit Function
                    End If
                Else
                    ' Systems and NSP blocks on a node that has children are rejected, since they
                    ' may only begin a branch.
                    If TypeOf oNode.moBlock Is CBlockSystemTesting Then
                        ValidateStrategy = TL("Systems blocks are only allowed as the first block. It would not contribute in any way.")
                        Exit Function
                    End If
                    If TypeOf oNode.moBlock Is CBlockNSPBase Then
                        ValidateStrategy = TL("NSP blocks are only allowed as the first block. It would not contribute in any way.")
                        Exit Function
                    End If
                End If

            Next

            ' A classic OT voting block may end the strategy only when it has more than one branch
            ' and every branch feeds it directly from a Stops or Trade Plans block.
            If moTree.moBlock.AllowedAsLastBlock = False Then
                ' When the root does not allow being last, only a classic OT voting root with at
                ' least two branches can pass, and only if each direct child is a Stops or Trade
                ' Plans block.
                If TypeOf moTree.moBlock Is CBlockClassicOTVoting Then
                    If moTree.maoTree.GetLength(0) > 1 Then
                        For nBranch = 0 To moTree.maoTree.GetLength(0) - 1
                            If TypeOf moTree.maoTree(nBranch).moBlock Is CBlockStops = False And _
                                TypeOf moTree.maoTree(nBranch).moBlock Is CBlockTradePlans = False Then
                                ValidateStrategy = TL("The last block needs to be an Orders block or Trade Plans block. Without an Orders or Trade Plans block, no exits are generated. As an alternative a voting block immediately preceded by orders blocks in all branches would work as well.")
                                Exit Function
                            End If
                        Next
                    Else
                        ' A classic OT voting root with a single branch gets the shorter message
                        ' that does not mention the voting alternative.
                        ValidateStrategy = TL("The last block needs to be an Orders or Trade Plans block. Without an Orders or Trade Plans block, no exits are generated.")
                        Exit Function

                    End If
                Else
                    ValidateStrategy = TL("The last block needs to be an Orders or Trade Plans block. Without an Orders or Trade Plans block, no exits are generated.")
                    Exit Function
                End If
            End If

            'voteline should get a signal before all exit signals are generated.
            oNode = moTree
            Do While oNode.maoTree.GetLength(0) > 0 And bBlock = False
                'Repeat for every block on the primary line between 
                'systems and orders blocks
                oNode = oNode.maoTree(0)
                ' A leaf that is a GA Signals, Scoring, Consensus or NSP block also passes this
                ' check. For example, Stops → Scoring (leaf) passes, but Stops → Systems (leaf)
                ' fails.
                bBlock = TypeOf oNode.moBlock Is CBlockClassicOTVoting Or _
                    TypeOf oNode.moBlock Is CBlockClassicARM2R2Voting Or _
                    TypeOf oNode.moBlock Is CBlockClassicARM2R3Voting Or _
                    TypeOf oNode.moBlock Is CBlockGASignals Or _
                    TypeOf oNode.moBlock Is CBlockScoring Or _
                    TypeOf oNode.moBlock Is CBlockConsensus Or _
                    TypeOf oNode.moBlock Is CBlockNSPBase
            Loop

            If bBlock = False Then
                ValidateStrategy = TL("On the primary line, a voting block is required between systems and orders. Otherwise no voteline signals are generated.")
                Exit Function
            End If


            For Each oNode In colTree.Values

                ' Every node with a non-empty symbol is passed to SymbolInDatabase. That function
                ' returns True for every input, so this loop never produces the FocusList message.
                sLastBlock = oNode.moBlock.Symbol
                If Len(sLastBlock) > 0 Then
                    If SymbolInDatabase(sLastBlock) = False Then
                        ValidateStrategy = TL("The symbol %1 is not in the FocusList, and no signals will be generated. Add it to the FocusList to make the strategy work properly.", sLastBlock)
                        Exit Function
                    End If
                End If

            Next

            ValidateStrategy = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Private Function SymbolInDatabase(ByVal sSymbol As String) As Boolean

        SymbolInDatabase = True

    End Function


    ''' <summary>
    ''' Each zoom-in adds one to the in-count and takes one off the out-count, floored at zero.
    ''' Layout sizes are multiplied by ZInFactor while the in-count is 5 or less, and then the chart
    ''' is rebuilt.
    ''' </summary>
    Public Sub ZoomIn(ByRef bZoomIn As Boolean, ByRef bZoomOut As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            mnZoomInCount = mnZoomInCount + 1
            If mnZoomOutCount > 0 Then mnZoomOutCount = mnZoomOutCount - 1

            If mnZoomInCount <= 5 Then
                mnCurrentBlockHeight = mnCurrentBlockHeight * ZInFactor
                mnCurrentBlockWidth = mnCurrentBlockWidth * ZInFactor
                mnSpacingX = mnSpacingX * ZInFactor
                mnSpacingY = mnSpacingY * ZInFactor
                mnVerticalLineOffSet = mnVerticalLineOffSet * ZInFactor
                mnLineSpacingX = mnLineSpacingX * ZInFactor
                mnLineSpacingY = mnLineSpacingY * ZInFactor
                mnArrowSize = mnArrowSize * ZInFactor
                ' The font size depends only on the zoom-in count: after two zoom-ins it is 6.
                ' Each later ZoomOut sets the size from the zoom-out table instead.
                Select Case mnZoomInCount
                    Case 1
                        mfFontSize = 5.5
                    Case 2
                        mfFontSize = 6
                    Case 3
                        mfFontSize = 6.5
                    Case 4
                        mfFontSize = 7
                    Case 5
                        mfFontSize = 7.5
                End Select


                ' The selected block ID is cleared before the rebuild, so no block stays selected
                ' after zooming.
                msBlockID = ""
                ReInitialize("")

                bZoomOut = True
            End If

            ' At five steps the count is held at 5 and the caller's zoom-in flag is cleared so it
            ' can disable that command; bZoomOut was set above so zooming out is enabled again.
            If mnZoomInCount >= 5 Then
                mnZoomInCount = 5
                bZoomIn = False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors ZoomIn: adds one to the out-count, takes one off the in-count, scales by ZOutFactor
    ''' up to five steps and sets the font from 7 down to 5.
    ''' </summary>
    Public Sub ZoomOut(ByRef bZoomIn As Boolean, ByRef bZoomOut As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            mnZoomOutCount = mnZoomOutCount + 1
            If mnZoomInCount > 0 Then mnZoomInCount = mnZoomInCount - 1

            If mnZoomOutCount <= 5 Then
                mnCurrentBlockHeight = mnCurrentBlockHeight * ZOutFactor
                mnCurrentBlockWidth = mnCurrentBlockWidth * ZOutFactor
                mnSpacingX = mnSpacingX * ZOutFactor
                mnSpacingY = mnSpacingY * ZOutFactor
                mnVerticalLineOffSet = mnVerticalLineOffSet * ZOutFactor
                mnLineSpacingX = mnLineSpacingX * ZOutFactor
                mnLineSpacingY = mnLineSpacingY * ZOutFactor
                mnArrowSize = mnArrowSize * ZOutFactor
                Select Case mnZoomOutCount
                    Case 1
                        mfFontSize = 7
                    Case 2
                        mfFontSize = 6.5
                    Case 3
                        mfFontSize = 6
                    Case 4
                        mfFontSize = 5.5
                    Case 5
                        mfFontSize = 5
                End Select


                msBlockID = ""
                ReInitialize("")
                ' After a zoom-out is applied, zooming in is always allowed again through the
                ' by-reference flag.
                bZoomIn = True

            End If

            ' After the fifth step the count is held at 5 and bZoomOut is set to False so the
            ' caller stops further zoom-outs.
            If mnZoomOutCount >= 5 Then
                mnZoomOutCount = 5
                bZoomOut = False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    ''' <summary>
    ''' Moves the probe one record back by ending the current probe session and starting a new one
    ''' at mnRec - 1 with the same paths, tree, timeframes and data. It does nothing at record 0.
    ''' </summary>
    Public Sub ProbeBack(ByVal sText As String)
        Dim sNativeInfo As String = String.Empty

        Try
            If mnRec > 0 Then
                Terminate(Nothing)
                InitVoteProbeMode(msStrategyPath, msProfilePath, msResultsPath, moTree, msProfileName, msStrategyName, mcolAllTimeFrames, mcolEnabledTimeFrames, mbAllTimeFrames, _
                                  mbDynamicOptimization, moDP, moSignals, moSymbol, moResult, mnRec - 1, mtAnalyzeSettings, Nothing)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the probe forward one record, but only while mnRec + 1 is below moDP.NumRec. For
    ''' example, with NumRec 100 the last reachable record is 99.
    ''' </summary>
    Public Sub ProbeNext(ByVal sText As String)
        Dim sNativeInfo As String = String.Empty

        Try

            If mnRec + 1 < moDP.NumRec Then
                ' Terminate must run before InitVoteProbeMode so the previous session is closed
                ' before a new one is set up at the next record.
                Terminate(Nothing)
                InitVoteProbeMode(msStrategyPath, msProfilePath, msResultsPath, moTree, msProfileName, msStrategyName, mcolAllTimeFrames, mcolEnabledTimeFrames, mbAllTimeFrames, _
                                  mbDynamicOptimization, moDP, moSignals, moSymbol, moResult, mnRec + 1, mtAnalyzeSettings, Nothing)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


#Region "Unit Testing Hooks"
    'The following methods allow testing the voting strategy
    'creation process programmatically.

    Public Sub TestAddingBlock(ByVal sProgID As String)
        ' Acts like dropping a new block from the palette: msAddProgID is set, then LabelMouseUp
        ' is called with a left-button click at (0,0) and a new Label as the sender.
        Dim sNativeInfo As String = String.Empty
        Dim oMouseArgs As System.Windows.Forms.MouseEventArgs

        Try
            oMouseArgs = New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, 0, 0, 1)
            msAddProgID = sProgID
            LabelMouseUp(New Label, oMouseArgs)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub TestDeletingBlock(ByVal sBlockID As String)
        Dim sNativeInfo As String = String.Empty
        Dim oItem As Control
        Dim oBlock As ctlBlock

        Try
            ' The ID is stored first so DeleteBlock sees the same selection as after a user click.
            ' If no control has this Name, nothing is deleted.
            msBlockID = sBlockID

            For Each oItem In pnlFlowChart.Controls

                ' The match is by control Name among all panel controls, and the first match is
                ' cast to ctlBlock.
                If oItem.Name = sBlockID Then
                    oBlock = oItem
                    DeleteBlock(oBlock, True)
                    Exit Sub
                End If
            Next

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub TestMovingBlock(ByVal sBlockID As String, ByVal sStartChild As String, _
            ByVal sStartParent As String, ByVal sLastChild As String, ByVal sLastParent As String)
        Dim sNativeInfo As String = String.Empty
        Dim oItem As Control
        Dim oBlock As ctlBlock
        Dim oMouseArgs As System.Windows.Forms.MouseEventArgs

        Try
            oMouseArgs = New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, 0, 0, 1)

            ' The start and end parent and child IDs are written to the drag-state fields that
            ' BlockMouseUp reads, so the move looks like a finished mouse drag.
            oBlock = Nothing
            msBlockID = sBlockID
            msStartChildBlockID = sStartChild
            msStartParentBlockID = sStartParent
            msLastChildBlockID = sLastChild
            msLastParentBlockID = sLastParent

            For Each oItem In pnlFlowChart.Controls
                If oItem.Name = sBlockID Then
                    oBlock = oItem
                    Exit For
                End If
            Next

            ' If no control has the given Name, oBlock is still Nothing when it reaches
            ' BlockMouseUp.
            BlockMouseUp(oBlock, oMouseArgs)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region

End Class
