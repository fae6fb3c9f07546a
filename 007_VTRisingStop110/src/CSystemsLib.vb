' Identifies this plug-in library to the host and sets up its error logging. InitError passes the
' path and log file name straight to modOTError.InitError. LibraryID reports 0 and Name reports
' the fixed text Rising Stop, the same text as the stop's Summary. Each member wraps its work in
' the same filtered Try block: only exceptions that FilterNativeException accepts are logged with
' the native stack it collects, and any others propagate to the host.
Imports ZenveLor
Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)

        Dim sCurFuncName As String = "InitError"
        Dim sNatCallStack As String = String.Empty


        Try

            modOTError.InitError(sPath, sLogFile)

            Exit Sub

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sCurFuncName As String = "LibraryID"
            Dim sNatCallStack As String = String.Empty

            Try
                LibraryID = 0
                Exit Property

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sCurFuncName As String = "Name"
            Dim sNatCallStack As String = String.Empty

            Try

                Name = "Rising Stop"

                Exit Property

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
            End Try

        End Get
    End Property

End Class
