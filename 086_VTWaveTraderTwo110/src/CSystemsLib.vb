' Forwards error-log setup to modOTError and returns a constant library ID and name, each member
' wrapped in the same catch-filter-log pattern.
Imports ZenveLor

''' <summary>
''' Library descriptor that reports this strategy library's fixed ID and display name to the host.
''' </summary>
Public Class CSystemsLib
    Inherits CLibraryBase
    ''' <summary>
    ''' The path and log file go unchanged to modOTError.InitError; an exception is caught and
    ''' logged only when FilterNativeException returns True, otherwise it propagates to the caller.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        ' Starts empty; the filter fills it while the exception is still in flight, and its text
        ' is appended to the logged stack trace.
        Dim NativeErrorInfo As String = String.Empty

        Try
            modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
        End Try
    End Sub
    Public Overrides ReadOnly Property LibraryID As Integer
        Get
            Dim NativeErrorInfo As String = String.Empty

            Try
                ' Every read returns 227, since the value is a fixed literal.
                LibraryID = 227
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property Name As String
        Get
            Dim NativeErrorInfo As String = String.Empty

            Try
                ' The display name is constant too, so the Try only shares the error pattern.
                Name = "WaveTrader 2"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeErrorInfo, False)
            End Try
        End Get
    End Property
End Class
