' Lets the user edit a symbol list's sort criteria in a modal formula builder, controls how often
' the list updates itself, and saves and restores which tree nodes are expanded. A click opens the
' builder, and its Apply, OK and Cancel events go through SortCriteriaRuleUpdated. That function
' writes the rule into the selected list, re-analyses the list, refreshes the tree, saves the
' values and raises ListRecalculated. The update-interval and auto-update controls write straight
' into the selected list unless mbUISetFromCode shows that code is filling them. Expanded-node
' state goes into one ini section, keyed by node text.
Imports VelnoMex
Imports ZenveLor
Imports VTNDSServices110
Imports VTVBA110
Imports VTWeb110
Imports VTVendorUtils110
Imports VTOmniVestAPI110


Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

    ' The language library the sort formula editor reads its words from, as 048 and 089 name it.
    Friend msLanguageDll() As String = {"\Dlls\VTLanguage110.dll"}
    ''' <summary>
    ''' Sort text as it stood before the builder opened; the Cancel handler compares against it and
    ''' restores it if Apply changed the criteria while the dialog was open.
    ''' </summary>
    Private msSortCriteriaBeforeEdit As String
    ''' <summary>
    ''' Timeframes offered to the builder when gbServerScans is set; an empty list is passed on as
    ''' it stands.
    ''' </summary>
    Private moListTimeframes As List(Of CPeriod)
    ''' <summary>
    ''' While set, the update-interval and auto-update handlers exit at once, so filling the
    ''' controls from code doesn't write back into the list or raise events.
    ''' </summary>
    Private mbUISetFromCode As Boolean

    Friend WithEvents lblEditorSize As System.Windows.Forms.Label
    Friend WithEvents optDontUpdateAutomatically As System.Windows.Forms.RadioButton
    Friend WithEvents optAutomaticListUpdate As System.Windows.Forms.RadioButton
    Friend WithEvents upDownUpdateIntervalMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents upDownUpdateIntervalSeconds1 As System.Windows.Forms.NumericUpDown

#Region "Editor Control"

    ''' <summary>
    ''' Opens the formula builder as a modal dialog for the selected list's sort rule; the builder's
    ''' Apply, OK and Cancel handlers below run while ShowDialog blocks here.
    ''' </summary>
    Private Sub cmdSortTechnical_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSortTechnical.Click

        Dim nAppWindow As IntPtr
        Dim sErrNumber As String = String.Empty
        Try
            Dim oList As CSymbolList
            oList = Me.SelectedList
            If oList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            'Let the user edit the criteria
            msSortCriteriaBeforeEdit = txtSortCriteria.Text
            mfrmTechFormulaEditorSort = New VTVBA110.frmFormulaBuilder

            ' Server scans start the builder on the list's own timeframe, session flag and
            ' session; with no rule yet they fall back to daily, compression 1, RTH,
            ' current-session-only off.
            If gbServerScans Then
                If oList.SortCriteria Is Nothing Then
                    mfrmTechFormulaEditorSort.InitializeWithTimeframes("MarketScans Formula Builder", String.Empty, True, moListTimeframes, New CPeriod(enuPeriodicity.enuPeriodDaily, 1), False, enuTradingSession.enuRTH, Editor.Enums.UserType.Institutional)
                Else
                    mfrmTechFormulaEditorSort.InitializeWithTimeframes("MarketScans Formula Builder", String.Empty, True, moListTimeframes, oList.SortCriteria.Timeframe, oList.SortCriteria.UseCurrentSessionOnly, oList.SortCriteria.TradingSession, Editor.Enums.UserType.Institutional)
                End If
            Else
                mfrmTechFormulaEditorSort.Initialize("OmniScan Formula Builder", String.Empty, False, False, Editor.Enums.UserType.Institutional)
            End If

            With mfrmTechFormulaEditorSort
                .ChangeToRegularUI()
                .ShowSymbolButton = False  'Ignore the button state in the UI form, always turn off the symbol button
                .ShowSaveToLibraryButton = False   'Ignore the button state in the UI form, always turn off the save button.
                ' A fundamental-field sort is not a formula, so the builder opens blank on a
                ' daily, compression 1 timeframe instead of showing the field text.
                If (oList.SortCriteria IsNot Nothing) AndAlso Not IsFundamentalField(oList.SortCriteria.RuleText, Nothing, Nothing) Then
                    .FormulaText = oList.SortCriteria.RuleText
                    .Description = oList.SortCriteria.Description
                    .Symbol = oList.SortCriteria.Symbol
                    ' Builds a fresh CPeriod from periodicity and compression, so the builder
                    ' holds a separate object from the rule's own Timeframe.
                    .Timeframe = New CPeriod(oList.SortCriteria.Timeframe.Periodicity, oList.SortCriteria.Timeframe.Compression)
                Else
                    .Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    .FormulaText = ""
                    .Description = ""
                    .Symbol = ""
                End If
                .AddBuildingBlocks(moCriteriaLibrary.GetTechnicalBlocks)
                Try
                    ' gnAppWindow points at the dialog only while it is shown; the Finally puts
                    ' the old handle back even if ShowDialog throws.
                    nAppWindow = gnAppWindow
                    gnAppWindow = mfrmTechFormulaEditorSort.Handle
                    .ShowDialog(Me)
                Finally
                    gnAppWindow = nAppWindow
                End Try
            End With

            ' Disposal happens after ShowDialog returns, so no builder event can reach these
            ' handlers after this point.
            mfrmTechFormulaEditorSort.Dispose()
            mfrmTechFormulaEditorSort = Nothing

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' Puts back the default sort by reading it from a throwaway list that has default sort
    ''' properties, then applies it at once.
    ''' </summary>
    Private Sub cmdReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click

        Dim sErrNumber As String = String.Empty
        Try
            Dim oList As New CSymbolList("TEMP")
            oList.SetDefaultSortProperties()
            txtSortCriteria.Text = oList.SortCriteria.RuleText
            ' The numeric box gets at least 1: a default count of 0 or less shows as 1, and 25
            ' stays 25.
            Me.numTopMembers.Value = If(oList.TopSymbolsCount <= 0, 1, oList.TopSymbolsCount)
            ' A sort order starting with "A" selects the first entry, and any other value selects
            ' the second.
            Me.cmbSortOrder.SelectedIndex = TIIf(oList.SortOrder.StartsWith("A"), 0, 1)
            Me.ApplySort(True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the sort text and re-applies sorting with no criteria.
    ''' </summary>
    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        Dim sErrNumber As String = String.Empty
        Try
            txtSortCriteria.Text = String.Empty

            ' Refresh and DoEvents paint the empty box before ApplySort runs.
            Me.txtSortCriteria.Refresh()
            Application.DoEvents()
            ApplySort(True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, True)
        End Try
    End Sub

#End Region

#Region "Update Timer"

    Private Sub upDownUpdateIntervalMinutes_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDownUpdateIntervalMinutes.ValueChanged
        Dim sErrNumber As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the combined interval when focus leaves the minutes box, since minute changes are
    ''' applied on leave.
    ''' </summary>
    Private Sub upDownUpdateIntervalMinutes_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDownUpdateIntervalMinutes.Leave
        Dim sErrNumber As String = String.Empty
        Try
            If mbUISetFromCode Then Exit Sub
            Dim oList As CSymbolList
            Dim nNewValue As Integer
            oList = Me.SelectedList
            If oList IsNot Nothing Then
                ' The interval is held in seconds: 2 minutes and 30 seconds give 2*60+30 = 150.
                nNewValue = CInt((Me.upDownUpdateIntervalMinutes.Value * 60) + Me.upDownUpdateIntervalSeconds1.Value)
                ' Leaving the box without a change neither rewrites the script nor raises
                ' ListUpdateFrequencyChanged.
                If (oList.UpdateInterval <> nNewValue) Then
                    oList.UpdateInterval = nNewValue
                    goSymbolListManager.UpdateOmniScript(oList, False)
                    RaiseEvent ListUpdateFrequencyChanged(oList.ListID)
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' Each seconds change rewrites the list's interval and script straight away, with no check for
    ''' an unchanged value.
    ''' </summary>
    Private Sub upDownUpdateIntervalSeconds_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles upDownUpdateIntervalSeconds1.ValueChanged
        Dim sErrNumber As String = String.Empty
        Try
            If mbUISetFromCode Then Exit Sub
            Dim oList As CSymbolList
            oList = Me.SelectedList
            If oList IsNot Nothing Then
                oList.UpdateInterval = CInt((Me.upDownUpdateIntervalMinutes.Value * 60) + Me.upDownUpdateIntervalSeconds1.Value)
                goSymbolListManager.UpdateOmniScript(oList, False)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies both the interval and the auto-update choice into the list in one step and raises
    ''' ListUpdateFrequencyChanged on each click.
    ''' </summary>
    Private Sub btnApplyUpdateFrequency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyUpdateFrequency.Click
        Dim sErrNumber As String = String.Empty
        Try
            If mbUISetFromCode Then Exit Sub
            Dim oList As CSymbolList
            oList = Me.SelectedList
            If oList IsNot Nothing Then
                oList.UpdateInterval = CInt((Me.upDownUpdateIntervalMinutes.Value * 60) + Me.upDownUpdateIntervalSeconds1.Value)
                oList.UpdatePeriodically = Me.optAutomaticListUpdate.Checked
                RaiseEvent ListUpdateFrequencyChanged(oList.ListID)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' The wanted state is the inverse of this option; when it already matches the list, such as
    ''' after the paired option's handler ran, nothing is written or raised.
    ''' </summary>
    Private Sub optDontUpdateAutomatically_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDontUpdateAutomatically.CheckedChanged
        Dim sErrNumber As String = String.Empty
        Try
            If mbUISetFromCode Then Exit Sub
            Dim oList As CSymbolList
            oList = Me.SelectedList
            If oList IsNot Nothing Then
                If (oList.UpdatePeriodically <> (Not Me.optDontUpdateAutomatically.Checked)) Then
                    oList.UpdatePeriodically = Not Me.optDontUpdateAutomatically.Checked
                    goSymbolListManager.UpdateOmniScript(oList, False)
                    RaiseEvent ListUpdateFrequencyChanged(oList.ListID)
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' Only a real change to UpdatePeriodically rewrites the script and raises the event, so a
    ''' second handler seeing the same state does nothing.
    ''' </summary>
    Private Sub optAutomaticListUpdate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAutomaticListUpdate.CheckedChanged
        Dim sErrNumber As String = String.Empty
        Try
            If mbUISetFromCode Then Exit Sub
            Dim oList As CSymbolList
            oList = Me.SelectedList
            If oList IsNot Nothing Then
                If (oList.UpdatePeriodically <> Me.optAutomaticListUpdate.Checked) Then
                    oList.UpdatePeriodically = Me.optAutomaticListUpdate.Checked
                    goSymbolListManager.UpdateOmniScript(oList, False)
                    RaiseEvent ListUpdateFrequencyChanged(oList.ListID)
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

#End Region

#Region "Save the treenodes that were expanded/collapsed, so that we can restore the state when switching lists"

    ''' <summary>
    ''' Clears the section first, so nodes collapsed since the last save lose their old entries,
    ''' then records each expanded node and finally writes the marker that restore checks.
    ''' </summary>
    Public Sub SaveNodeExpandedCollapsedStatus(ByVal oIni As CIni)
        Dim sErrNumber As String = String.Empty
        Try
            oIni.DeleteSection("OmniScan_Expanded_Nodes")

            SaveNodeExpandedCollapsedStatus(Me.ctlNSTreeview.Nodes, oIni)

            'To tell us if any node status has been saved.
            oIni.SaveData("OmniScan_Expanded_Nodes", "_Nodes_Saved_", True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the whole tree depth-first and writes an entry only for expanded nodes; collapsed ones
    ''' are left out and read back as false.
    ''' </summary>
    Private Sub SaveNodeExpandedCollapsedStatus(ByVal colNodes As TreeNodeCollection, ByVal oIni As CIni)
        Dim oTreeNode As TreeNode
        For Each oTreeNode In colNodes
            If oTreeNode.IsExpanded = True Then
                'Log that this node needs to be expanded when reloading the omni view
                oIni.SaveData("OmniScan_Expanded_Nodes", oTreeNode.Text.TrimEnd(New Char() {}), True)
            End If

            'If the node has children, then recursively repeat the process
            If oTreeNode.Nodes IsNot Nothing Then
                SaveNodeExpandedCollapsedStatus(oTreeNode.Nodes, oIni)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing unless the save marker is there, so a tree never saved keeps its current
    ''' layout.
    ''' </summary>
    Public Sub RestoreExpandedCollapsedNodeStatus(ByVal oIni As CIni)
        Dim sErrNumber As String = String.Empty
        Try
            Dim bExpandedNodes As Boolean
            bExpandedNodes = oIni.LoadData("OmniScan_Expanded_Nodes", "_Nodes_Saved_", False)

            If bExpandedNodes = False Then
                'No information was previously stored, so no need to iterate through the tree structure
                Exit Sub
            End If

            RestoreExpandedCollapsedNodeStatus(Me.ctlNSTreeview.Nodes, oIni)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, False)
        End Try
    End Sub

    ''' <summary>
    ''' Every node is set from the ini, so nodes with no entry are collapsed.
    ''' </summary>
    Private Sub RestoreExpandedCollapsedNodeStatus(ByVal colNodes As TreeNodeCollection, ByVal oIni As CIni)
        Dim oTreeNode As TreeNode
        For Each oTreeNode In colNodes
            If (oIni.LoadData("OmniScan_Expanded_Nodes", oTreeNode.Text.TrimEnd(New Char() {}), False) = True) Then
                oTreeNode.Expand()
            Else
                ' Collapse(True) folds only this node and leaves its children's state alone; the
                ' recursion then sets each child from its own entry.
                oTreeNode.Collapse(True)
            End If

            'If the node has children, then recursively repeat the process
            If oTreeNode.Nodes IsNot Nothing Then
                RestoreExpandedCollapsedNodeStatus(oTreeNode.Nodes, oIni)
            End If
        Next
    End Sub

#End Region

#Region "Technical Formula Editor Events and Supporting Functions"

    ''' <summary>
    ''' Apply keeps the dialog open: a non-blank formula becomes the list's sort rule at once, and a
    ''' compile error is only reported.
    ''' </summary>
    Private Sub mfrmTechFormulaEditorSort_ApplyButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditorSort.ApplyButtonClick
        Dim sErrNumber As String = String.Empty
        Try
            ' A formula of only white space is refused and the list's criteria stay as they were.
            If (e.FormulaText.Trim.Length = 0) Then
                NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, TL("OmniScan Criteria Rule Update"))
                Exit Sub
            End If

            Me.SelectedList.SortCriteria = New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)
            Dim bError As Boolean = SortCriteriaRuleUpdated(Me.SelectedList.SortCriteria, True)
            If bError Then
                NSMsgBox("The sort criteria failed to compile.", MsgBoxStyle.Exclamation, "OmniScan Formula Builder")
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, True)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes any Apply made while the dialog was open. A case-insensitive compare means text that
    ''' differs only in case counts as unchanged and is left alone.
    ''' </summary>
    Private Sub mfrmTechFormulaEditorSort_CancelButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditorSort.CancelButtonClick
        Dim sErrNumber As String = String.Empty
        Dim bError As Boolean
        Dim sFieldSource As String = Nothing
        Dim sFieldName As String = Nothing
        Try
            If (Not String.Compare(txtSortCriteria.Text, msSortCriteriaBeforeEdit, True) = 0) Then
                ' A fundamental field is rebuilt from the field name and source that
                ' IsFundamentalField hands back; any other saved text is restored as a technical
                ' formula.
                If IsFundamentalField(msSortCriteriaBeforeEdit, sFieldName, sFieldSource) Then
                    AddFundamentalSortCriteria(sFieldName, sFieldSource)
                Else
                    Me.SelectedList.SortCriteria = New CCriteriaRule(msSortCriteriaBeforeEdit, msSortCriteriaBeforeEdit, enuCriteriaRuleType.enuTechnicalFormula)
                End If

                bError = SortCriteriaRuleUpdated(Me.SelectedList.SortCriteria, True)
                If bError Then
                    NSMsgBox("The sort criteria failed to compile.", MsgBoxStyle.Exclamation, "OmniScan Formula Builder")
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, True)
        End Try
    End Sub


    ''' <summary>
    ''' OK applies the formula like Apply; on a compile error it asks whether to keep editing.
    ''' </summary>
    Private Sub mfrmTechFormulaEditorSort_OKButtonClick(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs) Handles mfrmTechFormulaEditorSort.OKButtonClick
        Dim sErrNumber As String = String.Empty
        Try
            If (e.FormulaText.Trim.Length = 0) Then
                NSMsgBox(TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, TL("OmniScan Criteria Rule Update"))
                Exit Sub
            End If

            Me.SelectedList.SortCriteria = New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)
            Dim bError As Boolean = SortCriteriaRuleUpdated(Me.SelectedList.SortCriteria, True)
            If bError Then
                Dim bClickedYes As MsgBoxResult
                bClickedYes = NSMsgBox("The sort criteria failed to compile. Would you like to make changes before closing the form?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "OmniScan Formula Builder")
                If bClickedYes = MsgBoxResult.Yes Then
                    ' Setting DialogResult to None stops the modal form from closing, so the user
                    ' can fix the formula.
                    mfrmTechFormulaEditorSort.DialogResult = System.Windows.Forms.DialogResult.None
                Else
                    mfrmTechFormulaEditorSort.Close()
                End If
            Else
                mfrmTechFormulaEditorSort.Close()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, String.Concat(ex.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sErrNumber), True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the rule into the selected list, re-analyses the list and returns True only when
    ''' AnalyzeList reports a compile error. A blank rule clears the list's criteria and returns
    ''' False before the tree refresh, save and ListRecalculated event.
    ''' </summary>
    Private Function SortCriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule, ByVal bDisplayErrors As Boolean) As Boolean

        Dim bCompileError As Boolean
        Dim sRule As String = ""
        Dim bExceedsSymbolLimit As Boolean

        ' Busy cursor for the whole analysis; the Finally puts it back even if a step throws.
        goMouse.Busy()
        Cursor.Current = Cursors.WaitCursor

        Try
            If oCriteriaRule.IsBlankRule Then
                Me.SelectedList.SortCriteria = Nothing
            Else
                oCriteriaRule.CopyTo(Me.SelectedList.SortCriteria, True)
                If oCriteriaRule.IsNamed Then
                    ' A named rule shows its name in the box, and any other rule shows its display
                    ' text.
                    txtSortCriteria.Text = oCriteriaRule.Name
                Else
                    txtSortCriteria.Text = oCriteriaRule.RuleDisplayText
                End If
            End If

            ' Server scans rewrite and reload the script before the analysis, and local scans do
            ' it after the analysis for non-blank rules only.
            If gbServerScans Then
                goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)
                goSymbolListManager.LoadOmniScript(Me.SelectedList.Script, Me.SelectedList, False)
            End If
            ' Errors are shown only when AnalyzeList returns False and the caller asked for them;
            ' the compile flag it fills is what this function returns.
            If (goSymbolListManager.AnalyzeList(Me.SelectedList, True, True, sRule, -1, bExceedsSymbolLimit, bCompileError) = False) Then
                If bDisplayErrors Then
                    DisplayCompileErrors(sRule)
                End If
            End If
            If oCriteriaRule.IsBlankRule Then
                Return False
            End If

            If gbServerScans = False Then
                goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)
                goSymbolListManager.LoadOmniScript(Me.SelectedList.Script, Me.SelectedList, False)
            End If

        Finally
            Cursor.Current = Cursors.Default
            goMouse.Done()
        End Try

        Me.ctlNSTreeview.RefreshSymbolCount(False)

        ' The Or keeps the flag set once any user list has changed.
        mbUserListsChanged = mbUserListsChanged Or Me.SelectedList.IsUserList
        SaveScanSortValues(Me.SelectedList)
        RaiseEvent ListRecalculated(Me.SelectedList.ListID)

        Return bCompileError
    End Function

#End Region

#Region "Function Calls for Editor Control Initialization, Creation"

    ''' <summary>
    ''' Creates the sort editor only once; later calls return because the field is already set.
    ''' </summary>
    Private Sub AddEditorControl()
        If txtSortCriteria IsNot Nothing Then Exit Sub

        txtSortCriteria = New Editor.TextEditorControl(True, AppPath(), msLanguageDll, True, True)
        grpSortValue.Controls.Add(txtSortCriteria)
        ' The editor takes its position and size from the label, so the label's place in the group
        ' box sets the editor's area.
        InitializeEditorControl(txtSortCriteria, lblEditorSize)
        txtSortCriteria.Show()
    End Sub

    ''' <summary>
    ''' Applies the sort editor's fixed look: anchored on all four sides, no icon bar, line numbers
    ''' or horizontal ruler, with a vertical ruler and IntelliSense.
    ''' </summary>
    Public Sub InitializeEditorControl(ByRef txtIDEControl As Editor.TextEditorControl, ByRef lblSizeGuide As System.Windows.Forms.Label)

        Dim sErrNumber As String
        sErrNumber = String.Empty
        Try

            With txtIDEControl
                .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
                .AllowDrop = True
                .BorderStyle = BorderStyle.FixedSingle
                .IsIconBarVisible = False
                'This is here to show the size of the visible (placed) window where the Scripts will exist
                Me.ResizeEditorControl(txtIDEControl, lblSizeGuide)
                ' ShowVRuler is set to False here and then to True below, so the ruler ends up
                ' shown.
                .ShowVRuler = False
                .TabStop = False
                .TextEditorProperties.VerticalRulerRow = 599
                .ShowHRuler = False
                .ShowVRuler = True
                .Intellisense()
                .ShowLineNumbers = False
                .AutoScrollMargin = New Size(0, 0)
                ' The margin is half the editor size: a 400 by 200 editor gets a margin of 200 by
                ' 100.
                .SetAutoScrollMargin(CInt(.Width / 2), CInt(.Height / 2))
            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, False)
        End Try
    End Sub

    ''' <summary>
    ''' Places the editor exactly over the guide label; with no editor created yet it does nothing.
    ''' </summary>
    Public Sub ResizeEditorControl(ByRef txtIDEControl As Editor.TextEditorControl, ByRef lblSizeGuide As System.Windows.Forms.Label)
        Dim sErrNumber As String
        sErrNumber = String.Empty
        Try
            If txtIDEControl Is Nothing Then Exit Sub
            txtIDEControl.Location = lblSizeGuide.Location
            txtIDEControl.Size = lblSizeGuide.Size

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrNumber)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNumber, False)
        End Try
    End Sub

#End Region

End Class
