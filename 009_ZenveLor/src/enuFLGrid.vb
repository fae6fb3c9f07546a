' Grid kinds as powers-of-two bit flags, so several can be combined with Or and tested with And.
Imports System.Runtime.InteropServices

<Guid("F83472A0-40FC-4F81-8423-4EFA78354824")>
Public Enum enuFLGrid
    GRID_FOCUS = 1
    GRID_EASY = 2
    GRID_USER = 4
    GRID_WORDEN = 8
    GRID_WATCH = 16
    GRID_GROUP = 32
End Enum
