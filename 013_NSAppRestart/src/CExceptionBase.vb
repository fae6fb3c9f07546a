' Abstract base for application exceptions that holds an integer error code and finds the
' innermost exception of a chain. Each member runs its work in a Try whose Catch fires only when
' FilterNativeException returns True for the native exception pointers and the context string; it
' then logs through LogError.
Imports System.Runtime.InteropServices

Public MustInherit Class CExceptionBase
  Inherits System.ApplicationException

#Region "Constants"

  ''' <summary>
  ''' vbObjectError is -2147221504, so the base is -2147211504.
  ''' </summary>
  Public Const ERROR_CODE_BASE As Integer = vbObjectError + 10000

#End Region

#Region "Member Variables"

  Private mnErrorCode As Integer

#End Region

#Region "Construction"

#End Region

#Region "Properties"

  Public ReadOnly Property ErrorCode() As Integer
    Get
      Dim sErrContext As String = String.Empty

      Try
        Return mnErrorCode

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
        ' Once this handler runs, the getter ends without a Return, so the caller gets 0.
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, False)
      End Try
    End Get
  End Property

#End Region

#Region "Public Shared Functions"

  ''' <summary>
  ''' Follows InnerException down to the innermost exception. An exception without an inner one is
  ''' returned as it is.
  ''' </summary>
  Public Shared Function GetInnerException(ByVal e As System.Exception) As System.Exception
    Dim sErrContext As String = String.Empty

    Try
      If (e.InnerException Is Nothing) Then
        Return e

      Else
        ' A with inner B with inner C recurses twice and returns C.
        Return GetInnerException(e.InnerException)

      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
      ' When this handler runs, the function ends without a Return and yields Nothing.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, False)
    End Try
  End Function

#End Region

End Class
