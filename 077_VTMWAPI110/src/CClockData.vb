' Wraps an array of tListClock records and a separate count as a read-only object that COM clients
' can use. Count reports the stored count, ClockData reads one record by index, and GetClockData
' hands back the whole array.
Imports ZenveLor
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

<ComClass("304986E2-07C1-4613-9692-CD6C73C13BFF", "6ED8463F-287C-4F6D-A908-03FD30B4E299")> _
Public Class CClockData
   ''' <summary>
   ''' Nothing in this class ties mnCount to the array length, so callers should not assume the two
   ''' agree.
   ''' </summary>
   Private matClock() As tListClock
   Private mnCount As Integer

   Public ReadOnly Property Count() As Integer
      Get
         Dim sError As String = String.Empty

         Try
            Count = mnCount
         Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
         End Try
      End Get
   End Property

   Public ReadOnly Property ClockData(ByVal nIndex As Integer) As tListClock
      Get
         Dim sError As String = String.Empty

         Try
            ClockData = matClock(nIndex)
         Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
         End Try
      End Get
   End Property

   Public Sub GetClockData(ByRef atClock() As tListClock)
      Dim sError As String = String.Empty

      Try
         ' Only the array reference is assigned, not a copy, so a caller that edits the returned
         ' elements changes the records this object serves.
         atClock = matClock
      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
         LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

End Class
