Imports System.Runtime.InteropServices
''' <summary>
''' dp is a reference, so copying this structure copies only the reference.
''' </summary>
<Guid("D894FCE4-93FB-4E0B-AB8F-B3301461C8CB")> _
Public Structure TypeCCSymbol
    Dim dp As IOTDP        'D, O, B, S
    Dim fnDate As Date
End Structure
