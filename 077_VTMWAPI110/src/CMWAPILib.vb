' Exposes COM entry points for starting file logging, asking whether CFileLog has recorded errors,
' and raising a deliberate test error. Each method uses the same exception filter:
' FilterNativeException receives the native exception pointers and fills sNativeInfo. Only when
' the filter returns true is the exception caught and logged, with that native information
' appended to the managed stack trace.
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ObviRia
Imports ObviRia.CFileLog
Imports VelnoMex
Imports VelnoMex.modAppUtils

''' <summary>
''' CMWAPILib handles various initialization tasks
''' </summary>
<ComClass("93BE07F3-2238-4284-9CC6-CEB7581F4A57", "3D855A56-F33C-4554-B60D-6D3A7B28979E")> _
Public Class CMWAPILib

    ''' <summary>
    ''' Initializes file logging using the given log file name
    ''' </summary>
    Public Sub InitError(ByVal sLogFileName As String)
        Dim sNativeInfo As String = String.Empty
        Try

            CFileLog.Initialize(modAppUtils.AppPath, sLogFileName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns TRUE in case an error occured
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            ' If the filter catches an exception, the function ends without reaching Return and so
            ' gives False.
            Return CFileLog.ErrorsOccured

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Used to test if error handling is working
    ''' </summary>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Raises error number -1 when the flag is true and -2 when it is false, so both
            ' outcomes pass through the same filter and logging path.
            Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), "CMWAPILib.TestErrorHandling", "Testing error handling")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub



End Class
