' Identifies this library to its host and sets up its error logging. Every member runs its body
' inside a Try block whose filter accepts only what FilterNativeException admits, and logs those
' failures through LogError.
Imports ZenveLor
Imports VTIndi110
Imports System.Runtime.InteropServices

''' <summary>
''' Library descriptor reporting a fixed ID of 210 and the name "TALNERIA". Neither value depends on any
''' state.
''' </summary>
Public Class CSystemsLib
	Inherits CLibraryBase

	''' <summary>
	''' Passes the path and log file name straight to modOTError.InitError, which sets up the
	''' logging that the handlers in this library use.
	''' </summary>
	Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
		Dim sPatResults As String = String.Empty
		Try
        modOTError.InitError(sPath, sLogFile)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPatResults)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPatResults, False)
		End Try
	End Sub

	Public Overrides ReadOnly Property LibraryID() As Integer
		Get
			Dim sPatResults As String = String.Empty
			Try
			Return (210)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPatResults)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPatResults, False)
			End Try
		End Get
	End Property

	Public Overrides ReadOnly Property Name() As String
		Get
			Dim sPatResults As String = String.Empty
			Try
			Return ("TALNERIA")
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPatResults)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPatResults, False)
			End Try
		End Get
	End Property

End Class
