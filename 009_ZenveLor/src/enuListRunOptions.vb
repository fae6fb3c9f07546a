Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Purpose: Specifies how lists should be processed
''' </summary>
<Guid("EACA8FDE-E185-428E-B8D3-00A0F1B6DD1C")>
Public Enum enuListRunOptions
    ''' <summary>
    ''' AllListsInProfile is 2; 0 names no option and is the value of an unset variable.
    ''' </summary>
    enuCurrentList = 1
    enuAllListsInProfile
End Enum
