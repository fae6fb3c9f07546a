' Declares a cancellable task that reports whether it is pending, its percent done and an untyped
' result.
Imports System.Runtime.InteropServices

<Guid("0CFE1F29-90AC-47B5-8EF6-3048BB2867EB")> _
Public Interface IOTProcess

    Function ProcessIsPending() As Boolean
    Sub Cancel()
    ReadOnly Property ProcessResult() As Object
    ReadOnly Property PercentDone() As Short

End Interface
