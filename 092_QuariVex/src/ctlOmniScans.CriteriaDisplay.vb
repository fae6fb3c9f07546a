' Manages the criteria-rule section of the scan control by keeping the rows of lvCriteriaRules
' matched by index to SelectedList.CriteriaRules. When a rule is added or edited, the code changes
' the collection first, then has goSymbolListManager analyze the list and rebuild and reload its
' script. It then repopulates the rows, reselects the affected row, refreshes the tree view's
' symbol count and raises ListRecalculated or ListRecompile. Buttons and menu items are enabled
' from the selected list's state and the current selection. The resize handlers keep the panels
' and groups from shrinking below fixed minimum sizes. State shared across the methods includes
' SelectedList, SelectedRule, mbCriteriaRuleUpdating and mbUserListsChanged.
#Region " Imports "

Imports VTNSServices110
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports VTOmniVestAPI110
Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports VTWeb110
Imports VTEditor110
Imports VTVendorUtils110

#End Region 'Imports

Partial Public Class ctlOmniScans
    Inherits ctlVB6UserControlBase

#Region " VTen/VTfn handler "

    ''' <summary>
    ''' Puts a new rule into the selected list: a blank rule in the last position is replaced,
    ''' otherwise the rule is appended, so one blank placeholder never piles up behind others. For
    ''' example, rules [A, Blank] become [A, New], while [A, B] become [A, B, New]. After analysis,
    ''' the script is rebuilt from the rules and reloaded, the rows are repopulated, and the new
    ''' rule is selected as the last row.
    ''' </summary>
    Private Sub ctlCriteriaEditor_CriteriaRuleAdded(ByVal oCriteriaRule As CCriteriaRule)
        'This event handler add (or replaces a blank rule if last rule is blank) 
        'a criteria rule to the list.

        goMouse.Busy()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        Dim iSelectedIndex As Int32
        Dim sErrors As String

        Try
            With SelectedList
                ' The Count > 0 test comes first so Item(Count - 1) is never read on an empty rule
                ' collection.
                If .CriteriaRules.Count > 0 AndAlso .CriteriaRules.Item(.CriteriaRules.Count - 1).CriteriaRuleType = enuCriteriaRuleType.enuBlank Then
                    .CriteriaRules.Item(.CriteriaRules.Count - 1) = oCriteriaRule
                Else
                    .CriteriaRules.Add(oCriteriaRule)
                End If
            End With

            'Analyze the script we just created, which automatically adds any missing 
            'SymbolSets to our collections
            If goSymbolListManager.AnalyzeList(SelectedList, True, True, sErrors) = False Then
                ' Compile errors are only shown to the user; the script is still rebuilt and the
                ' rows repopulated below.
                Call DisplayCompileErrors(sErrors)
            End If

            ' UpdateOmniScript regenerates SelectedList.Script from the changed rules, and
            ' LoadOmniScript then reloads that script into the same list, so the two calls must
            ' stay in this order.
            goSymbolListManager.UpdateOmniScript(SelectedList, False)
            goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)

            Call PopulateCriteriaRules()
            ' The new or replacing rule is always the last rule, so after PopulateCriteriaRules
            ' the last row is the one to select.
            iSelectedIndex = lvCriteriaRules.Items.Count - 1
            ' mbCriteriaRuleUpdating is True only while the selection is set from code here, so
            ' anything reading the flag can tell this change apart from a user click.
            mbCriteriaRuleUpdating = True
            lvCriteriaRules.Items.Item(iSelectedIndex).Selected = True
            mbCriteriaRuleUpdating = False
        Finally

        End Try

        ctlNSTreeview.RefreshSymbolCount(False)
        ' Once set, mbUserListsChanged stays True; it is only raised, never cleared, here.
        mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList

        'Fix for list items count, selection and rules not persisting in database
        SaveScanSortValues(SelectedList)

        RaiseEvent ListRecalculated(SelectedList.ListID)

        System.Windows.Forms.Cursor.Current = Cursors.Default

        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Overload that always shows compile errors to the user.
    ''' </summary>
    Private Function CriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule) As Boolean

        Return CriteriaRuleUpdated(oCriteriaRule, True)

    End Function
    ''' <summary>
    ''' Applies an edited rule to the selected row's position in SelectedList and returns
    ''' bRecalcDeferred, which is True when recalculation was put off. In that case ListRecalculated
    ''' is not raised here. It returns False without doing anything when SelectedRule is Nothing.
    ''' </summary>
    Private Function CriteriaRuleUpdated(ByVal oCriteriaRule As CCriteriaRule, ByVal bDisplayErrors As Boolean) As Boolean
        'This even is fired when a criteria rule has been edited in the CriteriaRuleEditor or 
        'from the Editor. It evaluates the changed rule and updates the current List, Criteria 
        'Rule List, the Favorite Criteria list in the Variables toolbar, if necessary, and any 
        'Saved Rules in the CriteriaLibrary toolbar

        Dim iIndex As Int32
        ' Filled in by AnalyzeList in local mode; in server mode it is passed to ListRecompile as
        ' it stands.
        Dim bRecalcDeferred As Boolean
        Dim sErrors As String = ""

        goMouse.Busy()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        Try
            If SelectedRule Is Nothing Then
                Return False
            End If

            ' With no row selected, iIndex stays at 0, so the first rule becomes the target.
            If lvCriteriaRules.SelectedIndices.Count > 0 Then
                iIndex = lvCriteriaRules.SelectedIndices(0)
            End If

            ' A blank rule deletes the target row and its rule at the same index, which keeps the
            ' list view and the collection aligned.
            If oCriteriaRule.IsBlankRule Then
                lvCriteriaRules.Items.Item(iIndex).Remove()
                SelectedList.CriteriaRules.RemoveAt(iIndex)
            Else
                ' CopyTo writes into the existing rule object at iIndex rather than swapping in
                ' oCriteriaRule, so other holders of that object see the edit.
                oCriteriaRule.CopyTo(SelectedList.CriteriaRules(iIndex), True)
                If oCriteriaRule.IsNamed Then
                    lvCriteriaRules.Items.Item(iIndex).Text = oCriteriaRule.Name
                Else
                    lvCriteriaRules.Items.Item(iIndex).Text = oCriteriaRule.RuleDisplayText
                End If
                lvCriteriaRules.Items.Item(iIndex).SubItems(1).Text = oCriteriaRule.SymbolDisplay
                lvCriteriaRules.Items.Item(iIndex).SubItems(2).Text = oCriteriaRule.Timeframe.ShortDescriptionTL
                ' The symbol-count column reads "0" until a later recalculation supplies the real
                ' count through RefreshCriteriaRuleDisplay.
                lvCriteriaRules.Items.Item(iIndex).SubItems(3).Text = "0"
                lvCriteriaRules.Refresh()
            End If

            'Analyze the script we just created, which automatically adds any missing
            'SymbolSets to our collections
            If gbServerScans Then
                ' In server mode, the script is rebuilt and reloaded before ListRecompile is
                ' raised, so handlers of that event see the new script.
                goSymbolListManager.UpdateOmniScript(SelectedList, False)
                goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)
                RaiseEvent ListRecompile(SelectedList.ListID, bRecalcDeferred)
            Else
                ' In local mode, AnalyzeList runs on the changed rules before the script is
                ' rebuilt further down. It receives iIndex and reports through sErrors and
                ' bRecalcDeferred.
                If goSymbolListManager.AnalyzeList(SelectedList, True, True, sErrors, iIndex, bRecalcDeferred, False) = False Then
                    If bDisplayErrors Then Call DisplayCompileErrors(sErrors)
                End If
            End If

            ' For a removed blank rule, processing stops here after analysis: no repopulation,
            ' reselection or events.
            If oCriteriaRule.IsBlankRule Then
                goMouse.Done()
                System.Windows.Forms.Cursor.Current = Cursors.Default
                Exit Function
            End If

            If gbServerScans = False Then
                goSymbolListManager.UpdateOmniScript(SelectedList, False)
                goSymbolListManager.LoadOmniScript(SelectedList.Script, SelectedList, False)
            End If

            Call PopulateCriteriaRules()
            ' The bounds check guards against repopulation leaving fewer rows than iIndex, so the
            ' old position is only reselected if it still exists.
            If lvCriteriaRules.Items.Count > iIndex Then
                mbCriteriaRuleUpdating = True
                lvCriteriaRules.Items.Item(iIndex).Selected = True
                mbCriteriaRuleUpdating = False
            End If

            ctlNSTreeview.RefreshSymbolCount(False)
            mbUserListsChanged = mbUserListsChanged Or SelectedList.IsUserList

            ' When recalculation was deferred, ListRecalculated is left for whatever finishes the
            ' deferred work.
            If bRecalcDeferred = False Then RaiseEvent ListRecalculated(SelectedList.ListID)

        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
            goMouse.Done()
        End Try

        Return bRecalcDeferred

    End Function

    ''' <summary>
    ''' Passes the call to the tree view. The When filter calls FilterNativeException with the
    ''' native exception pointers, and that call fills sCaption, which is appended to the logged
    ''' stack trace. Exceptions the filter rejects reach the caller. Unlike the event handlers
    ''' further down, this method passes False as the last LogError argument.
    ''' </summary>
    Public Sub RefreshSelectedSymbolCount(ByVal bHasFocus As Boolean, ByVal bEnsureSelectedVisible As Boolean)
        Const ThisMethod As String = "ctlOmniScans.RefreshSelectedSymbolCount"
        Dim sCaption As String = String.Empty

        Try

            Me.ctlNSTreeview.RefreshSelectedSymbolCount(bHasFocus, bEnsureSelectedVisible)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, False)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Same delegation and error filtering as RefreshSelectedSymbolCount, without the option to
    ''' bring the selection into view.
    ''' </summary>
    Public Sub RefreshSymbolCount(ByVal hasFocus As Boolean)
        Const ThisMethod As String = "ctlOmniScans.RefreshSymbolCount"
        Dim sCaption As String = String.Empty

        Try

            Me.ctlNSTreeview.RefreshSymbolCount(hasFocus)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, False)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Updates the rows in place instead of clearing them: surplus rows are removed, existing rows
    ''' get fresh text in all four columns, and missing rows are appended. The column layout matches
    ''' CriteriaRuleUpdated, with column 3 showing SymbolCountText.
    ''' </summary>
    Public Sub RefreshCriteriaRuleDisplay()
        'This function should be called to refresh the CriteriaRule display, if the Name or SymbolCount have
        'changed in any criteria rule.

        Const ThisMethod As String = "ctlOmniScans.RefreshCriteriaRuleDisplay"
        Dim sCaption As String = String.Empty

        Try

            ' BeginUpdate suspends repainting during the row changes, and the matching EndUpdate
            ' sits in Finally so repainting resumes even after an error.
            lvCriteriaRules.BeginUpdate()

            If SelectedList Is Nothing = False Then
                Dim lCurrentIndex As Int32
                Dim oCurrentRule As CCriteriaRule

                ' Removes surplus rows from the end, counting down so indices stay valid. For
                ' example, with 5 rows and 3 rules, rows 4 and 3 are removed; with 2 rows and 3
                ' rules, the loop does not run.
                For lCurrentIndex = lvCriteriaRules.Items.Count - 1 To SelectedList.CriteriaRules.Count Step -1
                    lvCriteriaRules.Items(lCurrentIndex).Remove()
                Next

                For lCurrentIndex = 0 To SelectedList.CriteriaRules.Count - 1
                    oCurrentRule = SelectedList.CriteriaRules.Item(lCurrentIndex)
                    Dim oItem As ListViewItem
                    ' Existing rows are updated; once the index passes the row count, a new row
                    ' with its three subitems is appended instead.
                    If lvCriteriaRules.Items.Count > lCurrentIndex Then
                        If oCurrentRule.IsNamed Then
                            lvCriteriaRules.Items.Item(lCurrentIndex).SubItems(0).Text = oCurrentRule.Name
                        Else
                            lvCriteriaRules.Items.Item(lCurrentIndex).SubItems(0).Text = oCurrentRule.RuleDisplayText
                        End If

                        lvCriteriaRules.Items.Item(lCurrentIndex).SubItems(1).Text = oCurrentRule.SymbolDisplay
                        lvCriteriaRules.Items.Item(lCurrentIndex).SubItems(2).Text = oCurrentRule.Timeframe.ShortDescriptionTL
                        lvCriteriaRules.Items.Item(lCurrentIndex).SubItems(3).Text = oCurrentRule.SymbolCountText
                    Else
                        If oCurrentRule.IsNamed Then
                            oItem = lvCriteriaRules.Items.Add(oCurrentRule.Name)
                        Else
                            oItem = lvCriteriaRules.Items.Add(oCurrentRule.RuleDisplayText)
                        End If
                        oItem.SubItems.Add(oCurrentRule.SymbolDisplay)
                        oItem.SubItems.Add(oCurrentRule.Timeframe.ShortDescriptionTL)
                        oItem.SubItems.Add(oCurrentRule.SymbolCountText)
                    End If

                    ' When the list has no start lists, every row is selected as it is filled in.
                    If SelectedList.StartLists.Count = 0 Then
                        lvCriteriaRules.Items.Item(lCurrentIndex).Selected = True
                    End If
                Next
            End If

            Call EnableCriteriaRuleButtons()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, False)

        Finally
            lvCriteriaRules.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' Shows the compile error text from AnalyzeList in a critical message box; sErrors is not
    ''' changed, even though it is passed ByRef.
    ''' </summary>
    Private Sub DisplayCompileErrors(ByRef sErrors As String)

        Call NSMsgBox(sErrors, MsgBoxStyle.Critical, "OmniScan Compile Errors")

    End Sub

    ''' <summary>
    ''' Clears every selection under mbCriteriaRuleUpdating, enables the section, then selects the
    ''' first row if there is one.
    ''' </summary>
    Private Sub EnableCriteriaSection()

        mbCriteriaRuleUpdating = True
        Dim lCurrentIndex As Int32

        For lCurrentIndex = 0 To lvCriteriaRules.Items.Count - 1
            lvCriteriaRules.Items.Item(lCurrentIndex).Selected = False
        Next
        mbCriteriaRuleUpdating = False

        lvCriteriaRules.Enabled = True
        ctlLibrary.Enabled = True
        grpCriteriaRules.Enabled = True
        ' The fundamental-rule button needs a full OmniScan, a selected list and no MySymbols
        ' start lists, the same test used in EnableCriteriaRuleButtons and EnableSortCriteria.
        cmdAddFundRule.Enabled = IsFullOmniScan() AndAlso Not SelectedList Is Nothing AndAlso Not SelectedList.HasMySymbolsStartLists
        Call EnableSortCriteria()

        If lvCriteriaRules.Items.Count > 0 Then
            lvCriteriaRules.Items.Item(0).Selected = True
        End If

    End Sub

    ''' <summary>
    ''' Selects every row under mbCriteriaRuleUpdating, then disables the library and rule group.
    ''' lvCriteriaRules itself is not disabled here.
    ''' </summary>
    Private Sub DisableCriteriaSection()

        mbCriteriaRuleUpdating = True
        Dim lCurrentIndex As Int32

        For lCurrentIndex = 0 To lvCriteriaRules.Items.Count - 1
            lvCriteriaRules.Items.Item(lCurrentIndex).Selected = True
        Next
        mbCriteriaRuleUpdating = False

        ctlLibrary.Enabled = False
        grpCriteriaRules.Enabled = False
        Call EnableSortCriteria()

    End Sub

    ''' <summary>
    ''' The criteria library asked for the current list to be redrawn, so the rows are refreshed in
    ''' place.
    ''' </summary>
    Private Sub moCriteriaLibrary_RefreshCurrentList() Handles moCriteriaLibrary.RefreshCurrentList
        Const ThisMethod As String = "ctlOmniScans.moCriteriaLibrary_RefreshCurrentList"
        Dim sCaption As String = String.Empty

        Try

            Call RefreshCriteriaRuleDisplay()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Double-click opens the editor only for unnamed rules in an editable list, so named rules
    ''' cannot be edited this way.
    ''' </summary>
    Private Sub lvCriteriaRules_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCriteriaRules.DoubleClick
        Const ThisMethod As String = "ctlOmniScans.lvCriteriaRules_DoubleClick"
        Dim sCaption As String = String.Empty

        Try

            If SelectedList IsNot Nothing Then
                Dim oRule As CCriteriaRule = SelectedRule

                If oRule IsNot Nothing AndAlso
                   Not oRule.IsNamed AndAlso
                   SelectedList.IsEditable Then

                    OnEditCriteriaRule(oRule)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Editing needs exactly one selected row. The IsNamed check is not repeated here; it is
    ''' applied through the button's enabled state in EnableCriteriaRuleButtons.
    ''' </summary>
    Private Sub cmdEditRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditRule.Click
        Const ThisMethod As String = "ctlOmniScans.cmdEditRule_Click"
        Dim sCaption As String = String.Empty

        Try

            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Return
            End If

            If lvCriteriaRules.SelectedIndices.Count = 1 Then
                Dim oRule As CCriteriaRule = SelectedList.CriteriaRules.Item(lvCriteriaRules.SelectedIndices.Item(0))
                If oRule IsNot Nothing Then
                    OnEditCriteriaRule(oRule)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Every selection change recomputes which rule buttons and menu items are usable.
    ''' </summary>
    Private Sub lvCriteriaRules_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCriteriaRules.SelectedIndexChanged
        Const ThisMethod As String = "ctlOmniScans.lvCriteriaRules_SelectedIndexChanged"
        Dim sCaption As String = String.Empty

        Try

            Call EnableCriteriaRuleButtons()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Everything is turned off when there is no list, when the list is not editable, or when it
    ''' has no start lists. Otherwise, Add is on, Edit needs exactly one unnamed rule selected,
    ''' Delete needs any selection, and Move Up or Down depends on where the selection sits. Each
    ''' menu item copies its button's state.
    ''' </summary>
    Private Sub EnableCriteriaRuleButtons()

        If SelectedList Is Nothing OrElse
           Not SelectedList.IsEditable OrElse
           SelectedList.StartLists.Count = 0 Then

            cmdAddFundRule.Enabled = False
            cmdAddTechRule.Enabled = False
            ctlLibrary.Enabled = False
            cmdEditRule.Enabled = False
            cmdDeleteRule.Enabled = False
            cmdMoveCriteriaUp.Enabled = False
            cmdMoveCriteriaDown.Enabled = False

            mnuAddCriteriaRule.Enabled = False
            mnuEditCriteriaRule.Enabled = False
            mnuDeleteCriteriaRule.Enabled = False
            mnuMoveCriteriaRuleUp.Enabled = False
            mnuMoveCriteriaRuleDown.Enabled = False
            Call EnableSortCriteria()

        Else
            cmdAddFundRule.Enabled = IsFullOmniScan() AndAlso Not SelectedList Is Nothing AndAlso Not SelectedList.HasMySymbolsStartLists
            cmdAddTechRule.Enabled = True
            ctlLibrary.Enabled = True
            mnuAddCriteriaRule.Enabled = True

            ' AndAlso makes sure SelectedIndices.Item(0) is only read when exactly one row is
            ' selected.
            cmdEditRule.Enabled = lvCriteriaRules.SelectedIndices.Count = 1 AndAlso
                                  Not SelectedList.CriteriaRules.Item(lvCriteriaRules.SelectedIndices.Item(0)).IsNamed
            mnuEditCriteriaRule.Enabled = cmdEditRule.Enabled

            cmdDeleteRule.Enabled = lvCriteriaRules.SelectedIndices.Count > 0
            mnuDeleteCriteriaRule.Enabled = cmdDeleteRule.Enabled

            cmdMoveCriteriaUp.Enabled = EnableMoveUp()
            mnuMoveCriteriaRuleUp.Enabled = cmdMoveCriteriaUp.Enabled

            cmdMoveCriteriaDown.Enabled = EnableMoveDown()
            mnuMoveCriteriaRuleDown.Enabled = cmdMoveCriteriaDown.Enabled

            Call EnableSortCriteria()
        End If

    End Sub

    ''' <summary>
    ''' Sort controls are usable only for a selected list that is neither static nor of type
    ''' OmniVest. txtSortCriteria is hidden rather than disabled.
    ''' </summary>
    Private Sub EnableSortCriteria()

        Dim bSortEnabled As Boolean = SelectedList IsNot Nothing _
                                      AndAlso Not SelectedList.IsStatic _
                                      AndAlso SelectedList.ListType <> IOmniScansList.enuListType.enuOmniVest

        grpSortValue.Enabled = bSortEnabled
        pnlSortValue.Enabled = bSortEnabled
        cmbSortOrder.Enabled = bSortEnabled
        cmdSortTechnical.Enabled = bSortEnabled
        cmdSortFundamental.Enabled = bSortEnabled AndAlso IsFullOmniScan() AndAlso Not SelectedList.HasMySymbolsStartLists
        txtSortCriteria.Visible = bSortEnabled
        lblEditorSize.Enabled = bSortEnabled

    End Sub

    ''' <summary>
    ''' Returns True when any of the first N rows is unselected, where N is the number of selected
    ''' rows. This means the selection is not one solid block at the top. For example, with rows 0
    ''' to 4 selected as {0, 1}, rows 0 and 1 are both selected, so the result is False; selected as
    ''' {1, 3}, row 0 is unselected, so the result is True.
    ''' </summary>
    Private Function EnableMoveUp() As Boolean

        Dim lCurrentIndex As Int32

        If lvCriteriaRules.SelectedIndices.Count > 0 Then
            For lCurrentIndex = 0 To lvCriteriaRules.SelectedIndices.Count - 1
                If lvCriteriaRules.Items(lCurrentIndex).Selected = False Then
                    Return True
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Mirror of EnableMoveUp counted from the bottom: item Count - i - 1 is checked for each i
    ''' below the number of selected rows. For example, with 5 rows and {3, 4} selected, rows 4 and
    ''' 3 are checked and the result is False.
    ''' </summary>
    Private Function EnableMoveDown() As Boolean

        Dim lCurrentIndex As Int32

        If lvCriteriaRules.SelectedIndices.Count > 0 Then
            For lCurrentIndex = 0 To lvCriteriaRules.SelectedIndices.Count - 1
                If lvCriteriaRules.Items(lvCriteriaRules.Items.Count - lCurrentIndex - 1).Selected = False Then
                    Return True
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' A rule saved from the fundamental editor goes through the same update path as an edit, with
    ''' compile errors displayed.
    ''' </summary>
    Private Sub mfrmFundamentalEditor_SaveToLibraryClick(ByRef oCriteriaRule As CCriteriaRule) Handles mfrmFundamentalEditor.SaveToLibraryClick
        Const ThisMethod As String = "ctlOmniScans.mfrmFundamentalEditor_SaveToLibraryClick"
        Dim sCaption As String = String.Empty

        Try

            Call CriteriaRuleUpdated(oCriteriaRule)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' The menu is rebuilt every time it opens, so it lists the library as it stands at that
    ''' moment.
    ''' </summary>
    Private Sub mnuLibrary_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLibrary.Popup
        Const ThisMethod As String = "ctlOmniScans.mnuLibrary_Popup"
        Dim sCaption As String = String.Empty

        Try

            mnuLibrary.MenuItems.Clear()
            mnuLibrary.MenuItems.AddRange(GetLibraryMenuItems())

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Finds the library rule whose Name equals the clicked menu item's text; with duplicate names,
    ''' only the first match is used, and with no match nothing happens. A blank rule is added
    ''' first, and CriteriaRuleUpdated then copies the library rule into the selected row's
    ''' position.
    ''' </summary>
    Private Sub CriteriaLibraryRuleAdded(ByVal sender As Object, ByVal e As System.EventArgs)
        Const ThisMethod As String = "ctlOmniScans.CriteriaLibraryRuleAdded"
        Dim sCaption As String = String.Empty

        Try

            Dim oMenuItem As MenuItem = DirectCast(sender, MenuItem)
            Dim oRule As CCriteriaRule

            For Each oRule In moCriteriaLibrary
                If oRule.Name = oMenuItem.Text Then
                    If OnAddCriteriaRule(enuCriteriaRuleType.enuBlank) Then
                        CriteriaRuleUpdated(oRule)
                    End If
                    Exit Sub
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    Private Sub pnlListDefinition_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlListDefinition.Resize
        Const ThisMethod As String = "ctlOmniScans.pnlListDefinition_Resize"
        Dim sCaption As String = String.Empty

        Try

            ' Keeps pnlListDefinition at least 312 wide by taking the shortfall from
            ' pnlTreeViewControls. For example, a width of 300 shrinks the tree-view panel by 12
            ' and resets the definition panel to 312.
            pnlTreeViewControls.Width = IIf(pnlListDefinition.Width < 312, pnlTreeViewControls.Width - (312 - pnlListDefinition.Width), pnlTreeViewControls.Width)
            pnlListDefinition.Width = Math.Max(pnlListDefinition.Width, 312)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    Private Sub lvCriteriaRules_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCriteriaRules.Resize
        Const ThisMethod As String = "ctlOmniScans.lvCriteriaRules_Resize"
        Dim sCaption As String = String.Empty

        Try

            ' Server scans show the timeframe column and hide the count column; local scans do the
            ' reverse. Column 0 takes the width left over after the fixed columns.
            If gbServerScans Then
                lvCriteriaRules.Columns(0).Width = lvCriteriaRules.Width - 125
                lvCriteriaRules.Columns(1).Width = 65
                lvCriteriaRules.Columns(2).Width = 65
                lvCriteriaRules.Columns(3).Width = 0
            Else
                lvCriteriaRules.Columns(0).Width = lvCriteriaRules.Width - 100
                lvCriteriaRules.Columns(1).Width = 50
                lvCriteriaRules.Columns(2).Width = 0
                lvCriteriaRules.Columns(3).Width = 50
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    Private Sub grpCriteriaRules_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpCriteriaRules.Resize
        Const ThisMethod As String = "ctlOmniScans.grpCriteriaRules_Resize"
        Dim sCaption As String = String.Empty

        Try

            ' The move buttons are shown only when the group is taller than 200.
            cmdMoveCriteriaDown.Visible = grpCriteriaRules.Height > 200
            cmdMoveCriteriaUp.Visible = grpCriteriaRules.Height > 200

            ' Keeps grpCriteriaRules at least 150 tall by taking the shortfall from grpStartLists.
            ' For example, a height of 130 shrinks the start lists group by 20.
            grpStartLists.Height = IIf(grpCriteriaRules.Height < 150, grpStartLists.Height - (150 - grpCriteriaRules.Height), grpStartLists.Height)
            grpCriteriaRules.Height = Math.Max(150, grpCriteriaRules.Height)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

    Private Sub grpStartLists_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpStartLists.Resize
        Const ThisMethod As String = "ctlOmniScans.grpStartLists_Resize"
        Dim sCaption As String = String.Empty

        Try

            ' Keeps grpStartLists at least 100 tall, which also limits how far the criteria
            ' group's resize can shrink it.
            grpStartLists.Height = Math.Max(100, grpStartLists.Height)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

#Region " Add Technical Criteria Rule "

    Private Sub cmdAddTechRule_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddTechRule.Click
        Const ThisMethod As String = "ctlOmniScans.cmdAddTechRule_Click"
        Dim sCaption As String = String.Empty

        Try

            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Return
            End If

            ' Adds a technical-formula rule and edits the last rule, which is the one just added.
            ' If the selected rule is still blank after editing, it is removed from both the
            ' collection and the list view so no empty row is left behind.
            If OnAddCriteriaRule(enuCriteriaRuleType.enuTechnicalFormula) Then
                Call OnEditTechnicalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
                If Not SelectedRule Is Nothing AndAlso SelectedRule.IsBlankRule Then
                    SelectedList.CriteriaRules.Remove(SelectedRule)
                    lvCriteriaRules.Items.RemoveAt(lvCriteriaRules.SelectedIndices(0))
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCaption)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaption, True)

        Finally

        End Try

    End Sub

#End Region 'Add Technical Criteria Rule

#End Region 'VTen/VTfn handler

End Class
