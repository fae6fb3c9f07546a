''' <summary>
''' Exposes error-handling setup and test entry points to COM clients, passing each call to
''' modOTError or storing the arguments in module-level globals. Every method wraps its work in a
''' Try whose filter calls FilterNativeException with the current exception pointers. When that
''' filter returns True, the exception is logged through LogError with its stack trace followed by
''' the native details. When the filter returns False, the exception propagates to the caller.
''' </summary>
<ComClass("FE7A664C-656E-4A17-ACEC-52B48697EC8D", "ED6536E4-FB31-4D96-97DF-5749F8AD44D6")> _
Public Class CBaseLib

   Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String, ByVal oMouse As ZenveLor.INSMouse, ByVal oProcess As ZenveLor.IOTProcessStatus)
      ' sInfo goes to FilterNativeException as its second argument and is then appended to the
      ' logged stack; it starts empty so the logged text is defined even if the filter leaves it
      ' unchanged.
      Dim sInfo As String = String.Empty

      Try
         modOTError.InitError(sPath, sLogFileName)

         ' These assignments run only after modOTError.InitError returns normally; if it throws,
         ' goMouse and goProcess keep their previous values.
         goMouse = oMouse
         goProcess = oProcess

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Sub

   Public Function ErrorOccurred() As Boolean
      Dim sInfo As String = String.Empty

      Try
         ' If an exception is caught here, nothing is assigned, so the function returns the
         ' default False.
         ErrorOccurred = modOTError.ErrorOccurred()
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Function

   Public Sub ResetError()
      Dim sInfo As String = String.Empty

      Try
         modOTError.ResetError()

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Sub

   Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
      Dim sInfo As String = String.Empty

      Try
         ' For example, True raises number -1 and False raises -2; the catch then passes that
         ' number through Err.Number to LogError.
         Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), "CSystemsLib.TestErrorHandling", "Testing error handling")

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Sub

   Public Sub AddFilterException(ByVal sExceptionTypeName As String)
      Dim sInfo As String = String.Empty

      Try
         Call modOTError.AddFilterException(sExceptionTypeName)
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' This overload also passes an error number, so the filter is registered for that number as
   ''' well as for the type name.
   ''' </summary>
   Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
      Dim sInfo As String = String.Empty

      Try
         Call modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Sub

   Public Sub InitSDK(ByVal delCreatePlottable As ZenveLor.DelegateCreatePlottable, _
                      ByVal delLoadPlottableStrategyBlock As ZenveLor.DelegateLoadPlottableStrategyBlock)
      Dim sInfo As String = String.Empty

      Try
         ' Both delegates are only stored here; this method never invokes them.
         gdelCreatePlottable = delCreatePlottable
         gdelLoadPlottableStrategyBlock = delLoadPlottableStrategyBlock

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
         Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInfo, False)
      End Try
   End Sub
End Class
