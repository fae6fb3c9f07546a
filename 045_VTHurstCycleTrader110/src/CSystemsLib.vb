' Identifies this library to the host with a fixed ID of 219 and a display name, and forwards
' error-log setup to the ZenveLor routine. Each member wraps its work in a Try whose Catch runs
' only when FilterNativeException accepts the exception, then logs it with the native details
' gathered in sError.
Imports ZenveLor

Public Class CSystemsLib
	Inherits ZenveLor.CLibraryBase
	
	''' <summary>
	''' Value returned unchanged by LibraryID.
	''' </summary>
	Public Const gnLibraryID As Integer = 219
	
	Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
		Const FUNCTION_NAME As String = "InitError"
		Dim sError As String = String.Empty
		Try
			
			' The call is qualified with ZenveLor so it reaches the base library routine and not
			' this override.
			Call ZenveLor.InitError(sPath, sLogFile)
			
			Exit Sub
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
		End Try
		
	End Sub
	
	''' <summary>
	''' If the filtered Catch runs, the property returns 0, the Integer default, because LibraryID
	''' was never assigned.
	''' </summary>
	Public Overrides ReadOnly Property LibraryID() As Integer
		Get
			Const FUNCTION_NAME As String = "LibraryID.Get"
			Dim sError As String = String.Empty
			Try
				
				LibraryID = gnLibraryID
				
				Exit Property
			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
			End Try
			
		End Get
	End Property
	
	Public Overrides ReadOnly Property Name() As String
		Get
			Const FUNCTION_NAME As String = "Name.Get"
			Dim sError As String = String.Empty
			Try
				
				' Same text as the description name given in CSystemHURST.
				Name = "Hurst Cycle Trader"
				
				Exit Property
			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
			End Try
			
		End Get
	End Property
	
End Class
