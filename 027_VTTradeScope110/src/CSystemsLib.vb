' Registers the library with the ZenveLor host: InitError hands the path and log file to
' modOTError.InitError, and the two properties report a fixed library ID and display name. Every
' member wraps its body in the same Try/Catch, whose When filter runs FilterNativeException before
' the stack unwinds, so native details reach sNativeInfo before LogError appends them to the
' managed trace.
Imports ZenveLor
Imports System.Runtime.InteropServices

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Const sPROC As String = "CSystemsLib.InitError"
        Dim sNativeInfo As String

        sNativeInfo = ""
        ' If FilterNativeException returns False the catch is skipped and the exception reaches
        ' the caller; when caught, the error is only logged and the call returns normally.
        Try
            Call ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Const sPROC As String = "CSystemsLib.LibraryID"
            Dim sNativeInfo As String

            sNativeInfo = ""
            Try
                LibraryID = 238
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROC As String = "CSystemsLib.Name"
            Dim sNativeInfo As String

            sNativeInfo = ""
            Try
                Name = "Trade Scope"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
End Class
