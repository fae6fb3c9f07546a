' Identifies this systems library to the host by a fixed numeric ID and a display name, and passes
' the host's log path and log file name on to the shared error module. Each member runs inside the
' same filtered catch, so an error is logged and the member then returns its type's default value.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits CLibraryBase

    ' library identificiation
    Public Const gnLibraryID As Integer = 240

    ''' <summary>
    ''' Forwards the path and log file name unchanged to modOTError.InitError; an error raised
    ''' during that call is logged through the same module.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sDebug As String = String.Empty ' must be initialized

        Try
            modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the constant gnLibraryID, 240, which falls inside the 100 to 999 range noted below.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sDebug As String = String.Empty ' must be initialized

            Try
                Return gnLibraryID ' Assign a unique ID between 100-999.
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sDebug As String = String.Empty ' must be initialized

            Try
                Return "Top Gun Training"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
            End Try
        End Get
    End Property
End Class
