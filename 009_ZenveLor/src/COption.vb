' Keeps one option contract's fields behind IOption properties, copies them from any IOption,
' writes and reads them as a fixed binary sequence, and orders contracts by symbol. Clone builds a
' new instance and fills it through CopyProperties. The three Is properties are derived only from
' mnType.
Option Explicit On
Option Strict On

Imports System.IO

''' <summary>
''' An option contract: its symbol, underlying, call or put, strike, expiration and unit, and the
''' kind of expiration (weekly, regular, quarterly).
''' </summary>
Public Class COption
    Implements IOption

    ''' <summary>
    ''' Strings start empty rather than Nothing, so a fresh instance can be written by ToBinary,
    ''' whose BinaryWriter.Write(String) rejects Nothing.
    ''' </summary>
    Private msSymbol As String = String.Empty
    Private msOldSymbol As String = String.Empty
    Private msUnderlyingSymbol As String = String.Empty
    Private mbCall As Boolean
    Private mfStrikePrice As Single
    Private mdExpirationDate As Date
    ''' <summary>
    ''' New instances start with a unit of 100; CopyProperties and FromBinary overwrite it with the
    ''' source's value.
    ''' </summary>
    Private mnUnit As Integer = 100
    Private mbIsFromRealChain As Boolean
    ''' <summary>
    ''' Starting at enuUnknown leaves IsRegular, IsWeekly and IsQuarterly all False until a type is
    ''' set.
    ''' </summary>
    Private mnType As enuOptionType = enuOptionType.enuUnknown

    ''' <summary>
    ''' Every field is a value type or a String, and Strings are immutable, so a later change to
    ''' either copy cannot alter the other.
    ''' </summary>
    Public Function Clone() As IOption Implements IOption.Clone
        Dim oClone As New COption
        oClone.CopyProperties(Me)
        Return oClone
    End Function

    ''' <summary>
    ''' Reads through the IOption properties, so the source may be any implementation. Every field
    ''' is overwritten, including the unit's default.
    ''' </summary>
    Public Sub CopyProperties(ByVal oSource As IOption) Implements IOption.CopyProperties
        msSymbol = oSource.Symbol
        msOldSymbol = oSource.OldSymbol
        msUnderlyingSymbol = oSource.UnderlyingSymbol
        mbCall = oSource.Call
        mfStrikePrice = oSource.StrikePrice
        mdExpirationDate = oSource.ExpirationDate
        mnUnit = oSource.Unit
        mbIsFromRealChain = oSource.IsFromRealChain
        mnType = oSource.Type
    End Sub

    ''' <summary>FromBinary reads the fields back in this order.</summary>
    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements IOption.ToBinary
        oWriter.Write(msSymbol)
        oWriter.Write(msOldSymbol)
        oWriter.Write(msUnderlyingSymbol)
        oWriter.Write(mbCall)
        oWriter.Write(mfStrikePrice)
        ' Date.ToBinary stores the full ticks and the DateTimeKind as an Int64, unlike the OADate
        ' doubles used by the simulation classes; FromBinary restores it with Date.FromBinary.
        oWriter.Write(mdExpirationDate.ToBinary())
        oWriter.Write(mnUnit)
        oWriter.Write(mbIsFromRealChain)
        ' The enum travels as an Int32 and is cast back in FromBinary without checking that it
        ' names a defined member.
        oWriter.Write(CInt(mnType))
    End Sub

    Public Sub FromBinary(ByVal oReader As BinaryReader) Implements IOption.FromBinary
        msSymbol = oReader.ReadString()
        msOldSymbol = oReader.ReadString()
        msUnderlyingSymbol = oReader.ReadString()
        mbCall = oReader.ReadBoolean()
        mfStrikePrice = oReader.ReadSingle()
        mdExpirationDate = Date.FromBinary(oReader.ReadInt64())
        mnUnit = oReader.ReadInt32()
        mbIsFromRealChain = oReader.ReadBoolean()
        mnType = CType(oReader.ReadInt32(), enuOptionType)
    End Sub

    ''' <summary>Options order by their symbols.</summary>
    Public Function CompareTo(ByVal oObj As Object) As Integer Implements IComparable.CompareTo
        ' Uses an ordinal, case-insensitive comparison, so symbols that differ only in letter case
        ' compare as 0. The argument is cast to IOption: an object of another type throws
        ' InvalidCastException, and Nothing fails when its Symbol is read.
        Return String.Compare(msSymbol, CType(oObj, IOption).Symbol, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Property Symbol() As String Implements IOption.Symbol
        Get
            Return msSymbol
        End Get
        Set(ByVal sValue As String)
            msSymbol = sValue
        End Set
    End Property

    Public Property OldSymbol() As String Implements IOption.OldSymbol
        Get
            Return msOldSymbol
        End Get
        Set(ByVal sValue As String)
            msOldSymbol = sValue
        End Set
    End Property

    Public Property UnderlyingSymbol() As String Implements IOption.UnderlyingSymbol
        Get
            Return msUnderlyingSymbol
        End Get
        Set(ByVal sValue As String)
            msUnderlyingSymbol = sValue
        End Set
    End Property

    Public Property [Call]() As Boolean Implements IOption.Call
        Get
            Return mbCall
        End Get
        Set(ByVal bValue As Boolean)
            mbCall = bValue
        End Set
    End Property

    Public Property StrikePrice() As Single Implements IOption.StrikePrice
        Get
            Return mfStrikePrice
        End Get
        Set(ByVal fValue As Single)
            mfStrikePrice = fValue
        End Set
    End Property

    Public Property ExpirationDate() As Date Implements IOption.ExpirationDate
        Get
            Return mdExpirationDate
        End Get
        Set(ByVal dValue As Date)
            mdExpirationDate = dValue
        End Set
    End Property

    Public Property Unit() As Integer Implements IOption.Unit
        Get
            Return mnUnit
        End Get
        Set(ByVal nValue As Integer)
            mnUnit = nValue
        End Set
    End Property

    Public Property IsFromRealChain() As Boolean Implements IOption.IsFromRealChain
        Get
            Return mbIsFromRealChain
        End Get
        Set(ByVal bValue As Boolean)
            mbIsFromRealChain = bValue
        End Set
    End Property

    Public Property [Type]() As enuOptionType Implements IOption.Type
        Get
            Return mnType
        End Get
        Set(ByVal nValue As enuOptionType)
            mnType = nValue
        End Set
    End Property

    ''' <summary>
    ''' Each of the three Is properties tests mnType for one value, so at most one of them is True.
    ''' </summary>
    Public ReadOnly Property IsRegular() As Boolean Implements IOption.IsRegular
        Get
            Return mnType = enuOptionType.enuRegular
        End Get
    End Property

    Public ReadOnly Property IsWeekly() As Boolean Implements IOption.IsWeekly
        Get
            Return mnType = enuOptionType.enuWeekly
        End Get
    End Property

    Public ReadOnly Property IsQuarterly() As Boolean Implements IOption.IsQuarterly
        Get
            Return mnType = enuOptionType.enuQuarterly
        End Get
    End Property
End Class
