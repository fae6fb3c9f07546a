' Describes this library to the host through fixed property values: proprietary True, library ID
' 220 and the name NSP-33. InitError passes the path and log file name on to modOTError.InitError.
' Every member wraps its single statement in the same filtered catch that logs native exceptions.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
 Inherits CLibraryBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sFILE As String = ""

        Try

            ' Passes both arguments through unchanged; this class itself keeps no error-log state.
            Call ZenveLor.modOTError.InitError(sPath, sLogFile)

            Exit Sub

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property Proprietary() As Boolean
        Get
            Dim sFILE As String = ""

            Try

                ' Always True; if the filtered handler runs instead, the getter returns the
                ' Boolean default False.
                Proprietary = True
                Exit Property

            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sFILE As String = ""

            Try

                ' Constant 220; an exception reaching the handler would leave the default 0.
                LibraryID = 220
                Exit Property

            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sFILE As String = ""

            Try

                ' Constant display name; after a handled exception the getter returns Nothing.
                Name = "NSP-33"
                Exit Property

            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
            End Try
        End Get
    End Property

End Class
