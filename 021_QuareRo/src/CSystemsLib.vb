' Exposes the advisor library to COM and forwards error setup, querying, resetting and filtering
' to the shared modOTError module, so the library's error handling goes through one place. The
' three overridden properties give the library's fixed identity: ID 0, a display name and an empty
' menu category. Every member wraps its work in the same filtered catch, which lets
' FilterNativeException inspect the exception pointers and fill sNativeException before LogError
' records the stack trace and native details.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

'''''' The CSystemsLib class represents Advisor Library collection
'''' This class is needed only once per Advisor Library
<ComClass("FF49DE77-F08B-4F6E-8188-6B9D05BCBA50", "ED845D4D-F6BB-4F47-B70F-5B76A1EB4FD6")>
Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    ''' <summary>
    ''' Delegates the log path and log file name to modOTError's own InitError. The other members
    ''' here report through the same module.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeException As String = String.Empty
        Try
            ZenveLor.modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    ''' <summary>
    ''' Reports modOTError's error state. If reading it throws and the filter catches, the function
    ''' falls through and returns False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sNativeException As String = String.Empty
        Try
            Return ZenveLor.modOTError.ErrorOccurred()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' Delegates to modOTError, the same module ErrorOccurred reads from.
    ''' </summary>
    Public Sub ResetError()
        Dim sNativeException As String = String.Empty
        Try
            ZenveLor.modOTError.ResetError()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    ''' <summary>
    ''' Raises error -1 when bErrorHasBeenSolved is True and -2 otherwise, so the host can exercise
    ''' the filter and logging path below. Whether the error is caught and logged depends on
    ''' FilterNativeException.
    ''' </summary>
    Public Sub TestErrorHandling(bErrorHasBeenSolved As Boolean)
        Dim sNativeException As String = String.Empty
        Try
            ' IIf returns Object, so Option Strict On requires the explicit CInt.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CSystemsLib.TestErrorHandling", "Testing error handling")
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    ''' <summary>
    ''' Passes an exception type name to modOTError.AddFilterException; the overload below also
    ''' passes an error number.
    ''' </summary>
    Public Sub AddFilterException(sExceptionTypeName As String)
        Dim sNativeException As String = String.Empty
        Try
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    Public Sub AddFilterException(sExceptionTypeName As String, nErrorNr As Integer)
        Dim sNativeException As String = String.Empty
        Try
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed library ID of 0; if the filter catches, the getter returns the Integer default, which
    ''' is also 0.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeException As String = String.Empty
            Try
                Return 0
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Display name reported to the host; a caught exception would make it return Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeException As String = String.Empty
            Try
                Return "Fabrikam's Strategy Library"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The menu category is an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeException As String = String.Empty
            Try
                Return ""
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
    End Property
End Class
