' Lets the user set how the selected symbol list is sorted: the sort order, the number of top
' members, and a sort formula or fundamental field. Changes to the order or top-member count take
' effect immediately: the list property is set, UpdateOmniScript is called and, when gbServerScans
' is False, the list is saved and ListRecalculated is raised. A new sort criterion is applied only
' through the Apply button, which calls ApplySort. Every handler returns early while
' mbProgrammatic is set or no list is selected.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelnoMex.modUtility
Imports QuariVex.modPrilaVikMain
Imports QuariVex.modPrilaVik
Imports VTWeb110.modVTWebMain
Imports VTNDSServices110
Imports VTNDSServices110.VTWebManager
Imports ZenveLor.modOTError
Imports VTVBA110
Imports VTEditor110
Imports ZenveLor

Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

    ''' <summary>
    ''' Event signatures raised by this control.
    ''' </summary>
    Public Delegate Sub BeforeAddListEventHandler()
    Public Delegate Sub BeforeDeleteListEventHandler()
    Public Delegate Sub CopySymbolsToListEventHandler(ByVal sSourceListID As String, ByVal sDestListID As String)
    Public Delegate Sub EditListEventHandler(ByVal sListID As String)
    Public Delegate Sub FolderAddedEventHandler(ByVal sFolderID As String)
    Public Delegate Sub FolderDeletedEventHandler(ByVal sFolderID As String)
    Public Delegate Sub FolderRenamedEventHandler(ByVal sFolderID As String)
    Public Delegate Sub ListAddedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListCheckStateChangedEventHandler(ByVal sListID As String, ByVal bChecked As Boolean)
    Public Delegate Sub ListDeletedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListRecalculatedEventHandler(ByVal sListID As String)
    ''' <summary>
    ''' bErrors is ByRef so the handler can report compile errors back to the code that raised the
    ''' event.
    ''' </summary>
    Public Delegate Sub ListRecompileEventHandler(ByVal sListID As String, ByRef bErrors As Boolean)
    Public Delegate Sub ListRenamedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListSelectedEventHandler(ByVal sListID As String)
    Public Delegate Sub ListUpdateFrequencyChangedEventHandler(ByVal sListID As String)
    ''' <summary>
    ''' nResult is ByRef so the handler can return the chosen button to the code that raised the
    ''' event.
    ''' </summary>
    Public Delegate Sub MessageBoxEventHandler(ByVal sMessage As String, ByVal nButtons As Integer, ByVal sTitle As String, ByRef nResult As Integer)
    Public Delegate Sub ReOpenDatabaseObjectsEventHandler()
    Public Delegate Sub ReleaseDatabaseObjectsEventHandler()
    Public Delegate Sub RestoreListsEventHandler()
    Public Delegate Sub StaticSymbolAddedEventHandler(ByVal sListID As String, ByVal sStaticSymbol As String)
    Public Delegate Sub StaticSymbolDeletedEventHandler(ByVal sListID As String, ByVal sStaticSymbol As String)
    Public Delegate Sub UpdateSymbolCountEventHandler(ByVal sListID As String)

    Private Sub lblEditorSize_Resize(sender As Object, e As EventArgs) Handles lblEditorSize.Resize

Dim sStack As String = String.Empty

    Try
        ' Keeps the sort-criteria editor matched to the label's size whenever the label resizes.
        Call Me.ResizeEditorControl(Me.txtSortCriteria, Me.lblEditorSize)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
    End Try

    End Sub


    Private Sub cmbSortOrder_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSortOrder.SelectedIndexChanged

Dim sStack As String = String.Empty

    Try
        ' mbProgrammatic marks changes made by code, so those are not written back to the list.
        If mbProgrammatic Then Exit Sub

        'If there is no selected list, then return.
        If Me.SelectedList Is Nothing Then
            Exit Sub
        End If

        'Save/apply the changes.
        Me.SelectedList.SortOrder = TIIf(cmbSortOrder.SelectedIndex = 0, "ASC", "DESC")
        Call goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)
        ' With server scans, only the script update above is made. Nothing is saved locally and no
        ' recalculation event is raised.
        If gbServerScans = False Then
            Call SaveScanSortValues(Me.SelectedList)

            RaiseEvent ListRecalculated(Me.SelectedList.ListID)
        End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
    End Try
End Sub


    Private Sub numTopMembers_ValueChanged(sender As Object, e As EventArgs) Handles numTopMembers.ValueChanged

Dim sStack As String = String.Empty

    Try
        If mbProgrammatic Then Exit Sub

        'If there is no selected list, then return.
        If Me.SelectedList Is Nothing Then
            Exit Sub
        End If

        'Save/apply the changes.
        Me.SelectedList.TopSymbolsCount = numTopMembers.Value
        Call goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)
        If gbServerScans = False Then
            Call SaveScanSortValues(Me.SelectedList)

            RaiseEvent ListRecalculated(Me.SelectedList.ListID)
        End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
    End Try
End Sub

    Private Sub cmdApplySort_Click(sender As Object, e As EventArgs) Handles cmdApplySort.Click

Dim sStack As String = String.Empty

    Try
        Call ApplySort(True)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, True)
    End Try

    End Sub

    ''' <summary>
    ''' Applies the editor's criterion, the order and the top-member count to the selected list.
    ''' With bForce False, it does nothing when all three already match.
    ''' </summary>
    Private Sub ApplySort(bForce As Boolean)

    Dim nTopMembers As Integer
    Dim bErrors As Boolean

    If Me.SelectedList Is Nothing Then
        Exit Sub
    End If

    With Me.SelectedList
        ' Static lists and OmniVest lists take no sort settings, so they are left untouched.
        If .IsStatic Then
            Exit Sub
        End If
        If .ListType = IOmniScansList.enuListType.enuOmniVest Then
            Exit Sub
        End If

    Dim sSortOrder As String
    Dim sSortCriteria As String
    Dim sFieldName As String
    Dim sReference As String

    'Get the sort criteria.
    If IsFundamentalField(Me.txtSortCriteria.Text, sFieldName, sReference) Then
        sSortCriteria = sFieldName
    Else
        sSortCriteria = Me.txtSortCriteria.Text
    End If

    'Get the sort order.
    sSortOrder = TIIf(cmbSortOrder.SelectedIndex = 0, "ASC", "DESC")
        'Get the number of '# of Top Members' to apply.
        nTopMembers = numTopMembers.Value
        If Not bForce Then
            If .SortCriteria IsNot Nothing Then
                ' The comparisons ignore case. For example, a stored RuleText of "close" and a
                ' typed "CLOSE" with the same order and the same count exits without recompiling.
                If String.Compare(.SortCriteria.RuleText, sSortCriteria, True) = 0 AndAlso String.Compare(.SortOrder, sSortOrder, True) = 0 AndAlso .TopSymbolsCount = nTopMembers Then
                    Exit Sub
                End If
            End If
        End If

        'Set the sort properties.
        If IsFundamentalField(Me.txtSortCriteria.Text, sFieldName, sReference) Then
            Call AddFundamentalSortCriteria(sFieldName, sReference)
        Else
            ' Any text that is not a fundamental field is stored as a technical-formula rule,
            ' using the editor text as typed.
            .SortCriteria = New CCriteriaRule(Me.txtSortCriteria.Text, "", enuCriteriaRuleType.enuTechnicalFormula)
        End If
        .SortOrder = sSortOrder
        .TopSymbolsCount = nTopMembers

        'Save the information.
        Call goSymbolListManager.UpdateOmniScript(Me.SelectedList, False)
        ' Passing True makes SortCriteriaRuleUpdated return whether the rule had compile errors.
        bErrors = SortCriteriaRuleUpdated(.SortCriteria, True)
        If bErrors Then
            Call NSMsgBox("The sort criteria failed to compile.", vbExclamation, "OmniScan Formula Builder")
        End If

End With

    End Sub

    Private Sub SaveScanSortValues(oList As CSymbolList)
        'This function saves the scan sort values
        On Error GoTo SaveScanSortValuesErr

        ' Val parses the leading numeric part of ListID, so an ID of "-1" takes this early exit.
        If CInt(Val(oList.ListID)) = -1 Then
            Exit Sub
        End If

        Exit Sub
' Errors are logged and not rethrown, so a failed save never reaches the calling event handler.
SaveScanSortValuesErr:
        LogError(Err.GetException(), Err.Number, Err.Description, True)
        Exit Sub

    End Sub

End Class
