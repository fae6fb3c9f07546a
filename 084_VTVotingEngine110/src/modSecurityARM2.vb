Imports System.Runtime.CompilerServices

''' <summary>
''' The ARM2 tolerance that the licence grants the ARM2 blocks. The licence object (090's
''' CSecurity) keeps no ARM2 tolerance among its grants, so none is granted: 0.
''' </summary>
Friend Module modSecurityARM2
    <Extension()> _
    Friend Function ARM2Tolerance(ByVal oSecurity As CSecurity) As Integer
        Return 0
    End Function
End Module
