Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The library of the built-in stops: the voting engine takes the first CLibraryBase of
''' Dlls\VTStops110.dll as the Library of every stop it finds there, and sets up its error log.
''' </summary>
Public Class CStopsLib
    Inherits CLibraryBase

    ''' <summary>
    ''' Returned by LibraryID; the stops give it to InitializeDescription too. The built-in stops
    ''' need no add-on licence.
    ''' </summary>
    Public Const gnLibraryID As Integer = 0

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sNativeStack As String = String.Empty

        Try
            modOTError.InitError(sPath, sLogFile)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return gnLibraryID

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return "Stops"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
End Class
