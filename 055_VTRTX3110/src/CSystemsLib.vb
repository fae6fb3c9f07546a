' Describes the system library to its host: it sets up error logging through modOTError and
' reports a fixed library ID and display name. Each member wraps its work in the same filtered
' catch the systems use, so only exceptions accepted by FilterNativeException are logged here.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports QuareRo

Public Class CSystemsLib
    Inherits CLibraryBase

    ''' <summary>
    ''' Forwards the path and log file name unchanged to modOTError.InitError.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)

        Dim NativeCodeErrorText As String = String.Empty

        Try
            Call modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property LibraryID As Integer
        Get

            Dim NativeCodeErrorText As String = String.Empty

            Try
                ' Fixed ID reported for every instance of the library.
                LibraryID = 252
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get

            Dim NativeCodeErrorText As String = String.Empty

            Try
                ' Fixed display name reported for every instance of the library.
                Name = "RTX-3"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
            End Try

        End Get
    End Property

End Class
