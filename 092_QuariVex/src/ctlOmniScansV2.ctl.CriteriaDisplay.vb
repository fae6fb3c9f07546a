' Keeps the criteria-rule list view of a scan-list editor in step with the selected list's
' CriteriaRules, and switches the matching buttons and menu items on or off from the list's state
' and the current selection. Add, edit, delete, move and library actions are passed on to the
' On... and CriteriaRuleUpdated routines, and resize handlers enforce minimum panel sizes.
' RefreshCriteriaRuleDisplay is the central sync step and always ends by recomputing the button
' states. Each public method and event handler wraps its body in a Try whose When filter calls
' FilterNativeException with Marshal.GetExceptionPointers, then logs through LogError with the
' native details appended.
Imports VB = Microsoft.VisualBasic
Imports QuariVex.modPrilaVikMain
Imports VB6 = ZenveLor.modVB6
Imports VTVendorUtils110
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

Imports System.Management

Partial Public Class ctlOmniScansV2

  '************************************************************************************************************
  '* VISUAL BASIC 6 USER CONTROL MASTER TEMPLATE
  '************************************************************************************************************
    Inherits ZenveLor.ctlVB6UserControlBase

#Region " Windows Form Designer generated code "

    Public Sub RefreshSelectedSymbolCount(bHasFocus As Boolean, bEnsureSelectedVisible As Boolean)

        ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers is read
        ' while the exception is live. Only exceptions the filter accepts are caught and logged;
        ' any other exception propagates to the caller. The text that goes into
        ' sNativeExceptionInfo is appended to the stack trace in the log entry.
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The symbol-count work is done by the tree view control; this method only adds the
            ' native-exception filter and logging around the call.
            ctlNSTreeview.RefreshSelectedSymbolCount(bHasFocus, bEnsureSelectedVisible)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub
    Public Sub RefreshSymbolCount(hasFocus As Boolean)

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' This is the same pass-through as RefreshSelectedSymbolCount, minus the
            ' ensure-visible flag.
            ctlNSTreeview.RefreshSymbolCount(hasFocus)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Rows are reused in place instead of cleared, so row i always shows CriteriaRules(i). Surplus
    ''' rows are trimmed from the end, existing rows are rewritten, and missing rows are appended.
    ''' Other handlers, such as cmdEditRule_Click, rely on this to map a selected index straight to
    ''' a rule.
    ''' </summary>
    Public Sub RefreshCriteriaRuleDisplay()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim oCriteriaRule As CCriteriaRule
            Dim oItem As ListViewItem

            ' BeginUpdate is paired with EndUpdate in the Finally block, so repainting resumes
            ' even when an exception is caught and logged.
            lvCriteriaRules.BeginUpdate()
            ' With no list selected, the rows are left as they are and only the buttons are
            ' recomputed. Trim example: 5 rows and 3 rules gives the loop i = 4 To 3 Step -1,
            ' which removes rows 4 and 3. With 2 rows and 4 rules the loop runs from 1 down to 4,
            ' so it never executes.
            If (Not SelectedList Is Nothing) Then

                'remove extraneous items
                For i = lvCriteriaRules.Items.Count - 1 To SelectedList.CriteriaRules.Count Step -1
                    lvCriteriaRules.Items(i).Remove()
                Next i

                For i = 0 To SelectedList.CriteriaRules.Count - 1
                    oCriteriaRule = SelectedList.CriteriaRules(i)
                    ' An existing row has its four columns rewritten: named rules show Name and
                    ' unnamed rules show RuleDisplayText, followed by symbol display, short
                    ' timeframe text and symbol count text. Otherwise a new row is added with the
                    ' same three subitems in the same order.
                    If lvCriteriaRules.Items.Count > i Then
                        If oCriteriaRule.IsNamed Then
                            lvCriteriaRules.Items(i).SubItems.Item(0).Text = oCriteriaRule.Name
                        Else
                            lvCriteriaRules.Items(i).SubItems.Item(0).Text = oCriteriaRule.RuleDisplayText
                        End If
                        lvCriteriaRules.Items(i).SubItems.Item(1).Text = oCriteriaRule.SymbolDisplay
                        lvCriteriaRules.Items(i).SubItems.Item(2).Text = oCriteriaRule.Timeframe.ShortDescriptionTL
                        lvCriteriaRules.Items(i).SubItems.Item(3).Text = oCriteriaRule.SymbolCountText
                    Else
                        If oCriteriaRule.IsNamed Then
                            oItem = lvCriteriaRules.Items.Add(oCriteriaRule.Name)
                        Else
                            oItem = lvCriteriaRules.Items.Add(oCriteriaRule.RuleDisplayText)
                        End If
                        oItem.SubItems.Add(oCriteriaRule.SymbolDisplay)
                        oItem.SubItems.Add(oCriteriaRule.Timeframe.ShortDescriptionTL)
                        oItem.SubItems.Add(oCriteriaRule.SymbolCountText)
                    End If
                    ' When the list has no start lists, every row is selected.
                    ' EnableCriteriaRuleButtons disables all rule buttons in that same case.
                    If SelectedList.StartLists.Count = 0 Then lvCriteriaRules.Items(i).Selected = True
                Next i
            End If

            ' This runs even when SelectedList is Nothing, and in that case it disables every rule
            ' button.
            EnableCriteriaRuleButtons()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        Finally
            lvCriteriaRules.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Shows the compile error text in a critical message box. sErrors is only read here.
    ''' </summary>
    Private Sub DisplayCompileErrors(ByRef sErrors As String)

        NSMsgBox(sErrors, MsgBoxStyle.Critical, "OmniScan Compile Errors")
    End Sub

    ''' <summary>
    ''' The selection is cleared while mbCriteriaRuleUpdating is True. The flag is reset before the
    ''' controls are enabled and row 0 is selected, so that last selection happens with the flag
    ''' False.
    ''' </summary>
    Private Sub EnableCriteriaSection()

        Dim i As Integer

        mbCriteriaRuleUpdating = True
        For i = 0 To (lvCriteriaRules.Items.Count - 1)
            lvCriteriaRules.Items(i).Selected = False
        Next i
        mbCriteriaRuleUpdating = False

        lvCriteriaRules.Enabled = True
        ctlLibrary.Enabled = True
        grpCriteriaRules.Enabled = True
        EnableSortCriteria()
        If (lvCriteriaRules.Items.Count > 0) Then
            lvCriteriaRules.Items(0).Selected = True
        End If
    End Sub
    ''' <summary>
    ''' Every row is selected while mbCriteriaRuleUpdating is True. The library control and the
    ''' rules group are then disabled. The Enabled state of lvCriteriaRules itself is not changed
    ''' here.
    ''' </summary>
    Private Sub DisableCriteriaSection()

        Dim i As Integer

        mbCriteriaRuleUpdating = True
        For i = 0 To (lvCriteriaRules.Items.Count - 1)
            lvCriteriaRules.Items(i).Selected = True
        Next i
        mbCriteriaRuleUpdating = False

        ctlLibrary.Enabled = False
        grpCriteriaRules.Enabled = False
        EnableSortCriteria()
    End Sub
    ''' <summary>
    ''' The criteria library raises this event, and it leads to a full row-by-row resync of the
    ''' rules view.
    ''' </summary>
    Private Sub moCriteriaLibrary_RefreshCurrentList() Handles moCriteriaLibrary.RefreshCurrentList

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            RefreshCriteriaRuleDisplay()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' A double-click opens the editor only for an unnamed rule in an editable list. Named rules
    ''' and read-only lists are ignored without any message.
    ''' </summary>
    Private Sub lvCriteriaRules_DoubleClick(sender As Object, e As EventArgs) Handles lvCriteriaRules.DoubleClick

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oCriteriaRule As CCriteriaRule

            If (Not SelectedList Is Nothing) Then
                oCriteriaRule = SelectedRule
                If (Not oCriteriaRule Is Nothing) Then
                    If (oCriteriaRule.IsNamed = False) Then
                        If (SelectedList.IsEditable) Then
                            OnEditCriteriaRule(oCriteriaRule)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only when exactly one row is selected. The row index is used directly as the
    ''' CriteriaRules index, which depends on the row/rule alignment kept by
    ''' RefreshCriteriaRuleDisplay. The IsNamed and IsEditable conditions are applied when
    ''' EnableCriteriaRuleButtons decides whether this button is enabled.
    ''' </summary>
    Private Sub cmdEditRule_Click(sender As Object, e As EventArgs) Handles cmdEditRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oRule As CCriteriaRule

            If (SelectedList Is Nothing) Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            Else
                If (lvCriteriaRules.SelectedIndices.Count = 1) Then
                    oRule = SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0))
                    If (Not oRule Is Nothing) Then
                        OnEditCriteriaRule(oRule)
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub lvCriteriaRules_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCriteriaRules.SelectedIndexChanged

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            EnableCriteriaRuleButtons()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Everything is disabled when there is no list, or the list is not editable, is static, or has
    ''' no start lists. Otherwise Add is always on, Edit needs a single unnamed rule, Delete needs
    ''' any selection, and Move follows EnableMoveUp and EnableMoveDown. Each menu item copies its
    ''' button's state. EnableSortCriteria runs in both branches.
    ''' </summary>
    Private Sub EnableCriteriaRuleButtons()

        If SelectedList Is Nothing OrElse SelectedList.IsEditable = False OrElse SelectedList.IsStatic OrElse SelectedList.StartLists.Count = 0 Then
            cmdAddFundRule.Enabled = False
            cmdAddTechRule.Enabled = False
            ctlLibrary.Enabled = False
            cmdMoveCriteriaUp.Enabled = False
            cmdMoveCriteriaDown.Enabled = False
            mnuAddCriteriaRule.Enabled = False
            mnuEditCriteriaRule.Enabled = False
            mnuDeleteCriteriaRule.Enabled = False
            mnuMoveCriteriaRuleUp.Enabled = False
            mnuMoveCriteriaRuleDown.Enabled = False
            cmdEditRule.Enabled = False
            cmdDeleteRule.Enabled = False
            EnableSortCriteria()
        Else
            cmdAddFundRule.Enabled = True
            cmdAddTechRule.Enabled = True
            ctlLibrary.Enabled = True
            mnuAddCriteriaRule.Enabled = True
            ' AndAlso short-circuits, so SelectedIndices(0) is read only when exactly one row is
            ' selected.
            cmdEditRule.Enabled = (lvCriteriaRules.SelectedIndices.Count = 1 AndAlso SelectedList.CriteriaRules(lvCriteriaRules.SelectedIndices(0)).IsNamed = False)
            mnuEditCriteriaRule.Enabled = cmdEditRule.Enabled
            cmdDeleteRule.Enabled = (lvCriteriaRules.SelectedIndices.Count > 0)
            mnuDeleteCriteriaRule.Enabled = cmdDeleteRule.Enabled
            cmdMoveCriteriaUp.Enabled = EnableMoveUp()
            mnuMoveCriteriaRuleUp.Enabled = cmdMoveCriteriaUp.Enabled
            cmdMoveCriteriaDown.Enabled = EnableMoveDown()
            mnuMoveCriteriaRuleDown.Enabled = cmdMoveCriteriaDown.Enabled
            EnableSortCriteria()
        End If
    End Sub
    ''' <summary>
    ''' The sort controls depend only on a list existing and not being static, not on the current
    ''' selection. The same bEnabled value also sets the visibility of txtSortCriteria.
    ''' </summary>
    Private Sub EnableSortCriteria()

        Dim bEnabled As Boolean

        bEnabled = (Not SelectedList Is Nothing AndAlso SelectedList.IsStatic = False)
        cmdSortOrder.Enabled = bEnabled
        cmdSortTechnical.Enabled = bEnabled
        cmdSortFundamental.Enabled = bEnabled
        txtSortCriteria.Visible = bEnabled
        lblEditorSize.Enabled = bEnabled
    End Sub
    ''' <summary>
    ''' With k rows selected, up is possible only if some row among the first k is unselected;
    ''' otherwise the selection already fills the top. Example with 4 rows and selection {0,2}: k=2,
    ''' row 1 is unselected, so the result is True. With selection {0,1} both checked rows are
    ''' selected, so the result is False.
    ''' </summary>
    Private Function EnableMoveUp() As Boolean

        Dim i As Integer

        If (lvCriteriaRules.SelectedIndices.Count > 0) Then
            For i = 0 To (lvCriteriaRules.SelectedIndices.Count - 1)
                If (lvCriteriaRules.Items(i).Selected = False) Then
                    Return True
                End If
            Next i
        End If
        Return False
    End Function
    ''' <summary>
    ''' This mirrors EnableMoveUp from the bottom and checks the last k rows. Example with 4 rows
    ''' and selection {1,3}: k=2, row 3 is selected but row 2 is not, so the result is True. With
    ''' selection {2,3} the result is False.
    ''' </summary>
    Private Function EnableMoveDown() As Boolean

        Dim i As Integer

        If (lvCriteriaRules.SelectedIndices.Count > 0) Then
            For i = 0 To (lvCriteriaRules.SelectedIndices.Count - 1)
                If (lvCriteriaRules.Items(lvCriteriaRules.Items.Count - i - 1).Selected = False) Then
                    Return True
                End If
            Next i
        End If
        Return False
    End Function
    ''' <summary>
    ''' Saving to the library from the fundamental editor is handled exactly like a rule update.
    ''' </summary>
    Private Sub mfrmFundamentalEditor_SaveToLibraryClick(ByRef oCriteriaRule As CCriteriaRule) Handles mfrmFundamentalEditor.SaveToLibraryClick

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            CriteriaRuleUpdated(oCriteriaRule)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' The submenu is cleared and rebuilt each time it pops up, so it always reflects the current
    ''' library.
    ''' </summary>
    Private Sub mnuLibrary_Popup(sender As Object, e As EventArgs) Handles mnuLibrary.Popup

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            mnuLibrary.MenuItems.Clear()
            mnuLibrary.MenuItems.AddRange(GetLibraryMenuItems())
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' This method has no Handles clause and reads sender as a MenuItem. It finds the first library
    ''' rule whose Name equals the item text, adds a blank rule, and applies the library rule
    ''' through CriteriaRuleUpdated. If no name matches, nothing happens.
    ''' </summary>
    Private Sub CriteriaLibraryRuleAdded(sender As Object, e As EventArgs)

        Dim sNativeExceptionInfo As String = String.Empty
        Dim oMenuItem As MenuItem
        Dim oCriteriaRule As CCriteriaRule

        Try
            oMenuItem = CType(sender, MenuItem)
            For Each oCriteriaRule In moCriteriaLibrary
                If oCriteriaRule.Name = oMenuItem.Text Then
                    OnAddCriteriaRule(enuCriteriaRuleType.enuBlank)
                    CriteriaRuleUpdated(oCriteriaRule)
                    Exit Sub
                End If
            Next oCriteriaRule
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub pnlListDefinition_Resize(sender As Object, e As EventArgs) Handles pnlListDefinition.Resize

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Enforces a minimum width of 312. If the panel is narrower, the tree-view panel gives
            ' up the shortfall: a width of 300 takes 12 from pnlTreeViewControls, then the panel
            ' is set to 312. Any Resize raised again by that assignment sees a width of 312 and
            ' changes nothing.
            pnlTreeViewControls.Width = CInt(IIf(pnlListDefinition.Width < 312, pnlTreeViewControls.Width - (312 - pnlListDefinition.Width), pnlTreeViewControls.Width))
            pnlListDefinition.Width = Math.Max(pnlListDefinition.Width, 312)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub lvCriteriaRules_Resize(sender As Object, e As EventArgs) Handles lvCriteriaRules.Resize

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' One of columns 2 and 3 is hidden by giving it a width of 0. Server scans hide the
            ' symbol count column, and other scans hide the timeframe column. Column 0 takes the
            ' remaining width: 115 = 50 + 65 and 100 = 50 + 50, so a 400-wide view gives column 0
            ' a width of 285 or 300.
            If (gbServerScans = True) Then
                lvCriteriaRules.Columns(0).Width = lvCriteriaRules.Width - 115
                lvCriteriaRules.Columns(1).Width = 50
                lvCriteriaRules.Columns(2).Width = 65
                lvCriteriaRules.Columns(3).Width = 0
            Else
                lvCriteriaRules.Columns(0).Width = lvCriteriaRules.Width - 100
                lvCriteriaRules.Columns(1).Width = 50
                lvCriteriaRules.Columns(2).Width = 0
                lvCriteriaRules.Columns(3).Width = 50
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub grpCriteriaRules_Resize(sender As Object, e As EventArgs) Handles grpCriteriaRules.Resize

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The move buttons are shown only above a height of 200. The group's minimum height of
            ' 150 is taken from grpStartLists: at 140, grpStartLists shrinks by 10 and this group
            ' is set to 150.
            cmdMoveCriteriaDown.Visible = (grpCriteriaRules.Height > 200)
            cmdMoveCriteriaUp.Visible = (grpCriteriaRules.Height > 200)
            grpStartLists.Height = CInt(IIf(grpCriteriaRules.Height < 150, grpStartLists.Height - (150 - grpCriteriaRules.Height), grpStartLists.Height))
            grpCriteriaRules.Height = Math.Max(150, grpCriteriaRules.Height)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub grpStartLists_Resize(sender As Object, e As EventArgs) Handles grpStartLists.Resize

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Enforces a minimum height of 100; the Max leaves any taller height unchanged.
            grpStartLists.Height = Math.Max(100, grpStartLists.Height)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a technical formula rule and opens the editor on the last rule in CriteriaRules. If the
    ''' selected rule is still blank afterwards, it is removed from the list and its first selected
    ''' row is removed from the view, keeping rows and rules aligned.
    ''' </summary>
    Private Sub cmdAddTechRule_Click(sender As Object, e As EventArgs) Handles cmdAddTechRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (SelectedList Is Nothing) Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            OnAddCriteriaRule(enuCriteriaRuleType.enuTechnicalFormula)
            OnEditTechnicalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
            If (Not SelectedRule Is Nothing AndAlso SelectedRule.IsBlankRule = True) Then
                SelectedList.CriteriaRules.Remove(SelectedRule)
                lvCriteriaRules.Items.RemoveAt(lvCriteriaRules.SelectedIndices(0))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as cmdAddTechRule_Click, except that it adds a fundamental range rule and opens
    ''' the fundamental editor.
    ''' </summary>
    Private Sub cmdAddFundRule_Click(sender As Object, e As EventArgs) Handles cmdAddFundRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (SelectedList Is Nothing) Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub
            End If

            OnAddCriteriaRule(enuCriteriaRuleType.enuFundamentalRangeBoth)
            OnEditFundamentalRule(SelectedList.CriteriaRules(SelectedList.CriteriaRules.Count - 1))
            If (Not SelectedRule Is Nothing AndAlso SelectedRule.IsBlankRule = True) Then
                SelectedList.CriteriaRules.Remove(SelectedRule)
                lvCriteriaRules.Items.RemoveAt(lvCriteriaRules.SelectedIndices(0))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' This and the two move handlers below only guard against a missing list; the actual work is
    ''' done in the On... routines.
    ''' </summary>
    Private Sub cmdDeleteRule_Click(sender As Object, e As EventArgs) Handles cmdDeleteRule.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (SelectedList Is Nothing) Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            Else
                OnDeleteCriteriaRule()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub cmdMoveCriteriaUp_Click(sender As Object, e As EventArgs) Handles cmdMoveCriteriaUp.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (SelectedList Is Nothing) Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            Else
                OnMoveCriteriaRuleUp()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub cmdMoveCriteriaDown_Click(sender As Object, e As EventArgs) Handles cmdMoveCriteriaDown.Click

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If (SelectedList Is Nothing) Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
            Else
                OnMoveCriteriaRuleDown()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' SuspendUpdateEvent is cleared only after the update has been applied. If CriteriaRuleUpdated
    ''' throws and the filter catches it, the flag is left as it was.
    ''' </summary>
    Private Sub FundamentalRuleUpdated(ByRef oCriteriaRule As CCriteriaRule) Handles mfrmFundamentalEditor.UpdateCriteriaRule

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            CriteriaRuleUpdated(oCriteriaRule)
            mfrmFundamentalEditor.SuspendUpdateEvent = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

#End Region
End Class
