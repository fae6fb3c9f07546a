' Keeps a stack of mouse pointers so that nested busy operations can each push an hourglass, a
' pointer or a custom cursor and later pop it with done. The pointer returns to the base default
' only after every level has been popped. Each push or pop refreshes the attached form through
' UpdateMouse and passes the new pointer to every registered INSMouseCB callback. Drag state
' reuses the same stack: it pushes a drag cursor or a no-drop pointer and swaps that level when
' drop support changes. The class also forwards IOTProcessStatus progress, cancel and pause calls
' to a wrapped status object, moving each call onto the thread of gfrmThreadSynch when the caller
' is on another thread.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports System.IO


''' <summary>
''' The ComClass attribute fixes the class and interface GUIDs that COM clients register against, so
''' they identify this class to existing callers.
''' </summary>
<ComClass("8E5E2A60-E945-4B4D-B660-224416A270D5", "7799D75A-041D-4E59-8138-5051D028F0E6")>
Public Class CBusy
	Implements INSMouse
	Implements IOTProcessStatus

	'====================================================================================
	'This class coordinates the use of the hour glass operations so that it can be
	'established once with a single hourglass and then the pointer reset back to the default
	'returns the mouse pointer to the default mouse pointer
	Private Structure MouseType
		''' <summary>
		''' Pointer kind shown while this stack level is on top; slot 0 holds the default that shows
		''' when nothing is pushed.
		''' </summary>
		Public nMousePointer As enuMousePointers
		''' <summary>
		''' Cursor used only when nPointer is enuCustom; it is set by the MouseIcon setter and
		''' cleared to Nothing when done pops the level.
		''' </summary>
		Public icMouseIcon As Cursor
	End Structure

	''' <summary>
	''' Passed to every InvokeSafe call together with a fallback value of the matching type.
	''' </summary>
	Const TIMEOUT As Integer = 30000
	''' <summary>
	''' Highest stack index that may be used; the constructor sizes the array with it, so valid
	''' slots run from 0 to 500.
	''' </summary>
	Const MAX_DEPTH As Integer = 500
	''' <summary>
	''' Form whose pointer is driven; while it is Nothing, the pointer calls still keep the stack
	''' and still notify callbacks.
	''' </summary>
	Private mfrmMouseForm As INSMouseForm
	''' <summary>
	''' Index of the top stack level; 0 means not busy, and each push raises it by one.
	''' </summary>
	Private mnIndex As Integer
	Private maMouse() As MouseType
	Private mbDragging As Boolean
	Private mbDropSupported As Boolean
	''' <summary>
	''' Callbacks keyed by a caller-chosen string; the SortedList makes UpdateMouse notify them in
	''' key order.
	''' </summary>
	Private mcolCBObjects As SortedList(Of String, INSMouseCB)
	''' <summary>
	''' Symbol text that ProcessMajorSet masks in game mode; it is set only through the GameSymbol
	''' interface property.
	''' </summary>
	Private msGameSymbol As String
    ''' <summary>
    ''' Status object that receives the forwarded IOTProcessStatus calls; every forwarding member
    ''' does nothing, or returns a default, while it is Nothing.
    ''' </summary>
    Private moProcess As IOTProcessStatus


    ''' <summary>
    ''' Applies the top stack level to the form and then to every callback; every push, every pop
    ''' and a default change made at level 0 end here.
    ''' </summary>
    Private Sub UpdateMouse()

        ' Arrays are reference types, so oMouse is the same array as maMouse and not a snapshot.
        Dim oMouse() As CBusy.MouseType = maMouse
        Dim nIndex As Integer = mnIndex

        If Not mfrmMouseForm Is Nothing Then
            ' The form is written only when its pointer differs, which avoids redundant
            ' assignments on repeated refreshes.
            If mfrmMouseForm.MousePointer <> oMouse(nIndex).nMousePointer Then mfrmMouseForm.MousePointer = oMouse(nIndex).nMousePointer
            If oMouse(nIndex).nMousePointer = enuMousePointers.enuCustom Then
                If Not mfrmMouseForm.MouseIcon Is oMouse(nIndex).icMouseIcon Then
                    ' A form expects its custom icon as an OLE picture, so the Cursor is converted
                    ' before assignment.
                    mfrmMouseForm.MouseIcon = COleConvertor.IPictureDispFromCursor(oMouse(nIndex).icMouseIcon)
                End If
            End If
        End If

        ' At the base level the default pointer is written to the form again, whether or not it
        ' differs.
        If mnIndex = 0 Then If Not mfrmMouseForm Is Nothing Then mfrmMouseForm.MousePointer = maMouse(0).nMousePointer

        Dim oMouseCB As INSMouseCB
        For Each oMouseCB In mcolCBObjects.Values
            ' Callbacks receive only the pointer kind, never the custom Cursor.
            oMouseCB.UpdatePointer(maMouse(mnIndex).nMousePointer)
        Next oMouseCB

    End Sub
    '
    Public Property DefaultMousePointer() As enuMousePointers
        Get
            ' Filled by the exception filter below with native exception details, which are
            ' appended to the logged stack trace.
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                DefaultMousePointer = maMouse(0).nMousePointer
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

            End Try
        End Get
        Set(ByVal nPointer As enuMousePointers)
            'set the default mouse pointer
            maMouse(0).nMousePointer = nPointer
            'set if the default is in effect
            If mnIndex = 0 Then UpdateMouse()

        End Set
    End Property

    Public Sub Reset()
        'resets the pointer to default if in an hour glass operation

        Dim SAVE_ERROR_INFO As String = String.Empty
        Try
            ' Drops every pushed level at once, whatever the nesting depth. Icons in higher slots
            ' are not cleared, and the form is written directly rather than through UpdateMouse,
            ' so callbacks are not told.
            mnIndex = 0
            maMouse(0).nMousePointer = enuMousePointers.enuDefault
            If Not mfrmMouseForm Is Nothing Then mfrmMouseForm.MousePointer = enuMousePointers.enuDefault
NORMAL_EXIT:
            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

        End Try

    End Sub
    '
    Public Sub done()

        Dim SAVE_ERROR_INFO As String = String.Empty
        Try
            'Pop the pointer

            If mnIndex > 0 Then
                ' Releases this slot's reference to the custom cursor so a later push starts
                ' clean; the Cursor itself is not disposed here.
                maMouse(mnIndex).icMouseIcon = Nothing
                mnIndex = mnIndex - 1
            End If
            ' The refresh also runs at level 0 when nothing was popped, so an extra done
            ' re-applies the default instead of failing.
            Call UpdateMouse()
NORMAL_EXIT:
            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

        End Try

    End Sub
    '
    Public Sub Busy()

        Dim SAVE_ERROR_INFO As String = String.Empty
        Try
            'Set the pointer to busy

            Call HourGlass()
NORMAL_EXIT:
            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

        End Try

    End Sub
    '
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                ' Any pushed level counts as busy, including a drag or custom-cursor level and not
                ' only an hourglass.
                IsBusy = mnIndex > 0
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
            End Try
        End Get
    End Property

    Public Sub HourGlass()

        Dim SAVE_ERROR_INFO As String = String.Empty
        Try
            'Bump the pointer
            If mnIndex < MAX_DEPTH Then
                ' Example: with the stack at index 0, two HourGlass calls leave it at 2; one done
                ' returns it to 1, which still shows the hourglass, and a second done restores the
                ' default.
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = enuMousePointers.enuHourGlass
                Call UpdateMouse()
            End If
NORMAL_EXIT:
            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
        End Try

    End Sub

    Public Property Pointer() As enuMousePointers

        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                'get the mouse pointer
                Pointer = maMouse(mnIndex).nMousePointer
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

            End Try
        End Get
        Set(ByVal nMousePointer As enuMousePointers)
            'set the mouse pointer to 0 in case
            'you forget to clear it ..set maximum 500
            If mnIndex < MAX_DEPTH Then
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = nMousePointer
                Call UpdateMouse()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the top slot, which is Nothing unless that level was pushed through this
    ''' setter.
    ''' </summary>
    Public Property MouseIcon() As Cursor
        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                'get the custom mouse icon
                MouseIcon = maMouse(mnIndex).icMouseIcon
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

            End Try
        End Get
        Set(ByVal oIcon As Cursor)
            'set the custom mouse icon
            If mnIndex < MAX_DEPTH Then
                ' As with Pointer, each assignment pushes a level marked enuCustom that holds the
                ' given cursor.
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = enuMousePointers.enuCustom
                maMouse(mnIndex).icMouseIcon = oIcon
                Call UpdateMouse()
            End If

        End Set
    End Property

    Public Property Dragging() As Boolean
        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                Dragging = mbDragging
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

            End Try
        End Get

        Set(ByVal bDragging As Boolean)

            ' Only a real change of state pushes or pops, so repeating the same value cannot
            ' unbalance the stack.
            If mbDragging <> bDragging Then
                If bDragging Then
                    If mbDropSupported Then
                        ' The drag cursor is built from resource bytes; the stream is disposed
                        ' once the Cursor has been constructed from it.
                        Dim oStream As New MemoryStream(My.Resources.FL_DragSymbolCursor)
                        ' Pushed through the MouseIcon setter, so the drag cursor occupies its own
                        ' stack level above any hourglass. Example: with the stack at 1
                        ' (hourglass), starting a drag moves it to 2; ending the drag returns it
                        ' to 1.
                        Me.MouseIcon = New Cursor(oStream)
                        oStream.Dispose()
                    Else
                        ' Without drop support, the drag shows the no-drop pointer and no Cursor
                        ' object is created.
                        Pointer = enuMousePointers.enuNoDrop
                    End If
                Else
                    Dim oDragIcon As Cursor = Nothing
                    ' Only when drop is supported does the top level hold a Cursor created at drag
                    ' start. It must be read before done, because done clears the slot.
                    If mbDropSupported Then oDragIcon = maMouse(mnIndex).icMouseIcon
                    Me.done()
                    ' The cursor is disposed after the pop, once the form no longer shows it
                    ' through the stack.
                    If Not oDragIcon Is Nothing Then oDragIcon.Dispose()
                End If
            End If
            ' Assigned even when the value did not change.
            mbDragging = bDragging

        End Set
    End Property

    Public Property DropSupported() As Boolean
        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                DropSupported = mbDropSupported
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

            End Try
        End Get
        Set(ByVal bDropSupported As Boolean)

            ' While dragging, a change in drop support swaps the drag level in place. The old flag
            ' decides whether the top level holds a created cursor to dispose, and the new flag
            ' decides what is pushed back. Outside a drag, the flag is only stored.
            If mbDragging And (mbDropSupported <> bDropSupported) Then
                Dim oDragIcon As Cursor = Nothing
                If mbDropSupported Then oDragIcon = maMouse(mnIndex).icMouseIcon
                ' Popping before pushing keeps the depth the same across the swap.
                Call done()
                If Not oDragIcon Is Nothing Then oDragIcon.Dispose()
                If bDropSupported Then
                    Dim oStream As New MemoryStream(My.Resources.FL_DragSymbolCursor)
                    Me.MouseIcon = New Cursor(oStream)
                    oStream.Dispose()
                Else
                    Pointer = enuMousePointers.enuNoDrop
                End If
            End If
            mbDropSupported = bDropSupported

        End Set
    End Property


    Public Property MouseForm() As INSMouseForm Implements INSMouse.MouseForm
        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try
                MouseForm = mfrmMouseForm
NORMAL_EXIT:
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
            End Try
        End Get
        Set(ByVal frmForm As INSMouseForm)
            ' The new form is not refreshed here; it picks up the stack state on the next push or
            ' pop.
            mfrmMouseForm = frmForm
        End Set
    End Property

    Public Sub AddNotify(ByVal oMouseCB As INSMouseCB, ByVal sKey As String)
        'map changes to
        Dim SAVE_ERROR_INFO As String = String.Empty
        Try

            ' A key that is already registered is ignored, so the first callback registered under
            ' a key stays in place.
            If mcolCBObjects.ContainsKey(sKey) Then Return
            mcolCBObjects.Add(sKey, oMouseCB)
NORMAL_EXIT:
            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)

        End Try
    End Sub
    Public Sub RemoveNotify(ByVal sKey As String)
        Dim SAVE_ERROR_INFO As String = String.Empty
        Try

            ' Removing a key that is not registered does nothing.
            If mcolCBObjects.ContainsKey(sKey) Then
                mcolCBObjects.Remove(sKey)
            End If
NORMAL_EXIT:
            Exit Sub
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
        End Try

    End Sub
    Public Property UIProcessStatus() As IOTProcessStatus
        Get

            Dim SAVE_ERROR_INFO As String = String.Empty
            Try

                UIProcessStatus = moProcess
NORMAL_EXIT:
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
            End Try

        End Get
        Set(ByVal oUIProcessStatus As IOTProcessStatus)
            ' Replacing the status object leaves the masked game symbol and the mouse stack
            ' untouched.
            moProcess = oUIProcessStatus

        End Set
    End Property

    Public Property ProcessMajor() As String

        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try

                ' Goes through ProcessMajorGet, so a caller on a worker thread waits for the value
                ' read on the synchronising form's thread.
                ProcessMajor = ProcessMajorGet()

NORMAL_EXIT:
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
            End Try

        End Get
        Set(ByVal sProcessMajor As String)

            Call ProcessMajorSet(sProcessMajor)

        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when no status object is attached. Off the form's thread, it re-runs
    ''' itself through InvokeSafe with TIMEOUT, and an empty string is the fallback value.
    ''' </summary>
    Private Function ProcessMajorGet() As String

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                Return CType(gfrmThreadSynch.InvokeSafe(New DelegateGetString(AddressOf ProcessMajorGet), New Object() {}, TIMEOUT, ""), String)
            Else

                Return moProcess.ProcessMajor

            End If
        End If
        Return ""

    End Function

    Private Sub ProcessMajorSet(ByVal sProcessMajor As String)
        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' BeginInvoke posts the update and returns at once, so a worker is never held up
                ' by the caption text.
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubString(AddressOf ProcessMajorSet), New Object() {sProcessMajor})
            Else
                ' In game mode, the game symbol is replaced by the words Game Symbol, but only
                ' where it stands between spaces or before a colon and space; matching is
                ' case-sensitive and covers every occurrence.
                If goGlobals.Mode = enuMode.GAME_MODE Then
                    If Not String.IsNullOrEmpty(msGameSymbol) Then
                        ' Example with symbol ABC: "Loading ABC data" becomes "Loading Game Symbol
                        ' data", and "ABC: 40%" becomes "Game Symbol: 40%", while "ABC loading" is
                        ' left unchanged.
                        sProcessMajor = Replace(sProcessMajor, String.Concat(" ", msGameSymbol, " "), " Game Symbol ", 1, -1, CompareMethod.Binary)
                        sProcessMajor = Replace(sProcessMajor, String.Concat(msGameSymbol, ": "), "Game Symbol: ", 1, -1, CompareMethod.Binary)
                    End If
                End If
                ' The text is written only when it differs, which avoids needless updates on the
                ' status object.
                If moProcess.ProcessMajor <> sProcessMajor Then
                    moProcess.ProcessMajor = sProcessMajor
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Major percent is stored in the status object's ProcessPercent, so this member and the
    ''' ProcessPercent interface property read and write the same value.
    ''' </summary>
    Public Property ProcessMajorPercent() As Single Implements IOTProcessStatus.ProcessMajorPercent

        Get
            Dim SAVE_ERROR_INFO As String = String.Empty
            Try

                ProcessMajorPercent = ProcessMajorPercentGet()

NORMAL_EXIT:
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), SAVE_ERROR_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & SAVE_ERROR_INFO, False)
            End Try

        End Get
        Set(ByVal fProcessMajorPercent As Single)
            Call ProcessMajorPercentSet(fProcessMajorPercent)

        End Set
    End Property

    Private Function ProcessMajorPercentGet() As Single
        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' The fallback value for InvokeSafe is boxed as Object to match its parameter
                ' type; 0 is also what is returned without a status object.
                Return CType(gfrmThreadSynch.InvokeSafe(New DelegateGetSingle(AddressOf ProcessMajorPercentGet), New Object() {}, TIMEOUT, CType(0.0F, Object)), Single)
            Else

                Return moProcess.ProcessPercent

            End If
        End If
        Return 0.0F

    End Function

    Private Sub ProcessMajorPercentSet(ByVal fProcessMajorPercent As Single)
        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubSingle(AddressOf ProcessMajorPercentSet), New Object() {fProcessMajorPercent})
            Else
                moProcess.ProcessPercent = fProcessMajorPercent
            End If
        End If

    End Sub

    ''' <summary>
    ''' The INSMouse members below only delegate to the public members, so both entry points share
    ''' the same stack and error handling.
    ''' </summary>
    Private Sub INSMouse_Busy() Implements INSMouse.Busy
        Call Busy()
    End Sub

    Private Sub INSMouse_Done() Implements INSMouse.Done
        Call done()
    End Sub
    '
    Private Property INSMouse_MouseIcon() As Cursor Implements INSMouse.MouseIcon
        Get
            INSMouse_MouseIcon = Me.MouseIcon
        End Get
        Set(ByVal Value As Cursor)
            Me.MouseIcon = Value
        End Set
    End Property

    Private Sub INSMouse_Reset() Implements INSMouse.Reset
        Call Reset()
    End Sub

    Private Sub INSMouse_HourGlass() Implements INSMouse.HourGlass
        Call HourGlass()
    End Sub

    '

    Private Property INSMouse_DefaultMousePointer() As enuMousePointers Implements INSMouse.DefaultMousePointer
        Get
            INSMouse_DefaultMousePointer = DefaultMousePointer
        End Get
        Set(ByVal Value As enuMousePointers)
            DefaultMousePointer = Value
        End Set
    End Property

    Private Property INSMouse_Pointer() As enuMousePointers Implements INSMouse.Pointer

        Get
            INSMouse_Pointer = Pointer
        End Get
        Set(ByVal Value As enuMousePointers)
            Pointer = Value
        End Set
    End Property

    Private Property INSMouse_Dragging() As Boolean Implements INSMouse.Dragging

        Get
            INSMouse_Dragging = Dragging
        End Get
        Set(ByVal Value As Boolean)
            Dragging = Value
        End Set
    End Property

    Private Property INSMouse_DropSupported() As Boolean Implements INSMouse.DropSupported
        Get
            INSMouse_DropSupported = DropSupported
        End Get
        Set(ByVal Value As Boolean)
            DropSupported = Value
        End Set
    End Property

    Private Sub INSMouse_AddNotify(ByVal oMouseCB As INSMouseCB, ByVal sKey As String) Implements INSMouse.AddNotify
        Call AddNotify(oMouseCB, sKey)
    End Sub

    Private Sub INSMouse_RemoveNotify(ByVal sKey As String) Implements INSMouse.RemoveNotify
        Call RemoveNotify(sKey)
    End Sub

    ''' <summary>
    ''' Timing reports are posted with BeginInvoke, so a worker continues without waiting for the
    ''' display.
    ''' </summary>
    Private Sub IOTProcessStatus_AnalyzeTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.AnalyzeTime

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubInteger(AddressOf IOTProcessStatus_AnalyzeTime), New Object() {nNumMiliSeconds})
            Else
                moProcess.AnalyzeTime(nNumMiliSeconds)
            End If
        End If

    End Sub

    Private Sub IOTProcessStatus_PatternsTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.PatternsTime

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubInteger(AddressOf IOTProcessStatus_PatternsTime), New Object() {nNumMiliSeconds})
            Else
                moProcess.PatternsTime(nNumMiliSeconds)
            End If
        End If

    End Sub

    Private Sub IOTProcessStatus_CancelProcess() Implements IOTProcessStatus.CancelProcess

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' Cancel goes through InvokeSafe rather than BeginInvoke, so the caller blocks
                ' until the status object has handled it or TIMEOUT applies.
                gfrmThreadSynch.InvokeSafe(New DelegateThreadSynchSub(AddressOf IOTProcessStatus_CancelProcess), New Object() {}, TIMEOUT, Nothing)
            Else
                moProcess.CancelProcess()
            End If
        End If

    End Sub

    Private Sub IOTProcessStatus_DebugStats(ByVal sStats As String) Implements IOTProcessStatus.DebugStats

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubString(AddressOf IOTProcessStatus_DebugStats), New Object() {sStats})
            Else
                moProcess.DebugStats(sStats)
            End If
        End If

    End Sub

    Private Sub IOTProcessStatus_ProcessError(ByVal sErrorMessage As String) Implements IOTProcessStatus.ProcessError

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubString(AddressOf IOTProcessStatus_ProcessError), New Object() {sErrorMessage})
            Else
                moProcess.ProcessError(sErrorMessage)
            End If
        End If

    End Sub

    Private Property IOTProcessStatus_ProcessIsCancelable() As Boolean Implements IOTProcessStatus.ProcessIsCancelable

        Get
            IOTProcessStatus_ProcessIsCancelable = ProcessIsCancelableGet()
        End Get
        Set(ByVal Value As Boolean)
            Call ProcessIsCancelableSet(Value)
        End Set
    End Property

    ''' <summary>
    ''' Without a status object no Return runs, and the function yields False, the Boolean default.
    ''' </summary>
    Private Function ProcessIsCancelableGet() As Boolean

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                Return CType(gfrmThreadSynch.InvokeSafe(New DelegateGetBoolean(AddressOf ProcessIsCancelableGet), New Object() {}, TIMEOUT, CType(False, Object)), Boolean)
            Else
                Return moProcess.ProcessIsCancelable
            End If
        End If

    End Function

    Private Sub ProcessIsCancelableSet(ByVal bCancelable As Boolean)

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' The cancelable flag is set synchronously, so a read that follows on the same
                ' worker sees the new value.
                gfrmThreadSynch.InvokeSafe(New DelegateThreadSynchSubBoolean(AddressOf ProcessIsCancelableSet), New Object() {bCancelable}, TIMEOUT, CType(False, Object))
            Else
                moProcess.ProcessIsCancelable = bCancelable
            End If
        End If

    End Sub

    Private Property IOTProcessStatus_ProcessIsCanceled() As Boolean Implements IOTProcessStatus.ProcessIsCanceled

        Get
            IOTProcessStatus_ProcessIsCanceled = ProcessIsCanceledGet()
        End Get
        Set(ByVal Value As Boolean)
            Call ProcessIsCanceledSet(Value)
        End Set
    End Property

    ''' <summary>
    ''' Without a status object this returns False, so a worker that polls for cancellation keeps
    ''' running.
    ''' </summary>
    Private Function ProcessIsCanceledGet() As Boolean

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                Return CType(gfrmThreadSynch.InvokeSafe(New DelegateGetBoolean(AddressOf ProcessIsCanceledGet), New Object() {}, TIMEOUT, CType(False, Object)), Boolean)
            Else
                Return moProcess.ProcessIsCanceled
            End If
        End If

    End Function

    Private Sub ProcessIsCanceledSet(ByVal bCancelled As Boolean)

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' Setting the canceled flag also waits for the form's thread, unlike the done
                ' flag, which is posted asynchronously.
                gfrmThreadSynch.InvokeSafe(New DelegateThreadSynchSubBoolean(AddressOf ProcessIsCanceledSet), New Object() {bCancelled}, TIMEOUT, Nothing)
            Else
                moProcess.ProcessIsCanceled = bCancelled
            End If
        End If

    End Sub

    Private Property IOTProcessStatus_ProcessIsDone() As Boolean Implements IOTProcessStatus.ProcessIsDone

        Get
            IOTProcessStatus_ProcessIsDone = ProcessIsDoneGet()
        End Get
        Set(ByVal Value As Boolean)
            Call ProcessIsDoneSet(Value)
        End Set
    End Property

    Private Function ProcessIsDoneGet() As Boolean

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                Return CType(gfrmThreadSynch.InvokeSafe(New DelegateGetBoolean(AddressOf ProcessIsDoneGet), New Object() {}, TIMEOUT, CType(False, Object)), Boolean)
            Else
                Return moProcess.ProcessIsDone
            End If
        End If

    End Function

    Private Sub ProcessIsDoneSet(ByVal bDone As Boolean)

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' The done flag is posted, so a ProcessIsDone read made right after setting it
                ' from a worker may still see the old value.
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubBoolean(AddressOf ProcessIsDoneSet), New Object() {bDone})
            Else
                moProcess.ProcessIsDone = bDone
            End If
        End If

    End Sub

    Private Property IOTProcessStatus_ProcessMajor() As String Implements IOTProcessStatus.ProcessMajor

        Get
            ' Routes through the public ProcessMajor, which adds error logging and the game-symbol
            ' masking on set.
            IOTProcessStatus_ProcessMajor = ProcessMajor
        End Get
        Set(ByVal Value As String)
            ProcessMajor = Value
        End Set
    End Property

    Private Property IOTProcessStatus_ProcessMinorPercent() As Single Implements IOTProcessStatus.ProcessMinorPercent

        Get
            IOTProcessStatus_ProcessMinorPercent = ProcessMinorPercentGet()
        End Get
        Set(ByVal Value As Single)
            Call ProcessMinorPercentSet(Value)
        End Set
    End Property

    ''' <summary>
    ''' Returns 0, the Single default, when no status object is attached.
    ''' </summary>
    Private Function ProcessMinorPercentGet() As Single

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                Return CType(gfrmThreadSynch.InvokeSafe(New DelegateGetSingle(AddressOf ProcessMinorPercentGet), New Object() {}, TIMEOUT, CType(0.0F, Object)), Single)
            Else
                Return moProcess.ProcessMinorPercent
            End If
        End If

    End Function

    Private Sub ProcessMinorPercentSet(ByVal fPercent As Single)

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubSingle(AddressOf ProcessMinorPercentSet), New Object() {fPercent})
            Else
                moProcess.ProcessMinorPercent = fPercent
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shares ProcessMajorPercentGet and Set with ProcessMajorPercent, so both interface properties
    ''' refer to a single value.
    ''' </summary>
    Private Property IOTProcessStatus_ProcessPercent() As Single Implements IOTProcessStatus.ProcessPercent
        Get
            IOTProcessStatus_ProcessPercent = ProcessMajorPercentGet()
        End Get
        Set(ByVal Value As Single)
            Call ProcessMajorPercentSet(Value)
        End Set
    End Property

    Private Sub IOTProcessStatus_RTTimeSinceLastUpdate(ByVal nNumSecond As Integer) Implements IOTProcessStatus.RTTimeSinceLastUpdate

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubInteger(AddressOf IOTProcessStatus_RTTimeSinceLastUpdate), New Object() {nNumSecond})
            Else
                moProcess.RTTimeSinceLastUpdate(nNumSecond)
            End If
        End If

    End Sub


    Private Sub IOTProcessStatus_PauseQueue(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseQueue

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                ' Pausing the queue is synchronous, so the pause has been applied by the time a
                ' worker continues.
                gfrmThreadSynch.InvokeSafe(New DelegateThreadSynchSubBoolean(AddressOf IOTProcessStatus_PauseQueue), New Object() {bPause}, TIMEOUT, Nothing)
            Else
                moProcess.PauseQueue(bPause)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Messages are pumped only on the form's thread; a call from any other thread returns at once
    ''' without doing anything.
    ''' </summary>
    Private Sub IOTProcessStatus_DoEvents(ByVal bPauseQueue As Boolean) Implements IOTProcessStatus.DoEvents

        If gfrmThreadSynch.InvokeRequired() Then
            Exit Sub
        Else
            ' Processes pending window messages, so UI events may run inside the calling operation
            ' before it continues.
            Application.DoEvents()
        End If

    End Sub

    Private Sub IOTProcessStatus_PauseDataServer(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseDataServer

        If Not moProcess Is Nothing Then
            If gfrmThreadSynch.InvokeRequired() Then
                gfrmThreadSynch.InvokeSafe(New DelegateThreadSynchSubBoolean(AddressOf IOTProcessStatus_PauseDataServer), New Object() {bPause}, TIMEOUT, Nothing)
            Else
                moProcess.PauseDataServer(bPause)
            End If
        End If

    End Sub

    Private Property IOTProcessStatus_GameSymbol() As String Implements IOTProcessStatus.GameSymbol

        Get
            ' Kept in this class and not passed to the status object; ProcessMajorSet reads it to
            ' mask the caption.
            IOTProcessStatus_GameSymbol = msGameSymbol
        End Get
        Set(ByVal Value As String)

            msGameSymbol = Value

        End Set

    End Property

    Public Sub New()
        ' ReDim takes an upper bound, so this allocates 501 slots, indices 0 to MAX_DEPTH, which
        ' matches the push guard that stops at index 500.
        ReDim maMouse(MAX_DEPTH)
        ' Must exist before any pointer change, because UpdateMouse enumerates it on every
        ' refresh.
        mcolCBObjects = New SortedList(Of String, INSMouseCB)
    End Sub

End Class
