' Declares a distance rule between two option legs, Leg1 and Leg2. The rule gives minimum and
' maximum strike and expiration distances as Integers, with binary serialization and CompareTo
' against another distance.
Option Explicit On

Imports System.IO

<System.Runtime.InteropServices.Guid("8A9A436E-48BD-4A3A-8192-B58BCC251DDF")> _
Public Interface IOptionSearchDistance
#Region " Methods "
    Sub ToBinary(oWriter As BinaryWriter)
    Sub FromBinary(oReader As BinaryReader)

    Function CompareTo(oDistance As IOptionSearchDistance) As Integer
#End Region

#Region " Properties "
    Property Leg1() As Integer
    Property Leg2() As Integer
    Property MinStrikeDistance() As Integer
    Property MinExpirationDistance() As Integer
    Property MaxStrikeDistance() As Integer
    Property MaxExpirationDistance() As Integer
#End Region

End Interface
