' Shows the numeric fundamental fields from goFundamentalScans as a selectable list and reports
' the chosen field with a display scale. LoadFundamentalFields fills the visible items and the
' key-sorted mcolFields together. It runs again whenever goFundamentalScans raises
' FundamentalFieldsChanged, once Initialize has subscribed. Selection changes raise
' FundamentalFieldChanged unless mbSuspendFieldChangeEvent is set, which the reload and
' programmatic selection use to stay silent. GetScale recomputes the multiplier and precision of
' the selected field on every read.
Option Strict On
Option Explicit On
Imports VTOmniVestAPI110

Partial Public Class ctlFundamentalFieldCombo

    Public Event FundamentalFieldChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Keyed by the displayed text, the field name plus its scale suffix; SelectedField and
    ''' SetSelectedField treat a position here as the same field as that position in Items.
    ''' </summary>
    Private mcolFields As SortedList
    ''' <summary>
    ''' While True, SelectedIndexChanged does not forward the change as FundamentalFieldChanged.
    ''' </summary>
    Private mbSuspendFieldChangeEvent As Boolean
    Private mnSelectedFieldMultiplier As Integer
    Private mnSelectedFieldPrecision As Integer

    Public ReadOnly Property SelectedField() As TypeOmniField
        Get
            Const sPROC As String = "ctlFundamentalFieldCombo.SelectedField()"
            Dim sCallStack As String = String.Empty

            Try
                Return CType(mcolFields.GetByIndex(SelectedIndex), TypeOmniField)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SelectedFieldMultiplier() As Integer
        Get
            Const sPROC As String = "ctlFundamentalFieldCombo.SelectedFieldMultiplier()"
            Dim sCallStack As String = String.Empty

            Try
                ' Recomputed from the current selection on each read rather than cached when the
                ' selection changes.
                SetFieldProperties()
                Return mnSelectedFieldMultiplier
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SelectedFieldPrecision() As Integer
        Get
            Const sPROC As String = "ctlFundamentalFieldCombo.SelectedFieldPrecision()"
            Dim sCallStack As String = String.Empty

            Try
                SetFieldProperties()
                Return mnSelectedFieldPrecision
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
            End Try
        End Get
    End Property

    Public Sub Initialize()
        Const sPROC As String = "ctlFundamentalFieldCombo.Initialize"
        Dim sCallStack As String = String.Empty

        Try
            LoadFundamentalFields()
            ' Later changes to the field set repopulate the list through this same method.
            AddHandler goFundamentalScans.FundamentalFieldsChanged, AddressOf LoadFundamentalFields

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    Private Sub ctlFundamentalFieldCombo_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If goFundamentalScans IsNot Nothing Then
            ' Detaches the handler so goFundamentalScans no longer calls into a disposed control.
            RemoveHandler goFundamentalScans.FundamentalFieldsChanged, AddressOf LoadFundamentalFields
        End If
    End Sub

    Private Sub LoadFundamentalFields()
        Const sPROC As String = "ctlFundamentalFieldCombo.LoadFundamentalFields()"
        Dim sCallStack As String = String.Empty

        Dim aoFields() As TypeOmniField = Nothing
        Dim nMultiplier As Integer
        Dim nPrecision As Integer

        Try
            ' Silences the change event while items are cleared and SelectedIndex is reset; the
            ' Finally restores it even on error.
            mbSuspendFieldChangeEvent = True
            ' When GetFields returns no fields, the existing items and mcolFields are left as they
            ' were.
            If goFundamentalScans.GetFields(aoFields) > 0 Then
                mcolFields.Clear()
                Items.Clear()

                Dim sScale As String
                For Each oField As TypeOmniField In aoFields
                    ' Only numeric fields with a display type are listed; the scale suffix becomes
                    ' part of the key, so a field with decMax above 1,000,000 shows as its name
                    ' followed by " (millions)".
                    If oField.IsNumeric AndAlso oField.nDisplayType <> TypeOmniField.enuFieldDisplayType.enuNone Then
                        sScale = GetScale(nMultiplier, nPrecision, oField.decMin, oField.decMax)
                        Items.Add(oField.sName & sScale)
                        ' SortedList.Add throws on a duplicate key, so if two fields produce the
                        ' same display text the load stops at that point.
                        mcolFields.Add(oField.sName & sScale, oField)
                    End If
                Next
                If Items.Count > 0 Then SelectedIndex = 0
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        Finally
            mbSuspendFieldChangeEvent = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets nMultiplier and nPrecision by reference from decMaxValue and returns the suffix for the
    ''' display text. Above 1,000,000 gives multiplier 1,000,000 and " (millions)", below 5 gives
    ''' precision 4, and other values keep multiplier 1 and precision 3. For example, 3.5 gives
    ''' precision 4, while exactly 1,000,000 falls to Case Else with multiplier 1.
    ''' </summary>
    Private Function GetScale(ByRef nMultiplier As Integer, ByRef nPrecision As Integer, ByVal decMinValue As Decimal, ByVal decMaxValue As Decimal) As String
        nPrecision = 3
        nMultiplier = 1
        ' Cases are tested in order, so a value below 5 takes precision 4 before the below-1000
        ' case is reached.
        Select Case decMaxValue
            Case Is > 1000000
                nMultiplier = 1000000
                If decMinValue < 1000000 Then
                    nPrecision = 3
                End If
                Return " (millions)"
            Case Is < 5
                nPrecision = 4
                Return ""
            Case Is < 1000
                nPrecision = 3
                Return ""
            Case Else
                Return ""
        End Select
    End Function

    Public Function SetSelectedField(ByVal sFieldAbbreviation As String, ByVal bFireChangedEvent As Boolean) As Boolean
        Const sPROC As String = "ctlFundamentalFieldCombo.SetSelectedField"
        Dim sCallStack As String = String.Empty

        Try
            For i As Integer = 0 To mcolFields.Count - 1
                ' The first field whose abbreviation matches wins; its position in mcolFields is
                ' used as the item position.
                If CType(mcolFields.GetByIndex(i), TypeOmniField).sAbbreviation = sFieldAbbreviation Then
                    ChangeSelectedIndex(i, bFireChangedEvent)
                    Return True
                End If
            Next

            ' Also returned when the list is empty.
            Return False

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Function

    Public Sub ChangeSelectedIndex(ByVal index As Integer, ByVal bFireChangedEvent As Boolean)
        Const sPROC As String = "ctlFundamentalFieldCombo.ChangeSelectedIndex"
        Dim sCallStack As String = String.Empty

        Try
            ' Only the upper bound is checked; the event fires only when bFireChangedEvent is
            ' True, with this control as sender.
            If index < Items.Count Then
                mbSuspendFieldChangeEvent = True
                SelectedIndex = index
                mbSuspendFieldChangeEvent = False

                If bFireChangedEvent Then RaiseEvent FundamentalFieldChanged(Me, New EventArgs)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, False)
        End Try
    End Sub

    Private Sub ctlFundamentalFieldCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged
        Const sPROC As String = "ctlFundamentalFieldCombo.SelectedIndexChanged"
        Dim sCallStack As String = String.Empty

        Try
            ' Changes made by the user are forwarded with the original sender and arguments.
            If mbSuspendFieldChangeEvent = False Then
                RaiseEvent FundamentalFieldChanged(sender, e)
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)
        End Try
    End Sub

    Private Sub SetFieldProperties()
        ' Writes straight into the fields that the SelectedField properties return, and discards
        ' the suffix.
        GetScale(mnSelectedFieldMultiplier, mnSelectedFieldPrecision, SelectedField.decMin, SelectedField.decMax)
    End Sub
End Class
