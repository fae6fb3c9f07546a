' Wraps the ZenveLor.modOTError calls InitError, ErrorOccurred and both AddFilterException
' overloads, passing their arguments through unchanged. Each wrapper catches only the exceptions
' that FilterNativeException accepts. It hands those to LogError with the managed stack trace
' followed by the native details. Any other exception propagates to the caller.
Option Explicit On

Imports ZenveLor.modOTError

Public Module modBrokerageUI
    'replace OTUtility110.modOTError.InitError with code from modOTError.InitError
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Const sPROCEDURE_NAME As String = "InitError"
        ' Starts empty; any text it holds once the filter has run is added to the logged trace.
        Dim sExtendInfo As String = String.Empty

        ' GetExceptionPointers is called in the When filter because native exception pointers can
        ' only be reached while filtering, before the stack unwinds.
        Try
            ZenveLor.modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtendInfo)
            ' Entering Catch loads Err from ex, so Err.Number and Err.Description describe this
            ' same exception.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtendInfo, False)
        End Try

    End Sub

    'replace OTUtility110.modOTError.ErrorOccurred with code from modOTError.ErrorOccurred
    Public Function ErrorOccurred() As Boolean
        Const sPROCEDURE_NAME As String = "ErrorOccurred"
        Dim sExtendInfo As String = String.Empty

        Try
            ' If an exception is caught here, ErrorOccurred is never assigned and so returns
            ' False, the Boolean default.
            ErrorOccurred = ZenveLor.modOTError.ErrorOccurred()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtendInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtendInfo, False)
        End Try

    End Function

    'replace OTUtility110.modOTError.AddFilterException with code from modOTError.AddFilterException
    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Const sPROCEDURE_NAME As String = "AddFilterException"
        Dim sExtendInfo As String = String.Empty

        Try
            ' Uses the same filter-and-log pattern as InitError.
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtendInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtendInfo, False)
        End Try

    End Sub

    'replace OTUtility110.modOTError.AddFilterException with code from modOTError.AddFilterException
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Const sPROCEDURE_NAME As String = "AddFilterException"
        Dim sExtendInfo As String = String.Empty

        Try
            ' Same pattern as the overload above, and also passes nErrorNr through.
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExtendInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtendInfo, False)
        End Try

    End Sub

End Module
