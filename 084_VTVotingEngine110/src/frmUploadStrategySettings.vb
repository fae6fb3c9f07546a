Imports System.IO
Imports ZenveLor
Imports VelnoMex

Public Class frmUploadStrategySettings
    ''' <summary>
    ''' Height of the VBA code group, captured once at load; the two option handlers subtract or add
    ''' exactly this amount so the form's height tracks whether the group is shown.
    ''' </summary>
    Dim mnVBACodeToUploadControlHeight As Integer

    ''' <summary>
    ''' Server name as it was at the last text change; the TextChanged handler searches for it in
    ''' the derived names to swap in the new one.
    ''' </summary>
    Dim msPrevServerSystemName As String

    ''' <summary>
    ''' Fills the start-year combo from last year down to 2000, newest first, and preselects 2010
    ''' when it falls in that range. 2010 sits at index (last year − 2010).
    ''' </summary>
    Private Sub frmUploadStrategySettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sNativeStack As String = String.Empty
        Try
            Dim nYear As Integer
            For nYear = DateTime.Now.Year - 1 To 2000 Step -1
                cmbStartYear.Items.Add(nYear)

                If nYear = 2010 Then
                    cmbStartYear.SelectedIndex = cmbStartYear.Items.Count - 1
                End If
            Next

            ' If the year loop never reached 2010, the oldest year (2000) is selected; if no years
            ' were added, the index is −1, which just means no selection.
            If cmbStartYear.SelectedIndex < 0 Then
                cmbStartYear.SelectedIndex = cmbStartYear.Items.Count - 1
            End If

            cmbSystemType.SelectedIndex = 0
            cmbSystemDirection.SelectedIndex = 0

            ' Read before hiding the group so the height is the real one used later to grow the
            ' form back.
            mnVBACodeToUploadControlHeight = grpVBACodeToUpload.Size.Height
            grpVBACodeToUpload.Visible = False

            ' The form opens in the "upload all" layout, so it is shortened by the hidden group's
            ' height.
            Me.Size = New Size(Me.Size.Width, Me.Size.Height - mnVBACodeToUploadControlHeight)

            ' Seeds the previous name with the designer text so the first edit has something to
            ' replace.
            msPrevServerSystemName = txtServerStrategyName.Text

            ' The box is shown only when goGlobals.DalrizaInternal is set.
            chkPrivoTraVBAStrategy.Visible = goGlobals.DalrizaInternal
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the strategy name boxes and the symbol-list combo from the given lists, then fills the
    ''' VBA file lists with the used systems and stops preselected. Combo order is: all system lists
    ''' in input order, then custom lists whose Id is in the watch-list set, then custom lists whose
    ''' Id is in the system-list set sorted by name.
    ''' </summary>
    Public Sub Initialize(ByVal sSystemName As String, ByVal colOmniScanLists As List(Of IOmniScansList), ByVal colSystemsUsed As HashSet(Of String), ByVal colStopsUsed As HashSet(Of String))
        Dim sNativeStack As String = String.Empty
        Try
            Dim colOmniWatchListIds As HashSet(Of Integer) = New HashSet(Of Integer) From {268, 269, 500}
            Dim colSystemListIds As HashSet(Of Integer) = New HashSet(Of Integer) From {9, 10, 11, 12, 14, 275, 277, 278, 279, 280}
            Dim colSortedSystemLists As SortedList(Of String, IOmniScansList) = New SortedList(Of String, IOmniScansList)

            chkCreateOmniVestStrategy.Checked = True
            chkCreateOmniVestPortfolio.Checked = True

            ' Setting this fires TextChanged, which updates the derived boxes and stores
            ' sSystemName as the previous name; the next two lines then overwrite those boxes with
            ' fresh defaults.
            txtServerStrategyName.Text = sSystemName
            ' The "-B-" marker is the part the direction combo handler rewrites to "-S-" or "-L-".
            txtOmniVestStrategy.Text = sSystemName & "-B-Elite"
            txtOmniVestPortfolio.Text = "Portfolio: " & sSystemName

            For Each oOmniList As IOmniScansList In colOmniScanLists
                If oOmniList.ListType = IOmniScansList.enuListType.enuSystemList Then
                    cmbSymbolListToRunOn.Items.Add(New ListItem(oOmniList, oOmniList.Name))
                End If
            Next

            For Each oOmniList As IOmniScansList In colOmniScanLists
                If oOmniList.ListType = IOmniScansList.enuListType.enuCustomList AndAlso colOmniWatchListIds.Contains(CInt(oOmniList.Id)) Then
                    cmbSymbolListToRunOn.Items.Add(New ListItem(oOmniList, oOmniList.Name))
                End If
            Next

            For Each oOmniList As IOmniScansList In colOmniScanLists
                If oOmniList.ListType = IOmniScansList.enuListType.enuCustomList AndAlso colSystemListIds.Contains(CInt(oOmniList.Id)) Then
                    ' SortedList.Add throws on a duplicate key, so two matching lists with the
                    ' same name end the loop.
                    colSortedSystemLists.Add(oOmniList.Name, oOmniList)
                End If
            Next

            For Each oOmniList As IOmniScansList In colSortedSystemLists.Values
                cmbSymbolListToRunOn.Items.Add(New ListItem(oOmniList, oOmniList.Name))
            Next

            ' Needs at least one item; on an empty combo, index 0 is out of range and throws.
            cmbSymbolListToRunOn.SelectedIndex = 0

            PopulateVBACodeLists(colSystemsUsed, colStopsUsed)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the full paths of all selected VBA files: indicators first, then systems, then
    ''' stops. With nothing selected, the upper bound is −1 and the array is empty. If an exception
    ''' is caught, the function returns Nothing.
    ''' </summary>
    Public Function GetSelectedVBAFiles() As String()
        Dim sNativeStack As String = String.Empty
        Try
            Dim nPos As Integer = 0
            Dim asSelectedFiles(lstIndicators.SelectedItems.Count + lstSystems.SelectedItems.Count + lstStops.SelectedItems.Count - 1) As String
            Dim oItem As Object

            For Each oItem In lstIndicators.SelectedItems
                ' oData holds the full path that PopulateVBACodeList stored, while the list shows
                ' only the base name.
                asSelectedFiles(nPos) = CStr(CType(oItem, ListItem).oData)
                nPos += 1
            Next

            For Each oItem In lstSystems.SelectedItems
                asSelectedFiles(nPos) = CStr(CType(oItem, ListItem).oData)
                nPos += 1
            Next

            For Each oItem In lstStops.SelectedItems
                asSelectedFiles(nPos) = CStr(CType(oItem, ListItem).oData)
                nPos += 1
            Next

            GetSelectedVBAFiles = asSelectedFiles
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Acts only when this option becomes checked, so each switch between the two options shrinks
    ''' the form once and never twice.
    ''' </summary>
    Private Sub optUploadAllVBACode_CheckedChanged(sender As Object, e As EventArgs) Handles optUploadAllVBACode.CheckedChanged
        Dim sNativeStack As String = String.Empty
        Try
            If optUploadAllVBACode.Checked Then
                grpVBACodeToUpload.Visible = False
                Me.Size = New Size(Me.Size.Width, Me.Size.Height - mnVBACodeToUploadControlHeight)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the handler above: shows the group and adds back the height captured at load.
    ''' </summary>
    Private Sub optSelectVBACodeToUpload_CheckedChanged(sender As Object, e As EventArgs) Handles optSelectVBACodeToUpload.CheckedChanged
        Dim sNativeStack As String = String.Empty
        Try
            If optSelectVBACodeToUpload.Checked Then
                grpVBACodeToUpload.Visible = True
                Me.Size = New Size(Me.Size.Width, Me.Size.Height + mnVBACodeToUploadControlHeight)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Indicators get no preselection; systems and stops preselect the names in the given sets.
    ''' </summary>
    Private Sub PopulateVBACodeLists(ByVal colSystemsUsed As HashSet(Of String), ByVal colStopsUsed As HashSet(Of String))
        PopulateVBACodeList(lstIndicators, AppPath & "\VBA\Indicators", Nothing)
        PopulateVBACodeList(lstSystems, AppPath & "\VBA\Systems", colSystemsUsed)
        PopulateVBACodeList(lstStops, AppPath & "\VBA\Stops", colStopsUsed)
    End Sub

    ''' <summary>
    ''' Clears the list and adds one item per top-level .txt file in sPath. A missing folder leaves
    ''' the list empty. Each item shows the file name without its extension and carries the full
    ''' path, e.g. "...\Systems\Breakout.txt" shows as "Breakout". An item is preselected when that
    ''' base name is in colSelectItems, matched by the set's own comparer.
    ''' </summary>
    Private Sub PopulateVBACodeList(ByVal listControl As ListBox, ByVal sPath As String, ByVal colSelectItems As HashSet(Of String))
        listControl.Items.Clear()

        If Directory.Exists(sPath) = False Then
            Return
        End If
        Dim asFiles As String() = Directory.GetFiles(sPath, "*.txt", SearchOption.TopDirectoryOnly)
        Dim sFileName As String

        For Each sFileName In asFiles
            Dim file As String = Path.GetFileNameWithoutExtension(sFileName)
            Dim oListItem As ListItem = New ListItem(sFileName, file)
            listControl.Items.Add(oListItem)

            If colSelectItems IsNot Nothing AndAlso colSelectItems.Contains(file) Then
                listControl.SelectedItems.Add(oListItem)
            End If
        Next
    End Sub

    Private Sub chkCreateOmniVestStrategy_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateOmniVestStrategy.CheckedChanged
        Dim sNativeStack As String = String.Empty
        Try
            ' A portfolio option only makes sense with a strategy, so it is disabled while
            ' strategy creation is unchecked.
            chkCreateOmniVestPortfolio.Enabled = chkCreateOmniVestStrategy.Checked
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the derived strategy and portfolio names in step with the server name. Every
    ''' occurrence of the previous name is replaced with the current text. For example, with
    ''' previous "Alpha" and new "Alpha2", "Alpha-B-Elite" becomes "Alpha2-B-Elite".
    ''' </summary>
    Private Sub txtServerStrategyName_TextChanged(sender As Object, e As EventArgs) Handles txtServerStrategyName.TextChanged
        Dim sNativeStack As String = String.Empty
        Try
            ' String.Replace throws on an empty search string, so no replacement is tried while
            ' the previous name is empty.
            If Not String.IsNullOrEmpty(msPrevServerSystemName) Then
                txtOmniVestStrategy.Text = txtOmniVestStrategy.Text.Replace(msPrevServerSystemName, txtServerStrategyName.Text)
                txtOmniVestPortfolio.Text = txtOmniVestPortfolio.Text.Replace(msPrevServerSystemName, txtServerStrategyName.Text)
            End If

            ' Stored after replacing so the next keystroke searches for this text.
            msPrevServerSystemName = txtServerStrategyName.Text
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the direction marker in the strategy name to the first letter of the chosen
    ''' direction. Trying all three markers means whichever one is present gets replaced; for
    ''' example, choosing a direction starting with "S" turns "Alpha-B-Elite" into "Alpha-S-Elite".
    ''' Substring(0, 1) throws if the combo text is empty.
    ''' </summary>
    Private Sub cmbSystemDirection_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSystemDirection.SelectedIndexChanged
        Dim sNativeStack As String = String.Empty
        Try
            txtOmniVestStrategy.Text = txtOmniVestStrategy.Text.Replace("-S-", "-" & cmbSystemDirection.Text.Substring(0, 1) & "-")
            txtOmniVestStrategy.Text = txtOmniVestStrategy.Text.Replace("-L-", "-" & cmbSystemDirection.Text.Substring(0, 1) & "-")
            txtOmniVestStrategy.Text = txtOmniVestStrategy.Text.Replace("-B-", "-" & cmbSystemDirection.Text.Substring(0, 1) & "-")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
End Class
