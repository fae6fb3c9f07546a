' Forwards each error-module call to ZenveLor.modOTError inside a Try whose When filter calls
' FilterNativeException with Marshal.GetExceptionPointers(). The filter runs before the stack
' unwinds, so the exception pointers are still available. If the filter returns True, the
' exception is logged and swallowed. If it returns False, the exception travels on to the caller.
Imports System.Runtime.InteropServices
Imports System.Security

Imports ZenveLor.modOTError

''' <summary>
''' Thin wrappers over ZenveLor.modOTError that log native exceptions raised by the underlying
''' calls instead of letting them escape.
''' </summary>
Public Module modInteractiveBrokers

#Region "OpenTickOEError functions"

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ' Starts as an empty string so the log concatenation in the Catch block always has a
        ' string to append.
        Dim sNativeInfo As String = String.Empty
        Try
            ZenveLor.modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The log text is the managed stack trace, a blank line, a header, then whatever
            ' native information the filter left in sNativeInfo. Err.Number and Err.Description
            ' here come from the exception just caught.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                                          & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Dim bReturn As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            bReturn = ZenveLor.modOTError.ErrorOccurred()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                                          & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
        ' Returns False when the underlying call throws and the exception is caught and logged.
        Return bReturn
    End Function

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Passes the type name through unchanged; this wrapper only adds the logging.
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                                          & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This overload also forwards an error number to the matching ZenveLor.modOTError overload.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                                          & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

End Module ' MODINTERACTIVEBROKERS
