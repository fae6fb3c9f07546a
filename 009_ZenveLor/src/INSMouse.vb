''' <summary>
''' Declares pointer control for the user interface: busy and hourglass calls, pointer and icon
''' properties, drag and drop flags, and INSMouseCB listeners registered and removed under a string
''' key.
''' </summary>
<System.Runtime.InteropServices.Guid("6E67AE99-B875-4AD0-9392-A91A2785CC4E")> _
Public Interface INSMouse
    Sub Busy()
    Sub Done()
    Sub Reset()
    Sub HourGlass()
    Property DefaultMousePointer() As enuMousePointers
    Property MouseIcon() As Cursor
    Property Pointer() As enuMousePointers
    Property Dragging() As Boolean
    Property DropSupported() As Boolean
    Property MouseForm() As INSMouseForm
    Sub AddNotify(ByVal oMouseCB As INSMouseCB, ByVal sKey As String)
    Sub RemoveNotify(ByVal sKey As String)
End Interface
