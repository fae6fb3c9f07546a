Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Purpose: Determines when modeling data should be updated.
''' </summary>
<Guid("34A9DBA0-EEDC-4228-994B-F6C2E649ECEE")>
Public Enum enuModelingDataUpdate
    ''' <summary>
    ''' Zero marks no choice; OnFirstUse is 1, OpenProfile 2 and Manual 3.
    ''' </summary>
    enuInvalid = 0
    enuOnFirstUse
    enuOpenProfile
    enuManual
End Enum
