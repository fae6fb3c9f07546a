' Describes a window as the main object sees it: handle, outer and client geometry, state and ID,
' with calls to move, refresh and close it, and a flag that reports whether it has closed.
Option Strict On
<System.Runtime.InteropServices.Guid("D5D74BFA-B8FC-4395-BFC4-3B91E74DBB0A")> _
Public Interface IWindowInfo
   ReadOnly Property Handle() As Integer
   ReadOnly Property Left() As Integer
   ReadOnly Property Top() As Integer
   ReadOnly Property Width() As Integer
   ReadOnly Property Height() As Integer
   ReadOnly Property ScaleLeft() As Integer
   ReadOnly Property ScaleTop() As Integer
   ReadOnly Property ScaleWidth() As Integer
   ReadOnly Property ScaleHeight() As Integer
   Sub MoveIt(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer)
   Sub Refresh()
   Sub Close()
   Property WindowState() As Short
   Property WindowID() As Short

   ReadOnly Property IsFormClosed() As Boolean
End Interface
