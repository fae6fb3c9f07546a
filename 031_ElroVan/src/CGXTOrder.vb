' Holds one trading order with its confirmation status, its fill history and the costs of each
' fill, and turns it into a semicolon-delimited message. Fills are added through either
' AddExecutionReport overload, which grows six parallel arrays together. mnNumFills is the count
' that CreateMsg, ExecutionPrice, QuantityFilled and ExecutionDate loop over. The status character
' stored by SetOrderStatus drives OrderIsLive, OrderIsExpired and OrderStatusDesc, and OrderIsLive
' delegates its expiry test to OrderIsExpired. The shared ValidOrderData checks a comma-separated
' 21-field order line before it is used. Most members wrap their body in a Try whose Catch runs
' only when FilterNativeException accepts the exception; in that case the error is logged and the
' member returns its type's default value.
Option Strict On
Option Explicit On
Imports System.Text
Imports System.Globalization
Imports ZenveLor.modOTError
Imports VelnoMex.modUtility

''' <summary>
''' Most order fields are exposed through read-only properties. The per-fill arrays, the order-level
''' commission and fees, and the cancel, NEXA and historical IDs can also be changed through
''' settable properties. The fill arrays are indexed from 0 to NumExecutionReports - 1.
''' </summary>
Public Class CGXTOrder
    'Variables to track the order message length. This will avoid the need for StringBuilder to expand, making it more efficient.
    'This value is initialized to a conservative value that will be exceeded almost immediately. After that it adapts to the
    'length of the most recent message.
    Private mnCapacity As Integer

    'Order variables
    Private msAccountNumber As String
    ''' <summary>
    ''' Written as the second field of CreateMsg and appended at the end of ToString.
    ''' </summary>
    Private msOrderID As String
    Private msPositionHistoricalID As String
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private msSecurityType As String
    ''' <summary>
    ''' Read only for security types OPT and FUT in OrderIsExpired, and written to the message as
    ''' M/d/yyyy in US culture.
    ''' </summary>
    Private mdOptFutExpiration As Date
    Private mbOptCall As Boolean
    Private mdOptStrikePrice As Double
    ''' <summary>
    ''' ToStringConfirm uses the plural unit only when this is greater than 1, so 0, 1 and negative
    ''' values all print the singular.
    ''' </summary>
    Private mnOrderQuantity As Integer
    Private msOrderDirection As String
    ''' <summary>
    ''' A one-character code that OrderTypeDesc and ToStringConfirm translate: 1 Market, 2 Limit, 3
    ''' Stop, 4 Stop Limit, 5 Market on Close, B Limit on Close.
    ''' </summary>
    Private msOrderType As Char
    ''' <summary>
    ''' A one-character code that TIFDesc translates. OrderIsExpired applies a same-day cutoff to
    ''' codes 0, 2, 3, 4, 5 and 7 when the day check is requested, and compares code 6 against
    ''' mdGoodTillDate.
    ''' </summary>
    Private msTIF As Char
    ''' <summary>
    ''' Compared by date part only, and only when the TIF is 6.
    ''' </summary>
    Private mdGoodTillDate As Date
    Private mdLimitPrice As Double
    Private mdStopPrice As Double
    Private msOrderRoute As String
    ''' <summary>
    ''' Expected as yyyyMMdd-HH:mm:ss with optional .fff. CreateMsg rewrites this field in place: it
    ''' appends .000 when only seconds are present, and replaces any unparsable value with
    ''' 19700101-00:00:00.000.
    ''' </summary>
    Private msUTCTransactionTime As String

    'Unique to confirm
    Private mdReceived As Date
    ''' <summary>
    ''' OrderStatusDesc gives the text for each code. OrderIsExpired treats 7 and C as expired
    ''' outright, and OrderIsLive accepts only a fixed set of codes.
    ''' </summary>
    Private msOrderStatus As Char
    ''' <summary>
    ''' CreateMsg replaces every semicolon in this text with a comma so the message keeps its field
    ''' count.
    ''' </summary>
    Private msOrderMsg As String
    Private msOrderIDToCancel As String

    'Order ID that can be decoded to get TTOrderID, TaskId, etc.
    Private msOrderIDNEXA As String

    'OrderExecutions
    Private mnNumFills As Integer
    ''' <summary>
    ''' Parallel arrays, each holding one fill per index. All six are resized together to length
    ''' mnNumFills by AddExecutionReport and ResetExecutionReports.
    ''' </summary>
    Private manFillQuantity() As Integer
    Private madFillPrice() As Double
    Private masFillDateUTC() As String
    Private madMarginUsed() As Double

    'Financial Obligations
    Private madCommissions() As Double
    Private madFees() As Double
    ''' <summary>
    ''' Order-level totals kept apart from the per-fill arrays. Nothing in this class sums the
    ''' arrays into these fields, and CreateMsg writes both the totals and the arrays.
    ''' </summary>
    Private mdCommission As Double
    Private mdFees As Double

    'Standard
    Private mdLastPriceRT As Double
    ''' <summary>
    ''' Set by the LastPriceRT setter when the price changes, and cleared only by a caller writing
    ''' NewLastPriceRT. Callers can therefore poll for a fresh price and then reset the flag.
    ''' </summary>
    Private mbNewLastPriceRT As Boolean
    Private mdLastPriceDelayed As Double
    Private mbNewLastPriceDelayed As Boolean
    Private mbSentRT As Boolean

    ''' <summary>
    ''' Checks fields in a fixed order (13, 20, 2, 1, 0, 17, 4, 5, 3, 8, then 9 and 12 together) and
    ''' stops at the first failure, so sErrorMsg names only one problem. The True result is reached
    ''' only after every check passes. If the filtered Catch handles an exception, the function
    ''' returns False, and sErrorMsg stays empty unless it was set before the failure.
    ''' </summary>
    Public Shared Function ValidOrderData(ByVal sOrderData As String, ByRef sErrorMsg As String) As Boolean
        Dim sProcName As String : sProcName = String.Empty
        Dim sField() As String
        Dim dDate As Date
        Dim dPrice As Double
        Dim nQuantity As Integer

        Try
            sErrorMsg = ""

            'Validate data
            sField = sOrderData.Split(","c)
            If sField.Length <> 21 Then
                'Invalid # of fields
                sErrorMsg = "Invalid number of fields. Expected 21. Received: " & sField.Length & " fields."
                Return False
            End If

            ' The required-text checks reject only an empty field; a field holding a single space
            ' passes.
            If sField(13).Length <= 0 Then
                sErrorMsg = "Field 13 AccountNumber ('" & sField(13) & "') not specified"
                Return False
            End If

            If sField(20).Length <= 0 Then
                sErrorMsg = "Field 20 OrderID ('" & sField(20) & "') not specified"
                Return False
            End If

            If sField(2).Length <= 0 Then
                sErrorMsg = "Field 2 Symbol ('" & sField(2) & "') not specified"
                Return False
            End If

            ' Parsed with the thread's current culture and default integer style, so a sign such
            ' as -5 is accepted. The parsed value is only tested, never kept.
            If Not Integer.TryParse(sField(1), nQuantity) Then
                sErrorMsg = "Field 1 Quantity ('" & sField(1) & "') cannot be converted to an integer."
                Return False
            End If

            ' ToUpper makes the check case-insensitive, so buy and Sl are accepted too.
            If sField(0).ToUpper <> "BUY" AndAlso sField(0).ToUpper <> "SL" Then
                sErrorMsg = "Field 0 TradeRequestType ('" & sField(0) & "') not BUY or SL."
                Return False
            End If

            If sField(17).ToUpper <> "O" AndAlso sField(17).ToUpper <> "C" Then
                sErrorMsg = "Field 17 Open/Close Indicator ('" & sField(17) & "') not O or C."
                Return False
            End If

            ' Only these four words are accepted. Field 4 is compared after ToUpper, so mixed case
            ' passes.
            If sField(4).ToUpper <> "MARKET" AndAlso sField(4).ToUpper <> "LIMITPRICE" AndAlso sField(4).ToUpper <> "STOPPRICE" AndAlso sField(4).ToUpper <> "STOPLIMIT" Then
                sErrorMsg = "Field 4 Qualifier / Order Type ('" & sField(4) & "') not MARKET, LIMITPRICE, STOPPRICE, STOPLIMIT."
                Return False
            End If

            ' dPrice is reused for fields 5 and 3 and its value is discarded; only whether the
            ' text parses under US culture matters. AllowThousands is combined with Float, but a
            ' comma can never reach this field because the line was already split on commas.
            If Not Double.TryParse(sField(5), NumberStyles.Float Or NumberStyles.AllowThousands, goUSCulture, dPrice) Then
                sErrorMsg = "Field 5 BidOfferLImit ('" & sField(5) & "') cannot be converted to a double."
                Return False
            End If

            If Not Double.TryParse(sField(3), NumberStyles.Float Or NumberStyles.AllowThousands, goUSCulture, dPrice) Then
                sErrorMsg = "Field 3 BidOfferPrice ('" & sField(3) & "') cannot be converted to a double."
                Return False
            End If

            If sField(8).Length <= 0 Then
                sErrorMsg = "Field 8 RoutingDestination ('" & sField(8) & "') not specified"
                Return False
            End If

            ' Field 9 and field 12 are joined with a space and parsed with the current culture.
            ' Two empty fields give a single space, which fails.
            If Not Date.TryParse(sField(9) & " " & sField(12), dDate) Then
                sErrorMsg = "Field 9/12 Date/Time ('" & sField(9) & " " & sField(12) & "') cannot be converted to a date."
                Return False
            End If

            ' The only place the result becomes True; every earlier exit returns False.
            ValidOrderData = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' The message layout is 23 header fields ending with the fill count, then 4 values per fill,
    ''' then DateReceived and order fees, then 2 values per fill, then 5 trailing fields. That makes
    ''' 30 + 6n fields in all; with 2 fills, 42. A reader must take field 23 as n to find where each
    ''' later block starts. bSendRT selects the real-time or delayed last price and is echoed as the
    ''' final field.
    ''' </summary>
    Public Function CreateMsg(ByVal bSendRT As Boolean, ByVal bDecodeOrderID As Boolean) As String
        Dim sProcName As String : sProcName = String.Empty
        Dim oSB As StringBuilder
        Dim nFill As Integer
        Dim dDate As Date

        Try
            'Ensure the time is UTC
            oSB = New StringBuilder(CInt(mnCapacity * 1.1))
            ' The millisecond pattern is tried first, then the seconds-only pattern. Because the
            ' field itself is changed, UTCTransactionTime returns the normalized string after this
            ' call, and a second call finds it already in millisecond form.
            If Date.TryParseExact(msUTCTransactionTime, "yyyyMMdd-HH:mm:ss.fff", goUSCulture, DateTimeStyles.AssumeUniversal, dDate) Then
                'Time is correct with msecs
            ElseIf Date.TryParseExact(msUTCTransactionTime, "yyyyMMdd-HH:mm:ss", goUSCulture, DateTimeStyles.AssumeUniversal, dDate) Then
                'Time is correct
                msUTCTransactionTime &= ".000"
            Else
                ' Neither pattern parsed, including Nothing or empty input, so the epoch string
                ' 19700101-00:00:00.000 takes its place.
                msUTCTransactionTime = Format(#1/1/1970#, "yyyyMMdd-HH:mm:ss.fff")
            End If

            ' An unset String field concatenates as empty here, because & treats Nothing as an
            ' empty string. Dates use M/d/yyyy in US culture, so an unset Date prints as 1/1/0001.
            ' CStr(mbOptCall) gives True or False.
            With oSB
                ' The twentieth field is the real-time price when bSendRT is True and the delayed
                ' price otherwise. The delayed price is written again in the trailing block either
                ' way.
                .Append(msAccountNumber & ";" &
                    msOrderID & ";" &
                    msSymbol & ";" &
                    msCountry & ";" &
                    msExchange & ";" &
                    msSecurityType & ";" &
                    mdOptFutExpiration.ToString("M/d/yyyy", goUSCulture) & ";" &
                    CStr(mbOptCall) & ";" &
                    mdOptStrikePrice.ToString(goUSCulture) & ";" &
                    mnOrderQuantity & ";" &
                    msOrderDirection & ";" &
                    msOrderType & ";" &
                    msTIF & ";" &
                    mdGoodTillDate.ToString("M/d/yyyy", goUSCulture) & ";" &
                    mdLimitPrice.ToString(goUSCulture) & ";" &
                    mdStopPrice.ToString(goUSCulture) & ";" &
                    msOrderRoute & ";" &
                    msUTCTransactionTime & ";" &
                    mdCommission.ToString(goUSCulture) & ";" &
                    TIIf(bSendRT, mdLastPriceRT, mdLastPriceDelayed).ToString(goUSCulture) & ";" &
                    msOrderStatus & ";" &
                    msOrderMsg.Replace(";"c, ","c) & ";" &
                    mnNumFills)
                ' Each fill writes its quantity, price, margin and the fill-time string as stored.
                ' With mnNumFills at 0, the loop runs zero times and the block is empty.
                For nFill = 0 To mnNumFills - 1
                    oSB.Append(";" & manFillQuantity(nFill) & ";" & madFillPrice(nFill).ToString(goUSCulture) & ";" & madMarginUsed(nFill).ToString(goUSCulture) & ";" & masFillDateUTC(nFill))
                Next nFill
                'IMPORTANT: DateReceived must be the last one specified before Fees
                oSB.Append(";" & mdReceived.ToString(goUSCulture) & ";" & mdFees.ToString(goUSCulture))
                ' A second per-fill block, holding commission and then fees for each fill, follows
                ' the order-level fees. It must stay in the same fill order as the first block.
                For nFill = 0 To mnNumFills - 1
                    oSB.Append(";" & madCommissions(nFill).ToString(goUSCulture) & ";" & madFees(nFill).ToString(goUSCulture))
                Next nFill
                ' The trailing block is: cancel target ID, NEXA ID, historical position ID,
                ' delayed last price, and True or False for bSendRT.
                oSB.Append(";" & msOrderIDToCancel & ";" & msOrderIDNEXA & ";" & msPositionHistoricalID & ";" & mdLastPriceDelayed.ToString(goUSCulture) & ";" & TIIf(bSendRT, "True", "False"))
                ' The length is saved so the next call can pre-size its builder.
                mnCapacity = .Length
                CreateMsg = .ToString
            End With
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    Private Sub NotifyPropertyChanged(ByVal sPropertyName As String)
    End Sub

    ''' <summary>
    ''' Adds one fill with the quantity stored exactly as given, so the caller decides its sign. The
    ''' commission and fee slots for the new index start at 0.
    ''' </summary>
    Public Sub AddExecutionReport(ByVal nQuantity As Integer, ByVal dFillPrice As Double, ByVal sUTCTime As String, ByVal dMarginUsed As Double)
        Dim sProcName As String = String.Empty
        Dim nFill As Integer

        Try
            'Expand the arrays
            mnNumFills += 1
            ReDim Preserve manFillQuantity(mnNumFills - 1)
            ReDim Preserve madFillPrice(mnNumFills - 1)
            ReDim Preserve madMarginUsed(mnNumFills - 1)
            ReDim Preserve masFillDateUTC(mnNumFills - 1)
            ReDim Preserve madCommissions(mnNumFills - 1)
            ReDim Preserve madFees(mnNumFills - 1)

            'Add the report
            nFill = mnNumFills - 1
            manFillQuantity(nFill) = nQuantity
            madFillPrice(nFill) = dFillPrice
            masFillDateUTC(nFill) = sUTCTime
            madMarginUsed(nFill) = dMarginUsed
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes quantity, price and time from the execution-report message and supplies the margin
    ''' separately.
    ''' </summary>
    Public Sub AddExecutionReport(ByVal oMsg As CMessage8_ExecutionReport, ByVal dMarginUsed As Double)
        Dim sProcName As String = String.Empty
        Dim nFill As Integer

        Try
            'Expand the arrays
            mnNumFills += 1
            ReDim Preserve manFillQuantity(mnNumFills - 1)
            ReDim Preserve madFillPrice(mnNumFills - 1)
            ReDim Preserve madMarginUsed(mnNumFills - 1)
            ReDim Preserve masFillDateUTC(mnNumFills - 1)
            ReDim Preserve madCommissions(mnNumFills - 1)
            ReDim Preserve madFees(mnNumFills - 1)

            'Add the report
            nFill = mnNumFills - 1
            ' Buy fills are stored positive and sell fills negative. A buy of 100 stores 100 and a
            ' sell of 100 stores -100, so QuantityFilled gives the net position change and
            ' ExecutionPrice weights fills by signed size.
            manFillQuantity(nFill) = TIIf(oMsg.SideIsBuy, oMsg.QuantityFilled, -oMsg.QuantityFilled)
            madFillPrice(nFill) = oMsg.FillPrice
            ' The time string is copied as received. ExecutionReportDateUTC and ExecutionDate
            ' later parse it with the exact pattern yyyyMMdd-HH:mm:ss.
            masFillDateUTC(nFill) = oMsg.TransactionTimeUTC
            madMarginUsed(nFill) = dMarginUsed
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' The status character stored here is what OrderIsLive, OrderIsExpired and OrderStatusDesc all
    ''' read. The message text is kept for ToString and CreateMsg.
    ''' </summary>
    Public Sub SetOrderStatus(ByVal sOrderStatus As Char, ByVal sOrderMessage As String)
        Dim sProcName As String = String.Empty

        Try
            msOrderStatus = sOrderStatus
            msOrderMsg = sOrderMessage
            NotifyPropertyChanged("OrderStatusDesc")
            NotifyPropertyChanged("OrderMsg")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the count to 0 and redimensions each array to upper bound -1. This gives zero-length
    ''' arrays rather than Nothing, so later loops and AddExecutionReport work unchanged. Per-fill
    ''' commissions and fees are discarded along with the fills.
    ''' </summary>
    Public Sub ResetExecutionReports()
        Dim sProcName As String = String.Empty

        Try
            mnNumFills = 0
            ReDim Preserve manFillQuantity(mnNumFills - 1)
            ReDim Preserve madFillPrice(mnNumFills - 1)
            ReDim Preserve madMarginUsed(mnNumFills - 1)
            ReDim Preserve masFillDateUTC(mnNumFills - 1)
            ReDim Preserve madCommissions(mnNumFills - 1)
            ReDim Preserve madFees(mnNumFills - 1)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' The setter raises the new-price flag only on a change. Setting 10.5 over 10.5 leaves the
    ''' flag as it was; setting 10.6 over 10.5 sets it True. A same-value set never clears a flag
    ''' that is already True.
    ''' </summary>
    Public Property LastPriceRT() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                LastPriceRT = mdLastPriceRT
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As Double)
            If mdLastPriceRT <> value Then
                mbNewLastPriceRT = True
                mdLastPriceRT = value
                NotifyPropertyChanged("LastPriceRT")
            Else
                mdLastPriceRT = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same change test as LastPriceRT: the flag is set only when the value differs. The
    ''' value is stored either way.
    ''' </summary>
    Public Property LastPriceDelayed() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                LastPriceDelayed = mdLastPriceDelayed
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As Double)
            If mdLastPriceDelayed <> value Then
                mbNewLastPriceDelayed = True
            End If
            mdLastPriceDelayed = value
        End Set
    End Property

    ''' <summary>
    ''' Lets code in the same assembly read the change flag raised by LastPriceRT and clear it once
    ''' the new price has been consumed.
    ''' </summary>
    Friend Property NewLastPriceRT() As Boolean
        Get
            NewLastPriceRT = mbNewLastPriceRT
        End Get

        Set(ByVal value As Boolean)
            mbNewLastPriceRT = value
        End Set
    End Property

    ''' <summary>
    ''' Lets code in the same assembly read and clear the flag raised by the LastPriceDelayed
    ''' setter.
    ''' </summary>
    Friend Property NewLastPriceDelayed() As Boolean
        Get
            NewLastPriceDelayed = mbNewLastPriceDelayed
        End Get

        Set(ByVal value As Boolean)
            mbNewLastPriceDelayed = value
        End Set
    End Property

    Friend ReadOnly Property QuoteIsRT() As Boolean
        Get
            QuoteIsRT = mbSentRT
        End Get
    End Property

    ''' <summary>
    ''' Equals the length of every fill array after AddExecutionReport or ResetExecutionReports, so
    ''' valid indexes are 0 to this value minus 1.
    ''' </summary>
    Public ReadOnly Property NumExecutionReports() As Integer
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                NumExecutionReports = mnNumFills
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' As the default property, order(i) returns the signed quantity of fill i. An index outside 0
    ''' to NumExecutionReports - 1 throws from the array access. The setter has no Try, so it throws
    ''' directly to the caller.
    ''' </summary>
    Default Public Property ExecutionReportQuantity(ByVal nIndex As Integer) As Integer
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportQuantity = manFillQuantity(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            manFillQuantity(nIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes straight into the fill array, so ExecutionPrice reflects the change on its
    ''' next read.
    ''' </summary>
    Public Property ExecutionReportPrice(ByVal nIndex As Integer) As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportPrice = madFillPrice(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal dFillPrice As Double)
            madFillPrice(nIndex) = dFillPrice
        End Set
    End Property

    ''' <summary>
    ''' A replacement string must still match yyyyMMdd-HH:mm:ss exactly, or ExecutionReportDateUTC
    ''' and ExecutionDate cannot parse it.
    ''' </summary>
    Public Property ExecutionReportDateUTCAsString(ByVal nIndex As Integer) As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportDateUTCAsString = masFillDateUTC(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal sFillDateUTC As String)
            masFillDateUTC(nIndex) = sFillDateUTC
        End Set
    End Property

    Public ReadOnly Property ExecutionReportMarginUsed(ByVal nIndex As Integer) As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportMarginUsed = madMarginUsed(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ParseExact accepts only the seconds-only pattern, so a stored string with milliseconds makes
    ''' it throw. AssumeUniversal without AdjustToUniversal makes .NET return the value converted to
    ''' local time.
    ''' </summary>
    Public ReadOnly Property ExecutionReportDateUTC(ByVal nIndex As Integer) As Date
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportDateUTC = Date.ParseExact(masFillDateUTC(nIndex), "yyyyMMdd-HH:mm:ss", goUSCulture, DateTimeStyles.AssumeUniversal)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Per-fill commission, stored apart from the order-level Commission. It is written in the
    ''' second per-fill block of CreateMsg.
    ''' </summary>
    Public Property ExecutionReportCommissions(ByVal nIndex As Integer) As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportCommissions = madCommissions(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal dCommissions As Double)
            madCommissions(nIndex) = dCommissions
        End Set
    End Property

    ''' <summary>
    ''' Per-fill fee. AddExecutionReport leaves it at 0 until this setter is used.
    ''' </summary>
    Public Property ExecutionReportFees(ByVal nIndex As Integer) As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                ExecutionReportFees = madFees(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal dFees As Double)
            madFees(nIndex) = dFees
        End Set
    End Property

    ''' <summary>
    ''' Tests run in this order: status 7 or C means expired outright. Next, OPT and FUT orders are
    ''' judged by their expiration date alone. All other orders are judged by TIF. When
    ''' bUseDayOrderCheck is False, day-type TIF codes never expire by time, but TIF 6 is still
    ''' checked against the good-till date.
    ''' </summary>
    Public Function OrderIsExpired(ByVal bUseDayOrderCheck As Boolean) As Boolean
        Dim sProcName As String = String.Empty
        Dim dTime As Date
        Dim dNow As Date

        Try
            'Determines if the time limited order is expired.
            If msOrderStatus = "7" Then
                Return True
            End If
            If msOrderStatus = "C" Then
                Return True
            End If
            Select Case msSecurityType
                Case "OPT", "FUT"
                    ' The expiration must be after 1/1/2016, so an unset Date never counts as
                    ' expired. The comparison is strictly before today, so an order expiring today
                    ' is still live and reads as expired from the next day.
                    Return mdOptFutExpiration > #1/1/2016# AndAlso mdOptFutExpiration < Now().Date
                Case Else
                    If bUseDayOrderCheck AndAlso (msTIF = "0" OrElse msTIF = "2" OrElse msTIF = "3" OrElse msTIF = "4" OrElse msTIF = "5" OrElse msTIF = "7") Then
                        If bUseDayOrderCheck Then
                            ' The day cutoff is 15:30 on the receipt date. A receipt at 15:00 or
                            ' later, including 15:10, moves the cutoff to 15:30 the next day. If
                            ' that day is Saturday, 2 days are added, and if Sunday, 1, so a
                            ' Friday 16:00 receipt expires at Monday 15:30. The result is compared
                            ' with the local clock from Now().
                            dTime = mdReceived.Date.AddHours(15).AddMinutes(30)
                            If mdReceived.Hour >= 15 Then
                                dTime = dTime.AddDays(1)
                                If dTime.DayOfWeek = DayOfWeek.Saturday Then
                                    dTime = dTime.AddDays(2)
                                End If
                                If dTime.DayOfWeek = DayOfWeek.Sunday Then
                                    dTime = dTime.AddDays(1)
                                End If
                            End If
                            dNow = Now()
                            Return dNow > dTime
                        Else
                            Return False
                        End If
                    ElseIf msTIF = "6" Then
                        ' Only date parts are compared. With a good-till date equal to today, the
                        ' order is not expired; it reads as expired from the next day.
                        Return Now().Date > mdGoodTillDate.Date
                    Else
                        'All other times
                        Return False
                    End If
            End Select
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Only the listed status codes can be live. Even then, OrderIsExpired(False) can still rule
    ''' the order out through OPT or FUT expiration or a passed good-till date; day-type time
    ''' cutoffs are not applied here. Statuses such as 2, 4, 7 and 8 return False. OrderStatusDesc
    ''' has no text for 9, B or D.
    ''' </summary>
    Public Function OrderIsLive() As Boolean
        Dim sProcName As String = String.Empty

        Try
            Select Case msOrderStatus
                Case "0"c, "1"c, "5"c, "6"c, "9"c, "B"c, "D"c, "A"c, "E"c, "S"c
                    Return Not OrderIsExpired(False)
                Case Else
                    Return False
            End Select
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the status character as a one-character string.
    ''' </summary>
    Public ReadOnly Property OrderStatus() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderStatus = msOrderStatus
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The status is upper-cased first, so lowercase s, a and e map to the same text. An unmatched
    ''' code is shown after "Unknown Status ".
    ''' </summary>
    Public ReadOnly Property OrderStatusDesc() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Select Case Char.ToUpper(msOrderStatus)
                    Case "S"c
                        OrderStatusDesc = "Submitted"
                    Case "0"c
                        OrderStatusDesc = "Live"
                    Case "1"c
                        OrderStatusDesc = "Partially filled"
                    Case "2"c
                        OrderStatusDesc = "Filled"
                    Case "4"c
                        OrderStatusDesc = "Canceled"
                    Case "5"c
                        OrderStatusDesc = "Replaced"
                    Case "6"c
                        OrderStatusDesc = "Pending Cancel"
                    Case "7"c
                        OrderStatusDesc = "Stopped"
                    Case "8"c
                        OrderStatusDesc = "Rejected"
                    Case "A"c
                        OrderStatusDesc = "Pending New"
                    Case "E"c
                        OrderStatusDesc = "Pending Replace"
                    Case Else
                        OrderStatusDesc = "Unknown Status " & msOrderStatus
                End Select
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderMsg() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderMsg = msOrderMsg
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the last fill added, not the earliest, parsed with the exact seconds-only pattern. With
    ''' no fills, it returns 1/1/1970.
    ''' </summary>
    Public ReadOnly Property ExecutionDate() As Date
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                If mnNumFills > 0 Then
                    ExecutionDate = Date.ParseExact(masFillDateUTC(mnNumFills - 1), "yyyyMMdd-HH:mm:ss", goUSCulture, DateTimeStyles.AssumeUniversal)
                Else
                    ExecutionDate = #1/1/1970#
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the quantity-weighted average price using signed quantities. Fills of 100 at 10 and
    ''' 50 at 12 give 1600 / 150 = 10.6667. A buy of 100 at 10 and a sell of 50 at 12 give 400 / 50
    ''' = 8. When the signed total is 0, such as a buy and a sell of 100 each, it returns 0.
    ''' </summary>
    Public ReadOnly Property ExecutionPrice() As Double
        Get
            Dim sProcName As String = String.Empty
            Dim nFill As Integer
            Dim nQty As Integer
            Dim dTotalValue As Double

            Try
                For nFill = 0 To mnNumFills - 1
                    dTotalValue += madFillPrice(nFill) * manFillQuantity(nFill)
                    nQty += manFillQuantity(nFill)
                Next nFill

                If nQty <> 0 Then
                    ExecutionPrice = dTotalValue / nQty
                Else
                    ExecutionPrice = 0.0#
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the signed sum of fill quantities, so buys and sells offset each other. With no
    ''' fills, the loop is skipped and the result is 0.
    ''' </summary>
    Public Function QuantityFilled() As Integer
        Dim sProcName As String = String.Empty
        Dim nFill As Integer
        Dim nQty As Integer

        Try
            For nFill = 0 To mnNumFills - 1
                nQty += manFillQuantity(nFill)
            Next nFill
            QuantityFilled = nQty
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored string without changing it, unlike CreateMsg. It tries the millisecond
    ''' pattern, then the seconds-only pattern. Nothing, empty or unparsable text gives 1/1/1970. A
    ''' successful parse returns the value converted to local time because of AssumeUniversal.
    ''' </summary>
    Public ReadOnly Property UTCTransactionTimeToDate() As Date
        Get
            Dim sProcName As String : sProcName = String.Empty
            Dim dDate As Date

            Try
                If msUTCTransactionTime IsNot Nothing AndAlso msUTCTransactionTime.Length > 0 Then
                    'Ensure the time is UTC
                    If Date.TryParseExact(msUTCTransactionTime, "yyyyMMdd-HH:mm:ss.fff", goUSCulture, DateTimeStyles.AssumeUniversal, dDate) Then
                        'Time is correct
                        UTCTransactionTimeToDate = dDate
                    ElseIf Date.TryParseExact(msUTCTransactionTime, "yyyyMMdd-HH:mm:ss", goUSCulture, DateTimeStyles.AssumeUniversal, dDate) Then
                        'Time is correct
                        UTCTransactionTimeToDate = dDate
                    Else
                        UTCTransactionTimeToDate = #1/1/1970#
                    End If
                Else
                    UTCTransactionTimeToDate = #1/1/1970#
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Combines the account, the ToStringConfirm text, the raw status character, the status message
    ''' and the order ID into one line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sProcName As String : sProcName = String.Empty

        Try
            ToString = "Account: " & msAccountNumber & "; " & ToStringConfirm() & "; Status: " & msOrderStatus & " Msg: " & msOrderMsg & "; OrderID: " & msOrderID
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds direction, quantity, unit, symbol, price text, TIF text and route. For example, BUY,
    ''' 100, security type CS, symbol XYZ, order type 2, limit price 10.5 and TIF 0 give "BUY 100
    ''' shares of XYZ, Limit $10.50 Day" followed by the route. Prices use the "0.00" pattern under
    ''' the current culture.
    ''' </summary>
    Public Function ToStringConfirm() As String
        Dim sProcName As String : sProcName = String.Empty
        Dim sQty As String
        Dim sLimit As String

        Try
            'Returns an informative string for display purposes.
            Select Case msOrderType
                Case "1"c
                    sLimit = "Market"
                Case "2"c
                    sLimit = "Limit $" & Format(mdLimitPrice, "0.00")
                Case "3"c
                    sLimit = "Stop $" & Format(mdStopPrice, "0.00")
                Case "4"c
                    sLimit = "Stop Limit $" & Format(mdStopPrice, "0.00") & " $" & Format(mdLimitPrice, "0.00")
                Case "5"c
                    sLimit = "Market on Close"
                Case "B"c
                    sLimit = "Limit on Close"
                Case Else
                    sLimit = "unknown (" & msOrderType & ")"
            End Select
            ' Only security type CS uses shares or share; every other type, including MLEG and
            ' OPT, uses contracts or contract.
            sQty = CStr(If(SecurityType = "CS", IIf(Quantity > 1, "shares", "share"), IIf(Quantity > 1, "contracts", "contract")))
            ToStringConfirm = msOrderDirection & " " & Quantity & " " & sQty & " of " & Symbol & ", " & sLimit & " " & TIFDesc & " " & OrderRoute
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    Public ReadOnly Property AccountNumber() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                AccountNumber = msAccountNumber
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderID() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderID = msOrderID
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Symbol() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Symbol = msSymbol
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Country = msCountry
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Exchange = msExchange
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SecurityType() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                SecurityType = msSecurityType
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The comparison is case-insensitive, so mleg matches. If the security type is Nothing,
    ''' ToUpper throws, and a handled exception returns False.
    ''' </summary>
    Public Function IsMultiLeg() As Boolean
        Dim sProcName As String : sProcName = String.Empty

        Try
            IsMultiLeg = (msSecurityType.ToUpper = "MLEG")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    Public ReadOnly Property Quantity() As Integer
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Quantity = mnOrderQuantity
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderDirection() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderDirection = msOrderDirection
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' CreateMsg writes this value as the text True or False.
    ''' </summary>
    Public ReadOnly Property OptCall() As Boolean
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OptCall = mbOptCall
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptStrikePrice() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OptStrikePrice = mdOptStrikePrice
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OptFutExpiration() As Date
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OptFutExpiration = mdOptFutExpiration
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderType() As Char
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderType = msOrderType
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the same codes as ToStringConfirm, but code 3 reads "Stop Market" here and "Stop"
    ''' there.
    ''' </summary>
    Public ReadOnly Property OrderTypeDesc() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Select Case msOrderType
                    Case "1"c
                        OrderTypeDesc = "Market"
                    Case "2"c
                        OrderTypeDesc = "Limit"
                    Case "3"c
                        OrderTypeDesc = "Stop Market"
                    Case "4"c
                        OrderTypeDesc = "Stop Limit"
                    Case "5"c
                        OrderTypeDesc = "Market on Close"
                    Case "B"c
                        OrderTypeDesc = "Limit on Close"
                    Case Else
                        OrderTypeDesc = "Unknown Type " & msOrderType
                End Select
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property TIF() As Char
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                TIF = msTIF
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps the TIF codes 0 to 7 that OrderIsExpired groups. An unmatched code is shown after
    ''' "Unknown TIF ".
    ''' </summary>
    Public ReadOnly Property TIFDesc() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Select Case msTIF
                    Case "0"c
                        TIFDesc = "Day"
                    Case "1"c
                        TIFDesc = "GTC"
                    Case "2"c
                        TIFDesc = "At the opening"
                    Case "3"c
                        TIFDesc = "IOC"
                    Case "4"c
                        TIFDesc = "FOK"
                    Case "5"c
                        TIFDesc = "GT Crossing"
                    Case "6"c
                        TIFDesc = "GT Date"
                    Case "7"c
                        TIFDesc = "At the closing"
                    Case Else
                        TIFDesc = "Unknown TIF " & msTIF
                End Select
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Consulted by OrderIsExpired only when the TIF is 6.
    ''' </summary>
    Public ReadOnly Property GoodTillDate() As Date
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                GoodTillDate = mdGoodTillDate
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ToStringConfirm shows this with two decimals for order types 2 and 4.
    ''' </summary>
    Public ReadOnly Property LimitPrice() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                LimitPrice = mdLimitPrice
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ToStringConfirm shows this with two decimals for order types 3 and 4, ahead of the limit
    ''' price.
    ''' </summary>
    Public ReadOnly Property StopPrice() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                StopPrice = mdStopPrice
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property OrderRoute() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderRoute = msOrderRoute
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored string. After CreateMsg has run, this is the normalized form with
    ''' milliseconds, or the 1970 replacement.
    ''' </summary>
    Public ReadOnly Property UTCTransactionTime() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                UTCTransactionTime = msUTCTransactionTime
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The base for the day-order cutoff in OrderIsExpired. It is written to the message just
    ''' before the order-level fees.
    ''' </summary>
    Public ReadOnly Property DateReceived() As Date
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                DateReceived = mdReceived
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Order-level commission written as the nineteenth message field. It is set independently of
    ''' the per-fill commissions.
    ''' </summary>
    Public Property Commission() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Commission = mdCommission
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As Double)
            mdCommission = value
        End Set
    End Property

    ''' <summary>
    ''' Order-level fees written right after DateReceived in CreateMsg. The value is not derived
    ''' from the per-fill fees.
    ''' </summary>
    Public Property Fees() As Double
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                Fees = mdFees
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As Double)
            mdFees = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the first of the five trailing message fields.
    ''' </summary>
    Public Property OrderIDToCancel() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderIDToCancel = msOrderIDToCancel
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As String)
            msOrderIDToCancel = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the second trailing message field, right after the cancel target ID.
    ''' </summary>
    Public Property OrderIDNEXA() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                OrderIDNEXA = msOrderIDNEXA
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As String)
            msOrderIDNEXA = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the third trailing message field, before the delayed last price.
    ''' </summary>
    Public Property PositionHistoricalID() As String
        Get
            Dim sProcName As String : sProcName = String.Empty

            Try
                PositionHistoricalID = msPositionHistoricalID
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal value As String)
            msPositionHistoricalID = value
        End Set
    End Property

End Class
