' Implicit numbering makes Down 0 and Up 1.
Imports System.Runtime.InteropServices

<Guid("86FA86C6-3F23-4327-8395-EE3FD4201264")> _
Public Enum enuDirection
    enuDirectionDown
    enuDirectionUp
End Enum
