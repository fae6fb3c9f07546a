Imports ZenveLor.modOTError
Imports VTBrokerageUI110.modIcons
Imports VelnoMex.modUtility
Imports ZenveLor.modTrace
Imports System.Text
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTTradePlanEngine110
Imports VTBrokerageUI110

''' <summary>
''' Holds one account's holding in one symbol: signed fills in parallel arrays, the orders keyed
''' by OrderID, and the real-time and delayed marks used for the profit and loss figures.
''' </summary>
Public Class CGXTPosition

#Region "Private member variables"
    Private mnCapacity As Integer 'size of the last message: used to size buffers
    Private mcolFuturesSymbols As Dictionary(Of String, CFixFuturesSymbol)

    Private ReadOnly msAccountNumber As String
    Private ReadOnly msOfficeCode As String
    Private ReadOnly msCorrespondentCode As String
    Private ReadOnly msAccountType As String
    Private ReadOnly msCurrencyCode As String
    Private ReadOnly msSymbol As String
    Private ReadOnly msSecurityType As String 'CS, OPT, FUT, CSDR, Spread
    Private msHistoricalID As String

    Private mdQuantity As Double
    Private mdLastPriceRT As Double  'Datafeed mark to market.
    Private mbNewLastPriceRT As Boolean
    Private mdLastPriceDelayed As Double  'Datafeed mark to market.
    Private mbNewLastPriceDelayed As Boolean
    Private mbSentRT As Boolean 'True if we sent an RT mark.  False if we sent delayed.

    'Sending a price of zero will cause us to use the last fill price
    Private mnNumFills As Integer
    ''' <summary>
    ''' Fill index where the current open trade begins. It is set only by SetNewOpenFillIndex
    ''' and reset to 0 with the fills.
    ''' </summary>
    Private mnFillIndexOpen As Integer 'Stores the index of the first fill that has not been netted with a subsequent fill.
    ''' <summary>
    ''' The three fill arrays are parallel and always resized together to mnNumFills entries.
    ''' Quantities are signed: buys positive, sells negative.
    ''' </summary>
    Private manFillQuantity() As Integer
    Private madFillPrice() As Double

    Private masFillDateUTC() As String

    Private moLockOrders As System.Threading.ReaderWriterLockSlim
    'Dictionary of the Orders organized by OrderID
    Private mcolOrders As SortedList(Of String, CGXTOrder)
#End Region 'Private member variables

#Region "Code to validate the format of position messages"

    Public Shared Function ValidPositionData(ByVal sPositionData As String, ByVal nDataSource As CFixServer.enuCreationSource, ByRef sErrorMsg As String) As Boolean
        Const ksPositionData As String = "Position Data"
        Dim sBuffer As String = String.Empty

        Try
            Dim sSplit() As String
            Dim cDelimeter As Char
            Dim dVar As Double

            If nDataSource = CFixServer.enuCreationSource.enuIBFTP Then
                cDelimeter = "|"c
            Else
                cDelimeter = ";"c
            End If

            sErrorMsg = ""

            sSplit = (sPositionData.Split(cDelimeter))

            ' Field-count rules per source: FIX needs at least 14, SOD exactly 11, MTS exactly
            ' 14, IBFTP exactly 29. Any other source gets no count check, so the reads below
            ' need at least 11 fields.
            If nDataSource = CFixServer.enuCreationSource.enuFixMessage Then
                If sSplit.Length < 14 Then
                    sErrorMsg = "Too few fields. Expected at least 14. Received only: " & sSplit.Length & " fields."
                    Return False
                End If
            ElseIf nDataSource = CFixServer.enuCreationSource.enuSOD Then
                If sSplit.Length <> 11 Then
                    sErrorMsg = "Invalid number of fields. Expected 11. Received: " & sSplit.Length & " fields."
                    Return False
                End If
            ElseIf nDataSource = CFixServer.enuCreationSource.enuMTS Then
                If sSplit.Length <> 14 Then
                    sErrorMsg = "Invalid number of fields. Expected 14. Received: " & sSplit.Length & " fields."
                    Return False
                End If
            ElseIf nDataSource = CFixServer.enuCreationSource.enuIBFTP Then
                If sSplit.Length <> 29 Then
                    sErrorMsg = "Invalid number of fields. Expected 29. Received: " & sSplit.Length & " fields."
                    Return False
                End If
            End If

            ' IBFTP records are '|' delimited and hold the account in field 1, which must be
            ' at least 4 characters, with quantity, cost basis and market price in fields 11,
            ' 13 and 16.
            If nDataSource = CFixServer.enuCreationSource.enuIBFTP Then
                'Account
                If sSplit(1).Length < 4 Then
                    sErrorMsg = "Invalid account number length (" & sSplit(1).Length & "): '" & sSplit(1) & "'"
                    Return False
                Else
                    'Do nothin. Allow for now.
                End If

                '[11]  CostBasis.Quantity = (long)
                '[13]  CostBasis.Amount = (double)
                '[16]  MarketPrice = (double)
                If Not Double.TryParse(sSplit(11), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, goUSCulture, dVar) Then
                    sErrorMsg = "Field 11 Quantity ('" & sSplit(11) & "') cannot be converted to a double."
                    Return False
                End If
                If Not Double.TryParse(sSplit(13), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, goUSCulture, dVar) Then
                    sErrorMsg = "Field 13 CostBasis ('" & sSplit(13) & "') cannot be converted to a double."
                    Return False
                End If
                If Not Double.TryParse(sSplit(16), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, goUSCulture, dVar) Then
                    sErrorMsg = "Field 16 MarketPrice ('" & sSplit(16) & "') cannot be converted to a double."
                    Return False
                End If
            Else
                ' Other sources hold the last price in field 9 and the quantity in field 10.
                ' TryParse here uses goUSCulture, matching how CreateMsg writes numbers.
                If Not Double.TryParse(sSplit(9), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, goUSCulture, dVar) Then
                    sErrorMsg = "Field 9 LastPrice ('" & sSplit(9) & "') cannot be converted to a double."
                    Return False
                End If
                If Not Double.TryParse(sSplit(10), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, goUSCulture, dVar) Then
                    sErrorMsg = "Field 10 Quantity ('" & sSplit(10) & "') cannot be converted to a double."
                    Return False
                End If
            End If

            If nDataSource = CFixServer.enuCreationSource.enuMTS Then
                ' The comparison ignores case, so "short" and "MARGIN" pass.
                If StrComp(sSplit(5), "Short", CompareMethod.Text) <> 0 AndAlso StrComp(sSplit(5), "Margin", CompareMethod.Text) <> 0 Then
                    sErrorMsg = "Field 5 PositionType ('" & sSplit(5) & "') has an invalid value. Value should either be Margin or Short."
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Call after fills are added so that CreateMsg without all executions starts at the first
    ''' fill of the current open trade.
    ''' </summary>
    Friend Sub SetNewOpenFillIndex()
        Me.mnFillIndexOpen = Me.DetermineFirstOpenExecutionReport
    End Sub

#Region "String encoding / decoding"

    ''' <summary>
    ''' Encode this position in a data transfer string
    ''' </summary>
    Public Function CreateMsg(ByVal bIncludeAllOrders As Boolean, ByVal bIncludeALLExecutions As Boolean, ByVal bRT As Boolean, ByVal bDecodeOrderID As Boolean) As String
        Const ksBLANK_QUANTITY As String = ";"
        Const LEADING_DELIM_AND_BLANK_QUANTITY_LEN As Integer = 2 '"';'"

        Dim sBuffer As String = String.Empty
        Try
            Dim sPosition As StringBuilder
            Dim sOrderAndExecutionLeg As StringBuilder
            Dim nFillLoopIndex As Integer
            Dim oOrder As CGXTOrder
            Dim nFillIndexEnd As Integer
            Dim nFillIndexStart As Integer
            Dim colOrderSorted As SortedList(Of String, CGXTOrder)
            Dim oOpenOrders As SortedList(Of String, CGXTOrder)

            ' Sized from the previous message length plus 10% to limit regrowth. The first
            ' call starts at zero capacity and grows as needed.
            sPosition = New StringBuilder(CInt(Me.mnCapacity * 1.1))
            sOrderAndExecutionLeg = New StringBuilder(CInt(Me.mnCapacity * 1.1))
            nFillIndexEnd = Me.mnNumFills

            If bIncludeALLExecutions Then
                nFillIndexStart = 0
            Else
                ' Without bIncludeALLExecutions, only fills from the current open trade are
                ' sent, and the count field below matches that range.
                nFillIndexStart = Me.mnFillIndexOpen
            End If

            ' Fixed header order: office, a literal 00, correspondent, account, type,
            ' currency, symbol, security type, chosen mark, quantity, historical ID, an empty
            ' field, then the fill count. Numbers use goUSCulture so the decimal separator
            ' never collides with ';'.
            sPosition.Append("POSITION;" & Me.msOfficeCode & ";00;" & Me.msCorrespondentCode & ";" & Me.msAccountNumber & ";" & Me.msAccountType & ";" & Me.msCurrencyCode & ";" & Me.msSymbol & ";" & Me.msSecurityType & ";" & TIIf(bRT, Me.mdLastPriceRT, Me.mdLastPriceDelayed).ToString(goUSCulture) & ";" & Me.mdQuantity.ToString(goUSCulture) & ";" & Me.msHistoricalID & ";;" & (nFillIndexEnd - nFillIndexStart))
            For nFillLoopIndex = nFillIndexStart To (nFillIndexEnd - 1)
                sPosition.Append(";" & Me.manFillQuantity(nFillLoopIndex) & ";" & Me.madFillPrice(nFillLoopIndex).ToString(goUSCulture) & ";" & Me.masFillDateUTC(nFillLoopIndex)) 'There is an existing bug here. The date separator for execution reports is a ';' and that is now also separating orders. However this is inconsequencial since the Order object does not use the execution legs of a position. They already have this information at the Order level. ie. if you are parsing an order then look for orders. If you are parsing positions look for position level execution legs.
            Next nFillLoopIndex

            ' Trailer carries the delayed mark and bRT, which concatenates as True or False.
            sPosition.Append(";" & Me.mdLastPriceDelayed.ToString(goUSCulture) & ";" & bRT)

            'Get the objects quickly so we don't stay in the lock.
            Me.moLockOrders.EnterReadLock()
            Try
                ' Orders are copied under the read lock and serialized after it is released,
                ' so the order's own CreateMsg runs outside the lock.
                colOrderSorted = New SortedList(Of String, CGXTOrder)(mcolOrders)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try

            If bIncludeAllOrders Then
                'Sort the dictionary by fill date
                oOpenOrders = New SortedList(Of String, CGXTOrder)
                For Each oOrder In colOrderSorted.Values
                    oOpenOrders.Add(Format(oOrder.ExecutionDate, "yyyyMMdd-HH:mm:ss.fff") & " - " & oOrder.OrderID, oOrder)
                Next
            Else
                'Sort the dictionary by first OPEN fill date
                oOpenOrders = Me.DetermineOpenOrders(colOrderSorted)

                'Show those that were placed but have not gotten partial fills yet.
                For Each oOrder In colOrderSorted.Values
                    ' Live orders with nothing filled are added by receive date. They cannot
                    ' collide with the filled orders' keys, which require a nonzero filled
                    ' quantity.
                    If oOrder.QuantityFilled = 0 Then
                        If oOrder.OrderIsLive Then
                            oOpenOrders.Add(Format(oOrder.DateReceived, "yyyyMMdd-HH:mm:ss.fff") & " - " & oOrder.OrderID, oOrder)
                        End If
                    End If
                Next
            End If

            'Generate the output.
            For Each oOrder In oOpenOrders.Values
                ' Orders are separated by Chr(4), with none before the first.
                If sOrderAndExecutionLeg.Length > 0 Then sOrderAndExecutionLeg.Append(Chr(4))
                sOrderAndExecutionLeg.Append(oOrder.CreateMsg(bRT, bDecodeOrderID))
            Next

            ' The ';' and Chr(4) marker is always appended, even when there are no orders.
            sPosition.Append(";" & Chr(4) & sOrderAndExecutionLeg.ToString)

            ' Remembered to size the buffers on the next call.
            Me.mnCapacity = sPosition.Length
            Return sPosition.ToString
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

#End Region

#Region "Property changed notification"

    ''' <summary>
    ''' This gets called after a update to a property of the object.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal sPropertyName As String)
    End Sub

#End Region

#Region "Code to manage execution leg"
    Public Sub AddExecutionReport(ByVal oMsg As CMessage8_ExecutionReport)
        Const ksMETHOD As String = "AddExecutionReport"
        Dim sBuffer As String = String.Empty
        Try
            ' The sign is taken from the order side, so sells are stored as negative
            ' quantities.
            Me.AddExecutionReport(TIIf(oMsg.SideIsBuy, oMsg.QuantityFilled, -oMsg.QuantityFilled), oMsg.FillPrice, oMsg.TransactionTimeUTC)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Sub


    Public Sub AddExecutionReport(ByVal nQuantityFilled As Integer, ByVal dFillPrice As Double, ByVal sUTCFillDate As String)
        Dim sBuffer As String = String.Empty
        Try
            ' The count is raised first so that the ReDim upper bound mnNumFills - 1 covers
            ' the new slot. Each add copies all three arrays.
            mnNumFills += 1
            ReDim Preserve manFillQuantity(mnNumFills - 1)
            ReDim Preserve madFillPrice(mnNumFills - 1)
            ReDim Preserve masFillDateUTC(mnNumFills - 1)
            manFillQuantity(mnNumFills - 1) = nQuantityFilled
            madFillPrice(mnNumFills - 1) = dFillPrice
            masFillDateUTC(mnNumFills - 1) = sUTCFillDate


            'This order was called with position info so no need to sync there, but notify our own client
            Me.NotifyPropertyChanged("Quantity")
            Me.NotifyPropertyChanged("SL_EntryDate")
            Me.NotifyPropertyChanged("SL_EntryPrice")
            Me.NotifyPropertyChanged("SL_UnrealizedPL")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Sub

    Public Sub AddExecutionReports(ByVal oOrder As CGXTOrder)
        Const ksMETHOD As String = "AddExecutionReports"
        Dim sBuffer As String = String.Empty
        Try
            Dim nLoop As Integer
            For nLoop = 0 To oOrder.NumExecutionReports - 1
                ' Fills are appended in the order's own report order, after any existing
                ' fills.
                Me.AddExecutionReport(oOrder.ExecutionReportQuantity(nLoop), oOrder.ExecutionReportPrice(nLoop), oOrder.ExecutionReportDateUTCAsString(nLoop))
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Sub

    Public Sub ResetExecutionReports()
        Const ksMETHOD As String = "ResetExecutionReports"
        Dim sBuffer As String = String.Empty
        Try
            mnNumFills = 0

            Me.mnFillIndexOpen = 0

            ' An upper bound of -1 gives zero-length arrays, keeping the three arrays in step
            ' with mnNumFills = 0.
            ReDim Preserve manFillQuantity(mnNumFills - 1)
            ReDim Preserve madFillPrice(mnNumFills - 1)
            ReDim Preserve masFillDateUTC(mnNumFills - 1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Sub


    'Execution report properties
    Public ReadOnly Property NumExecutionReports() As Integer
        Get
            Const ksMETHOD As String = "NumExecutionReports"
            Dim sBuffer As String = String.Empty
            Try

                Return mnNumFills

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property

    Default Public Property ExecutionReportQuantity(ByVal nIndex As Integer) As Integer
        Get
            Const ksMETHOD As String = "ExecutionReportQuantity"
            Dim sBuffer As String = String.Empty
            Try

                Return manFillQuantity(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
        Set(ByVal Value As Integer)
            manFillQuantity(nIndex) = Value
        End Set
    End Property

    Public Property ExecutionReportPrice(ByVal nIndex As Integer) As Double
        Get
            Const ksMETHOD As String = "ExecutionReportPrice"
            Dim sBuffer As String = String.Empty
            Try

                Return madFillPrice(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
        Set(ByVal dFillPrice As Double)
            madFillPrice(nIndex) = dFillPrice
        End Set
    End Property


    Public Property ExecutionReportDateUTCAsString(ByVal nIndex As Integer) As String
        Get
            Const ksMETHOD As String = "ExecutionReportTimeUTCAsString"
            Dim sBuffer As String = String.Empty
            Try
                Return masFillDateUTC(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try

        End Get
        Set(ByVal sFillDateUTC As String)
            masFillDateUTC(nIndex) = sFillDateUTC
            Exit Property
        End Set
    End Property

    Public ReadOnly Property ExecutionReportDateUTC(ByVal nIndex As Integer) As Date
        Get
            Const ksMETHOD As String = "ExecutionReportTimeUTC"
            Dim sBuffer As String = String.Empty
            ' Stored fill times must match yyyyMMdd-HH:mm:ss exactly; any fractional seconds
            ' make ParseExact throw. The time is read as UTC and returned in local time.
            Try
                '20011231-23:59:59.999
                Return Date.ParseExact(masFillDateUTC(nIndex), "yyyyMMdd-HH:mm:ss", goUSCulture, Globalization.DateTimeStyles.AssumeUniversal)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property

    ''' <summary> 
    ''' Get the index of the first execution report that was not offset by the opposite side. 
    ''' </summary> 
    ''' <remarks></remarks> 
    Private Function DetermineFirstOpenExecutionReport() As Integer
        Dim nFillIndex As Integer
        Dim nNetFilledQty As Integer
        Dim nLoop As Integer

        DetermineFirstOpenExecutionReport = 0

        'Start our search with the CURRENT Fill Index
        nFillIndex = Me.mnFillIndexOpen

        'Loop through all execution reports starting with either the first report presented during SOD or where we last calulate a zero positio size.
        For nLoop = Me.mnFillIndexOpen To Me.mnNumFills - 1
            'Add up the quantities
            nNetFilledQty += Me.manFillQuantity(nLoop)

            'Entire position exited at some point. Save the fill index
            If nNetFilledQty = 0 Then
                ' Any point where the running sum returns to zero marks a flat position, so
                ' the next fill begins the open trade. Fills +100, -100, +50 from index 0 give
                ' 2. The sum starts at the current open index, so fills before it must already
                ' net to zero.
                nFillIndex = nLoop + 1
            End If
        Next

        ' With no later flat point the index stays where it was; it never moves backward.
        Return nFillIndex

    End Function

#End Region

#Region "Code to manage orders - these are linked back to from the execution legs"
    ''' <summary>
    ''' Scan through the dictionary of orders and return those that affected trades that are still on the books
    ''' </summary>
    Private Function DetermineOpenOrders(ByVal colOrders As SortedList(Of String, CGXTOrder)) As SortedList(Of String, CGXTOrder)
        Dim nNetFilledQuantity As Integer
        Dim oOrder As CGXTOrder
        Dim colOrdersFilledSorted As New SortedList(Of String, CGXTOrder)
        Dim colResults As New SortedList(Of String, CGXTOrder)

        'Get a list the orders sorted by fill date that are at least partially filled.
        For Each oOrder In colOrders.Values
            'Show those that have been filled (or partially filled).
            If oOrder.QuantityFilled <> 0 Then
                ' The key starts with a fixed-width date, so text ordering is time ordering;
                ' the OrderID suffix keeps orders with equal times apart.
                colOrdersFilledSorted.Add(Format(oOrder.ExecutionDate, "yyyyMMdd-HH:mm:ss.fff") & " - " & oOrder.OrderID, oOrder)
            End If
        Next

        'Just get those that have left an open position on the book, ie non zero netted filled quantity
        For Each oOrder In colOrdersFilledSorted.Values

            'If this is the leg of the trade closing the position then reset the results 
            If nNetFilledQuantity = 0 Then colResults.Clear()

            ' Results are cleared whenever the running net is zero before the next order is
            ' added. Only orders since the last flat point remain, and the order that closed a
            ' prior trade is dropped when the next one starts.
            nNetFilledQuantity += oOrder.QuantityFilled

            colResults.Add(Format(oOrder.ExecutionDate, "yyyyMMdd-HH:mm:ss.fff") & " - " & oOrder.OrderID, oOrder)
        Next

        Return colResults

    End Function

#End Region

#Region "Properties that must be gotten from table analysis or order inspection"

    Public Function EntryDate() As Date
        Const ksMETHOD As String = "EntryDate"
        Dim sBuffer As String = String.Empty
        Try
            ' Uses the first stored fill, not the first fill of the current open trade. With
            ' no fills it returns the 1/1/1970 placeholder.
            If Me.mnNumFills > 0 Then
                '20011231-23:59:59.999
                Return Date.ParseExact(masFillDateUTC(0), "yyyyMMdd-HH:mm:ss", goUSCulture, Globalization.DateTimeStyles.AssumeUniversal)
            Else
                Return #1/1/1970#
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function ExitDate() As Date
        Const ksMETHOD As String = "ExitDate"
        Dim sBuffer As String = String.Empty
        Try
            ' Needs at least two fills; a single fill also returns 1/1/1970.
            If mnNumFills - 1 > 0 Then
                '20011231-23:59:59.999
                Return Date.ParseExact(masFillDateUTC(mnNumFills - 1), "yyyyMMdd-HH:mm:ss", goUSCulture, Globalization.DateTimeStyles.AssumeUniversal)
            Else
                Return #1/1/1970#
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function EntryPrice() As Double
        Const ksMETHOD As String = "EntryPrice"
        Dim sBuffer As String = String.Empty
        Try
            Dim dCost As Double
            Dim nTotQty As Integer
            Dim i As Integer

            For i = 0 To mnNumFills - 1
                ' Averages the fills on the same side as the first fill. Example: +100@10,
                ' +100@12, -50@13 gives 2200 / 200 = 11. With no fills the loop never reads
                ' index 0, and 0 is returned.
                If ((manFillQuantity(0) > 0) = (manFillQuantity(i) > 0)) Then
                    dCost += madFillPrice(i) * manFillQuantity(i)

                    nTotQty += manFillQuantity(i)
                End If
            Next

            If nTotQty <> 0 Then
                Return dCost / nTotQty
            Else
                Return 0.0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function ExitPrice() As Double
        Const ksMETHOD As String = "ExitPrice"
        Dim sBuffer As String = String.Empty
        Try
            Dim dCost As Double
            Dim nTotQty As Integer
            Dim i As Integer

            For i = 0 To mnNumFills - 1
                ' Averages the fills opposite the first fill. In the example above, -50@13
                ' gives -650 / -50 = 13. A zero-quantity fill counts on the sell side in both
                ' this and EntryPrice.
                If ((manFillQuantity(0) > 0) <> (manFillQuantity(i) > 0)) Then
                    dCost += madFillPrice(i) * manFillQuantity(i)

                    nTotQty += manFillQuantity(i)
                End If
            Next

            If nTotQty <> 0 Then
                Return dCost / nTotQty
            Else
                Return 0.0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    ''' <summary>
    ''' Compute the P/L Realized by a position when it is really a succession of daytrades.
    ''' </summary>
    ''' <param name="bSinceEntry">when true the realized profit is summed since the entry of an original position. False will sum the order legs since the beginning of the day.</param>
    ''' <returns>Realized P/L</returns>
    ''' <remarks>Execution legs offsetted are summed together. CashBased P/L does not consider the cost basis of previous positions still open.</remarks>

    Public Function RealizedPL(ByVal bSinceEntry As Boolean) As Double
        Const ksMETHOD As String = "RealizedPL"
        Dim sBuffer As String = String.Empty
        Try
            If mnNumFills <= 0 Then
                Return 0
            End If

            'True if long, false if short
            Dim boCurrentPosLong As Boolean
            ' When flat, the side is inferred from the last fill. A final sell (-100) means
            ' the closed position was long.
            If mdQuantity = 0 AndAlso mnNumFills > 0 Then
                boCurrentPosLong = -manFillQuantity(mnNumFills - 1) >= 0
            Else
                boCurrentPosLong = (mdQuantity >= 0)
            End If

            Dim nAdjustedPosSize As Integer
            Dim dPriceNetted As Double 'RunningCostBasis used to be cumulative
            Dim nQtyNetted As Integer 'NetFilledQuantity
            Dim nFillSize As Integer
            Dim nFill As Integer

            ' CInt rounds a fractional quantity to the nearest integer, half to even, before
            ' netting.
            nAdjustedPosSize = CInt(mdQuantity)

            'Loop through fills, taking the latest first. This allows us to recover the cost basis (average entry price).

            For nFill = mnNumFills - 1 To 0 Step -1

                'Do not add up entry executions
                If boCurrentPosLong <> (manFillQuantity(nFill) > 0) Then
                    ' With bSinceEntry False, only closing fills dated today count. The parsed
                    ' UTC time is converted to local time, so this compares local calendar
                    ' days.
                    If Not bSinceEntry Then
                        If ExecutionReportDateUTC(nFill).Date <> Now.Date Then Continue For
                    End If

                    'This is cash used to close the position.
                    dPriceNetted -= (madFillPrice(nFill) * manFillQuantity(nFill))

                    'Find our average cost basis
                    nQtyNetted += manFillQuantity(nFill)
                End If
            Next

            ' Second pass, newest fill first, over entry-side fills only. The open quantity is
            ' first matched against the most recent entries, and the entries left over are
            ' priced against nQtyNetted. Example: +100@10, +100@11, -100@12 with quantity 100.
            ' The fill at 11 absorbs the open 100, the fill at 10 offsets the -100 sold, and
            ' 1200 - 1000 = 200.
            For nFill = mnNumFills - 1 To 0 Step -1
                'Starting with the most recent fill,
                'loop until we net the current position size back to zero, using subtract the most recent
                'opposite side price * quantity from the cost basis.

                'fill size
                nFillSize = manFillQuantity(nFill)

                'Do not net entry quantities - just exit quantities
                If boCurrentPosLong = (nFillSize > 0) Then

                    'Net the size of the fill (nFillSize) against the
                    'running net position size (nAdjustedPosSize)
                    If nAdjustedPosSize <> 0 Then

                        If Math.Abs(nFillSize) <= Math.Abs(nAdjustedPosSize) Then
                            nAdjustedPosSize -= nFillSize
                            nFillSize = 0
                        Else
                            nFillSize -= nAdjustedPosSize
                            nAdjustedPosSize = 0
                        End If
                    End If

                    ' Only once the open quantity has been fully absorbed do older entries
                    ' count toward realized P/L. The partial branch takes part of nQtyNetted;
                    ' the other branch takes the rest and ends the loop.
                    If nAdjustedPosSize = 0 Then
                        'Position is zero so we can just net the price*qty now.

                        'Note: when it comes time to close out the first day trade day trade
                        'the position will be still partially open. The net filled quantity will be used to compute price netted.
                        'This would only occur when partially filling a closing order.
                        If Math.Abs(nFillSize) < Math.Abs(nQtyNetted) Then
                            dPriceNetted -= (madFillPrice(nFill) * nFillSize)
                            nQtyNetted += nFillSize
                        Else
                            ' nQtyNetted is negative for a long and positive for a short, so
                            ' -nQtyNetted is the entry quantity still needed to balance the
                            ' exits. Example: +100@10, -100@12 flat gives 1200 - 10 * 100 =
                            ' 200.
                            dPriceNetted -= (madFillPrice(nFill) * (-nQtyNetted))
                            Exit For
                        End If
                    End If
                End If
            Next

            'Apply the multiplier for options, futures, etc...
            'Note that the price netted is actually costBasis + proceeds because 'fill size' has the opposite sign as 'quantity'
            'cost basis * -100 = cash used to enter the position. This value is negative.
            'cash used to enter the position + sell * 100 = total cash. This is the realized profit ~ some funky logic: this is algebraically equivalent to : ( sell price - cost basis ) * 100
            dPriceNetted *= Me.Multiplier(False)

            Dim colOrders As List(Of CGXTOrder)

            Me.moLockOrders.EnterReadLock()
            Try
                colOrders = New List(Of CGXTOrder)(mcolOrders.Values)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try

            For Each oOrder As CGXTOrder In colOrders
                If Not bSinceEntry Then
                    If oOrder.ExecutionDate.Date <> Now.Date Then Continue For
                End If

                ' Every order in the list is charged commission plus fees, filled or not. With
                ' bSinceEntry False, only orders whose ExecutionDate falls on today's local
                ' date are charged.
                dPriceNetted -= (oOrder.Commission + oOrder.Fees)
            Next

            Return dPriceNetted


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    ''' <summary>
    ''' Compute the P/L of all live positions 
    ''' </summary>
    ''' <param name="bRT">Use RT quotes or delayed</param>
    ''' <returns>P/L Unrealized + P/L Realized during entire session</returns>
    ''' <remarks>This computation takes into account order commissions, fees, etc... (but not options exercise or assignment fee)</remarks>
    Public Function TotalPL(ByVal bRT As Boolean) As Double
        Const ksMETHOD As String = "TotalPL"
        Dim sBuffer As String = String.Empty
        Try
            Dim dPriceNetted As Double
            Dim nFill As Integer
            Dim dLastPrice As Double

            If mnNumFills = 0 Then
                Return 0
            End If

            'Loop through fills
            For nFill = 0 To Me.mnNumFills - 1
                ' Buys add negative cash and sells add positive cash. Example: +100@10 and
                ' -60@12 give -1000 + 720 = -280.
                dPriceNetted -= (madFillPrice(nFill) * manFillQuantity(nFill))
            Next

            'Mark to market
            If bRT Then
                dLastPrice = Me.LastPriceRT
            Else
                dLastPrice = Me.LastPriceDelayed
            End If


            ' Marks the quantity to market. Continuing the example, 40 * 11 = 440, so the
            ' total is 160: 120 realized plus 40 unrealized. The figures add up this way only
            ' while mdQuantity equals the sum of the stored fill quantities.
            If dLastPrice <> 0 Then  'Should we be using the data we have
                dPriceNetted += Me.mdQuantity * dLastPrice
            Else
                'When in doubt use our last execution price.
                dPriceNetted += Me.mdQuantity * madFillPrice(Me.mnNumFills - 1)
            End If

            'Apply the multiplier for options, futures, etc...
            'Note that the price netted is actually costBasis * -1 because 'fill size' has the opposite sign as 'quantity'sum( -managed a profit) 
            'So when we multiply by 'quantity' (negative for short) we end up with inverted signs.
            dPriceNetted *= Me.Multiplier(False)

            Dim colOrders As List(Of CGXTOrder)

            Me.moLockOrders.EnterReadLock()
            Try
                colOrders = New List(Of CGXTOrder)(mcolOrders.Values)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try

            For Each oOrder As CGXTOrder In colOrders
                ' All orders' commissions and fees are deducted, with no date filter.
                dPriceNetted -= (oOrder.Commission + oOrder.Fees)
            Next

            Return dPriceNetted

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function


    ''' <summary>
    ''' Only return the unrealized P/L of what is left on the books.
    ''' </summary>
    ''' <param name="bRT">Use RT quotes if available</param>
    ''' <returns></returns>
    ''' <remarks>This method does not take into account commissions or fees.</remarks>
    Public Function UnrealizedProfitLoss(ByVal bRT As Boolean) As Double
        Const ksMETHOD As String = "UnrealizedPL"
        Dim sBuffer As String = String.Empty
        Try
            If mnNumFills <= 0 Then
                Return 0
            End If

            'True if long, false if short
            Dim boCurrentPosLong As Boolean
            ' Zero quantity counts as long. The mark term is then zero, and the first
            ' long-side fill ends the loop.
            boCurrentPosLong = (mdQuantity >= 0)

            Dim nFillSize As Integer
            Dim nPosSizeToNet As Integer
            Dim dCostBasis As Double
            Dim nFill As Integer

            ' The open quantity is negated so that adding same-side fill sizes drives it back
            ' toward zero. A quantity of 100 starts at -100.
            nPosSizeToNet = -1 * CInt(mdQuantity)

            If bRT Then
                ' Marks the open quantity at the chosen quote. A quote of zero values it at
                ' zero here; TotalPL instead falls back to the last fill price.
                dCostBasis -= nPosSizeToNet * Me.LastPriceRT
            Else
                dCostBasis -= nPosSizeToNet * Me.LastPriceDelayed
            End If

            'Loop through fills, going backwards because we should find our most recent cost basis for open positions
            For nFill = mnNumFills - 1 To 0 Step -1
                'Starting with the most recent fill,
                'add up the price * quantity until we net the current position size back to zero

                'fill size
                nFillSize = manFillQuantity(nFill)

                'Do not add up entries
                If boCurrentPosLong = (nFillSize > 0) Then

                    ' Newest entries form the cost basis of what is still open. Example:
                    ' +100@10, quantity 100, mark 12 gives 1200 - 1000 = 200 before the
                    ' multiplier.
                    If Math.Abs(nFillSize) < Math.Abs(nPosSizeToNet) Then
                        dCostBasis -= (madFillPrice(nFill) * nFillSize)
                        nPosSizeToNet += nFillSize
                    Else
                        dCostBasis -= (madFillPrice(nFill) * -nPosSizeToNet)
                        Exit For
                    End If
                End If
            Next

            'Apply the multiplier for options, futures, etc...
            'Note that the price netted is actually costBasis * -1 because 'fill size' has the opposite sign as 'quantity' sum(manAged positive profit) = -1 * cost basis
            dCostBasis *= Me.Multiplier(False)

            ' Commissions and fees are not deducted here.
            Return dCostBasis

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)
        End Try

    End Function
    ''' <summary>
    ''' Value of left in open positions at current prices
    ''' </summary>
    Public Function TotalValue(ByVal bRT As Boolean) As Double
        Const ksMETHOD As String = "TotalValue"
        Dim sBuffer As String = String.Empty
        Try
            Dim dLastPrice As Double

            If bRT Then
                dLastPrice = Me.LastPriceRT
            Else
                dLastPrice = Me.LastPriceDelayed
            End If

            ' Only options apply the multiplier. Two contracts marked at 1.50 give 300, while
            ' futures and other types return price times quantity.
            If Me.msSecurityType = "CS" Then
                Return dLastPrice * mdQuantity
            ElseIf Me.msSecurityType = "OPT" Then
                Return dLastPrice * mdQuantity * Me.Multiplier(False)
            ElseIf Me.msSecurityType = "FUT" Then
                Return dLastPrice * mdQuantity
            Else
                Return dLastPrice * mdQuantity
            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function


#End Region

#Region "Properties pertaining to adding and removing orders"

    Public Sub AddOrder(ByVal oOrder As CGXTOrder, ByVal bSetHistID As Boolean)
        Const ksMETHOD As String = "AddOrder"
        Dim sBuffer As String = String.Empty
        Try
            ' The historical ID is stamped before the order is stored.
            If bSetHistID Then oOrder.PositionHistoricalID = msHistoricalID
            Me.moLockOrders.EnterWriteLock()
            Try
                ' Assigning by key replaces any order with the same OrderID instead of
                ' throwing.
                Me.mcolOrders(oOrder.OrderID) = oOrder
            Finally
                Me.moLockOrders.ExitWriteLock()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Sub

    Public Sub RemoveOrder(ByVal oOrder As CGXTOrder)
        Const ksMETHOD As String = "RemodeOrder"
        Dim sBuffer As String = String.Empty
        Try
            Me.moLockOrders.EnterWriteLock()
            Try
                ' Removing an unknown OrderID leaves the list unchanged.
                mcolOrders.Remove(oOrder.OrderID)
            Finally
                Me.moLockOrders.ExitWriteLock()
            End Try


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Sub

    Public Sub ClearOrders()
        Me.moLockOrders.EnterWriteLock()
        Try
            mcolOrders.Clear()
        Finally
            Me.moLockOrders.ExitWriteLock()
        End Try
    End Sub

    Public Function OrderExists(ByVal sOrderID As String) As Boolean
        Const ksMETHOD As String = "OrderExists"
        Dim sBuffer As String = String.Empty

        Try
            Me.moLockOrders.EnterReadLock()
            Try
                Return Me.mcolOrders.ContainsKey(sOrderID)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function Order(ByVal sOrderID As String) As CGXTOrder
        Const ksMETHOD As String = "Order"
        Dim sBuffer As String = String.Empty

        Try
            Me.moLockOrders.EnterReadLock()
            Try
                ' The Return runs inside Try/Finally, so the read lock is released on every
                ' path. An unknown ID gives Nothing.
                If mcolOrders.ContainsKey(sOrderID) Then
                    Return mcolOrders(sOrderID)
                Else

                    Return Nothing
                End If
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    ''' <summary>
    ''' Return all orders associated with this position
    ''' </summary>
    Public Function GetOrders_FilledSorted(ByVal bIncludPartiallyFilledOrders As Boolean) As SortedList(Of String, CGXTOrder)
        Const ksMETHOD As String = "GetOrders_FilledSorted"
        Dim sBuffer As String = String.Empty
        Try
            Dim colOrder As SortedList(Of String, CGXTOrder)
            Dim colOrderSorted As New SortedList(Of String, CGXTOrder)
            Dim oOrder As CGXTOrder

            Me.moLockOrders.EnterReadLock()
            Try
                colOrder = New SortedList(Of String, CGXTOrder)(Me.mcolOrders)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try

            For Each oOrder In colOrder.Values
                If oOrder.QuantityFilled <> 0 Then
                    ' Orders with nothing filled are always skipped. Partly filled ones are
                    ' kept only when bIncludPartiallyFilledOrders is set; sides are compared
                    ' by absolute size.
                    If bIncludPartiallyFilledOrders OrElse Math.Abs(oOrder.Quantity) = Math.Abs(oOrder.QuantityFilled) Then
                        colOrderSorted.Add(Format(oOrder.ExecutionDate, "yyyyMMdd-HH:mm:ss.fff") & " - " & oOrder.OrderID, oOrder)
                    End If
                End If
            Next
            Return colOrderSorted
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    ''' <summary>
    ''' Return all orders associated with this position
    ''' </summary>
    Public ReadOnly Property Orders() As SortedList(Of String, CGXTOrder)
        Get
            Const ksMETHOD As String = "Orders"
            Dim sBuffer As String = String.Empty
            Try

                ' Returns a copy of the internal list taken under moLockOrders.
                Me.moLockOrders.EnterReadLock()
                Try
                    Return New SortedList(Of String, CGXTOrder)(mcolOrders)
                Finally
                    Me.moLockOrders.ExitReadLock()
                End Try

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property

#End Region

#Region "Getter-setter for internal collections"

    Public ReadOnly Property Account() As String
        Get
            Const ksMETHOD As String = "Account"
            Dim sBuffer As String = String.Empty
            Try
                Return msAccountNumber
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property CurrencyCode() As String
        Get
            Const ksMETHOD As String = "CurrencyCode"
            Dim sBuffer As String = String.Empty
            Try

                Return msCurrencyCode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try

        End Get
    End Property


    Public Property HistoricalID() As String
        Get
            Const ksMETHOD As String = "HistoricalID"
            Dim sBuffer As String = String.Empty
            Try

                Return msHistoricalID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try

        End Get
        Set(ByVal value As String)
            Me.msHistoricalID = value
        End Set
    End Property


    ''' <summary>
    ''' Get the symbol of the security. For butterflies multi legs it will contain spaces and ||(pipes)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Symbol() As String
        Get
            Const ksMETHOD As String = "Symbol"
            Dim sBuffer As String = String.Empty
            Try

                Return msSymbol

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property SecurityType() As String
        Get
            Const ksMETHOD As String = "SecurityType"
            Dim sBuffer As String = String.Empty
            Try

                Return msSecurityType

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property

    Public Function IsMultiLeg() As Boolean
        Const ksMETHOD As String = "IsMultiLeg"
        Dim sBuffer As String = String.Empty
        Try
            ' Any '|' in the symbol marks a multi-leg position.
            Return Me.msSymbol.Contains("|")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function NumSymbolParts() As Integer
        Const ksMETHOD As String = "NumSymbolParts"
        Dim sBuffer As String = String.Empty
        Try
            If IsMultiLeg() Then
                Return Me.msSymbol.Split("|"c).Length
            Else
                Return 1
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function SymbolPart(ByVal nLeg As Integer) As String
        Const ksMETHOD As String = "SymbolPart"
        Dim sBuffer As String = String.Empty
        Try
            If IsMultiLeg() Then
                Dim sParts() As String = Me.msSymbol.Split("|"c)
                Dim sPart As String = sParts(nLeg)
                ' InStr is 1-based, so its result is also the 0-based index just after the
                ' space. "2 XYZ" gives "XYZ"; a part with no space gives 0 and is returned
                ' whole.
                Dim nPos As Integer = InStr(sPart, " ")
                Return sPart.Substring(nPos)

            Else
                Return Me.msSymbol
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function


    Public Function QuantityPart(ByVal nLeg As Integer) As Integer
        Const ksMETHOD As String = "QuantityPart"
        Dim sBuffer As String = String.Empty
        Try
            If IsMultiLeg() Then
                Dim sParts() As String = Me.msSymbol.Split("|"c)
                Dim sPart As String = sParts(nLeg)
                Dim saElements() As String = sPart.Split(" "c)
                ' The text before the first space is the leg's signed ratio. Non-numeric text
                ' makes CInt throw.
                Return CInt(saElements(0))
            Else
                Return 1
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function


    Public ReadOnly Property LastPriceRT() As Double
        Get
            Const ksMETHOD As String = "LastPriceRT"
            Dim sBuffer As String = String.Empty
            Try

                Return mdLastPriceRT

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property


    Public ReadOnly Property LastPriceDelayed() As Double
        Get
            Const ksMETHOD As String = "LastPriceDelayed"
            Dim sBuffer As String = String.Empty
            Try

                Return mdLastPriceDelayed

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property


    Friend Property NewLastPriceRT() As Boolean
        Get
            Return Me.mbNewLastPriceRT
        End Get
        Set(ByVal value As Boolean)
            mbNewLastPriceRT = value
        End Set
    End Property
    Friend Property NewLastPriceDelayed() As Boolean
        Get
            Return Me.mbNewLastPriceDelayed
        End Get
        Set(ByVal value As Boolean)
            mbNewLastPriceDelayed = value
        End Set
    End Property


    Friend ReadOnly Property QuoteIsRT() As Boolean
        Get
            Return Me.mbSentRT
        End Get


    End Property
    Public Property Quantity() As Double
        Get
            Const ksMETHOD As String = "Quantity"
            Dim sBuffer As String = String.Empty
            Try

                Return mdQuantity

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
        Set(ByVal Value As Double)
            mdQuantity = Value
        End Set
    End Property

    ''' <summary>
    ''' Quantity bought but not yet filled and live on the street
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PendingBuyQuantity() As Integer
        Const ksMETHOD As String = "PendingBuyQuantity"
        Dim sBuffer As String = String.Empty
        Try
            Dim colOrders As List(Of CGXTOrder)
            Dim nQty As Integer
            Dim oOrder As CGXTOrder

            Me.moLockOrders.EnterReadLock()
            Try
                colOrders = New List(Of CGXTOrder)(mcolOrders.Values)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try

            For Each oOrder In colOrders
                If oOrder.OrderIsLive Then
                    ' Only exact upper-case BUY and COVER count; each adds its unfilled
                    ' remainder.
                    If oOrder.OrderDirection = "BUY" OrElse oOrder.OrderDirection = "COVER" Then
                        nQty += oOrder.Quantity - oOrder.QuantityFilled()
                    End If
                End If
            Next
            Return nQty

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public Function PendingSellQuantity() As Integer
        Const ksMETHOD As String = "PendingSellQuantity"
        Dim sBuffer As String = String.Empty

        Try
            Dim colOrders As List(Of CGXTOrder)
            Dim nQty As Integer
            Dim oOrder As CGXTOrder

            Me.moLockOrders.EnterReadLock()
            Try
                colOrders = New List(Of CGXTOrder)(mcolOrders.Values)
            Finally
                Me.moLockOrders.ExitReadLock()
            End Try

            For Each oOrder In colOrders
                If oOrder.OrderIsLive Then
                    ' Only exact upper-case SELL and SHORT count. The remainder keeps whatever
                    ' sign Quantity and QuantityFilled carry.
                    If oOrder.OrderDirection = "SELL" OrElse oOrder.OrderDirection = "SHORT" Then
                        nQty += oOrder.Quantity - oOrder.QuantityFilled()
                    End If
                End If
            Next

            Return nQty

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function
    Public Function Multiplier(ByVal bForCash As Boolean) As Double
        Const ksMETHOD As String = "Multiplier"
        Dim sBuffer As String = String.Empty
        Try
            ' Options always use 100. Futures use the root symbol's multiplier from
            ' mcolFuturesSymbols, or 1 when bForCash is set, the table is missing or the root
            ' is absent.
            If Me.msSecurityType = "OPT" Then
                Return 100
            ElseIf Me.msSecurityType = "FUT" Then
                If bForCash Then
                    Return 1
                Else
                    Dim sRootSymbol As String = CFixFuturesSymbol.FutureRootSymbol(Me.Symbol)

                    If Me.mcolFuturesSymbols IsNot Nothing AndAlso Me.mcolFuturesSymbols.ContainsKey(sRootSymbol) Then
                        Return Me.mcolFuturesSymbols(sRootSymbol).Multiplier
                    Else
                        Return 1
                    End If
                End If
            Else
                Return 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function

    Public ReadOnly Property FuturesInfo() As Dictionary(Of String, CFixFuturesSymbol)
        Get
            Const ksMETHOD As String = "FuturesInfo"
            Dim sBuffer As String = String.Empty
            Try

                Return mcolFuturesSymbols

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

            End Try
        End Get
    End Property


    Public Function ToStringConfirm() As String
        Const ksMETHOD As String = "ToStringConfirm"
        Dim sBuffer As String = String.Empty
        Try
            Dim sSecType As String


            If SecurityType = "CS" Then
                ' Plural only above 1, so zero and negative quantities read as singular.
                sSecType = CStr(IIf(Me.Quantity > 1, "shares", "share"))
            Else
                sSecType = CStr(IIf(Me.Quantity > 1, "contracts", "contract"))
            End If
            Return Me.Quantity & " " & sSecType & " of " & Me.Symbol

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuffer)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuffer, False)

        End Try
    End Function
#End Region


End Class
