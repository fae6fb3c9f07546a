#Region "Imports"

Imports VB = Microsoft.VisualBasic
Imports ZenveLor

#End Region

Partial Public Class ctlStrategyFlowChart
  Inherits ZenveLor.ctlBase

#Region "Constants"

#End Region

#Region "Fields"


  'Will be used to draw temporary 'fake' rectangle when moving blocks

  'Size and spacing for the blocks

  '2/23/12 Font display issues

#End Region

#Region "Methods"

  Private Sub InitDrawing(ByVal sUniqueID As String)
      Dim nMaxX As Integer
      Dim nMaxY As Integer
      Dim oSize As New Size(mnCurrentBlockWidth, mnCurrentBlockHeight)

      'Make sure that spacing doesn't get too wide (limits required on spacing, arrow size, line-spacing)
      If mnSpacingY > 25 Then mnSpacingY = 25
      If mnSpacingX > 25 Then mnSpacingX = 25
      If mnArrowSize > 4 Then mnArrowSize = 4
      ' These constants are caps, not defaults: smaller values are kept, including zero or
      ' negative ones.
      If mnVerticalLineOffSet > ORIG_VERT_OFFSET Then mnVerticalLineOffSet = ORIG_VERT_OFFSET
      If mnLineSpacingX > ORIG_LINE_SPACING_X Then mnLineSpacingX = ORIG_LINE_SPACING_X
      If mnLineSpacingY > ORIG_LINE_SPACING_Y Then mnLineSpacingY = ORIG_LINE_SPACING_Y


      pnlFlowChart.SuspendLayout()

      ' The measuring pass creates blocks but adds nothing to the panel or mcolStrategies; it
      ' only fills nMaxX. nMaxX must enter at 0, which its declaration guarantees.
      If moTree IsNot Nothing Then
          'pos x needs to calculated based on the size of the children blocks - first call to process tree
          'is to determine the size...then recalculate the position to start at and process the tree.
          ProcessTree(moTree, New Point(0, 0), oSize, New Point(mnCurrentBlockWidth + mnSpacingX, 0), True, nMaxX, nMaxY, sUniqueID, 0)
          ' The second pass does the real layout. Inputs sit to the left of their parent, so the
          ' first pass leaves nMaxX at the most negative X reached. Shifting the root right by
          ' -nMaxX plus the 10 px margin puts the leftmost block at X = 10. Example: width 100,
          ' spacing 25 and three levels give nMaxX = -250, so the root starts at 260.
          ProcessTree(moTree, New Point((-nMaxX) + ORIG_LINE_SPACING_Y, ORIG_LINE_SPACING_Y), oSize, New Point(mnCurrentBlockWidth + mnSpacingX, 0), False, 0, 0, sUniqueID, 0)
      End If

      pnlFlowChart.Refresh()
      pnlFlowChart.ResumeLayout()

  End Sub

  Private Sub ProcessTree(ByVal oTree As CVotingTree, ByVal oPosition As Point, ByVal oSize As Size,
                         ByVal oConnectTo As Point, ByVal bDetermineSize As Boolean, ByRef nMaxX As Integer,
                         ByRef nMaxY As Integer, ByVal sUniqueID As String, ByVal nLevel As Integer)

      Dim nNewSize As Integer
      Dim oStartPos As Point = oPosition
      Dim sBlockDesc As String = ""
      Dim i As Integer
      Dim nLeftPos As Integer
      Dim nUpPos As Integer
      Dim myBlock As ctlBlock
      Dim oPos As Point

      ' A node without a block draws nothing, and its inputs are skipped as well.
      If oTree.moBlock Is Nothing Then Exit Sub

      nMaxY = 0


      myBlock = New ctlBlock
      sBlockDesc = oTree.moBlock.Description
      If Len(sUniqueID) > 0 AndAlso oTree.moBlock.UniqueID = sUniqueID Then sBlockDesc = ""

      'FOR NEURAL NETWORK BLOCK
      If mdelAddBlock IsNot Nothing Then
          myBlock.mbUseCheckBox = True

          If moTemplateCheckedBlockTypes IsNot Nothing Then
              ' The template list applies only when auto-select is on and the strategy is
              ' enabled; otherwise the stored BlockChecked is shown.
              If mbAutoSelectChcked AndAlso mbStrategyEnabled Then

                  'AutoSelect checked type if the strategy is enabled
                  If moTemplateCheckedBlockTypes.Contains(oTree.moBlock.Name) Then
                      myBlock.Checked = True
                      oTree.moBlock.BlockChecked = True
                  Else
                      oTree.moBlock.BlockChecked = False
                  End If

              Else
                  'Check out the real value for not selected
                  myBlock.Checked = oTree.moBlock.BlockChecked
              End If

          Else
              ' Without a template list, auto-select clears every block.
              If mbAutoSelectChcked AndAlso mbStrategyEnabled Then
                  myBlock.Checked = False
                  oTree.moBlock.BlockChecked = False
              Else
                  myBlock.Checked = oTree.moBlock.BlockChecked
              End If
          End If

          myBlock.Cursor = Cursors.Hand

          ' Auto-select locks every checkbox. The disabled-type list is consulted only when it
          ' is off, comparing names case-insensitively.
          If mbAutoSelectChcked Then
              myBlock.chkType.Enabled = False
          ElseIf moDisabledBlockTypes IsNot Nothing Then

              For j As Integer = 0 To moDisabledBlockTypes.Count - 1
                  Dim s1 As String = oTree.moBlock.Name()
                  Dim s2 As String = moDisabledBlockTypes(j)
                  If StrComp(s1, s2, CompareMethod.Text) = 0 Then
                      myBlock.chkType.Enabled = False
                  End If
              Next

          End If
      End If

      ' Runs after the checkbox setup, so these block types always end with a disabled checkbox
      ' and BlockChecked False, whatever auto-select chose.
      If TypeOf oTree.moBlock Is CBlockTradeScope OrElse
         TypeOf oTree.moBlock Is CBlockClassicARM2R2Voting OrElse
         TypeOf oTree.moBlock Is CBlockClassicARM2R3Voting OrElse
         TypeOf oTree.moBlock Is CBlockNSP OrElse
         TypeOf oTree.moBlock Is CBlockNSP33 OrElse
         TypeOf oTree.moBlock Is CBlockNSP35 OrElse
         TypeOf oTree.moBlock Is CBlockNSP41 Then
        myBlock.chkType.Enabled = False
        myBlock.Checked = False
        oTree.moBlock.BlockChecked = False
      End If

      ' Editable only when no parameter delegate is set and edit mode is on. The last argument
      ' is False only when MechanicalExits and NoOptimization are both True.
      myBlock.Initialize(oTree.moBlock.UniqueID, sBlockDesc, oConnectTo, nLevel, mdelAddParam Is Nothing AndAlso mbEditMode, Not oTree.moBlock.MechanicalExits Or Not oTree.moBlock.NoOptimization)

      myBlock.Size = oSize
      myBlock.Location = oPosition 'set the X,Y coordinates of the block

      If mdelAddBlock IsNot Nothing Then
        'FOR NEURAL NETWORK BLOCK
        myBlock.chkType.Font = New Font(myBlock.Font.FontFamily, mfFontSize, FontStyle.Bold, GraphicsUnit.Point)
      Else
        myBlock.lblType.Font = New Font(myBlock.Font.FontFamily, mfFontSize, FontStyle.Bold, GraphicsUnit.Point)
      End If

      myBlock.lblDescription.Font = New Font(myBlock.Font.FontFamily, mfFontSize, FontStyle.Regular, GraphicsUnit.Point)

      'Get extreme points (Max and Min)
      If oPosition.X < nMaxX Then nMaxX = oPosition.X
      If oPosition.Y > nMaxY Then nMaxY = oPosition.Y

      ' Only the second pass adds controls and handlers; blocks from the measuring pass are
      ' never shown.
      If bDetermineSize = False Then
          pnlFlowChart.Controls.Add(myBlock)
          AddHandler myBlock.Click, AddressOf BlockClick
          AddHandler myBlock.DoubleClick, AddressOf BlockDoubleClick
          AddHandler myBlock.CheckChanged, AddressOf BlockCheckedChanged
          AddHandler myBlock.MouseUp, AddressOf BlockMouseUp
          AddHandler myBlock.MouseDown, AddressOf BlockMouseDown
          AddHandler myBlock.MouseMove, AddressOf BlockMouseMove
          AddHandler myBlock.DeleteBlock, AddressOf DeleteBlock
          AddHandler myBlock.CopyBlock, AddressOf BlockCopy
          AddHandler myBlock.PasteBlock, AddressOf BlockPaste

          ' SortedList.Add throws on a key already present. So mcolStrategies must be empty and
          ' UniqueIDs distinct before this pass; the measuring pass skips the add so it cannot
          ' collide with itself.
          mcolStrategies.Add(oTree.moBlock.UniqueID, oTree.moBlock)
      End If

      'Translate to line up with the 'From' line
      oPosition.Offset((-(myBlock.Size.Width + mnSpacingX)), 0)

      'Recursively call
      For i = 0 To oTree.maoTree.Length - 1

          'Create connection Point, X and Y offsets depend on if there are children or parents
          nLeftPos = i * mnLineSpacingX
          ' The first two inputs step down by line spacing; the third and later all share
          ' mnVerticalLineOffSet. i is also passed as nLevel, so a block's Level is its index
          ' among its parent's inputs, not its depth.
          nUpPos = IIf(i < 2, i * mnLineSpacingY, mnVerticalLineOffSet)

          ' The connection point is the parent's offset from this input, not an absolute
          ' position. Example: height 40, width 100, mnSpacingX 25, mnSpacingY 25 and no nested
          ' room give (125, 0) for input 0 and (140, -55) for input 1.
          oPos = New Point(oStartPos.X - oPosition.X + nLeftPos, oStartPos.Y - oPosition.Y + nUpPos)

          'Get how much room is needed for children
          GetVerticalSize(oTree.maoTree(i), nNewSize)

          'Process the next tree (children) recursive call
          ProcessTree(oTree.maoTree(i), oPosition, oSize, oPos, bDetermineSize, nMaxX, nMaxY, sUniqueID, i)
          ' Only the first input's nested height is added, so the second input starts below
          ' everything under the first. nNewSize is read only at i = 0, before later calls add
          ' to it.
          If i = 0 Then
              oPosition.Offset(0, myBlock.Size.Height + mnSpacingY + nNewSize)
          Else
              oPosition.Offset(0, myBlock.Size.Height + mnSpacingY)
          End If
      Next i

  End Sub

  ''' <summary>
  ''' Adds to nSize instead of setting it, so the caller must pass 0. Every input after the first,
  ''' at every depth, adds one block height plus mnSpacingY; first inputs add nothing because they
  ''' share their parent's row. Example: three leaf inputs, height 40, spacing 25 give 2 * 65 =
  ''' 130.
  ''' </summary>
  Private Sub GetVerticalSize(ByVal oTree As CVotingTree, ByRef nSize As Integer)
      'determine vertical size given height of blocks....
      Dim nBlockHeight As Integer = mnCurrentBlockHeight
      Dim nBuffer As Integer = mnSpacingY
      For i As Integer = 0 To oTree.maoTree.Length - 1
          GetVerticalSize(oTree.maoTree(i), nSize)
          If i > 0 Then
              nSize = nSize + (nBlockHeight + nBuffer)
          End If
      Next
  End Sub

  ''' <summary>
  ''' XOR drawing in screen coordinates: drawing the same outline twice erases it. Every call must
  ''' be paired with a second call at the same mnX, mnY and offsets, or the outline stays on
  ''' screen.
  ''' </summary>
  Private Sub DrawReversibleRect()

      'Will draw a rectangle (a temporary rectangle) in place while the
      'moving block (the one the user is moving) Is still moving
      Dim nX As Integer
      Dim nY As Integer
      Dim oP As Point
      Dim oP2 As Point
      Dim oP3 As Point
      Dim oP4 As Point

      'Divide by two to set right
      nY = mnCurrentBlockHeight \ 2
      nX = mnCurrentBlockWidth \ 2

      'Draw a rectangle declaring the block swill be dropped
      oP3 = pnlFlowChart.PointToScreen(New Point(mnX - mnOffsetX, mnY - mnOffsetY))
      ' PointToScreen is needed because ControlPaint.DrawReversibleLine works in screen
      ' coordinates.
      oP4 = pnlFlowChart.PointToScreen(New Point(((mnX - mnOffsetX) + mnCurrentBlockWidth), (mnY - mnOffsetY)))
      oP = pnlFlowChart.PointToScreen(New Point(mnX - mnOffsetX, ((mnY - mnOffsetY) + mnCurrentBlockHeight)))
      oP2 = pnlFlowChart.PointToScreen(New Point(((mnX - mnOffsetX) + mnCurrentBlockWidth), ((mnY - mnOffsetY) + mnCurrentBlockHeight)))

      ControlPaint.DrawReversibleLine(oP3, oP4, Color.Black)
      ControlPaint.DrawReversibleLine(oP3, oP, Color.Black)
      ControlPaint.DrawReversibleLine(oP, oP2, Color.Black)
      ControlPaint.DrawReversibleLine(oP4, oP2, Color.Black)

      'Rectangle Is drawn only when View Is the active area
      If (mnX - mnOffsetX) + nX >= pnlFlowChart.Left + pnlFlowChart.Width _
         Or (mnX - mnOffsetX) + nX <= pnlFlowChart.Left _
         Or (mnY - mnOffsetY) + nY >= pnlFlowChart.Bottom _
         Or (mnY - mnOffsetY) + nY <= pnlFlowChart.Top Then
          ' The outline is drawn either way; only the drop flag and cursor depend on where the
          ' centre lies.
          goMouse.DropSupported = False
      Else
          'Set goMouse (mouse pointer object) to indicate a drop Is supported
          goMouse.DropSupported = True
          'If in the right area, set the cursor to a 'Normal drop' icon
          Cursor.Current = moDragCursor
      End If

  End Sub

  ''' <summary>
  ''' Draws straight onto the panel through CreateGraphics, so the highlight lasts only until the
  ''' next repaint. It finds the block by control Name, which this class uses as the block ID.
  ''' </summary>
  Private Sub HighlightBlock(ByVal sBlockID As String)

      Dim oGraphics As Graphics
      Dim oPen As Pen
      Dim oRect As New Rectangle
      Dim oSize As Size
      Dim oPoint As Point

      'Look for the block you want to highlight depending
      'On the passed-in sBlockID ..
      For Each oControl As Control In pnlFlowChart.Controls
          If oControl.Name = sBlockID Then

              'Create a Line to draw a rectangle
              'Draw a rectangle slightly outside the block
              'when user clicks on a block
              oGraphics = pnlFlowChart.CreateGraphics()
              oPen = New Pen(Color.Black, 2)
              ' A 2 px pen on a rectangle 1 px outside and 2 px larger puts the border just
              ' outside the block on every side.
              oSize = New Size(mnCurrentBlockWidth + 2, mnCurrentBlockHeight + 2)
              oPoint = New Point(oControl.Location.X - 1, oControl.Location.Y - 1)

              'Added to remove flickering
              pnlFlowChart.SuspendLayout()

              oRect = New Rectangle(oPoint, oSize)
              'Draw and dispose of the rectangle and the gfx obj
              oGraphics.DrawRectangle(oPen, oRect)

              pnlFlowChart.ResumeLayout()

              oPen.Dispose()
              oGraphics.Dispose()

              Exit For

          End If
      Next

  End Sub

  ''' <summary>
  ''' With a vertical offset, draws an elbow: right from the block's middle to nPosX1, down to
  ''' nPosY, then across to nPosX2 only when Level is below 2. Later inputs stop at the shared
  ''' vertical. Without an offset, it draws one straight line.
  ''' </summary>
  Private Sub DrawConnectingLine(ByVal oBlock As ctlBlock, ByVal oGraphics As Graphics, ByVal oPen As Pen, _
                   ByVal nPosX1 As Integer, ByVal nPosX2 As Integer, ByVal nPosY As Integer)
      'Draw blocks based on a control block, not a strategy... this allows blocks to turn into strategy blocks
      'when users drag them onto the flow chart.
      With oBlock

          'In case there are extra offsets
          If .ConnectOffsetY <> 0 Then

              'Line needs to stem from control block's bottom Y coordinate userOffset * blockspacing - mnLineSpacing! 
              oGraphics.DrawLine(oPen, .Left + .Width, .Top + .Height \ 2, nPosX1, .Top + .Height \ 2)
              oGraphics.DrawLine(oPen, nPosX1, .Top + .Height \ 2, nPosX1, nPosY)

              If .Level < 2 Then
                  oGraphics.DrawLine(oPen, nPosX1, nPosY, nPosX2, nPosY)
              End If

          Else
              'ctlBlock Y offset should be just .Top + .Height\2
              oGraphics.DrawLine(oPen, .Left + .Width, .Top + .Height \ 2, nPosX2, nPosY)
          End If

      End With

  End Sub

  Private Sub DrawSignalForBlock(ByVal oBlock As ctlBlock, ByVal oGraphics As Graphics)

      Dim arrows(2) As PointF
      Dim nOffset As Integer = 2
      Dim oBrush As New SolidBrush(Color.Black)
      Dim nSize As Integer

      'Make arrows smaller for smaller zoom-in level
      nSize = (mnZoomInCount * 2 + 5) - mnZoomInCount

      With oBlock

          'Offset the x, y coordinates
          arrows(0).X = .Left + .Width + nOffset
          arrows(1).X = (.Left + .Width + nOffset) + CInt(nSize / 2)
          arrows(2).X = (.Left + .Width + nOffset) + nSize

          'Draw green arrows if they exist
          If .FirstSignal = enuSignals.enuSignalsLong Or .SecondSignal = enuSignals.enuSignalsLong Then
              arrows(0).Y = (.Top + .Height \ 2) - nOffset
              arrows(1).Y = ((.Top + .Height \ 2) - nOffset) - nSize
              arrows(2).Y = (.Top + .Height \ 2) - nOffset
              oBrush.Color = Color.Green
              oGraphics.FillPolygon(oBrush, arrows)

          End If

          'Draw red arrows if they do exist
          If .FirstSignal = enuSignals.enuSignalsShort Or .SecondSignal = enuSignals.enuSignalsShort Then
              arrows(0).Y = (.Top + .Height \ 2) + nOffset
              arrows(1).Y = ((.Top + .Height \ 2) + nOffset) + nSize
              arrows(2).Y = (.Top + .Height \ 2) + nOffset
              oBrush.Color = Color.Red 'Red
              oGraphics.FillPolygon(oBrush, arrows)
          End If

      End With

      oBrush.Dispose()

  End Sub

  ''' ***************************************************************
  ''' * Comments: Draws the connection from the parent to the child
  ''' ***************************************************************
  Private Sub DrawChildBlockConnection(ByRef oBlock As ctlBlock, ByRef oGraphics As Graphics, ByRef oPen As Pen)
      If ValidChildConnection() = False Then Exit Sub

      With oBlock
          oPen = New Pen(Color.Black, 2)
          ' A parent connector spans the whole gap to the right. The 10 x 10 box is centred on
          ' the gap's midpoint, hence the -5 on both axes.
          If Len(msLastParentBlockID) > 0 Or moTree.moBlock.UniqueID = oBlock.Name Then
              'Use a parent connector
              DrawLineAndRectangle(oGraphics, oPen, .Left + .Width, .Top + .Height \ 2, .Left + .Width + mnSpacingX, .Top + .Height \ 2, _
                                 .Left + .Width + mnSpacingX \ 2 - 5, .Top + .Height \ 2 - 5, ORIG_LINE_SPACING_Y, ORIG_LINE_SPACING_Y)

          Else

              'Just a normal rectangle for a child connnection!
              DrawLineAndRectangle(oGraphics, oPen, .Left + .Width, .Top + .Height \ 2, .Left + .Width + mnSpacingX \ 2, .Top + .Height \ 2, _
                                 .Left + .Width + mnSpacingX \ 2 - 5, .Top + .Height \ 2 - 5, ORIG_LINE_SPACING_Y, ORIG_LINE_SPACING_Y)

              'Draw child line
              oGraphics.DrawLine(oPen, .Left + .Width + mnSpacingX \ 2, .Top + .Height \ 2, _
                                               .Left + .Width + mnSpacingX \ 2, .Top + .Height \ 2 - mnSpacingY \ 2)

            End If


      End With
  End Sub

  ''' ***************************************************************
  ''' * Comments: Draws the connection from the child to the parent
  ''' ***************************************************************
  Private Sub DrawParentBlockConnection(ByRef oBlock As ctlBlock, ByRef oGraphics As Graphics, ByRef oPen As Pen)
      Dim nConnectionCounter As Integer
      Dim nX As Integer
      Dim nX2 As Integer
      Dim nY As Integer
      Dim nY2 As Integer

      With oBlock

          If Len(msLastChildBlockID) = 0 Then
              'Strategies can only have parents connected directly from or to nodes
              ' not parent to parent connections
              If ValidParentConnection() = False Then Exit Sub

              oPen = New Pen(Color.Black, 2)
              ' When this block is the vertical parent the connector goes below it. Otherwise it
              ' goes on the left, with its box centred half a gap left of the block.
              If DetermineVerticalParent() = .Name Then

                  'Determine Parent X and Y
                  nConnectionCounter = GetNumConnections(.Name)

                  'This block has no parents connected
                  If nConnectionCounter < 1 Then
                      ' No connection yet: the counter is 0, or -1 for an empty maoTree. The
                      ' line starts inside the block and steps left by half the gap. Example:
                      ' spacing 25 and line spacing 10 give .Bottom - 20.
                      nX = .Left
                      nX2 = .Left - mnSpacingX \ 2
                      nY = (.Bottom - mnSpacingY) + mnLineSpacingY \ 2
                      nY2 = .Bottom + mnSpacingY
                      'This block has one parent connected
                  Else
                      nX = .Left
                      nX2 = .Left
                      nY = .Bottom
                      nY2 = .Bottom + mnSpacingY
                  End If

                  ' Each further connection moves the box right by mnLineSpacingY - 2, plus 2
                  ' px. Example: line spacing 10 and three connections give +18 in X and +16 in
                  ' Y. With a line spacing of at least 2, nY starts at .Bottom and only grows
                  ' here, so the clamp below sets it back to .Bottom.
                  If nConnectionCounter > 0 Then
                      nX = nX + ((nConnectionCounter - 1) * (mnLineSpacingY - 2)) + 2
                      nX2 = nX2 + ((nConnectionCounter - 1) * (mnLineSpacingY - 2)) + 2
                      nY = nY + ((nConnectionCounter - 1) * (mnLineSpacingY - 2))
                      nY2 = nY2 + ((nConnectionCounter - 1) * (mnLineSpacingY - 2))
                  End If

                  'Y position should be bottom of the block - not bottom - spacingY!!
                  If nY > .Bottom Then nY = .Bottom

                  'First parent has longer line
                  If nConnectionCounter < 1 Then oGraphics.DrawLine(oPen, nX, nY, nX2, nY)

                  ' The box hangs below the end of the vertical line, centred on nX2.
                  DrawLineAndRectangle(oGraphics, oPen, nX2, nY, nX2, nY2, nX2 - 5, nY2, ORIG_LINE_SPACING_Y, ORIG_LINE_SPACING_Y)

              Else

                  'We need a little more room to convert a block to the strategy block
                  DrawLineAndRectangle(oGraphics, oPen, .Left, .Top + .Height \ 2, .Left - mnSpacingX \ 2 + 5, .Top + .Height \ 2, _
                                     .Left - mnSpacingX \ 2 - 5, .Top + .Height \ 2 - 5, ORIG_LINE_SPACING_Y, ORIG_LINE_SPACING_Y)

              End If

          End If

      End With

  End Sub

  Private Sub DrawLineAndRectangle(ByRef oGraphics As Graphics, ByRef oPen As Pen, _
                                  ByVal nLineX1 As Integer, ByVal nLineY1 As Integer, _
                                  ByVal nLineX2 As Integer, ByVal nLineY2 As Integer, _
                                  ByVal nRectX As Integer, ByVal nRectY As Integer, _
                                  ByVal nRectWidth As Integer, ByVal nRectHeight As Integer)

      oGraphics.DrawLine(oPen, nLineX1, nLineY1, nLineX2, nLineY2)
      oGraphics.DrawRectangle(oPen, New Rectangle(nRectX, nRectY, nRectWidth, nRectHeight))

  End Sub

  ''' <summary>
  ''' Returns True when no block is being dragged. Otherwise msBlockID must be a key in the tree
  ''' collection: a missing key gives Nothing and the maoTree access fails.
  ''' </summary>
  Private Function ValidChildConnection() As Boolean
      Dim colTree As SortedList
      Dim oTree As CVotingTree

      If Len(msBlockID) > 0 Then

          ' Case-insensitive. Rejects a target that is the dragged block itself.
          If StrComp(msBlockID, msLastChildBlockID, CompareMethod.Text) = 0 Or _
              StrComp(msBlockID, msLastParentBlockID, CompareMethod.Text) = 0 Then
              Return False
          End If

          'Determine if a tree exists for this block and
          'that it is not for a block that already has parents
          colTree = moTree.GetTreeCollection()
          oTree = colTree.Item(msBlockID)
          ' Only a block with more than one maoTree entry is searched.
          If oTree.maoTree.Length > 1 Then
              'If block has parents, see if one of the top
              'parents (last parent voted for this strategy computation)
              If ExistsInTree(oTree, msLastChildBlockID, True) = True Then
                  Return False
              End If
          End If
      End If

      'This connection is allowed (child)
      Return True

  End Function

  Private Function ValidParentConnection() As Boolean
      Dim colTree As SortedList
      Dim oTree As CVotingTree

      If Len(msBlockID) > 0 Then

          ' Uses = rather than StrComp in text mode, so the case rule follows the file's Option
          ' Compare. Unlike the child check, the last child ID isn't compared.
          If msBlockID = msLastParentBlockID Then
              Return False
          End If

          'Determine if a tree exists for this block and
          'that it is not for a block that already has parents
          colTree = moTree.GetTreeCollection()
          oTree = colTree.Item(msBlockID)
          If oTree.maoTree.Length > 1 Then
              'If block has parents, see if one of the top
              'parents (last parent voted for this strategy computation)
              If ExistsInTree(oTree, msLastParentBlockID, True) = True Then
                  Return False
              End If
          End If
      End If

      'This connection Is allowed (parent)
      Return True
  End Function

  ''' <summary>
  ''' Example: ConnectOffsetX 140, Width 100, Left 200, mnSpacingX 25 give nOffsetX 40, nPosX1 320
  ''' (midway) and nPosX2 325 for Level below 2, else 340. nOffsetX is Single, so the halving
  ''' keeps .5 and CInt rounds it to even.
  ''' </summary>
  Private Sub SetOffsets(ByVal oBlock As ctlBlock, ByRef nPosX1 As Integer, ByRef nPosX2 As Integer, ByRef nPosY As Integer)
      Dim nOffsetX As Single
      Dim nOffsetY As Single

      With oBlock
          nOffsetX = .ConnectOffsetX - .Width
          nOffsetY = .ConnectOffsetY
          nPosX1 = (CInt(.Left + .Width + nOffsetX / 2))
          If .Level < 2 Then
              nPosX2 = .Left + .Width + mnSpacingX
          Else
              nPosX2 = (CInt(.Left + .Width + nOffsetX))
          End If

          nPosY = CInt(.Top + (.Height \ 2) + nOffsetY)

      End With

  End Sub

  ''' <summary>
  ''' Returns 0 when moTree is Nothing or the ID isn't a key (SortedList's Item gives Nothing for
  ''' a missing key), and -1 for an empty maoTree.
  ''' </summary>
  Private Function GetNumConnections(ByVal sUniqueID As String) As Integer
      Dim colTree As SortedList
      Dim oTree As CVotingTree

      If moTree Is Nothing Then Exit Function

      'Determine if a tree exists for this block and
      'that it is not for a block that already has parents
      colTree = moTree.GetTreeCollection()
      oTree = colTree.Item(sUniqueID)
      If oTree IsNot Nothing Then
          Return oTree.maoTree.Length - 1
      End If

  End Function

  ''' *****************************************************************
  ''' * Procedure:     ResetMove
  ''' * Description:   Reset some variables and 
  ''' *                the goMouse icon (cursor changes on mousedown ..)
  ''' *****************************************************************
  Private Sub ResetMove()

      ' This must run before the offsets are zeroed below, because the erasing XOR pass has to
      ' hit the same pixels as the one that drew the outline.
      If mbDrawRect = True Then
          DrawReversibleRect()
      End If

      msAddProgID = ""
      msStartChildBlockID = ""
      msStartParentBlockID = ""
      msLastParentBlockID = ""
      msLastChildBlockID = ""
      'Reset for next move
      mnOffsetX = 0
      mnOffsetY = 0
      goMouse.Dragging = False
      goMouse.Reset()
      mbDrawRect = False
      mbDragging = False

  End Sub

  ''' *****************************************************************
  ''' * Description:   Figure out what block (as the mouse Is moving 
  ''' *                (during ondrag/dragenter...)) is closest to the 
  ''' *                previous connection for either a parent or child
  ''' *****************************************************************
  Private Sub DetermineInitialChildParentBlocks(ByRef sChildBlockID As String, ByRef sParentBlockID As String)
      ' Each matching control overwrites the result, so the last match in Controls order wins.
      ' The child test needs a right edge left of nOffset, the Left of a parent matched earlier
      ' in the same loop. While nOffset is still 0, no block at non-negative X can qualify.
      Dim nStartX As Integer
      Dim nStartY As Integer
      Dim i As Integer
      Dim oControl As Control
      Dim nOffset As Integer

      'Divide by two to set right
      nStartY = mnCurrentBlockHeight \ 2
      nStartX = mnCurrentBlockWidth \ 2

      sChildBlockID = ""
      sParentBlockID = ""

      'Loop around the list of block controls
      '(pnlFlowChart is the "panel" in which ctlBlocks
      'are dragged around by end user)
      For i = 0 To pnlFlowChart.Controls.Count - 1
          oControl = pnlFlowChart.Controls.Item(i)
          If TypeOf oControl Is ctlBlock Then

              '1) middle of moving block is in the Y range of a block (control)
              '2) the Left corner of current block control is to the left
              '   of the middle of the moving block
              'Then make that block control a PARENT block
              If mnY - mnOffsetY + nStartY <= oControl.Bottom + mnSpacingY \ 2 And _
                 mnY - mnOffsetY + nStartY >= oControl.Top - mnSpacingY \ 2 And _
                 oControl.Left + nStartX > mnX Then
                  nOffset = oControl.Left
                  sParentBlockID = oControl.Name

              End If

              '1) middle of moving block is in the Y range of a block (control)
              '2) the left corner of current block control + its width is to the left
              '   of the middle of the moving block
              'Then make that block control a CHILD block
              If mnY - mnOffsetY + nStartY <= oControl.Bottom + mnSpacingY \ 2 And _
                 mnY - mnOffsetY + nStartY >= oControl.Top - mnSpacingY \ 2 And _
                 oControl.Left + oControl.Width + mnSpacingX >= mnX - nStartX And _
                 oControl.Left + oControl.Width < nOffset Then
                  sChildBlockID = oControl.Name
              End If

          End If

      Next

  End Sub
  ''' *****************************************************************
  ''' * Description:   Figure out what block (as the mouse Is moving 
  ''' *                (during ondrag/dragenter...)) is closest to 
  ''' *                the "new" connection for either a parent or child
  ''' *****************************************************************
  Private Sub DetermineCurrentChildParentBlocks(ByRef sChildBlockID As String, ByRef sParentBlockID As String)
      Dim nStartX As Integer
      Dim nStartY As Integer
      Dim i As Integer
      Dim oControl As Control
      Dim nOffset As Integer

      'Start determining child parent blocks

      'Divide by two to set right
      nStartY = mnCurrentBlockHeight \ 2
      nStartX = mnCurrentBlockWidth \ 2

      ' Both IDs stay empty when the moving block's centre lies outside the panel bounds.
      sChildBlockID = ""
      sParentBlockID = ""

      'make sure you are in bounds
      If mnX - mnOffsetX + nStartX <= pnlFlowChart.Left _
        Or mnX - mnOffsetX + nStartX >= pnlFlowChart.Left + pnlFlowChart.Width _
        Or mnY - mnOffsetY + nStartY >= pnlFlowChart.Bottom _
        Or mnY - mnOffsetY + nStartY <= pnlFlowChart.Top Then

          'Out of bounds: Don't search for blocks
          Exit Sub
      End If

      'Loop around the list of block controls
      '(pnlFlowChart is the "panel" in which ctlBlocks
      'are dragged around by end user)
      For i = 0 To pnlFlowChart.Controls.Count - 1
          oControl = pnlFlowChart.Controls.Item(i)
          If TypeOf oControl Is ctlBlock Then

              '1) middle of moving block is in the Y range of a block (control)
              '2) the Left corner of current block control is to the left
              '   of the middle of the moving block
              'Then make that block control a PARENT block
              If mnY - mnOffsetY + nStartY <= oControl.Bottom + mnSpacingY \ 2 And _
                 mnY - mnOffsetY + nStartY >= oControl.Top - mnSpacingY \ 2 And _
                 oControl.Left + nStartX >= mnX - mnOffsetX + nStartX And _
                 oControl.Left - (mnSpacingX + nStartX) <= mnX - mnOffsetX + nStartX Then
                  ' The parent's Left must lie between the moving block's Left and its right
                  ' edge plus mnSpacingX. Example: width 100, spacing 25, moving Left 200 accept
                  ' Left from 200 to 325.
                  nOffset = oControl.Left
                  sParentBlockID = oControl.Name

              End If

              '1) middle of moving block is in the Y range of a block (control)
              '2) the left corner of current block control + its width is to the left
              '   of the middle of the moving block
              'Then make that block control a CHILD block
              If mnY - mnOffsetY + nStartY <= oControl.Bottom + mnSpacingY \ 2 And _
                 mnY - mnOffsetY + nStartY >= oControl.Top - mnSpacingY \ 2 And _
                 oControl.Left + oControl.Width + (mnSpacingX + nStartX) >= mnX - mnOffsetX + nStartX And _
                 oControl.Left + oControl.Width < nOffset Then
                  ' A child's right edge must be at or beyond the moving Left minus mnSpacingX,
                  ' and left of nOffset.
                  sChildBlockID = oControl.Name
              End If

          End If

      Next

  End Sub

  ''' *****************************************************************
  ''' * Description:   Figure out what block (as the mouse Is moving 
  ''' *                (during ondrag/dragenter...)) is closest to 
  ''' *                the new current horizontal parent
  ''' *****************************************************************
  Private Function DetermineFirstHorizontalParent() As String
      ' Only the left bound is checked. nOffset keeps the Left of the first control that
      ' matched; later matches don't move it.
      Dim nStartX As Integer
      Dim nStartY As Integer
      Dim i As Integer
      Dim sHorizontalParent As String
      Dim sVertParentLeft As String = ""
      Dim sVertParentRight As String = ""
      Dim oControl As Control
      Dim nOffset As Integer
      Dim nNewLeftPos As Integer
      Dim nNewRightPos As Integer

      'Init at first vertical parent
      'Divide by two to set right
      nStartY = mnCurrentBlockHeight \ 2
      nStartX = mnCurrentBlockWidth \ 2

      sHorizontalParent = ""

      'Make sure you are in bounds or return
      'an empty block ID
      If mnX - mnOffsetX + nStartX <= pnlFlowChart.Left Then Return ""

      'Loop around the list of block controls
      '(pnlFlowChart is the "panel" in which ctlBlocks
      'are dragged around by end user)
      For i = 0 To pnlFlowChart.Controls.Count - 1
          oControl = pnlFlowChart.Controls.Item(i)
          If TypeOf oControl Is ctlBlock Then

              '1) Mid-Point of moving block is in the Y range of a block (control) & that control's mid-point are the same
              '2) the Left corner of current block control is to the LEFT OF
              '   of the Left corner of the moving block
              If mnY - mnOffsetY + nStartY <= oControl.Bottom + mnSpacingY \ 2 And _
                 mnY - mnOffsetY + nStartY >= oControl.Top - mnSpacingY \ 2 And _
                  oControl.Left - mnSpacingY \ 2 > mnX - mnOffsetX + nStartX Then

                  'Then make that block control a PARENT block
                  If nOffset = 0 Then nOffset = oControl.Left
                  ' A later match replaces the result when its Left is at or left of that first
                  ' match's Left.
                  If oControl.Left <= nOffset Then
                      sHorizontalParent = oControl.Name
                  End If
              End If

          End If

      Next

      'If one exists, see if there is also a left or right vertical parent
      'If so, if the first horizontal parent is to the left of the left vertical parent
      'reset the new horizontal parent to "None"
      If Len(sHorizontalParent) > 0 Then
          'Determine both the closest parents to the right and left
          'First determine left vertical parent
          sVertParentLeft = GetLeftVerticalParent(nNewLeftPos)
          'Determine both the closest parents to the right and left
          'Then determine right vertical parent
          sVertParentRight = GetRightVerticalParent(nNewRightPos)

          If Len(sVertParentLeft) > 0 Or Len(sVertParentRight) > 0 Then
              ' Clears the result when a vertical parent exists and the moving Left is a full
              ' gap or more left of nOffset.
              If mnX - mnOffsetX <= nOffset - mnSpacingX Then
                  sHorizontalParent = ""
              End If
          End If
      End If

      Return sHorizontalParent 'Initially...

  End Function

  ''' *****************************************************************
  ''' * Description:   Figure out what block (as the mouse Is moving 
  ''' *                (during ondrag/dragenter...)) is closest to 
  ''' *                the new current horizontal child
  ''' *****************************************************************
  Private Function DetermineFinalHorizontalParent() As String

      Dim nStartX As Integer
      Dim nStartY As Integer
      Dim i As Integer
      Dim sVertParentLeft As String = ""
      Dim sVertParentRight As String = ""
      Dim oControl As Control
      Dim nOffset As Integer
      Dim nTempOffset As Integer
      Dim nTempX As Integer
      Dim nNewLeftPos As Integer
      Dim nNewRightPos As Integer

      Dim sHorizontalParent As String


      'Init at first vertical parent
      'Divide by two to set right
      nStartY = mnCurrentBlockHeight \ 2
      nStartX = mnCurrentBlockWidth \ 2

      ' Only the right bound is checked.
      sHorizontalParent = ""

      'Make sure you are in bounds or return
      'an empty block ID
      If mnX - mnOffsetX + nStartX >= pnlFlowChart.Left + pnlFlowChart.Width Then Return ""

      'Loop around the list of block controls
      '(pnlFlowChart is the "panel" in which ctlBlocks
      'are dragged around by end user)
      For i = 0 To pnlFlowChart.Controls.Count - 1
          oControl = pnlFlowChart.Controls.Item(i)
          If TypeOf oControl Is ctlBlock Then

              '1) middle of moving block is in the Y range of a block (control) & that control's mid-point are the same
              '2) the Left corner of moving block control + its width is greater than any previous Left corner + width
              If mnY - mnOffsetY + nStartY <= oControl.Bottom + mnSpacingY \ 2 And _
                 mnY - mnOffsetY + nStartY >= oControl.Top - mnSpacingY \ 2 And _
                 oControl.Left + oControl.Width > nTempOffset Then

                  ' nTempOffset only grows, so a control whose right edge isn't beyond the
                  ' largest seen so far in Controls order is skipped.
                  nTempOffset = oControl.Left + oControl.Width
                  nTempX = nTempOffset - nStartX

                  '3) If the cursor is to the right of the left x-pos of the object,
                  'Then make that block control a PARENT block CANDIDATE.
                  'Each block overwrite the LEFT X coordinate variable so
                  'the LAST block will have what's considered the parent
                  If nTempX < mnX - mnOffsetX + nStartX Then
                      ' The control qualifies when its right edge is left of the moving block's
                      ' right edge, for an even block width.
                      sHorizontalParent = oControl.Name
                      nOffset = oControl.Left + oControl.Width
                  End If

              End If

          End If

      Next

      'If one exists, see if there is also a left or right vertical parent
      'If so, if the first horizontal parent is to the right of the 
      'left or right vertical parent reset the new horizontal parent to "None"
      If Len(sHorizontalParent) > 0 Then
          'Determine both the closest parents to the right and left
          'First determine left vertical parent
          sVertParentLeft = GetLeftVerticalParent(nNewLeftPos)
          'Determine both the closest parents to the right and left
          'Then determine right vertical parent
          sVertParentRight = GetRightVerticalParent(nNewRightPos)

          If Len(sVertParentLeft) > 0 Or Len(sVertParentRight) > 0 Then
              ' Clears the result when a vertical parent exists and the moving Left is a full
              ' gap or more right of the candidate's right edge.
              If mnX - mnOffsetX >= nOffset + mnSpacingX Then
                  sHorizontalParent = ""
              End If
          End If
      End If

      Return sHorizontalParent 'Finally...

  End Function

  ''' *****************************************************************
  ''' * Description:   Figure out what block (as the mouse Is moving 
  ''' *                (during ondrag/dragenter...)) is closest to the
  ''' *                new current vertical parent
  ''' *****************************************************************
  Private Function DetermineVerticalParent() As String

      'Parameters returned for ...LeftVerticalParent functions
      Dim nNewLeftPos As Integer
      Dim nNewRightPos As Integer

      Dim nStartX As Integer
      Dim nStartY As Integer
      Dim sVerticalParent As String
      Dim sVertParentRight As String
      Dim sVertParentLeft As String

      sVerticalParent = ""
      sVertParentRight = ""
      sVertParentLeft = ""

      'Divide by two to set right
      nStartY = mnCurrentBlockHeight \ 2
      nStartX = mnCurrentBlockWidth \ 2


      '1) If the moving block is off to right within the view port
      '2) If the moving block is off to the left within the view port
      '3) If the moving block is beyond the lowest y block 
      '4) If the moving block is beyond the highest y block 
      'Then empty the vertical parent string

      If mnX - mnOffsetX + nStartX >= pnlFlowChart.Left + pnlFlowChart.Width _
         Or mnX - mnOffsetX + nStartX <= pnlFlowChart.Left _
         Or mnY - mnOffsetY + nStartY >= pnlFlowChart.Bottom _
         Or mnY - mnOffsetY + nStartY <= pnlFlowChart.Top Then
          Return ""
      End If

      'Now that there is no longer a restriction between the active 
      'area of the View (pnlFlowChart is the view panel), find the 
      'closest blocks and make those two blocks the left and right
      'vertical parents


      sVertParentLeft = GetLeftVerticalParent(nNewLeftPos)
      sVertParentRight = GetRightVerticalParent(nNewRightPos)

      ' Equal IDs include both empty, which returns empty. With both present, distances run from
      ' the moving centre to each returned position, and a tie goes to the right.
      If sVertParentLeft = sVertParentRight Then
          'The two left and right vertical parents are the same
          sVerticalParent = sVertParentLeft
      ElseIf Len(sVertParentLeft) > 0 And Len(sVertParentRight) = 0 Then
          'The left and right vertical parents are not the same
          'If there is a left parent and no right parent,
          'then the left parent becomes the new vertical parent
          sVerticalParent = sVertParentLeft
      ElseIf Len(sVertParentLeft) = 0 And Len(sVertParentRight) > 0 Then
          'The left and right vertical parents are not the same
          'If there is no left parent and a right parent,
          'then the right parent becomes the new vertical parent
          sVerticalParent = sVertParentRight
      ElseIf mnX - mnOffsetX + nStartX - nNewLeftPos < _
             nNewRightPos - (mnX - mnOffsetX + nStartX) Then
          'If there are left and right parents, then determine
          'the closest parent based on the distance from the moving block
          'whatever parent is closer becomes the new vertical parent
          sVerticalParent = sVertParentLeft
      Else
          'The left and right vertical parents are not the same
          'whatever parent is closer becomes the new vertical parent
          sVerticalParent = sVertParentRight

      End If
      Return sVerticalParent

  End Function

  ''' *****************************************************************
  ''' * Description:   Figure out what block (as the mouse Is moving 
  ''' *                (during ondrag/dragenter...)) is closest to 
  ''' *                the last vertical parent to its Left of mouse pos.
  ''' *****************************************************************
  Private Function GetLeftVerticalParent(ByRef nLeftPos As Integer) As String

      ' moTree must be set, and every ctlBlock's Name must be a key in the tree collection; a
      ' missing key yields Nothing and the moBlock access fails. nLeftPos is written only on a
      ' match, so when nothing is found callers keep their own value (0 in this class).
      Dim nStartX As Integer
      Dim nStartY As Integer
      Dim nDistanceLeft As Integer
      Dim colTree As SortedList
      Dim i As Integer
      Dim oControl As Control
      Dim oTree As CVotingTree
      Dim sVertParentLeft As String

      sVertParentLeft = ""

      'Divide by two to set right
      nStartY = mnCurrentBlockHeight \ 2
      nStartX = mnCurrentBlockWidth \ 2

      'Find closest (distance) left/right vertical parents
      'Init variables
      colTree = moTree.GetTreeCollection

      '2) loop through all "tall" tree blocks (block & sub blocks)
      'looking for closest vertical parent to the
      'left of the mid-x position of the moving block. 
      'Loop around the list of block controls
      '(pnlFlowChart is the "panel" in which ctlBlocks
      'are dragged around by end user)
      For i = 0 To pnlFlowChart.Controls.Count - 1
          oControl = pnlFlowChart.Controls.Item(i)
          If TypeOf oControl Is ctlBlock Then

              '1) middle of moving block is in the Y range of a block (control)
              'Then make that block control a PARENT block CANDIDATE
              If mnY - mnOffsetY + nStartY > oControl.Bottom And _
                 oControl.Left - mnSpacingX \ 2 < mnX - mnOffsetX + nStartX Then

                  ' Candidates lie above the moving centre, which must be below their Bottom
                  ' with no band. Their Left minus half a gap must be left of the centre. Only
                  ' horizontal distance is compared.
                  oTree = colTree.Item(oControl.Name)

                  ' Blocks that don't accept multiple connections are never vertical parents.
                  If oTree.moBlock.AcceptsMultipleConnections Then
                      'Determine how far the parent is to the left of the middle of
                      'the moving block (based on the X pos and the moving block size)
                      'Then compare the distance to the left with any previous L-shaped
                      'distance left computed... IF SMALLER Left distance: 
                      'Then make that block control a new left vertical parent.
                      If nDistanceLeft = 0 Then nDistanceLeft = mnX - mnOffsetX + nStartX - oControl.Left

                      'Just use the shortest distance between sides and bottom of block
                      If mnX - mnOffsetX + nStartX - oControl.Left <= nDistanceLeft Then
                          ' Example: Left 400 and spacing 25 give nLeftPos 388, since 25 \ 2 =
                          ' 12.
                          sVertParentLeft = oControl.Name
                          nDistanceLeft = mnX - mnOffsetX + nStartX - oControl.Left

                          'includes backwards arrow for 5px depended on spacingx/2
                          nLeftPos = oControl.Left - mnSpacingX \ 2

                      End If
                  End If
              End If

          End If
      Next

      Return sVertParentLeft

  End Function

#End Region

End Class
