' Repeats IOTProcess's members under a separate interface identity and adds a StatusMessage
' string, without inheriting IOTProcess.
Imports System.Runtime.InteropServices

<Guid("6C538488-D31C-4C15-A17B-BB93744D698F")> _
Public Interface IOTProcessV2

    Function ProcessIsPending() As Boolean
    Sub Cancel()
    ReadOnly Property ProcessResult() As Object
    ReadOnly Property PercentDone() As Short
    ReadOnly Property StatusMessage() As String

End Interface
