Imports System.Runtime.InteropServices
<Guid("64F0D12B-72E1-46C4-AFA7-08B6495400EA")> _
Public Enum enuBoxStyle
    ''' <summary>
    ''' enuBoxStyleNone is 0, which is the value of an unset field.
    ''' </summary>
    enuBoxStyleNone         ' Not used.
    enuBoxStyleSimple       ' O,C,[X]
    enuBoxStyleX            ' X
    enuBoxStyleBoth         ' O,C,X
End Enum
