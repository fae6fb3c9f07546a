' Converts between the program's order enums and short text or character codes, in both
' directions, for symbol type, order action, order type, time-in-force and order status. Each pair
' of To and From functions uses matching literals, so most values round-trip. Unknown input maps
' to a blank or "none" value rather than raising. Every function wraps its Select in a Try whose
' Catch runs only when modOTError.FilterNativeException accepts the exception. In that case the
' error is logged with the native details appended, and the function returns the default for its
' return type.
Imports ZenveLor


Public Class CTranscendUtils

    ''' <summary>
    ''' Maps future, option and stock to "FUT", "OPT" and "CS". Any other symbol type gives the
    ''' empty string, which SymbolTypeFromString turns into enuSymbolTypeInvalid.
    ''' </summary>
    Public Shared Function SymbolTypeToString(ByVal nSymbolType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty

        ' If FilterNativeException returns False, the exception is not caught and propagates to
        ' the caller. sNativeInfo is the text appended to the log entry after the stack trace.
        Try
            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeFuture
                    SymbolTypeToString = "FUT"
                Case enuSymbolType.enuSymbolTypeOption
                    SymbolTypeToString = "OPT"
                Case enuSymbolType.enuSymbolTypeStock
                    SymbolTypeToString = "CS"
                Case Else
                    SymbolTypeToString = ""
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' CompareMethod.Text makes the match case-insensitive, so "fut" and "Fut" both give
    ''' enuSymbolTypeFuture. Nothing compares as an empty string and falls to enuSymbolTypeInvalid.
    ''' </summary>
    Public Shared Function SymbolTypeFromString(ByVal sSecurityType As String) As enuSymbolType
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case True
                Case StrComp(sSecurityType, "FUT", CompareMethod.Text) = 0
                    SymbolTypeFromString = enuSymbolType.enuSymbolTypeFuture
                Case StrComp(sSecurityType, "OPT", CompareMethod.Text) = 0
                    SymbolTypeFromString = enuSymbolType.enuSymbolTypeOption
                Case StrComp(sSecurityType, "CS", CompareMethod.Text) = 0
                    SymbolTypeFromString = enuSymbolType.enuSymbolTypeStock
                Case Else
                    SymbolTypeFromString = enuSymbolType.enuSymbolTypeInvalid
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Buy, cover, sell and sell-short become "BUY", "COVER", "SELL" and "SHORT". Every other
    ''' action becomes "", which OrderActionFromString reads back as enuNoAction.
    ''' </summary>
    Public Shared Function OrderActionToString(ByVal nOrderAction As IOrder.enuOrderAction) As String
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nOrderAction
                Case IOrder.enuOrderAction.enuBuy
                    OrderActionToString = "BUY"
                Case IOrder.enuOrderAction.enuCover
                    OrderActionToString = "COVER"
                Case IOrder.enuOrderAction.enuSell
                    OrderActionToString = "SELL"
                Case IOrder.enuOrderAction.enuSellShort
                    OrderActionToString = "SHORT"
                Case Else
                    OrderActionToString = ""
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Case-insensitive, so "short" gives enuSellShort. An unrecognised or empty direction gives
    ''' enuNoAction rather than an error.
    ''' </summary>
    Public Shared Function OrderActionFromString(ByVal sOrderDirection As String) As IOrder.enuOrderAction
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case True
                Case StrComp(sOrderDirection, "BUY", CompareMethod.Text) = 0
                    OrderActionFromString = IOrder.enuOrderAction.enuBuy
                Case StrComp(sOrderDirection, "COVER", CompareMethod.Text) = 0
                    OrderActionFromString = IOrder.enuOrderAction.enuCover
                Case StrComp(sOrderDirection, "SELL", CompareMethod.Text) = 0
                    OrderActionFromString = IOrder.enuOrderAction.enuSell
                Case StrComp(sOrderDirection, "SHORT", CompareMethod.Text) = 0
                    OrderActionFromString = IOrder.enuOrderAction.enuSellShort
                Case Else
                    OrderActionFromString = IOrder.enuOrderAction.enuNoAction
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Each one-character string literal is converted to the Char result. For example,
    ''' enuReservePEG gives "B" and OrderTypeFromChar("B") gives enuReservePEG back. Order types not
    ''' listed, such as any discretionary type, give a space, which reads back as enuNoOrder.
    ''' </summary>
    Public Shared Function OrderTypeToChar(ByVal nOrderType As IOrder.enuOrderType) As Char
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nOrderType
                Case IOrder.enuOrderType.enuLimit
                    OrderTypeToChar = "1"
                Case IOrder.enuOrderType.enuMarketOpen
                    OrderTypeToChar = "Z"
                Case IOrder.enuOrderType.enuMarket
                    OrderTypeToChar = "2"
                Case IOrder.enuOrderType.enuTrailingStop
                    OrderTypeToChar = "Y"
                Case IOrder.enuOrderType.enuStopMarket
                    OrderTypeToChar = "3"
                Case IOrder.enuOrderType.enuStopLimit
                    OrderTypeToChar = "4"
                Case IOrder.enuOrderType.enuMarketClose
                    OrderTypeToChar = "5"
                Case IOrder.enuOrderType.enuReservePEG
                    OrderTypeToChar = "B"
                Case Else
                    OrderTypeToChar = " "
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' The Char is converted to a one-character string for StrComp. Digits must match exactly,
    ''' while letters match in either case, so "y" gives enuTrailingStop and "z" gives
    ''' enuMarketOpen.
    ''' </summary>
    Public Shared Function OrderTypeFromChar(ByVal sOrderType As Char) As IOrder.enuOrderType
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case True
                Case StrComp(sOrderType, "1", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuLimit
                Case StrComp(sOrderType, "Z", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuMarketOpen
                Case StrComp(sOrderType, "2", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuMarket
                Case StrComp(sOrderType, "Y", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuTrailingStop
                Case StrComp(sOrderType, "3", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuStopMarket
                Case StrComp(sOrderType, "4", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuStopLimit
                Case StrComp(sOrderType, "5", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuMarketClose
                Case StrComp(sOrderType, "B", CompareMethod.Text) = 0
                    OrderTypeFromChar = IOrder.enuOrderType.enuReservePEG
                Case Else
                    OrderTypeFromChar = IOrder.enuOrderType.enuNoOrder
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Select Case takes the first matching Case, so enuIOC always yields "3". Day gives "0" and
    ''' GTC gives "1". enuDayNB, enuDayPlus and every other value give a space.
    ''' </summary>
    Public Shared Function OrderTIFToChar(ByVal nOrderTIF As IOrder.enuTimeInForce) As Char
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nOrderTIF
                Case IOrder.enuTimeInForce.enuDay
                    OrderTIFToChar = "0"
                Case IOrder.enuTimeInForce.enuGTC
                    OrderTIFToChar = "1"
                Case IOrder.enuTimeInForce.enuIOC
                    OrderTIFToChar = "3"
                Case IOrder.enuTimeInForce.enuIOC
                    OrderTIFToChar = "2"
                Case Else
                    OrderTIFToChar = " "
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Both "3" and "2" read as enuIOC. Reading "2" and writing the result back with OrderTIFToChar
    ''' therefore gives "3". A space or any other character gives enuNone.
    ''' </summary>
    Public Shared Function OrderTIFFromChar(ByVal sOrderTIF As Char) As IOrder.enuTimeInForce
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case True
                Case StrComp(sOrderTIF, "0", CompareMethod.Text) = 0
                    OrderTIFFromChar = IOrder.enuTimeInForce.enuDay
                Case StrComp(sOrderTIF, "1", CompareMethod.Text) = 0
                    OrderTIFFromChar = IOrder.enuTimeInForce.enuGTC
                Case StrComp(sOrderTIF, "3", CompareMethod.Text) = 0
                    OrderTIFFromChar = IOrder.enuTimeInForce.enuIOC
                Case StrComp(sOrderTIF, "2", CompareMethod.Text) = 0
                    OrderTIFFromChar = IOrder.enuTimeInForce.enuIOC
                Case Else
                    OrderTIFFromChar = IOrder.enuTimeInForce.enuNone
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Several codes share one event: "0" and "5" both give enuOrderExecuted, and "4" and "7" both
    ''' give enuOrderSubmitted. Codes not listed, such as "3" or an empty string, give
    ''' enuOrderNotSubmitted. Letter codes match in either case, so "s" gives enuOrderLive. Putting
    ''' the literal first in StrComp does not change the equality test.
    ''' </summary>
    Public Shared Function OrderEventFromString(ByVal sOrderStatus As String) As IOrder.enuOrderEvent
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case True
                Case StrComp("0", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderExecuted
                Case StrComp("1", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderExecuting
                Case StrComp("2", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderCanceled
                Case StrComp("4", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderSubmitted
                Case StrComp("5", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderExecuted
                Case StrComp("6", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderStopped
                Case StrComp("7", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderSubmitted
                Case StrComp("8", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderRejected
                Case StrComp("A", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderAcknowleged
                Case StrComp("E", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderReplacePlaced
                Case StrComp("S", sOrderStatus, CompareMethod.Text) = 0
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderLive
                Case Else
                    OrderEventFromString = IOrder.enuOrderEvent.enuOrderNotSubmitted
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
