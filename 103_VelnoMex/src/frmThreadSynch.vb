Imports ZenveLor

Public Class frmThreadSynch
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#Region " InvokeSafe "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Runs a form method on a forms thread, and returns the result.
    ''' </summary>
    ''' <param name="oMethod">Method to call/exec on the forms thread</param>
    ''' <param name="aoArgs">Arguments to pass to the method</param>
    ''' <param name="nTimeOutMilliSec">Timeout value. Use zero for infinite.</param>
    ''' <param name="oDefaultValue">Value to return in case of a timeout</param>
    ''' <returns>Result of the called method, or the default value</returns>
    ''' -----------------------------------------------------------------------------
    Public Function InvokeSafe(ByVal oMethod As System.Delegate, _
                                ByVal aoArgs() As Object, _
                                ByVal nTimeOutMilliSec As Integer, _
                                ByVal oDefaultValue As Object) As Object
        Dim sException As String = String.Empty
        Dim oResult As Object

        Try
            ' Set inside the Try so that a timeout or a caught fault returns the default.
            oResult = oDefaultValue

            ' Does not block, and the form's handle must already exist.
            Dim oAsyncResult As IAsyncResult = Me.BeginInvoke(oMethod, aoArgs)
            Dim oWaitHandle As System.Threading.WaitHandle = oAsyncResult.AsyncWaitHandle
            ' On timeout the default stands, and the queued call may still run later. A value of
            ' -1 waits without limit.
            If oWaitHandle.WaitOne(nTimeOutMilliSec) Then
                oResult = Me.EndInvoke(oAsyncResult)
            End If
            oWaitHandle.Close()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sException)
            ' The filter reads the native exception details before the stack unwinds; exceptions
            ' it rejects reach the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sException, False)
        End Try

        Return oResult
    End Function

#End Region

#End Region

End Class
