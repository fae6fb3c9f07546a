' Code-behind for a user control that edits a strategy as a flowchart of block controls. It
' exposes the working and original voting trees, the timeframe and optimization flags, and the
' setup and chart-template choices read from two combo boxes. It also prepares the palette of
' block controls and draws the connections between blocks on the flowchart panel. Keyboard, mouse
' and palette-drag handlers edit the chart only while mbEditMode is set and
' goSecurity.AuthorizedEditFlowchart allows it. These handlers share the selected block name in
' msBlockID, and pnlFlowChart_Paint reads msLastChildBlockID and msLastParentBlockID to draw the
' connection for a pending drop.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VTVotingEngine110.CVotingEngineLib
Imports ZenveLor.CStrategyBlockBase
Imports VelnoMex.modAppUtils

Partial Public Class ctlStrategyFlowChart
    Inherits ZenveLor.ctlBase

#Region " Properties "

    ''' <summary>
    ''' Each getter below wraps its read in the same Try block. The catch runs only when
    ''' FilterNativeException accepts the exception, and the Catch then passes the collected
    ''' sNativeInfo text to LogError with False as the final argument. If an exception is caught,
    ''' the property returns its type's default because the result was never assigned.
    ''' </summary>
    Public Property BlockTree() As CVotingTree
        Get
            Const ProcName As String = "BlockTree"
            Dim sNativeInfo As String = String.Empty

            Try
                BlockTree = moTree
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(value As CVotingTree)

            ' The setter assigns directly, without the error wrapper the getter uses.
            moTree = value

        End Set
    End Property

    ''' <summary>
    ''' moTreeOriginal is a separate field from the moTree returned by BlockTree, so the two
    ''' properties can refer to different trees.
    ''' </summary>
    Public Property OriBlockTree() As CVotingTree
        Get
            Const ProcName As String = "OriBlockTree"
            Dim sNativeInfo As String = String.Empty

            Try
                OriBlockTree = moTreeOriginal
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(value As CVotingTree)

            moTreeOriginal = value

        End Set
    End Property

    ''' <summary>
    ''' Read-only here. mbAllTimeFrames is assigned somewhere other than these properties.
    ''' </summary>
    Public ReadOnly Property AllTimeframes() As Boolean
        Get
            Const ProcName As String = "AllTimeframes"
            Dim sNativeInfo As String = String.Empty

            Try
                AllTimeframes = mbAllTimeFrames
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public ReadOnly Property DynamicOptimization() As Boolean
        Get
            Const ProcName As String = "DynamicOptimization"
            Dim sNativeInfo As String = String.Empty

            Try
                DynamicOptimization = mbDynamicOptimization
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns the oData of the selected ListItem in cmbSetup, converted to String. An empty combo
    ''' returns "" without reading SelectedItem.
    ''' </summary>
    Public ReadOnly Property Setup() As String
        Get
            Const ProcName As String = "Setup"
            Dim sNativeInfo As String = String.Empty

            Try
                ' The GoTo leaves the Try block and skips straight to the end of the getter, so
                ' the Else branch's cast is never reached on an empty list.
                If cmbSetup.Items.Count = 0 Then
                    Setup = ""
                    GoTo ProceedFromHere

                Else
                    ' When the list has items, something must be selected, because oData is read
                    ' from the cast SelectedItem.
                    Setup = CStr(CType(cmbSetup.SelectedItem, ListItem).oData)

                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

ProceedFromHere:
        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern as Setup, but for cmbChartTemplate. An empty list gives "",
    ''' otherwise the result is the selected item's oData as a String.
    ''' </summary>
    Public ReadOnly Property ChartTemplate() As String
        Get
            Const ProcName As String = "ChartTemplate"
            Dim sNativeInfo As String = String.Empty

            Try
                If cmbChartTemplate.Items.Count = 0 Then
                    ChartTemplate = ""
                    GoTo ProceedFromHere

                Else
                    ChartTemplate = CStr(CType(cmbChartTemplate.SelectedItem, ListItem).oData)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

ProceedFromHere:
        End Get
    End Property

    ''' <summary>
    ''' Returns the mcolAllTimeFrames SortedList itself, so callers share and can change the
    ''' control's own collection.
    ''' </summary>
    Public ReadOnly Property TimeframesCollection() As SortedList
        Get
            Const ProcName As String = "TimeframesCollection"
            Dim sNativeInfo As String = String.Empty

            Try
                TimeframesCollection = mcolAllTimeFrames
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public Property ProfileName() As String
        Get
            Const ProcName As String = "ProfileName"
            Dim sNativeInfo As String = String.Empty

            Try
                ProfileName = msProfileName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(value As String)

            msProfileName = value

        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored List reference unchanged.
    ''' </summary>
    Public Property DisableBlocks() As List(Of String)
        Get
            Const ProcName As String = "DisableBlocks"
            Dim sNativeInfo As String = String.Empty

            Try
                DisableBlocks = moDisabledBlockTypes
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(colBlockTypes As List(Of String))
            Const ProcName As String = "Let DisableBlocks"

            ' The list is always stored. ReInitialize("") is called only after mbInitialized is
            ' set, so assigning the list before initialization triggers no rebuild.
            moDisabledBlockTypes = colBlockTypes

            If mbInitialized Then
                ReInitialize("")
            End If

        End Set
    End Property

#End Region

#Region " Form Loading / Translation "

    ''' <summary>
    ''' Prepares the twenty palette blocks. Each block is sized against its paired label, given
    ''' localized text through TL, given a white background and given a bold font.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        Const ProcName As String = "InitializeNSComponents"

        ' SetControlSize receives the label that shares the block's name after the "lbl" prefix,
        ' so every block is sized from its own label.
        ctlBlockSystemTesting.SetControlSize(lblctlBlockSystemTesting)
        ctlBlockARM2R2.SetControlSize(lblctlBlockARM2R2)
        ctlBlockARM2R3.SetControlSize(lblctlBlockARM2R3)
        ctlBlockConfirmation.SetControlSize(lblctlBlockConfirmation)
        ctlBlockVoting.SetControlSize(lblctlBlockVoting)
        ctlBlockFilters.SetControlSize(lblctlBlockFilters)
        ctlBlockSeasonality.SetControlSize(lblctlBlockSeasonality)
        ctlBlockGASignals.SetControlSize(lblctlBlockGASignals)
        ctlBlockPerformance.SetControlSize(lblctlBlockPerformance)
        ctlBlockOrders.SetControlSize(lblctlBlockOrders)
        ctlBlockScoring.SetControlSize(lblctlBlockScoring)
        ctlBlockTradePlans.SetControlSize(lblctlBlockTradePlans)
        ctlBlockFulcrum.SetControlSize(lblctlBlockFulcrum)
        ctlBlockNSP31.SetControlSize(lblctlBlockNSP31)
        ctlBlockNSP33.SetControlSize(lblctlBlockNSP33)
        ctlBlockNSP35.SetControlSize(lblctlBlockNSP35)
        ctlBlockNSP41.SetControlSize(lblctlBlockNSP41)
        ctlBlockConsensus.SetControlSize(lblctlBlockConsensus)
        ctlBlockRTTrading.SetControlSize(lblctlBlockRTTrading)
        ctlBlockTradeScope.SetControlSize(lblctlBlockTradeScope)

        ctlBlockSystemTesting.Text = TL("Systems")
        ctlBlockARM2R2.Text = TL("ARM2 R2")
        ctlBlockARM2R3.Text = TL("ARM2 R3")
        ctlBlockConfirmation.Text = TL("Confirm")
        ctlBlockVoting.Text = TL("Vote")
        ctlBlockFilters.Text = TL("Filter")
        ctlBlockSeasonality.Text = TL("Seasonality")
        ctlBlockGASignals.Text = TL("GA Signals")
        ctlBlockPerformance.Text = TL("Performance")
        ctlBlockOrders.Text = TL("Orders")
        ctlBlockScoring.Text = TL("NN Score")
        ctlBlockTradePlans.Text = TL("Trade Plans")
        ctlBlockFulcrum.Text = TL("Fulcrum")
        ctlBlockNSP31.Text = TL("NSP-31")
        ctlBlockNSP33.Text = TL("NSP-33")
        ctlBlockNSP35.Text = TL("NSP-35")
        ctlBlockNSP41.Text = TL("NSP-41")
        ctlBlockConsensus.Text = TL("Consensus")
        ctlBlockRTTrading.Text = TL("RT Trading")
        ctlBlockTradeScope.Text = TL("TradeScope")

        ' tweak color
        ctlBlockSystemTesting.BackColor = Color.White
        ctlBlockARM2R2.BackColor = Color.White
        ctlBlockARM2R3.BackColor = Color.White
        ctlBlockConfirmation.BackColor = Color.White
        ctlBlockVoting.BackColor = Color.White
        ctlBlockFilters.BackColor = Color.White
        ctlBlockSeasonality.BackColor = Color.White
        ctlBlockGASignals.BackColor = Color.White
        ctlBlockPerformance.BackColor = Color.White
        ctlBlockOrders.BackColor = Color.White
        ctlBlockScoring.BackColor = Color.White
        ctlBlockTradePlans.BackColor = Color.White
        ctlBlockFulcrum.BackColor = Color.White
        ctlBlockNSP31.BackColor = Color.White
        ctlBlockNSP33.BackColor = Color.White
        ctlBlockNSP35.BackColor = Color.White
        ctlBlockNSP41.BackColor = Color.White
        ctlBlockConsensus.BackColor = Color.White
        ctlBlockRTTrading.BackColor = Color.White
        ctlBlockTradeScope.BackColor = Color.White

        ' tweak font
        Dim foFont As Font
        ' The bold font is built from ctlBlockSystemTesting's font before that font is replaced.
        ' The same Font object is then assigned to every block, so all blocks share one instance.
        foFont = New Font(ctlBlockSystemTesting.Font, ctlBlockSystemTesting.Font.Style Or FontStyle.Bold)
        ctlBlockSystemTesting.Font = foFont
        ctlBlockARM2R2.Font = foFont
        ctlBlockARM2R3.Font = foFont
        ctlBlockConfirmation.Font = foFont
        ctlBlockVoting.Font = foFont
        ctlBlockFilters.Font = foFont
        ctlBlockSeasonality.Font = foFont
        ctlBlockGASignals.Font = foFont
        ctlBlockPerformance.Font = foFont
        ctlBlockOrders.Font = foFont
        ctlBlockScoring.Font = foFont
        ctlBlockTradePlans.Font = foFont
        ctlBlockFulcrum.Font = foFont
        ctlBlockNSP31.Font = foFont
        ctlBlockNSP33.Font = foFont
        ctlBlockNSP35.Font = foFont
        ctlBlockNSP41.Font = foFont
        ctlBlockConsensus.Font = foFont
        ctlBlockRTTrading.Font = foFont
        ctlBlockTradeScope.Font = foFont

    End Sub

    ''' <summary>
    ''' Sets localized tooltips on the two timeframe options and the two combo boxes, all through
    ''' the shared ToolTip1.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Const ProcName As String = "TranslateForm"

        ToolTip1.SetToolTip(optTimeframeAll, TL("Enable this strategy for all timeframes."))
        ToolTip1.SetToolTip(optTimeFrameCustom, TL("Enable this strategy for specified timeframes only."))
        ToolTip1.SetToolTip(cmbSetup, TL("Set the setup to use for signals generated by this strategy."))
        ToolTip1.SetToolTip(cmbChartTemplate, TL("Set the chart template to use for signals generated by this strategy."))

    End Sub

#End Region

#Region " Form Loading "

    ''' <summary>
    ''' Loads the drag cursor from the manifest resource DRAG_CURSOR_PATH in the assembly that
    ''' contains VotingEngineResource. Catches here log with True as LogError's last argument,
    ''' unlike the property getters.
    ''' </summary>
    Private Sub ctlStrategyFlowChart_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Const ProcName As String = "ctlStrategyFlowChart_Load"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oRes As New VTVotingEngineResource110.VotingEngineResource
            Dim oStream As System.IO.Stream
            ' GetManifestResourceStream returns Nothing when no resource has that name.
            ' Constructing the Cursor then throws and the catch filter handles it.
            oStream = oRes.GetType.Assembly.GetManifestResourceStream(DRAG_CURSOR_PATH)
            moDragCursor = New Cursor(oStream)
            ' The stream is closed only after the Cursor has been built from it.
            oStream.Close()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

#End Region

#Region " Form Events "

    ''' <summary>
    ''' Keyboard editing for the selected block named in msBlockID: Delete removes it, Ctrl+C copies
    ''' it, Ctrl+X cuts it and Ctrl+V pastes.
    ''' </summary>
    Private Sub pnlFlowChart_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles pnlFlowChart.KeyDown
        Const ProcName As String = "pnlFlowChart_KeyDown"
        Dim sNativeInfo As String = String.Empty

        Try
            ' Or does not short-circuit, so both conditions are evaluated. The handler continues
            ' only when the user is authorized and the control is in edit mode.
            If Not goSecurity.AuthorizedEditFlowchart Or Not mbEditMode Then Exit Sub

            ' KeyData includes the modifier keys, so Delete matches only with no modifier held.
            ' The Ctrl branches test KeyCode plus e.Control, so Ctrl+Shift+C still counts as copy.
            If e.KeyData = System.Windows.Forms.Keys.Delete Then
                DeleteBlock(msBlockID)

                ' Copy
            ElseIf e.KeyCode = Keys.C And e.Control Then
                BlockCopy()

                ' Cut
            ElseIf e.KeyCode = Keys.X And e.Control Then
                ' Cut deletes the block only when BlockCopy reports True, so a failed copy leaves
                ' the block on the chart.
                If BlockCopy() Then
                    DeleteBlock(msBlockID)
                End If

                ' Paste
            ElseIf e.KeyCode = Keys.V And e.Control Then
                BlockPaste()

            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every palette label in maoLbl to the fixed REGWIDTH. The width does not follow the
    ''' panel's new size.
    ''' </summary>
    Private Sub pnlBlocks_Resize(sender As Object, e As EventArgs) Handles pnlBlocks.Resize
        Const ProcName As String = "pnlBlocks_Resize"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nWidth As Integer
            Dim oLabel As Label
            Dim i As Integer

            ' The label array may not exist yet when the first resize fires, so the loop is
            ' skipped in that case.
            If maoLbl Is Nothing Then Exit Sub

            nWidth = REGWIDTH
            For i = 0 To maoLbl.Length - 1
                maoLbl(i).Width = nWidth
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking empty space on the flowchart clears the selection.
    ''' </summary>
    Private Sub pnlFlowChart_Click(sender As Object, e As EventArgs) Handles pnlFlowChart.Click
        Const ProcName As String = "pnlFlowChart_Click"
        Dim sNativeInfo As String = String.Empty

        Try
            ' The repaint happens only when something was selected, so clicks with no selection
            ' cause no redraw.
            If Len(msBlockID) > 0 Then
                msBlockID = ""
                pnlFlowChart.Invalidate()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the block palette also clears the flowchart selection and repaints the flowchart,
    ''' not the palette.
    ''' </summary>
    Private Sub pnlBlocks_Click(sender As Object, e As EventArgs) Handles pnlBlocks.Click
        Const ProcName As String = "pnlBlocks_Click"
        Dim sNativeInfo As String = String.Empty

        Try
            If Len(msBlockID) > 0 Then
                msBlockID = ""
                pnlFlowChart.Invalidate()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only this option's CheckedChanged is handled, and the grid state is taken from
    ''' optTimeFrameCustom.Checked. Toggling either option therefore has to fire this event for the
    ''' grid to update.
    ''' </summary>
    Private Sub optTimeframeAll_CheckedChanged(sender As Object, e As EventArgs) Handles optTimeframeAll.CheckedChanged
        Const ProcName As String = "optTimeframeAll_CheckedChanged"
        Dim sNativeInfo As String = String.Empty

        Try
            tdbTimeframes.Enabled = optTimeFrameCustom.Checked

            If optTimeFrameCustom.Checked Then
                ' While custom timeframes are chosen, the grid is enabled and bound to
                ' mdtTimeFrames, and its heading uses the default colour.
                tdbTimeframes.SetDataBinding(mdtTimeFrames, "", True)
                tdbTimeframes.Splits(0).HeadingStyle.ResetForeColor()
            Else
                ' Otherwise the grid is disabled, unbound from its data, and its heading is greyed
                ' with GrayText.
                tdbTimeframes.SetDataBinding(Nothing, "", True)
                tdbTimeframes.Splits(0).HeadingStyle.ForeColor = System.Drawing.SystemColors.GrayText
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub pnlFlowChart_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pnlFlowChart.MouseUp
        Const ProcName As String = "pnlFlowChart_MouseUp"
        Dim sNativeInfo As String = String.Empty

        Try
            ' AndAlso short-circuits, so the security check runs only for a right click in edit
            ' mode. The menu opens at the mouse position relative to pnlFlowChart.
            If e.Button = System.Windows.Forms.MouseButtons.Right AndAlso mbEditMode AndAlso goSecurity.AuthorizedEditFlowchart Then
                ContextMenuSDK.Show(pnlFlowChart, e.Location)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Draws the flowchart connections. For each ctlBlock child of pnlFlowChart it may draw a
    ''' pending parent or child connection, then its connecting line, its arrow and its signal. The
    ''' selection highlight and any reversible rectangle are drawn afterwards, on top.
    ''' </summary>
    Private Sub pnlFlowChart_Paint(sender As Object, e As PaintEventArgs) Handles pnlFlowChart.Paint
        Const ProcName As String = "pnlFlowChart_Paint"
        Dim sNativeInfo As String = String.Empty

        Try
            ' When mbPaintFlowChart is False nothing is drawn, including the highlight.
            If Not mbPaintFlowChart Then Exit Sub

            Dim poPen As Pen = New Pen(Color.Black)

            Dim poBlock As ctlBlock

            Dim poGraphics As System.Drawing.Graphics
            ' Drawing uses a Graphics created from the panel rather than e.Graphics. It is
            ' disposed after the loop.
            poGraphics = pnlFlowChart.CreateGraphics()

            ' draw each line
            Dim nCurrentCtrl As Integer
            Dim nX As Integer
            Dim nY As Integer
            Dim nId As Integer
            Dim nCount As Integer = pnlFlowChart.Controls.Count - 1
            For nCurrentCtrl = 0 To nCount
                ' Child controls that are not ctlBlock are skipped. The cast on the next line
                ' relies on this test.
                If TypeOf pnlFlowChart.Controls(nCurrentCtrl) Is ctlBlock Then
                    poBlock = pnlFlowChart.Controls(nCurrentCtrl)

                    With poBlock
                        ' At most one of the two pending connections is drawn per block. A block
                        ' named in msLastChildBlockID takes the child connection even if it is
                        ' also named in msLastParentBlockID.
                        If .Name = msLastChildBlockID Then
                            ' Draw a line from the parent block to the child block.
                            DrawChildBlockConnection(poBlock, poGraphics, poPen)
                        ElseIf .Name = msLastParentBlockID Then
                            ' Draw a line from the parent block "up" to the child block.
                            DrawParentBlockConnection(poBlock, poGraphics, poPen)
                        End If

                        ' The pen is replaced with a fresh black pen for every block, so whatever
                        ' the pending-connection drawing left on it never reaches the line and
                        ' arrow drawing.
                        poPen.Dispose()
                        poPen = New Pen(Color.Black)

                        ' SetOffsets gives nX, nY and nId, and the line and the arrow for this
                        ' block both use these same values.
                        SetOffsets(poBlock, nX, nY, nId)

                        DrawConnectingLine(poBlock, poGraphics, poPen, nX, nY, nId)
                        DrawArrow(poBlock, poGraphics, poPen, nX, nY, nId)

                        DrawSignalForBlock(poBlock, poGraphics)
                    End With
                End If
            Next

            poPen.Dispose()
            poGraphics.Dispose()

            ' highlight the selected one
            If Len(msBlockID) > 0 Then
                ' The highlight is drawn after every line, so lines never cover it.
                HighlightBlock(msBlockID)
            End If

            If mbDrawRect Then DrawReversibleRect()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ' Add a new block to the flowchart.
    Private Sub LabelMouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' Runs when a drag from a palette label ends and adds a block whose type is named by
        ' msAddProgID.
        Const ProcName As String = "LabelMouseUp"
        Dim sNativeInfo As String = String.Empty

        Try
            If Not goSecurity.AuthorizedEditFlowchart Or Not mbEditMode Then Exit Sub

            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub

            ' delete the block if the mouse goes outside of the flowchart panel
            If OutsideFlowChart() Then
                ResetMove()
                Exit Sub
            End If

            ' An empty msAddProgID means no palette block was picked up, so nothing is added.
            If Len(msAddProgID) = 0 Then Exit Sub ' make sure there is a progid present

            Dim oNewBlock As ZenveLor.CStrategyBlockBase
            oNewBlock = CreateStrategyBlock(msAddProgID)

            Dim sType As String
            ' DragAddBlock returns a type name, which is empty when the block was not placed. In
            ' that case no settings are touched.
            sType = DragAddBlock(oNewBlock, msLastChildBlockID, msLastParentBlockID)
            If Len(sType) > 0 Then

                ' Settings are deleted before they are loaded, so LoadSettings cannot read files
                ' left at msStrategyPath from an earlier block. The last argument to LoadSettings
                ' is an empty string.
                oNewBlock.DeleteSettings(msStrategyPath)
                oNewBlock.LoadSettings(msStrategyPath, msProfilePath, msResultsPath, "")

                ' save new TradePlanBlock deterministic settings file in case there is no optimization and no mechanical exit. 
                If sType.StartsWith("TradePlan") Then
                    oNewBlock.SaveSettings(msStrategyPath, True)
                End If

                ' would like a purple block to denote a block that does NOT save any deterministic settings
                ' 	(ie. opt or mech). 
                UpdateBlockDescription(oNewBlock.UniqueID, oNewBlock.Description, Not oNewBlock.MechanicalExits Or Not oNewBlock.NoOptimization)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

#End Region

#Region " Popup menu "

    ''' <summary>
    ''' Overload that first selects oCopy by making its name the current msBlockID and then runs the
    ''' parameterless copy. The selection stays changed afterwards, and the copy's Boolean result is
    ''' ignored.
    ''' </summary>
    Private Sub BlockCopy(oCopy As ctlBlock)
        Const ProcName As String = "BlockCopy"

        msBlockID = oCopy.Name

        ' copy to clipboard
        BlockCopy()

    End Sub

#End Region

End Class
