''' <summary>
''' Callback passed to INSMouse.AddNotify; it receives an enuMousePointers value.
''' </summary>
<System.Runtime.InteropServices.Guid("5A1600A2-BE97-43BA-945D-760FBD50BA48")> _
Public Interface INSMouseCB
    Sub UpdatePointer(ByVal nPointer As enuMousePointers)
End Interface
