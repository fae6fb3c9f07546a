' Presents a sorted set of CPeriod values (periodicity plus compression) as a combo box whose
' items are the periods' long or short descriptions, and raises period-aware Click and
' SelectedIndexChanged events. Periods live in mcolPeriods, a SortedList keyed and ordered by
' CPeriod itself, while Items holds only text, so every lookup between the two compares
' description strings in the current Short mode. Callers create the list with ResetCollection,
' fill it with AddPeriodicityCompression or AddALLPCs, then call Init to build the visible items
' and pick a selection; Add instead rebuilds the items at once through ReloadPeriods. The Short,
' ShowAll, Editable and EOD setters each raise a Changing event whose handlers can alter the new
' value, and Editable is kept in step with DropDownStyle. Most members catch exceptions only
' through FilterNativeException and pass them to LogError.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

''' <summary>
''' Exposes the class to COM under fixed class, interface and event identifiers, so COM clients keep
''' binding to the same identities across rebuilds.
''' </summary>
<ComClass("C55019EF-581F-46C1-8081-13C91E89FE87", "20F90967-31B5-40A5-8FDE-3F807B6D0597", "E01DDF5D-C49C-48A8-9F9F-54D7201009CF")> _
Public Class ctlCmbPC
#Region "Events"
    ''' <summary>
    ''' Each Changing event passes the proposed value ByRef, so a handler can replace it; the setter
    ''' checks again afterwards and skips both the change and the Changed event when a handler set
    ''' the value back to the current one.
    ''' </summary>
    Public Delegate Sub EODChangingEventHandler(ByRef bEOD As Boolean)
    Public Shadows Event EODChanging As EODChangingEventHandler
    Public Delegate Sub EODChangedEventHandler()
    Public Shadows Event EODChanged As EODChangedEventHandler

    Public Delegate Sub ShortChangingEventHandler(ByRef bShort As Boolean)
    Public Shadows Event ShortChanging As ShortChangingEventHandler
    Public Delegate Sub ShortChangedEventHandler()
    Public Shadows Event ShortChanged As ShortChangedEventHandler

    Public Delegate Sub EditableChangingEventHandler(ByRef bEditable As Boolean)
    Public Shadows Event EditableChanging As EditableChangingEventHandler
    Public Delegate Sub EditableChangedEventHandler()
    Public Shadows Event EditableChanged As EditableChangedEventHandler

    Public Delegate Sub ShowAllChangingEventHandler(ByRef bShowAll As Boolean)
    Public Shadows Event ShowAllChanging As ShowAllChangingEventHandler
    Public Delegate Sub ShowAllChangedEventHandler()
    Public Shadows Event ShowAllChanged As ShowAllChangedEventHandler

    ''' <summary>
    ''' Carries the selected period's periodicity and compression to Click and SelectedIndexChanged
    ''' subscribers; both values come from parsing the selected item's text.
    ''' </summary>
    <ProgId("ClickEventArgs_NET.ClickEventArgs")> _
    Public NotInheritable Class ClickEventArgs
        Inherits System.EventArgs

        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short

        Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
        End Sub
    End Class
    ''' <summary>
    ''' Shadows hides the base Click event for code holding a ctlCmbPC reference, so those
    ''' subscribers receive ClickEventArgs; it is raised only by ctlCmbPC_Click, and only for a
    ''' valid, non-All period with positive compression.
    ''' </summary>
    Public Shadows Event Click(Sender As Object, e As ctlCmbPC.ClickEventArgs)

    Public Delegate Sub SelectedIndexChangedEventHandler(Sender As Object, e As ClickEventArgs)
    Public Shadows Event SelectedIndexChanged As SelectedIndexChangedEventHandler

#End Region
    ''' <summary>
    ''' Stored periods, keyed by the CPeriod itself with each value being the same instance; the key
    ''' order set by the comparer given in ResetCollection is the order in which ReloadPeriods and
    ''' Init list items.
    ''' </summary>
    Private mcolPeriods As SortedList
    ''' <summary>
    ''' True shows ShortDescription text instead of Description; every text-to-period lookup must
    ''' use the same mode as the current items or it finds nothing.
    ''' </summary>
    Private mbShort As Boolean
    ''' <summary>
    ''' When set, Init lists every stored period; otherwise Init lists only those whose Analyze flag
    ''' is set.
    ''' </summary>
    Private mbShowAll As Boolean
    Private mbEditable As Boolean
    ''' <summary>
    ''' End-of-day mode, in which OnKeyPress rejects typed intraday periods.
    ''' </summary>
    Private mbEOD As Boolean

    Protected Overrides Sub OnDropDownStyleChanged(e As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            ' Keeps Editable matching the style: DropDown allows typing, DropDownList does not.
            ' Simple is not allowed; switching it to DropDown raises this override again, and that
            ' nested pass sets Editable to True.
            Select Case DropDownStyle
                Case System.Windows.Forms.ComboBoxStyle.DropDown
                    Editable = True
                Case System.Windows.Forms.ComboBoxStyle.DropDownList
                    Editable = False
                Case System.Windows.Forms.ComboBoxStyle.Simple
                    DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
            End Select
            ' Called after Editable is synced so DropDownStyleChanged subscribers see the flag and
            ' the style already in agreement.
            MyBase.OnDropDownStyleChanged(e)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Protected Overrides Sub OnKeyPress(e As System.Windows.Forms.KeyPressEventArgs)
        Dim sNativeStack As String = String.Empty
        Dim oPeriod As CPeriod

        Try
            ' The base runs first so KeyPress subscribers see every key even when the control is
            ' read-only.
            MyBase.OnKeyPress(e)
            ' Read-only mode swallows every typed character, Enter included.
            If mbEditable = False Then
                e.Handled = True
                Exit Sub
            End If

            ' Enter arrives as a carriage-return character, and only then is the typed text
            ' parsed. Example: text that parses to a valid period not yet stored is added, the
            ' items are rebuilt and the new entry selected; a period already stored is only
            ' selected, since SortedList.Add would throw on a duplicate key.
            If e.KeyChar = Chr(Keys.Enter) Then
                ' Set Handled to true.
                e.Handled = True

                ' Get the current combobox item
                oPeriod = New CPeriod
                ' Parses loosely worded typed text; text it cannot read leaves Periodicity invalid
                ' and the keypress changes nothing.
                oPeriod.SetPCFromFuzzyDescription(Text)
                If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then
                    Exit Sub
                End If
                ' A negative compression counts as unparsed and is ignored as well.
                If oPeriod.Compression < 0 Then
                    Exit Sub
                End If
                ' In EOD mode an intraday period is rejected with a message, and the selection
                ' falls back to the first item when there is one.
                If mbEOD Then
                    If CPeriod.IsIntradayPeriodicity(oPeriod.Periodicity) Then
                        MsgBox(TL("Intraday periodicities not allowed in End-of-Day profiles."), MsgBoxStyle.Exclamation)
                        If Items.Count > 0 Then
                            SelectedIndex = 0
                        End If
                        Exit Sub
                    End If
                End If

                ' Does it exist already?
                If PeriodExists(oPeriod) Then
                    ' Select it
                    SetPeriod(oPeriod)
                    Exit Sub
                End If

                ' Else, add it
                Me.Add(oPeriod)
                ' Select it
                SetPeriod(oPeriod)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' A stored flag only; its sole effect in this class is the intraday check in OnKeyPress.
    ''' </summary>
    Public Property EOD() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                EOD = mbEOD
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bEOD As Boolean)
            If mbEOD <> bEOD Then
                RaiseEvent EODChanging(bEOD)
                If mbEOD <> bEOD Then
                    mbEOD = bEOD
                    RaiseEvent EODChanged()
                End If
            End If
        End Set
    End Property

    Public Property [Short]() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                [Short] = mbShort
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bShort As Boolean)
            Dim oPeriod As CPeriod
            If mbShort <> bShort Then
                RaiseEvent ShortChanging(bShort)
                If mbShort <> bShort Then
                    ' The selection is captured before mbShort flips because GetSelectedPeriod
                    ' matches SelectedItem against the current mode's text; after the flip it
                    ' would look for short text among long items and return Nothing.
                    oPeriod = GetSelectedPeriod()
                    mbShort = bShort
                    ' Rebuilds the items in the new text style and reselects the captured period
                    ' by its new text.
                    Call ReloadPeriods(oPeriod)
                    RaiseEvent ShortChanged()
                End If
            End If
        End Set
    End Property

    Public Property ShowAll() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ShowAll = mbShowAll
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bShowAll As Boolean)
            Dim oPeriod As CPeriod
            If mbShowAll <> bShowAll Then
                RaiseEvent ShowAllChanging(bShowAll)
                If mbShowAll <> bShowAll Then
                    ' Same capture-then-reload order as Short; ReloadPeriods lists every stored
                    ' period whatever ShowAll says, since only Init filters by it.
                    oPeriod = GetSelectedPeriod()
                    mbShowAll = bShowAll
                    Call ReloadPeriods(oPeriod)
                    RaiseEvent ShowAllChanged()
                End If
            End If
        End Set
    End Property

    Public Property Editable() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Editable = mbEditable
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bEditable As Boolean)
            If mbEditable <> bEditable Then
                RaiseEvent EditableChanging(bEditable)
                If mbEditable <> bEditable Then
                    ' The flag is stored before DropDownStyle changes, so the
                    ' OnDropDownStyleChanged call this triggers finds Editable already equal and
                    ' stops there.
                    mbEditable = bEditable
                    If mbEditable Then
                        DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
                    Else
                        DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
                    End If
                    RaiseEvent EditableChanged()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the period's Analyze flag, which Init reads when ShowAll is off, on the caller's own
    ''' instance, then adds it through the one-argument overload.
    ''' </summary>
    Public Sub Add(oPeriod As CPeriod, bAnalyze As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
            oPeriod.Analyze = bAnalyze
            Me.Add(oPeriod)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the period unless an equal one exists, then rebuilds every item and reselects
    ''' whatever was selected before, so the new entry becomes visible without moving the selection.
    ''' </summary>
    Public Sub Add(oPeriod As CPeriod)
        Dim sNativeStack As String = String.Empty
        Dim oPeriod2 As CPeriod
        Try
            If PeriodExists(oPeriod) = False Then
                mcolPeriods.Add(oPeriod, oPeriod)
            End If
            oPeriod2 = GetSelectedPeriod()
            ReloadPeriods(oPeriod2)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Equality is decided by the list's CPeriod comparer rather than by reference, so a fresh
    ''' instance with the same periodicity and compression counts as present.
    ''' </summary>
    Public Function PeriodExists(oPeriod As CPeriod) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            PeriodExists = mcolPeriods.ContainsKey(oPeriod)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a throwaway period so callers can test by raw values.
    ''' </summary>
    Public Function PeriodExists(nPeriodicity As enuPeriodicity, nCompression As Short) As Boolean
        Dim sNativeStack As String = String.Empty
        Dim oPeriod As CPeriod
        Try
            oPeriod = New CPeriod(nPeriodicity, nCompression)
            PeriodExists = PeriodExists(oPeriod)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Nothing when no item is selected or the selected text matches no stored period.
    ''' </summary>
    Public ReadOnly Property Period() As CPeriod
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Period = GetSelectedPeriod()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns enuPeriodInvalid when no stored period is selected.
    ''' </summary>
    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim oPeriod As CPeriod
                oPeriod = GetSelectedPeriod()
                If oPeriod Is Nothing Then
                    Periodicity = enuPeriodicity.enuPeriodInvalid
                Else
                    Periodicity = oPeriod.Periodicity
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no stored period is selected.
    ''' </summary>
    Public ReadOnly Property Compression() As Short
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim oPeriod As CPeriod
                oPeriod = GetSelectedPeriod()
                If oPeriod Is Nothing Then
                    Compression = 0
                Else
                    Compression = oPeriod.Compression
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only selects; a pair whose text is not among the items leaves the selection unchanged.
    ''' </summary>
    Public Sub SetPeriod(nPeriodicity As enuPeriodicity, nCompression As Short)
        Dim sNativeStack As String = String.Empty
        Try
            SetPeriod(New CPeriod(nPeriodicity, nCompression))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the item by the period's text in the current mode, so only periods already listed can
    ''' be selected. Example: with Short on and a ShortDescription not in Items, IndexOf gives -1
    ''' and the selection stays as it was.
    ''' </summary>
    Public Sub SetPeriod(oPeriod As CPeriod)
        Dim sNativeStack As String = String.Empty
        Dim I As Integer
        Try
            If [Short] Then
                I = Items.IndexOf(oPeriod.ShortDescription)
            Else
                I = Items.IndexOf(oPeriod.Description)
            End If
            If I >= 0 Then
                SelectedIndex = I
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears and refills Items in the list's sorted order, then reselects oPeriod by text.
    ''' Clearing drops the selection, so callers capture the selected period before calling and pass
    ''' it in.
    ''' </summary>
    Private Sub ReloadPeriods(oPeriod As CPeriod)
        Dim oPeriod2 As CPeriod
        Items.Clear()
        For Each oPeriod2 In mcolPeriods.Values
            If mbShort Then
                Items.Add(oPeriod2.ShortDescription)
            Else
                Items.Add(oPeriod2.Description)
            End If
        Next
        If oPeriod Is Nothing = False Then
            SetPeriod(oPeriod)
        End If
    End Sub

    ''' <summary>
    ''' A linear search comparing each stored period's current-mode text with SelectedItem; returns
    ''' Nothing when nothing matches, including when no item is selected.
    ''' </summary>
    Private Function GetSelectedPeriod() As CPeriod
        Dim oPeriod As CPeriod
        For Each oPeriod In mcolPeriods.Values
            If mbShort Then
                If oPeriod.ShortDescription = CStr(SelectedItem) Then
                    GetSelectedPeriod = oPeriod
                    Exit Function
                End If
            Else
                If oPeriod.Description = CStr(SelectedItem) Then
                    GetSelectedPeriod = oPeriod
                    Exit Function
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub ctlCmbPC_Resize(eventSender As System.Object, eventArgs As System.EventArgs) Handles MyBase.Resize
        Dim sNativeStack As String = String.Empty
        Try
            If Me.Width > 0 Then
                Me.Width = Me.Width
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The selected item's text in whichever style is shown, not a parsed period.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Description = CStr(SelectedItem)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaces the stored periods with an empty list ordered by a CPeriod comparer and clears the
    ''' items; in this class it is the only place the list is created.
    ''' </summary>
    Public Sub ResetCollection()
        Dim sNativeStack As String = String.Empty
        Try
            mcolPeriods = New SortedList(New CPeriod)
            Items.Clear()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a period without touching Items, so callers follow a batch of these with Init to show
    ''' them; duplicates are skipped.
    ''' </summary>
    Public Sub AddPeriodicityCompression(oPeriod As CPeriod)
        Dim sNativeStack As String = String.Empty
        Try
            If PeriodExists(oPeriod) = False Then
                mcolPeriods.Add(oPeriod, oPeriod)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the values of another period list; its keys are not used.
    ''' </summary>
    Public Sub AddALLPCs(colPeriods As SortedList)
        Dim sNativeStack As String = String.Empty
        Dim oPeriod As CPeriod
        Try
            For Each oPeriod In colPeriods.Values
                AddPeriodicityCompression(oPeriod)
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Array form of the same batch add.
    ''' </summary>
    Public Sub AddALLPCs(aoPeriods() As CPeriod)
        Dim sNativeStack As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            For Each oPeriod In aoPeriods
                AddPeriodicityCompression(oPeriod)
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the visible items from stored periods, filtered by ShowAll or each period's Analyze
    ''' flag, and selects the one matching nSelectPeriodicity and nSelectCompression. Items are not
    ''' cleared first, so a second call appends only texts not yet present. With no match, the first
    ''' item is selected only when nothing was selected already.
    ''' </summary>
    Public Sub Init(nSelectPeriodicity As enuPeriodicity, nSelectCompression As Integer)
        Dim sNativeStack As String = String.Empty
        Dim nIndex As Integer
        Dim oPeriod As CPeriod
        Dim sPc As String
        Try
            For Each oPeriod In mcolPeriods.Values
                If mbShowAll Or oPeriod.Analyze Then
                    ' IIf evaluates both descriptions before choosing one.
                    sPc = IIf(mbShort, oPeriod.ShortDescription, oPeriod.Description)
                    If Items.Count > 0 Then
                        ' Reuses the index of identical text. Example: calling Init twice with the
                        ' same periods adds nothing on the second pass but can still move the
                        ' selection.
                        If Items.Contains(sPc) Then
                            nIndex = Items.IndexOf(sPc)
                        Else
                            nIndex = Items.Add(sPc)
                        End If
                    Else
                        nIndex = Items.Add(sPc)
                    End If
                    If oPeriod.Periodicity = nSelectPeriodicity Then
                        ' The Short compression widens to Integer for this comparison.
                        If oPeriod.Compression = nSelectCompression Then
                            [SelectedIndex] = nIndex
                        End If
                    End If
                End If
            Next
            ' Falls back to the first item when no period matched and nothing was selected before.
            If Items.Count > 0 Then
                If Me.SelectedIndex = -1 Then
                    Me.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Selects a stored period by values; unknown pairs are ignored. The stored instance is fetched
    ''' so its own description text is used for the match.
    ''' </summary>
    Public Sub PeriodicityCompression(nPeriodicity As enuPeriodicity, nCompression As Short)
        Dim sNativeStack As String = String.Empty
        Dim oPeriod As CPeriod
        Try
            oPeriod = New CPeriod(nPeriodicity, nCompression)
            If mcolPeriods.ContainsKey(oPeriod) = False Then
                Exit Sub
            End If

            ' Get the description
            oPeriod = CType(mcolPeriods.Item(oPeriod), CPeriod)

            ' Set the combo
            If mbShort Then
                SelectedItem = oPeriod.ShortDescription
            Else
                SelectedItem = oPeriod.Description
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns the selected text to the description property for the current mode, then reads back
    ''' the periodicity and compression it yields; invalid entries, the All entry and non-positive
    ''' compression raise nothing.
    ''' </summary>
    Private Sub ctlCmbPC_Click(sender As Object, e As System.EventArgs) Handles MyBase.Click
        Dim sNativeStack As String = String.Empty
        Dim oPeriod As CPeriod
        Try
            oPeriod = New CPeriod
            ' Get the current combobox item
            If mbShort Then
                oPeriod.ShortDescription = CStr(SelectedItem)
            Else
                oPeriod.Description = CStr(SelectedItem)
            End If
            If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then
                Exit Sub
            End If
            If oPeriod.Periodicity = enuPeriodicity.enuPeriodAll Then
                Exit Sub
            End If
            If oPeriod.Compression > 0 Then
                RaiseEvent Click(Me, New ClickEventArgs(oPeriod.Periodicity, oPeriod.Compression))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same text-to-period parse as the Click handler, raising the shadowed SelectedIndexChanged
    ''' with period details; it also runs for selections made in code, such as SetPeriod and Init.
    ''' </summary>
    Private Sub ctlCmbPC_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles MyBase.SelectedIndexChanged
        Dim sNativeStack As String = String.Empty
        Dim oPeriod As CPeriod
        Try
            oPeriod = New CPeriod
            ' Get the current combobox item
            If mbShort Then
                oPeriod.ShortDescription = CStr(SelectedItem)
            Else
                oPeriod.Description = CStr(SelectedItem)
            End If
            If oPeriod.Periodicity = enuPeriodicity.enuPeriodInvalid Then
                Exit Sub
            End If
            If oPeriod.Periodicity = enuPeriodicity.enuPeriodAll Then
                Exit Sub
            End If
            If oPeriod.Compression > 0 Then
                RaiseEvent SelectedIndexChanged(Me, New ClickEventArgs(oPeriod.Periodicity, oPeriod.Compression))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Protected Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
        Dim sNativeStack As String = String.Empty
        Dim nKeyCode As Short
        Try
            nKeyCode = e.KeyCode
            ' Delete produces no KeyPress character, so read-only blocking of Delete and Backspace
            ' happens here, with Handled set before the base call raises KeyDown.
            If mbEditable = False AndAlso (nKeyCode = Keys.Delete Or nKeyCode = Keys.Back) Then
                nKeyCode = 0
                e.Handled = True
            End If
            MyBase.OnKeyDown(e)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Puts this control in place of another by copying its parent, anchor, size, location and
    ''' dock. Parent goes first so Location is relative to the new container; Dock goes last and,
    ''' when not None, lets layout override the copied size and location.
    ''' </summary>
    Public Sub SetControlSize(oControl As System.Windows.Forms.Control)
        Dim sNativeStack As String = String.Empty
        Try
            Me.Parent = oControl.Parent
            Me.Anchor = oControl.Anchor
            Me.Size = oControl.Size
            Me.Location = oControl.Location
            Me.Dock = oControl.Dock
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
End Class
