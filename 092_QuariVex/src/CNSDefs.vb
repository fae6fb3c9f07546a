' Defines two value types for market symbols: TypeSymbol names an instrument by symbol, country,
' exchange and type, and TypeHistoryInfo pairs one with stored history details. TypeSymbol turns
' that identity into several forms: semicolon-joined keys, a compact key that encodes the exchange
' through ExchangeNameToCode and the type as two digits, a bracketed SQL filter, a binary record,
' and the imported tSymbol structure. FromBinary must read fields in the same order ToBinary
' writes them. Every method wraps its body in the same guarded handler, so a failure it catches is
' logged and the method returns its default value instead of throwing.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Value type, so an assignment copies every field. CompareTo orders by symbol, country, exchange
''' and then type, the same order in which Key joins them.
''' </summary>
Public Structure TypeSymbol
    Implements IComparable
    Public sSymbol As String
    Public sName As String
    Public sCountry As String
    Public sExchange As String
    Public sSector As String
    Public sGroup As String
    Public sSubGroup As String
    Public nType As enuSymbolType
    ''' <summary>
    ''' Flag set of the kind SymbolClassEnum returns, so the group and ETF bits can both be present.
    ''' </summary>
    Public nClass As enuSymbolClass
    Public bOptionable As Boolean

    ''' <summary>
    ''' Sets the four descriptive strings to empty so that Size and ToBinary can use sName without a
    ''' Nothing check. nClass and bOptionable keep their defaults. A TypeSymbol made without this
    ''' constructor has every string as Nothing, and Size and CompareTo then throw
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType)
        Me.sSymbol = sSymbol
        Me.sCountry = sCountry
        Me.sExchange = sExchange
        Me.nType = nType
        sName = ""
        sSector = ""
        sGroup = ""
        sSubGroup = ""
    End Sub

    Function Key() As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' For symbol "ABC", country "US", exchange "NYSE" and a type whose value is 3, the
            ' result is "ABC;US;NYSE;3", with the type written as its number.
            Key = sSymbol & ";" & sCountry & ";" & sExchange & ";" & nType
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            ' This handler runs only when FilterNativeException returns True; otherwise the
            ' exception leaves the method. When it does run, the error is logged and Key returns
            ' Nothing because the result was never assigned. The same pattern repeats in every
            ' method below.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Function TypeKey() As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Leaves out country and exchange, so one symbol and type listed on two exchanges
            ' share a single TypeKey.
            TypeKey = sSymbol & ";" & nType
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Function DBKey() As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Worked case: country "US", exchange "NYSE" mapped to "SC", type value 3 formatted as
            ' "03", and symbol "ABC" give "USSC03ABC". An exchange that ExchangeNameToCode does
            ' not know raises CNSException there.
            DBKey = sCountry & ExchangeNameToCode(sExchange) & Format(CInt(nType), "00") & sSymbol
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Sub FromBinary(ByVal oBin As BinaryReader)
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Reads the fields in exactly the order ToBinary writes them. sSector, sGroup,
            ' sSubGroup, nClass and bOptionable are not part of the record and keep whatever
            ' values they already had.
            sSymbol = StringFromBinary(oBin)
            sName = StringFromBinary(oBin)
            sCountry = StringFromBinary(oBin)
            sExchange = StringFromBinary(oBin)
            ' The type is stored in one byte, so only type values from 0 to 255 survive a round
            ' trip.
            nType = oBin.ReadByte()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Sub

    Sub ToBinary(ByVal oBin As BinaryWriter)
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Symbol, name, country, exchange and then the type byte; FromBinary depends on this
            ' order.
            StringToBinary(sSymbol, oBin)
            StringToBinary(sName, oBin)
            StringToBinary(sCountry, oBin)
            StringToBinary(sExchange, oBin)
            ' CByte throws OverflowException for a type value outside 0 to 255.
            oBin.Write(CByte(nType))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Sub

    Function Size() As Integer
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Len of a Byte is 1, so the result is 4 plus the character counts of the four strings
            ' plus 1. For "ABC", "", "US" and "NYSE" that is 4 + 3 + 0 + 2 + 4 + 1 = 14.
            Size = 4 * Len(CByte(0)) + sSymbol.Length + sName.Length + sCountry.Length + sExchange.Length + Len(CByte(nType))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Overrides Function ToString() As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Produces the same text as Key.
            ToString = sSymbol & ";" & sCountry & ";" & sExchange & ";" & nType
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Function ToOTSymbol() As tSymbol
        Dim sSourceFunctionName As String = String.Empty

        ' Only symbol, country, exchange, type and name are carried over. Sector, group, subgroup,
        ' class and the optionable flag are left out.
        Dim tRet As New tSymbol

        Try
            tRet.sSymbol = sSymbol
            tRet.sCountry = sCountry
            tRet.sExchange = sExchange
            tRet.nSymbolType = nType
            tRet.sName = sName

            ToOTSymbol = tRet
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Sub FromOTSymbol(ByVal tOTSymbol As tSymbol)
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Mirrors ToOTSymbol, so the same five fields are overwritten and the rest of this
            ' structure stays unchanged.
            sSymbol = tOTSymbol.sSymbol
            sCountry = tOTSymbol.sCountry
            sExchange = tOTSymbol.sExchange
            nType = tOTSymbol.nSymbolType
            sName = tOTSymbol.sName
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Sub

    Function SQLFilter() As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Text fields go through SQLFixup and are quoted, while the type is written as a bare
            ' integer. Assuming SQLFixup leaves them unchanged, "ABC", "US", "NYSE" and type 3
            ' give [Symbol]='ABC' AND [Country]='US' AND [Exchange]='NYSE' AND [Type]=3.
            SQLFilter = String.Format("[Symbol]='{0}' AND [Country]='{1}' AND [Exchange]='{2}' AND [Type]={3}", SQLFixup(sSymbol), SQLFixup(sCountry), SQLFixup(sExchange), CInt(nType))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Shared Function CharToSymbolType(ByVal cSymbolType As Char) As enuSymbolType
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Upper-casing first means "s" and "S" both give the stock type. SymbolTypeToChar is
            ' the inverse and always returns the upper-case letter.
            Select Case Char.ToUpper(cSymbolType)
                Case "S"c
                    CharToSymbolType = enuSymbolType.enuSymbolTypeStock
                Case "I"c
                    CharToSymbolType = enuSymbolType.enuSymbolTypeIndex
                Case "M"c
                    CharToSymbolType = enuSymbolType.enuSymbolTypeFund
                Case "F"c
                    CharToSymbolType = enuSymbolType.enuSymbolTypeFuture
                Case "G"c
                    CharToSymbolType = enuSymbolType.enuCorp
                Case "O"c
                    CharToSymbolType = enuSymbolType.enuSymbolTypeOption
                Case "X"c
                    CharToSymbolType = enuSymbolType.enuSymbolTypeForex

                Case Else
                    ' This throw happens inside the Try, so whether the caller sees it depends on
                    ' what FilterNativeException decides.
                    Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid symbol type character")
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Shared Function SymbolTypeToChar(ByVal nSymbolType As enuSymbolType) As Char
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Each enumeration value maps back to the letter that CharToSymbolType accepts for it.
            ' Any other value raises CNSException.
            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeStock
                    SymbolTypeToChar = "S"c
                Case enuSymbolType.enuSymbolTypeIndex
                    SymbolTypeToChar = "I"c
                Case enuSymbolType.enuSymbolTypeFund
                    SymbolTypeToChar = "M"c
                Case enuSymbolType.enuSymbolTypeFuture
                    SymbolTypeToChar = "F"c
                Case enuSymbolType.enuCorp
                    SymbolTypeToChar = "G"c
                Case enuSymbolType.enuSymbolTypeOption
                    SymbolTypeToChar = "O"c
                Case enuSymbolType.enuSymbolTypeForex
                    SymbolTypeToChar = "X"c
                Case Else
                    Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid symbol type enumeration value")
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Shared Function ExchangeCodeToName(ByVal sExchangeCode As String) As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Matching ignores case. A Nothing code throws NullReferenceException at ToUpper
            ' before any Case is tested.
            Select Case sExchangeCode.ToUpper
                Case "SC"
                    ExchangeCodeToName = "NYSE"
                Case "2G"
                    ExchangeCodeToName = "AMEX"
                Case "PB"
                    ExchangeCodeToName = "PHLX"
                Case "QZ"
                    ExchangeCodeToName = "NASDAQ"
                Case "BB"
                    ExchangeCodeToName = "NASDAQ-BB"
                Case "QV"
                    ExchangeCodeToName = "NASDAQ-OTC"
                Case "QF"
                    ExchangeCodeToName = "NASDAQ-MF"
                Case "2E"
                    ExchangeCodeToName = "NASDAQ-MM"
                Case "UI"
                    ExchangeCodeToName = "NASDAQ-UIT"
                Case "2C"
                    ExchangeCodeToName = "PHLX"
                Case "OC"
                    ExchangeCodeToName = "OPRA"
                ' "ZZ" is the code used for index listings; the reverse mapping sends "INDEX" back
                ' to it.
                Case "ZZ"
                    ExchangeCodeToName = "INDEX"
                Case Else
                    Throw New CNSException(enuNSError.enuInvalidArgument, "Unknown exchange code: " & sExchangeCode)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Shared Function ExchangeNameToCode(ByVal sExchangeName As String) As String
        Dim sSourceFunctionName As String = String.Empty

        Try
            ' Matching ignores case, as in ExchangeCodeToName. "OTCBB" is an extra name that also
            ' maps to "BB", but "BB" converts back to "NASDAQ-BB", so that name does not
            ' round-trip.
            Select Case sExchangeName.ToUpper
                Case "NYSE"
                    ExchangeNameToCode = "SC"
                Case "AMEX"
                    ExchangeNameToCode = "2G"
                Case "PHLX"
                    ExchangeNameToCode = "PB"
                Case "NASDAQ"
                    ExchangeNameToCode = "QZ"
                Case "NASDAQ-BB"
                    ExchangeNameToCode = "BB"
                Case "NASDAQ-OTC"
                    ExchangeNameToCode = "QV"
                Case "NASDAQ-MF"
                    ExchangeNameToCode = "QF"
                Case "NASDAQ-MM"
                    ExchangeNameToCode = "2E"
                Case "NASDAQ-UIT"
                    ExchangeNameToCode = "UI"
                Case "OTCBB"
                    ExchangeNameToCode = "BB"
                Case "PHLX"
                    ExchangeNameToCode = "2C"
                Case "OPRA"
                    ExchangeNameToCode = "OC"
                Case "INDEX"
                    ExchangeNameToCode = "ZZ"
                Case Else
                    Throw New CNSException(enuNSError.enuInvalidArgument, "Unknown exchange name: " & sExchangeName)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    '****************************************
    'returns class enumerations from data class string
    Shared Function SymbolClassEnum(ByVal sClass As String) As enuSymbolClass
        Dim sSourceFunctionName As String = String.Empty

        Try
            Dim nSymClass As enuSymbolClass = enuSymbolClass.enuDefault ' default to stock class alone
            If sClass IsNot Nothing Then
                sClass = sClass.ToUpper

                ' Markers can be combined. "~grp~x~etf~" is upper-cased and sets both the group
                ' and ETF bits on top of enuDefault. Nothing, or text with neither marker, returns
                ' enuDefault unchanged.
                If sClass.IndexOf("~GRP~") >= 0 Then
                    nSymClass = nSymClass Or enuSymbolClass.enuGroup
                End If
                If sClass.IndexOf("~ETF~") >= 0 Then   ' test for the ETF class
                    nSymClass = nSymClass Or enuSymbolClass.enuETF
                End If
            End If

            SymbolClassEnum = nSymClass
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sSourceFunctionName As String = String.Empty

        Try
            Dim it As TypeSymbol

            Dim ival As Integer
            ' An argument that is not a TypeSymbol makes DirectCast throw InvalidCastException.
            it = DirectCast(obj, TypeSymbol)

            ' String.CompareTo compares by the current culture, not ordinally. A Nothing sSymbol
            ' on this side throws NullReferenceException.
            ival = sSymbol.CompareTo(it.sSymbol)
            If ival <> 0 Then
                CompareTo = ival
                Exit Function
            End If

            ival = sCountry.CompareTo(it.sCountry)
            If ival <> 0 Then
                CompareTo = ival
                Exit Function
            End If

            ival = sExchange.CompareTo(it.sExchange)
            If ival <> 0 Then
                CompareTo = ival
                Exit Function
            End If

            ' Enumeration values compare by their underlying numbers, so type is the last
            ' tie-breaker after the three strings are equal.
            ival = nType.CompareTo(it.nType)
            If ival <> 0 Then
                CompareTo = ival
                Exit Function
            End If

            ' Reached only when all four fields match, which is the same condition under which the
            ' two Key strings are equal.
            CompareTo = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

End Structure

''' <summary>
''' Sorted and compared through its embedded TypeSymbol, so two history entries with the same symbol
''' identity compare as equal whatever their dates or bar counts.
''' </summary>
Public Structure TypeHistoryInfo
    Implements IComparable

    Dim tSymbol As TypeSymbol
    Dim sSector As String
    Dim sGroup As String
    Dim sSubGroup As String
    Dim sFile As String
    Dim nNumBars As Integer
    Dim dStartDate As Date
    Dim dEndDate As Date
    ''' <summary>
    ''' Holds one TypeQuote in the form that unit defines.
    ''' </summary>
    Dim tLastBar As TypeQuote
    Dim fPrevClose As Single
    Dim sInverseSymbol As String
    Dim fBeta As Single

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sSourceFunctionName As String = String.Empty

        Try
            If TypeOf obj Is TypeHistoryInfo Then
                ' Accepts three kinds of argument: another TypeHistoryInfo, a bare TypeSymbol, or
                ' a string. The first two use the full four-field TypeSymbol order.
                CompareTo = tSymbol.CompareTo(CType(obj, TypeHistoryInfo).tSymbol)
            ElseIf TypeOf obj Is TypeSymbol Then
                CompareTo = tSymbol.CompareTo(CType(obj, TypeSymbol))
            Else
                ' A string is compared with the symbol text alone, so entries that differ only in
                ' country, exchange or type all compare equal to it. An argument of any other type
                ' makes DirectCast throw InvalidCastException.
                CompareTo = tSymbol.sSymbol.CompareTo(DirectCast(obj, String))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSourceFunctionName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceFunctionName, False)
        End Try
    End Function

End Structure
