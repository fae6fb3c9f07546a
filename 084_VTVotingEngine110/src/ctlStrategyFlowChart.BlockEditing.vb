Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTVBA110
Imports VTConsensusMatrixSolver110
Imports VTNeuralNetworkSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTIndicators110
Imports VTGraphs110

Partial Public Class ctlStrategyFlowChart
    Inherits ZenveLor.ctlBase

    '--------------------------------------------------------------------------------
    '                        Flowchart Form Member Variables
    '--------------------------------------------------------------------------------

    'Last active block ID selected by the user
    '         Child ID is not used to reconnect the parent block. It is only used for positioning purposes.

    'Starting location of parent/child block positions

    'Key used to tag block data placed on the clipboard by this process.
    Private Shared ReadOnly mabClipboardKey As Byte() = CreateClipboardKey()
    ''' <summary>
    ''' HMAC-SHA256 output is 32 bytes, so this is also the length of the tag that BlockCopy writes
    ''' in front of the serialized block.
    ''' </summary>
    Private Const CLIPBOARD_TAG_LENGTH As Integer = 32

    ''' <summary>
    ''' Builds a 64-byte key from the cryptographic RNG once per process through the Shared ReadOnly
    ''' initializer, so tags made by another running instance, or by an earlier run, never verify
    ''' here.
    ''' </summary>
    Private Shared Function CreateClipboardKey() As Byte()
        Dim abKey(63) As Byte
        Using oRng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            oRng.GetBytes(abKey)
        End Using
        Return abKey
    End Function

    ''' <summary>
    ''' Hashes only the byte range [nOffset, nOffset + nCount), so the same helper can sign the bare
    ''' payload on copy and re-sign the part after the tag on paste.
    ''' </summary>
    Private Shared Function ComputeClipboardTag(ByVal abData As Byte(), ByVal nOffset As Integer, ByVal nCount As Integer) As Byte()
        Using oHmac As New System.Security.Cryptography.HMACSHA256(mabClipboardKey)
            Return oHmac.ComputeHash(abData, nOffset, nCount)
        End Using
    End Function

    ''' <summary>
    ''' Recomputes the tag over everything after the first 32 bytes and compares it with those 32
    ''' bytes. Arrays of 32 bytes or fewer cannot hold a tag plus a payload, so they are rejected.
    ''' </summary>
    Private Shared Function IsClipboardBlockData(ByVal abData As Byte()) As Boolean
        If abData Is Nothing OrElse abData.Length <= CLIPBOARD_TAG_LENGTH Then Return False
        Dim abTag As Byte() = ComputeClipboardTag(abData, CLIPBOARD_TAG_LENGTH, abData.Length - CLIPBOARD_TAG_LENGTH)
        ' ORs together the XOR of every byte pair instead of stopping at the first mismatch; nDiff
        ' stays 0 only when all 32 bytes are equal.
        Dim nDiff As Integer = 0
        For i As Integer = 0 To CLIPBOARD_TAG_LENGTH - 1
            nDiff = nDiff Or (CInt(abTag(i)) Xor CInt(abData(i)))
        Next
        Return nDiff = 0
    End Function

    ''' <summary>
    ''' Returns True once the tagged bytes are on the clipboard. The early exits leave the
    ''' function's default result, False.
    ''' </summary>
    Public Function BlockCopy() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            'First serialize the block to the clipboard.  Then when pasted
            'populate a new block with this serialized data.
            Dim sBuf As String
            Dim oBlock As ZenveLor.CStrategyBlockBase
            Dim oTree As CVotingTree
            Dim colBlocks As SortedList
            Dim formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim stream As New System.IO.MemoryStream()
            formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            ' Without a selected block there is nothing to copy.
            If Len(msBlockID) = 0 Then
                Exit Function
            End If

            colBlocks = moTree.GetTreeCollection
            ' The non-generic SortedList returns Nothing for a missing key, so an ID that is no
            ' longer in the tree ends the copy here.
            oTree = CType(colBlocks(msBlockID), CVotingTree)
            If oTree Is Nothing Then
                Exit Function
            End If
            oBlock = oTree.moBlock

            ' Only the block object is serialized, not its CVotingTree node, so the parent and
            ' child links are not copied; the paste attaches the block at the current selection
            ' instead.
            formatter.Serialize(stream, oBlock)
            stream.Close()

            ' MemoryStream.ToArray still returns the written bytes after Close.
            Dim abPayload As Byte() = stream.ToArray
            Dim abTag As Byte() = ComputeClipboardTag(abPayload, 0, abPayload.Length)
            ' The layout is tag first, then payload. For example, a 500-byte payload gives a
            ' 532-byte array with the tag in bytes 0-31 and the payload from byte 32, which is the
            ' layout IsClipboardBlockData and BlockPaste expect.
            Dim abClip(abTag.Length + abPayload.Length - 1) As Byte
            Buffer.BlockCopy(abTag, 0, abClip, 0, abTag.Length)
            Buffer.BlockCopy(abPayload, 0, abClip, abTag.Length, abPayload.Length)

            Clipboard.SetDataObject(abClip)
            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Menu handler that routes errors into the same logging call the other UI handlers use.
    ''' </summary>
    Private Sub BlockPaste_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            BlockPaste()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pastes a block copied by BlockCopy in this process, attaches it next to the selected block,
    ''' persists its settings to the strategy file and recompiles.
    ''' </summary>
    Public Sub BlockPaste()
        Dim sNativeInfo As String = String.Empty
        Dim ms As System.IO.MemoryStream
        Dim dao As IDataObject
        Dim formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim arrData() As Byte
        Dim oBlock As ZenveLor.CStrategyBlockBase
        Dim sNewChildBlockID As String
        Dim sLastParentID As String
        Dim sCompileErrors As String
        Dim oFailedVBAFiles() As VTVBA110.CIDE.VBAErrorMsg

        Try
            formatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()

            sLastParentID = ""
            dao = Clipboard.GetDataObject
            ' Clipboard content that is not a byte array, such as text, is ignored without any
            ' message.
            If dao.GetDataPresent("System.Byte[]") = False Then Exit Sub

            arrData = CType(dao.GetData("System.Byte[]"), Byte())
            ' The tag check runs before BinaryFormatter sees any bytes, so only arrays this
            ' process produced are deserialized.
            If IsClipboardBlockData(arrData) = False Then Exit Sub
            goMouse.Busy()

            ' The stream views the array starting after the tag. For a 532-byte array it covers
            ' offset 32 for 500 bytes, exactly the original payload.
            ms = New System.IO.MemoryStream(arrData, CLIPBOARD_TAG_LENGTH, arrData.Length - CLIPBOARD_TAG_LENGTH)
            oBlock = CType(formatter.Deserialize(ms), ZenveLor.CStrategyBlockBase)

            goProcess.ProcessMajor = TL("Copying block: %1", oBlock.Name)

            Dim oTree As CVotingTree
            ' Starts from the top parent of the selected block. When that tree's first child holds
            ' the same block UniqueID as the tree itself, that ID becomes the parent to attach to;
            ' otherwise the parent ID stays empty and only msBlockID positions the insert.
            oTree = GetTopParent(moTree.GetTreeCollection, msBlockID)
            If Not oTree Is Nothing AndAlso oTree.maoTree.Length > 0 Then
                If oTree.maoTree(0).moBlock.UniqueID = oTree.moBlock.UniqueID Then
                    'If the first child is the same block, use this as the block to attach to.
                    sLastParentID = oTree.moBlock.UniqueID
                End If
            End If
            'Add the new block to the flowchart.
            sNewChildBlockID = DragAddBlock(oBlock, msBlockID, sLastParentID)
            ' An empty ID means DragAddBlock did not add the block, for example when the ARM2
            ' prompt was declined; nothing is then saved or compiled.
            If Len(sNewChildBlockID) > 0 Then
                'Added successfully so save into the strategy path listed
                'Delete all script if necessary.
                'Save new block to strategy code.
                oBlock.DeleteSettings(msStrategyPath)
                ' Delete comes before Save so the settings stored under msStrategyPath are written
                ' fresh, and Load then reads them back with the profile and results paths.
                oBlock.SaveSettings(msStrategyPath, True)
                oBlock.LoadSettings(msStrategyPath, msProfilePath, msResultsPath, "")


                ' Compile all files to ensure everything is good.
                If VTVBA110.CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileStrategies, System.IO.Path.GetFileNameWithoutExtension(msStrategyPath), False, False, True, True, oBlock.SettingsDate, sCompileErrors) = True Then
                    ' Runs only when Compile returns True: the error text Compile filled in is
                    ' parsed into failed-file entries, and those scripts are removed from the
                    ' strategy.
                    oFailedVBAFiles = VTVBA110.CIDE.GetFailedFileVBAErrorMsg(sCompileErrors)
                    VTVBA110.CIDE.DeleteFailedScripts(oFailedVBAFiles, enumVBAScriptType.enuInvalid, System.IO.Path.GetFileNameWithoutExtension(msStrategyPath))
                End If

                ' The third argument is True when either MechanicalExits or NoOptimization is
                ' False, the same test BlockDoubleClick uses to paint the border red.
                UpdateBlockDescription(oBlock.UniqueID, oBlock.Description, oBlock.MechanicalExits = False Or oBlock.NoOptimization = False)
            End If

            goMouse.Done()
            goProcess.ProcessMajor = ""
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by paste and drag-drop. It returns the new block's ID, or "" when the user declines
    ''' the ARM2 confirmation.
    ''' </summary>
    Private Function DragAddBlock(oBlock As ZenveLor.CStrategyBlockBase, ByVal sLastChildBlockID As String, ByVal sLastParentBlockID As String) As String
        Dim oChildTree As CVotingTree
        Dim oParentTree As CVotingTree
        Dim colTree As SortedList
        Dim sBlockID As String

        Dim oResponse As MsgBoxResult

        ' The two ARM2 voting block types need an explicit Yes. No and Cancel both reset the drag
        ' state and add nothing.
        If TypeOf oBlock Is CBlockClassicARM2R2Voting Or TypeOf oBlock Is CBlockClassicARM2R3Voting Then
            oResponse = MsgBox(TL("This ARM2 block was specifically designed to work within the framework of an ARM2 Strategy.\nTo experiment with ARM2, Dalriza suggests starting with a copy one of the default ARM2 strategies, \nand modifying the copy as required.") & vbCrLf & vbCrLf & TL("Are you sure you want to add the ARM2 block to this strategy?"), CType(MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, MsgBoxStyle), TL("Adding ARM2 Block"))
            If oResponse <> MsgBoxResult.Yes Then
                ResetMove()
                Return ""
            End If
        End If

        ' The new ID is derived from the block name by NewUniqueID, so pasting the same block
        ' twice still yields two distinct tree keys.
        sBlockID = NewUniqueID(oBlock.Name)

        ' An empty flowchart, either no tree or a root without a block, makes the new block the
        ' root at level 0 and ignores both target IDs.
        If moTree Is Nothing Then
            'When this is the first block in the strategy
            moTree = New CVotingTree(oBlock, sBlockID, 0)
        ElseIf moTree.moBlock Is Nothing Then
            moTree = New CVotingTree(oBlock, sBlockID, 0)
        Else
            colTree = moTree.GetTreeCollection
            ' Either lookup may give Nothing for an empty or stale ID; InsertNewTree receives
            ' whatever was found.
            oChildTree = CType(colTree(sLastChildBlockID), CVotingTree)
            oParentTree = CType(colTree(sLastParentBlockID), CVotingTree)

            'Inserting the new block
            InsertNewTree(colTree, oBlock, sBlockID, oChildTree, oParentTree)
        End If

        ' ResetMove clears the drag state before ReInitialize rebuilds the display with the new
        ' block selected. NumBlockChanged is raised with True to report an addition.
        ResetMove()
        ReInitialize(sBlockID)
        RaiseEvent NumBlockChanged(oBlock.Name, True)
        Return sBlockID
    End Function

    'Start the block move
    Private Sub LabelMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nHalfW As Integer
            Dim nHalfH As Integer
            Dim oTextBox As System.Windows.Forms.Control
            ' Half the block size becomes the drawing offset, so the outline for a new block is
            ' centred on the cursor instead of hanging from its top-left corner.
            nHalfW = mnCurrentBlockWidth \ 2
            nHalfH = mnCurrentBlockHeight \ 2
            oTextBox = CType(sender, System.Windows.Forms.Control)

            ' Both edit permission and edit mode are required; otherwise the click does nothing.
            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub

            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub

            ' Clears the selection and repaints so that no existing block stays highlighted while
            ' a new one is dragged in.
            msBlockID = ""
            pnlFlowChart.Invalidate()

            mnOffsetX = nHalfW
            mnOffsetY = nHalfH
            ' Label coordinates are relative to the label's container, so pnlBlocks.Location is
            ' added to convert them into the same space the block handlers use.
            mnX = pnlBlocks.Location.X + oTextBox.Location.X + e.X
            mnY = pnlBlocks.Location.Y + oTextBox.Location.Y + e.Y
            mbDragging = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    'Draw the block rectangle.
    Private Sub LabelMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oTextBox As System.Windows.Forms.Control
            Dim sLastChildBlockID As String
            Dim sLastParentBlockID As String

            oTextBox = CType(sender, System.Windows.Forms.Control)
            sLastChildBlockID = ""
            sLastParentBlockID = ""

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub

            'If Not we're not dragging, don't draw rectangle
            If mbDragging = False Then Exit Sub

            'Exit the routine if left mouse button was not pressed.
            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub

            'Exit the routine if the tag is from the button block.
            If Len(CStr(oTextBox.Tag)) = 0 Then Exit Sub

            msAddProgID = CStr(oTextBox.Tag)

            goMouse.Dragging = True

            ' A rectangle drawn on the previous move is drawn again at the old coordinates before
            ' mnX/mnY change, so it is reversed before the new one is drawn.
            If mbDrawRect = True Then
                DrawReversibleRect()
            End If

            ' Remembers the previous drop target so a change of target can be detected after it is
            ' recomputed.
            sLastChildBlockID = msLastChildBlockID
            sLastParentBlockID = msLastParentBlockID

            mnX = pnlBlocks.Location.X + oTextBox.Location.X + e.X
            mnY = pnlBlocks.Location.Y + oTextBox.Location.Y + e.Y
            mbDrawRect = True

            DetermineCurrentChildParentBlocks(msLastChildBlockID, msLastParentBlockID)

            ' Fallback when the cursor is over no child or parent: first try a parent on the
            ' horizontal line. If there is none, take the vertical parent, but a final horizontal
            ' block found there becomes the child and the parent is cleared, so only one of the
            ' two is kept.
            If Len(msLastChildBlockID) = 0 And Len(msLastParentBlockID) = 0 Then
                msLastParentBlockID = DetermineFirstHorizontalParent()
                If Len(msLastParentBlockID) = 0 Then
                    msLastParentBlockID = DetermineVerticalParent()
                    msLastChildBlockID = DetermineFinalHorizontalParent()
                    If Len(msLastChildBlockID) > 0 Then
                        msLastParentBlockID = ""
                    End If
                End If
            End If

            'If the new child block ID is a different block than before, repaint the block.
            If StrComp(sLastChildBlockID, msLastChildBlockID, CompareMethod.Text) <> 0 Or StrComp(sLastParentBlockID, msLastParentBlockID, CompareMethod.Text) <> 0 Then
                pnlFlowChart.Invalidate()
                Return
            End If

            DrawReversibleRect()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub BlockClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Moving focus to the panel keeps keyboard input on the flowchart after a block is
            ' clicked.
            pnlFlowChart.Focus()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub BlockDoubleClick(sender As Object, e As EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oBlock As ZenveLor.CStrategyBlockBase
            Dim oBlockControl As ctlBlock
            Dim oResult As CVotingResultBase
            Dim oSignals As CVotingSignalsBase
            oBlockControl = CType(sender, ctlBlock)
            ' mcolStrategies is keyed by the block control's Name, which is the block's tree ID.
            oBlock = CType(mcolStrategies(oBlockControl.Name), ZenveLor.CStrategyBlockBase)

            ' The read-only path applies only outside edit mode when neither callback delegate is
            ' set. It fetches this block's signals and the results for the current symbol,
            ' country, exchange and type, then shows them through ClickVote.
            If mbEditMode = False AndAlso mdelAddParam Is Nothing AndAlso mdelAddBlock Is Nothing Then
                'Retrieve results associated with the block and call the block's ClickVote access.

                oSignals = moSignals.GetSignals(oBlock.UniqueID)
                oResult = moResult.GetResult(oBlock.UniqueID, moDP.Symbol, moDP.Country, moDP.Exchange, moDP.SymbolType)

                'Call the block's ClickVote in the readonly mode.
                oBlock.ClickVote(1, 1, "", oBlock.UniqueID, moDP, oResult, oSignals, mtAnalyzeSettings, moSymbol, moDP.Periodicity, moDP.Compression, mnRec, msStrategyPath)
            Else
                ' Opening the editor cancels any drag the first click started, so no outline or
                ' drag cursor is left behind.
                If mbDragging = True Then
                    goMouse.Dragging = False
                    mbDrawRect = False
                    mbDragging = False
                End If
                ' When a block-selection callback is attached, the block opens read-only.
                If Not mdelAddBlock Is Nothing Then
                    oBlock.BlockReadOnly = True
                End If
                If TypeOf oBlock Is CBlockClassicConfirmation Then
                    ' Confirmation blocks are told whether a higher timeframe enters them from the
                    ' left side of the tree before their editor opens.
                    CType(oBlock, CBlockClassicConfirmation).HigherTimeframesEnteringBlock = CStrategyMain.ContainsHigherTimeFrameOnLeftSide(moTree, oBlock.UniqueID)
                End If

                oBlock.EditSettingsEx("", msStrategyPath, mdelAddParam, mdelAddBlock)
                oBlockControl.lblDescription.Text = oBlock.Description

                ' After editing, a red border marks a block whose MechanicalExits or
                ' NoOptimization is False; otherwise the border is white.
                oBlockControl.fraBorder.BackColor = CType(IIf(oBlock.MechanicalExits = False Or oBlock.NoOptimization = False, Color.Red, Color.White), System.Drawing.Color)
            End If

            If Len(msBlockID) > 0 Then
                HighlightBlock(msBlockID)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only forwards the check state when mdelAddBlock is set. The block's BlockChecked flag is
    ''' updated first, then the callback gets the tree ID, name, state and edit mode.
    ''' </summary>
    Private Sub BlockCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oTextBox As ctlBlock
            Dim oBlock As ZenveLor.CStrategyBlockBase

            oTextBox = CType(sender, ctlBlock)
            oBlock = CType(mcolStrategies(oTextBox.Name), ZenveLor.CStrategyBlockBase)

            If Not mdelAddBlock Is Nothing Then
                oBlock.BlockChecked = oTextBox.Checked
                mdelAddBlock(oTextBox.Name, oBlock.Name.ToString, oTextBox.Checked, mbEditMode)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub BlockMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oTextBox As ctlBlock

            oTextBox = CType(sender, ctlBlock)

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub

            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub

            ' A drag that FalseDrag rejects, or a press that BlockMouseDown flagged as a
            ' right-click, is abandoned without touching the tree.
            If FalseDrag() = True Or mbIgnoreMouseUp = True Then
                ResetMove()
                Return
            End If

            If Len(msBlockID) > 0 Then

                Dim oResponse As MsgBoxResult = MsgBoxResult.Yes

                ' Dropping with neither a child nor a parent target leaves the block unattached,
                ' so the user is asked about deleting it. mbPaintFlowChart is turned off while the
                ' modal box is open and back on after it closes.
                If Len(msLastChildBlockID) = 0 And Len(msLastParentBlockID) = 0 Then
                    mbPaintFlowChart = False
                    oResponse = CType(MsgBox("Are you sure you want to delete this block?", MsgBoxStyle.YesNoCancel, "Delete block"), MsgBoxResult)
                    mbPaintFlowChart = True
                End If

                ' oResponse starts as Yes, so a drop onto a valid target moves the tree without
                ' asking.
                If oResponse = MsgBoxResult.Yes Then
                    Dim coTrees As SortedList
                    coTrees = moTree.GetTreeCollection()
                    MoveTree(coTrees)
                End If

                ' Runs whatever the answer was, so No and Cancel also clear the drag and rebuild
                ' the display with nothing selected.
                ResetMove()
                ReInitialize("")
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    'Start the block move
    Private Sub BlockMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nHalfW As Integer
            Dim nHalfH As Integer
            Dim oTextBox As ctlBlock
            nHalfW = mnCurrentBlockWidth \ 2
            nHalfH = mnCurrentBlockHeight \ 2
            oTextBox = CType(sender, ctlBlock)

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub

            'Erase what was drawn before, and allow for the block to be repainted (second time).  This is needed
            'to avoid an artifact in the flowchart where an extra image is seen.
            msBlockID = ""
            pnlFlowChart.Invalidate()

            'Always set the current active block.
            msBlockID = oTextBox.Name

            'Change the selected block to have the highlighted color.
            HighlightBlock(msBlockID)

            ' A right-click sets mbIgnoreMouseUp so the matching BlockMouseUp does not treat the
            ' press as a drop. A left press clears it.
            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub

            'Exit the routine if rightmouse button was pressed.
            If oTextBox.LastMouseButton = MouseButtons.Right Then
                mbIgnoreMouseUp = True
                Exit Sub
            Else
                mbIgnoreMouseUp = False
            End If

            'Reset the start child/parent block ID over with every mouse down click
            msStartChildBlockID = ""
            msStartParentBlockID = ""

            'Set the offset into the current mouse pointer for drawing
            'Set the original center x, y coordinate of the block
            mnOffsetX = e.X
            mnOffsetY = e.Y
            mnX = oTextBox.Location.X + nHalfW
            mnY = oTextBox.Location.Y + nHalfH

            'Save the original location of the block
            moBlockOrigLocation = oTextBox.Location

            'Perform initial parent/child block determinations
            DetermineInitialChildParentBlocks(msStartChildBlockID, msStartParentBlockID)

            'When not connected to anything, just find the first child top block to connect to.
            If Len(msStartChildBlockID) = 0 And Len(msStartParentBlockID) = 0 Then
                msStartChildBlockID = DetermineFirstChild(msBlockID)
            End If

            mbDragging = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    'Draw the block rectangle
    Private Sub BlockMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oTextBox As ctlBlock
            Dim sLastChildBlockID As String
            Dim sLastParentBlockID As String

            oTextBox = CType(sender, ctlBlock)

            sLastChildBlockID = ""
            sLastParentBlockID = ""

            If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub

            'If Not we're not dragging, don't draw rectangle
            If mbDragging = False Then Exit Sub

            'Exit the routine if left mouse button was not pressed.
            If e.Button <> System.Windows.Forms.MouseButtons.Left Then Exit Sub

            'Exit the routine if rightmouse button was pressed.
            If oTextBox.LastMouseButton = MouseButtons.Right Then Exit Sub

            ' This test repeats the earlier exit condition, so the body always runs when reached.
            If mbDragging Then

                If mbDrawRect = True Then
                    DrawReversibleRect()
                End If

                mbDrawRect = True
                goMouse.Dragging = True

                ' Block controls sit on pnlFlowChart, so unlike the label handlers no pnlBlocks
                ' offset is added.
                mnX = oTextBox.Location.X + e.X
                mnY = oTextBox.Location.Y + e.Y

                sLastChildBlockID = msLastChildBlockID
                sLastParentBlockID = msLastParentBlockID

                DetermineCurrentChildParentBlocks(msLastChildBlockID, msLastParentBlockID)

                ' Same target fallback as LabelMouseMove: horizontal parent first, then the
                ' vertical parent, with a final horizontal block replacing it as the child.
                If Len(msLastChildBlockID) = 0 And Len(msLastParentBlockID) = 0 Then
                    'Otherwise we're moving up or down the horizontal linestring to the left or right
                    msLastParentBlockID = DetermineFirstHorizontalParent()

                    If Len(msLastParentBlockID) = 0 Then
                        msLastParentBlockID = DetermineVerticalParent()
                        msLastChildBlockID = DetermineFinalHorizontalParent()
                        If Len(msLastChildBlockID) > 0 Then
                            msLastParentBlockID = ""
                        End If
                    End If
                End If

                'If the new child block ID is a different block than before, repaint the block.
                If StrComp(sLastChildBlockID, msLastChildBlockID, CompareMethod.Text) <> 0 Or StrComp(sLastParentBlockID, msLastParentBlockID, CompareMethod.Text) <> 0 Then
                    pnlFlowChart.Invalidate()
                Else
                    DrawReversibleRect()
                End If

            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the block control by its name, which is the block ID, and deletes the first match with
    ''' the usual confirmation. An empty ID or a name with no matching control does nothing.
    ''' </summary>
    Friend Sub DeleteBlock(ByVal sBlockID As String)
        Dim oPanelControl As System.Windows.Forms.Control
        Dim oTextBox As ctlBlock

        If Len(sBlockID) = 0 Then Exit Sub

        For Each oPanelControl In pnlFlowChart.Controls
            If oPanelControl.Name = sBlockID Then
                oTextBox = CType(oPanelControl, ctlBlock)

                DeleteBlock(oTextBox)
                Exit For
            End If
        Next oPanelControl
    End Sub

    ''' <summary>
    ''' Public entry that always asks for confirmation and logs errors; the private overload with
    ''' bSilent skips the question.
    ''' </summary>
    Friend Sub DeleteBlock(oBlock As ctlBlock)
        Dim sNativeInfo As String = String.Empty
        Try
            DeleteBlock(oBlock, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub DeleteBlock(ByVal oBlock As ctlBlock, ByVal bSilent As Boolean)
        Dim nHalfW As Integer
        Dim nHalfH As Integer
        nHalfW = mnCurrentBlockWidth \ 2
        nHalfH = mnCurrentBlockHeight \ 2
        Dim oResponse As MsgBoxResult = MsgBoxResult.Yes

        ' Edit permission and edit mode are checked before any prompt appears.
        If goSecurity.AuthorizedEditFlowchart = False Or mbEditMode = False Then Exit Sub

        'First see if the user would like to delete a block.
        'The user should be able to remove any block and connect the arrows.

        If bSilent = True Then
            oResponse = MsgBoxResult.Yes
        Else
            oResponse = CType(MsgBox("Are you sure you want to delete this block?", MsgBoxStyle.YesNoCancel, "Delete block"), MsgBoxResult)
        End If

        ' The block centre is set before DetermineInitialChildParentBlocks, matching how
        ' BlockMouseDown prepares the start IDs.
        mnX = oBlock.Location.X + nHalfW
        mnY = oBlock.Location.Y + nHalfH

        If oResponse = MsgBoxResult.Yes Then

            'Save the starting child block ID which is required for deleting and recentring
            'the movement of the children-children parent when a parent is deleted.
            DetermineInitialChildParentBlocks(msStartChildBlockID, msStartParentBlockID)

            ' A block cannot be its own child, so a start child equal to the deleted block is
            ' cleared and its tree lookup gives Nothing.
            If msStartChildBlockID = oBlock.Name Then
                msStartChildBlockID = ""
            End If

            Dim colTrees As SortedList
            Dim oTree As CVotingTree
            Dim oDeleteTree As CVotingTree
            Dim oChildTree As CVotingTree
            Dim oParentTree As CVotingTree

            colTrees = moTree.GetTreeCollection
            oDeleteTree = CType(colTrees(oBlock.Name), CVotingTree)
            oChildTree = CType(colTrees(msStartChildBlockID), CVotingTree)
            oParentTree = CType(colTrees(msStartParentBlockID), CVotingTree)

            ' A parent tree with no children is treated as no parent, so DeleteTree is not asked
            ' to reconnect through it.
            If Not oParentTree Is Nothing Then
                If oParentTree.maoTree.Length = 0 Then
                    oParentTree = Nothing
                    msStartParentBlockID = ""
                End If
            End If

            DeleteTree(colTrees, oDeleteTree, oChildTree, oParentTree)

            ResetMove()
            ReInitialize("")
            ' oDeleteTree is kept after DeleteTree so the removed block's name can be reported
            ' with False, meaning a removal.
            RaiseEvent NumBlockChanged(oDeleteTree.moBlock.Name, False)
        End If
    End Sub


    ''' <summary>
    ''' Returns Yes when saving may go ahead. Outside edit mode it returns Yes without validating or
    ''' saving timeframes.
    ''' </summary>
    Public Function SaveChanges() As MsgBoxResult
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oResponse As MsgBoxResult = MsgBoxResult.Yes
            Dim sMsg As String = ""

            If mbEditMode = True Then
                sMsg = ValidateStrategy()
                ' A non-empty ValidateStrategy message lets the user save anyway. For example,
                ' answering Cancel returns Cancel at once, so SaveTimeframes is skipped and
                ' mbDynamicOptimization keeps its old value.
                If Len(sMsg) > 0 Then
                    oResponse = CType(MsgBox(sMsg + vbCrLf + vbCrLf + TL("Would you like to save anyway?"), _
                        CType(MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, MsgBoxStyle), _
                        TL("Invalid Strategy")), MsgBoxResult)
                    If oResponse <> MsgBoxResult.Yes Then
                        Return oResponse
                    End If
                End If
                SaveTimeframes()
                mbDynamicOptimization = chkDynamicOptimization.Checked
            End If

            Return oResponse
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Sub tdbTimeFrames_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbTimeframes.BeforeColUpdate
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sDBCol As String

            sDBCol = e.Column.DataColumn.DataField

            ' The text typed in the grid is checked against the data type of the bound DataTable
            ' column; when the check fails, the column text is put back to the value it had before
            ' the edit.
            If Not VelnoMex.CGrid.ValidateGridData(e, mdtTimeFrames.Columns(sDBCol).DataType, tdbTimeframes.Columns(e.ColIndex).Text) Then
                tdbTimeframes.Columns(e.ColIndex).Text = CStr(e.OldValue)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

End Class
