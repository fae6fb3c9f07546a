' Declares the callback contract for hearing about VBA scripts being deleted or changed. It
' exposes a name, a settable unique ID and a priority, and receives changed script types and
' ProgIDs as parallel arrays.
Option Explicit On

<System.Runtime.InteropServices.Guid("7BDE10D0-9C53-442B-8E69-52CFB35DA076")> _
Public Interface IOTVBAScriptNotify

#Region " Properties "
    ReadOnly Property VBAScriptNotifyName() As String
    Property VBAScriptNotifyUniqueID() As Integer
    ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority
#End Region

#Region " Methods "
    Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)
    ''' <summary>
    ''' Both arrays are ByRef, so an implementer may resize or replace the caller's arrays.
    ''' </summary>
    Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
    Sub VBAScriptChangedFinalCall()
    Sub DelegatesUpdated(nType As enuVBACompileProject)
#End Region

End Interface
