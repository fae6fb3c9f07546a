' Explicit values pin NRecords to 0, PastDate to 1 and All to 2.
Imports System.Runtime.InteropServices

<Guid("79B90E50-B7C0-4336-89E7-46CFD216A670")> _
Public Enum enuDeleteData
    enuDeleteNRecords = 0
    enuDeletePastDate = 1
    enuDeleteAll = 2
End Enum
