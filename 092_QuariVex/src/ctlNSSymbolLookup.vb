Option Strict On
Option Explicit On

Imports ZenveLor
Imports System.Windows.Forms

Public Class ctlNSSymbolLookup

  Private Const mnALLSYMBOLS As Integer = 0
  Private Const mnSTOCKSYMBOLS As Integer = 1
  Private Const mnINDEXSYMBOLS As Integer = 2

  Private mbSuspendSearchTextChangeEvent As Boolean
  Private msPreviousSearchString As String

  Private malviAllListViewItems() As ListViewItem
  Private malviStockListViewItems() As ListViewItem
  Private malviIndexListViewItems() As ListViewItem
  Private malviCurrentListViewItems() As ListViewItem

  Private mslAllItemsArrayList As SortedList
  Private mslStockArrayList As SortedList
  Private mslIndexArrayList As SortedList

  Public Event AddSelectedSymbols(ByVal sender As Object, ByVal e As System.EventArgs)

  '^************************************************************************
  Public ReadOnly Property SelectedItems() As System.Windows.Forms.ListViewItem()
    Get
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Retrieve the selected items.
    '
    '-------------------------------------------------------------------------------
      Dim sFunctionName As String = String.Empty
      Dim alviItemArray() As ListViewItem

      Dim aliListViewItem As ListViewItem
      Dim nIndex As Integer
      Try

        ' ReDim to Count - 1 gives an empty array when nothing is selected. If an exception is
        ' caught and logged, the property returns Nothing.
        ReDim alviItemArray(lvSymbols.SelectedItems.Count - 1)
        For Each aliListViewItem In lvSymbols.SelectedItems()
          alviItemArray(nIndex) = aliListViewItem
          nIndex += 1
        Next
        SelectedItems = alviItemArray

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, False)

      End Try

    End Get
  End Property

  '^************************************************************************
  Public Sub Initialize()
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Initialize the control.
    '
    '-------------------------------------------------------------------------------
    Dim sFunctionName As String = String.Empty
    Try

      LoadSymbolArrays()

      ReDim malviAllListViewItems(Me.lvSymbols.Items.Count - 1)
      ' This must run after LoadSymbolArrays. Setting SelectedIndex there fills the list view with
      ' the index and stock items in one ascending order, and that order is what gets copied here.
      Me.lvSymbols.Items.CopyTo(malviAllListViewItems, 0)

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, False)

    End Try

  End Sub
  '^************************************************************************
  Public Sub ResetSearch()
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Reset the search criteria.
    '
    '-------------------------------------------------------------------------------
    Dim sFunctionName As String = String.Empty
    Try

      ' Clearing the text raises TextChanged. The empty string then clears the selection and
      ' scrolls back to the first item.
      Me.txtSearchText.Text = ""

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, False)

    End Try

  End Sub

  '^************************************************************************
  Private Sub LoadSymbolArrays()
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Load the string arrays for each of the folders which are used
    '             in search processing.
    '
    '-------------------------------------------------------------------------------

    Me.cboSearchFolder.Items.Add("All Symbols")
    Me.cboSearchFolder.Items.Add("All Stocks")
    ' The order of these entries must match mnALLSYMBOLS, mnSTOCKSYMBOLS and mnINDEXSYMBOLS,
    ' because the folder handler selects on the index.
    Me.cboSearchFolder.Items.Add("All Indexes")

    If goDBCD Is Nothing Then
      ' goDBCD is used by LoadSymbolArray, so the data globals are set up here if that has not
      ' been done yet.
      InitializeDataGlobals(False, False)
    End If

    ReDim malviIndexListViewItems(-1)
    ReDim malviStockListViewItems(-1)

    LoadSymbolArray(enuSymbolType.enuSymbolTypeIndex, malviIndexListViewItems, mslIndexArrayList)
    LoadSymbolArray(enuSymbolType.enuSymbolTypeStock, malviStockListViewItems, mslStockArrayList)

    ' This must come after both arrays are loaded. Changing the selection raises
    ' SelectedIndexChanged, which fills the list view from those arrays.
    Me.cboSearchFolder.SelectedIndex = mnALLSYMBOLS

  End Sub


  '^************************************************************************
  Private Sub LoadSymbolArray(ByVal nSymbolType As enuSymbolType, ByRef alviListViewItemArray() As ListViewItem, ByRef aSearchArrayList As SortedList)
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Load the list view items for the symbols of a given type.
    '
    '-------------------------------------------------------------------------------
    Dim nIndex As Integer
    Dim anTotalItems As Integer
    Dim aeItemArray() As TypeHistoryInfo
    Dim aeSymbol As TypeHistoryInfo
    Dim aliListViewItem As ListViewItem
    Dim asFieldArray() As String

    '  Get the entire list of symbols of a given type for a given country.
    '  This routine retrieves the symbols in ascending order by symbol name.
    ReDim aeItemArray(-1)
    ' The symbols come back in ascending order by symbol, and the type-ahead scan depends on that
    ' order.
    goDBCD.GetFilteredSymbolList("US", nSymbolType, False, 0, 0, aeItemArray, anTotalItems)

    '  Redim the list view item array to match.
    ReDim alviListViewItemArray(anTotalItems - 1)

    If Not aeItemArray Is Nothing Then
      For Each aeSymbol In aeItemArray
        ' The field order must match the column order: Symbol, Name, Exchange.
        ReDim asFieldArray(2)
        asFieldArray(0) = aeSymbol.tSymbol.sSymbol
        asFieldArray(1) = aeSymbol.tSymbol.sName
        asFieldArray(2) = aeSymbol.tSymbol.sExchange
        aliListViewItem = New ListViewItem(asFieldArray)
        alviListViewItemArray(nIndex) = aliListViewItem
        nIndex += 1
      Next
    End If

    aeItemArray = Nothing
    aeSymbol = Nothing
    aliListViewItem = Nothing

  End Sub
  '^************************************************************************
  Private Sub ProcessSearchRequest(ByVal sSearchString As String)
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Process the user's changes to the search text box
    '
    '     Parms:  sSearchString - Current search string.
    '
    '-------------------------------------------------------------------------------
    Dim nIndex As Integer

    '-------------------------------------------------------------------------------
    '***************************** MAIN PROCEDURE ********************************
    '-------------------------------------------------------------------------------
    If msPreviousSearchString = sSearchString Then Exit Sub

    ' An empty search string clears the selection and scrolls to the first item. This assumes the
    ' list holds at least one item.
    If sSearchString.Length = 0 Then
      Me.lvSymbols.SelectedItems.Clear()
      Me.lvSymbols.Items(0).EnsureVisible()
    Else

      ' The scan assumes the list is in ascending symbol order. It stops at the first symbol that
      ' begins with the search string or sorts after it. If neither is found, nothing is selected.
      For nIndex = 0 To Me.lvSymbols.Items.Count - 1
        ' The text box upper-cases what is typed, and this match is case-sensitive, so only
        ' upper-case symbols can match.
        If Me.lvSymbols.Items(nIndex).Text.StartsWith(sSearchString) Then
          Me.lvSymbols.SelectedItems.Clear()
          ' Scrolling to the last item first means the next EnsureVisible scrolls upward, which
          ' leaves the match at the top of the view instead of the bottom.
          Me.lvSymbols.Items(Me.lvSymbols.Items.Count - 1).EnsureVisible()
          Me.lvSymbols.Items(nIndex).Selected = True
          Me.lvSymbols.Items(nIndex).EnsureVisible()
          Exit For

        Else

          If Me.lvSymbols.Items(nIndex).Text > sSearchString Then
            Me.lvSymbols.SelectedItems.Clear()
            Me.lvSymbols.Items(Me.lvSymbols.Items.Count - 1).EnsureVisible()
            ' No symbol has this prefix, so the one just before the first larger symbol is
            ' selected. For example, with IBM and INTC and a search of IC, INTC sorts after IC and
            ' IBM is selected. Math.Max keeps index 0 from becoming -1.
            Me.lvSymbols.Items(Math.Max(nIndex - 1, 0)).Selected = True
            Me.lvSymbols.Items(Math.Max(nIndex - 1, 0)).EnsureVisible()
            Exit For
          End If

        End If

      Next

    End If

    ' This is recorded so a repeated call with the same text exits at once.
    msPreviousSearchString = sSearchString

  End Sub
  '^************************************************************************
  Private Sub PerformExclusionSearch(ByVal sSearchString As String)
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Reduces the size of the list of which records to include in
    '             the search.
    '
    '    Inputs:  sSearchString - Current search string.
    '
    '-------------------------------------------------------------------------------
    Dim aliListViewItem As ListViewItem
    Dim nPartialStringNdx As Integer
    Dim nNonStringNdx As Integer
    Dim nStringIndex As Integer


    Me.lvSymbols.BeginUpdate()
    For Each aliListViewItem In Me.lvSymbols.Items

      If aliListViewItem.Text.StartsWith(sSearchString) Then
        'The symbol itself begins with search string.  These are highest
        'priority items.
        'Remove the item and insert it at top of the list.

        aliListViewItem.Remove()
        Me.lvSymbols.Items.Insert(nStringIndex, aliListViewItem)
        nStringIndex += 1

      ElseIf aliListViewItem.SubItems(1).Text.StartsWith(sSearchString) Then
        'The name begins with search string.  These are next priority records.
        'Remove the item and insert it after the first segment of records.

        aliListViewItem.Remove()
        Me.lvSymbols.Items.Insert(nStringIndex + nPartialStringNdx, aliListViewItem)
        nPartialStringNdx += 1

      ElseIf aliListViewItem.SubItems(1).Text.IndexOf(sSearchString) > 0 Then
        'The symbol name contains the string but does not begin with it.  These
        'are the least priority records.
        'Remove the item and insert it after the second segment of records.

        aliListViewItem.Remove()
        Me.lvSymbols.Items.Insert(nStringIndex + nPartialStringNdx + nNonStringNdx, aliListViewItem)

        nNonStringNdx += 1

      Else
        'The item is not in the search path and hence will not be shown.
        'Remove the item from the list.
        aliListViewItem.Remove()

      End If

    Next
    Me.lvSymbols.EndUpdate()

  End Sub
  '^************************************************************************
  Private Sub WaitForStringToStopChanging(ByRef sSearchString As String, ByVal txtTargetTextBox As TextBox)
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Wait until we have at least 200 milliseconds of string stability
    '             i.e. the string has not changed.
    '
    '    Inputs:  sSearchString - Current search string.
    '
    '-------------------------------------------------------------------------------
    Dim nStabilityCount As Integer
    ' 50 checks with a 5 ms sleep each means the text must stay unchanged for at least about 250
    ' ms, plus the time DoEvents takes.
    Const nMAXSTABILTY As Integer = 50

    While nStabilityCount < nMAXSTABILTY
      System.Threading.Thread.Sleep(5)
      ' DoEvents lets further keystrokes raise TextChanged inside this loop, so handler calls
      ' nest. When the outer calls resume they see the same text, and ProcessSearchRequest skips
      ' them.
      System.Windows.Forms.Application.DoEvents()

      If sSearchString <> txtTargetTextBox.Text.ToUpper Then
        'The string has changed.  Reset the count and keep waiting.
        sSearchString = txtTargetTextBox.Text.ToUpper
        nStabilityCount = 0
      Else
        'The string is stable.  Count it.
        nStabilityCount += 1
      End If

      'If the string is reset to 0 characters, we can get out of here.
      If sSearchString.Length = 0 Then Exit Sub

    End While

  End Sub
  '^***********************************************************************
  Private Sub RefreshItemListWithAllItems()
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Reload the lvSymbols control with all the items.
    '
    '-------------------------------------------------------------------------------
    Me.lvSymbols.Items.Clear()
    Me.lvSymbols.Items.AddRange(malviIndexListViewItems)
    Me.lvSymbols.Items.AddRange(malviStockListViewItems)

    Me.lvSymbols.Sorting = SortOrder.Ascending
    Me.lvSymbols.Sort()
    Me.lvSymbols.Sorting = SortOrder.None

  End Sub
  '^************************************************************************
  Private Sub txtSearchText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearchText.TextChanged
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Process the user's changes to the search text box
    '
    '-------------------------------------------------------------------------------
    Dim sFunctionName As String = String.Empty
    Try
      If mbSuspendSearchTextChangeEvent Then Exit Sub

      ' Text is a property passed ByRef, so VB writes the final string back to Text when this call
      ' returns.
      WaitForStringToStopChanging(Me.txtSearchText.Text, Me.txtSearchText)

      ' BeginUpdate keeps the two EnsureVisible scrolls in ProcessSearchRequest from repainting
      ' one after the other.
      Me.lvSymbols.BeginUpdate()
      ProcessSearchRequest(Me.txtSearchText.Text)
      ' Assigning Text can move the caret, so it is put back at the end for further typing.
      Me.txtSearchText.SelectionStart = Me.txtSearchText.Text.Length
      Me.lvSymbols.EndUpdate()

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, True)

    End Try

  End Sub
  '^************************************************************************
  Private Sub lvSymbols_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles lvSymbols.ItemDrag
    '-------------------------------------------------------------------------------
    '
    '    Purpose:  Intialize drag drop operation when the user clicks on and
    '              holds down the mouse on a symbol item in the list view.
    '
    '    Returns:  N/A
    '
    '-------------------------------------------------------------------------------
    Dim sFunctionName As String = String.Empty
    Try

      ' Only a fixed string is dragged, not the items. A drop target must read SelectedItems from
      ' this control, and it is offered only the Move effect.
      DoDragDrop("NSSymbolLookupItems", DragDropEffects.Move)

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, True)

    End Try

  End Sub
  '^************************************************************************
  Private Sub lvSymbols_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSymbols.DoubleClick
    '-------------------------------------------------------------------------------
    '
    '   Purpose:  Add the selected symbols to the list of target symbols
    '
    '      Returns: N/A
    '
    '------------------------------------------------------------------------------
    Dim sFunctionName As String = String.Empty
    Try

      ' The event carries no symbols. Handlers read SelectedItems.
      RaiseEvent AddSelectedSymbols(Me, New System.EventArgs)

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, True)

    End Try

  End Sub
  '^************************************************************************
  Private Sub cboSearchFolder_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSearchFolder.SelectedIndexChanged
    '-------------------------------------------------------------------------------
    '
    '    Purpose:  Process the user's request to show only certain symbol types.
    '
    '-------------------------------------------------------------------------------
    Dim sFunctionName As String = String.Empty
    Try

      Me.lvSymbols.BeginUpdate()
      ' Clear must come before AddRange. A ListViewItem can belong to only one list at a time, and
      ' the arrays supply the same instances every time. The search text and
      ' msPreviousSearchString are left as they were, so the same text is not searched again in
      ' the new list until it changes.
      Me.lvSymbols.Items.Clear()
      ' For any other index the list is left empty.
      Select Case Me.cboSearchFolder.SelectedIndex
        Case mnALLSYMBOLS
          Me.lvSymbols.Items.AddRange(malviIndexListViewItems.Concat(malviStockListViewItems).OrderBy(Function(oItem) oItem.Text, StringComparer.Ordinal).ToArray())

        Case mnSTOCKSYMBOLS
          Me.lvSymbols.Items.AddRange(malviStockListViewItems)

        Case mnINDEXSYMBOLS
          Me.lvSymbols.Items.AddRange(malviIndexListViewItems)

      End Select
      Me.lvSymbols.EndUpdate()

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFunctionName)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFunctionName, True)

    End Try

  End Sub
End Class
