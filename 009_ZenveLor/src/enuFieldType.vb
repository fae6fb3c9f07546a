Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Describes field types for data wrapped inside a VarWrapper2 object that can be used by the SDK.
''' </summary>
<Guid("F3FCAA7F-354A-4568-8632-E5B0221D733A")>
Public Enum enuFieldType
    ''' <summary>
    ''' Explicit values 0 to 6; a stored type code keeps its meaning only while these numbers stay
    ''' fixed.
    ''' </summary>
    enuFieldTypeString = 0
    enuFieldTypeDate = 1
    enuFieldTypeBoolean = 2
    enuFieldTypeLong = 3
    enuFieldTypeSingle = 4
    enuFieldTypeDouble = 5
    enuFieldTypeBinary = 6
End Enum
