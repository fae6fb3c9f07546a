' Manages the symbol-list side of the scan control: list checkboxes, list and folder context
' menus, the criteria library dropdown, and the sort criteria for fundamental fields. Checking a
' list node marks the list as analyzed and passes it to AnalyzeList. AnalyzeList either
' recalculates the list locally or, when gbServerScans is set, only saves sort values; either path
' can raise ListRecalculated. InitializeFundamentalFieldsMenu files numeric fundamental fields
' under letter-range submenus. Clicking one of them sets the selected list's sort criteria, saves
' it and raises the same event. IsFundamentalField searches that built menu, so it finds nothing
' until the menu has been filled.
Imports VTWeb110
Imports Microsoft.VisualBasic.ControlChars
Imports VB = Microsoft.VisualBasic
Imports VelnoMex.modCollectionExtensions
Imports ZenveLor
Imports System.Runtime.InteropServices

Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

#Region "Public Events"
#Region "List Events"
#End Region
#End Region

#Region "Private Variables"
    ' The fundamental fields the sort menus leave out (none are known: the list that filled it is lost).
    Private mcolIgnoreFundFields As New System.Collections.Specialized.StringCollection

#Region "Criteria Rules"
#Region "Management Routines"
#End Region
#End Region
#End Region

#Region "Controls"
    Friend WithEvents cmdEditRule As System.Windows.Forms.Button
    Friend WithEvents grpSortValue As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSortFundamental As System.Windows.Forms.Button
    Friend WithEvents cmdApplySort As System.Windows.Forms.Button
    Friend WithEvents btnApplyUpdateFrequency As System.Windows.Forms.Button
    Friend WithEvents cmdNewList As System.Windows.Forms.Button
    ''' <summary>
    ''' Filled each time the library dropdown opens and emptied again once its menu has been shown.
    ''' </summary>
    Friend WithEvents mnuLibrary As System.Windows.Forms.ContextMenu
    Friend WithEvents lblCountHeader As System.Windows.Forms.Label
    Friend WithEvents lblSymbolListsHeader As System.Windows.Forms.Label
#End Region

#Region "Event Functions"
    ''' <summary>
    ''' Keeps the list's analyzed flag in step with its tree checkbox, runs a non-forced analysis,
    ''' and then records the new state with the list manager and listeners.
    ''' </summary>
    Private Sub ctlNSTreeview_CheckBoxStateChange(ByVal oNodeSymbolList As CNSTreeNodeSymbolList) Handles ctlNSTreeview.CheckBoxStateChange
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oSymbolList As CSymbolList = oNodeSymbolList.SymbolList
            oSymbolList.IsAnalyzed = (oNodeSymbolList.CheckBoxState = enuCheckBoxState.enuChecked)
            ' The update-frequency button is only usable while the list is analyzed.
            btnApplyUpdateFrequency.Enabled = oSymbolList.IsAnalyzed
            AnalyzeList(oSymbolList, False) 'analyze (preform calculations)
            goSymbolListManager.UpdateAnalyzed(oNodeSymbolList.SymbolList, oNodeSymbolList.Checked)
            RaiseEvent ListCheckStateChanged(oNodeSymbolList.SymbolList.ListID, oNodeSymbolList.Checked)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException returns True. The filter runs before the
            ' stack unwinds, which is when Marshal.GetExceptionPointers still describes the
            ' exception in flight. Exceptions the filter rejects are not caught here.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Recalculates a list and tells listeners about it. With server scans, nothing is computed
    ''' locally: only a forced call saves the selected list's sort values and raises
    ''' ListRecalculated, and a non-forced call (as from a checkbox change) does nothing.
    ''' </summary>
    Private Sub AnalyzeList(ByVal oList As CSymbolList, ByVal bForce As Boolean)
        If gbServerScans Then
            If bForce Then
                SaveScanSortValues(SelectedList)
                RaiseEvent ListRecalculated(oList.ListID)
            End If
        Else
            ' Local analysis needs a list that is analyzable, currently analyzed, and has BasedOn
            ' "D" or "M"; any other list is silently skipped.
            If oList.IsAnalyzable AndAlso oList.IsAnalyzed AndAlso _
                    (gbServerScans OrElse _
                    ((oList.BasedOn = "D") Or (oList.BasedOn = "M"))) Then
                Dim iResp As Boolean

                Dim compileErrors As String = Nothing

                goProcess.ProcessMajor = TL("Updating %1...", oList.ListName)
                Cursor = Cursors.WaitCursor
                ' The Finally restores the cursor even if the manager's analysis throws;
                ' ProcessMajor is cleared only when the call returns.
                Try
                    iResp = goSymbolListManager.AnalyzeList(oList, False, True, compileErrors)
                    goProcess.ProcessMajor = ""
                Finally
                    Cursor = Cursors.Default
                End Try
                ' A failed analysis shows compile errors only if the manager filled them in;
                ' otherwise it fails without a message.
                If iResp = False Then
                    If compileErrors IsNot Nothing Then
                        DisplayCompileErrors(compileErrors)
                    End If
                Else
                    ' On success the symbol count and rule display are refreshed before the sort
                    ' values are saved and listeners are told.
                    ctlNSTreeview.RefreshSelectedSymbolCount(True, False)
                    Call RefreshCriteriaRuleDisplay()
                    SaveScanSortValues(SelectedList)
                    RaiseEvent ListRecalculated(oList.ListID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Menu items are enabled or disabled for the current selection each time the menu opens, so
    ''' they follow selection changes.
    ''' </summary>
    Private Sub mnuListMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuListMenu.Popup
        Dim sNativeInfo As String = String.Empty

        Try
            SetListMenuProperties(SelectedList)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub mnuFolderMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFolderMenu.Popup
        Dim sNativeInfo As String = String.Empty

        Try
            SetFolderMenuProperties(SelectedFolder)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub mnuListMoveList_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles mnuList_MoveList.Popup
        Dim sNativeInfo As String = String.Empty

        Dim colDisplayedFolderNames As SortedList
        Dim iFolderID As Integer
        Dim oFolder As CSymbolListFolder
        Dim mnuNewItem As System.Windows.Forms.MenuItem

        ' The submenu is rebuilt on every popup, so folders added or renamed since the last popup
        ' appear without extra bookkeeping.
        Try
            colDisplayedFolderNames = New SortedList

            'clear all the menu-items:
            mnuList_MoveList.MenuItems.Clear()

            ' With no list selected, the submenu stays empty, not even showing the new-folder
            ' item.
            If SelectedList Is Nothing Then Exit Sub

            'add a menu-item for each folder:
            For Each oFolder In goSymbolListManager.Folders
                ' Only folders with a numeric ID below zero qualify, other than the one holding
                ' the selected list. The IsNumeric check keeps Integer.Parse from throwing on
                ' non-numeric IDs.
                If IsNumeric(oFolder.FolderID) Then
                    iFolderID = Integer.Parse(oFolder.FolderID)
                    If iFolderID < 0 AndAlso String.Compare(oFolder.FolderID, SelectedList.FolderID) <> 0 Then
                        ' Names are the SortedList keys, so folders are listed alphabetically by
                        ' name.
                        colDisplayedFolderNames.Add(oFolder.FolderName, oFolder.FolderName)
                    End If
                End If
            Next

            For iFolderID = 0 To colDisplayedFolderNames.Count - 1
                ' Dynamic items share the handler of the fixed new-folder item, which tells them
                ' apart by caption text.
                mnuNewItem = mnuList_MoveList.MenuItems.Add(CStr(colDisplayedFolderNames.GetByIndex(iFolderID)), AddressOf mnuListMoveToNew_Click)
            Next

            ' The separator is added only when folder items exist, so an empty list never starts
            ' with a bar.
            If colDisplayedFolderNames.Count > 0 Then
                'add seperator-bar:
                mnuList_MoveList.MenuItems.Add("-")
            End If

            'add the "new folder" item (which always appears at bottom of list):
            mnuList_MoveList.MenuItems.Add(mnuList_MoveToNew)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Serves both the fixed new-folder item and each folder item added at popup time.
    ''' </summary>
    Private Sub mnuListMoveToNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuList_MoveToNew.Click
        Dim sNativeInfo As String = String.Empty

        Dim sFolderName As String
        Dim mnuMenuItem As System.Windows.Forms.MenuItem
        Dim oFolder As CSymbolListFolder

        Try
            mnuMenuItem = CType(sender, System.Windows.Forms.MenuItem)
            sFolderName = mnuMenuItem.Text

            ' The case-insensitive caption match on "[New Folder]" picks the new-folder path; any
            ' other caption is matched case-insensitively against folder names.
            If String.Compare(sFolderName, "[New Folder]", True) = 0 Then
                MoveListToNewFolder()
            Else 'user selected a folder:
                For Each oFolder In goSymbolListManager.Folders
                    If String.Compare(sFolderName, oFolder.FolderName, True) = 0 Then
                        'found the folder to move
                        MoveListToFolder(oFolder)
                    End If
                Next
            End If

            mnuMenuItem = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Criteria Rules"
    ''' <summary>
    ''' Updates all text to proper language
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub TranslateForm()

        ' Sets every visible caption through TL; an ampersand marks the following letter as the
        ' keyboard access key.
        lblSymbolListsHeader.Text = TL("Symbol Lists:")
        lblCountHeader.Text = TL("Count:")
        cmdNewList.Text = TL("&New List")
        cmdDeleteList.Text = TL("&Delete List")
        cmdCloneList.Text = TL("Duplicate")
        grpStartLists.Text = TL("Starting Population")
        cmdAddStartList.Text = TL("&Add")
        cmdDeleteStartList.Text = TL("&Delete")
        ' Column indices follow the order the list views' columns were created in, so they must
        ' change with any reordering of those columns.
        lvStartLists.Columns.Item(0).Text = TL("List Names")
        lvStartLists.Columns.Item(1).Text = TL("Count")
        grpCriteriaRules.Text = TL("Criteria Rules")
        cmdAddFundRule.Text = TL("&Fundamental")
        cmdAddTechRule.Text = TL("&Technical")
        ctlLibrary.ButtonText = TL("&Library")
        cmdEditRule.Text = TL("&Edit")
        cmdDeleteRule.Text = TL("&Delete")
        cmdMoveCriteriaDown.Text = TL("Do&wn")
        cmdMoveCriteriaUp.Text = TL("&Up")
        lblNewRule.Text = TL("New Rule:")
        lvCriteriaRules.Columns.Item(0).Text = TL("Rules")
        lvCriteriaRules.Columns.Item(1).Text = TL("Symbol")
        lvCriteriaRules.Columns.Item(2).Text = TL("Timeframe")
        lvCriteriaRules.Columns.Item(3).Text = TL("Count")
    End Sub

    Private Sub ctlLibrary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlLibrary.Click
        Dim sNativeInfo As String = String.Empty

        Try
            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "OmniScan")
                Exit Sub
            End If

            'show the criteria library:
            moCriteriaLibrary.ShowCriteriaLibrary()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlLibrary_DropdownClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlLibrary.DropdownClick
        Dim sNativeInfo As String = String.Empty

        Dim iIndex As Integer
        Dim mnuItem As MenuItem
        Dim oManager As VTVBA110.CNamedFormulaMgr
        Dim oNamedFormulas As SortedList
        Dim oNamedFormula As VTVBA110.CNamedFormula

        Try
            'add menu items:
            oManager = VTVBA110.CNamedFormulaMgr.GetInstance
            oManager.Initialize()
            oNamedFormulas = oManager.NamedFormulaCollection
            If Not (oNamedFormulas Is Nothing) Then
                For iIndex = 0 To oNamedFormulas.Count - 1
                    oNamedFormula = CType(oNamedFormulas.GetByIndex(iIndex), VTVBA110.CNamedFormula)
                    ' Each item's caption is the formula name, which ClickLibraryItem later uses
                    ' as its lookup key.
                    mnuItem = mnuLibrary.MenuItems.Add(oNamedFormula.FormulaName)
                    AddHandler mnuItem.Click, AddressOf ClickLibraryItem
                Next iIndex
            End If

            'open library menu-item:
            If mnuLibrary.MenuItems.Count > 0 Then mnuLibrary.MenuItems.Add("-")
            ' This fixed item is always last, which the handler removal below depends on.
            mnuItem = mnuLibrary.MenuItems.Add("Open Criteria Library...")
            AddHandler mnuItem.Click, AddressOf ctlLibrary_Click

            ' The menu's items are built right before showing it and are removed straight after.
            ctlLibrary.ShowContextMenu()
            'clear all listeners:
            For iIndex = 0 To mnuLibrary.MenuItems.Count - 3
                mnuItem = mnuLibrary.MenuItems.Item(iIndex)
                RemoveHandler mnuItem.Click, AddressOf ClickLibraryItem
            Next
            ' The open-library item is always last, so its handler is removed by position.
            RemoveHandler mnuLibrary.MenuItems.Item(mnuLibrary.MenuItems.Count - 1).Click, AddressOf ctlLibrary_Click
            mnuLibrary.MenuItems.Clear()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ClickLibraryItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNativeInfo As String = String.Empty

        Dim sRuleName As String
        Dim oCriteriaRule As CCriteriaRule
        Dim oMenuItem As System.Windows.Forms.MenuItem

        Try
            ' The clicked caption is a formula name and is used to look up the matching rule in
            ' the criteria library.
            oMenuItem = CType(sender, System.Windows.Forms.MenuItem)
            sRuleName = oMenuItem.Text
            oCriteriaRule = moCriteriaLibrary.GetRuleByName(sRuleName)

            InsertLibraryRule(oCriteriaRule)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by library menu clicks and the library's own InsertRule event. A blank rule is added
    ''' first, and it is filled from the library rule only if adding succeeded.
    ''' </summary>
    Private Sub InsertLibraryRule(ByVal oCriteriaRule As CCriteriaRule) Handles moCriteriaLibrary.InsertRule
        Dim sNativeInfo As String = String.Empty

        Try
            If OnAddCriteriaRule(enuCriteriaRuleType.enuBlank) Then
                Call CriteriaRuleUpdated(oCriteriaRule)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Sort Criteria"
    Private Sub cmdSortFundamental_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSortFundamental.Click
        Dim sNativeInfo As String = String.Empty

        Dim oLoc As Point

        Try
            If SelectedList Is Nothing Then
                NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "OmniScan")
                Exit Sub
            End If

            ' Places the menu just below the button's left edge; the point is given relative to
            ' grpSortValue.
            oLoc = New Point(cmdSortFundamental.Left, cmdSortFundamental.Bottom)
            mnuSortFundamentals.Show(grpSortValue, oLoc)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to each fundamental field menu item. The Tag holds the field abbreviation and the
    ''' Text holds the display name; both are passed on before the sort values are saved and
    ''' listeners are told.
    ''' </summary>
    Private Sub ClickFundamentalSortItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim sNativeInfo As String = String.Empty

        Dim oMenuItem As System.Windows.Forms.MenuItem

        Try
            oMenuItem = CType(sender, System.Windows.Forms.MenuItem)
            AddFundamentalSortCriteria(CStr(oMenuItem.Tag), oMenuItem.Text)
            SaveScanSortValues(SelectedList)
            RaiseEvent ListRecalculated(SelectedList.ListID)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes the fundamental fields on the menu
    ''' </summary>
    ''' <remarks>Passes back the field names with their abbreviations in the MenuItem.Tag</remarks>
    Private Function GetFundamentalFieldsMenuItems() As MenuItem()
        ' Builds the same filtered field items as InitializeFundamentalFieldsMenu, but as a flat
        ' array without letter grouping.
        Dim oColStrings As ArrayList
        Dim mnuFields() As MenuItem
        Dim iIndex As Integer
        Dim aFields() As TypeOmniField
        Dim mnuItem As System.Windows.Forms.MenuItem

        oColStrings = New ArrayList
        ' Starting with an upper bound of -1 gives an empty array, so the function returns zero
        ' items rather than Nothing when no field qualifies.
        ReDim mnuFields(-1)

        ' GetFields returns a field count, and the loop uses it as the number of entries to read
        ' from aFields.
        iIndex = goFundamentalScans.GetFields(aFields)

        'loop through the accepted fields and add them to the menu
        For index As Integer = 0 To iIndex - 1
            With aFields(index)
                ' Only numeric fields are offered. The ignore check upper-cases the name, and
                ' StringCollection.Contains is case-sensitive, so entries must be stored
                ' upper-case to match.
                If .IsNumeric AndAlso Not mcolIgnoreFundFields.Contains(.sName.ToUpper) Then
                    mnuItem = New MenuItem(.sName)
                    mnuItem.Tag = .sAbbreviation
                    AddHandler mnuItem.Click, AddressOf ClickFundamentalSortItem
                    ' The array grows by one slot per accepted field, keeping items in the order
                    ' GetFields returned them.
                    ReDim Preserve mnuFields(mnuFields.GetUpperBound(0) + 1)
                    mnuFields(mnuFields.GetUpperBound(0)) = mnuItem
                End If
            End With
        Next index

        Return mnuFields
    End Function

    ''' <summary>
    ''' Rebuilds the fundamental sort menu as five letter-range submenus, each holding the
    ''' qualifying fields whose first letter falls in its range.
    ''' </summary>
    Private Sub InitializeFundamentalFieldsMenu()
        Dim oColStrings As ArrayList
        Dim mnuFields() As MenuItem
        Dim iIndex As Integer
        Dim aFields() As TypeOmniField
        Dim mnuParentItem As System.Windows.Forms.MenuItem
        Dim mnuItem As System.Windows.Forms.MenuItem

        oColStrings = New ArrayList
        ReDim mnuFields(-1)

        'clear all the menu-items:
        mnuSortFundamentals.MenuItems.Clear()

        'add the root menu-items:
        mnuSortFundamentals.MenuItems.Add("A-C")
        mnuSortFundamentals.MenuItems.Add("D-F")
        mnuSortFundamentals.MenuItems.Add("G-N")
        mnuSortFundamentals.MenuItems.Add("O-P")
        mnuSortFundamentals.MenuItems.Add("Q-Z")
        ' Root items only open submenus, so no shortcut text is shown for them.
        For Each mnuItem In mnuSortFundamentals.MenuItems
            mnuItem.ShowShortcut = False
        Next

        iIndex = goFundamentalScans.GetFields(aFields)
        'loop through the accepted fields and add them to the menu
        For index As Integer = 0 To iIndex - 1
            With aFields(index)
                If .IsNumeric AndAlso Not mcolIgnoreFundFields.Contains(.sName.ToUpper) Then
                    ' A field with no matching range gets no parent and is left off the menu.
                    mnuParentItem = GetFundamentalParentMenu(.sName)
                    If mnuParentItem IsNot Nothing Then
                        mnuItem = New MenuItem(.sName)
                        mnuItem.Tag = .sAbbreviation
                        AddHandler mnuItem.Click, AddressOf ClickFundamentalSortItem
                        mnuParentItem.MenuItems.Add(mnuItem)
                    End If
                End If
            End With
        Next index
    End Sub

    ''' <summary>
    ''' Finds the letter-range submenu for a field name from its first letter. For example,
    ''' "Price/Earnings" starts with 'P', which lies between 'O' and 'P', so it goes under "O-P".
    ''' "52 Week High" skips the digits and goes under "Q-Z" by its 'W'.
    ''' </summary>
    Private Function GetFundamentalParentMenu(ByVal sName As String) As System.Windows.Forms.MenuItem
        Dim oChar As Char
        Dim oRootFrom As Char
        Dim oRootTo As Char
        Dim mnuRoot As System.Windows.Forms.MenuItem

        'get first alpha character:
        For index As Integer = 0 To sName.Length - 1
            If Char.IsLetter(sName(index)) Then
                ' If the name has no letter, oChar keeps its default value of Chr(0), which lies
                ' below every range.
                oChar = sName(index)
                Exit For
            End If
        Next index

        'find the root to assign the menu-item to:
        For Each mnuRoot In mnuSortFundamentals.MenuItems
            ' Root captions have the form "X-Y", so characters 0 and 2 are the inclusive bounds.
            oRootFrom = mnuRoot.Text.Chars(0)
            oRootTo = mnuRoot.Text.Chars(2)
            ' The comparison uses raw character codes, so a lowercase first letter falls outside
            ' all the upper-case ranges.
            If oChar >= oRootFrom AndAlso oChar <= oRootTo Then
                Return mnuRoot
            End If
        Next

        Return Nothing
    End Function

#End Region

#Region "Private Functions"
#Region "Start/Stop Lists"
    ''' <summary>
    ''' Unchecks every tree node except the given one, starting at the top-level nodes and then
    ''' working through their descendants.
    ''' </summary>
    Private Sub UncheckAllLists(ByVal oExceptThisNode As System.Windows.Forms.TreeNode)
        Dim oNode As System.Windows.Forms.TreeNode

        For Each oNode In ctlNSTreeview.Nodes
            ' When the excepted node is top-level, its children are not visited and keep their
            ' states.
            If oNode IsNot oExceptThisNode Then
                CType(oNode, CNSTreeNodeBase).CheckBoxState = enuCheckBoxState.enuUnchecked
                Call Me.ctlNSTreeview.SetTreeNodeState(oNode, 1)
                Call UncheckAllNodes(oNode, oExceptThisNode)
            End If
        Next oNode

    End Sub

    ''' <summary>
    ''' Recursively unchecks the descendants of oParent except the given node; a node without
    ''' children ends the recursion.
    ''' </summary>
    Private Sub UncheckAllNodes(ByVal oParent As System.Windows.Forms.TreeNode, ByVal oExceptThisNode As System.Windows.Forms.TreeNode)
        Dim oNode As System.Windows.Forms.TreeNode
        If oParent.Nodes Is Nothing Then Exit Sub
        If oParent.Nodes.Count = 0 Then Exit Sub

        For Each oNode In oParent.Nodes
            If oNode IsNot oExceptThisNode Then
                CType(oNode, CNSTreeNodeBase).CheckBoxState = enuCheckBoxState.enuUnchecked
                Call Me.ctlNSTreeview.SetTreeNodeState(oNode, 1)
            End If
            ' The recursion goes into the excepted node too, so when it is nested below the top
            ' level its own children are still unchecked.
            Call UncheckAllNodes(oNode, oExceptThisNode)
        Next oNode
    End Sub

#End Region
#Region "Sort Criteria"
    ''' <summary>
    ''' Making Apply the OK button while the text box has focus lets the Enter key trigger it.
    ''' </summary>
    Private Sub txtSortCriteria_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSortCriteria.Enter
        Dim sNativeInfo As String = String.Empty

        Try
            'make Apply the Return value for the text-box (so [Enter] key will trigger it):
            cmdApplySort.DialogResult = DialogResult.OK
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub txtSortCriteria_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSortCriteria.KeyDown
        Dim sNativeInfo As String = String.Empty

        Try
            ' Marking the key handled stops further default Enter processing; the sort is applied
            ' with True here and with False when focus leaves.
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                ApplySort(True)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub txtSortCriteria_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSortCriteria.Leave
        Dim sNativeInfo As String = String.Empty

        Try
            ApplySort(False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a typed field in the built fundamental sort menu. It returns True on the first
    ''' match and sets sField to the abbreviation and sFieldDisplay to the menu caption; on False
    ''' both ByRef outputs are left untouched.
    ''' </summary>
    Private Function IsFundamentalField(ByVal sFieldName As String, ByRef sField As String, ByRef sFieldDisplay As String) As Boolean
        Dim mnuTemp As System.Windows.Forms.MenuItem
        Dim mnuFields As System.Windows.Forms.MenuItem

        For Each mnuTemp In mnuSortFundamentals.MenuItems
            For Each mnuFields In mnuTemp.MenuItems
                ' A field matches by display name or by abbreviation, both compared
                ' case-insensitively, so typing either form finds it.
                If (String.Compare(sFieldName, mnuFields.Text, True) = 0) OrElse
                        (String.Compare(sFieldName, CStr(mnuFields.Tag), True) = 0) Then
                    sField = CStr(mnuFields.Tag)
                    sFieldDisplay = mnuFields.Text
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Replaces the selected list's sort criteria with a single rule built from the field
    ''' abbreviation and display name. SelectedList must not be Nothing.
    ''' </summary>
    Private Sub AddFundamentalSortCriteria(ByVal sField As String, ByVal sDisplay As String)
        Dim oList As CSymbolList
        Dim oSortCriteria As CCriteriaRule

        oList = SelectedList
        oSortCriteria = New CCriteriaRule(sField, sDisplay)
        oList.SortCriteria = oSortCriteria
        ' The list manager's OmniScript for the list is updated after the sort criteria change.
        goSymbolListManager.UpdateOmniScript(oList, False)
        ' The text box shows the display name, not the abbreviation, so it matches what the menu
        ' offered.
        txtSortCriteria.Text = sDisplay

    End Sub

#End Region
#End Region
End Class
