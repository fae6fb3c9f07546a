' Declares callbacks for added, deleted and changed graphs, plus a byte-array payload and an
' Integer tag.
Imports System.Runtime.InteropServices

<Guid("AC299F55-4F32-43C2-84F1-E47F0D9335AC")> _
Public Interface IOTGraphNotify

    Sub NotifyGraphAdded(ByVal oGraph As ZenveLor.IOTGraph)
    Sub NotifyGraphDeleted(ByVal oGraph As ZenveLor.IOTGraph)
    Sub NotifyGraphChanged(ByVal oGraph As ZenveLor.IOTGraph)
    Function GraphData() As Byte()
    Property Tag() As Integer

End Interface
