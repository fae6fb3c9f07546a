' Declares an option's identity: symbol, underlying, call flag, strike, expiration, unit and type.
' It supports cloning, copying from another IOption, and BinaryWriter/BinaryReader serialization.
' Inheriting IComparable lets implementations be sorted.
Option Explicit On
Option Strict On

Imports System.IO

Public Interface IOption
    Inherits IComparable

   Function Clone() As IOption
   Sub CopyProperties(ByVal oSource As IOption)
   Sub ToBinary(ByVal oWriter As BinaryWriter)
   Sub FromBinary(ByVal oReader As BinaryReader)

#Region " Properties "
   Property Symbol() As String
   Property OldSymbol() As String
   Property UnderlyingSymbol() As String
   ''' <summary>
   ''' Call and Type are bracketed because both are Visual Basic keywords.
   ''' </summary>
   Property [Call]() As Boolean
    Property StrikePrice() As Single
    Property ExpirationDate() As Date
   Property Unit() As Integer
   Property IsFromRealChain() As Boolean
   Property [Type]() As enuOptionType
   ReadOnly Property IsRegular() As Boolean
   ReadOnly Property IsWeekly() As Boolean
   ReadOnly Property IsQuarterly() As Boolean

#End Region

End Interface
