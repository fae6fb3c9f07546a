' Exposes error-log setup and checks to COM clients: InitError sets up CFileLog under AppPath,
' ErrorOccurred reads CFileLog's ErrorsOccured flag, and TestErrorHandling raises a test error.
' Each method passes any exception that FilterNativeException accepts to LogError instead of
' letting it reach the caller.
Option Strict On
Option Explicit On 

Imports ZenveLor
Imports VelnoMex.modAppUtils

''' <summary>
''' The two GUIDs are the COM class and interface identifiers; changing them changes the identity
''' that COM clients bind to.
''' </summary>
<ComClass("04BD2BFF-A460-4673-B816-8FF4451D6BBC", "A9E2E663-DCAE-4E0E-B513-374015272C24")> _
Public Class CUtilsLib

    Public Sub InitError(ByVal sLogFileName As String)
        Dim sEx As String = String.Empty
        Try
            'init the error log
            Call CFileLog.Initialize(AppPath, sLogFileName)
        Catch e As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            LogError(e, Err.Number, Err.Description, _
                    e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Dim sEx As String = String.Empty
        Try
            ' If an exception is caught, execution leaves the Catch without a Return, so the
            ' function yields False.
            Return CFileLog.ErrorsOccured
        Catch e As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            LogError(e, Err.Number, Err.Description, _
                    e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Function

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sEx As String = String.Empty

        Try
            ' Raises error number -1 when bErrorHasBeenSolved is True and -2 otherwise; when the
            ' filter lets the Catch run, that number reaches LogError through Err.Number.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CMWUtilsLib.TestErrorHandling", "Testing error handling")
        Catch e As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            LogError(e, Err.Number, Err.Description, _
                    e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try

    End Sub

End Class
