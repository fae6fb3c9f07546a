Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies the method by which group votes should be tallied
''' </summary>
<Guid("EBB95F49-A10F-4EDF-94C2-B85FA03F7CE5")>
Public Enum enuGroupVotingMethod
    ''' <summary>
    ''' Starts at 1; 0 names no method and is the value of an unset variable.
    ''' </summary>
    enuMajority = 1
    enuAll = 2
    enuPercentage = 3
End Enum
