' Declares a small COM contract for user-facing services: RetryRTLogin returning Boolean, a
' message box returning an Integer, logging, and an animation switch.
Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("30886BCC-F4DD-45AD-B501-53C3255C1A38")> _
Public Interface IOTUIDataServer
    Function RetryRTLogin(ByVal sMessage As String, ByVal sTitle As String, ByVal bModifySettings As Boolean) As Boolean
    Function ShowMsgBox(ByVal sPrompt As String, ByVal nButtons As Integer, ByVal sTitle As String) As Integer
    Sub Log(ByVal sMessage As String)
    Sub EnableAnimation(ByVal bEnabled As Boolean)
End Interface
