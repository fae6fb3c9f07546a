' Supplies a fixed library ID, display name and menu category to the CLibraryBase framework, and
' hands error-log setup to modOTError. Every member uses the same guard: an exception filter
' collects native exception details, then the error is logged rather than rethrown.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VTIndicators110

Public Class CSystemsLib
    Inherits CLibraryBase

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sNativeStack As String = String.Empty

        ' The When filter runs before the stack unwinds, so the exception pointers still refer to
        ' the live fault; when it returns False, the exception propagates uncaught.
        Try
            Call modOTError.InitError(sPath, sLogFile)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack) = True
            ' Inside Catch, Err is loaded from oEx, and the log joins the managed stack with the
            ' native text in sNativeStack.
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try
                ' If this handler ever ran, the getter would return Integer's default, 0.
                LibraryID = 209
            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack) = True
                Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property


    Public Overrides ReadOnly Property Name() As String

        Get
            Dim sNativeStack As String = String.Empty

            Try
                ' A caught failure leaves Name as Nothing.
                Name = "TALNERIA Systems 2"
            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack) = True
                Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                MenuCategory = "TALNERIA"
            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack) = True
                Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

End Class
