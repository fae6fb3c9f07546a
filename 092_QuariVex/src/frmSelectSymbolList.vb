' Builds a dialog in which the user picks one or more symbol lists to add to the starting
' population of the list being edited. Initialize walks the folder collection in a fixed order and
' fills two maps. One map goes from folder name to indented list names, the other from display
' name to the CSymbolList object. In the normal mode, lists that would be invalid start lists are
' filtered out. Picking a folder refills the list view. OK or a double-click turns the selected
' names back into list objects for SelectedLists and hides the form. The chosen folder and the
' form position are kept in the INI file between uses.
#Region "Imports"

Imports ZenveLor
Imports VelnoMex

Imports System.ComponentModel
Imports System.Runtime.InteropServices
#End Region

Partial Public Class frmSelectSymbolList
    Inherits frmBase

    ''' <summary>
    ''' Maps each folder name, plus "All", to an ArrayList of display names; nested lists carry one
    ''' "----" prefix per level of depth.
    ''' </summary>
    Private mcolFolders As SortedList
    ''' <summary>
    ''' Maps each display name, indent included, to its CSymbolList; because keys must be unique,
    ''' the first list added under a name wins and later duplicates are only reported.
    ''' </summary>
    Private mcolAllSymbolLists As SortedList
    ''' <summary>
    ''' Holds the ListIDs already proven to lead back to moCurrentList nowhere; AddSymbolLists
    ''' recreates it on every call, including each recursive call.
    ''' </summary>
    Private masClearedStartLists As ArrayList
    ''' <summary>
    ''' Collects every folder's names in the order they were added, to become the "All" entry.
    ''' </summary>
    Private masAllNames As ArrayList
    Private msDefaultFolder As String
    ''' <summary>
    ''' Filled by OK or double-click; a slot stays Nothing when its name is not found in
    ''' mcolAllSymbolLists.
    ''' </summary>
    Private moSelectedLists() As CSymbolList
    ''' <summary>
    ''' The list being edited; set in the normal path of AddSymbolLists and read by IsValidStartList
    ''' and IsCircularReference.
    ''' </summary>
    Private moCurrentList As CSymbolList

#Region "Properties"
    ''' <summary>
    ''' Returns Nothing until OK or a double-click has filled the array.
    ''' </summary>
    Public ReadOnly Property SelectedLists() As CSymbolList()
        Get
            Dim sNativeErrorInfo As String = String.Empty

            ' The When filter decides whether the handler runs; exceptions it rejects propagate to
            ' the caller.
            Try

                SelectedLists = moSelectedLists


            Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
#End Region

#Region "Initialization"
    ''' <summary>
    ''' Same as the three-argument overload with pair-trader mode off.
    ''' </summary>
    Public Sub Initialize(ByVal colFolders As CSymbolListFolderCollection, ByVal oCurrentList As CSymbolList)
        Dim sNativeErrorInfo As String = String.Empty
        Try

            Initialize(colFolders, oCurrentList, False)

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Folder order in the combo is "All" first, then OmniScan folders with non-negative IDs, then
    ''' the mode-specific folders, and Industry Groups last.
    ''' </summary>
    Public Sub Initialize(ByVal colFolders As CSymbolListFolderCollection, ByVal oCurrentList As CSymbolList, ByVal bShowInPairTrader As Boolean)
        Dim sNativeErrorInfo As String = String.Empty
        Dim oIni As CIni
        Try
            Dim oFolder As CSymbolListFolder
            Dim oIGFolder As CSymbolListFolder

            oIni = New CIni(AppPath() & "\VT.otd", "INI")

            oIGFolder = Nothing
            ' A width of -1 is the default returned when nothing was saved, so a first use centres
            ' the form instead of restoring a position.
            If oIni.LoadData(Me.Name, "Width", -1) = -1 Then
                Me.StartPosition = FormStartPosition.CenterScreen
            Else
                oIni.RestoreFormPosition(Me, Me.Name, Me.Location, Me.Size)
            End If

            mcolFolders = New SortedList()
            mcolAllSymbolLists = New SortedList()
            masAllNames = New ArrayList()

            ' "All" is added to the combo first so it sits at the top, but its name list is stored
            ' only after every folder has been processed.
            cboFolders.Items.Add("All")

            For Each oFolder In colFolders
                If oFolder.IsOmniScanFolder Then
                    If IsNumeric(oFolder.FolderID) AndAlso CInt(oFolder.FolderID) >= 0 Then
                        ' Industry Groups is held back here so that it is added after all other
                        ' folders.
                        If String.Compare(oFolder.FolderName, "Industry Groups") = 0 Then
                            oIGFolder = oFolder
                        Else
                            AddFolder(oFolder, oCurrentList, bShowInPairTrader)
                        End If
                    End If
                End If
            Next oFolder

            ' In pair-trader mode, negative-ID, pair-trader, static and OmniVest folders are
            ' included; otherwise only negative-ID OmniScan folders are included.
            If bShowInPairTrader Then
                For Each oFolder In colFolders
                    If (IsNumeric(oFolder.FolderID) AndAlso CInt(oFolder.FolderID) < 0) OrElse oFolder.IsPairTraderFolder OrElse oFolder.IsStaticFolder OrElse oFolder.IsOmniVestFolder Then
                        AddFolder(oFolder, oCurrentList, bShowInPairTrader)
                    End If
                Next oFolder
            Else
                For Each oFolder In colFolders
                    If oFolder.IsOmniScanFolder Then
                        If IsNumeric(oFolder.FolderID) AndAlso CInt(oFolder.FolderID) < 0 Then
                            AddFolder(oFolder, oCurrentList, bShowInPairTrader)
                        End If
                    End If
                Next oFolder
            End If

            If Not oIGFolder Is Nothing Then
                AddFolder(oIGFolder, oCurrentList, bShowInPairTrader)
            End If

            ' A copy of the accumulated names is stored as the "All" folder.
            mcolFolders.Add("All", masAllNames.Clone)

            ' Falls back to "Indexes" when no folder was saved; SelectFolder then uses "All" if
            ' that folder did not end up in the map.
            SelectFolder(oIni.LoadData(Me.Name, "DefaultFolder", "Indexes"))

            oIGFolder = Nothing
            oFolder = Nothing
            oIni.Dispose()

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a folder to the combo and the map only when AddSymbolLists accepted at least one
    ''' top-level list, so folders with nothing usable never appear.
    ''' </summary>
    Private Sub AddFolder(ByVal oFolder As CSymbolListFolder, ByVal oCurrentList As CSymbolList, ByVal bShowInPairTrader As Boolean)
        Dim sListNames As ArrayList
        sListNames = New ArrayList()

        ' Validity checks are skipped when either the dialog is in pair-trader mode or the folder
        ' itself is a pair-trader folder.
        If Me.AddSymbolLists(oFolder.Lists, oCurrentList, sListNames, "", bShowInPairTrader OrElse oFolder.IsPairTraderFolder) Then
            ' Industry Groups keeps its collection order; other folders are sorted over the flat
            ' list of display names, indented children included.
            If String.Compare(oFolder.FolderName, "Industry Groups") <> 0 Then
                sListNames.Sort()
            End If
            masAllNames.AddRange(sListNames)
            mcolFolders.Add(oFolder.FolderName, sListNames.Clone)
            cboFolders.Items.Add(oFolder.FolderName)
        End If
        sListNames = Nothing
    End Sub

    ''' <summary>
    ''' Recursive: colSymbolLists gathers names across all depths, and sIndent grows by "----" per
    ''' level. Because the indent is part of the key, the same name at two depths is not a
    ''' duplicate. Returns True if any list at this level was added.
    ''' </summary>
    Private Function AddSymbolLists(ByVal colLists As CSymbolListCollection, ByVal oCurrentList As CSymbolList, ByRef colSymbolLists As ArrayList, ByVal sIndent As String, ByVal bForPairTrader As Boolean) As Boolean
        Dim bValid As Boolean = False
        Dim oListFolder As CSymbolListFolder
        Dim oSymbolList As CSymbolList

        masClearedStartLists = New ArrayList()

        ' The pair-trader path accepts every list without validity checks and leaves moCurrentList
        ' unchanged.
        If bForPairTrader Then
            For Each oSymbolList In colLists
                ' On a duplicate key, the warning names the folder of the list that was kept, if
                ' that folder can be found.
                If mcolAllSymbolLists.Contains(sIndent & oSymbolList.ListName) Then
                    oListFolder = goSymbolListManager.FindFolderByID(Nothing, CType(mcolAllSymbolLists.Item(sIndent & oSymbolList.ListName), CSymbolList).FolderID)
                    If Not oListFolder Is Nothing Then
                        NSMsgBox(String.Format("Multiple OmniScan lists named '{1}'{0}were found.  List names must be unique.{0}{0}" & "Only the list in Folder '{2}' will be available.", ControlChars.CrLf, oSymbolList.ListName, oListFolder.FolderName), MsgBoxStyle.Exclamation, "OmniScan")
                    Else
                        NSMsgBox(String.Format("Multiple OmniScan lists named '{1}'{0}were found.  List names must be unique.", ControlChars.CrLf, oSymbolList.ListName), MsgBoxStyle.Exclamation, "OmniScan")
                    End If
                Else
                    colSymbolLists.Add(sIndent & oSymbolList.ListName)
                    mcolAllSymbolLists.Add(sIndent & oSymbolList.ListName, oSymbolList)
                    If oSymbolList.HasChildren Then
                        AddSymbolLists(oSymbolList.Lists, oCurrentList, colSymbolLists, sIndent & "----", bForPairTrader)
                    End If
                    bValid = True
                End If
            Next oSymbolList
            Return bValid
        End If

        ' Must be set before IsValidStartList runs, because that method dereferences it; with a
        ' Nothing current list, any candidate not rejected by the earlier cases raises.
        moCurrentList = oCurrentList
        For Each oSymbolList In colLists
            ' A rejected list is skipped together with all its children, because recursion happens
            ' only for lists that were added.
            If IsValidStartList(oSymbolList) Then
                If mcolAllSymbolLists.Contains(sIndent & oSymbolList.ListName) Then
                    oListFolder = goSymbolListManager.FindFolderByID(Nothing, CType(mcolAllSymbolLists.Item(sIndent & oSymbolList.ListName), CSymbolList).FolderID)
                    If Not oListFolder Is Nothing Then
                        NSMsgBox(String.Format("Multiple OmniScan lists named '{1}'{0}were found.  List names must be unique.{0}{0}" & "Only the list in Folder '{2}' will be available.", ControlChars.CrLf, oSymbolList.ListName, oListFolder.FolderName), MsgBoxStyle.Exclamation, "OmniScan")
                    Else
                        NSMsgBox(String.Format("Multiple OmniScan lists named '{1}'{0}were found.  List names must be unique.", ControlChars.CrLf, oSymbolList.ListName), MsgBoxStyle.Exclamation, "OmniScan")
                    End If
                Else
                    colSymbolLists.Add(sIndent & oSymbolList.ListName)
                    mcolAllSymbolLists.Add(sIndent & oSymbolList.ListName, oSymbolList)
                    If oSymbolList.HasChildren Then
                        AddSymbolLists(oSymbolList.Lists, oCurrentList, colSymbolLists, sIndent & "----", bForPairTrader)
                    End If
                    bValid = True
                End If
            End If
        Next oSymbolList

        Return bValid
    End Function

    ''' <summary>
    ''' Cases are tested top to bottom and the first match returns, so the cheap identity, BasedOn
    ''' and membership checks run before the recursive circular check.
    ''' </summary>
    Private Function IsValidStartList(ByVal oSymbolList As CSymbolList) As Boolean
        Select Case True
            Case oSymbolList Is moCurrentList
                Return False
            Case oSymbolList.BasedOn = "A"
                Return False
            Case oSymbolList.BasedOn = "S"
                Return False
            Case moCurrentList.StartLists.Contains(oSymbolList)
                Return False
            Case IsCircularReference(oSymbolList)
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Depth-first walk over StartLists that returns True when the chain reaches moCurrentList. For
    ''' example, if candidate X starts from Y and Y starts from the current list C, then checking X
    ''' recurses into Y, then into C, and returns True, so X is rejected because adding it would
    ''' make C depend on itself.
    ''' </summary>
    Private Function IsCircularReference(ByVal oSymbolList As CSymbolList) As Boolean
        Dim oStartList As CSymbolList

        If oSymbolList Is moCurrentList Then Return True

        ' Lists already cleared in this pass are not walked again.
        If masClearedStartLists.Contains(oSymbolList.ListID) Then Return False

        For Each oStartList In oSymbolList.StartLists
            If IsCircularReference(oStartList) Then Return True 'Yes!  Bad!
        Next oStartList

        ' A list is recorded only after its whole start-list subtree has been checked.
        masClearedStartLists.Add(oSymbolList.ListID)

        Return False 'no Circular Reference
    End Function

    ''' <summary>
    ''' Populating the list view depends on cboFolders_SelectedIndexChanged, which reads
    ''' cboFolders.Text.
    ''' </summary>
    Private Sub SelectFolder(ByVal sFolderName As String)
        If mcolFolders.ContainsKey(sFolderName) Then
            cboFolders.Text = sFolderName
        Else
            cboFolders.Text = "All"
        End If
    End Sub

    ''' <summary>
    ''' Clears and rebuilds the view from the folder's name list, adding the list's CountText as the
    ''' second column; names missing from mcolAllSymbolLists are skipped.
    ''' </summary>
    Private Sub PopulateLists(ByVal sFolderName As String)
        Dim oListItem As ListViewItem
        Dim oSymbolList As CSymbolList
        Dim sListName As String
        Dim oName As Object

        lvSymbolLists.Items.Clear()
        If mcolFolders.ContainsKey(sFolderName) Then
            For Each oName In (CType(mcolFolders.Item(sFolderName), ArrayList))
                sListName = CStr(oName)
                If mcolAllSymbolLists.ContainsKey(sListName) Then
                    oSymbolList = CType(mcolAllSymbolLists.Item(sListName), CSymbolList)
                    oListItem = lvSymbolLists.Items.Add(sListName)
                    oListItem.SubItems.Add(oSymbolList.CountText)
                End If
            Next oName
        End If
    End Sub
#End Region

#Region "Events"
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeErrorInfo As String = String.Empty

        Dim i As Integer
        Dim j As Integer
        Try

            ' Sizes the array to the selection count; with nothing selected, ReDim to -1 yields an
            ' empty array, and three selections give slots 0 to 2.
            ReDim moSelectedLists(lvSymbolLists.SelectedIndices.Count - 1)
            j = 0
            For Each i In lvSymbolLists.SelectedIndices
                If mcolAllSymbolLists.ContainsKey(lvSymbolLists.Items.Item(i).Text) Then
                    moSelectedLists(j) = CType(mcolAllSymbolLists.Item(lvSymbolLists.Items.Item(i).Text), CSymbolList)
                End If
                ' j advances even when a name is not found, so each selection keeps its position
                ' and an unmatched one leaves Nothing.
                j = j + 1
            Next i

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            ' Hidden rather than disposed, so the caller can still read SelectedLists.
            Me.Hide()

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeErrorInfo As String = String.Empty

        Try

            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Hide()

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub lvSymbolLists_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSymbolLists.DoubleClick
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' The array is resized before the empty-selection check, so a double-click on blank
            ' space leaves one Nothing slot and keeps the dialog open.
            ReDim moSelectedLists(0)

            If lvSymbolLists.SelectedItems.Count = 0 Then Return
            If mcolAllSymbolLists.ContainsKey(lvSymbolLists.SelectedItems.Item(0).Text) Then
                moSelectedLists(0) = CType(mcolAllSymbolLists.Item(lvSymbolLists.SelectedItems.Item(0).Text), CSymbolList)
            End If

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Hide()

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cboFolders_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFolders.SelectedIndexChanged
        Dim sNativeErrorInfo As String = String.Empty

        Try


            PopulateLists(cboFolders.Text)

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the folder shown and the form position, which Initialize restores next time.
    ''' </summary>
    Private Sub frmSelectSymbolList_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Dim sNativeErrorInfo As String = String.Empty

        Dim oIni As CIni

        Try


            oIni = New CIni(AppPath() & "\VT.otd", "INI")
            oIni.SaveData(Me.Name, "DefaultFolder", cboFolders.Text)
            oIni.SaveFormPosition(Me, Me.Name)
            oIni.Dispose()

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Runs each caption and tooltip through TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        'Translations
        Me.Text = TL("Add to Starting Population")
        lblFolders.Text = TL("Folders:")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        Me.ToolTip1.SetToolTip(cmdOK, TL("Insert the selected OmniScan Lists and close the form."))
        Me.ToolTip1.SetToolTip(cmdCancel, TL("Cancel the form."))
        Me.ToolTip1.SetToolTip(cboFolders, TL("Select a Folder to view its Lists."))
        Me.ToolTip1.SetToolTip(lvSymbolLists, TL("Select one or more Lists to add to the Starting Population."))
    End Sub

    Private Sub frmSelectSymbolList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Column 1 is fixed at 60 and column 0 takes the rest less 20; a 400-wide view gives
            ' column 0 a width of 320.
            lvSymbolLists.Columns.Item(1).Width = 60
            lvSymbolLists.Columns.Item(0).Width = (lvSymbolLists.Width - 60 - 20)

        Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub
#End Region

End Class
