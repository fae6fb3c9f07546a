Option Strict On
Option Explicit On

Friend Module modMain
    ''' <summary>
    ''' Fixed GUID strings; changing either one changes the identity they name.
    ''' </summary>
    Friend Const CSystemsLibClassId As String = "FF49DE77-F08B-4F6E-8188-6B9D05BCBA50"
    Friend Const CSystemsLibInterfaceId As String = "ED845D4D-F6BB-4F47-B70F-5B76A1EB4FD6"
End Module
