' Declares one COM call that switches the current world to a profile path, with an option to force
' a reload.
Imports System.Runtime.InteropServices

<Guid("355B1C3E-FF9B-47E2-9BCE-DDDB7A02B978")> _
Public Interface IWorldManager
    Sub SetCurrentWorld(ByVal sProfilePath As String, ByVal bForceReload As Boolean)
End Interface
