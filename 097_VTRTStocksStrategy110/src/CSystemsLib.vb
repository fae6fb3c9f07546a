' Identifies the strategy library to its host through a fixed numeric ID and a display name, and
' passes error-log setup on to modOTError. Each member wraps its body in the same native-exception
' filter and logging used by the trading systems.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits CLibraryBase
    ''' <summary>
    ''' LibraryID returns this constant, so every instance reports the same ID.
    ''' </summary>
    Public Const gnLibraryID As Integer = 222

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim strNativeStack As String = String.Empty
        Try
            ' sPath and sLogFile are passed on unchanged. This class keeps no state of its own.
            modOTError.InitError(sPath, sLogFile)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim strNativeStack As String = String.Empty
            Try
                Return gnLibraryID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim strNativeStack As String = String.Empty
            Try
                ' The display name is fixed and does not vary between instances.
                Return "RT Stocks Strategy Suite"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, strNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)

            End Try
        End Get
    End Property

End Class
