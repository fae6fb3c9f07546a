' Rebuilds the control's symbol treeview, either completely or just the static folder or the
' groups folder, and then raises the fundamental scans fields-updated event so dependent views
' refresh. Each rebuild sets the treeview's LoadingTreeview flag, recounts symbols, and clears the
' flag in a Finally block. Exceptions accepted by the FilterNativeException filter are logged with
' the native details it gathers appended to the stack trace. MsgBox sends its prompts out through
' the MessageBox event instead of showing a dialog itself.
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

#Region "Public Methods"

    ''' <summary>
    ''' reloads the treeview. displays fundamental data when finished
    ''' </summary>
    Public Sub Reload()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Before initialization there is no tree to rebuild, so the whole reload is skipped,
            ' including the fields-updated event.
            If Not IsInitialized Then
                Exit Sub
            End If

            ' LoadingTreeview tells other callers, such as UpdateListCount, that a load is in
            ' progress. Hiding the tree avoids repainting it as each node is added.
            ctlNSTreeview.LoadingTreeview = True
            ctlNSTreeview.Hide()
            Try
                AddTreeViewNodes()
                ctlNSTreeview.RefreshSymbolCount(False)
            Finally
                ' Runs even if node building throws; without it the tree would stay hidden and
                ' count refreshes would stay suppressed.
                ctlNSTreeview.LoadingTreeview = False
                ctlNSTreeview.Show()
            End Try

            ' Raised only after the tree is rebuilt and visible again.
            goFundamentalScans.RaiseFieldsUpdatedEvent()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' reloads only my symbols into the treeview
    ''' </summary>
    Public Sub ReloadMySymbols()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If Not IsInitialized Then
                Exit Sub
            End If

            ctlNSTreeview.LoadingTreeview = True
            Try

            Dim oMyNode As CNSTreeNodeFolder = FindStaticFolderNode()
            ' Clearing first keeps repeated reloads from duplicating list nodes. Unlike Reload,
            ' the tree stays visible while this runs.
            oMyNode.Nodes.Clear()

            AddListNodes(oMyNode, oMyNode.Folder.Lists)

            ctlNSTreeview.RefreshSymbolCount(False)
            Finally
            ctlNSTreeview.LoadingTreeview = False
            End Try

            goFundamentalScans.RaiseFieldsUpdatedEvent()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' reloads only my symbol lists into the treeview
    ''' </summary>
    Public Sub ReloadMyGroups()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            'Always refresh the list from the master table
            goSymbolListManager.LoadCustomGroups(Nothing)
            ' The group lists are reloaded and flagged before the IsInitialized check, so the list
            ' manager is updated even when there is no tree to show them.
            goSymbolListManager.SetListsAnalyzedFlag()

            If IsInitialized Then
                ctlNSTreeview.LoadingTreeview = True
                Try

                Dim oMyNode As CNSTreeNodeFolder = FindGroupsFolderNode()
                oMyNode.Nodes.Clear()

                'Now add the new symbols
                AddListNodes(oMyNode, oMyNode.Folder.Lists)

                ctlNSTreeview.RefreshSymbolCount(False)
                Finally
                ctlNSTreeview.LoadingTreeview = False
                End Try
            End If

            ' Unlike Reload and ReloadMySymbols, this event is raised whether or not the control
            ' is initialized.
            goFundamentalScans.RaiseFieldsUpdatedEvent()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    Public Sub RefreshSymbolCount()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If IsInitialized Then
                ctlNSTreeview.RefreshSymbolCount(False)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' updates the count of a given list
    ''' </summary>
    Public Sub UpdateListCount(ByVal sListId As String, ByVal nNewCount As Integer)

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            goSymbolListManager.UpdateListCount(sListId, nNewCount)

            ' The stored count is always updated, but the tree recount is skipped during a load
            ' because each reload recounts once it finishes building.
            If IsInitialized AndAlso Not ctlNSTreeview.LoadingTreeview Then
                ctlNSTreeview.RefreshSymbolCount(False)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Inside this class, this method takes the place of Visual Basic's MsgBox. nResult starts at
    ''' 0, and that value is returned as a MsgBoxResult unless a MessageBox handler sets it.
    ''' </summary>
    Friend Function MsgBox(ByVal sMessage As String, ByVal nStyle As MsgBoxStyle, ByVal sTitle As String) As MsgBoxResult
        Dim nResult As Integer
        RaiseEvent MessageBox(sMessage, CInt(nStyle), sTitle, nResult)
        Return CType(nResult, MsgBoxResult)
    End Function

End Class
