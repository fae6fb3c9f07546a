' Supplies fixed identity values for a library and passes log setup to modOTError. Every member
' runs its body inside a Try whose When filter calls FilterNativeException with the current
' exception pointers, so native details are gathered before the stack unwinds and then appended to
' the logged stack trace.
Imports ZenveLor

''' <summary>
''' Library entry point with a fixed ID and name. Each member logs exceptions that pass its filter
''' through modOTError instead of rethrowing them.
''' </summary>
Public Class CSystemsLib : Inherits CLibraryBase

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
    Dim sExceptionInfo As String = ""
    Try
          Call modOTError.InitError(sPath, sLogFile)
    Exit Sub
  Catch exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo))
      Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sExceptionInfo, False)
  End Try
End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sExceptionInfo As String = ""
            Try
                LibraryID = 201
                Exit Property
            Catch exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo))
                Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sExceptionInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sExceptionInfo As String = ""
            Try
                Name = "Guppy"
                Exit Property
            Catch exc As Exception When (modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo))
                Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sExceptionInfo, False)
            End Try
        End Get
    End Property


End Class
