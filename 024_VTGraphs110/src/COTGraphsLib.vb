Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' @COMClass(Yes)
''' </summary>
<ComClass("89F15C0B-B75D-4313-9135-32346C92B479", "FE8B4354-C2DB-4BC8-8EB0-370D04363066")>
Public Class COTGraphsLib

    ''' <summary>
    ''' Every public member wraps its call in the same Try/When pattern, so accepted errors are
    ''' logged here instead of reaching the COM host.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ' Starts empty so the log text in the Catch still concatenates if the filter leaves it
        ' unset.
        Dim sNativeCrashStackTrace As String = String.Empty

        ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
        ' refers to the faulting context. If the filter returns False, the exception passes on
        ' to the caller without being logged here.
        Try
            '------------------------
            Call modOTError.InitError(sPath, sLogFileName)
            ' end of functional code
            '------------------------

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeCrashStackTrace)
            ' Err.Number and Err.Description are filled from ex once the Catch is entered.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCrashStackTrace, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        ' Defaults to False, so a caught exception makes this report that no error occurred.
        Dim bAns As Boolean

        Dim sNativeCrashStackTrace As String = String.Empty

        Try
            '------------------------
            bAns = modOTError.ErrorOccurred()
            ' end of functional code
            '------------------------

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeCrashStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCrashStackTrace, False)
        End Try

        Return bAns
    End Function

    Public Sub ResetError()
        Dim sNativeCrashStackTrace As String = String.Empty

        Try
            '------------------------
            Call modOTError.ResetError()
            ' end of functional code
            '------------------------

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeCrashStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCrashStackTrace, False)
        End Try
    End Sub

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        'EXPECTED VALUE: log object generated in debug\ handled error
        '                log entry created for ErrorOccurred (with its transient error log entry);
        '                log entry created for Fn scope leave event
        '                ErrorOccurred(false) shows display message,
        '                if ErrorOccurred(true), no display message.
        '  RE-ENTRANT EXAMPLE
        '  log entries indicate
        '  1) successful entry \ exit (with no errors)
        '     - likely no actual error event occurred; thus, NO LogError event was fired.
        '  -- MODIFY the function to create an error, then re-run the
        '     function to get
        '  2) error-generating entry \ solve-error entry \ successful successive entry \exit
        '  -- temporarily MODIFY the function to throw out of the innermost
        '     function to see how LogError deals with unhandled error scenarios...

        Dim sNativeCrashStackTrace As String = String.Empty

        ' Err.Raise always throws, so the Catch runs whenever the filter accepts. The number
        ' is -1 when bErrorHasBeenSolved is True, otherwise -2.
        Try
            '------------------------
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), _
              "COTGraphsLib.TestErrorHandling", _
              "Testing error handling")
            ' end of functional code
            '------------------------

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeCrashStackTrace)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCrashStackTrace, False)
        End Try
    End Sub

End Class
