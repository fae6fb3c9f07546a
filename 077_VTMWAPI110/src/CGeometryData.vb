' Holds an array of tGeometry records and a count as a read-only result object for COM clients.
' The constructor is Friend, so only code inside the assembly creates one, as CGeometryHistory
' does for each history record. Clients read the records by count, by index, or as the whole
' array.
Imports ZenveLor
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

<ComClass("27EF19BD-06EA-4981-A2E5-5991F3F82235", "60BBEA1F-87B3-4439-B5E8-9118C7DAEE32")> _
Public Class CGeometryData
   Private matGeometry() As tGeometry
   Private mnCount As Integer

   Friend Sub New(ByVal atGeometry() As tGeometry, ByVal nCount As Integer)
      ' The array reference and the count are stored exactly as passed, with no copy and no check
      ' that nCount matches the array length.
      matGeometry = atGeometry
      mnCount = nCount
   End Sub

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

   Public ReadOnly Property GeometryData(ByVal nIndex As Integer) As tGeometry
      Get
         Dim sError As String = String.Empty

         Try
            GeometryData = matGeometry(nIndex)
         Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
         End Try
      End Get
   End Property

   Public Sub GetGeometryData(ByRef atGeometry() As tGeometry)
      Dim sError As String = String.Empty

      Try
         ' The stored array reference itself is returned, so edits through it change what
         ' GeometryData returns.
         atGeometry = matGeometry
      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
         LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

End Class
