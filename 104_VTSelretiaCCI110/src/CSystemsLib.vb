Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndicators110

''' <summary>
''' Library descriptor giving the ID, name and error-log setup for this assembly's systems and
''' stops.
''' </summary>
Public Class CSystemsLib
    Inherits CLibraryBase

    'NAME: Library initialization
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sErr As String = String.Empty

        Try
            modOTError.InitError(sPath, sLogFile)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Library identification
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sErr As String = String.Empty

            Try
                'Please see system library registration for assigned numbers for systems.
                'This number corresponds to the Library ID in Data Downloader.

                'WARNING: IF THIS VALUE IS ALTERED, BOTH DATA DOWNLOADER AND STRATEGY STUDIO
                'MUST BE RESTARTED!!!!!!
                'As a general rule of thumb, never change the Library ID in code.
                'The library ID is determined when in production by the database and is hard coded.
                Return 212

            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                ' If an exception is caught, the property returns 0 rather than 212.
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    'NAME: Library Name
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "SelretiaCCI"

            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property
End Class
