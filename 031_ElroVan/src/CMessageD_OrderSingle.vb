' Wraps a new-order message of type "D" held as tag=value fields and reads it through typed,
' leg-aware properties built on the inherited GetField, while two Shared CreateMsg overloads build
' such messages as SOH-delimited strings. Readers branch on IsMultiLeg: when tag 167 reads MLEG,
' per-leg lookups go to the repeating tags (600, 609, 623, 624 and others) indexed by nLeg;
' otherwise the top-level tags (55, 167, 38, 54) are read and nLeg is ignored. The encodings
' CreateMsg writes are the ones the readers decode, so changing one side means changing the other.
' ToString, ToStringConfirm, MLegSymbol and UniquePossibleDupeKey are composed from these readers.
Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices


Partial Public Class CMessageD_OrderSingle : Inherits CMessage

    ''' <summary>
    ''' Always returns "D"; UniquePossibleDupeKey puts this value first in the key it builds.
    ''' </summary>
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "D"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Reached only when FilterNativeException accepted the exception; other exceptions
                ' propagate. The log text is the managed stack trace followed by sNativeInfo.
                ' After logging, the getter ends without a Return, so the caller receives Nothing.
                ' Every member in this class closes with this same block, so a logged failure
                ' anywhere yields the default of that member's type (Nothing, False, 0 or the zero
                ' Date).
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "D-OrderSingle"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fixed at True for this message type; no field of the message is read.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fixed at True for this message type, regardless of the message's contents.
    ''' </summary>
    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds MsgType-Account-symbols-OrderID, joining the symbols in leg order with ", ". For
    ''' example, with account "ACC1", legs XYZ then ABC and tag 11 "77", the result is "D-ACC1-XYZ,
    ''' ABC-77". Symbol is used rather than SymbolRaw, so short option symbols appear in their
    ''' rebuilt form. Unlike MLegSymbol, the legs are not sorted, so the same legs listed in another
    ''' order give a different key.
    ''' </summary>
    Public Overrides Function UniquePossibleDupeKey() As String
        Dim n As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sSymbols As String = ""
            For n = 0 To NumLegs - 1
                If (n > 0) Then sSymbols &= ", "
                sSymbols &= Symbol(n)
            Next n

            Return Me.MsgType & "-" & Account() & "-" & sSymbols & "-" & OrderID

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fixed at True for this message type; no field of the message is read.
    ''' </summary>
    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only leg 0 is checked, which for a multi-leg order is the first leg's tag 609. The
    ''' comparison is case-sensitive, and CreateMsg uppercases security types before writing them.
    ''' Any type other than exactly "FUT", including an empty one, gives True.
    ''' </summary>
    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (Me.SecurityType(0) <> "FUT")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Account and OrderID are read raw from tags 1 and 11, then the confirmation text is appended.
    ''' For example: "Account: ACC1; OrderID: 77: BUY 100 shares of XYZ, Market DAY SMART", before
    ''' ToStringBase adds its own wrapping.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return ToStringBase("Account: " & GetField("1") & "; OrderID: " & GetField("11") & ": " & ToStringConfirm())
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' In verbose mode a line break and the OrderID are appended after the confirmation text.
    ''' Otherwise only the confirmation text is passed to ToStringBase.
    ''' </summary>
    Public Overrides Function ToStringFixViewer(ByVal bVerbose As Boolean) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return ToStringBase(ToStringConfirm() & TIIf(bVerbose, vbCrLf & OrderID, ""))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Produces a readable order line: each leg as direction, quantity, noun and symbol, then the
    ''' order type, time in force and route. Example: a single CS leg with 54=1, 77=O, 38=100,
    ''' 55=XYZ, 40=2, 44=10.5, 59=0 and route SMART gives "BUY 100 shares of XYZ, Limit at $10.50
    ''' DAY SMART" under a US current culture. Prices use the "c" format, so the currency symbol and
    ''' separators follow the current culture, not goUSCulture.
    ''' </summary>
    Public Function ToStringConfirm() As String
        Dim nLeg As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sRet As String = ""

            Dim sOrderTypeDesc As String = "???"
            Dim sOrderTypeDescDefault As String
            Dim sTIFDesc As String
            Dim sPluralNounSecurityType As String
            Dim sOrderText As String = ""

            ' Only 1, 2, 3, 4, 5 and B have descriptions. "Z" and "Y" never reach here from
            ' CreateMsg, which rewrites them to 1 and 2. Any other code is shown as "unknown (x)",
            ' and an empty tag as "unknown ()". The price readers return 0 for order types that
            ' carry no price.
            Select Case (Me.GetField("40"))
                Case "1" : sOrderTypeDesc = "Market"
                Case "2" : sOrderTypeDesc = "Limit at " & Format(Me.LimitPrice, "c")
                Case "3" : sOrderTypeDesc = "Stop at " & Format(Me.StopPrice, "c")
                Case "4" : sOrderTypeDesc = "Stop " & Format(Me.StopPrice, "c") & " Limit " & Format(Me.LimitPrice, "c")
                Case "5" : sOrderTypeDesc = "Market on Close"
                Case "B" : sOrderTypeDesc = "Limit on Close at " & Format(Me.LimitPrice, "c")
                Case Else : sOrderTypeDesc = "unknown (" & Me.GetField("40") & ")"
            End Select

            ' Maps codes 0 to 7 to labels, with anything else shown as "unknown (x)". A "Z" or "Y"
            ' order built by CreateMsg arrives here with TIF 2 and is described as "At the
            ' Opening".
            Select Case Me.GetField("59")
                Case "0" : sTIFDesc = "DAY"
                Case "1" : sTIFDesc = "GTC"
                Case "2" : sTIFDesc = "At the Opening"
                Case "3" : sTIFDesc = "IOC"
                Case "4" : sTIFDesc = "FOK"
                Case "5" : sTIFDesc = "GT Crossing"
                Case "6" : sTIFDesc = "GT Date"
                Case "7" : sTIFDesc = "At the Closing"
                Case Else : sTIFDesc = "unknown (" & Me.GetField("59") & ")"
            End Select

            ' CS legs count "shares" and every other security type counts "contracts". The
            ' singular is used whenever the quantity is not above 1, so a quantity of 0 also reads
            ' "share" or "contract".
            For nLeg = 0 To Me.NumLegs - 1
                If (Me.SecurityType(nLeg) = "CS") Then
                    sPluralNounSecurityType = CStr(IIf(Me.Quantity(nLeg) > 1, "shares", "share"))
                Else
                    sPluralNounSecurityType = CStr(IIf(Me.Quantity(nLeg) > 1, "contracts", "contract"))
                End If

                ' Legs are separated by line breaks, with none before the first leg.
                If (nLeg > 0) Then sRet &= vbCrLf
                sRet &= OrderDirection(nLeg) & " " & Me.Quantity(nLeg) & " " & sPluralNounSecurityType & " of " & Me.Symbol(nLeg)
            Next nLeg

            ' A multi-leg order puts the order type on its own line after the legs; a single leg
            ' continues on the same line after ", ".
            If (Me.IsMultiLeg) Then
                sRet &= vbCrLf
            Else
                sRet &= ", "
            End If

            ' The route comes from OrderRoute, so it depends on mbGXisIB choosing between tags 100
            ' and 76.
            sRet &= sOrderTypeDesc & " " & sTIFDesc & " " & Me.OrderRoute
            ToStringConfirm = sRet

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Retrieves tag 11 - OrderID as part of the Order Single
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property OrderID() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return GetField("11")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '*** BEGIN TWS Message properties (fields)

    Public ReadOnly Property NumLegs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The string GetField returns is converted implicitly to Integer, so a non-numeric
                ' tag 555 throws. Messages built by the single-leg CreateMsg carry no 555, and the
                ' "1" passed here is what the loops over NumLegs rely on to visit leg 0 exactly
                ' once.
                Return Me.GetField("555", "1")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' As the Default property, msg(n) means msg.Symbol(n). A multi-leg order reads leg nLeg of tag
    ''' 600; a single-leg order always reads tag 55, whatever nLeg is.
    ''' </summary>
    Default Public ReadOnly Property Symbol(ByVal nLeg As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Dim sSymbolRaw As String
                If (Me.IsMultiLeg) Then
                    sSymbolRaw = Me.GetField("600", nLeg, "")
                Else
                    sSymbolRaw = Me.GetField("55")
                End If

                ' Only OPT legs whose raw symbol is shorter than 21 characters are rebuilt, from
                ' the call flag, the expiration and the strike. The strike is narrowed to Single
                ' by CSng. Raw symbols of 21 characters or more, and all non-option symbols, are
                ' returned unchanged.
                If (Me.SecurityType(nLeg) = "OPT") Then
                    If (sSymbolRaw.Length < 21) Then              ' OFS format (IB-VELVALIA/VELVALIA-IB)
                        Return BuildOptionSymbolOSI(Me.OptCall(nLeg), sSymbolRaw, Me.OptFutExpiration(nLeg), CSng(Me.OptStrikePrice(nLeg)))
                    End If
                End If

                Return sSymbolRaw

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds an order-independent description of the legs: each leg becomes "signed quantity space
    ''' symbol", and the strings are kept sorted and joined with "|". For example, legs BUY 2 XYZ
    ''' and BUY 1 ABC give "1 ABC|2 XYZ" whichever leg comes first in the message.
    ''' </summary>
    Public ReadOnly Property MLegSymbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim asLegsSorted As New List(Of String)
                Dim nIdx As Integer
                Dim sSymbols As String = ""
                Dim nLeg As Integer
                Dim sLeg As String

                For nLeg = 0 To Me.NumLegs - 1
                    ' The quantity is positive for BUY and COVER and negated for every other
                    ' direction, including SHORT and "Unknown_Order_Direction". So SELL 3 XYZ
                    ' becomes "-3 XYZ".
                    sLeg = CStr(TIIf(Me.OrderDirection(nLeg) = "BUY" OrElse Me.OrderDirection(nLeg) = "COVER", Me.Quantity(nLeg), -1 * Me.Quantity(nLeg))) & " " & Me.Symbol(nLeg)

                    ' BinarySearch returns the bitwise complement of the insertion point when the
                    ' string is absent, and Xor with -1 undoes that; for example, -3 becomes 2.
                    ' When an identical string is already present, its index is used as is, so
                    ' duplicate legs are both kept. The sort uses the default string comparer for
                    ' List(Of String).
                    nIdx = asLegsSorted.BinarySearch(sLeg)
                    If (nIdx < 0) Then nIdx = nIdx Xor (-1)
                    asLegsSorted.Insert(nIdx, sLeg)
                Next nLeg

                ' Joins the sorted entries with "|", with no leading or trailing separator. An
                ' order with no legs gives an empty string.
                For nIdx = 0 To asLegsSorted.Count - 1
                    If (nIdx > 0) Then sSymbols &= "|"
                    sSymbols &= asLegsSorted(nIdx)
                Next nIdx

                MLegSymbol = sSymbols

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns "MLEG" for multi-leg orders, otherwise the type of leg 0, which for a single leg is
    ''' tag 167.
    ''' </summary>
    Public ReadOnly Property MLegSecurityType() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sSecurityType As String = ""

                If (Me.IsMultiLeg) Then
                    MLegSecurityType = "MLEG"
                Else
                    Return Me.SecurityType(0)
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property MLegQuantity() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reads the top-level tag 38, which for a multi-leg order is the overall quantity
                ' that CreateMsg writes from nOrderQuantity, separate from the per-leg 623 values.
                ' CInt throws on an empty or non-numeric value.
                Return CInt(Me.GetField("38"))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads only the top-level side in tag 54 and never tag 77, so COVER cannot be told apart from
    ''' BUY here; both come back as "BUY". Use OrderDirection for per-leg directions.
    ''' </summary>
    Public Function MLegOrderDirection() As String
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sSide As String = Me.GetField("54")
            Select Case sSide
                Case "2" : Return "SELL"
                Case "5" : Return "SHORT"
                Case "1" : Return "BUY"
                Case Else : Return "Unknown_Order_Direction"
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as Symbol but without rebuilding short option symbols, so it returns exactly
    ''' what the message carries.
    ''' </summary>
    Public ReadOnly Property SymbolRaw(ByVal nLeg As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (Me.IsMultiLeg) Then
                    SymbolRaw = Me.GetField("600", nLeg, "")
                Else
                    SymbolRaw = Me.GetField("55")
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Compares tag 167 case-insensitively with "MLEG". Nearly every leg-aware member calls this
    ''' first, so tag 167 is read again on each call.
    ''' </summary>
    Public Function IsMultiLeg() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Return (Me.GetField("167").ToUpper() = "MLEG")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Multi-leg orders read tag 609 for the given leg; single-leg orders read tag 167 and ignore
    ''' nLeg. The value is returned as stored, and callers compare it case-sensitively with "OPT",
    ''' "CS" or "FUT".
    ''' </summary>
    Public ReadOnly Property SecurityType(ByVal nLeg As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (Me.IsMultiLeg) Then
                    SecurityType = Me.GetField("609", nLeg, "")
                Else
                    SecurityType = Me.GetField("167")
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Country() As String        ' CURRENTLY NOT SET - use Symbol(nLeg) in the interim.
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Me.GetField("9755")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Exchange() As String       ' CURRENTLY NOT SET - use Symbol(nLeg) in the interim.
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Me.GetField("9756")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ClearingAccount() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Me.GetField("440")        ' only set if not equal to the CustomerID so not reliable like the id field.
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Multi-leg orders read the leg's tag 623, passing "1" as the last argument; single-leg orders
    ''' read tag 38. Both strings are converted implicitly to Integer, so a non-numeric value
    ''' throws.
    ''' </summary>
    Public ReadOnly Property Quantity(ByVal nLeg As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (Me.IsMultiLeg) Then
                    Return Me.GetField("623", nLeg, "1")
                Else
                    Return Me.GetField("38")
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The tag 40 string is converted implicitly to Char, keeping its first character. LimitPrice
    ''' and StopPrice compare this Char against one-character string literals.
    ''' </summary>
    Public ReadOnly Property OrderType() As Char
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Me.GetField("40")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Like OrderType, only the first character of tag 59 is kept. "6" is the value for which
    ''' CreateMsg writes a good-till date into tag 432.
    ''' </summary>
    Public ReadOnly Property TIF() As Char
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Me.GetField("59")    ' time in force
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' First tries the exact yyyyMMdd form that CreateMsg writes into tag 432. Failing that, it
    ''' tries a general date parse under the current culture. Anything else, including an empty tag,
    ''' yields the fixed sentinel date rather than an exception.
    ''' </summary>
    Public ReadOnly Property GoodTillDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sGoodTillDate As String = Me.GetField("432")
                Dim dGoodTillDate As Date

                If Date.TryParseExact(sGoodTillDate, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dGoodTillDate) Then
                    Return dGoodTillDate
                ElseIf IsDate(sGoodTillDate) Then
                    Return CDate(sGoodTillDate)
                Else
                    Return #1/1/1970#          ' device...
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Tag 44 is parsed only for order types 2, 4 and B, the same set for which CreateMsg writes
    ''' it; all other types give 0 without touching the tag. goUSCulture matches the culture the
    ''' builder used to format the price. An empty or malformed 44 on one of these types throws.
    ''' </summary>
    Public ReadOnly Property LimitPrice() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case Me.OrderType
                    Case "2", "4", "B"
                        Return Double.Parse(Me.GetField("44"), goUSCulture)
                    Case Else
                        Return 0
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Tag 99 is parsed only for order types 3 and 4, the same set for which CreateMsg writes it;
    ''' other types give 0.
    ''' </summary>
    Public ReadOnly Property StopPrice() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case Me.OrderType
                    Case "3", "4"
                        Return Double.Parse(Me.GetField("99"), goUSCulture)
                    Case Else
                        Return 0
                End Select

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' mbGXisIB must agree with the bGXisIB flag the message was built with, because CreateMsg
    ''' writes the route into tag 100 when that flag is set and into tag 76 otherwise. Reading the
    ''' other tag yields whatever that tag holds instead of the route.
    ''' </summary>
    Public ReadOnly Property OrderRoute() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (mbGXisIB) Then
                    Return Me.GetField("100")
                Else
                    Return Me.GetField("76")
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returned as the raw string. CreateMsg writes it in the form yyyyMMdd-HH:mm:ss.fff.
    ''' </summary>
    Public ReadOnly Property UTCTransactionTime() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return Me.GetField("60")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True only when the leg's tag 613 (multi-leg) or tag 201 (single-leg) is exactly "1", the
    ''' value CreateMsg writes for a call. For non-option legs the tag is absent and the result is
    ''' False.
    ''' </summary>
    Public ReadOnly Property OptCall(ByVal nLeg As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (Me.IsMultiLeg) Then
                    Return (Me.GetField("613", nLeg, "") = "1")
                Else
                    Return (Me.GetField("201") = "1")
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for non-option legs and for any strike that fails to parse. The inner catch
    ''' swallows every exception from the lookup and the parse, so a 0 here cannot be told apart
    ''' from a missing strike.
    ''' </summary>
    Public ReadOnly Property OptStrikePrice(ByVal nLeg As Integer) As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim dStrikePrice As Double = 0

                Try
                    If (Me.SecurityType(nLeg) = "OPT") Then
                        If (Me.IsMultiLeg()) Then
                            dStrikePrice = Double.Parse(Me.GetField("612", nLeg, ""), goUSCulture)
                        Else
                            dStrikePrice = Double.Parse(Me.GetField("202"), goUSCulture)
                        End If
                    End If
                Catch ex As Exception
                    ' device - handles spaces in strike price...
                End Try
                Return dStrikePrice

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the strike exactly as stored, or an empty string for non-option legs. This is useful
    ''' when the text does not parse as a number.
    ''' </summary>
    Public ReadOnly Property OptStrikePriceString(ByVal nLeg As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sStrikePrice As String = ""
                If (Me.SecurityType(nLeg) = "OPT") Then
                    If (Me.IsMultiLeg()) Then
                        sStrikePrice = Me.GetField("612", nLeg, "")
                    Else
                        sStrikePrice = Me.GetField("202")
                    End If
                End If
                Return sStrikePrice

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptFutExpiration(ByVal nLeg As Integer) As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Non-option legs, and option legs whose date cannot be read, return this sentinel
                ' unchanged.
                Dim dExpDate As Date = #1/1/1970#            ' a device
                If (Me.SecurityType(nLeg) = "OPT") Then
                    Dim sExDate As String

                    If (Me.IsMultiLeg()) Then
                        sExDate = Me.GetField("611", nLeg, "")
                    Else
                        ' A single-leg option stores the year and month (yyyyMM) in tag 200 and
                        ' the day in tag 205, so they are joined here. For example, a day "7"
                        ' formats as "07", completing eight characters. CInt runs outside the
                        ' inner Try, so an empty or non-numeric tag 205 goes to the outer filtered
                        ' catch instead of leaving the sentinel.
                        sExDate = Me.GetField("200") & Format(CInt(Me.GetField("205")), "00")
                    End If
                    Try
                        ' Reorders yyyyMMdd into MM/dd/yyyy, parsed as month/day/year. A value shorter than 8
                        ' characters, or one that is not a date, throws here and is swallowed,
                        ' leaving the sentinel set above.
                        sExDate = sExDate.Substring(4, 2) & "/" & sExDate.Substring(6, 2) & "/" & sExDate.Substring(0, 4)
                        dExpDate = Date.ParseExact(sExDate, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                    End Try
                End If
                Return dExpDate

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the same yyyyMMdd text as OptFutExpiration but returns it unparsed; non-option legs
    ''' give an empty string. An empty tag 205 on a single-leg option throws here as well.
    ''' </summary>
    Public ReadOnly Property OptFutExpirationString(ByVal nLeg As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sExDate As String = ""
                If (Me.SecurityType(nLeg) = "OPT") Then

                    If (Me.IsMultiLeg()) Then
                        sExDate = Me.GetField("611", nLeg, "")
                    Else
                        sExDate = Me.GetField("200") & Format(CInt(Me.GetField("205")), "00")
                    End If
                End If
                Return sExDate

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reverses the encoding CreateMsg writes: side 1 with open/close O gives BUY, 1 with C gives
    ''' COVER, 2 gives SELL and 5 gives SHORT. Multi-leg orders read the leg's tags 624 and 564;
    ''' single-leg orders read tags 54 and 77. A "?" written by CreateMsg for an unrecognized
    ''' direction comes back as "Unknown_Order_Direction".
    ''' </summary>
    Public Function OrderDirection(ByVal nLeg As Integer) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sOrderDirection As String
            Dim sOpenOrClose As String

            If (Me.IsMultiLeg) Then
                sOrderDirection = GetField("624", nLeg, "")
                sOpenOrClose = GetField("564", nLeg, "")
            Else
                sOrderDirection = Me.GetField("54")
                sOpenOrClose = Me.GetField("77")
            End If

            Select Case sOrderDirection
                Case "2" : Return "SELL"
                Case "5" : Return "SHORT"
                ' Only side 1 is split by the open/close flag. A SELL is written with C and a
                ' SHORT with O, but neither flag is checked for sides 2 or 5.
                Case "1" : Return If(sOpenOrClose = "C", "COVER", "BUY")
                Case Else : Return "Unknown_Order_Direction"
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' CreateMsg writes tag 583 as "IBOCAGROUP " followed by the trimmed group ID, and this
    ''' property strips that prefix to return the ID. The prefix check ignores case. A tag without
    ''' the prefix, including one that is present but formatted differently, gives an empty string.
    ''' </summary>
    Public ReadOnly Property OCAGroup() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sGrpID As String = Me.GetField("583")
                If (sGrpID.Length > 0 AndAlso sGrpID.ToUpper().StartsWith("IBOCAGROUP ")) Then
                    sGrpID = sGrpID.Substring("IBOCAGROUP ".Length)
                Else
                    sGrpID = ""
                End If
                Return sGrpID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '*** END TWS Message properties (fields)

    Private mbGXisIB As Boolean


    '==========================  Global low-level message contruction routine  ==========================
    '*** Used by CDataSocket and Filter Console tool CMessageBuilder.

    Public Shared Function CreateMsg(ByVal sCustomerAccount As String, _
                                     ByVal sOrderID As String, _
                                     ByVal sSymbol As String, _
                                     ByVal sCountry As String, _
                                     ByVal sExchange As String, _
                                     ByVal sSecurityType As String, _
                                     ByVal dOptFutExpiration As Date, _
                                     ByVal bOptCall As Boolean, _
                                     ByVal dOptStrikePrice As Double, _
                                     ByVal nOrderQuantity As Integer, _
                                     ByVal sOrderDirection As String, _
                                     ByVal sOrderType As Char, _
                                     ByVal sTIF As Char, _
                                     ByVal dGoodTillDate As Date, _
                                     ByVal dLimitPrice As Double, _
                                     ByVal dStopPrice As Double, _
                                     ByVal sOrderRoute As String, _
                                     ByVal sExecInstructions As String, _
                                     ByVal bHidden As Boolean, _
                                     ByVal sOCAGroupID As String, _
                                     ByVal dUTCTransactionTime As Date, _
                                     ByVal bGXisIB As Boolean) As String
        ' Builds a single-leg order string from typed arguments. Each entry is tag=value ending in
        ' ChrW(1), so concatenated pieces need no extra separator. Optional entries are emitted
        ' only when their condition holds, using the same conditions the reader properties test.
        ' sOrderDirection, sSecurityType, sOCAGroupID and sExecInstructions must not be Nothing,
        ' since ToUpper, Trim and Length are called on them.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sSide As String = ""

            ' Uppercased once so that the "OPT" test and the value written into tag 167 agree,
            ' whatever case the caller passed.
            sSecurityType = sSecurityType.ToUpper()

            Dim sOrderDirection_Upper As String = sOrderDirection.ToUpper()

            ' Each direction becomes a side in tag 54 plus an open/close flag in tag 77. BUY and
            ' COVER share side 1 and differ only by O or C, which is how OrderDirection later
            ' tells them apart. Matching is case-insensitive; any other text writes "?" into both
            ' tags.
            If (sOrderDirection_Upper = "BUY") Then
                sSide = "54=1" & ChrW(1) & _
                        "77=O"
            ElseIf (sOrderDirection_Upper = "SELL") Then
                sSide = "54=2" & ChrW(1) & _
                        "77=C"
            ElseIf (sOrderDirection_Upper = "SHORT") Then
                sSide = "54=5" & ChrW(1) & _
                        "77=O"
            ElseIf (sOrderDirection_Upper = "COVER") Then
                sSide = "54=1" & ChrW(1) & _
                        "77=C"
            Else
                sSide = "54=?" & ChrW(1) & _
                        "77=?"
            End If

            ' Z and Y are shorthand for a market or limit order with TIF 2; they are rewritten
            ' before the message is built, so tag 40 never carries Z or Y. This must run before
            ' the conditions below, which test the rewritten order type and TIF.
            If (sOrderType = "Z"c) Then
                sOrderType = "1"c
                sTIF = "2"c
            ElseIf (sOrderType = "Y"c) Then
                sOrderType = "2"c
                sTIF = "2"c
            End If

            ' Tag 432 is written only for TIF 6, tag 44 only for order types 2, 4 and B, and tag
            ' 99 only for types 3 and 4. Option fields are written only for OPT: tag 200 holds
            ' yyyyMM and tag 205 holds dd, which OptFutExpiration joins back together. Prices use
            ' goUSCulture so the readers can parse them. Tags 21 and 204 are written with constant
            ' values. Tag 583 is written only when the trimmed OCA group ID is non-empty.
            CreateMsg = "9755=" & sCountry & ChrW(1) & _
                        "9756=" & sExchange & ChrW(1) & _
                        "1=" & sCustomerAccount & ChrW(1) & _
                        "11=" & sOrderID & ChrW(1) & _
                        "21=1" & ChrW(1) & _
                        "38=" & nOrderQuantity & ChrW(1) & _
                        "40=" & sOrderType & ChrW(1) & _
                        TIIf(sTIF = "6", "432=" & Format(dGoodTillDate, "yyyyMMdd") & ChrW(1), "") & _
                        TIIf(sOrderType = "2" OrElse sOrderType = "4" OrElse sOrderType = "B", "44=" & dLimitPrice.ToString(goUSCulture) & ChrW(1), "") & _
                        TIIf(sOrderType = "3" OrElse sOrderType = "4", "99=" & dStopPrice.ToString(goUSCulture) & ChrW(1), "") & _
                        sSide & ChrW(1) & _
                        "55=" & sSymbol & ChrW(1) & _
                        "167=" & sSecurityType.ToUpper() & ChrW(1) & _
                        TIIf(sSecurityType = "OPT", "200=" & Format(dOptFutExpiration, "yyyyMM") & ChrW(1) & _
                                                   "201=" & TIIf(bOptCall, "1", "0") & ChrW(1) & _
                                                   "202=" & dOptStrikePrice.ToString(goUSCulture) & ChrW(1) & _
                                                   "205=" & Format(dOptFutExpiration, "dd") & ChrW(1), "") & _
                        "59=" & sTIF & ChrW(1) & _
                        "60=" & Format(dUTCTransactionTime, "yyyyMMdd-HH:mm:ss.fff") & ChrW(1) & _
                        If(bGXisIB, "100=" & sOrderRoute & ChrW(1) & _
                                   "15=USD" & ChrW(1), "76=" & sOrderRoute & ChrW(1)) & _
                        If(sOCAGroupID.Trim().Length > 0, "583=IBOCAGROUP " & sOCAGroupID.Trim & ChrW(1), "") & _
                        "204=0" & ChrW(1) & _
                        TIIf(bHidden, "9140=Y" & ChrW(1), "") & _
                        TIIf(sExecInstructions.Length > 0, "18=" & sExecInstructions & ChrW(1), "")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Builds a multi-leg order: top-level tags as in the single-leg overload, plus a block of leg
    ''' entries that starts with 167=MLEG and 555. Every per-leg array must have at least
    ''' asSymbols.Length entries; abOptCall, adOptFutExpiration and adOptStrikePrice are read only
    ''' for option legs. Unlike the single-leg overload, no tag 9756, tag 55 or top-level tag 77 is
    ''' written, so MLegOrderDirection reports COVER as BUY.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal sCustomerAccount As String, _
                                   ByVal sOrderID As String, _
                                   ByVal sSide As String, _
                                   ByVal asSymbols As String(), _
                                   ByVal sCountry As String, _
                                   ByVal asSecurityType As String(), _
                                   ByVal adOptFutExpiration As Date(), _
                                   ByVal abOptCall As Boolean(), _
                                   ByVal adOptStrikePrice As Double(), _
                                   ByVal nOrderQuantity As Integer, _
                                   ByVal anOrderQuantity As Integer(), _
                                   ByVal asOrderDirection As String(), _
                                   ByVal sOrderType As Char, _
                                   ByVal sTIF As Char, _
                                   ByVal dGoodTillDate As Date, _
                                   ByVal dLimitPrice As Double, _
                                   ByVal dStopPrice As Double, _
                                   ByVal sOrderRoute As String, _
                                   ByVal sExecInstructions As String, _
                                   ByVal bHidden As Boolean, _
                                   ByVal sOCAGroupID As String, _
                                   ByVal dUTCTransactionTime As Date, _
                                   ByVal bGXisIB As Boolean) As String
        Dim n As Integer
        Dim asLegs_OrderDirection_Upper() As String
        Dim sLegs_OrderDirection_Upper As String
        Dim sLegs_SecType_Upper As String
        Dim sSecType As String = ""
        Dim sOrderDirection_Upper As String = ""
        Dim nLeg As Integer
        Dim nGroup As Integer
        Dim nSymbolGroup As Integer 'for phase 0...
        Dim sLegs As String = ""
        Dim sNativeInfo As String = String.Empty

        Try

            ' The overall side maps as in the single-leg overload, but only tag 54 is produced,
            ' with no open/close flag.
            sOrderDirection_Upper = sSide.ToUpper()
            If (sOrderDirection_Upper = "BUY") Then
                sLegs_OrderDirection_Upper = "54=1"
            ElseIf (sOrderDirection_Upper = "SELL") Then
                sLegs_OrderDirection_Upper = "54=2"
            ElseIf (sOrderDirection_Upper = "SHORT") Then
                sLegs_OrderDirection_Upper = "54=5"
            ElseIf (sOrderDirection_Upper = "COVER") Then
                sLegs_OrderDirection_Upper = "54=1"
            Else
                sLegs_OrderDirection_Upper = "54=?"
            End If

            ' One encoded direction is stored per leg, indexed like asSymbols so the emit loop can
            ' pick it up by nLeg.
            ReDim asLegs_OrderDirection_Upper(asSymbols.Length - 1)
            For n = 0 To asSymbols.Length - 1

                ' Arrays are reference types, so this uppercasing also changes the caller's
                ' asSecurityType. Later tests such as the "OPT" comparison rely on the value
                ' already being uppercase.
                asSecurityType(n) = asSecurityType(n).ToUpper()
                sOrderDirection_Upper = asOrderDirection(n).ToUpper()

                If (sOrderDirection_Upper = "BUY") Then
                    asLegs_OrderDirection_Upper(n) = "624=1" & ChrW(1) & _
                                                     "564=O"
                ElseIf (sOrderDirection_Upper = "SELL") Then
                    asLegs_OrderDirection_Upper(n) = "624=2" & ChrW(1) & _
                                                     "564=C"
                ElseIf (sOrderDirection_Upper = "SHORT") Then
                    asLegs_OrderDirection_Upper(n) = "624=5" & ChrW(1) & _
                                                     "564=O"
                ElseIf (sOrderDirection_Upper = "COVER") Then
                    asLegs_OrderDirection_Upper(n) = "624=1" & ChrW(1) & _
                                                     "564=C"
                Else
                    asLegs_OrderDirection_Upper(n) = "624=?" & ChrW(1) & _
                                                     "564=?"
                End If
            Next n

            ' Same Z and Y rewrite as the single-leg overload; it must happen before the
            ' conditions in the final assembly are tested.
            If (sOrderType = "Z"c) Then
                sOrderType = "1"c
                sTIF = "2"c
            ElseIf (sOrderType = "Y"c) Then
                sOrderType = "2"c
                sTIF = "2"c
            End If

            ' Tag 555 is omitted when there are no symbols. In that case NumLegs would fall back
            ' to its default of 1 while no leg entries exist.
            sLegs = "167=MLEG" & ChrW(1) & _
                    If(asSymbols.Length > 0, "555=" & asSymbols.Length & ChrW(1), "")

            '*** Create entries for options..
            nSymbolGroup = 0

            ' Two passes over the legs: pass 0 writes every non-CS leg and pass 1 writes the CS
            ' legs. The message therefore lists legs in that order, not in input order, and leg
            ' indexes read back from the message follow the written order. For example, input [CS
            ' XYZ, OPT XYZ] is written with the OPT leg first.
            Do
                For nLeg = 0 To asSymbols.Length - 1

                    If ((nSymbolGroup = 0 AndAlso asSecurityType(nLeg).ToUpper() <> "CS") OrElse _
                        (nSymbolGroup = 1 AndAlso asSecurityType(nLeg).ToUpper() = "CS")) Then

                        sLegs_SecType_Upper = asSecurityType(nLeg).ToUpper()

                        ' Tag 608 gets a short code: CS gives ES, an OPT leg gives OC or OP
                        ' depending on its call flag, FUT gives FX, and any other type is copied
                        ' as is. Tag 609 always carries the plain uppercased type.
                        If (sLegs_SecType_Upper = "CS") Then
                            sSecType = "ES"
                        ElseIf (sLegs_SecType_Upper = "OPT") Then
                            sSecType = "O" & If(abOptCall(nLeg), "C", "P")
                        ElseIf (sLegs_SecType_Upper = "FUT") Then
                            sSecType = "FX"
                        Else
                            sSecType = asSecurityType(nLeg).ToUpper()
                        End If

                        ' Option legs carry the full yyyyMMdd expiration in tag 611, unlike the
                        ' single-leg split into tags 200 and 205, which matches the multi-leg
                        ' branch of OptFutExpiration. Tag 654 receives the running counter, not
                        ' the input index.
                        sLegs &= "600=" & asSymbols(nLeg) & ChrW(1) & _
                                 "608=" & sSecType & ChrW(1) & _
                                 "609=" & asSecurityType(nLeg).ToUpper() & ChrW(1) & _
                                 If(asSecurityType(nLeg) = "OPT", "611=" & Format(adOptFutExpiration(nLeg), "yyyyMMdd") & ChrW(1) & _
                                                                 "612=" & adOptStrikePrice(nLeg).ToString(goUSCulture) & ChrW(1) & _
                                                                 "613=" & TIIf(abOptCall(nLeg), "1", "0") & ChrW(1), "") & _
                                 "623=" & anOrderQuantity(nLeg) & ChrW(1) & _
                                 asLegs_OrderDirection_Upper(nLeg) & ChrW(1) & _
                                 "654=" & nGroup & ChrW(1)
                        ' nGroup starts at the Integer default of 0 and counts legs in written
                        ' order across both passes. For example, with one OPT leg and one CS leg,
                        ' the OPT leg gets 654=0 and the CS leg gets 654=1.
                        nGroup += 1
                    End If
                Next nLeg
                nSymbolGroup += 1
            Loop While nSymbolGroup <= 1

            ' The top-level fields come first, then the leg block, then the optional hidden and
            ' exec-instruction entries. The per-leg quantities are in the leg block, separate from
            ' nOrderQuantity written into tag 38.
            CreateMsg = "9755=" & sCountry & ChrW(1) & _
                        "1=" & sCustomerAccount & ChrW(1) & _
                        "11=" & sOrderID & ChrW(1) & _
                        "21=1" & ChrW(1) & _
                        "38=" & nOrderQuantity & ChrW(1) & _
                        "40=" & sOrderType & ChrW(1) & _
                        TIIf(sTIF = "6", "432=" & Format(dGoodTillDate, "yyyyMMdd") & ChrW(1), "") & _
                        TIIf(sOrderType = "2" OrElse sOrderType = "4" OrElse sOrderType = "B", "44=" & dLimitPrice.ToString(goUSCulture) & ChrW(1), "") & _
                        TIIf(sOrderType = "3" OrElse sOrderType = "4", "99=" & dStopPrice.ToString(goUSCulture) & ChrW(1), "") & _
                        sLegs_OrderDirection_Upper & ChrW(1) & _
                        "59=" & sTIF & ChrW(1) & _
                        "60=" & Format(dUTCTransactionTime, "yyyyMMdd-HH:mm:ss.fff") & ChrW(1) & _
                        If(bGXisIB, "100=" & sOrderRoute & ChrW(1) & _
                                   "15=USD" & ChrW(1), "76=" & sOrderRoute & ChrW(1)) & _
                        If(sOCAGroupID.Trim().Length > 0, "583=IBOCAGROUP " & sOCAGroupID.Trim & ChrW(1), "") & _
                        "204=0" & ChrW(1) & _
                        sLegs & _
                        TIIf(bHidden, "9140=Y" & ChrW(1), "") & _
                        TIIf(sExecInstructions.Length > 0, "18=" & sExecInstructions & ChrW(1), "")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function


End Class
