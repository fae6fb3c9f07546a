' Reads, formats and builds order cancel/replace messages whose contents are held as numbered
' tag/value fields reached through the inherited GetField. Most per-leg accessors first call
' IsMultiLeg, which checks whether field 167 says "MLEG". If it does, they read the repeating
' per-leg fields for the requested leg; if not, they read the single-order fields and ignore the
' leg index. Composite members such as ToStringConfirm, MLegSymbol and UniquePossibleDupeKey loop
' from 0 to NumLegs - 1 over those accessors, and nothing is cached, so every call rereads the
' fields. The two shared CreateMsg overloads go the other way: they reuse the
' CMessageD_OrderSingle builder and append only field 41 carrying the order ID being replaced.
Imports System.Runtime.InteropServices
Imports VelnoMex
Imports ZenveLor

Partial Public Class CMessageG_OrderCancelReplace : Inherits CMessage

#Region "Properties, Methods Inherited From CMessage"

    ''' <summary>
    ''' Fixed at "G" for every instance, and used as the first segment of UniquePossibleDupeKey.
    ''' </summary>
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Const THIS_PROC As String = "MsgType"
            Dim sNativeInfo As String = String.Empty

            Try
                MsgType = "G"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' The Catch filter runs before the stack unwinds, which is why
                ' Marshal.GetExceptionPointers can still see the in-flight exception.
                ' FilterNativeException is handed sNativeInfo, whose text is appended to the
                ' logged stack trace. When the filter returns False the exception is not caught
                ' here and reaches the caller. When it is caught, the member never assigns its
                ' result and so returns its type's default, for example Nothing for a String or 0
                ' for an Integer. Every member in this class repeats this pattern.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const THIS_PROC As String = "Name"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Constant display name that combines the message type letter with a readable
                ' label; it does not depend on any field.
                Name = "G-OrderCancelReplace"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Const THIS_PROC As String = "StoreForResend"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Always True for this message type, whatever the field contents.
                StoreForResend = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Const THIS_PROC As String = "ReProcessPossibleDupes"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Always True for this message type, whatever the field contents;
                ' UniquePossibleDupeKey supplies the key these messages are matched on.
                ReProcessPossibleDupes = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a key from the message type, account, every leg's symbol, the new order ID and the
    ''' order ID being replaced, so two messages get the same key only when all of these match.
    ''' </summary>
    Public Overrides Function UniquePossibleDupeKey() As String
        Const THIS_PROC As String = "UniquePossibleDupeKey"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sSymbols As String = ""

            ' Symbols are joined in leg order with ", ", so the same legs listed in a different
            ' order give a different key, unlike MLegSymbol, which sorts them.
            For iLeg As Integer = 0 To NumLegs - 1
                If iLeg > 0 Then sSymbols = sSymbols & ", "
                sSymbols = sSymbols & Symbol(iLeg)
            Next iLeg

            ' Example: type "G", account "A1", leg symbols "X" and "Y", field 11 "N2" and field 41
            ' "N1" give "G-A1-X, Y-N2-N1".
            UniquePossibleDupeKey = MsgType & "-" & Account() & "-" & sSymbols & "-" & OrderID & _
                                    "-" & OrderIDToCancel
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Const THIS_PROC As String = "LogInMainAccountFile"
            Dim sNativeInfo As String = String.Empty

            Try
                LogInMainAccountFile = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Const THIS_PROC As String = "LogForOATS"
            Dim sNativeInfo As String = String.Empty

            Try
                ' False only when the first leg's security type is exactly "FUT", compared
                ' case-sensitively; for a multi-leg order only leg 0's field 609 is consulted, so
                ' later legs never affect the result.
                LogForOATS = Not SecurityType(0) = "FUT"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function ToString() As String
        Const THIS_PROC As String = "ToString"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sSide As String = "???"
            Dim sOrderSide As String = GetField("54")
            If sOrderSide = "2" Then
                sSide = "SELL"
            ElseIf sOrderSide = "5" Then
                sSide = "SHORT"
            ElseIf sOrderSide = "1" Then

                If GetField("77") <> "C" Then
                    sSide = "BUY"
                Else
                    sSide = "COVER"
                End If
            End If

            Dim sOrderType As String
            Select Case GetField("40")
                Case "1"
                    sOrderType = "Market"
                Case "2"
                    sOrderType = "Limit"
                Case "3"
                    sOrderType = "Stop"
                Case "4"
                    sOrderType = "Stop Limit"
                Case "5"
                    sOrderType = "Market on Close"
                Case "B"
                    sOrderType = "Limit on Close"
                Case Else
                    sOrderType = "unknown (" & GetField("40") & ")"
            End Select

            ' The returned text is account field 1, then field 41 (the order being replaced), then
            ' the full ToStringConfirm description, all passed through ToStringBase.
            ToString = ToStringBase("Account: " & GetField("1") & ", " & _
                                    "OrigOrderID: " & GetField("41") & ": " & _
                                    Me.ToStringConfirm)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '************************************************
    'Use this custom formatting routine to display the message 
    'in an user-readable format in the FIX viewer
    ' in this special case, we want the OrderID because it does not
    ' get translated
    '
    Public Overrides Function ToStringFixViewer(ByVal bVerbose As Boolean) As String
        Const THIS_PROC As String = "ToStringFixViewer"
        Dim sNativeInfo As String = String.Empty

        Try
            ' Same confirmation text as ToString but without the account prefix; when bVerbose is
            ' True the new order ID from field 11 is appended on its own line.
            ToStringFixViewer = ToStringBase(ToStringConfirm() & _
                                             TIIf(bVerbose, vbCrLf & OrderID, ""))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Produces a readable order description: one line per leg of direction, quantity, unit and
    ''' symbol, followed by order type with prices, time in force and route.
    ''' </summary>
    Public Function ToStringConfirm() As String
        Const THIS_PROC As String = "ToStringConfirm"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sMsg As String = ""

            Dim sOrderType As String

            'handle the OrderType and TIF conversions
            '
            Select Case GetField("40")
                ' Order type codes map to labels, and only the priced types call LimitPrice or
                ' StopPrice, so a missing or non-numeric price field only matters for those codes.
                ' Any other code is shown as "unknown (x)" rather than failing.
                Case "1"
                    sOrderType = "Market"
                Case "2"
                    ' Format with "c" renders the price in the current culture's currency format,
                    ' so the text changes with the machine's regional settings.
                    sOrderType = "Limit at " & Format(LimitPrice, "c")
                Case "3"
                    sOrderType = "Stop at " & Format(StopPrice, "c")
                Case "4"
                    sOrderType = "Stop " & Format(StopPrice, "c") & " Limit " & Format(LimitPrice, "c")
                Case "5"
                    sOrderType = "Market on Close"
                Case "B"
                    sOrderType = "Limit on Close at " & Format(LimitPrice, "c")
                Case Else
                    sOrderType = "unknown (" & GetField("40") & ")"
            End Select

            Dim sTIF As String
            ' Time-in-force codes 0 through 7 map to labels; any other value, including an empty
            ' field, is shown as "unknown (...)".
            Select Case GetField("59")
                Case "0"
                    sTIF = "DAY"
                Case "1"
                    sTIF = "GTC"
                Case "2"
                    sTIF = "At the Opening"
                Case "3"
                    sTIF = "IOC"
                Case "4"
                    sTIF = "FOK"
                Case "5"
                    sTIF = "GT Crossing"
                Case "6"
                    sTIF = "GT Date"
                Case "7"
                    sTIF = "At the Closing"
                Case Else
                    sTIF = "unknown (" & GetField("59") & ")"
            End Select

            Dim sQuantityType As String
            ' Each leg is formatted from the per-leg accessors, so a multi-leg order reads fields
            ' 624, 564, 623, 609 and 600 for leg i, while a single-leg order reads the top-level
            ' fields once with i = 0.
            For i As Integer = 0 To NumLegs - 1
                If SecurityType(i) = "CS" Then
                    ' Only security type "CS" is counted in shares; every other type, including
                    ' options and futures, is counted in contracts. A quantity of 1 or less,
                    ' including 0, gets the singular word.
                    sQuantityType = IIf(Quantity(i) > 1, "shares", "share")
                Else
                    sQuantityType = IIf(Quantity(i) > 1, "contracts", "contract")
                End If
                If i > 0 Then sMsg = sMsg & vbCrLf
                sMsg = sMsg & OrderDirection(i) & " " & Quantity(i) & " " & sQuantityType & " of " & Symbol(i)
            Next i

            ' For multi-leg orders the order type goes on its own line below the legs; for
            ' single-leg orders it follows on the same line after a comma.
            If IsMultiLeg() Then
                sMsg = sMsg & vbCrLf
            Else
                sMsg = sMsg & ", "
            End If
            ' Example: a single CS leg with side 1, quantity 100, symbol "ABC", type 2 with limit
            ' 10.5, TIF 0 and route "R" reads "BUY 100 shares of ABC, Limit at " plus 10.5 in the
            ' current currency format, then " DAY R".
            sMsg = sMsg & sOrderType & " " & sTIF & " " & OrderRoute

            ToStringConfirm = sMsg
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Sub New()
        MyBase.New()

    End Sub

#End Region

#Region "Properties, Methods Specific To CMessageG_OrderCancelReplace"

    ''' <summary>
    ''' Field 41 holds the order being replaced; CreateMsg appends the same field when building the
    ''' message.
    ''' </summary>
    Public ReadOnly Property OrderIDToCancel() As String
        Get
            Const THIS_PROC As String = "OrderIDToCancel"
            Dim sNativeInfo As String = String.Empty

            Try
                OrderIDToCancel = GetField("41")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Field 11 is the ID of the replacement order, used in the dupe key and the verbose viewer
    ''' text.
    ''' </summary>
    Public ReadOnly Property OrderID() As String
        Get
            Const THIS_PROC As String = "OrderID"
            Dim sNativeInfo As String = String.Empty

            Try
                OrderID = GetField("11")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************
    '* Multi-Leg properties
    '************************************************
    Public ReadOnly Property NumLegs() As Integer
        Get
            Const THIS_PROC As String = "NumLegs"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Leg count from field 555. CInt throws InvalidCastException on text that is not
                ' numeric, and the filtered Catch above handles that. A count of 0 makes every leg
                ' loop in this class run zero times.
                NumLegs = CInt(GetField("555", "1"))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************
    '
    Default Public ReadOnly Property Symbol(ByVal nLeg As Integer) As String
        Get
            ' Symbol is the class's Default property, so msg(n) reads the same value as
            ' msg.Symbol(n).
            Const THIS_PROC As String = "Symbol"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sSymbol As String
                ' A multi-leg order takes the symbol from the per-leg field 600; a single-leg
                ' order always uses field 55 and ignores nLeg.
                If IsMultiLeg() Then
                    sSymbol = GetField("600", nLeg, "")
                Else
                    sSymbol = GetField("55")
                End If

                ' Option symbols shorter than 21 characters are rebuilt with BuildOptionSymbolOSI
                ' from the leg's call/put flag, expiration and strike. A symbol of 21 or more
                ' characters is returned as stored, as are all non-option symbols.
                If SecurityType(nLeg) = "OPT" AndAlso sSymbol.Length < 21 Then
                    Symbol = BuildOptionSymbolOSI(OptCall(nLeg), sSymbol, _
                                                  OptFutExpiration(nLeg), OptStrikePrice(nLeg))
                Else
                    Symbol = sSymbol
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gives a leg-order-independent description of the order: each leg becomes a signed quantity
    ''' and symbol, and the entries are kept sorted and joined with "|".
    ''' </summary>
    Public ReadOnly Property MLegSymbol() As String
        '************************************************
        Get
            Const THIS_PROC As String = "MLegSymbol"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim colMyList As New List(Of String)
                Dim position As Integer
                Dim sSymbol As String
                Dim sMLegSymbol As String = ""

                Dim nLeg As Integer
                For nLeg = 0 To NumLegs - 1
                    ' BUY and COVER legs keep a positive quantity and every other direction,
                    ' including SELL, SHORT and unknown, is negated. Example: BUY 1 of X gives "1
                    ' X" and SELL 2 of Y gives "-2 Y".
                    sSymbol = (TIIf((OrderDirection(nLeg) = "BUY" OrElse OrderDirection(nLeg) = "COVER"), Quantity(nLeg), -1 * Quantity(nLeg))) & " " & Symbol(nLeg)
                    ' List.BinarySearch returns the index of a match, or the bitwise complement of
                    ' the insertion point when there is none. Xor -1 flips it back, so each Insert
                    ' keeps the list sorted by the default string comparer, and duplicate entries
                    ' are both kept.
                    position = colMyList.BinarySearch(sSymbol)
                    If position < 0 Then position = position Xor -1
                    colMyList.Insert(position, sSymbol)
                Next nLeg

                ' Joins the sorted entries with "|" and no trailing separator; with no legs the
                ' result is an empty string.
                For nLeg = 0 To colMyList.Count - 1
                    If nLeg > 0 Then sMLegSymbol += "|"
                    sMLegSymbol = sMLegSymbol & colMyList(nLeg)
                Next

                MLegSymbol = sMLegSymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************
    Public ReadOnly Property MLegSecurityType() As String
        Get
            Const THIS_PROC As String = "MLegSecurityType"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sMLegSecurityType As String = ""
                ' A multi-leg order reports "MLEG"; otherwise the single-leg type from field 167
                ' is returned.
                If IsMultiLeg() Then
                    MLegSecurityType = "MLEG"
                Else
                    MLegSecurityType = SecurityType(0)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************
    Public ReadOnly Property MLegQuantity() As Integer
        Get
            Const THIS_PROC As String = "MLegQuantity"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Reads field 38 for the whole order regardless of leg count, whereas Quantity(n)
                ' reads the per-leg field 623 on multi-leg orders.
                MLegQuantity = CInt(GetField("38"))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '************************************************
    Public Function MLegOrderDirection() As String
        '************************************************
        Const THIS_PROC As String = "MLegOrderDirection"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sOrderSide As String = GetField("54")

            ' Uses only order-level field 54, so unlike OrderDirection it never consults the
            ' open/close field and never returns "COVER".
            Select Case sOrderSide
                Case "2"
                    MLegOrderDirection = "SELL"
                Case "5"
                    MLegOrderDirection = "SHORT"
                Case "1"
                    MLegOrderDirection = "BUY"
                Case Else
                    MLegOrderDirection = "Unknown_Order_Direction"
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same field choice as Symbol, but the stored text is returned without any option symbol
    ''' rebuilding.
    ''' </summary>
    Public ReadOnly Property SymbolRaw(ByVal nLeg As Integer) As String
        Get
            Const THIS_PROC As String = "SymbolRaw"
            Dim sNativeInfo As String = String.Empty

            Try
                If Me.IsMultiLeg Then
                    SymbolRaw = Me.GetField("600", nLeg, "")
                Else
                    SymbolRaw = Me.GetField("55")
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Function IsMultiLeg() As Boolean
        Const THIS_PROC As String = "IsMultiLeg"
        Dim sNativeInfo As String = String.Empty

        Try
            ' ToUpper makes the "MLEG" test case-insensitive. Because nothing is cached, every
            ' per-leg accessor reads field 167 again on each call.
            IsMultiLeg = (Me.GetField("167").ToUpper = "MLEG")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property SecurityType(ByVal nLeg As Integer) As String
        Get
            Const THIS_PROC As String = "SecurityType"
            Dim sNativeInfo As String = String.Empty

            Try
                ' For multi-leg orders the leg's type comes from field 609; otherwise field 167
                ' serves every leg index.
                If Me.IsMultiLeg Then
                    SecurityType = GetField("609", nLeg, "")
                Else
                    SecurityType = GetField("167")
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Const THIS_PROC As String = "Country"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Returns field 9755 as stored, with no conversion.
                Country = GetField("9755")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Const THIS_PROC As String = "Exchange"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Returns field 9756 as stored, with no conversion.
                Exchange = GetField("9756")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Quantity(ByVal nLeg As Integer) As Integer
        Get
            Const THIS_PROC As String = "Quantity"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Multi-leg quantities come from field 623 per leg, and single-leg orders use
                ' field 38 for any index. In both cases CInt throws on text that is not numeric.
                If IsMultiLeg() Then
                    Quantity = CInt(GetField("623", nLeg, "1"))
                Else
                    Quantity = CInt(GetField("38"))
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderType() As Char
        Get
            Const THIS_PROC As String = "OrderType"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Assigning the field text to a Char keeps only its first character; LimitPrice,
                ' StopPrice and ToStringConfirm compare against single-character codes.
                OrderType = GetField("40")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property TIF() As Char
        Get
            Const THIS_PROC As String = "TIF"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Like OrderType, only the first character of field 59 is kept.
                TIF = GetField("59")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property GoodTillDate() As Date
        Get
            Const THIS_PROC As String = "GoodTillDate"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sGoodTillDate As String = GetField("432")
                Dim dGoodTillDate As Date
                ' The field is first tried as an exact eight-digit year-month-day value in the
                ' invariant culture. Failing that, IsDate and CDate accept any form the current
                ' culture can parse. Anything else yields the fixed fallback date in the code
                ' rather than an error.
                If Date.TryParseExact(sGoodTillDate, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dGoodTillDate) Then
                    GoodTillDate = dGoodTillDate
                ElseIf IsDate(sGoodTillDate) Then
                    GoodTillDate = CDate(sGoodTillDate)
                Else
                    GoodTillDate = #1/1/1970#
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property LimitPrice() As Double
        Get
            Const THIS_PROC As String = "LimitPrice"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only order types 2, 4 and B carry a limit price, parsed from field 44 with
                ' goUSCulture's number format; all other types return 0.0 without reading the
                ' field. Example: type "4" with field 44 "12.5" gives 12.5.
                Dim sOrderType As String = OrderType
                If sOrderType = "2" OrElse _
                   sOrderType = "4" OrElse _
                   sOrderType = "B" Then
                    ' Double.Parse throws FormatException on an empty or malformed field 44, which
                    ' goes to the filtered Catch rather than producing 0.
                    LimitPrice = Double.Parse(GetField("44"), goUSCulture)
                Else
                    LimitPrice = 0.0
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property StopPrice() As Double
        Get
            Const THIS_PROC As String = "StopPrice"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only types 3 and 4 carry a stop price, read from field 99; a stop-limit order
                ' (type 4) therefore yields both this and LimitPrice.
                Dim sOrderType As String = OrderType
                If sOrderType = "3" OrElse _
                   sOrderType = "4" Then
                    StopPrice = Double.Parse(GetField("99"), goUSCulture)
                Else
                    StopPrice = 0.0
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderRoute() As String
        '************************************************
        Get
            Const THIS_PROC As String = "OrderRoute"
            Dim sNativeInfo As String = String.Empty

            Try
                ' The route from field 76 is the last word of the ToStringConfirm text.
                OrderRoute = GetField("76")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property UTCTransactionTime() As String
        '************************************************
        Get
            Const THIS_PROC As String = "UTCTransactionTime"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Returned as the raw field text; it is not parsed into a Date.
                UTCTransactionTime = GetField("60")
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptCall(ByVal nLeg As Integer) As Boolean
        Get
            Const THIS_PROC As String = "OptCall"
            Dim sNativeInfo As String = String.Empty

            Try
                If Me.IsMultiLeg Then
                    ' Returns True only when the call/put field is exactly "1", from per-leg field
                    ' 613 or single-leg field 201; an empty or any other value gives False.
                    OptCall = Me.GetField("613", nLeg, "") = "1"
                Else
                    OptCall = (GetField("201") = "1")
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptStrikePrice(ByVal nLeg As Integer) As Double
        Get
            Const THIS_PROC As String = "OptStrikePrice"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim dOptStrikePrice As Double = 0

                ' The inner Try with an empty Catch turns any failure, including a missing or
                ' malformed strike, into 0, and non-option legs also get 0. A strike of 0
                ' therefore cannot be told apart from a parse failure.
                Try
                    If SecurityType(nLeg) = "OPT" Then
                        If Me.IsMultiLeg Then
                            dOptStrikePrice = Double.Parse(GetField("612", nLeg, ""), goUSCulture)
                        Else
                            dOptStrikePrice = Double.Parse(GetField("202"), goUSCulture)
                        End If
                    End If
                Catch e As Exception
                End Try

                OptStrikePrice = dOptStrikePrice
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptStrikePriceString(ByVal nLeg As Integer) As String
        Get
            Const THIS_PROC As String = "OptStrikePriceString"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sOptStrikePrice As String = ""

                ' Unlike OptStrikePrice, this returns the stored strike text unparsed; non-option
                ' legs get an empty string.
                If SecurityType(nLeg) = "OPT" Then
                    If Me.IsMultiLeg Then
                        sOptStrikePrice = GetField("612", nLeg, "")
                    Else
                        sOptStrikePrice = GetField("202")
                    End If
                End If

                OptStrikePriceString = sOptStrikePrice
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptFutExpiration(ByVal nLeg As Integer) As Date
        Get
            Const THIS_PROC As String = "OptFutExpiration"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim dOptFutExpiration As Date = #1/1/1970#
                Dim sOptFutExpiration As String = ""

                ' Non-option legs skip the lookup and keep the fallback date set above.
                If SecurityType(nLeg) = "OPT" Then
                    If IsMultiLeg() Then
                        sOptFutExpiration = GetField("611", nLeg, "")
                    Else
                        ' The single-leg value joins field 200 with field 205 padded to two
                        ' digits, so a day of 7 adds "07". This CInt sits outside the inner Try,
                        ' so a non-numeric field 205 raises InvalidCastException to the filtered
                        ' Catch instead of leaving the fallback date.
                        sOptFutExpiration = GetField("200") & Format(CInt(GetField("205")), "00")

                    End If

                    Try
                        ' This rearranges YYYYMMDD into MM/DD/YYYY, which is then parsed as
                        ' month/day/year. A string shorter than 8 characters, or one that
                        ' will not parse, is swallowed by the inner Catch and leaves the 1/1/1970
                        ' default.
                        sOptFutExpiration = sOptFutExpiration.Substring(4, 2) & "/" & sOptFutExpiration.Substring(6, 2) & "/" & sOptFutExpiration.Substring(0, 4)
                        ' ParseExact with the invariant culture makes the month/day order fixed,
                        ' independent of the machine's regional settings.
                        dOptFutExpiration = Date.ParseExact(sOptFutExpiration, "MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    Catch e As Exception
                    End Try
                End If
                OptFutExpiration = dOptFutExpiration
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptFutExpirationString(ByVal nLeg As Integer) As String
        Get
            Const THIS_PROC As String = "OptFutExpirationString"
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sOptFutExpiration As String = ""

                If SecurityType(nLeg) = "OPT" Then
                    If IsMultiLeg() Then
                        sOptFutExpiration = GetField("611", nLeg, "")
                    Else
                        ' Builds the same eight-character text as OptFutExpiration without parsing
                        ' it; a non-numeric field 205 still makes CInt throw.
                        sOptFutExpiration = GetField("200") & Format(CInt(GetField("205")), "00")

                    End If

                End If
                OptFutExpirationString = sOptFutExpiration
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Function OrderDirection(ByVal nLeg As Integer) As String
        Const THIS_PROC As String = "OrderDirection"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sOrderSide As String
            Dim sOrderOpenClose As String

            ' Multi-leg orders read the leg's side from field 624 and open/close from field 564;
            ' single-leg orders use fields 54 and 77 for any index.
            If IsMultiLeg() Then
                sOrderSide = GetField("624", nLeg, "")
                sOrderOpenClose = GetField("564", nLeg, "")
            Else
                sOrderSide = GetField("54")
                sOrderOpenClose = GetField("77")
            End If

            ' Side 1 becomes "COVER" only when the open/close value is exactly "C", otherwise
            ' "BUY"; sides 2 and 5 map to SELL and SHORT, and anything else gives
            ' "Unknown_Order_Direction". MLegSymbol relies on these exact strings to choose the
            ' sign.
            Select Case sOrderSide
                Case "2"
                    OrderDirection = "SELL"
                Case "5"
                    OrderDirection = "SHORT"
                Case "1"
                    If sOrderOpenClose <> "C" Then
                        OrderDirection = "BUY"
                    Else
                        OrderDirection = "COVER"
                    End If
                Case Else
                    OrderDirection = "Unknown_Order_Direction"
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function CreateMsg(ByVal sCustomerAccount As String, _
                                     ByVal sOrderID As String, _
                                     ByVal sOrderIDToCancel As String, _
                                     ByVal sSymbol As String, _
                                     ByVal sCountry As String, _
                                     ByVal sExchange As String, _
                                     ByVal sSecurityType As String, _
                                     ByVal dOptFutExpirationDate As Date, _
                                     ByVal bOptCall As Boolean, _
                                     ByVal dOptSdtrikePrice As Double, _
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
        Const THIS_PROC As String = "CreateMsg"
        Dim sNativeInfo As String = String.Empty

        Try
            ' Everything except field 41 comes from the single-order builder, so sOrderIDToCancel
            ' is not passed to it. The returned message is that text followed by "41=" plus the
            ' replaced order ID and the Chr(1) field separator.
            Return CMessageD_OrderSingle.CreateMsg(sCustomerAccount, _
                                        sOrderID, _
                                        sSymbol, _
                                        sCountry, _
                                        sExchange, _
                                        sSecurityType, _
                                        dOptFutExpirationDate, _
                                        bOptCall, _
                                        dOptSdtrikePrice, _
                                        nOrderQuantity, _
                                        sOrderDirection, _
                                        sOrderType, _
                                        sTIF, _
                                        dGoodTillDate, _
                                        dLimitPrice, _
                                        dStopPrice, _
                                        sOrderRoute, _
                                        sExecInstructions, _
                                        bHidden, _
                                        sOCAGroupID, _
                                        dUTCTransactionTime, _
                                        bGXisIB) & _
                   "41=" & sOrderIDToCancel & Chr(1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function CreateMsg(ByVal sCustomerAccount As String, _
                                     ByVal sOrderID As String, _
                                     ByVal sOrderIDToCancel As String, _
                                     ByVal sSide As String, _
                                     ByVal asSymbols() As String, _
                                     ByVal sCountry As String, _
                                     ByVal asSecurityType() As String, _
                                     ByVal adOptFutExpiration() As Date, _
                                     ByVal abOptCall() As Boolean, _
                                     ByVal adOptStrikePrice() As Double, _
                                     ByVal nOrderQuantity As Integer, _
                                     ByVal anOrderQuantity() As Integer, _
                                     ByVal asOrderDirection() As String, _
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
        Const THIS_PROC As String = "CreateMsg"
        Dim sNativeInfo As String = String.Empty

        Try
            ' Multi-leg form: the side, per-leg arrays, total quantity and per-leg quantities go
            ' unchanged to the matching CMessageD_OrderSingle builder, and field 41 with the
            ' replaced order ID is appended after its output with the same Chr(1) separator.
            Return CMessageD_OrderSingle.CreateMsg(sCustomerAccount, _
                                        sOrderID, sSide, asSymbols, _
                                        sCountry, asSecurityType, adOptFutExpiration, abOptCall, _
                                        adOptStrikePrice, nOrderQuantity, anOrderQuantity, asOrderDirection, _
                                        sOrderType, sTIF, dGoodTillDate, dLimitPrice, dStopPrice, sOrderRoute, _
                                        sExecInstructions, bHidden, sOCAGroupID, dUTCTransactionTime, bGXisIB) & _
                   "41=" & sOrderIDToCancel & Chr(1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region
End Class
