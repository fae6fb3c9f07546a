' Keeps the color chart rule grid (tdbPanes, backed by mdtPanes) in step with rule events raised
' by the chart template moTemplate, draws that grid's cells itself, and inserts criteria library
' formulas as new rules. It also runs the Trades tab, copying its checkboxes into moTemplate and
' managing the stops grid. Deleting a rule is a two-step path: the button handler only asks
' moTemplate.ColorChart to delete, and the row removal and renumbering happen when the
' ColorChartRuleDeleted event comes back. Each event handler wraps its body in a Try whose filter
' collects native exception details into sError before LogError records them.
#Region "Imports"
Imports System.Windows.Forms
Imports System
Imports System.Data
Imports System.ComponentModel
Imports System.Drawing
Imports VelnoMex.modDBUtils
Imports VelnoMex.modGridUtils
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports VTVotingEngine110.CScanSettingsClass
Imports VTVotingEngine110.modSDK
Imports VTPatternEngine110
Imports VTVBA110.modVBATranslators
Imports ZenveLor.modLocalize
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110.CVotingEngineLib
Imports VTVBA110.modVBASheet
#End Region

Partial Friend Class frmChartOptions
    Inherits frmBase

#Region " ChartTemplate Control Declarations "
#End Region

#Region " Property Declarations "

#End Region

#Region " Private Event Handlers "

   ''' <summary>
   ''' Swaps the Criteria Rule, Color and Symbol values of two rows in the same chart zone and area:
   ''' the row whose Priority equals the area's value at nRuleIndex and the row matching
   ''' nNewRuleIndex. Priority itself is left alone, so each row keeps its place and number and only
   ''' the rule content changes places.
   ''' </summary>
   Private Sub moTemplate_ColorChartPriorityChanged(ByVal oChartTemplate As CChartTemplate, _
                                                    ByVal nPaneIndex As Integer, _
                                                    ByVal nAreaIndex As Integer, _
                                                    ByVal nRuleIndex As Integer, _
                                                    ByVal nNewRuleIndex As Integer) Handles moTemplate.ColorChartPriorityChanged
      Dim sError As String = String.Empty

      Try

         Dim oOldPane As CColorPane
         Dim oOldArea As CColorPaneArea
         Dim oRow As DataRow
         Dim oOldRow As DataRow
         Dim oNewRow As DataRow
         Dim sNewCriteriaRule As String
         Dim sNewSymbol As String
         Dim sNewColor As String

         ' The pane and area supply the chart zone and area name that both row matches must share.
         oOldPane = oChartTemplate.ColorChart(nPaneIndex)
         oOldArea = oOldPane(nAreaIndex)

         ' Both rows are found in a single pass, and the swap runs as soon as both are known. If
         ' either row is never matched, nothing changes. If both indexes give the same priority,
         ' the same row matches twice and the swap leaves it unchanged.
         For Each oRow In mdtPanes.Rows
            If CType(oRow("Chart Zone"), Integer) = oOldPane.ChartZone And _
               CType(ScreenForNull(oRow("Area"), ""), String) = oOldArea.Area And _
               CType(ScreenForNull(oRow("Priority"), 0), Integer) = oOldArea(nRuleIndex) Then
               oOldRow = oRow
            End If

            If CType(oRow("Chart Zone"), Integer) = oOldPane.ChartZone And _
               CType(ScreenForNull(oRow("Area"), ""), String) = oOldArea.Area And _
               CType(ScreenForNull(oRow("Priority"), 0), Integer) = oOldArea(nNewRuleIndex) Then
               oNewRow = oRow
            End If

            If (Not oOldRow Is Nothing) AndAlso (Not oNewRow Is Nothing) Then
               ' The new row's values are saved before it is overwritten, so they can then be
               ' written into the old row, making a full three-value swap.
               sNewColor = oNewRow("Color")
               sNewCriteriaRule = oNewRow("Criteria Rule")
               sNewSymbol = oNewRow("Symbol")

               oNewRow("Criteria Rule") = oOldRow("Criteria Rule")
               oNewRow("Color") = oOldRow("Color")
               oNewRow("Symbol") = oOldRow("Symbol")

               oOldRow("Criteria Rule") = sNewCriteriaRule
               oOldRow("Color") = sNewColor
               oOldRow("Symbol") = sNewSymbol

               Exit For
            End If
         Next

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' Removes the grid row of the deleted rule and moves up every later rule in the same zone and
   ''' area, so the priorities stay contiguous. Example: an area with priorities 1, 2 and 3 that
   ''' loses 2 drops that row, and the old 3 becomes 2.
   ''' </summary>
   Private Sub moTemplate_ColorChartRuleDeleted(ByVal oChartTemplate As CChartTemplate, _
                                                ByVal nPaneIndex As Integer, _
                                                ByVal nAreaIndex As Integer, _
                                                ByVal nRuleIndex As Integer, _
                                                ByVal nOldPriority As Integer, _
                                                ByVal sOldRule As String, _
                                                ByVal nOldColor As Integer) Handles moTemplate.ColorChartRuleDeleted
      Dim oOldPane As CColorPane
      Dim oOldArea As CColorPaneArea
      Dim oRow As DataRow
      Dim nRow As Integer
      Dim sError As String = String.Empty

      Try

         oOldPane = oChartTemplate.ColorChart(nPaneIndex)
         oOldArea = oOldPane(nAreaIndex)

         ' Rows.Count is read again on every pass, because a Delete can shrink the collection
         ' while the loop is running.
         nRow = 0
         Do While nRow < mdtPanes.Rows.Count
            oRow = mdtPanes.Rows(nRow)

            If CType(oRow("Chart Zone"), Integer) = oOldPane.ChartZone And _
               CType(ScreenForNull(oRow("Area"), ""), String) = oOldArea.Area And _
               CType(ScreenForNull(oRow("Priority"), 0), Integer) = nOldPriority Then
               oRow.Delete()
               moGridPanes.SelectRow(nRow - 1)
               moTemplate.Refresh()
               ' The index steps back after a delete. When Delete takes the row out of Rows, the
               ' next row moves into this position, and this step makes sure that row is still
               ' checked after the increment below.
               nRow = nRow - 1
            ElseIf CType(oRow("Chart Zone"), Integer) = oOldPane.ChartZone And _
               CType(ScreenForNull(oRow("Area"), ""), String) = oOldArea.Area And _
               CType(ScreenForNull(oRow("Priority"), 0), Integer) > nOldPriority Then
               ' Only rows in the same zone and area with a higher priority move up one place.
               ' Rules in other areas keep their numbers.
               oRow("Priority") = CType(oRow("Priority"), Integer) - 1
            End If

            nRow = nRow + 1
         Loop

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' Shared by the delete button and the context menu item. It reads the zone, area and priority
   ''' of the first selected row and hands them to the template. This handler changes no grid rows
   ''' itself; that work is done in moTemplate_ColorChartRuleDeleted.
   ''' </summary>
   Private Sub cmdPaneDeleteRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPaneDeleteRule.Click, muiDeleteColorChartRule.Click
      Dim sError As String = String.Empty

      Try

         Dim nRow As Integer
         Dim sArea As String
         Dim eChartZone As enuPCDChartZone
         Dim nPriority As Integer

         ' The selected row is turned into a bookmark so that cell text can be read from that row.
         nRow = tdbPanes.RowBookmark(tdbPanes.SelectedRows(0))
         sArea = tdbPanes.Columns("Area").CellText(nRow)
         eChartZone = CType(tdbPanes.Columns("Chart Zone").CellText(nRow), enuPCDChartZone)
         nPriority = CType(tdbPanes.Columns("Priority").CellText(nRow), Integer)
         moTemplate.ColorChart.DeleteColorChartRule(eChartZone, sArea, nPriority)

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' Paints every tdbPanes cell itself. Pane title rows start at the left edge, area title rows
   ''' are indented by one cell height, and rule rows by two. For rule rows, columns other than
   ''' Priority, Criteria Rule and Symbol are shown as color swatches, not as text.
   ''' </summary>
   Private Sub tdbPanes_OwnerDrawCell(ByVal sender As Object, ByVal e As OwnerDrawCellEventArgs) Handles tdbPanes.OwnerDrawCell
      Dim sError As String = String.Empty

      Try

         Dim oRowStyle As SolidBrush
         Dim oBackgroundStyle As SolidBrush = Nothing
         Dim oForegroundStyle As SolidBrush = Nothing
         Dim oBorderStyle As Pen
         Dim i As Integer
         Dim oSplit As C1.Win.C1TrueDBGrid.Split
         Dim bIsSymbol As Boolean
         Dim bIsBackground As Boolean
         Dim oFont As Font = Nothing
         Dim nOffset As Integer
         Dim sText As String
         Dim bIsPaneTitleRow As Boolean
         Dim bIsAreaTitleRow As Boolean

         oRowStyle = Nothing

         oBorderStyle = New Pen(tdbPanes.RowDivider.Color)
         oSplit = tdbPanes.Splits(e.Split)

         ' We need to know if this is a Pane Title since all the column text will be
         ' in the left most Overlay column.  If it is, we only one to show the first
         ' column and have it start at the left most side.
         bIsPaneTitleRow = (tdbPanes.Columns("Row Type").CellText(e.Row) = ROW_TYPE_PANE_TITLE)
         ' The Row Type column picks both the text source and the indent used below.
         bIsAreaTitleRow = (tdbPanes.Columns("Row Type").CellText(e.Row) = ROW_TYPE_AREA_TITLE)

         ' Check if it's a selected cell.
         For i = 0 To tdbPanes.SelectedRows.Count - 1
            If tdbPanes.SelectedRows(i) = e.Row Then
               oRowStyle = New SolidBrush(oSplit.SelectedStyle.BackColor)
               oForegroundStyle = New SolidBrush(oSplit.SelectedStyle.ForeColor)
               oFont = oSplit.SelectedStyle.Font
               Exit For
            End If
         Next i

         ' If the row is not selected, it falls back to the split's normal back color, fore color
         ' and font.
         If oRowStyle Is Nothing Then
            oRowStyle = New SolidBrush(oSplit.Style.BackColor)
            oForegroundStyle = New SolidBrush(oSplit.Style.ForeColor)
            oFont = oSplit.Style.Font
         End If

         ' The indent is a multiple of the cell height. With 18-pixel cells, area titles start 18
         ' pixels in and rule rows 36.
         If bIsPaneTitleRow = True Then
            sText = tdbPanes.Columns("Pane").CellText(e.Row)
            nOffset = 0
         ElseIf bIsAreaTitleRow = True Then
            sText = tdbPanes.Columns("Area").CellText(e.Row)
            nOffset = e.CellRect.Height
         Else
            sText = e.Text
            nOffset = e.CellRect.Height * 2
         End If

         ' The Priority cell is filled and underlined shifted right by the indent. Title rows draw
         ' their text at x equal to the indent alone rather than relative to the cell, so the
         ' title starts at the indent from the left side.
         If e.Column.Name = "Priority" Then
            e.Graphics.FillRectangle(oRowStyle, e.CellRect.Left + nOffset, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
            If (bIsPaneTitleRow = False) And (bIsAreaTitleRow = False) Then
               e.Graphics.DrawString(sText, oFont, oForegroundStyle, e.CellRect.Left + nOffset, e.CellRect.Y)
            Else
               e.Graphics.DrawString(sText, oFont, oForegroundStyle, nOffset, e.CellRect.Y)
            End If
            e.Graphics.DrawLine(oBorderStyle, e.CellRect.Left + nOffset, e.CellRect.Bottom - 1, e.CellRect.Right + nOffset, e.CellRect.Bottom - 1)
         ElseIf e.Column.Name = "Criteria Rule" Then
            ' Title rows again draw text at the bare indent position. Rule rows draw text at the
            ' cell's left edge and also get a left divider line.
            e.Graphics.FillRectangle(oRowStyle, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
            If bIsPaneTitleRow Or bIsAreaTitleRow Then
               e.Graphics.DrawString(sText, oFont, oForegroundStyle, nOffset, e.CellRect.Y)
            Else
               e.Graphics.DrawString(sText, oFont, oForegroundStyle, e.CellRect.Left, e.CellRect.Y)
               ' Vertical line to left of Criteria Rule
               e.Graphics.DrawLine(oBorderStyle, e.CellRect.Left, e.CellRect.Top, e.CellRect.Left, e.CellRect.Bottom - 1)
            End If

            ' Bottom border of Criteria Rule
            e.Graphics.DrawLine(oBorderStyle, e.CellRect.Left, e.CellRect.Bottom - 1, e.CellRect.Right, e.CellRect.Bottom - 1)
         Else
            ' Background row style
            If bIsPaneTitleRow Or bIsAreaTitleRow Then
               ' For title rows, the remaining columns are filled with the row background only, so
               ' the title text is the only content shown on those rows.
               e.Graphics.FillRectangle(oRowStyle, e.CellRect)
            Else
               ' Symbol is drawn as plain text. Any other column on a rule row treats its cell
               ' text as an OLE color number and fills the cell with that color. For example, text
               ' "255" passes through CInt and ColorTranslator.FromOle to give the fill color.
               If e.Column.Name = "Symbol" Then
                  e.Graphics.FillRectangle(oRowStyle, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                  e.Graphics.DrawString(sText, oFont, oForegroundStyle, e.CellRect.Left, e.CellRect.Top)
               Else
                  Dim oBrush As SolidBrush

                  oBrush = New SolidBrush(System.Drawing.ColorTranslator.FromOle(CInt(e.Text)))
                  e.Graphics.FillRectangle(oBrush, e.CellRect)
                  ' The swatch brush is made for each cell, so it is disposed at once rather than
                  ' with the shared brushes below.
                  oBrush.Dispose()
               End If
               e.Graphics.DrawLine(oBorderStyle, e.CellRect.Left, e.CellRect.Top, e.CellRect.Left, e.CellRect.Bottom - 1)
            End If
            ' Bottom border (used for every cell)
            e.Graphics.DrawLine(oBorderStyle, e.CellRect.Left, e.CellRect.Bottom - 1, e.CellRect.Right, e.CellRect.Bottom - 1)
         End If

         ' Dispose brushes
         oForegroundStyle.Dispose()
         oRowStyle.Dispose()
         oBorderStyle.Dispose()

         ' Marking the event handled stops the grid from drawing its own content over these cells.
         e.Handled = True

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' Opens the criteria library dialog modally. While the dialog is open, its insert button goes
   ''' to InsertLibraryRuleClick. The handler is detached after the dialog is disposed. The Open
   ''' Criteria Library menu item built in ctlLibrary_DropdownClick also routes here.
   ''' </summary>
   Private Sub ctlLibrary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctlLibrary.Click
      Dim sError As String = String.Empty

      Try

         Dim frmNamedFormula As New VTVBA110.frmCriteriaLibrary

         AddHandler frmNamedFormula.InsertButtonClick, AddressOf InsertLibraryRuleClick

         frmNamedFormula.Initialize(False)
         frmNamedFormula.ShowDialog()
         frmNamedFormula.Dispose()

         RemoveHandler frmNamedFormula.InsertButtonClick, AddressOf InsertLibraryRuleClick

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' Rebuilds the library dropdown each time it opens. It adds one item per technical formula,
   ''' then a separator if any formulas were added, then the Open Criteria Library item last. After
   ''' ShowContextMenu, it detaches the handlers and clears the menu so the next dropdown starts
   ''' empty.
   ''' </summary>
   Private Sub ctlLibrary_DropdownClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ctlLibrary.DropdownClick
      Dim sError As String = String.Empty

      Try

         Dim nIndex As Integer
         Dim oNamedFormulaMgr As VTVBA110.CNamedFormulaMgr
         Dim colTechnicalFormulas As SortedList
         Dim oMenuItem As MenuItem

         oNamedFormulaMgr = VTVBA110.CNamedFormulaMgr.GetInstance
         ' The manager is a shared instance, and it is initialized again before each read of its
         ' formula collection.
         oNamedFormulaMgr.Initialize()
         colTechnicalFormulas = oNamedFormulaMgr.TechnicalFormulaCollection
         If Not colTechnicalFormulas Is Nothing Then
            For nIndex = 0 To colTechnicalFormulas.Count - 1
               oMenuItem = mnuLibrary.MenuItems.Add(CType(colTechnicalFormulas.GetByIndex(nIndex), VTVBA110.CNamedFormula).FormulaName)
               AddHandler oMenuItem.Click, AddressOf ClickLibraryItem
            Next nIndex
         End If

         ' The menu is cleared at the end of every dropdown, so a count above zero here means at
         ' least one formula item was added.
         If mnuLibrary.MenuItems.Count > 0 Then
            mnuLibrary.MenuItems.Add("-")
         End If

         oMenuItem = mnuLibrary.MenuItems.Add("Open Criteria Library...")

         AddHandler oMenuItem.Click, AddressOf ctlLibrary_Click

         ctlLibrary.ShowContextMenu()

         ' The upper bound Count - 3 skips the separator and the final item, so only the formula
         ' items are visited. Example: 3 formulas give 5 items, and the loop runs over 0 to 2.
         ' With no formulas there is a single item, and the loop runs zero times.
         For nIndex = 0 To mnuLibrary.MenuItems.Count - 3
            oMenuItem = mnuLibrary.MenuItems(nIndex)
            RemoveHandler oMenuItem.Click, AddressOf ClickLibraryItem
         Next nIndex

         ' The last item is always the Open Criteria Library entry, which is wired to
         ' ctlLibrary_Click.
         RemoveHandler mnuLibrary.MenuItems(mnuLibrary.MenuItems.Count - 1).Click, AddressOf ctlLibrary_Click

         mnuLibrary.MenuItems.Clear()

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' The clicked menu item's text is the formula name, because the items were created from
   ''' FormulaName.
   ''' </summary>
   Private Sub ClickLibraryItem(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Dim sError As String = String.Empty

      Try

         Dim oMenuItem As MenuItem

         oMenuItem = CType(sender, MenuItem)

         InsertLibraryRule(oMenuItem.Text)

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   Private Sub InsertLibraryRuleClick(ByVal sender As Object, ByVal e As VTVBA110.NamedFormulaEventArgs)
      Dim sError As String = String.Empty

      Try

         InsertLibraryRule(e.NamedFormula.FormulaName)

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

   ''' <summary>
   ''' Turns a library formula name into a call, for example RSI becomes RSI(). It passes that to
   ''' AddEditRule with the first selected grid row, or -1 when no row is selected.
   ''' </summary>
   Private Sub InsertLibraryRule(ByVal sRule As String)
      Dim nIndex As Integer

      If tdbPanes.SelectedRows.Count > 0 Then
         nIndex = tdbPanes.SelectedRows(0)
      Else
         nIndex = -1
      End If

      AddEditRule(nIndex, True, sRule & "()")
   End Sub

   ''' <summary>
   ''' All six trade display checkboxes share this handler, and any change pushes the whole set to
   ''' the template.
   ''' </summary>
   Private Sub TradesCheckbox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowExitCodes.CheckedChanged, _
                                                                                                                 chkShowEntryDelays.CheckedChanged, _
                                                                                                                 chkShowExitDelays.CheckedChanged, _
                                                                                                                 chkShowAllReinforcedSignals.CheckedChanged, _
                                                                                                                 chkShowStops.CheckedChanged, _
                                                                                                                 chkPlotVotedSignals.CheckedChanged
      Dim sError As String = String.Empty

      Try

         UpdateTradesTab()

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
      End Try
   End Sub

#End Region

#Region " Public Methods "

   ''' <summary>
   ''' Copies the template's trade display settings into the Trades tab controls, then fills a new
   ''' stops table from mcolAllStops. The stop controls are enabled to match ShowStops. The fulcrum
   ''' controls are shown only for AuthorizedFulcrumBlock.
   ''' </summary>
   Private Sub InitTradesTab(ByVal oIni As CIni)

      txtSignalSizeMultiplier.Text = moTemplate.VotedSignalSizeMultiplier.ToString

      chkPlotVotedSignals.Checked = moTemplate.PlotVotedSignals
      chkShowAllReinforcedSignals.Checked = moTemplate.ShowReinforcedSignals
      chkShowEntryDelays.Checked = moTemplate.ShowEntryDelays
      chkShowExitDelays.Checked = moTemplate.ShowExitDelays
      chkShowExitCodes.Checked = moTemplate.ShowExitCodes
      chkShowStops.Checked = moTemplate.ShowStops

      Call CGrid.InitGrid(tdbStops)
      tdbStops.Splits(0).DisplayColumns("Stop").Locked = True
      tdbStops.Splits(0).DisplayColumns("ProgID").Locked = True

      ' Create the datatable into which we will load the data
      If Not mdtStops Is Nothing Then
         ' The table is rebuilt on every call, so any table from an earlier call is disposed
         ' first.
         mdtStops.Dispose()
      End If

      mdtStops = New DataTable
      mdtStops.Columns.Add("Stop", System.Type.GetType("System.String"))
      mdtStops.Columns.Add("ProgID", System.Type.GetType("System.String"))

      ' Turn off notifications
      mdtStops.BeginLoadData()

      ' Load the table with all stops
      Dim nIndex As Integer
      Dim oPlottable As String
      Dim sProgID As String
      For nIndex = 0 To mcolAllStops.Count - 1
         oPlottable = CType(mcolAllStops.GetByIndex(nIndex), String)
         sProgID = CType(mcolAllStops.GetKey(nIndex), String)
         mdtStops.Rows.Add(New String() {sProgID, oPlottable})
      Next nIndex

      ' Ends the BeginLoadData bulk load, so normal notifications resume after all stops are
      ' added.
      mdtStops.EndLoadData()

      StopsGridEnabled(moTemplate.ShowStops)

      cmdEditStop.Enabled = moTemplate.ShowStops AndAlso tdbStops.SelectedRows.Count = 1
      cmdEditFulcrum.Enabled = moTemplate.ShowStops
      lblPlotFulcrums.Enabled = moTemplate.ShowStops

      lblPlotFulcrums.Visible = goSecurity.AuthorizedFulcrumBlock
      cmdEditFulcrum.Visible = goSecurity.AuthorizedFulcrumBlock

      If goSecurity.AuthorizedFulcrumBlock = False Then
         ' When the fulcrum button is hidden, the stops grid grows down to where that button
         ' ended, taking its space.
         tdbStops.Height += cmdEditFulcrum.Bottom - tdbStops.Bottom
      End If
   End Sub

   ''' <summary>
   ''' Writes every checkbox state into moTemplate and sets the enabled state of the stop controls.
   ''' It refreshes the chart only when the template reports Dirty.
   ''' </summary>
   Friend Sub UpdateTradesTab()

      ' Returns at once while mbInit is True. The checkbox assignments in InitTradesTab raise
      ' CheckedChanged, which leads here, so this guard keeps those calls from writing back to the
      ' template while mbInit is set.
      If mbInit = True Then Exit Sub

      goMouse.Busy()

      moTemplate.PlotVotedSignals = chkPlotVotedSignals.Checked
      moTemplate.ShowReinforcedSignals = chkShowAllReinforcedSignals.Checked
      moTemplate.ShowEntryDelays = chkShowEntryDelays.Checked
      moTemplate.ShowExitDelays = chkShowExitDelays.Checked
      moTemplate.ShowExitCodes = chkShowExitCodes.Checked
      moTemplate.ShowStops = chkShowStops.Checked

      StopsGridEnabled(moTemplate.ShowStops)
      ' Editing a stop needs stops shown and exactly one stop selected, matching the checks in
      ' EditStop.
      cmdEditStop.Enabled = moTemplate.ShowStops AndAlso tdbStops.SelectedRows.Count = 1
      cmdEditFulcrum.Enabled = moTemplate.ShowStops
      lblPlotFulcrums.Enabled = moTemplate.ShowStops

      If moTemplate.Dirty = True Then
         moTemplate.Refresh()
      End If

      goMouse.Done()

   End Sub
#End Region

#Region " Private Methods "

   ''' <summary>
   ''' Edits the line styles of the one selected stop. It builds the stop object from the ProgID
   ''' cell and loads the template's current settings into it. The object is edited in frmPlottable,
   ''' saved back, and then the chart is refreshed.
   ''' </summary>
   Private Sub EditStop()
      ' This method creates a Plot Properties Dialog for the entry
      Dim sProgID As String
      Dim oPlottable As CPlottableBase
      Dim oEditStopProperties As frmPlottable
      Dim nRow As Integer

      If moTemplate.ShowStops = False Then Exit Sub

      ' Check that there is exactly one signal selected
      If tdbStops.SelectedRows.Count <> 1 Then Exit Sub

      nRow = tdbStops.SelectedRows(0)
      sProgID = tdbStops.Columns("ProgID").CellText(nRow)

      ' Now get the plottable object from the progid
      oPlottable = CreatePlottableObject(sProgID)

      ' A stop with no plotted lines has nothing to style, so the user is told and the object is
      ' disposed before returning.
      If oPlottable.NumLines = 0 Then
         MsgBox(TL("%1 stop doesn't plot, so no line's styles can be edited.", oPlottable.Name), MsgBoxStyle.Information, TL("Edit Stop"))
         oPlottable.Dispose()
         Exit Sub
      End If

      ' Loading happens before the dialog opens, so the dialog starts from the template's current
      ' styles for this stop.
      moTemplate.LoadPlottable(oPlottable)

      oEditStopProperties = New frmPlottable

      oEditStopProperties.Initialize(oPlottable, False, False, True, gcolAllIndicatorObjects)    ' True for bAllowEdit so that the plot properties are writable.
      oEditStopProperties.ShowDialog()
      oEditStopProperties.Dispose()

      ' The result is saved after the dialog closes; the dialog result is not checked before
      ' saving.
      moTemplate.SavePlottable(oPlottable, False, True)
      moTemplate.Refresh()

      oPlottable.Dispose()

   End Sub

   ''' <summary>
   ''' Edits fulcrum plot settings. The array variable is passed to LoadFulcrumPlotInfo, then the
   ''' same variable goes to the dialog and then to SaveFulcrumPlotInfo, before the chart is
   ''' refreshed.
   ''' </summary>
   Private Sub EditFulcrum()
      'Create and show the dialog
      Dim oFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo
      Dim oEditStopProperties As frmPlottable

      If moTemplate.ShowStops = False Then Exit Sub

      moTemplate.LoadFulcrumPlotInfo(oFulcrumInfo)

      oEditStopProperties = New frmPlottable

      oEditStopProperties.InitializeFulcrum(oFulcrumInfo)
      oEditStopProperties.ShowDialog()
      oEditStopProperties.Dispose()

      moTemplate.SaveFulcrumPlotInfo(oFulcrumInfo)

      moTemplate.Refresh()
   End Sub


   ''' <summary>
   ''' Enables or disables the stops grid. Disabling also clears any row selection and disables the
   ''' Stop column, so no stop stays selected while stops are off.
   ''' </summary>
   Private Sub StopsGridEnabled(ByVal bEnabled As Boolean)

      tdbStops.Enabled = bEnabled

      If bEnabled Then
         Call CGrid.EnableColumn(tdbStops, "Stop", False)
      Else
         moGridStops.ClearRowSelections()
         moGridStops.UpdateRowSelections(False)
         Call CGrid.DisableColumn(tdbStops, "Stop")
      End If

   End Sub

#End Region

End Class
