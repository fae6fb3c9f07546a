' Declares option search settings. They hold an objective and a Highest flag, minimum and maximum
' strike and expiration offsets, and flags for crossing at-the-money, expiration and weekly
' options. Two lists hold equivalency and distance rules. The settings can be cloned, compared,
' serialized to a binary stream and checked through a read-only Dirty flag.
Option Explicit On

Imports System.Collections.Generic
Imports System.IO

<System.Runtime.InteropServices.Guid("C9F7B984-9371-45EB-8AE3-5850871D618A")> _
Public Interface IOptionSearchSettings
#Region " Methods "
    Sub ToBinary(oWriter As BinaryWriter)
    Sub FromBinary(oReader As BinaryReader)

    Function Clone() As IOptionSearchSettings
    Function CompareTo(oSettings As IOptionSearchSettings) As Integer

    ''' <summary>
    ''' Equivalencies and Distances have no setter on this interface, so a caller changes them
    ''' through these two methods or by editing the returned List directly.
    ''' </summary>
    Sub UpdateEquivalencies(listEquivalencies As List(Of IOptionSearchEquivalency))
    Sub UpdateDistances(listDistances As List(Of IOptionSearchDistance))
#End Region

#Region " Properties "
    ''' <summary>
    ''' enuMargin is 0 and enuTotalValue 6, in declaration order.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("64ECE33E-3529-4A51-8B6D-BB7D0B2680CD")> Enum enuOptionSearchObjective
        enuMargin
        enuGainPercent
        enuGainDollar
        enuRiskDollar
        enuRiskPercent
        enuRewardRisk
        enuTotalValue
    End Enum

    ReadOnly Property Dirty() As Boolean

    Property SearchOptionSpace() As Boolean
    Property SearchObjective() As enuOptionSearchObjective
    Property Highest() As Boolean
    Property AllowCrossATM() As Boolean
    Property AllowExpiration() As Boolean
    Property StrikeMinOffset() As Integer
    Property StrikeMaxOffset() As Integer
    Property ExpMinOffset() As Integer
    Property ExpMaxOffset() As Integer
    Property AllowWeeklyOptions() As Boolean
    ReadOnly Property Equivalencies() As List(Of IOptionSearchEquivalency)
    ReadOnly Property Distances() As List(Of IOptionSearchDistance)

#End Region


End Interface
