''' <summary>
''' Exposes a form's pointer and its icon as a COM stdole.IPictureDisp; the interface is marked not
''' CLS-compliant.
''' </summary>
<System.CLSCompliant(False), System.Runtime.InteropServices.Guid("D2DBCD1F-0A1F-4821-AE20-74638A807FF7")> _
Public Interface INSMouseForm
    Property MousePointer() As enuMousePointers
    Property MouseIcon() As stdole.IPictureDisp
End Interface
