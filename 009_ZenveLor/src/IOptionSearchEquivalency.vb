' Declares a rule that compares leg pair A (LegA1, LegA2) with leg pair B (LegB1, LegB2) through
' an operator. It supports binary serialization and CompareTo.
Option Explicit On

Imports System.IO

<System.Runtime.InteropServices.Guid("43C171D5-9304-4062-A0FB-7DA9794460ED")> _
Public Interface IOptionSearchEquivalency
#Region " Methods "
    Sub ToBinary(oWriter As BinaryWriter)
    Sub FromBinary(oReader As BinaryReader)

    Function CompareTo(oEquivalency As IOptionSearchEquivalency) As Integer
#End Region

#Region " Properties "
    ''' <summary>
    ''' Values follow declaration order, enuLess 0 to enuGreater 4, so appending rather than
    ''' inserting keeps stored numbers valid.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("83090790-0538-4413-B94A-A1A2EB5444C5")> Enum enuLegOperator
        enuLess
        enuLessOrEqual
        enuEqual
        enuGreaterOrEqual
        enuGreater
    End Enum

    Property LegA1() As Integer
    Property LegA2() As Integer
    Property LegB1() As Integer
    Property LegB2() As Integer
    Property LegOperator() As enuLegOperator
#End Region

End Interface
