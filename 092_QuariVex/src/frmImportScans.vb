' Presents a checkable tree of symbol lists so the user can pick lists to import, then hands the
' accepted lists to whoever handles ImportLists. Initialize hosts a tree control taken from a
' ctlOmniScans wrapper, and checkbox events keep moLists in step with the checked nodes. On OK,
' ValidList reads each checked list's symbol count, asks before accepting lists over 500 symbols,
' stores accepted lists in maoLists and unchecks rejected ones. ImportLists is then raised, so a
' handler can read the result through SymbolLists before the form disposes itself. Each handler
' logs only exceptions that FilterNativeException accepts, with the native stack text appended.
Imports System.Windows.Forms
Imports ZenveLor
Imports VTVendorUtils110
Imports VTOmniVestAPI110

<ComClass("773FF17E-2AB9-41A1-BDCD-7CC19BDAF5AE", "A5EAA62A-DC20-402B-9071-08485BB160AA", "B7075E3E-2715-4D7A-9BF0-8D792A60FB26")> _
Partial Public Class frmImportScans
    Inherits frmBase

    ''' <summary>
    ''' The tree is borrowed from a ctlOmniScans wrapper. WithEvents lets its CheckBoxStateChange
    ''' keep moLists current.
    ''' </summary>
    Private WithEvents moCtlTreeView As ctlNSTreeview
    ''' <summary>
    ''' Holds the CSymbolList objects that are currently checked. Entries are added on check and
    ''' removed on uncheck, or when HandleInvalidLists rejects a list.
    ''' </summary>
    Private moLists As New ArrayList
    ''' <summary>
    ''' Holds the accepted lists that ValidList builds. It is Nothing before OK is pressed, and also
    ''' when no list was accepted.
    ''' </summary>
    Private maoLists() As CSymbolList
    ''' <summary>
    ''' Gates ShowForm. Initialize sets it False when the list manager or its folders are missing.
    ''' </summary>
    Private mbShow As Boolean

    Public Event ImportLists()

    Public Sub Initialize()

        ' Passed to FilterNativeException and appended to the logged stack as the native exception
        ' text.
        Dim sOldSource As String = System.String.Empty
        Try
            Dim oTreeView As New ctlOmniScans

            'Need to make sure we didn't come across a spot where there is no list of lists!
            If goSymbolListManager Is Nothing OrElse goSymbolListManager.Folders Is Nothing Then
                ' Clearing the flag keeps a later ShowForm call from showing an empty form.
                mbShow = False
                MsgBox("No Lists Exist!")
                Exit Sub
            End If

            ' The wrapper's tree control is reparented into this form's panel and fills it.
            moCtlTreeView = oTreeView.NSTreeviewCtrl
            moCtlTreeView.Parent = Me.PnlTreeView
            moCtlTreeView.Dock = System.Windows.Forms.DockStyle.Fill

            'Initialize the Symbol List Tree with the symbol lists
            oTreeView.InitializeSymbolLists()

            ' Only the wrapper's reference to the tree is cleared; the tree itself stays alive
            ' through moCtlTreeView and its panel parent.
            oTreeView.NSTreeviewCtrl = Nothing
            oTreeView = Nothing

            'UnCheck All Nodes
            Call moCtlTreeView.UnCheckAllNodes()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, False)
        End Try

    End Sub

    Public Sub ShowForm()

        Dim sOldSource As String = System.String.Empty
        Try
            ' The form is shown only when mbShow is True.
            If mbShow Then
                Me.Show()
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, False)
        End Try


    End Sub

    ''' <summary>
    ''' bOk reports whether any list was accepted: it is False when maoLists is Nothing, and the
    ''' caller gets Nothing back in that case.
    ''' </summary>
    Public Function SymbolLists(ByRef bOk As Boolean) As CSymbolList()
        Dim sOldSource As String = System.String.Empty
        Try

            If maoLists Is Nothing Then

                bOk = False
            Else
                bOk = True

            End If
            Return maoLists

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, False)
        End Try
    End Function

    Public Overloads Sub Dispose()
        Dim sOldSource As String = System.String.Empty
        Try
            ' Forwards to the disposing overload inside the same logging guard used by the other
            ' handlers.
            Call Dispose(True)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, False)
        End Try

    End Sub

    Protected Overrides Sub TranslateForm()

        ' Captions pass through ModLocalize.TL, so the accelerator ampersands are part of the
        ' translated keys.
        cmdOK.Text = ModLocalize.TL("&OK")
        cmdCancel.Text = ModLocalize.TL("&Cancel")

        Me.Text = ModLocalize.TL("Import OT Scans")

    End Sub

    Private Sub frmImportScans_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Dim sOldSource As String = System.String.Empty
        Try
            Me.Refresh()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors each checkbox change into moLists, so moLists always reflects what the user has
    ''' ticked.
    ''' </summary>
    Private Sub moCtlTreeView_CheckBoxStateChange(ByVal oSymbolList As CNSTreeNodeSymbolList) Handles moCtlTreeView.CheckBoxStateChange
        Dim sOldSource As String = System.String.Empty
        Try
            If oSymbolList.Checked Then
                moLists.Add(oSymbolList.SymbolList)
            Else
                ' ArrayList.Remove does nothing when the list is absent, so unchecking a list that
                ' was never added is harmless.
                moLists.Remove(oSymbolList.SymbolList)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sOldSource As String = System.String.Empty
        Try
            ' ValidList fills maoLists first, so ImportLists handlers can fetch the accepted lists
            ' through SymbolLists. The form is disposed afterwards in either case.
            If ValidList() Then
                RaiseEvent ImportLists()
            End If
            Call Dispose(True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sOldSource As String = System.String.Empty
        Try
            Call Dispose(True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sOldSource)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOldSource, True)
        End Try
    End Sub

    Private Function ValidList() As Boolean

        Dim i As Integer
        Dim oInvalidList As New ArrayList
        ' Resetting here means every OK press builds the accepted set from scratch rather than
        ' appending to an earlier result.
        maoLists = Nothing

        For i = 0 To moLists.Count - 1
            Dim oList As CSymbolList

            oList = moLists(i)

            Dim iNumOfSymbols As Integer

            ' Custom groups get their count from the groups manager by ListID; other lists report
            ' it through a ByRef argument.
            If oList.IsCustomGroup Then

                iNumOfSymbols = goGroupsManager.Groups(oList.ListID).GetNumSymbols()
            Else

                oList.GetNumOfSymbols(iNumOfSymbols)
            End If

            ' Lists with zero symbols are skipped silently: they are neither accepted nor reported
            ' as invalid.
            If iNumOfSymbols > 0 Then
                'if > 500 -- disp msg to user and give them chance to cancel out.
                If iNumOfSymbols > 500 Then
                    Dim bRet As Microsoft.VisualBasic.MsgBoxResult
                    ' The prompt only appears above 500, so a list of exactly 500 symbols is
                    ' accepted without asking. Answering No marks the list invalid.
                    bRet = MsgBox("You are attempting to import a list of 500 or more symbols. This may impact the performance of VelmeVik. Are you sure you want to do this?", MsgBoxStyle.YesNo, "List Over 500 symbols")
                    If bRet = Microsoft.VisualBasic.MsgBoxResult.No Then
                        oInvalidList.Add(oList.ListName)
                    ElseIf bRet = Microsoft.VisualBasic.MsgBoxResult.Yes Then
                        call AddListIntoValidListCollection(oList, oInvalidList)
                    End If
                Else
                    AddListIntoValidListCollection(oList, oInvalidList)
                End If
            End If

        Next

        HandleInvalidLists(oInvalidList)

        Return True

    End Function

    Private Sub AddListIntoValidListCollection(ByVal oList As CSymbolList, ByRef oInvalidList As ArrayList)
        ' The dotted name is written into VTGroupName and then read back. The list is accepted
        ' only if the property kept that exact value; otherwise it is reported as invalid.
        Dim sListName As String = FormListName(oList)

        oList.VTGroupName = sListName

        If oList.VTGroupName = sListName Then

            If maoLists Is Nothing Then
                ReDim maoLists(0)
            Else
                ' The array grows by one slot before the new list is stored in the last slot. For
                ' example, Length 2 becomes ReDim (2), which gives Length 3, and the list lands at
                ' index 2.
                ReDim Preserve maoLists(maoLists.Length)
            End If
            maoLists(maoLists.Length - 1) = oList
        Else
            oInvalidList.Add(oList.ListName)
        End If
    End Sub

    ''' <summary>
    ''' Walks from the list up through its parents until reaching a list whose ParentListID equals
    ''' its own ListID, and that root is examined too. Only ancestors whose name matches the list's
    ''' own name (ignoring case) are prepended. For example, "Tech" under a parent named "Tech"
    ''' under root "All" yields "Tech.Tech".
    ''' </summary>
    Private Function FormListName(ByVal oList As CSymbolList) As String
        Dim oParentList As CSymbolList
        Dim sListName As String = oList.ListName

        oParentList = oList

        Do While oParentList.ParentListID <> oParentList.ListID

            Dim oTmp As CSymbolList = goSymbolListManager.FindListByID(Nothing, oParentList.ParentListID)

            If StrComp(oTmp.ListName, oList.ListName, CompareMethod.Text) = 0 Then
                sListName = oTmp.ListName + "." + sListName
            End If

            oParentList = oTmp

        Loop

        Return sListName
    End Function

    Private Sub HandleInvalidLists(ByVal oInvalidList As ArrayList)

        Dim i As Integer
        Dim sListName As String
        Dim sInvalidListNames As String = ""

        For i = 0 To oInvalidList.Count - 1
            sListName = CStr(oInvalidList(i))

            ' Each rejected name unchecks one tree node; the names gathered into sInvalidListNames
            ' are not shown to the user here.
            UnCheckInvalidList(sListName, moCtlTreeView.tvTreeView.Nodes)
            sInvalidListNames = sInvalidListNames & sListName & ", "
        Next

        ' Refreshes the tree's symbol count after the rejected lists have been unchecked.
        moCtlTreeView.RefreshSymbolCount(True)

    End Sub

    ''' <summary>
    ''' Searches depth first, with children before the node itself, and stops at the first match. If
    ''' two lists share a name, the first one found in this order is the one unchecked.
    ''' </summary>
    Private Function UnCheckInvalidList(ByVal sListName As String, ByVal oNodes As TreeNodeCollection) As Boolean
        Dim oNode As TreeNode

        If Not (oNodes Is Nothing) Then

            For Each oNode In oNodes

                If UnCheckInvalidList(sListName, oNode.Nodes) Then
                    Return True
                Else

                    If TypeOf oNode Is CNSTreeNodeSymbolList Then
                        Dim oSymbolNode As CNSTreeNodeSymbolList

                        oSymbolNode = CType(oNode, CNSTreeNodeSymbolList)

                        ' On a match, the node is unchecked both on the node and through the
                        ' control, and its list is removed from moLists.
                        If StrComp(oSymbolNode.SymbolList.ListName, sListName, CompareMethod.Text) = 0 Then
                            oSymbolNode.CheckBoxState = enuCheckBoxState.enuUnchecked
                            moCtlTreeView.SetTreeNodeState(oSymbolNode, enuCheckBoxState.enuUnchecked)
                            moLists.Remove(oSymbolNode.SymbolList)
                            Return True
                        End If
                    End If
                End If
            Next oNode

        End If

        Return False

    End Function
End Class
