' Provides a COM-visible Windows Forms combo box that lists periods, each a periodicity plus a
' compression, and lets callers read and set the selection as those values rather than as text.
' Periods live in a sorted collection keyed by the period objects themselves. The visible strings
' are rebuilt from that collection using either the long or the short description, depending on
' Short, and the selection is mapped back by matching the selected string against each stored
' period. ResetCollection is the only place the collection is created, so it must run before any
' add or lookup. Base click and selection events are raised again as shadowed events carrying the
' period, and Enter in editable mode turns typed text into a period.
#If Not TWS_ONLY Then
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

<ComClass("C4E3F4A7-C652-41DC-B5A4-5DD01F9392E0", "45E55CA2-A696-4D0A-AA74-C64AEF50979E", "39C74376-76F9-4ADF-AFA9-D5971810FD5B")> _
Public Class ctlCmbPC
    Inherits ComboBox

#Region "Declarations"

#End Region

#Region "Public Members"

    'preventing ctlcmbpc from being both editable and EOD = True
    Public Event EODChanging(ByRef bEOD As Boolean)
    ''' <summary>
    ''' Each Changing event passes the proposed value ByRef, so a handler can veto by setting it
    ''' back to the current value. The setter compares again after raising and skips both the
    ''' assignment and the Changed event when vetoed.
    ''' </summary>
    Public Event EODChanged()
    Public Event ShortChanging(ByRef bShort As Boolean)
    Public Event ShortChanged()
    Public Event EditableChanging(ByRef bEditable As Boolean)
    Public Event EditableChanged()
    Public Event ShowAllChanging(ByRef bShowAll As Boolean)
    Public Event ShowAllChanged()

    ''' <summary>
    ''' Shadows the base events with the same names so subscribers to this control receive the
    ''' selected periodicity and compression instead of plain EventArgs. The base events are still
    ''' handled internally through Handles MyBase.
    ''' </summary>
    Public Shadows Event Click(ByVal Sender As Object, ByVal e As ClickEventArgs)
    Public Shadows Event SelectedIndexChanged(ByVal Sender As Object, ByVal e As ClickEventArgs)

    <System.Runtime.InteropServices.ProgId("ClickEventArgs_NET.ClickEventArgs")> _
    Partial Public NotInheritable Class ClickEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' Filled from the period parsed out of the selected item text before the event is raised.
        ''' </summary>
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
    End Class
#End Region

#Region "Private Members"
    ''' <summary>
    ''' Keyed by CPeriod with the period as its own value, and ordered by the CPeriod passed to its
    ''' constructor in ResetCollection. It is only assigned there, so it is Nothing until that call.
    ''' </summary>
    Dim mcolPeriods As SortedList
    ''' <summary>
    ''' Chooses whether items show ShortDescription or Description. Both the item list and the
    ''' selected-item matching depend on it, so change it only through the Short setter, which
    ''' rebuilds the items.
    ''' </summary>
    Dim mbShort As Boolean
    ''' <summary>
    ''' Read only by Init: when set, every stored period is listed, not just those marked Analyze.
    ''' </summary>
    Dim mbShowAll As Boolean
    ''' <summary>
    ''' Mirrors DropDownStyle: True means DropDown (typing allowed), False means DropDownList.
    ''' OnKeyDown and OnKeyPress use it to block editing keys.
    ''' </summary>
    Dim mbEditable As Boolean
    ''' <summary>
    ''' In the shown code, only checked when Enter is pressed, to reject intraday periodicities.
    ''' </summary>
    Dim mbEOD As Boolean
#End Region

#Region "Properties"
    Public Property EOD() As Boolean
        Get
            Dim sSource As String = String.Empty

            ' The catch runs only when FilterNativeException accepts the exception. The getter
            ' then returns the default False after logging, and the collected sSource text is
            ' appended to the logged stack.
            Try
                EOD = mbEOD
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal bNewValue As Boolean)
            If mbEOD <> bNewValue Then
                RaiseEvent EODChanging(bNewValue)
                If mbEOD <> bNewValue Then
                    mbEOD = bNewValue

                    RaiseEvent EODChanged()
                End If
            End If
        End Set
    End Property

    Public Property [Short]() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try
                [Short] = mbShort
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal bNewValue As Boolean)
            Dim oSelectedPC As CPeriod

            If mbShort <> bNewValue Then
                RaiseEvent ShortChanging(bNewValue)
                If mbShort <> bNewValue Then
                    ' The current selection must be captured before mbShort flips.
                    ' GetSelectedPeriod compares SelectedItem with the description form chosen by
                    ' mbShort, so after the flip it would no longer find the old long or short
                    ' string.
                    oSelectedPC = GetSelectedPeriod
                    mbShort = bNewValue

                    ' Rebuilds every item string in the new form and reselects the period saved
                    ' above.
                    ReloadPeriods(oSelectedPC)
                    RaiseEvent ShortChanged()
                End If
            End If
        End Set
    End Property
    Public Property ShowAll() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try
                ShowAll = mbShowAll
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal bNewValue As Boolean)
            Dim oSelectedPC As CPeriod

            If mbShowAll <> bNewValue Then
                RaiseEvent ShowAllChanging(bNewValue)
                If mbShowAll <> bNewValue Then
                    ' Captured before the flag changes and reselected after the reload.
                    ' ReloadPeriods lists every stored period regardless of ShowAll; the flag only
                    ' filters in Init.
                    oSelectedPC = GetSelectedPeriod
                    mbShowAll = bNewValue

                    ReloadPeriods(oSelectedPC)
                    RaiseEvent ShowAllChanged()
                End If
            End If
        End Set
    End Property
    Public Property Editable() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try
                Editable = mbEditable
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal bNewValue As Boolean)

            If mbEditable <> bNewValue Then
                RaiseEvent EditableChanging(bNewValue)
                If mbEditable <> bNewValue Then
                    mbEditable = bNewValue

                    ' Changing DropDownStyle re-enters OnDropDownStyleChanged, which sets Editable
                    ' to the value just stored. Because mbEditable already matches, that nested
                    ' call does nothing and raises no second event.
                    If mbEditable Then
                        DropDownStyle = ComboBoxStyle.DropDown
                    Else
                        DropDownStyle = ComboBoxStyle.DropDownList
                    End If

                    RaiseEvent EditableChanged()
                End If
            End If
        End Set
    End Property
    Private Sub ctlCmbPC_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        Dim sSource As String = String.Empty
        Try
            ' Whenever the width is positive, assigns the current width back through the Width
            ' setter on each resize.
            If Width > 0 Then Width = Width
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub
    Public ReadOnly Property Description() As String
        Get
            Dim sSource As String = String.Empty
            Try
                ' SelectedItem is an Object holding the displayed string, converted implicitly.
                ' With no selection the result is Nothing.
                Description = SelectedItem
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overloads Sub Add(ByVal oPeriod As CPeriod, ByVal bAnalyze As Boolean)
        Dim sSource As String = String.Empty

        Try
            ' Sets the flag on the passed instance. If an equal period is already stored, the
            ' stored entry is kept and its Analyze flag is unchanged, unless it is this same
            ' instance.
            oPeriod.Analyze = bAnalyze
            Add(oPeriod)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overloads Sub Add(ByVal oPeriod As CPeriod)
        Dim sSource As String = String.Empty

        Try
            If PeriodExists(oPeriod) = False Then
                ' The period is both key and value, so the stored object can later be fetched by
                ' looking up an equal period.
                mcolPeriods.Add(oPeriod, oPeriod)
            End If

            ' The argument is evaluated before ReloadPeriods clears Items, so the current
            ' selection survives the rebuild whenever its string is still listed.
            ReloadPeriods(GetSelectedPeriod)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overloads Function PeriodExists(ByVal oPeriod As CPeriod) As Boolean
        Dim sSource As String = String.Empty

        Try
            ' Equality is decided by the collection's comparer, not by reference. A freshly built
            ' CPeriod with the same values therefore counts as present.
            PeriodExists = mcolPeriods.ContainsKey(oPeriod)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    Public Overloads Function PeriodExists(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim sSource As String = String.Empty

        Try
            ' Builds a temporary period only to use as a lookup key.
            PeriodExists = PeriodExists(New CPeriod(nPeriodicity, nCompression))
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    Public ReadOnly Property Period() As CPeriod
        Get
            Dim sSource As String = String.Empty

            Try
                ' Nothing when no item is selected or the selected text matches no stored period.
                Period = GetSelectedPeriod
            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sSource As String = String.Empty

            Try
                Dim oPeriod As CPeriod

                oPeriod = GetSelectedPeriod

                If oPeriod Is Nothing Then
                    ' No selection yields enuPeriodInvalid rather than Nothing, so callers can
                    ' test the value directly.
                    Periodicity = enuPeriodicity.enuPeriodInvalid
                    Exit Property
                End If

                Periodicity = oPeriod.Periodicity

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Compression() As Short
        Get
            Dim sSource As String = String.Empty

            Try
                Dim oPeriod As CPeriod

                oPeriod = GetSelectedPeriod

                If oPeriod Is Nothing Then
                    ' Zero means nothing is selected.
                    Compression = 0
                    Exit Property
                End If

                Compression = oPeriod.Compression

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public Overloads Sub SetPeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sSource As String = String.Empty

        Try
            SetPeriod(New CPeriod(nPeriodicity, nCompression))
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overloads Sub SetPeriod(ByVal oPeriod As CPeriod)
        Dim sSource As String = String.Empty

        Try
            Dim nIndex As Integer

            ' Looks up the display string in the form currently shown. If it is not in Items (for
            ' example, a period that Init filtered out), nIndex is -1 and the selection is left as
            ' it was.
            If [Short] Then
                nIndex = Items.IndexOf(oPeriod.ShortDescription)
            Else
                nIndex = Items.IndexOf(oPeriod.Description)
            End If

            If nIndex >= 0 Then
                ' Setting SelectedIndex fires the base SelectedIndexChanged, which raises this
                ' control's SelectedIndexChanged with the period.
                SelectedIndex = nIndex
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Has no handler of its own, so exceptions reach the calling method's catch. Lists all stored
    ''' periods in the collection's sorted order, ignoring ShowAll and Analyze, then reselects
    ''' oPeriod if it is given and still listed.
    ''' </summary>
    Private Sub ReloadPeriods(ByVal oPeriod As CPeriod)
        Dim oListItem As CPeriod

        Items.Clear()
        With mcolPeriods
            For Each oListItem In .Values
                If mbShort Then
                    Items.Add(oListItem.ShortDescription)
                Else
                    Items.Add(oListItem.Description)
                End If
            Next
        End With

        If (oPeriod Is Nothing) = False Then
            SetPeriod(oPeriod)
        End If
    End Sub
    ''' <summary>
    ''' Linear scan in sorted order that returns the first stored period whose description, in the
    ''' current long or short form, equals the selected text. If two periods share a description,
    ''' the earlier one wins.
    ''' </summary>
    Private Function GetSelectedPeriod() As CPeriod
        Dim oListItem As CPeriod

        For Each oListItem In mcolPeriods.Values
            If mbShort Then
                If oListItem.ShortDescription = CType(SelectedItem, String) Then
                    GetSelectedPeriod = oListItem
                    Exit Function
                End If
            Else
                If oListItem.Description = CType(SelectedItem, String) Then
                    GetSelectedPeriod = oListItem
                    Exit Function
                End If
            End If
        Next

        GetSelectedPeriod = Nothing
    End Function
    Public Sub ResetCollection()
        Dim sSource As String = String.Empty

        Try
            ' Replaces the collection instead of clearing it, so any SortedList previously
            ' obtained elsewhere is unaffected. Both the stored periods and the displayed items
            ' are discarded.
            mcolPeriods = New SortedList(New CPeriod)
            Items.Clear()
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike Add, this does not touch Items. Periods added this way stay invisible until Init or a
    ''' later reload lists them.
    ''' </summary>
    Public Sub AddPeriodicityCompression(ByVal oPeriod As CPeriod)
        Dim sSource As String = String.Empty

        Try
            If PeriodExists(oPeriod) = False Then
                mcolPeriods.Add(oPeriod, oPeriod)
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overloads Sub AddALLPCs(ByVal colPeriods As SortedList)
        Dim sSource As String = String.Empty
        Dim oListItem As CPeriod

        Try
            ' Iterates only the values of the given list; its keys are ignored. Duplicates are
            ' dropped by AddPeriodicityCompression.
            For Each oListItem In colPeriods.Values
                AddPeriodicityCompression(oListItem)
            Next
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overloads Sub AddALLPCs(ByVal aoPeriods() As CPeriod)
        Dim sSource As String = String.Empty

        Try
            Dim oListItem As CPeriod

            For Each oListItem In aoPeriods
                AddPeriodicityCompression(oListItem)
            Next
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Appends items without clearing and skips strings already present, so calling it twice lists
    ''' nothing twice. A period is listed when ShowAll is on or the period is marked Analyze.
    ''' </summary>
    Public Overloads Sub Init(ByVal nSelectPeriodicity As enuPeriodicity, ByVal nSelectCompression As Integer)
        Dim sSource As String = String.Empty

        Try
            Dim oListItem As CPeriod
            Dim sDesc As String
            Dim nIndex As Integer

            For Each oListItem In mcolPeriods.Values
                If mbShowAll Or oListItem.Analyze Then
                    ' IIf evaluates both descriptions every time and returns Object, which is
                    ' converted to String here.
                    sDesc = IIf(mbShort, oListItem.ShortDescription, oListItem.Description)
                    If Items.Count > 0 AndAlso Items.Contains(sDesc) Then
                        nIndex = Items.IndexOf(sDesc)
                    Else
                        nIndex = Items.Add(sDesc)
                    End If
                    ' Integer nSelectCompression is compared with the Short compression after
                    ' widening. If several entries match, the last one listed wins.
                    If oListItem.Periodicity = nSelectPeriodicity AndAlso oListItem.Compression = nSelectCompression Then
                        MyBase.SelectedIndex = nIndex
                    End If
                End If
            Next

            If Items.Count > 0 Then
                ' Falls back to the first item only when nothing is selected, so an earlier
                ' selection is kept if no period matched. An empty list leaves SelectedIndex at
                ' -1.
                If MyBase.SelectedIndex = -1 Then MyBase.SelectedIndex = 0
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sSource As String = String.Empty

        Try
            Dim oProposedPC As CPeriod

            oProposedPC = New CPeriod(nPeriodicity, nCompression)

            If mcolPeriods.ContainsKey(oProposedPC) Then
                ' Fetches the stored instance so its descriptions, not the temporary key's, are
                ' used for the match. Periods not already stored are ignored.
                oProposedPC = CType(mcolPeriods(oProposedPC), CPeriod)

                If mbShort Then
                    SelectedItem = oProposedPC.ShortDescription
                Else
                    SelectedItem = oProposedPC.Description
                End If
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Private Sub ctlCmbPC_Click(sender As Object, e As EventArgs) Handles MyBase.Click
        Dim sSource As String = String.Empty

        Try

            ' The period is rebuilt from the selected text through the Description or
            ' ShortDescription setter. Periodicity and Compression are then read back from it
            ' rather than from the stored collection.
            Dim oPeriod As New CPeriod

            If mbShort Then
                oPeriod.ShortDescription = CType(Me.SelectedItem, String)
            Else
                oPeriod.Description = CType(Me.SelectedItem, String)
            End If

            If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then Exit Sub
            If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then Exit Sub
            ' Text that yields an invalid periodicity or a compression of zero or less raises no
            ' Click.
            If oPeriod.Compression <= 0 Then Exit Sub

            RaiseEvent Click(Me, New ClickEventArgs(oPeriod.Periodicity, oPeriod.Compression))

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub
    Private Sub ctlCmbPC_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MyBase.SelectedIndexChanged
        Dim sSource As String = String.Empty

        Try

            Dim oPeriod As New CPeriod

            If mbShort Then
                oPeriod.ShortDescription = CType(Me.SelectedItem, String)
            Else
                oPeriod.Description = CType(Me.SelectedItem, String)
            End If

            If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then Exit Sub
            If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then Exit Sub
            ' Same checks as the click handler: only a selection that yields a valid periodicity
            ' and a positive compression raises the shadowed event.
            If oPeriod.Compression <= 0 Then Exit Sub

            RaiseEvent SelectedIndexChanged(Me, New ClickEventArgs(oPeriod.Periodicity, oPeriod.Compression))

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub
    Protected Overrides Sub OnDropDownStyleChanged(ByVal e As EventArgs)
        Dim sSource As String = String.Empty

        Try
            MyBase.OnDropDownStyleChanged(e)

            ' Keeps mbEditable in step with a style set directly. Simple is not allowed and is
            ' turned into DropDown; that assignment re-enters this method, which then sets
            ' Editable to True.
            Select Case DropDownStyle
                Case ComboBoxStyle.DropDown
                    Editable = True

                Case ComboBoxStyle.DropDownList
                    Editable = False

                Case ComboBoxStyle.Simple
                    DropDownStyle = ComboBoxStyle.DropDown

            End Select

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim sSource As String = String.Empty

        Try
            Dim nKeyCode As Short

            nKeyCode = e.KeyCode

            ' In non-editable mode, Delete and Backspace are swallowed so they cannot clear or
            ' alter the text. Other keys still reach the base handler.
            If mbEditable = False AndAlso (nKeyCode = System.Windows.Forms.Keys.Delete Or nKeyCode = System.Windows.Forms.Keys.Back) Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If

            MyBase.OnKeyDown(e)
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub
    Public Sub SetControlSize(ByVal oControl As Control)
        Dim sSource As String = String.Empty

        Try
            ' Parent is assigned first so the control joins the same container, and Dock last. A
            ' non-None Dock then governs the final bounds over the copied Size and Location.
            Parent = oControl.Parent
            Anchor = oControl.Anchor
            Size = oControl.Size
            Location = oControl.Location
            Dock = oControl.Dock
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
#End Region
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Dim sSource As String = String.Empty

        Try
            ' The base runs first so its KeyPress handlers still see every character. Setting
            ' Handled afterwards only stops the character from reaching the text box.
            MyBase.OnKeyPress(e)

            If mbEditable = False Then
                e.Handled = True
            ElseIf e.KeyChar = Chr(Keys.Enter) Then
                e.Handled = True

                Dim oPeriod As New CPeriod

                ' Enter in editable mode parses the free text into a period. Unlike the click
                ' handlers, a compression of zero passes the check below; only negative values are
                ' rejected.
                oPeriod.SetPCFromFuzzyDescription(Me.Text)

                If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then Exit Sub
                If oPeriod.Compression < 0 Then Exit Sub

                If mbEOD AndAlso CPeriod.IsIntradayPeriodicity(oPeriod.Periodicity) Then
                    ' A profile marked EOD rejects intraday periodicities typed in, shows the
                    ' message, then selects the first item, if there is one, so the rejected text
                    ' is not left in the box.
                    MsgBox(TL("Intraday periodicities not allowed in End-of-Day profiles."), MsgBoxStyle.Exclamation)

                    If Items.Count > 0 Then Me.SelectedIndex = 0
                    Exit Sub
                End If

                If PeriodExists(oPeriod) Then
                    SetPeriod(oPeriod)
                Else
                    ' Add stores the period and rebuilds all item strings. SetPeriod then selects
                    ' it by its description, which fires the shadowed SelectedIndexChanged.
                    Add(oPeriod)
                    SetPeriod(oPeriod)
                End If
            End If
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub

End Class

#End If
