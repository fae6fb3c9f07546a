' Confirmation sources are numbered from 0: TimeFrame 0, Index 1, Sector 2, Group 3 and SubGroup
' 4.
Imports System.Runtime.InteropServices
<Guid("39CB1354-61E0-4531-A466-99A57918D537")> _
Public Enum enuDPConfirmation
    enuDPConfirmationTimeFrame
    enuDPConfirmationIndex
    enuDPConfirmationSector
    enuDPConfirmationGroup
    enuDPConfirmationSubGroup
End Enum
