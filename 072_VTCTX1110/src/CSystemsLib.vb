Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Library entry point that gives the host the id, name and log setup for this library.
''' </summary>
Public Class CSystemsLib : Inherits CLibraryBase


    ''' <summary>
    '''   Initialize error logging for this library
    ''' </summary>
    ''' <param name="sPath">Folder where the log file is to be located</param>
    ''' <param name="sLogFile">Name to give the log file</param>
    ''' <remarks>The VelmeVik base DLL that contains core routines 
    ''' (e.g., classes such as CSystemBase) has internal error logging routines.
    ''' This procedure "hard-wires" the core library's error logging to used this
    ''' library's log file.</remarks>
    Public Overrides Sub InitError(sPath As String, sLogFile As String)
        Dim sNativeStackTrace As String = String.Empty

        Try
            ' Both arguments pass through unchanged to the core library's logger.
            ZenveLor.modOTError.InitError(sPath, sLogFile)

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
        End Try

    End Sub

    Public Overrides ReadOnly Property LibraryID As Integer
        Get
            Dim sNativeStackTrace As String = String.Empty

            Try
                ' Taken from the shared ZenveLor enumeration rather than a literal, so it
                ' tracks that list.
                LibraryID = ZenveLor.enuTradingSystems.ctx1

            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Dim sNativeStackTrace As String = String.Empty

            Try

                ' The host identifies and loads the library by this name, so renaming it
                ' changes what the host finds.
                Name = "CTX-1"

            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
            End Try
        End Get
    End Property
End Class
