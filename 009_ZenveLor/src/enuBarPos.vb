Imports System.Runtime.InteropServices
<Guid("BB70150F-7135-4E99-AB9B-7536C48558E8")> _
Public Enum enuBarPos ' they have to match enuBarPosGrid because we cast from one to the other in CGrid
    ''' <summary>
    ''' Left is 0, Middle 1 and Right 2; the cast carries these exact numbers across.
    ''' </summary>
    enuBarPosLeft = 0
    enuBarPosMiddle
    enuBarPosRight
End Enum
