''' <summary>
''' Abstract base for application exceptions: it exposes a read-only error code and a shared helper,
''' GetInnerException. The helper follows InnerException links recursively and returns the deepest
''' exception, or the argument itself when it has none. Each member wraps its work in a handler
''' whose FilterNativeException condition decides whether LogError records the failure. When
''' LogError handles it, the member returns its type's default value.
''' </summary>
Public MustInherit Class CExceptionBase
	Inherits ApplicationException

	Public Const ERROR_CODE_BASE As Integer = CInt(&H80040000 + 10000)

	Private mnErrorCode As Integer
	Public ReadOnly Property ErrorCode() As Integer
		Get
			Dim sMethod As String = String.Empty
			Try
				Return mnErrorCode
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
			End Try
		End Get
	End Property

	Public Shared Function GetInnerException(e As Exception) As Exception
		Dim sMethod As String = String.Empty
		Try
			If (e.InnerException Is Nothing) Then
				Return e
			Else
				Return GetInnerException(e.InnerException)
			End If
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Function
End Class
