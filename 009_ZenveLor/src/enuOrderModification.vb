' Outcome of an order change: 0 for success and 1 to 3 for failure reasons, so any nonzero member
' means the change did not succeed.
Imports System
Imports System.Runtime.InteropServices


<Guid("5EF81A21-34D0-4552-A304-2C758A8D0360")>
Public Enum enuOrderModification
    enuOrderModificationSuccess = 0
    enuOrderModificationUnknownError = 1
    enuOrderModificationAlreadyExecuted = 2
    enuOrderModificationUnknownOrder = 3
End Enum
