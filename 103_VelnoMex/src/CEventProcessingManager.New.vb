Option Strict Off
Option Explicit On

Partial Public Class CEventProcessingManager

    ''' <summary>
    ''' Starts with no raised events (003 RTManager asks each symbol's priority as its field changes
    ''' arrive; nothing created the list before).
    ''' </summary>
    Public Sub New()
        moEventsPriority = New Dictionary(Of Integer, EventPriority)
    End Sub
End Class
