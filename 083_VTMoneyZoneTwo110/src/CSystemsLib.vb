' Identifies this library to the host with a fixed ID, a display name and a menu category, and
' forwards error-log setup to ZenveLor's own InitError. Each member wraps its work in the same
' native-exception filter and logging.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase


    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Const sPROC_NAME As String = "InitError"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            ' Qualified with ZenveLor so the call reaches the namespace-level InitError; left
            ' unqualified, the name would resolve to this overriding method and recurse.
            Call ZenveLor.InitError(sPath, sLogFile)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Sub
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Const sPROC_NAME As String = "LibraryID"

            Dim sNATIVE_STACK As String = String.Empty

            Try

                ' Assigning to the property name sets the returned value. If the catch ran
                ' instead, the getter would return 0.
                LibraryID = 235

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROC_NAME As String = "Name"

            Dim sNATIVE_STACK As String = String.Empty

            Try

                ' If an exception is caught, the getter returns Nothing instead of the name.
                Name = "Money Zone 2"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Const sPROC_NAME As String = "MenuCategory"

            Dim sNATIVE_STACK As String = String.Empty

            Try
                MenuCategory = "Money Zone"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

            End Try

        End Get
    End Property

End Class
