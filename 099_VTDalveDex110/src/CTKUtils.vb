' Converts between the program's security-type, order-action, order-type, time-in-force and
' order-event enums and short text codes, numeric sides and date strings, and finds an option
' contract by its OSI symbol. Every member is a Shared function with no required call order; the
' only shared state is the Eastern time zone, resolved once and read by DateTimeFromStringEST.
' Most conversions come as a writer and a reader for the same codes, but several pairs do not map
' back one to one. Each function wraps its body in the same filtered catch, which logs the failure
' and lets the function return its type's default value.
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' All members are Shared, so callers never create an instance; the Eastern zone field is the only
''' state and is common to every call.
''' </summary>
Public Class CTKUtils

    ''' <summary>
    ''' Resolved once when the class is first used and shared by every call. The zone (the IANA id
    ''' of US Eastern time) covers both standard and daylight time, so conversions follow the
    ''' Eastern clock all year.
    ''' </summary>
    Private Shared moESTTimeZone As TimeZoneInfo =
       TimeZoneInfo.FindSystemTimeZoneById("America/New_York")

    ''' <summary>
    ''' Builds a lookup key of the form "symbol;security type;trade date" from one transaction. For
    ''' example, symbol XYZ with type OPT gives "XYZ;OPT;" followed by the trade date as VB turns it
    ''' into text. Two transactions with the same symbol, type and trade date produce the same key.
    ''' </summary>
    Public Shared Function TransactionKey(ByVal oTransaction As transaction) As String
        ' Starts empty and is passed, together with the exception pointers, to the catch filter.
        ' Whatever it holds once the filter returns is appended after the managed stack trace in
        ' the logged message. The same pattern repeats in every function below.
        Dim sNativeExInfo As String = System.String.Empty
        Try
            ' A Nothing transaction, Detail or Security raises NullReferenceException here. When
            ' the filter accepts it, the error is logged and the function returns Nothing, because
            ' the result was never assigned.
            TransactionKey = oTransaction.Detail.Security.Symbol & ";" & oTransaction.Detail.Security.SecurityType & ";" & oTransaction.Detail.TradeDate
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: TransactionKey
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Only the option value is written as "OPT"; stock, future and any other value all become
    ''' "CS". Because SymbolTypeFromString sends "CS" to its default branch, a future written here
    ''' reads back as stock.
    ''' </summary>
    Public Shared Function SymbolTypeToString(ByVal nSymbolType As enuSymbolType) As String
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeOption : SymbolTypeToString = "OPT"
                Case enuSymbolType.enuSymbolTypeStock : SymbolTypeToString = "CS"
                ' This is the fallback for every value not matched above, so an unexpected enum
                ' still yields a usable "CS" code rather than an empty string.
                Case Else : SymbolTypeToString = "CS"
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: SymbolTypeToString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Matching is case-insensitive (CompareMethod.Text), so "equity", "EQUITY" and "Equity" all
    ''' give stock. StrComp treats Nothing as an empty string, so a missing type falls to the
    ''' default without throwing.
    ''' </summary>
    Public Shared Function SymbolTypeFromString(ByVal sSecurityType As String) As enuSymbolType
        Dim sNativeExInfo As String = System.String.Empty
        Try
            ' Select Case True takes the first branch whose comparison is True. The three codes
            ' are distinct, so the order of the branches does not change any result.
            Select Case True
                Case StrComp(sSecurityType, "FUT", CompareMethod.Text) = 0 : SymbolTypeFromString = enuSymbolType.enuSymbolTypeFuture
                Case StrComp(sSecurityType, "OPT", CompareMethod.Text) = 0 : SymbolTypeFromString = enuSymbolType.enuSymbolTypeOption
                Case StrComp(sSecurityType, "Equity", CompareMethod.Text) = 0 : SymbolTypeFromString = enuSymbolType.enuSymbolTypeStock
                Case Else
                    ' Any unrecognised text, including "CS", the empty string and Nothing, is read
                    ' as stock.
                    SymbolTypeFromString = enuSymbolType.enuSymbolTypeStock
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: SymbolTypeFromString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the four actions as upper-case words that OrderActionFromString reads back to the
    ''' same value. Any other value gives an empty string.
    ''' </summary>
    Public Shared Function OrderActionToString(ByVal nOrderAction As IOrder.enuOrderAction) As String
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case nOrderAction
                Case IOrder.enuOrderAction.enuBuy : OrderActionToString = "BUY"
                Case IOrder.enuOrderAction.enuCover : OrderActionToString = "COVER"
                Case IOrder.enuOrderAction.enuSell : OrderActionToString = "SELL"
                Case IOrder.enuOrderAction.enuSellShort : OrderActionToString = "SHORT"
                Case Else : OrderActionToString = ""
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderActionToString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Turns an action into a numeric side: Buy and Cover both give 1, Sell gives 2, SellShort
    ''' gives 5. OrderActionFromSide reads 1 back as Buy, so a Cover does not survive the round
    ''' trip.
    ''' </summary>
    Public Shared Function OrderActionToInt(ByVal nOrderAction As IOrder.enuOrderAction) As Integer
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case nOrderAction
                Case IOrder.enuOrderAction.enuBuy : OrderActionToInt = 1
                Case IOrder.enuOrderAction.enuCover : OrderActionToInt = 1
                Case IOrder.enuOrderAction.enuSell : OrderActionToInt = 2
                Case IOrder.enuOrderAction.enuSellShort : OrderActionToInt = 5
                ' Unknown actions default to 1, the same side as Buy.
                Case Else : OrderActionToInt = 1
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderActionToInt
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Treats the input as seconds since the Unix epoch, fractions allowed, and returns a
    ''' Local-kind DateTime on the machine's own clock, not Eastern. A value of 86400 is midnight
    ''' UTC one day after the epoch, then shifted by the local offset. A stamp outside DateTime's
    ''' range makes AddSeconds throw, and the function then returns DateTime's default.
    ''' </summary>
    Public Shared Function DateTimeFromUnixStamp(ByVal dUnixStamp As Double) As DateTime
        Dim sNativeExInfo As String = System.String.Empty
        Try
            ' Starting from a UTC-kind epoch makes ToLocalTime apply the local offset. From an
            ' Unspecified value it would treat the time as local already and shift it the wrong
            ' way.
            Dim dtDate As New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc) 'start with a UTC version of EPOCH Zero
            dtDate = dtDate.AddSeconds(dUnixStamp).ToLocalTime()
            DateTimeFromUnixStamp = dtDate
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: DateTimeFromUnixStamp
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Parses with DateTime.TryParse under the current culture, so both the accepted formats and
    ''' the day/month order follow the machine's settings. A string with no offset gives an
    ''' Unspecified-kind value, taken as written.
    ''' </summary>
    Public Shared Function DateTimeFromString(ByVal sDate As String) As DateTime
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Dim dDate As DateTime
            If DateTime.TryParse(sDate, dDate) Then
                DateTimeFromString = dDate
            Else
                ' An unparsable, empty or Nothing string gives this fixed tick-count value instead
                ' of throwing. Callers can detect the failure by comparing against the same tick
                ' count.
                DateTimeFromString = New DateTime(621356832000000000L)
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: DateTimeFromString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Parses the string like DateTimeFromString, then treats the parsed value as time on this
    ''' machine's clock and converts it to Eastern. For example, on a machine set to Central time,
    ''' "2:00 PM" becomes 3:00 PM.
    ''' </summary>
    Public Shared Function DateTimeFromStringEST(ByVal sDate As String) As DateTime
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Dim dDate As DateTime

            If DateTime.TryParse(sDate, dDate) Then
                ' When no Eastern zone is held, the parsed value is returned unconverted, still in
                ' the machine's local time.
                If moESTTimeZone Is Nothing Then
                    DateTimeFromStringEST = dDate
                Else
                    ' Passing TimeZoneInfo.Local as the source means ConvertTime accepts both
                    ' Local-kind and Unspecified-kind results from TryParse. A local time that
                    ' falls inside a spring-forward gap makes ConvertTime throw; the catch then
                    ' logs it, and the function returns DateTime's default rather than the
                    ' sentinel.
                    DateTimeFromStringEST = TimeZoneInfo.ConvertTime(dDate, TimeZoneInfo.Local, moESTTimeZone)
                End If
            Else
                ' A failed parse returns the same sentinel tick count as DateTimeFromString, with
                ' no zone conversion applied.
                DateTimeFromStringEST = New DateTime(621356832000000000L)
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: DateTimeFromStringEST
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reverses OrderActionToInt only for 1, 2 and 5; there is no side for Cover, so a 1 always
    ''' comes back as Buy.
    ''' </summary>
    Public Shared Function OrderActionFromSide(ByVal nSide As Integer) As IOrder.enuOrderAction
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case nSide
                Case 1 : OrderActionFromSide = IOrder.enuOrderAction.enuBuy
                Case 2 : OrderActionFromSide = IOrder.enuOrderAction.enuSell
                Case 5 : OrderActionFromSide = IOrder.enuOrderAction.enuSellShort
                ' Nothing on an enum return is the enum's zero value, so an unknown side returns
                ' whichever member equals 0, not an error.
                Case Else : OrderActionFromSide = Nothing
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderActionFromSide
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Reads the words written by OrderActionToString, ignoring case, so "short" gives SellShort.
    ''' </summary>
    Public Shared Function OrderActionFromString(ByVal sOrderDirection As String) As IOrder.enuOrderAction
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case True
                Case StrComp(sOrderDirection, "BUY", CompareMethod.Text) = 0 : OrderActionFromString = IOrder.enuOrderAction.enuBuy
                Case StrComp(sOrderDirection, "COVER", CompareMethod.Text) = 0 : OrderActionFromString = IOrder.enuOrderAction.enuCover
                Case StrComp(sOrderDirection, "SELL", CompareMethod.Text) = 0 : OrderActionFromString = IOrder.enuOrderAction.enuSell
                Case StrComp(sOrderDirection, "SHORT", CompareMethod.Text) = 0 : OrderActionFromString = IOrder.enuOrderAction.enuSellShort
                ' Unknown text, empty text or Nothing returns the enum's zero value, the same
                ' fallback OrderActionFromSide uses.
                Case Else : OrderActionFromString = Nothing
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderActionFromString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes each order type as a single-character code; reserve peg is the only letter code.
    ''' Types not listed become a space, which neither reader below maps back to that type.
    ''' </summary>
    Public Shared Function OrderTypeToChar(ByVal nOrderType As IOrder.enuOrderType) As Char
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case nOrderType
                Case IOrder.enuOrderType.enuMarket : OrderTypeToChar = "1"c
                Case IOrder.enuOrderType.enuLimit : OrderTypeToChar = "2"c
                Case IOrder.enuOrderType.enuStopMarket : OrderTypeToChar = "3"c
                Case IOrder.enuOrderType.enuStopLimit : OrderTypeToChar = "4"c
                Case IOrder.enuOrderType.enuReservePEG : OrderTypeToChar = "P"c
                Case Else : OrderTypeToChar = " "c
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderTypeToChar
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' StrComp turns the Char into a one-character string, and Text comparison lets "p" match "P".
    ''' </summary>
    Public Shared Function OrderTypeFromChar(ByVal sOrderType As Char) As IOrder.enuOrderType
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case True
                Case StrComp(sOrderType, "1", CompareMethod.Text) = 0 : OrderTypeFromChar = IOrder.enuOrderType.enuMarket
                Case StrComp(sOrderType, "2", CompareMethod.Text) = 0 : OrderTypeFromChar = IOrder.enuOrderType.enuLimit
                Case StrComp(sOrderType, "3", CompareMethod.Text) = 0 : OrderTypeFromChar = IOrder.enuOrderType.enuStopMarket
                Case StrComp(sOrderType, "4", CompareMethod.Text) = 0 : OrderTypeFromChar = IOrder.enuOrderType.enuStopLimit
                Case StrComp(sOrderType, "P", CompareMethod.Text) = 0 : OrderTypeFromChar = IOrder.enuOrderType.enuReservePEG
                ' Unlike OrderTypeFromString, which falls back to market, an unknown character
                ' here returns the enum's zero value.
                Case Else : OrderTypeFromChar = Nothing
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderTypeFromChar
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Only Day ("0") and GTC ("1") have codes; GTD and any other value become a space.
    ''' OrderTIFFromString does accept "2" as GTD, but this writer never produces it.
    ''' </summary>
    Public Shared Function OrderTIFToChar(ByVal nOrderTIF As IOrder.enuTimeInForce) As Char
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case nOrderTIF
                Case IOrder.enuTimeInForce.enuDay : OrderTIFToChar = "0"c
                Case IOrder.enuTimeInForce.enuGTC : OrderTIFToChar = "1"c
                ' Because the fallback is a space rather than a digit, it reads back through
                ' OrderTIFFromString as the enum's zero value.
                Case Else : OrderTIFToChar = " "c
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderTIFToChar
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the digit codes "0" to "2". Text comparison only matters for letters, so here it acts
    ''' like an exact match.
    ''' </summary>
    Public Shared Function OrderTIFFromString(ByVal sOrderTIF As String) As IOrder.enuTimeInForce
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case True
                Case StrComp(sOrderTIF, "0", CompareMethod.Text) = 0 : OrderTIFFromString = IOrder.enuTimeInForce.enuDay
                Case StrComp(sOrderTIF, "1", CompareMethod.Text) = 0 : OrderTIFFromString = IOrder.enuTimeInForce.enuGTC
                Case StrComp(sOrderTIF, "2", CompareMethod.Text) = 0 : OrderTIFFromString = IOrder.enuTimeInForce.enuGTD
                ' Any other code, including a space, empty text or Nothing, returns the enum's
                ' zero value.
                Case Else : OrderTIFFromString = Nothing
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderTIFFromString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps one status code to an order event, and several codes share an event: "0" and "9" both
    ''' give Enter, and "4" and "7" both give Executed. The literal comes first in each StrComp,
    ''' which gives the same result as the other order because only equality is tested.
    ''' </summary>
    Public Shared Function OrderEventFromString(ByVal sOrderStatus As String) As IOrder.enuOrderEvent
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case True
                Case StrComp("0", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderEnter
                Case StrComp("1", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderLive
                Case StrComp("2", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderAcknowleged
                Case StrComp("4", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderExecuted
                Case StrComp("6", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderExecuting
                Case StrComp("7", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderExecuted
                Case StrComp("8", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderCanceled
                Case StrComp("9", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderEnter
                ' Letter codes match in either case, so "a" also gives Submitted, and "s" also
                ' gives Rejected.
                Case StrComp("A", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderSubmitted
                Case StrComp("C", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderExpired
                Case StrComp("E", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderPendingCancel
                Case StrComp("S", sOrderStatus, CompareMethod.Text) = 0 : OrderEventFromString = IOrder.enuOrderEvent.enuOrderRejected
                ' Codes not listed, such as "3" or "5", return the enum's zero value, so callers
                ' cannot tell them apart from a code that maps to that member.
                Case Else : OrderEventFromString = Nothing
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderEventFromString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Accepts the same codes as OrderTypeFromChar but as a string. Here the text must be exactly
    ''' one character long to match, so "01" falls to the default.
    ''' </summary>
    Public Shared Function OrderTypeFromString(ByVal sOrderType As String) As IOrder.enuOrderType
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Select Case True
                Case StrComp("1", sOrderType, CompareMethod.Text) = 0 : OrderTypeFromString = IOrder.enuOrderType.enuMarket
                Case StrComp("2", sOrderType, CompareMethod.Text) = 0 : OrderTypeFromString = IOrder.enuOrderType.enuLimit
                Case StrComp("3", sOrderType, CompareMethod.Text) = 0 : OrderTypeFromString = IOrder.enuOrderType.enuStopMarket
                Case StrComp("4", sOrderType, CompareMethod.Text) = 0 : OrderTypeFromString = IOrder.enuOrderType.enuStopLimit
                Case StrComp("P", sOrderType, CompareMethod.Text) = 0 : OrderTypeFromString = IOrder.enuOrderType.enuReservePEG
                Case Else
                    ' Unknown, empty or Nothing input defaults to a market order instead of the
                    ' zero value used by OrderTypeFromChar.
                    OrderTypeFromString = IOrder.enuOrderType.enuMarket
            End Select
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: OrderTypeFromString
            'Catch Sequence: c
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a listed option contract from its underlying's identity, call/put flag, expiration
    ''' and strike. It returns Nothing when the underlying or the contract cannot be found. The
    ''' built option symbol is passed back through sSymbol in every case, so a caller can still
    ''' report or retry with it.
    ''' </summary>
    Public Shared Function GetTKOptionContract(ByVal sUnderlyerSymbol As String,
                         ByVal sUnderlyerCountry As String,
                         ByVal sUnderlyerExchange As String,
                         ByVal nUnderlyerSymbolType As enuSymbolType,
                         ByVal bCall As Boolean,
                         ByVal dExpiration As Date,
                         ByVal fStrike As Single,
                         ByRef sSymbol As String) As IOption
        Dim sNativeExInfo As String = System.String.Empty
        Try
            Dim oOption As IOption = Nothing
            ' The OSI symbol is built and written to the ByRef argument before any lookup. If a
            ' later step throws, the caller keeps the symbol while the return value stays Nothing.
            sSymbol = modOptionsUtils.BuildOptionSymbolOSI(bCall, sUnderlyerSymbol, dExpiration, fStrike)
            ' Country, exchange and symbol type only pick out the underlying here; the contract
            ' itself is found by the OSI symbol alone.
            Dim oOptionable As IOptionable = modUtilityMain.goGlobals.goOptionsDataManager.LoadOptionable(sUnderlyerSymbol, sUnderlyerCountry,
                                                                                           sUnderlyerExchange,
                                                                                           nUnderlyerSymbolType)
            ' Each step is guarded, so a missing underlying or a missing contract leaves oOption
            ' as Nothing instead of raising an exception.
            If oOptionable IsNot Nothing Then
                Dim oNewContract As IOptionContract = oOptionable.GetOptionContract(sSymbol)
                If oNewContract IsNot Nothing Then
                    oOption = oNewContract.Contract
                End If
            End If
            ' Assigned once at the end, so the result is either the found contract or Nothing and
            ' never a partial value.
            GetTKOptionContract = oOption
        Catch oEx As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                                                                     sNativeExInfo)
            'DOK:MELOG
            'Type:EX
            'Class:CTKUtils
            'Method: GetTKOptionContract
            'Catch Sequence: a
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExInfo, False)
        End Try
    End Function
End Class
