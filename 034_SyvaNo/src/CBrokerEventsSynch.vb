' Holds one delegate for each account, order and position event, together with a UserControl whose
' thread runs marshalled calls. Initialize must come before Invoke, because Invoke posts the
' delegate to the stored control and then blocks until that control's thread has run it. Dispose
' only drops the control reference and suppresses finalization; the delegate fields keep their
' values. Invoke accepts any delegate with its argument array, not only the stored ones, and it
' has no Try/Catch, so its exceptions reach the caller.
Option Explicit On
Option Strict On
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

Public Class CBrokerEventsSynch
    Implements IDisposable

#Region "AppDomainBoundary"
    'SYSTEM-WIDE DEFINES
    Private Const TIME_OUT As Integer = 30

	'GUI -> broker component communication delegates
    Public Delegate Sub AccountAdded(ByVal oAccount As ZenveLor.IAccount)
    Public Delegate Sub AccountRemoved(ByVal oAccount As ZenveLor.IAccount)
    Public Delegate Sub AccountUpdated(ByVal oAccount As ZenveLor.IAccount)
    Public Delegate Sub AccountDefaultChanged(ByVal oAccount As ZenveLor.IAccount)

    ''' <summary>
    ''' These public fields are Nothing until Initialize sets them. The class stores them but never
    ''' calls them itself.
    ''' </summary>
    Public mdelAccountAdded As AccountAdded
    Public mdelAccountRemoved As AccountRemoved
    Public mdelAccountUpdated As AccountUpdated
    Public mdelAccountDefaultChanged As AccountDefaultChanged

    Public Delegate Sub OrderAcknowledged(ByVal oOrder As ZenveLor.IOrder)
    Public Delegate Sub OrderExecuted(ByVal oOrder As ZenveLor.IOrder)
    Public Delegate Sub OrderHistoryAdded(ByVal oOrder As ZenveLor.IOrder)
    Public Delegate Sub OrderRemoved(ByVal oOrder As ZenveLor.IOrder)
    Public Delegate Sub OrderSubmitted(ByVal oOrder As ZenveLor.IOrder)

    Public mdelOrderAcknowledged As OrderAcknowledged
    Public mdelOrderExecuted As OrderExecuted
    Public mdelOrderHistoryAdded As OrderHistoryAdded
    Public mdelOrderRemoved As OrderRemoved
    Public mdelOrderSubmitted As OrderSubmitted

    Public Delegate Sub OpenPositionAdded(ByVal oPosition As ZenveLor.IPosition)
    Public Delegate Sub PositionHistoryAdded(ByVal oPosition As ZenveLor.IPosition)
    Public Delegate Sub OpenPositionRemoved(ByVal oPosition As ZenveLor.IPosition)
    Public Delegate Sub OpenPositionUpdated(ByVal oPosition As ZenveLor.IPosition)

    Public mdelOpenPositionAdded As OpenPositionAdded
    Public mdelPositionHistoryAdded As PositionHistoryAdded
    Public mdelOpenPositionRemoved As OpenPositionRemoved
    Public mdelOpenPositionUpdated As OpenPositionUpdated

    ''' <summary>
    ''' The control whose creating thread runs the delegates passed to Invoke. It is Nothing before
    ''' Initialize and after Dispose, and Invoke then fails with a NullReferenceException.
    ''' </summary>
    Private moThreadControl As System.Windows.Forms.UserControl

    '************************************************************************************
    '* Name:
    '*      Dispose
    '* Overview:
    '*
    '* OOP:
    '*      Implements IDisposable.Dispose
    '************************************************************************************
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeStack As String = String.Empty

        ' A second call repeats the same two steps with no further effect.
        Try
            'Set thread UserControl = Nothing will cause GC to test
            'whether UC is still alive, will even attempt to terminate
            'it if the UC is a window handle.  VB6 DLL in Netscape
            'will have this behavior, a VB6 DLL in MSDEV environment
            'may not terminate the UC AppDomain context handle, we dont
            'know as of yet
            moThreadControl = Nothing

            'Safely stop GC on this item, it has been manually destroyed
            GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '************************************************************************************
    '* Name:
    '*      Initialize
    '* Overview:
    '*
    '* OOP:
    '************************************************************************************
    Public Sub Initialize(ByVal delAccountAdded As AccountAdded, _
                          ByVal delAccountRemoved As AccountRemoved, _
                          ByVal delAccountUpdated As AccountUpdated, _
                          ByVal delAccountDefaultChanged As AccountDefaultChanged, _
                          ByVal delOrderAcknowledged As OrderAcknowledged, _
                          ByVal delOrderExecuted As OrderExecuted, _
                          ByVal delOrderHistoryAdded As OrderHistoryAdded, _
                          ByVal delOrderRemoved As OrderRemoved, _
                          ByVal delOrderSubmitted As OrderSubmitted, _
                          ByVal delOpenPositionAdded As OpenPositionAdded, _
                          ByVal delPositionHistoryAdded As PositionHistoryAdded, _
                          ByVal delOpenPositionRemoved As OpenPositionRemoved, _
                          ByVal delOpenPositionUpdated As OpenPositionUpdated, _
                          ByVal oThreadControl As System.Windows.Forms.UserControl)
        ' Only copies references. No delegate is checked for Nothing, and calling this again
        ' replaces every delegate and the control together.
        Dim sNativeStack As String = String.Empty

        Try
            mdelAccountAdded = delAccountAdded
            mdelAccountRemoved = delAccountRemoved
            mdelAccountUpdated = delAccountUpdated
            mdelAccountDefaultChanged = delAccountDefaultChanged

            mdelOrderAcknowledged = delOrderAcknowledged
            mdelOrderExecuted = delOrderExecuted
            mdelOrderHistoryAdded = delOrderHistoryAdded
            mdelOrderRemoved = delOrderRemoved
            mdelOrderSubmitted = delOrderSubmitted

            mdelOpenPositionAdded = delOpenPositionAdded
            mdelPositionHistoryAdded = delPositionHistoryAdded
            mdelOpenPositionRemoved = delOpenPositionRemoved
            mdelOpenPositionUpdated = delOpenPositionUpdated

            ' The control must have its window handle created before Invoke runs, since
            ' Control.BeginInvoke throws InvalidOperationException without one.
            moThreadControl = oThreadControl
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '************************************************************************************
    '* Name:
    '*      Invoke
    '* Overview:
    '*
    '* OOP:
    '************************************************************************************
    Public Sub Invoke(ByVal oDelegate As [Delegate], ByVal aoArgs() As Object)
        'Get a handle to the Control's thread
        Dim oResult As IAsyncResult = moThreadControl.BeginInvoke(oDelegate, aoArgs)
        ' BeginInvoke queues the delegate on the control's thread. aoArgs must match the
        ' delegate's parameters, for example a one-element array holding an IOrder for
        ' OrderExecuted.
        Dim oWaitHandle As System.Threading.WaitHandle = oResult.AsyncWaitHandle

        'Thread control message pumps do not buffer-fence
        'memory access, use a memory barrier to establish
        'good code.
        System.Threading.Thread.MemoryBarrier()
        ' Waiting makes the call synchronous for the caller. It must therefore not run on the
        ' control's own thread, because the wait would block the thread that has to run the
        ' delegate. EndInvoke is never called, so no return value comes back.
        If Not oResult.IsCompleted Then
            'Join target threads UI thread for predictable synching
            Call oWaitHandle.WaitOne()
        End If
    End Sub
#End Region
End Class
