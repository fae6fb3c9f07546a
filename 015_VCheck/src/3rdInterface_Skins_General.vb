Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' COM-visible class. The first GUID is the class ID and the second the interface ID; registered
''' COM clients depend on both staying fixed.
''' </summary>
<ComClass("3E3D4B81-E347-4541-9A8F-2BD4F5035C92", "3662252F-82CC-485F-9EEA-123D46C44B79")> _
Public Class CBusy
    Implements INSMouse
    Implements IOTProcessStatus

    '-----------------------------------------------------------------------------------------
    ' IMPLEMENTATION CLASS CbUSY
    ' Implements INTERFACE "INSMOUSE"
    ' Implements INTERFACE "IOTPROCESSSTATUS"
    '-----------------------------------------------------------------------------------------

    ' CONSTANTS ----------------------------------------------------------------------------

    Private Const TIMEOUT As Integer = 30000
    ''' <summary>
    ''' Highest busy level. maMouse needs MAX_DEPTH + 1 slots, because slot 0 is the default.
    ''' </summary>
    Private Const MAX_DEPTH As Integer = 500
    '----------------------------------------------------------------------------------------

    ' TYPES --------------------------------------------------------------------------------
    '

    Private Structure MouseType
        Dim nMousePointer As enuMousePointers
        ''' <summary>
        ''' Set only on levels pushed through MouseIcon; Done clears it when that level is popped.
        ''' </summary>
        Dim icMouseIcon As Cursor
    End Structure

    '-----------------------------------------------------------------------------------------

    ' MEMBER VARIABLES -------------------------------------------------------------------------

    Dim mfrmMouseForm As INSMouseForm
    ''' <summary>
    ''' Index of the current level in maMouse. 0 is the default slot, and 1 to MAX_DEPTH are busy
    ''' levels. Example: two HourGlass calls give 2, and two Done calls bring it back to 0.
    ''' </summary>
    Dim mnIndex As Integer
    Dim maMouse() As MouseType
    Dim mbDragging As Boolean
    Dim mbDropSupported As Boolean
    Dim mcolCBObjects As SortedList(Of String, INSMouseCB)
    Dim msGameSymbol As String


    ' SET mouse pointer and icon
    Private Sub UpdateMouse()
        Dim oCB As INSMouseCB

        ' CODE WORK ----------------------------------------------------------------------------
        With maMouse(mnIndex)
            If mfrmMouseForm IsNot Nothing Then
                If mfrmMouseForm.MousePointer <> .nMousePointer Then
                    ' UPDATE THE APPLICATION MOUSE POINTER.
                    mfrmMouseForm.MousePointer = .nMousePointer
                End If
                If .nMousePointer = enuMousePointers.enuCustom AndAlso mfrmMouseForm.MouseIcon IsNot .icMouseIcon Then
                    ' UPDATE THE APPLICATION MOUSE ICON.
                    mfrmMouseForm.MouseIcon = COleConvertor.IPictureDispFromCursor(.icMouseIcon)
                End If
            End If

            ' With no busy level pushed, the default is written to the form even when it already
            ' matches.
            If mnIndex = 0 AndAlso mfrmMouseForm IsNot Nothing Then
                mfrmMouseForm.MousePointer = maMouse(0).nMousePointer
            End If

            'UPDATE OTHER MOUSE USERS
            For Each oCB In mcolCBObjects.Values
                oCB.UpdatePointer(maMouse(mnIndex).nMousePointer)
            Next
        End With
    End Sub


    ' Sets the pointer state that is returned if IsBusy is false.
    Public Property DefaultMousePointer() As enuMousePointers Implements INSMouse.DefaultMousePointer
        Get
            Dim sOrigin As String = String.Empty
            Try
                DefaultMousePointer = maMouse(0).nMousePointer
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get
        Set(ByVal nPointer As enuMousePointers)
            'CHANGE THE DEFAULT POINTER
            maMouse(0).nMousePointer = nPointer
            ' A new default shows at once only when no busy level is active. Otherwise it appears
            ' when the last Done returns to slot 0.
            If mnIndex = 0 Then UpdateMouse()
        End Set
    End Property

    ' Sets all settings back to their defaults
    Sub Reset() Implements INSMouse.Reset
        Dim sOrigin As String = String.Empty
        Try
            'SET UP THE DEFAULTS
            mnIndex = 0
            ' Reset drops all levels at once and writes only to the form. Listeners are not
            ' notified, because UpdateMouse is not called.
            maMouse(0).nMousePointer = enuMousePointers.enuDefault
            'UPDATE THE FORM
            If mfrmMouseForm IsNot Nothing Then mfrmMouseForm.MousePointer = enuMousePointers.enuDefault
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
        End Try
    End Sub


    ' End the current hour busy state
    Sub done() Implements INSMouse.Done
        Dim sOrigin As String = String.Empty
        Try
            ' Slot 0 holds the default and is never popped, so extra Done calls leave the index at
            ' 0. UpdateMouse still runs, so listeners are told the pointer again.
            If mnIndex > 0 Then
                'MAKE SURE WE RELEASE REFERENCES TO THE MOUSE ICON
                maMouse(mnIndex).icMouseIcon = Nothing
                'REDUCE THE STACK INDEX
                mnIndex = mnIndex - 1
            End If
            'UPDATE THE VISUAL STATUS
            UpdateMouse()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
        End Try
    End Sub

    ' Same as HourGlass
    Sub Busy() Implements INSMouse.Busy
        Dim sOrigin As String = String.Empty
        Try
            ' HourGlass catches and logs its own filtered exceptions, so this handler sees only
            ' those thrown outside its Try.
            HourGlass()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
        End Try
    End Sub

    ' Returns true if currently busy
    ReadOnly Property IsBusy() As Boolean
        Get
            Dim sOrigin As String = String.Empty
            Try
                ' True while any level above the default slot is pushed, whatever pointer that
                ' level shows.
                IsBusy = mnIndex > 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get
    End Property

    ' Sets the pointer to WAIT.  Each call must be offset with an equal
    ' call to Done
    Sub HourGlass() Implements INSMouse.HourGlass
        Dim sOrigin As String = String.Empty
        Try
            ' Each call pushes one level, up to MAX_DEPTH. Calls beyond that are ignored, but
            ' every Done still pops, so past 500 nested calls the pointer drops back before the
            ' outer callers finish.
            If mnIndex < MAX_DEPTH Then
                'CHANGE THE STACK INDEX
                mnIndex = mnIndex + 1
                'CHANGE MOUSE TO TYPE REQUESTED
                maMouse(mnIndex).nMousePointer = enuMousePointers.enuHourGlass
                'UPDATE THE VISUAL STATUS
                UpdateMouse()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
        End Try
    End Sub

    'CHANGES THE MOUSE POINTER
    Property Pointer() As enuMousePointers Implements INSMouse.Pointer
        Get
            Dim sOrigin As String = String.Empty
            Try
                'RETURN CURRENT INDEXED MOUSE POINTER
                Pointer = maMouse(mnIndex).nMousePointer
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get

        Set(ByVal nMousePointer As enuMousePointers)
            ' Setting Pointer pushes a new level instead of replacing the current one, so each set
            ' must be matched by a Done, as with HourGlass.
            If mnIndex < MAX_DEPTH Then
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = nMousePointer
                UpdateMouse()
            End If
        End Set
    End Property

    'GETS/SETS THE MOUSE ICON
    Property MouseIcon() As Cursor Implements INSMouse.MouseIcon
        Get
            Dim sOrigin As String = String.Empty
            Try
                'RETURN CURRENT INDEXED MOUSE ICON
                MouseIcon = maMouse(mnIndex).icMouseIcon
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get

        Set(ByVal oIcon As Cursor)
            ' Setting an icon pushes a level marked enuCustom. The matching Done clears this
            ' slot's icon reference.
            If mnIndex < MAX_DEPTH Then
                mnIndex = mnIndex + 1
                maMouse(mnIndex).nMousePointer = enuMousePointers.enuCustom
                maMouse(mnIndex).icMouseIcon = oIcon
                UpdateMouse()
            End If
        End Set
    End Property

    ' SET the current dragging state of the object that owns this BUSY object.  If
    ' an object does not support dragging, the Dragging state should be set to false,
    ' otherwise all kinds of flickery busy states will result if the owner object
    ' retains a Dragging state of True.
    Property Dragging() As Boolean Implements INSMouse.Dragging
        Get
            Dim sOrigin As String = String.Empty
            Try
                Dragging = mbDragging
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get

        Set(ByVal bDragging As Boolean)
            ' Only stores the flag; the pointer is not updated here.
            mbDragging = bDragging
        End Set
    End Property

    ' Whether the object supports dropping
    Property DropSupported() As Boolean Implements INSMouse.DropSupported
        Get
            Dim sOrigin As String = String.Empty
            Try
                DropSupported = mbDropSupported
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get
        Set(ByVal bDropSupported As Boolean)
            mbDropSupported = bDropSupported
        End Set
    End Property
    ' the form on which the mouse pointer should be set
    Public Property MouseForm() As INSMouseForm
        Get
            Dim sOrigin As String = String.Empty
            Try
                MouseForm = mfrmMouseForm
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
            End Try
        End Get

        Set(ByVal oMouseForm As INSMouseForm)
            ' Replacing the form does not copy the current pointer to it. The new form is updated
            ' on the next UpdateMouse.
            mfrmMouseForm = oMouseForm
        End Set
    End Property

    Public Sub AddNotify(ByVal oMouseCB As INSMouseCB, ByVal sKey As String) Implements INSMouse.AddNotify
        Dim sOrigin As String = String.Empty
        Try
            ' A repeated key keeps the first callback; the new one is silently dropped and does
            ' not replace it.
            If mcolCBObjects.ContainsKey(sKey) Then Exit Sub 'ALREADY THERE

            mcolCBObjects.Add(sKey, oMouseCB)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
        End Try
    End Sub

    Public Sub RemoveNotify(ByVal sKey As String) Implements INSMouse.RemoveNotify
        Dim sOrigin As String = String.Empty
        Try
            ' Removing a key that is not registered does nothing.
            If mcolCBObjects.ContainsKey(sKey) Then
                mcolCBObjects.Remove(sKey)
                Exit Sub
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sOrigin)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOrigin, False)
        End Try
    End Sub

    ' IMPLEMENTATION OF INTERFACE IOTPROCESSSTATUS
    ' Not used but implemented if needed later.
    Private Sub IOTProcessStatus_AnalyzeTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.AnalyzeTime
    End Sub

    ' This process has taken X miliseconds
    Private Sub IOTProcessStatus_PatternsTime(ByVal nNumMiliSeconds As Integer) Implements IOTProcessStatus.PatternsTime
    End Sub

    ' Go away, now
    Private Sub IOTProcessStatus_CancelProcess() Implements IOTProcessStatus.CancelProcess
    End Sub

    ' Render the string sStats (created by the process) to the screen
    Private Sub IOTProcessStatus_DebugStats(ByVal sStats As String) Implements IOTProcessStatus.DebugStats
    End Sub

    ' Process an error with this data
    Private Sub IOTProcessStatus_ProcessError(ByVal sErrorMessage As String) Implements IOTProcessStatus.ProcessError
    End Sub

    ' Is this process cancelable?
    Private Property IOTProcessStatus_ProcessIsCancelable() As Boolean Implements IOTProcessStatus.ProcessIsCancelable
        Get
            Return ProcessIsCancelableGet()
        End Get
        Set(ByVal value As Boolean)
            ProcessIsCancelableSet(value)
        End Set
    End Property
    ''' <summary>
    ''' A function with no body returns False, so this status always reads as not cancelable, and
    ''' the setter keeps nothing.
    ''' </summary>
    Private Function ProcessIsCancelableGet() As Boolean
    End Function
    Private Sub ProcessIsCancelableSet(ByVal bCancelable As Boolean)
    End Sub

    ' Has the process been canceled?  Read, Write
    Private Property IOTProcessStatus_ProcessIsCanceled() As Boolean Implements IOTProcessStatus.ProcessIsCanceled
        Get
            Return ProcessIsCanceledGet()
        End Get
        Set(ByVal value As Boolean)
            ProcessIsCanceledSet(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns False, so a cancel request is never reported as canceled.
    ''' </summary>
    Private Function ProcessIsCanceledGet() As Boolean
    End Function
    Private Sub ProcessIsCanceledSet(ByVal bCancelled As Boolean)
    End Sub

    ' Has the process completed successfully?  Read, Write
    Private Property IOTProcessStatus_ProcessIsDone() As Boolean Implements IOTProcessStatus.ProcessIsDone
        Get
            Return ProcessIsDoneGet()
        End Get
        Set(ByVal value As Boolean)
            ProcessIsDoneSet(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns False, so the process never reads as done through this object.
    ''' </summary>
    Private Function ProcessIsDoneGet() As Boolean
    End Function
    Private Sub ProcessIsDoneSet(ByVal bDone As Boolean)
    End Sub

    ' Text of what the main process is doing
    Private Property IOTProcessStatus_ProcessMajor() As String Implements IOTProcessStatus.ProcessMajor
        Get
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ' A percentage marking how much of the sub-process has completed
    Private Property IOTProcessStatus_ProcessMinorPercent() As Single Implements IOTProcessStatus.ProcessMinorPercent
        Get
            Return ProcessMinorPercentGet()
        End Get
        Set(ByVal value As Single)
            ProcessMinorPercentSet(value)
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 for the sub-process percentage whatever was set.
    ''' </summary>
    Private Function ProcessMinorPercentGet() As Single
    End Function
    Private Sub ProcessMinorPercentSet(ByVal fPercent As Single)
    End Sub

    ' A percentage marking how much of the process has completed
    Private Property IOTProcessStatus_ProcessPercent() As Single Implements IOTProcessStatus.ProcessPercent
        Get

        End Get
        Set(ByVal value As Single)

        End Set
    End Property

    ' The number of seconds since the last update such that you can determine how old this update is
    Private Sub IOTProcessStatus_RTTimeSinceLastUpdate(ByVal nNumSecond As Integer) Implements IOTProcessStatus.RTTimeSinceLastUpdate
    End Sub

    Private Sub IOTProcessStatus_PauseQueue(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseQueue
    End Sub
    Private Sub IOTProcessStatus_DoEvents(ByVal bPauseQueue As Boolean) Implements IOTProcessStatus.DoEvents
    End Sub
    Private Sub IOTProcessStatus_PauseDataServer(ByVal bPause As Boolean) Implements IOTProcessStatus.PauseDataServer
    End Sub
    Private Property IOTProcessStatus_GameSymbol() As String Implements IOTProcessStatus.GameSymbol
        Get
            ' The only process-status member that keeps a value: the last symbol set is returned
            ' unchanged.
            Return msGameSymbol
        End Get
        Set(ByVal sNewGameSymbol As String)
            msGameSymbol = sNewGameSymbol
        End Set
    End Property
End Class
