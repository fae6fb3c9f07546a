' Wraps the Windows Forms clipboard for COM callers, pairing a setter and getter for plain text
' and for comma-separated values. Each call runs inside a Try whose When filter passes the native
' exception pointers and sContext to FilterNativeException; when that filter accepts, LogError
' records the stack trace followed by sContext.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError

''' <summary>
''' The ComClass GUIDs fix the COM identity of the class and its interface, so registered COM
''' clients depend on them staying the same.
''' </summary>
<ComClass("FE1431CF-B973-46A7-90A3-27FD5269CB29", "A74D6656-3B6A-48FA-B207-2658F2B50614")> _
<Obsolete("Only to be used from VB6")> _
Public Class CClipBoard
	
	
	
	Public Sub SetText(ByVal sText As String)
		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			System.Windows.Forms.Clipboard.SetText(sText, System.Windows.Forms.TextDataFormat.Text)
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 

	End Sub
	
	Public Function GetText() As String

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			' Testing for the format first makes an empty or non-text clipboard return "" instead
			' of reaching the GetText call.
			If System.Windows.Forms.Clipboard.ContainsText(System.Windows.Forms.TextDataFormat.Text) Then
				GetText = System.Windows.Forms.Clipboard.GetText(System.Windows.Forms.TextDataFormat.Text)
			Else
				GetText = ""
			End If 
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			' If an exception is caught here, GetText is never assigned, so the caller receives
			' Nothing rather than "".
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
		
	End Function
	
	Public Sub SetCommaSeparatedValues(ByVal sText As String)

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			' Stored under the CommaSeparatedValue format, which is the same format
			' GetCommaSeparatedValues checks for and reads.
			System.Windows.Forms.Clipboard.SetText(sText, System.Windows.Forms.TextDataFormat.CommaSeparatedValue)
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
		
	End Sub

	Public Function GetCommaSeparatedValues() As String

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

			If System.Windows.Forms.Clipboard.ContainsText(System.Windows.Forms.TextDataFormat.CommaSeparatedValue) Then
				GetCommaSeparatedValues = System.Windows.Forms.Clipboard.GetText(System.Windows.Forms.TextDataFormat.CommaSeparatedValue)
			Else
				GetCommaSeparatedValues = ""
			End If 

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			' As in GetText, a caught exception leaves the return value as Nothing.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 

	End Function



	
End Class
