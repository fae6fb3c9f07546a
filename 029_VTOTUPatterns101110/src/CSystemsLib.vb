' Identifies this library to the host through CLibraryBase overrides: a library ID taken from a
' constant, a fixed display name, and an InitError entry point that passes the log path and file
' name on to modOTError.InitError. Each member wraps its body in the same guarded Try block, which
' catches an exception only when FilterNativeException returns True and then logs it with the
' stack trace and native details.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ZenveLor
#End Region

Public Class CSystemsLib
    Inherits CLibraryBase
    ''' <summary>
    ''' LibraryID returns this constant, so the ID the host sees is set in this one place.
    ''' </summary>
    Public Const gnLibraryID As Integer = 0

#Region "Initialization & Destruction"
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sErrorString As String = String.Empty
        Try
            Call modOTError.InitError(sPath, sLogFile)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorString) = True
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
        End Try
    End Sub

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            ' FilterNativeException fills this string while the catch filter runs, so the native
            ' details are ready when LogError is called.
            Dim sErrorString As String = String.Empty
            Try
                LibraryID = gnLibraryID
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorString) = True
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sErrorString As String = String.Empty
            Try
                Name = "OTU Patterns 101"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorString) = True
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
            End Try

        End Get
    End Property

#End Region

End Class
