' Shows the groups and symbols of a list picked in the embedded mctlOmniScan control as a tree,
' and edits them for static lists. ShowForm takes a named system mutex, flags the caller's lists
' as analyzed and opens the form modally; btnOK_Click then exposes the picked list through
' SelectedListName only if it is flagged. On ListSelected or ListRecalculated, LoadSymbolList
' fills mcolGroups from a database query, a custom group file or order and position lookups, and
' PopulateSymbolList reconciles the tree with the Min/Group and Max/Group limits. Edits update
' mcolGroups, the tree and moCustomListsMgr together, then save through the manager.
Option Strict On
Option Explicit On


Imports VelnoMex
Imports ZenveLor
Imports DevComponents.AdvTree
Imports VelnoMex.modUtility
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' The ComClass attribute gives the COM-visible class and its interface fixed identifiers; COM
''' clients bind to these values, so they must stay as they are.
''' </summary>
<ComClass("0F628B29-995E-47E2-9AF6-84CD69DDDE5E", "87F54DBC-465F-42C3-A6B2-1C4F111A96C0")> _
Public Class frmOmniScan

#Region " Private Declarations "

    ''' <summary>
    ''' One symbol row of the tree, holding the identity fields needed to rebuild a CNSSymbol when
    ''' the symbol is removed from a custom group, plus the value shown in its second cell.
    ''' </summary>
    Private Class CTreeSymbol
        Public Symbol As String
        Public Country As String
        Public Exchange As String
        Public SymbolType As enuSymbolType
        ''' <summary>
        ''' Sort or field value read by the query loader; the static and OmniVest loaders and
        ''' AddSymbol store 0, and a NULL column also gives 0.
        ''' </summary>
        Public Value As Single

        Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal fValue As Single)
            Symbol = sSymbol
            Country = sCountry
            Exchange = sExchange
            SymbolType = nSymbolType
            Value = fValue
        End Sub
    End Class

    ''' <summary>
    ''' A named group whose entries are keyed by symbol text with the default, case-sensitive string
    ''' comparer, so a given symbol text can appear once per group.
    ''' </summary>
    Private Class CTreeGroup
        Inherits Dictionary(Of String, CTreeSymbol)
        ''' <summary>
        ''' Key of the group in mcolGroups and the Text and Name of its tree node; FindNodeByName
        ''' relies on that match.
        ''' </summary>
        Public Name As String

        Public Sub New(ByVal sName As String)
            Name = sName
        End Sub
    End Class

    ''' <summary>
    ''' Model of the loaded list: group name to group, sorted and compared case-insensitively as
    ''' each loader creates it. It holds every loaded symbol of the list, while the tree shows only
    ''' what the Min/Group and Max/Group filter lets through. Nothing until the first list is
    ''' loaded, which PopulateSymbolList treats as an empty tree.
    ''' </summary>
    Private mcolGroups As SortedDictionary(Of String, CTreeGroup)
    ''' <summary>
    ''' Result read by the caller through SelectedListName; btnOK_Click sets it to the picked list's
    ''' name, or to an empty string when that list is not among the analyzed ones.
    ''' </summary>
    Private msSelectedListName As String
    ''' <summary>
    ''' Manager of the custom group file for the current static list, created by LoadStaticList and
    ''' recreated by ListRenamed; AddSymbol, AddGroup and both remove paths write through it.
    ''' </summary>
    Private moCustomListsMgr As CCustomGroupManager
    ''' <summary>
    ''' Both ValueChanged handlers still repopulate the tree when this is True but skip validation
    ''' and saving to the profile.
    ''' </summary>
    Private mbUISetProgramatic As Boolean 'used to keep track if the UI elements were set progammatically or by the user, must be set before updating UI elements
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns True when the user closes the dialog with OK. asSelectedScans names the lists to
    ''' flag as analyzed, and sCurrentScan, if it names a list, becomes the one preselected in the
    ''' control. Returns False without showing the form when another process holds the editor mutex,
    ''' and also after a caught exception is logged, since the function then ends without a Return.
    ''' </summary>
    Public Function ShowForm(ByRef asSelectedScans() As String, ByVal sCurrentScan As String) As Boolean
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oLists As CSymbolListCollection
            Dim oList As CSymbolList
            Dim sSelectedListName As String
            Dim omtxMutex As Mutex

            ' Every list returned here gets its IsAnalyzed flag cleared below before the caller's
            ' choices are applied.
            oLists = goSymbolListManager.GetLists(False, "")

            'Create a mutex across users of the OmniScan UI to make sure that only one person 
            'edits the OmniScan Editor UI at a time so that all scan lists are in sync and 
            'do not get trampled on as users switch back and forth between different apps.
            omtxMutex = New Mutex(False, "OmniScanUI")
            ' A zero timeout polls the named mutex instead of waiting for the other editor to
            ' close. A lock left by a process that ended without releasing it is now owned here.
            Dim bOwned As Boolean
            Try
                bOwned = omtxMutex.WaitOne(0, False)
            Catch exAbandoned As AbandonedMutexException
                bOwned = True
            End Try
            ' Without ownership the handle is closed and the method leaves before the inner Try,
            ' so that Try's Finally is reached only with a mutex this thread owns.
            If Not bOwned Then
                omtxMutex.Close()
                MsgBox(TL("Another application is currently editing the OmniScan lists." & vbNewLine & "Please close the OmniScan editor in the other application and try again."), MsgBoxStyle.Exclamation, "OmniScan Already Opened")
                Return False
            End If

            Try
                ' IsAnalyzed is rebuilt on each show: cleared on these lists, then set on each
                ' name in asSelectedScans that FindListByName resolves, with unknown names
                ' skipped. btnOK_Click later accepts only a list with this flag set.
                For Each oList In oLists
                    oList.IsAnalyzed = False
                Next

                For Each sSelectedListName In asSelectedScans
                    oList = goSymbolListManager.FindListByName(sSelectedListName)
                    If oList IsNot Nothing Then
                        oList.IsAnalyzed = True
                    End If
                Next

                'Clear the treeview before showing the dialog
                mtreeCurrentList.Nodes.Clear()
                ' Shows when US stock subscriptions were last updated;
                ' cmdUpdateSubscriptions_Click refreshes the same label after a download.
                lblListsLastUpdated.Text = "Last Updated: " + goDBCD.SubscriptionsLastUpdatedLocalTime("US", enuSymbolType.enuSymbolTypeStock).ToString

                ' Refreshes the list with ID 0 from goWorld's symbols and its count in the control
                ' before the form opens.
                SyncronizeMySymbolsList()

                ' The control is initialized first and its saved expanded or collapsed node state
                ' is restored afterwards from goProfileIni, the same store FormClosing writes.
                mctlOmniScan.Initialize(IntPtr.Zero)

                mctlOmniScan.RestoreExpandedCollapsedNodeStatus(goProfileIni)

                'If a current scan list has been passed in on form show, then set the 
                'selected OmniScan list to be the current list.
                If sCurrentScan <> String.Empty Then
                    ' The name is looked up first so that a scan name matching no list is ignored
                    ' instead of passed to the control.
                    oList = goSymbolListManager.FindListByName(sCurrentScan)
                    If oList IsNot Nothing Then
                        mctlOmniScan.SetSelectedListByName(oList.ListName)
                    End If
                End If

                ' ShowDialog blocks until the form closes, and only DialogResult.OK yields True.
                ' The Finally then releases and closes the mutex on every way out of this block,
                ' including exceptions.
                Return (ShowDialog() = Windows.Forms.DialogResult.OK)
            Finally
                omtxMutex.ReleaseMutex()
                omtxMutex.Close()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills asScans with the ListName of every list returned by GetLists(True, "") and returns how
    ''' many there are; after a logged exception the function ends without a Return and gives 0.
    ''' </summary>
    Public Function GetSelectedScans(ByRef asScans() As String) As Integer
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oLists As CSymbolListCollection
            Dim i As Integer

            oLists = goSymbolListManager.GetLists(True, "")
            ' With no lists, ReDim to -1 creates an empty array and the function returns 0, so the
            ' array exists even when the count is 0.
            ReDim asScans(oLists.Count - 1)
            For i = 0 To oLists.Count - 1
                asScans(i) = oLists(i).ListName
            Next
            Return oLists.Count
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns what btnOK_Click stored; the field starts as Nothing, so that is the value before OK
    ''' has been pressed on this instance.
    ''' </summary>
    Public ReadOnly Property SelectedListName() As String
        Get
            Dim sERROR_LOC As String

            sERROR_LOC = String.Empty

            Try

                Return msSelectedListName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, False)
            End Try
        End Get
    End Property

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Saves the control's expanded or collapsed node state to goProfileIni so the next ShowForm
    ''' can restore it.
    ''' </summary>
    Private Sub frmOmniScan_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            mctlOmniScan.SaveNodeExpandedCollapsedStatus(goProfileIni)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the control reports a recalculated list: the list is reloaded from its current
    ''' contents and the tree rebuilt under the present Min/Group and Max/Group values, without
    ''' reloading those values from the profile as ListSelected does.
    ''' </summary>
    Private Sub mctlOmniScan_ListRecalculated(ByVal sListID As String) Handles mctlOmniScan.ListRecalculated
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oList As CSymbolList

            oList = goSymbolListManager.FindListByID(Nothing, sListID)

            lblCurrentList.Text = oList.ListName
            ' This full count is overwritten by PopulateSymbolList with the number of symbols that
            ' pass the filter, once mcolGroups exists.
            lblTotalCount.Text = CStr(oList.Count) & " symbols"

            LoadSymbolList(oList)

            'populate the UI
            PopulateSymbolList(Convert.ToInt32(updownMinGroup.Value), Convert.ToInt32(upDownMaxGroup.Value))

            ExpandCollapseNodes(False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' For a static list the custom group manager is recreated on the file derived from the new
    ''' name, so later edits go to that file; the tree and mcolGroups are left as they are.
    ''' </summary>
    Private Sub mctlOmniScan_ListRenamed(ByVal sListID As String) Handles mctlOmniScan.ListRenamed
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oList As CSymbolList
            oList = goSymbolListManager.FindListByID(Nothing, sListID)
            If oList Is Nothing Then Return

            If oList.IsStatic Then
                moCustomListsMgr = New CCustomGroupManager
                moCustomListsMgr.Initialize(AppPath & "\My Symbols\" & CFileDatabase.SymbolToFile(oList.ListName))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when a list is picked in the control: lays out the edit controls for static lists,
    ''' loads that list's Min/Group and Max/Group settings, loads its symbols into mcolGroups and
    ''' rebuilds the tree.
    ''' </summary>
    Private Sub mctlOmniScan_ListSelected(ByVal sListID As String) Handles mctlOmniScan.ListSelected
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oList As CSymbolList

            oList = goSymbolListManager.FindListByID(Nothing, sListID)

            ' Static lists show the add box, and the tree sits under it, ending at the control's
            ' bottom edge. Example: box Bottom 100 and control Bottom 400 give Top 105 and Height
            ' 295, so the tree ends at 400.
            If oList.IsStatic Then
                grpAddSymbolGroup.Visible = True
                mtreeCurrentList.Top = grpAddSymbolGroup.Bottom + 5
                mtreeCurrentList.Height = mctlOmniScan.Bottom - grpAddSymbolGroup.Bottom - 5
            Else
                grpAddSymbolGroup.Visible = False
                mtreeCurrentList.Top = lblCurrentList.Bottom + 5
                ' With the box hidden, the tree starts below the list label and its height is
                ' measured from the hidden box's Top instead.
                mtreeCurrentList.Height = mctlOmniScan.Bottom - grpAddSymbolGroup.Top - 2
            End If

            'Load Min/Group and Max/Group selection values
            mbUISetProgramatic = True 'Let the updown change events now that the UI is being set programatically so that the settings don't get re-saved
            'set the minimum max values to hardocded values
            updownMinGroup.Maximum = 1000
            ' Min/Group runs from 1 to 1000 and Max/Group from 0 to 1000; a Max/Group of 0 means
            ' no cap, because PopulateSymbolList limits a group only when the maximum is above 0.
            updownMinGroup.Minimum = 1
            upDownMaxGroup.Minimum = 0
            upDownMaxGroup.Maximum = 1000

            ' Saved values live in the section ListName_Settings, with defaults of 1 and 0;
            ' Math.Max lifts anything below the control's Minimum up to it. Each assignment raises
            ' ValueChanged, which repopulates from the current mcolGroups but, with the flag set,
            ' neither validates nor saves.
            updownMinGroup.Value = Math.Max(CDec(goProfileIni.LoadData(oList.ListName + "_Settings", "MinGroup", 1)), updownMinGroup.Minimum)
            upDownMaxGroup.Value = Math.Max(CDec(goProfileIni.LoadData(oList.ListName + "_Settings", "MaxGroup", 0)), upDownMaxGroup.Minimum)
            mbUISetProgramatic = False

            'set the current list
            lblCurrentList.Text = oList.ListName

            ' Loading replaces mcolGroups and clears the tree, then PopulateSymbolList builds the
            ' nodes from it with the limits just loaded.
            LoadSymbolList(oList)

            'populate the UI
            PopulateSymbolList(Convert.ToInt32(updownMinGroup.Value), Convert.ToInt32(upDownMaxGroup.Value))

            ' False keeps the button text and applies its current expand or collapse state to the
            ' new group nodes.
            ExpandCollapseNodes(False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tree for the new Max/Group value; for a user change it also rejects a nonzero
    ''' value below Min/Group and saves the result under the selected list's settings section.
    ''' </summary>
    Private Sub upDownMaxGroup_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles upDownMaxGroup.ValueChanged
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            PopulateSymbolList(Convert.ToInt32(updownMinGroup.Value), Convert.ToInt32(upDownMaxGroup.Value))
            ExpandCollapseNodes(False)

            If mbUISetProgramatic = False Then 'UI is being set by the user
                'Validate that the max value is not less than the min value that is not zero
                If upDownMaxGroup.Value <> 0 AndAlso upDownMaxGroup.Value < updownMinGroup.Value Then
                    ' Example: with Min/Group at 5 the user sets Max/Group to 3; after this
                    ' message the value is put back to 5, and 5 is what gets saved below.
                    MsgBox(TL("Max/Group value can't be lower than Min/Group value."), MsgBoxStyle.Exclamation, TL("Invalid Max/Group Value"))

                    ' The flag makes the nested ValueChanged raised by this assignment rebuild the
                    ' tree without repeating the check or the save; this outer call saves the
                    ' corrected value.
                    mbUISetProgramatic = True
                    upDownMaxGroup.Value = updownMinGroup.Value
                    mbUISetProgramatic = False
                End If

                'save selection values
                goProfileIni.SaveData(mctlOmniScan.SelectedListName & "_Settings", "MaxGroup", Convert.ToInt32(upDownMaxGroup.Value))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tree for the new Min/Group value; for a user change it keeps Max/Group from
    ''' falling below it and saves Min/Group.
    ''' </summary>
    Private Sub updownMinGroup_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles updownMinGroup.ValueChanged
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            PopulateSymbolList(Convert.ToInt32(updownMinGroup.Value), Convert.ToInt32(upDownMaxGroup.Value))
            ExpandCollapseNodes(False)

            If mbUISetProgramatic = False Then 'UI is being set by the user
                'If the Max Group value is greater than zero and smaller than the new Min Group value
                'then set the Max/Value value to the new Min Group value to keep the numbers in line
                If upDownMaxGroup.Value <> 0 AndAlso upDownMaxGroup.Value < updownMinGroup.Value Then
                    ' Example: Max/Group is 4 and the user raises Min/Group to 6, so Max/Group
                    ' silently becomes 6; a Max/Group of 0 is left alone because it means no cap.
                    mbUISetProgramatic = True
                    upDownMaxGroup.Value = updownMinGroup.Value
                    mbUISetProgramatic = False
                End If

                'save selection values
                goProfileIni.SaveData(mctlOmniScan.SelectedListName & "_Settings", "MinGroup", Convert.ToInt32(updownMinGroup.Value))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub txtSymbol_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSymbol.KeyDown
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            If e.KeyCode = Keys.Enter Then
                ' Enter adds the typed symbol; SelectAll leaves the text selected so the next
                ' symbol typed replaces it.
                AddSymbol(txtSymbol.Text)
                txtSymbol.SelectAll()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub txtSymbol_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSymbol.TextChanged
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            ' The button is enabled for any non-empty text, including spaces alone; AddSymbol
            ' ignores such input after trimming.
            cmdAddSymbol.Enabled = (txtSymbol.Text.Length > 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub txtGroup_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGroup.TextChanged
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            ' Same rule as the symbol box; AddGroup ignores text that is empty after trimming.
            cmdAddGroup.Enabled = (txtGroup.Text.Length > 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub txtGroup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtGroup.KeyDown
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            If e.KeyCode = Keys.Enter Then
                ' Enter adds the typed group and selects the text for the next entry.
                AddGroup(txtGroup.Text)
                txtGroup.SelectAll()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub cmdAddGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddGroup.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            AddGroup(txtGroup.Text)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub cmdAddSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddSymbol.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            AddSymbol(txtSymbol.Text)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub cmdRemoveSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveSelected.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            RemoveSelectedNode()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Removes from the manager each group that has a top-level node or is in the model, clears the
    ''' tree and the model, then saves once. Uses moCustomListsMgr, so a static list must be loaded.
    ''' </summary>
    Private Sub cmdRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveAll.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oNode As Node
            Dim oGroup As CTreeGroup

            ' Each top-level node's Text is a group name, so this removes every group shown in the
            ' tree.
            For Each oNode In mtreeCurrentList.Nodes
                moCustomListsMgr.RemoveGroup(oNode.Text)
            Next
            ' The second pass reaches groups in mcolGroups that have no node, for example those
            ' hidden by the Min/Group filter; GroupExists skips any the first pass already
            ' removed.
            If mcolGroups IsNot Nothing Then
                For Each oGroup In mcolGroups.Values
                    If moCustomListsMgr.GroupExists(oGroup.Name) Then
                        moCustomListsMgr.RemoveGroup(oGroup.Name)
                    End If
                Next
            End If

            mtreeCurrentList.Nodes.Clear()
            If mcolGroups IsNot Nothing Then
                mcolGroups.Clear()
            End If

            ' A single Save writes all removals; UpdateTotalCount then shows 0 and passes it to
            ' the control for a static list.
            moCustomListsMgr.Save()

            UpdateTotalCount()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub mtreeCurrentList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles mtreeCurrentList.KeyDown
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            ' Delete goes through CheckListForEdit, which may first offer and create an editable
            ' copy of a list that is not static.
            If (e.KeyCode = Keys.Delete) Then
                If Not CheckListForEdit() Then Return
                RemoveSelectedNode()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a symbol to the group that is selected or that holds the selected symbol. Input is
    ''' trimmed and upper-cased, must not already be a key in that group and must resolve in the
    ''' symbols database; the group must also exist in moCustomListsMgr, which is then saved. Each
    ''' failure shows a warning and returns without changing the model.
    ''' </summary>
    Private Sub AddSymbol(ByVal sSymbol As String)
        If (sSymbol.Trim.Length = 0) Then Return

        If mtreeCurrentList.SelectedNode Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Please select a group or add a new group", "No group selected", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim oGroup As CTreeGroup
        Dim oNodeG As Node
        Dim oNewSymbol As CTreeSymbol
        Dim oCell As Cell
        Dim nodeS As Node

        Dim targetSymbol As TypeSymbol
        Dim sourceSymbol As TypeSymbol
        Dim resolvedSymbol As TypeSymbol

        ' Resolve target symbol and source symbol.
        targetSymbol.sSymbol = sSymbol.Trim.ToUpper
        ' Only the symbol text is filled in; ResolveSymbol looks up the rest of the identity into
        ' resolvedSymbol.
        sourceSymbol.sSymbol = targetSymbol.sSymbol

        ' Find target group and node.
        If TypeOf mtreeCurrentList.SelectedNode.Tag Is CTreeGroup Then
            ' A selected group node is the target itself; a selected symbol node makes its parent
            ' group the target.
            oNodeG = mtreeCurrentList.SelectedNode
            oGroup = CType(mtreeCurrentList.SelectedNode.Tag, CTreeGroup)
        Else
            oGroup = CType(mtreeCurrentList.SelectedNode.Parent.Tag, CTreeGroup)
            oNodeG = mtreeCurrentList.SelectedNode.Parent
        End If

        ' Make sure symbol does not already exist in target group.
        If (oGroup.ContainsKey(targetSymbol.sSymbol)) Then
            System.Windows.Forms.MessageBox.Show("Symbol already exists", "Duplicate Symbol", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Resolve symbol and find if symbol exists.
        If Not (CSymbolList.ResolveSymbol(targetSymbol, sourceSymbol, resolvedSymbol, False)) Then
            ' If (symbol does not exist in database, warn user).
            System.Windows.Forms.MessageBox.Show("Symbol not found in the symbols database.", "Symbol not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Create nodes for tree view.
        oNewSymbol = New CTreeSymbol(resolvedSymbol.sSymbol.ToUpper, resolvedSymbol.sCountry, resolvedSymbol.sExchange, resolvedSymbol.nType, 0)
        ' The node gets the same two cells as in PopulateSymbolList: an empty one and the value,
        ' here 0 shown as "0".
        nodeS = New Node
        nodeS.Text = oNewSymbol.Symbol
        oCell = New Cell
        oCell.Text = ""
        nodeS.Cells.Add(oCell)
        oCell = New Cell
        oCell.Text = oNewSymbol.Value.ToString
        nodeS.Cells.Add(oCell)
        nodeS.Tag = oNewSymbol

        ' The node is attached before the manager check and is removed again below if the group is
        ' missing there, leaving the tree as it was.
        oNodeG.Nodes.Add(nodeS)
        oNodeG.Expand()

        ' Add symbol to CustomGroupManager and save changes.
        If (moCustomListsMgr.GroupExists(oGroup.Name)) Then
            ' Model, count cell and manager are updated together, so the group count shown matches
            ' the model.
            oGroup.Add(oNewSymbol.Symbol, oNewSymbol)

            oNodeG.Cells(1).Text = oGroup.Count.ToString

            ' The manager receives the resolved symbol with its country, exchange and type, and
            ' the file is saved at once.
            moCustomListsMgr.Groups(oGroup.Name).AddSymbol(New CNSSymbol(resolvedSymbol.sSymbol, resolvedSymbol.sCountry, resolvedSymbol.sExchange, resolvedSymbol.nType))

            moCustomListsMgr.Save()
        Else
            System.Windows.Forms.MessageBox.Show("Group doesn't exists", "Group not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            oNodeG.Nodes.Remove(nodeS)
            Return
        End If

        ' Selected newly added symbol node in treeview.
        mtreeCurrentList.SelectNode(nodeS, eTreeAction.Code)

        ' Recounts from the group nodes and pushes the total to the control for a static list.
        UpdateTotalCount()
    End Sub

    ''' <summary>
    ''' Adds an empty group named by the trimmed, upper-cased text to mcolGroups, to the tree with a
    ''' count of 0, and to moCustomListsMgr with that name as both arguments. No Save call follows
    ''' here, unlike AddSymbol and the remove paths.
    ''' </summary>
    Private Sub AddGroup(ByVal sGroup As String)
        If (sGroup.Trim.Length = 0) Then Return

        Dim oNewGroup As New CTreeGroup(sGroup.Trim.ToUpper)

        ' mcolGroups compares names case-insensitively, so typed "tech" becomes "TECH" and is
        ' rejected when a group "Tech" is already loaded.
        If (mcolGroups.ContainsKey(oNewGroup.Name)) Then
            System.Windows.Forms.MessageBox.Show("Group already exists", "Duplicate Group", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        mcolGroups.Add(oNewGroup.Name, oNewGroup)

        Dim oNode As New Node
        oNode.Text = oNewGroup.Name
        ' Name lets FindNodeByName locate this node in PopulateSymbolList and CheckListForEdit.
        oNode.Name = oNewGroup.Name
        oNode.Tag = oNewGroup
        mtreeCurrentList.Nodes.Add(oNode)

        Dim oCell As New Cell
        oCell.Text = "0"
        oNode.Cells.Add(oCell)

        ' Selected newly added symbol group in treeview.
        mtreeCurrentList.SelectNode(oNode, eTreeAction.Code)

        ' Add new group to CustomListManager and save changes.
        moCustomListsMgr.AddGroup(oNewGroup.Name, oNewGroup.Name)
    End Sub

    ''' <summary>
    ''' Removes the selected symbol or group from the model, the manager and the tree, moves the
    ''' selection to a neighbouring node, saves the manager once and updates the totals.
    ''' </summary>
    Private Sub RemoveSelectedNode()
        If mtreeCurrentList.SelectedNode Is Nothing Then
            Return
        End If

        Dim oNodeNext As Node

        If mtreeCurrentList.SelectedNode IsNot Nothing Then
            ' The neighbour is chosen before removal: the next sibling, otherwise the previous
            ' one; with neither, nothing is selected afterwards.
            If mtreeCurrentList.SelectedNode.NextNode IsNot Nothing Then
                oNodeNext = mtreeCurrentList.SelectedNode.NextNode
            ElseIf mtreeCurrentList.SelectedNode.PrevNode IsNot Nothing Then
                oNodeNext = mtreeCurrentList.SelectedNode.PrevNode
            End If
        End If

        If TypeOf mtreeCurrentList.SelectedNode.Tag Is CTreeSymbol Then
            Dim oTreeSymbol As CTreeSymbol
            Dim oSymbol As CNSSymbol
            Dim oGroup As CTreeGroup

            oTreeSymbol = CType(mtreeCurrentList.SelectedNode.Tag, CTreeSymbol)
            ' The parent group has to be read while the node is still in the tree, which is why
            ' node removal comes last in this branch.
            oGroup = CType(mtreeCurrentList.SelectedNode.Parent.Tag, CTreeGroup)

            ' The model key is the node text, which equals the CTreeSymbol's Symbol set when the
            ' node was built.
            oGroup.Remove(mtreeCurrentList.SelectedNode.Text)
            mtreeCurrentList.SelectedNode.Parent.Cells(1).Text = oGroup.Count.ToString

            If (moCustomListsMgr.GroupExists(mtreeCurrentList.SelectedNode.Parent.Text)) Then
                ' The manager removes by CNSSymbol.Key, so a CNSSymbol is rebuilt from the stored
                ' symbol, country, exchange and type.
                oSymbol = New CNSSymbol(oTreeSymbol.Symbol, oTreeSymbol.Country, oTreeSymbol.Exchange, oTreeSymbol.SymbolType)
                moCustomListsMgr.Groups(mtreeCurrentList.SelectedNode.Parent.Text).RemoveSymbol(oSymbol.Key)
            Else
                System.Windows.Forms.MessageBox.Show("Group doesn't exists", "Group not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            mtreeCurrentList.SelectedNode.Parent.Nodes.Remove(mtreeCurrentList.SelectedNode)
        Else
            ' A top-level node is a group: it leaves mcolGroups, the manager and the tree together
            ' with all its symbols.
            mcolGroups.Remove(mtreeCurrentList.SelectedNode.Text)
            moCustomListsMgr.RemoveGroup(mtreeCurrentList.SelectedNode.Text)
            mtreeCurrentList.Nodes.Remove(mtreeCurrentList.SelectedNode)
        End If

        ' Select next node.
        If oNodeNext IsNot Nothing Then
            mtreeCurrentList.SelectNode(oNodeNext, eTreeAction.Code)
        End If

        ' One Save covers either branch.
        moCustomListsMgr.Save()

        UpdateTotalCount()
    End Sub

    Private Sub btnExpandCollapse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExpandCollapse.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            ExpandCollapseNodes(True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Expands or collapses the top-level group nodes. The button text holds the state: it reads
    ''' "Collapse" while groups are meant to be expanded. With bButtonAction the text is toggled
    ''' first; without it, as after each rebuild, the current state is simply reapplied.
    ''' </summary>
    Private Sub ExpandCollapseNodes(ByVal bButtonAction As Boolean)
        If bButtonAction Then
            btnExpandCollapse.Text = TIIf(String.Compare(btnExpandCollapse.Text, "Collapse", True) = 0, "Expand", "Collapse")
        End If

        Dim bExpandNodes As Boolean
        Dim oNode As Node

        ' Example: the text is "Expand" and the user clicks, so the text becomes "Collapse",
        ' bExpandNodes is True and each group node expands. The comparison ignores case.
        bExpandNodes = (String.Compare(btnExpandCollapse.Text, "Collapse", True) = 0)

        For Each oNode In mtreeCurrentList.Nodes
            If bExpandNodes Then
                oNode.Expand()
            Else
                oNode.Collapse()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the picked list's name for SelectedListName only when the list exists and carries the
    ''' IsAnalyzed flag set in ShowForm; otherwise an empty string is stored.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim oList As CSymbolList

            oList = goSymbolListManager.FindListByName(mctlOmniScan.SelectedListName)
            If oList Is Nothing OrElse Not oList.IsAnalyzed Then
                msSelectedListName = ""
                Return
            End If

            'Set the selected scan name to be returned to the app which opened the OmniScan editor.
            msSelectedListName = mctlOmniScan.SelectedListName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads stock data, then subscription data, runs UpdateLists for stocks and then rebuilds
    ''' the control with the previously picked list selected again. It refuses to start while
    ''' another batch download is running.
    ''' </summary>
    Private Sub cmdUpdateSubscriptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateSubscriptions.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            Dim anDownloadSymbolTypes() As enuSymbolType = New enuSymbolType() {enuSymbolType.enuSymbolTypeStock} 'just download stock data
            Dim oOmniScans As COmniScans
            Dim nParentHandle As IntPtr
            Dim oBatchDownload As CBatchDownload
            Dim bCurrentFeed As Boolean
            Dim sSelectedListName As String
            Dim oList As CSymbolList

            oOmniScans = New COmniScans

            ' goOmniDataBatchDownload is cast to CBatchDownload to reach InDataUpdate and the
            ' current-feed flag setter; the flag's present value is kept so it can be restored.
            oBatchDownload = CType(goOmniDataBatchDownload, CBatchDownload)
            bCurrentFeed = goOmniDataBatchDownload.IsOmniDataCurrentFeed
            If (oBatchDownload.InDataUpdate) Then
                System.Windows.Forms.MessageBox.Show(TL("There is already an OmniData update in progress."), TL("Another Update In Progress"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            ' The current-feed flag is True only for the first download; the Finally puts the kept
            ' value back even when the download fails or throws.
            oBatchDownload.SetOmniDataCurrentFeedFlag(True)
            Try
                'download the symbol data
                If Not goOmniDataBatchDownload.DownloadBatch(Me.Handle.ToInt32, False, anDownloadSymbolTypes, anDownloadSymbolTypes.Length, True, True, False, Nothing, Nothing) Then
                    ' A failed first download ends here, so the subscription download and list
                    ' updates do not run.
                    Return
                End If
            Finally
                oBatchDownload.SetOmniDataCurrentFeedFlag(bCurrentFeed)
            End Try
            'download the subscriptions data
            goOmniDataBatchDownload.DownloadBatch(Me.Handle.ToInt32, False, anDownloadSymbolTypes, anDownloadSymbolTypes.Length, False, True, False, Nothing, Nothing)

            lblListsLastUpdated.Text = "Last Updated: " + goDBCD.SubscriptionsLastUpdatedLocalTime("US", enuSymbolType.enuSymbolTypeStock).ToString

            ' Check all scans which are part of a scan group and also updates an NSBackground task which is not part of a group.
            nParentHandle = gnAppWindow
            ' gnAppWindow points at this form while UpdateLists runs and is restored in the
            ' Finally, even if UpdateLists throws.
            gnAppWindow = Me.Handle
            Try
                oOmniScans.UpdateLists(enuSymbolType.enuSymbolTypeStock, True, False, True)
            Finally
                gnAppWindow = nParentHandle
            End Try

            'save off the current selected list
            sSelectedListName = mctlOmniScan.SelectedListName
            ' The control is torn down and rebuilt so it shows the updated lists; the picked name
            ' was kept first and is reapplied only if a list with that name still exists.
            mctlOmniScan.Terminate()
            mctlOmniScan.Initialize(IntPtr.Zero)

            mctlOmniScan.RestoreExpandedCollapsedNodeStatus(goProfileIni)

            'Restore the previously selected list.
            If sSelectedListName <> String.Empty Then
                oList = goSymbolListManager.FindListByName(sSelectedListName)
                If oList IsNot Nothing Then
                    mctlOmniScan.SetSelectedListByName(oList.ListName)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a list into mcolGroups. OmniVest lists are checked before static ones and each has its
    ''' own loader; any other list is read from the database, one group per industry group, with
    ''' symbols that have no group collected in Misc.
    ''' </summary>
    Private Sub LoadSymbolList(ByVal oList As CSymbolList)
        If (oList.IsOmniVest) Then
            LoadOmniVestList(oList)
        ElseIf (oList.IsStatic) Then
            LoadStaticList(oList)
        Else
            'clear the treeview before loading the data
            mtreeCurrentList.Nodes.Clear()

            Dim oGroup As CTreeGroup
            Dim oGroup_Misc As CTreeGroup
            Dim oSymbol As CTreeSymbol
            Dim sSQL As String
            Dim oRS As OleDb.OleDbDataReader
            Dim nColSymbol As Int32
            Dim nColCountry As Int32
            Dim nColExchange As Int32
            Dim nColType As Int32
            Dim nColGroup As Int32
            Dim nColValue As Int32
            Dim sGROUP_NAME As String
            Dim sGROUP_NAMEPrev As String = Nothing
            Dim fValue As Single
            Dim sSymbol As String

            ' When the sort criterion is a fundamental field, the value column is the Symbols
            ' column named by RuleText and ordering uses FieldShortName; otherwise the value comes
            ' from ScanSortValues for this ListID. Both orders sort by GroupName first, which the
            ' grouping loop below depends on.
            If oList.SortCriteria IsNot Nothing AndAlso oList.SortCriteria.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalField Then
                sSQL = String.Format("SELECT [Symbols].[Symbol] AS [Symbol], [Symbols].[Country] AS [Country], [Symbols].[Exchange] AS [Exchange], [Symbols].[Type] AS [Type], [IndustryGroups].[GroupName] AS [GroupName], [Symbols].[{0}] AS [Value] FROM ([Symbols] LEFT JOIN [IndustryGroups] ON [Symbols].[MG_IG3] = [IndustryGroups].[GroupId]) WHERE ({1}) ORDER BY [GroupName] ASC, [Symbols].[{2}] {3}, [Symbols].[Symbol] ASC", oList.SortCriteria.RuleText, oList.SQLTextActive, oList.SortCriteria.FieldShortName, oList.SortOrder)
            Else
                sSQL = String.Format("SELECT [Symbols].[Symbol] AS [Symbol], [Symbols].[Country] AS [Country], [Symbols].[Exchange] AS [Exchange], [Symbols].[Type] AS [Type], [IndustryGroups].[GroupName] AS [GroupName], [ScanSortValues].[Value] AS [Value] FROM ([Symbols] LEFT JOIN [IndustryGroups] ON [Symbols].[MG_IG3] = [IndustryGroups].[GroupId]) LEFT JOIN [ScanSortValues] ON ([Symbols].[Symbol] = [ScanSortValues].[Symbol] AND [ScanSortValues].[ListId] = {0}) WHERE ({1}) ORDER BY [GroupName] ASC, [Value] {2}, [Symbols].[Symbol] ASC", oList.ListID, oList.SQLTextActive, oList.SortOrder)
            End If

            ' The Finally closes the reader even when reading throws.
            oRS = goSymbolListManager.DBSystemLists.GetDataReader(sSQL)
            Try
            nColSymbol = oRS.GetOrdinal("Symbol")
            nColCountry = oRS.GetOrdinal("Country")
            nColExchange = oRS.GetOrdinal("Exchange")
            nColType = oRS.GetOrdinal("Type")
            nColGroup = oRS.GetOrdinal("GroupName")
            nColValue = oRS.GetOrdinal("Value")

            ' Misc collects symbols with an empty group name and is added only after the loop, if
            ' it has any.
            oGroup_Misc = New CTreeGroup("Misc")
            mcolGroups = New SortedDictionary(Of String, CTreeGroup)(StringComparer.CurrentCultureIgnoreCase)

            While oRS.Read
                sGROUP_NAME = modDBUtils.StringScreenForNull(oRS, nColGroup, String.Empty)
                sSymbol = modDBUtils.StringScreenForNull(oRS, nColSymbol, String.Empty)
                ' The two queries take the value from different columns, so the reader tries
                ' float, double, 16-, 32- and 64-bit integer and decimal in turn and keeps the
                ' first that succeeds; NULL becomes 0.
                If oRS.IsDBNull(nColValue) Then
                    fValue = 0
                Else
                    Try
                        fValue = oRS.GetFloat(nColValue)
                    Catch ex1 As Exception
                        Try
                            fValue = CType(oRS.GetDouble(nColValue), Single)
                        Catch ex2 As Exception
                            Try
                                fValue = CType(oRS.GetInt16(nColValue), Single)
                            Catch ex3 As Exception
                                Try
                                    fValue = CType(oRS.GetInt32(nColValue), Single)
                                Catch ex4 As Exception
                                    Try
                                        fValue = CType(oRS.GetInt64(nColValue), Single)
                                    Catch ex5 As Exception
                                        fValue = CType(oRS.GetDecimal(nColValue), Single)
                                    End Try
                                End Try
                            End Try
                        End Try
                    End Try
                End If

                ' Type is read as a 16-bit integer and cast to enuSymbolType.
                oSymbol = New CTreeSymbol(sSymbol, modDBUtils.StringScreenForNull(oRS, nColCountry, String.Empty), modDBUtils.StringScreenForNull(oRS, nColExchange, String.Empty), CType(oRS.GetInt16(nColType), enuSymbolType), fValue)

                If sGROUP_NAME = String.Empty Then
                    oGroup_Misc.Add(oSymbol.Symbol, oSymbol)
                Else
                    ' Because rows arrive sorted by GroupName, a new group starts only when the
                    ' name differs from the previous row's. Example: rows for A, A, B create
                    ' groups A and B, each added once to mcolGroups.
                    If sGROUP_NAME <> sGROUP_NAMEPrev Then
                        oGroup = New CTreeGroup(sGROUP_NAME)
                        mcolGroups.Add(oGroup.Name, oGroup)
                    End If

                    ' Each symbol is keyed by its text within its group.
                    oGroup.Add(oSymbol.Symbol, oSymbol)
                    sGROUP_NAMEPrev = sGROUP_NAME
                End If
            End While
            Finally
                If oRS IsNot Nothing Then
                    oRS.Close()
                End If
            End Try

            'only add if we have at least 1 symbol in the misc group
            If (oGroup_Misc.Count <> 0) Then
                mcolGroups.Add(oGroup_Misc.Name, oGroup_Misc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads a static list from its custom group file: creates moCustomListsMgr on that file,
    ''' builds one group per stored group and adds each stored symbol that still resolves, with a
    ''' value of 0. Symbols that do not resolve are skipped for display but left in the manager.
    ''' </summary>
    Private Sub LoadStaticList(ByVal oList As CSymbolList)
        ' Initialize CustomGroupManager to work on OmniScan UI.
        moCustomListsMgr = New CCustomGroupManager
        ' The file name comes from the list name through CFileDatabase.SymbolToFile, the same
        ' mapping ListRenamed uses.
        moCustomListsMgr.Initialize(AppPath & "\My Symbols\" & CFileDatabase.SymbolToFile(oList.ListName))

        'clear the treeview before loading the data
        mtreeCurrentList.Nodes.Clear()

        Dim oGroup As CTreeGroup
        Dim oSymbol As CTreeSymbol
        Dim aoSymbols() As CNSSymbol
        Dim nSymbols As Integer
        Dim i As Integer

        Dim tQuery As TypeSymbol
        Dim tSymbolSource As TypeSymbol
        Dim tSymbolTarget As TypeSymbol
        Dim oGroupData As CCustomGroup

        mcolGroups = New SortedDictionary(Of String, CTreeGroup)(StringComparer.CurrentCultureIgnoreCase)

        ' Group names are taken as the manager stores them, so RemoveSelectedNode and AddSymbol
        ' can pass the node text back to it unchanged.
        For Each oGroupData In moCustomListsMgr.Groups.Values
            oGroup = New CTreeGroup(oGroupData.Name)
            mcolGroups.Add(oGroup.Name, oGroup)

            'load up the symbols for this group
            nSymbols = oGroupData.GetSymbols(aoSymbols)
            ' GetSymbols fills aoSymbols and returns the count; a group with 0 symbols still
            ' becomes an empty group.
            For i = 0 To nSymbols - 1
                tQuery.sSymbol = aoSymbols(i).Symbol
                tSymbolSource.sSymbol = tQuery.sSymbol

                If (Not (CSymbolList.ResolveSymbol(tQuery, tSymbolSource, tSymbolTarget, False))) Then
                    Continue For
                End If

                oSymbol = New CTreeSymbol(tSymbolTarget.sSymbol, tSymbolTarget.sCountry, tSymbolTarget.sExchange, tSymbolTarget.nType, 0)
                oGroup.Add(oSymbol.Symbol, oSymbol)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds three fixed groups, closing orders, opening orders and open positions, from
    ''' goOmniVestManager for the number taken from the list ID, keeping only symbols that resolve,
    ''' each with a value of 0. mcolGroups sorts them by name, not in the order added.
    ''' </summary>
    Private Sub LoadOmniVestList(ByVal oList As CSymbolList)
        'clear the treeview before loading the data
        mtreeCurrentList.Nodes.Clear()

        mcolGroups = New SortedDictionary(Of String, CTreeGroup)(StringComparer.CurrentCultureIgnoreCase)

        Dim oGroup As CTreeGroup
        Dim oSymbol As CTreeSymbol
        Dim asSYMBOLS() As tSymbol
        Dim abIsShort() As Boolean
        Dim i As Integer
        Dim nSymbolCount As Integer
        Dim tQuery As TypeSymbol
        Dim tSymbolSource As TypeSymbol
        Dim tSymbolTarget As TypeSymbol
        Dim asSTRATEGIES() As String = Nothing
        Dim anStates() As Integer = Nothing

        ' The characters after the first three of ListID are parsed as the integer passed to each
        ' lookup; an ID such as "ABC12" gives 12, and Integer.Parse throws if they are not digits.
        ' Only this call asks for strategies and states.
        nSymbolCount = goOmniVestManager.GetClosingOrdersSymbols(Integer.Parse(oList.ListID.Substring(3)), asSYMBOLS, asSTRATEGIES, abIsShort, anStates)
        oGroup = New CTreeGroup("Closing Orders")
        mcolGroups.Add(oGroup.Name, oGroup)

        For i = 0 To nSymbolCount - 1
            tQuery.sSymbol = asSYMBOLS(i).sSymbol
            tSymbolSource.sSymbol = tQuery.sSymbol

            If (Not (CSymbolList.ResolveSymbol(tQuery, tSymbolSource, tSymbolTarget, False))) Then
                Continue For
            End If

            oSymbol = New CTreeSymbol(tSymbolTarget.sSymbol, tSymbolTarget.sCountry, tSymbolTarget.sExchange, tSymbolTarget.nType, 0)
            oGroup.Add(oSymbol.Symbol, oSymbol)
        Next

        ' The same arrays are reused; each call's returned count, not the array length, bounds the
        ' loop.
        nSymbolCount = goOmniVestManager.GetOpeningOrdersSymbols(Integer.Parse(oList.ListID.Substring(3)), asSYMBOLS, Nothing, abIsShort, Nothing)
        oGroup = New CTreeGroup("Opening Orders")
        mcolGroups.Add(oGroup.Name, oGroup)

        For i = 0 To nSymbolCount - 1
            tQuery.sSymbol = asSYMBOLS(i).sSymbol
            tSymbolSource.sSymbol = tQuery.sSymbol

            If (Not (CSymbolList.ResolveSymbol(tQuery, tSymbolSource, tSymbolTarget, False))) Then
                Continue For
            End If

            oSymbol = New CTreeSymbol(tSymbolTarget.sSymbol, tSymbolTarget.sCountry, tSymbolTarget.sExchange, tSymbolTarget.nType, 0)
            oGroup.Add(oSymbol.Symbol, oSymbol)
        Next

        nSymbolCount = goOmniVestManager.GetOpenPositionsSymbols(Integer.Parse(oList.ListID.Substring(3)), asSYMBOLS, Nothing, abIsShort, Nothing)
        oGroup = New CTreeGroup("Open Positions")
        mcolGroups.Add(oGroup.Name, oGroup)

        For i = 0 To nSymbolCount - 1
            tQuery.sSymbol = asSYMBOLS(i).sSymbol
            tSymbolSource.sSymbol = tQuery.sSymbol

            If (Not (CSymbolList.ResolveSymbol(tQuery, tSymbolSource, tSymbolTarget, False))) Then
                Continue For
            End If

            oSymbol = New CTreeSymbol(tSymbolTarget.sSymbol, tSymbolTarget.sCountry, tSymbolTarget.sExchange, tSymbolTarget.nType, 0)
            oGroup.Add(oSymbol.Symbol, oSymbol)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from mcolGroups under the Min/Group and Max/Group limits, changing only
    ''' what differs from the current nodes instead of clearing them. Groups smaller than nMinCount
    ''' are removed when it is above 0, at most nMaxCount symbols per group are kept when it is
    ''' above 0, and lblTotalCount shows how many symbols were kept.
    ''' </summary>
    Private Sub PopulateSymbolList(ByVal nMinCount As Integer, ByVal nMaxCount As Integer)
        ' The tree is disabled during the update and re-enabled in the Finally on every exit,
        ' including the early return.
        mtreeCurrentList.Enabled = False
        Try
            If mcolGroups Is Nothing Then
                mtreeCurrentList.Nodes.Clear()
                Return
            End If

            Dim colGroupTemp As New SortedDictionary(Of String, CTreeGroup)
            Dim colGroupRemoveSymbol As New SortedDictionary(Of String, CTreeGroup)
            Dim oGroup As CTreeGroup
            Dim oGroupTemp As CTreeGroup
            Dim oSymbol As CTreeSymbol
            Dim oNodeG As Node
            Dim oGroupRemoveSymbol As CTreeGroup
            Dim oCell As Cell

            ' Variables used to determine is values have decimals.
            Dim isValueBoolean As Boolean
            Dim hasNoDecimals As Boolean
            Dim hasNegativeValues As Boolean
            Dim totalCount As Integer

            ' Test if current list contains symbols with values that are not boolean, all whole numbers, or having negative values.
            For Each oGroup In mcolGroups.Values
                ' Three flags over all values pick the value format: isValueBoolean is set by any
                ' value of 0, hasNegativeValues by any value of -1, and hasNoDecimals becomes True
                ' when any value has a fractional part.
                For Each oSymbol In oGroup.Values
                    ' Test if list contains symbols with boolean values.
                    If oSymbol.Value = 0.0F Then
                        isValueBoolean = True
                    ElseIf oSymbol.Value = -1.0F Then
                        hasNegativeValues = True
                    End If

                    ' Test if list contains symbols with decimal values.
                    hasNoDecimals = hasNoDecimals OrElse Not ((oSymbol.Value - Math.Floor(oSymbol.Value)) = 0)

                    ' Once all three are True no later value can change them, so the inner loop
                    ' stops; the outer loop goes on with the next group.
                    If (isValueBoolean And hasNegativeValues And hasNoDecimals) Then
                        Exit For
                    End If
                Next
            Next

            ' Example: nMinCount 3 and nMaxCount 5. A group of 2 gets an empty entry in
            ' colGroupRemoveSymbol, which removes its node; a group of 8 puts its first 5
            ' enumerated symbols in colGroupTemp and the other 3 in colGroupRemoveSymbol, adding 5
            ' to totalCount.
            For Each oGroup In mcolGroups.Values
                'create working temp of each group separately from actual OmniScan data
                If (((nMinCount > 0) And (oGroup.Count < nMinCount))) Then
                    ' Process group to be removed when number of symbol does not reach Min/Group settings.
                    oGroupRemoveSymbol = New CTreeGroup(oGroup.Name)
                    colGroupRemoveSymbol.Add(oGroup.Name, oGroupRemoveSymbol)
                Else
                    ' Create new group.
                    oGroupTemp = New CTreeGroup(oGroup.Name)
                    colGroupTemp.Add(oGroupTemp.Name, oGroupTemp)

                    For Each oSymbol In oGroup.Values
                        'populate up to Max Group size or the full batch
                        If (nMaxCount > 0) AndAlso (oGroupTemp.Count >= nMaxCount) Then
                            ' Create group to be removed.
                            If (Not (colGroupRemoveSymbol.TryGetValue(oGroup.Name, oGroupRemoveSymbol))) Then
                                ' The removal entry for a group is created once, at its first
                                ' symbol over the cap, and collects all later ones.
                                oGroupRemoveSymbol = New CTreeGroup(oGroup.Name)
                                colGroupRemoveSymbol.Add(oGroup.Name, oGroupRemoveSymbol)
                            End If

                            ' Group exists in treeview.
                            oGroupRemoveSymbol.Add(oSymbol.Symbol, oSymbol)
                        Else
                            oGroupTemp.Add(oSymbol.Symbol, oSymbol)
                            totalCount += 1
                        End If
                    Next oSymbol
                End If
            Next oGroup

            Dim oNodeS As Node
            Dim oNodeSGroup As Node

            'remove any symbols greater the Max Group from the tree (generally for difference)
            For Each oGroup In colGroupRemoveSymbol.Values
                ' Removal acts on nodes left from earlier builds: a zero-count entry removes the
                ' whole group node, otherwise only the named symbol nodes go. Groups with no node
                ' are skipped.
                oNodeG = mtreeCurrentList.FindNodeByName(oGroup.Name)
                If oNodeG IsNot Nothing Then
                    ' Remove group from tree when no symbol are defined.
                    If (oGroup.Count = 0) Then
                        mtreeCurrentList.Nodes.Remove(oNodeG)
                    Else
                        'remove the symbols
                        For Each oSymbol In oGroup.Values
                            ' Exit For ends the scan right after a removal, so the node collection
                            ' is not enumerated further once it has changed.
                            For Each oNodeS In oNodeG.Nodes
                                If oNodeS.Text = oSymbol.Symbol Then
                                    oNodeG.Nodes.Remove(oNodeS)
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                End If
            Next

            'Update tree view list.
            For Each oGroup In colGroupTemp.Values
                ' Kept groups are matched to existing nodes by Name; a new node is created only
                ' when none exists, and an existing node just gets its count cell updated.
                oNodeG = mtreeCurrentList.FindNodeByName(oGroup.Name)

                'create the Group node
                If (oNodeG Is Nothing) Then
                    oNodeG = New Node()
                    oNodeG.Text = oGroup.Name
                    oNodeG.Name = oGroup.Name
                    oNodeG.DataKey = oGroup.Name
                    ' The Tag is the full group from mcolGroups, not the capped copy, so edits and
                    ' UpdateTotalCount act on the whole group while this cell shows the kept
                    ' count.
                    oNodeG.Tag = mcolGroups(oGroup.Name)

                    oCell = New Cell
                    oCell.Text = oGroup.Count.ToString
                    oNodeG.Cells.Add(oCell)

                    mtreeCurrentList.Nodes.Add(oNodeG)
                Else
                    oNodeG.Cells(1).Text = oGroup.Count.ToString
                End If

                'create the Symbol node
                For Each oSymbol In oGroup.Values
                    oNodeSGroup = Nothing

                    ' A symbol node is added only when the group node has none with the same text,
                    ' so a rebuild does not duplicate nodes kept from before.
                    For Each oNodeS In oNodeG.Nodes
                        If oNodeS.Text = oSymbol.Symbol Then
                            oNodeSGroup = oNodeS
                            Exit For
                        End If
                    Next

                    If oNodeSGroup Is Nothing Then
                        oNodeSGroup = New Node()
                        oNodeSGroup.Text = oSymbol.Symbol
                        oNodeSGroup.DataKey = oSymbol.Symbol

                        oCell = New Cell
                        oCell.Text = ""

                        oNodeSGroup.Cells.Add(oCell)
                        ' With both a 0 and a -1 in the list, any nonzero value shows "True" and 0
                        ' shows "False"; otherwise any fractional value anywhere switches to
                        ' ToString, and with none, values are formatted as whole numbers. Example:
                        ' 0 and -1 give "False" and "True"; 1.5 and 2 give "1.5" and "2"; 3 and 4
                        ' give "3" and "4".
                        oCell = New Cell

                        ' Set value of symbol in column.
                        If isValueBoolean And hasNegativeValues Then
                            ' Value are boolean.
                            oCell.Text = TIIf(oSymbol.Value <> 0.0F, "True", "False")
                        ElseIf hasNoDecimals Then
                            ' Value contains decimals.
                            oCell.Text = oSymbol.Value.ToString
                        Else
                            ' Value is a whole number.
                            oCell.Text = Format(oSymbol.Value, "0")
                        End If

                        oNodeSGroup.Cells.Add(oCell)

                        oNodeSGroup.Tag = oSymbol
                        oNodeG.Nodes.Add(oNodeSGroup)
                    End If
                Next oSymbol
            Next oGroup

            ' Counts only symbols that passed both limits.
            lblTotalCount.Text = totalCount.ToString + " symbols"
        Finally
            mtreeCurrentList.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Sums the full model counts of the groups shown as top-level nodes, so groups hidden by
    ''' Min/Group are left out while capped groups count all their symbols. Each top-level node's
    ''' Tag must be a CTreeGroup, as AddGroup and PopulateSymbolList set it. The total goes to the
    ''' label and, for a static list, to the control's count for the selected list.
    ''' </summary>
    Private Sub UpdateTotalCount()
        Dim nCount As Integer
        Dim oNode As Node
        Dim oList As CSymbolList

        For Each oNode In mtreeCurrentList.Nodes
            nCount += CType(oNode.Tag, CTreeGroup).Count
        Next

        lblTotalCount.Text = nCount.ToString + " symbols"

        oList = goSymbolListManager.FindListByName(mctlOmniScan.SelectedListName)
        If (oList IsNot Nothing) AndAlso (oList.IsStatic) Then
            mctlOmniScan.UpdateListCountByName(mctlOmniScan.SelectedListName, nCount)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the list with ID 0 from goWorld.GetMySymbols and updates its count in the control;
    ''' if no such list exists nothing changes.
    ''' </summary>
    Private Sub SyncronizeMySymbolsList()
        Dim oList As CSymbolList
        Dim uMySymbols() As tSymbol
        Dim nSymbols As Integer

        oList = goSymbolListManager.FindListByID(Nothing, "0")
        If (oList Is Nothing) Then
            Return
        End If

        nSymbols = goWorld.GetMySymbols(uMySymbols)

        oList.UpdateSymbols(uMySymbols, nSymbols)
        mctlOmniScan.UpdateListCount(oList.ListID, oList.Count)
    End Sub

    Private Sub mtreeCurrentList_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mtreeCurrentList.MouseClick
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            ' Only the right button opens the context menu, placed at the click point within the
            ' tree.
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                mnuTreeViewRightClick.Show(mtreeCurrentList, e.Location)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub mnuAddGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddGroup.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            ' CheckListForEdit runs first so the group goes into an editable list, possibly a
            ' freshly made copy.
            If Not CheckListForEdit() Then Return

            Dim sGroupName As String = InputBox("Enter the group name:", "Enter Group Name")
            ' InputBox returns an empty string on Cancel, which ends here; blank text gets past
            ' this check, but AddGroup ignores it after trimming.
            If sGroupName.Length = 0 Then Return
            AddGroup(sGroupName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub mnuAddSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddSymbol.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            If Not CheckListForEdit() Then Return

            Dim sSymbolName As String = InputBox("Enter the symbol to add:", "Enter Symbol")
            ' Cancel gives an empty string and ends here; AddSymbol still needs a selected node to
            ' find the target group.
            If sSymbolName.Length = 0 Then Return
            AddSymbol(sSymbolName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    Private Sub mnuRemoveGroupOrSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveGroupOrSymbol.Click
        Dim sERROR_LOC As String

        sERROR_LOC = String.Empty

        Try
            If Not CheckListForEdit() Then Return
            ' After the edit check, the remove button's handler does the work through
            ' RemoveSelectedNode.
            cmdRemoveSelected_Click(sender, e)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sERROR_LOC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the selected list can be edited. A static list passes at once; for any
    ''' other list the user is asked to make an editable copy, and True comes back only after a Yes
    ''' answer with a node selected, once CloneList has run and that node has been looked up again
    ''' by Name and selected. A missing list, No, Cancel or no selection gives False.
    ''' </summary>
    Private Function CheckListForEdit() As Boolean
        Dim oSymbolList As CSymbolList
        Dim sListType As String
        Dim sSelectedNodeName As String
        Dim oNode As Node

        'Check if current list is editable.
        oSymbolList = goSymbolListManager.FindListByID(Nothing, mctlOmniScan.SelectedListId)
        If oSymbolList Is Nothing Then Return False
        If oSymbolList.IsStatic Then
            Return True
        End If

        'List is not editable.
        sListType = TIIf(oSymbolList.BasedOn = "F", "list", "scan")

        ' BasedOn "F" calls it a list in the prompt; any other value calls it a scan.
        Dim answer As MsgBoxResult = MsgBox("The " + sListType + " you're trying to change is not editable." & vbNewLine & _
               "Would you like to make an editable copy of it?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Non-Editable " + sListType)

        If Not answer = MsgBoxResult.Yes Then Return False

        If (mtreeCurrentList.SelectedNode Is Nothing) Then Return False

        ' The selected node's Name is kept so the same node can be looked up afresh in the tree
        ' and selected again after CloneList.
        sSelectedNodeName = mtreeCurrentList.SelectedNode.Name
        mctlOmniScan.CloneList(False)

        oNode = mtreeCurrentList.FindNodeByName(sSelectedNodeName)
        mtreeCurrentList.SelectNode(oNode, eTreeAction.Code)

        Return True
    End Function

#End Region

End Class
