''' <summary>
''' Registers this library with the host. It forwards error-log setup to modOTError and reports a
''' fixed numeric library ID and the name "Guppy". Each member wraps its work in the same
''' native-exception filter and LogError handler used by the stop classes.
''' </summary>
Public Class CSystemsLib
	Inherits ZenveLor.CLibraryBase
	
	Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String) 
		
		Const ksMethod As String = "InitError"
		Dim sException As String = String.Empty
		
		Try
			
			' Passes the log folder and file name supplied by the host straight to
			' modOTError.InitError.
			ZenveLor.modOTError.InitError(sPath, sLogFile)
			
		Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
			ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
		End Try
	End Sub
	
	Public Overrides ReadOnly Property LibraryID() As Integer
		Get
			Const ksMethod As String = "LibryaryID (READONLY)"
			Dim sException As String = String.Empty
			
			Try
				
				Return 232 
				
			Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
				ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
			End Try
		End Get
	End Property
	
	Public Overrides ReadOnly Property Name() As String
		Get
			Const ksMethod As String = "Name (READONLY)"
			Dim sException As String = String.Empty
			
			Try
				
				Return "Guppy"
				
			Catch Exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sException)
				ZenveLor.modOTError.LogError(Exc, Err.Number, Err.Description, Exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sException, False)
			End Try
		End Get
	End Property
	
	
End Class
