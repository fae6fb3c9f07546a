' Handles the list-editing side of the OmniScan control: moving a symbol list into a folder,
' translating captions, inserting criteria rules from the named-formula library, and choosing how
' a list is sorted. A sort criterion comes either from a fundamental field picked in a
' letter-grouped popup menu, where each item carries the field abbreviation in Tag, or from a
' technical formula typed into a modal formula builder whose Apply event stores and compiles it.
' Several actions read SelectedList, change it, and push the change through
' goSymbolListManager.UpdateOmniScript, and some then raise ListRecalculated with the list's ID.
' InitializeFundamentalFieldsMenu must build the sort menu before IsFundamentalField can recognise
' a field. The update-interval spinners only write when mbUISetFromCode is False.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Imports VTVBA110
Imports VelnoMex
Imports VTOmniVestAPI110
Imports ZenveLor
Imports VTEditor110
Imports VTNDSServices110
Imports DevComponents.DotNetBar
Imports VTWeb110


Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

#Region "Handlers for ctlOmniList controls and mnuScans menu items"


    ''' <summary>
    ''' Routes a folder menu choice by its caption alone. The special "[New Folder]" entry creates a
    ''' folder, and any other caption is matched case-insensitively against the existing folder
    ''' names.
    ''' </summary>
    Private Sub mnuListMoveToNew_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles mnuList_MoveToNew.Click

        Dim sFunctionName As String = String.Empty

        Try

            Dim oListFolder As CSymbolListFolder
            Dim sItemText As String = String.Empty
            Dim oItem As System.Windows.Forms.MenuItem

            oItem = sender
            sItemText = oItem.Text

            If String.Compare(sItemText, "[New Folder]", True) = 0 Then
                MoveListToNewFolder()
            Else
                ' The loop does not stop at the first match, so every folder whose name equals the
                ' caption, ignoring case, gets its own MoveListToFolder call. A caption that
                ' matches no folder does nothing.
                For Each oListFolder In goSymbolListManager.Folders
                    If String.Compare(sItemText, oListFolder.FolderName, True) = 0 Then
                        MoveListToFolder(oListFolder)
                    End If
                Next
            End If

            oItem = Nothing


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            ' The filter runs before the stack unwinds, so only exceptions that
            ' FilterNativeException accepts reach this log call. The text it leaves in
            ' sFunctionName is appended after the native-exception marker, and the handler returns
            ' normally after logging.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try


    End Sub

#End Region

#Region " OVERRIDE: TranslateForm() "


    ''' <summary>
    ''' Sets each caption to the TL translation of its English text, where an ampersand marks the
    ''' access-key letter. The column indexes assume lvStartLists has at least two columns and
    ''' lvCriteriaRules at least four, otherwise the indexer throws.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        ' Symbol List Header
        lblSymbolListsHeader.Text = TL("Symbol Lists:")

        ' ------------------------------------------------------------------------
        '   Count
        '
        lblCountHeader.Text = TL("Count:")


        ' BUTTONS ON THE CONTROL

        ' New List
        cmdNewList.Text = TL("&New List")

        ' Delete List
        cmdDeleteList.Text = TL("&Delete List")

        ' Clone List
        cmdCloneList.Text = TL("Duplicate")

        ' --------------------------------------------------------------------
        '   Starting Population Frame
        '
        grpStartLists.Text = TL("Starting Population")

        '   Add Button
        cmdAddStartList.Text = TL("&Add")

        '   Delete Button
        cmdDeleteStartList.Text = TL("&Delete")

        '   List Names column
        lvStartLists.Columns(0).Text = TL("List Names")

        '   Count column
        lvStartLists.Columns(1).Text = TL("Count")

        ' --------------------------------------------------------------------
        '   Criteria Rules
        '

        grpCriteriaRules.Text = TL("Criteria Rules")

        ' ----
        '   Add buttons for the criteria rules tab
        ' ----

        cmdAddFundRule.Text = TL("&Fund")
        cmdAddTechRule.Text = TL("&Tech")

        ' The library control takes its caption through ButtonText, and its main click and its
        ' dropdown click are handled by separate methods below.
        ctlLibrary.ButtonText = TL("&Lib")

        '   Edit Button
        cmdEditRule.Text = TL("&Edit")

        '   Delete Button
        cmdDeleteRule.Text = TL("&Delete")

        '   Down Button
        cmdMoveCriteriaDown.Text = TL("Do&wn")

        '   Up Button
        cmdMoveCriteriaUp.Text = TL("&Up")

        '   New Rule Label
        lblNewRule.Text = TL("New Rule:")

        '   Rules column
        lvCriteriaRules.Columns(0).Text = TL("Rules")

        '   Symbol column
        lvCriteriaRules.Columns(1).Text = TL("Symbol")

        '   Timeframe column
        lvCriteriaRules.Columns(2).Text = TL("Timeframe")

        '   Count column
        lvCriteriaRules.Columns(3).Text = TL("Count")

    End Sub


#End Region

#Region " Handlers for the Criteria Library ... "


    ' ctlLibrary_Click
    ' click event handler for the global library

    Private Sub ctlLibrary_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles ctlLibrary.Click

        Dim sFunctionName As String = String.Empty

        Try

            ' Guard shared by the library and sort actions: without a selected list the user gets
            ' a warning and nothing else happens.
            If SelectedList Is Nothing Then

                Call NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub

            End If

            moCriteriaLibrary.ShowCriteriaLibrary()

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    Private Sub ctlLibrary_DropdownClick(ByVal sender As System.Object, ByVal e As EventArgs) Handles ctlLibrary.DropdownClick

        Dim sFunctionName As String = String.Empty

        Try

            Dim oLibMgr As CNamedFormulaMgr
            Dim colNamedFormulae As SortedList


            Dim idx As Integer
            Dim oItem As System.Windows.Forms.MenuItem

            ' Initialize is called on the shared manager before its collection is read, so the
            ' dropdown shows the formulas as they stand at this moment.
            oLibMgr = CNamedFormulaMgr.GetInstance
            oLibMgr.Initialize()

            colNamedFormulae = oLibMgr.NamedFormulaCollection

            ' If the collection is Nothing, no formula items are added and the menu holds only the
            ' "Open Criteria Library..." entry.
            If colNamedFormulae Is Nothing = False Then
                For idx = 0 To colNamedFormulae.Count - 1
                    ' GetByIndex walks the SortedList in key order, so the menu shows the formulas
                    ' sorted by key, each captioned with its FormulaName.
                    oItem = mnuLibrary.MenuItems.Add(CType(colNamedFormulae.GetByIndex(idx), CNamedFormula).FormulaName)
                    AddHandler oItem.Click, AddressOf ClickLibraryItem
                Next idx
            End If


            ' The separator is added only when formula items exist, so an empty library gives a
            ' one-item menu with no leading separator.
            If mnuLibrary.MenuItems.Count > 0 Then mnuLibrary.MenuItems.Add("-")
            oItem = mnuLibrary.MenuItems.Add("Open Criteria Library...")
            AddHandler oItem.Click, AddressOf ctlLibrary_Click


            ' Once ShowContextMenu returns, the handlers are detached and the items cleared, so
            ' each dropdown rebuilds the menu and repeated opens do not stack handlers.
            ctlLibrary.ShowContextMenu()

            ' With 3 formulas the menu holds 3 items, a separator and the Open entry, 5 in all, so
            ' Count - 3 = 2 and indexes 0 to 2 cover exactly the formula items. With no formulas
            ' Count is 1, the bound is -2 and the loop is skipped.
            For idx = 0 To mnuLibrary.MenuItems.Count - 3
                oItem = mnuLibrary.MenuItems(idx)
                RemoveHandler oItem.Click, AddressOf ClickLibraryItem
            Next
            ' The last item is always the "Open Criteria Library..." entry, which was wired to
            ' ctlLibrary_Click rather than ClickLibraryItem.
            RemoveHandler mnuLibrary.MenuItems(mnuLibrary.MenuItems.Count - 1).Click, AddressOf ctlLibrary_Click
            mnuLibrary.MenuItems.Clear()

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try


    End Sub

    Private Sub ClickLibraryItem(ByVal sender As Object, ByVal e As EventArgs)

        Dim sFunctionName As String = String.Empty

        Try

            Dim oInsertLineItem As System.Windows.Forms.MenuItem
            Dim sItemText As String = String.Empty
            Dim oCriteriaRule As CCriteriaRule


            ' The menu caption is the formula name, so the caption is the only key used to find
            ' the rule.
            oInsertLineItem = sender
            sItemText = oInsertLineItem.Text

            ' The name built from CNamedFormulaMgr is looked up in moCriteriaLibrary. Whatever
            ' that returns, including Nothing, is passed straight to InsertLibraryRule.
            oCriteriaRule = moCriteriaLibrary.GetRuleByName(sItemText)

            Call InsertLibraryRule(oCriteriaRule)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    ''' <summary>
    ''' Runs both when the library raises InsertRule and when a dropdown item is clicked, so both
    ''' paths add a rule the same way.
    ''' </summary>
    Private Sub InsertLibraryRule(ByVal oCriteriaRule As CCriteriaRule) Handles moCriteriaLibrary.InsertRule

        Dim sFunctionName As String = String.Empty

        Try

            ' Note - since the OnAddCriteriaRule populates the Edit control with the
            '        null formula definition, the CriteriaRuleUpdated event will cause the
            '        formula text to be updated for us ...

            OnAddCriteriaRule(enuCriteriaRuleType.enuBlank)

            ' This must follow OnAddCriteriaRule: the blank rule has to exist in the editor before
            ' the library rule's contents are written over it, as the note above describes.
            CriteriaRuleUpdated(oCriteriaRule)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    Private Sub cmdSortFundamental_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdSortFundamental.Click

        Dim sFunctionName As String = String.Empty

        Try

            Dim oPoint As Point

            ' The list is checked here and not in ClickFundamentalSortItem, which relies on a list
            ' being selected whenever the menu can be opened.
            If SelectedList Is Nothing Then

                Call NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub

            End If

            ' Left and Bottom are in the coordinates of the button's parent, and the menu is
            ' placed relative to grpSortValue, so it opens under the button's left edge when the
            ' button sits directly in that group.
            oPoint = New Point(Me.cmdSortFundamental.Left, Me.cmdSortFundamental.Bottom)
            mnuSortFundamentals.Show(grpSortValue, oPoint)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    Private Sub ClickFundamentalSortItem(ByVal sender As Object, ByVal e As EventArgs)

        Dim sFunctionName As String = String.Empty

        Try

            Dim oInsertLineItem As System.Windows.Forms.MenuItem

            oInsertLineItem = sender

            ' Tag holds the field abbreviation that is stored as the rule, and Text holds the
            ' display name shown in the sort box.
            AddFundamentalSortCriteria(CStr(oInsertLineItem.Tag), oInsertLineItem.Text)

            ' Recalculation is raised only after the new sort criterion has been stored and the
            ' script updated, so listeners see the new sort.
            RaiseEvent ListRecalculated(SelectedList.ListID)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    ''' <summary>
    ''' Builds a flat array with one menu item per numeric field whose upper-cased name is not in
    ''' mcolIgnoreFundFields. Entries in that collection must therefore be upper case to take
    ''' effect.
    ''' </summary>
    Private Function GetFundamentalFieldsMenuItems() As System.Windows.Forms.MenuItem()

        Dim colToRemember As New ArrayList
        ' A bound of -1 makes an empty array, so the function returns zero items, not Nothing,
        ' when no field qualifies.
        Dim aryMenuItems(-1) As System.Windows.Forms.MenuItem
        Dim aryFields() As TypeOmniField
        Dim idx As Integer, nNumFields As Integer
        Dim oMenuItem As System.Windows.Forms.MenuItem


        nNumFields = goFundamentalScans.GetFields(aryFields)

        For idx = 0 To nNumFields - 1

            If aryFields(idx).IsNumeric AndAlso Not mcolIgnoreFundFields.Contains(aryFields(idx).sName.ToUpper) Then
                oMenuItem = New System.Windows.Forms.MenuItem(aryFields(idx).sName)
                oMenuItem.Tag = aryFields(idx).sAbbreviation
                AddHandler oMenuItem.Click, AddressOf ClickFundamentalSortItem

                ' The array grows by one slot for each accepted field, and the new item goes into
                ' the last slot.
                ReDim Preserve aryMenuItems(UBound(aryMenuItems) + 1)

                aryMenuItems(aryMenuItems.GetUpperBound(0)) = oMenuItem
            End If

        Next

        Return aryMenuItems

    End Function

    ''' <summary>
    ''' Rebuilds the sort menu from scratch as five letter-range groups and puts each qualifying
    ''' field under the group for its first letter. Calling it again does not duplicate items
    ''' because the menu is cleared first.
    ''' </summary>
    Private Sub InitializeFundamentalFieldsMenu()

        Dim colToRemember As New ArrayList
        Dim aryMenuItems(-1) As System.Windows.Forms.MenuItem
        Dim aryFields() As TypeOmniField
        Dim idx As Integer, nNumFields As Integer
        Dim oMenuItem As System.Windows.Forms.MenuItem
        Dim oParentItem As System.Windows.Forms.MenuItem


        mnuSortFundamentals.MenuItems.Clear()

        ' GetFundamentalParentMenu reads characters 0 and 2 of these captions as the range bounds,
        ' so every caption must keep the "X-Y" form.
        mnuSortFundamentals.MenuItems.Add("A-C")
        mnuSortFundamentals.MenuItems.Add("D-F")
        mnuSortFundamentals.MenuItems.Add("G-N")
        mnuSortFundamentals.MenuItems.Add("O-P")
        mnuSortFundamentals.MenuItems.Add("Q-Z")

        For Each oMenuItem In mnuSortFundamentals.MenuItems
            ' Shortcut display is turned off on the group items only, not on the field items added
            ' below.
            oMenuItem.ShowShortcut = False
        Next

        nNumFields = goFundamentalScans.GetFields(aryFields)

        For idx = 0 To nNumFields - 1

            If aryFields(idx).IsNumeric AndAlso Not mcolIgnoreFundFields.Contains(aryFields(idx).sName.ToUpper) Then
                oParentItem = GetFundamentalParentMenu(aryFields(idx).sName)

                ' A field whose first letter falls in no range, or whose name has no letter, is
                ' left out of the menu.
                If oParentItem Is Nothing = False Then
                    oMenuItem = New System.Windows.Forms.MenuItem(aryFields(idx).sName)
                    oMenuItem.Tag = aryFields(idx).sAbbreviation
                    AddHandler oMenuItem.Click, AddressOf ClickFundamentalSortItem
                    oParentItem.MenuItems.Add(oMenuItem)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Finds the group for a field name by its first letter. For "Price/Earnings" the letter is
    ''' 'P', which lies between 'O' and 'P' in "O-P", so that group is returned.
    ''' </summary>
    Private Function GetFundamentalParentMenu(ByVal sName As String) As System.Windows.Forms.MenuItem
        Dim idx As Integer
        Dim oParentFirstLetter As Char
        Dim oParentLastLetter As Char
        Dim oParentItem As System.Windows.Forms.MenuItem
        Dim oFieldFirstLetter As Char

        ' Leading digits and symbols are skipped. If the name has no letter, the character keeps
        ' its default value, matches no range, and the function returns Nothing.
        For idx = 0 To sName.Length - 1
            If Char.IsLetter(sName.Chars(idx)) Then
                oFieldFirstLetter = sName.Chars(idx)
                Exit For
            End If
        Next

        For Each oParentItem In mnuSortFundamentals.MenuItems
            ' Comparison is by character code and is case-sensitive, so a name whose first letter
            ' is lower case falls outside the upper-case ranges.
            oParentFirstLetter = oParentItem.Text.Chars(0)
            oParentLastLetter = oParentItem.Text.Chars(2)
            If oFieldFirstLetter >= oParentFirstLetter AndAlso oFieldFirstLetter <= oParentLastLetter Then
                Return oParentItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Clears the check box on every tree node except oExceptThisNode. For each top-level node it
    ''' stores the new state and passes the state to the tree view through SetTreeNodeState, then
    ''' recurses into that node's children.
    ''' </summary>
    Private Sub UncheckAllLists(ByVal oExceptThisNode As System.Windows.Forms.TreeNode)

        Dim oNode As System.Windows.Forms.TreeNode

        For Each oNode In ctlNSTreeview.Nodes
            ' An excepted top-level node is skipped together with its children. At deeper levels
            ' UncheckAllNodes skips only the excepted node itself and still visits its children.
            If oNode Is oExceptThisNode = False Then

                Dim oNSNode As CNSTreeNodeBase = CType(oNode, CNSTreeNodeBase)


                oNSNode.CheckBoxState = enuCheckBoxState.enuUnchecked


                ' The tree view now owns the node state ...

                ctlNSTreeview.SetTreeNodeState(oNode, 1)

                ' The recursion runs only for top-level nodes that were not excepted.
                UncheckAllNodes(oNode, oExceptThisNode)
            End If
        Next

        Return

    End Sub


    ''' <summary>
    ''' Recursive depth-first pass that unchecks each descendant except oExceptThisNode. The
    ''' recursion is as deep as the tree.
    ''' </summary>
    Private Sub UncheckAllNodes(ByVal oParent As System.Windows.Forms.TreeNode, ByVal oExceptThisNode As System.Windows.Forms.TreeNode)

        Dim oNode As System.Windows.Forms.TreeNode
        Dim oNSNode As CNSTreeNodeBase


        If oParent.Nodes Is Nothing = False Then

            If oParent.Nodes.Count = 0 Then
                Return
            End If

            For Each oNode In oParent.Nodes
                If oNode Is oExceptThisNode = False Then

                    oNSNode = CType(oNode, CNSTreeNodeBase)


                    oNSNode.CheckBoxState = enuCheckBoxState.enuUnchecked

                    ctlNSTreeview.SetTreeNodeState(oNode, 1)
                End If
                ' This call sits outside the exception test, so the children of the excepted node
                ' are still unchecked.
                UncheckAllNodes(oNode, oExceptThisNode)
            Next
        End If

        Exit Sub

    End Sub


    ''' <summary>
    ''' Both spinners feed one total that is written to the list. Either spinner changing rewrites
    ''' the whole interval.
    ''' </summary>
    Private Sub upDownUpdateIntervalMinutes_ValueChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles upDownUpdateIntervalMinutes.ValueChanged

        Dim sFunctionName As String = String.Empty

        Try

            Dim oMethod As CSymbolList

            ' mbUISetFromCode is set while code fills the spinners, so loading a list into the UI
            ' does not write back to it.
            If mbUISetFromCode = True Then Exit Sub


            oMethod = SelectedList

            If oMethod Is Nothing = False Then
                ' The interval is stored in seconds: 2 minutes and 30 seconds gives 2 * 60 + 30 =
                ' 150.
                oMethod.UpdateInterval = upDownUpdateIntervalMinutes.Value * 60 + upDownUpdateIntervalSeconds.Value


                ' The script is updated right away. Recalculation waits for
                ' btnApplyUpdateFrequency.
                goSymbolListManager.UpdateOmniScript(oMethod, False)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    Private Sub upDownUpdateIntervalSeconds_ValueChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles upDownUpdateIntervalSeconds.ValueChanged

        Dim sFunctionName As String = String.Empty

        Try

            Dim oMethod As CSymbolList

            If mbUISetFromCode = True Then Exit Sub


            oMethod = SelectedList

            If oMethod Is Nothing = False Then
                oMethod.UpdateInterval = upDownUpdateIntervalMinutes.Value * 60 + upDownUpdateIntervalSeconds.Value


                goSymbolListManager.UpdateOmniScript(oMethod, False)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    ''' <summary>
    ''' Only raises ListRecalculated for the selected list, because the spinner handlers have
    ''' already stored the interval.
    ''' </summary>
    Private Sub btnApplyUpdateFrequency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApplyUpdateFrequency.Click

        Dim sFunctionName As String = String.Empty

        Try

            Dim oMethod As CSymbolList

            If mbUISetFromCode = True Then Exit Sub

            oMethod = SelectedList

            If oMethod Is Nothing = False Then
                RaiseEvent ListRecalculated(oMethod.ListID)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub


    Private Sub txtSortCriteria_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSortCriteria.Enter

        Dim sFunctionName As String = String.Empty

        Try

            ' While the sort box has focus, the apply button's DialogResult is set to OK.
            cmdApplySort.DialogResult = DialogResult.OK

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try
    End Sub

    Private Sub txtSortCriteria_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSortCriteria.KeyDown

        Dim sFunctionName As String = String.Empty

        Try

            ' Return is marked as handled so the text box does not process it again, and the sort
            ' is applied at once.
            If e.KeyCode = Windows.Forms.Keys.Return Then
                e.Handled = True
                cmdApplySort_Click(sender, e)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    Private Sub txtSortCriteria_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSortCriteria.Leave

        Dim sFunctionName As String = String.Empty

        Try

            ' Leaving the box also applies the sort, so the typed criterion is committed even
            ' without pressing Return.
            cmdApplySort_Click(sender, e)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

    ''' <summary>
    ''' Looks up a field by display name or by abbreviation, ignoring case, across the two menu
    ''' levels built by InitializeFundamentalFieldsMenu. On a match it returns True and sets both
    ''' ByRef outputs. Before the menu is built it always returns False.
    ''' </summary>
    Private Function IsFundamentalField(ByVal sFieldName As String, ByRef sField As String, ByRef sFieldDisplay As String) As Boolean
        Dim oMeunItemParent As System.Windows.Forms.MenuItem
        Dim oMenuItem As System.Windows.Forms.MenuItem

        For Each oMeunItemParent In mnuSortFundamentals.MenuItems
            For Each oMenuItem In oMeunItemParent.MenuItems
                ' The first item matching either its caption or its Tag wins, so an abbreviation
                ' equal to another field's name resolves to whichever item comes first in menu
                ' order.
                If String.Compare(sFieldName, oMenuItem.Text, True) = 0 OrElse String.Compare(sFieldName, CStr(oMenuItem.Tag), True) = 0 Then
                    sField = CStr(oMenuItem.Tag)
                    sFieldDisplay = oMenuItem.Text
                    Return True
                End If
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Expects SelectedList to be set, since the list is used without a check. It replaces the sort
    ''' criterion with a rule made from the abbreviation and display name, saves the script, and
    ''' shows the display name in the sort box.
    ''' </summary>
    Private Sub AddFundamentalSortCriteria(ByVal sField As String, ByVal sDisplay As String)
        Dim oMethod As CSymbolList
        Dim oCriteriaRule As CCriteriaRule

        oMethod = SelectedList
        oCriteriaRule = New CCriteriaRule(sField, sDisplay)
        oMethod.SortCriteria = oCriteriaRule
        goSymbolListManager.UpdateOmniScript(oMethod, False)

        txtSortCriteria.Text = sDisplay
    End Sub

    ''' <summary>
    ''' Opens a modal formula builder for a technical sort formula. Results come back through the
    ''' ApplyButtonClick handler while the dialog is open, not through a return value.
    ''' </summary>
    Private Sub cmdSortTechnical_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdSortTechnical.Click

        Dim sFunctionName As String = String.Empty
        Dim oldThemeHandle As IntPtr

        Try

            Dim oMethod As CSymbolList

            oMethod = SelectedList

            If oMethod Is Nothing = True Then

                Call NSMsgBox("You must have a List selected before performing this action.", MsgBoxStyle.Exclamation, "OmniScan")
                Exit Sub

            End If

            ' The sort box text is kept so it can be restored if the edit is abandoned.
            msSortCriteriaBeforeEdit = txtSortCriteria.Text

            mfrmTechFormulaEditorSort = New frmFormulaBuilder

            If gbServerScans Then

            Else

                mfrmTechFormulaEditorSort.Initialize("OmniScan Formula Builder", "", False, False, Editor.Enums.UserType.Pro)

            End If

            With mfrmTechFormulaEditorSort

                .ChangeToRegularUI()
                .ShowSymbolButton = False
                .ShowSaveToLibraryButton = False

                If oMethod.SortCriteria Is Nothing = False Then

                    ' A sort criterion that is a fundamental field is not a formula, so the
                    ' builder starts blank on a daily, compression 1 timeframe, the same as when
                    ' no criterion exists.
                    If IsFundamentalField(oMethod.SortCriteria.RuleText, Nothing, Nothing) = False Then
                        .FormulaText = oMethod.SortCriteria.RuleText
                        .Description = oMethod.SortCriteria.Description
                        .Symbol = oMethod.SortCriteria.Symbol
                        .Timeframe = New CPeriod(oMethod.SortCriteria.Timeframe.Periodicity, oMethod.SortCriteria.Timeframe.Compression)
                    Else
                        ' Timeframe, FormulaText, Description, Symbol
                        .Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                        .FormulaText = ""
                        .Description = ""
                        .Symbol = ""
                    End If
                Else
                    ' Timeframe, FormulaText, Description, Symbol
                    .Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    .FormulaText = ""
                    .Description = ""
                    .Symbol = ""
                End If

                ' The builder's building blocks are the technical blocks from the criteria
                ' library.
                .AddBuildingBlocks(moCriteriaLibrary.GetTechnicalBlocks)

                ' Note - ShowDialog REQUIRES that an enclosing form
                '        exist ... 

                Try
                    ' gnAppWindow points to the builder while it is modal, and the Finally block
                    ' restores the previous handle even if ShowDialog throws.
                    oldThemeHandle = gnAppWindow
                    gnAppWindow = mfrmTechFormulaEditorSort.Handle
                    .ShowDialog()
                Finally
                    gnAppWindow = oldThemeHandle
                End Try

            End With

            ' The builder is disposed and the field cleared after the dialog closes, which also
            ' stops its ApplyButtonClick events from reaching this control.
            mfrmTechFormulaEditorSort.Dispose()

            mfrmTechFormulaEditorSort = Nothing


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub


    ''' <summary>
    ''' Handle the Apply button event from the Formula Builder
    ''' </summary>
    ''' <param name="sender">Formula Builder</param>
    ''' <param name="e">Arguments about the clicked button</param>
    Private Sub mfrmTechFormulaEditorSort_ApplyButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs) Handles mfrmTechFormulaEditorSort.ApplyButtonClick

        Dim sFunctionName As String = String.Empty

        Try

            ' A formula that is blank or only whitespace is rejected before the list is touched,
            ' so the current sort criterion stays as it was.
            If e.FormulaText.Trim.Length = 0 Then

                NSMsgBox(ZenveLor.modLocalize.TL("The Technical Formula is empty.  The Criteria Rule could not be updated."), MsgBoxStyle.Question, ZenveLor.modLocalize.TL("OmniScan Criteria Rule Update"))
                Exit Sub
            End If

            ' Assign the Technical Formula to the Values Criteria Rule of this List
            SelectedList.SortCriteria = New CCriteriaRule(e.FormulaText, e.FormulaText, enuCriteriaRuleType.enuTechnicalFormula)

            ' This will cause the OmniScan List to be updated and saved
            Dim bError As Boolean = SortCriteriaRuleUpdated(SelectedList.SortCriteria, True)

            ' SortCriteriaRuleUpdated returns True on failure. The new rule has already been
            ' assigned to the list by then, so only the message tells the user that compilation
            ' failed.
            If bError = True Then

                NSMsgBox("The sort criteria failed to compile.",
                         MsgBoxStyle.Exclamation,
                         "OmniScan Formula Builder")
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFunctionName, True)
            ' no error handling
        End Try

    End Sub

#End Region

End Class
