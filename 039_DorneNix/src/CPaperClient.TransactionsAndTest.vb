' Rebuilds broker positions from imported transactions, parses comma-separated folio exports and
' runs a scripted portfolio self-test. LoadTransaction is the core: it appends a transaction to a
' position, then opens the position, or moves it between the open collection (mcolOpenPositions)
' and the history collection (mcolHistPositions), adjusting caller-owned counters of open and
' historical records. GetFolios walks a header line and each data line together through
' GetNextField, which consumes fields from the front of a ByRef string. TestPortfolio calls the
' class's account, position, order and confirmation methods in a fixed order against a throwaway
' Test account, building its positions with InitTestPosition.
Imports ZenveLor
Imports VTBrokerageUI110
Imports SyvaNo
Imports VTTradePlanEngine110
Imports VelnoMex
Imports VTVendorUtils110

Partial Public Class CPaperClient
    Implements IBrokerClient, IOTDataNotifyTicks, INSAnalyzeNotify

#Region "Private Variables and Objects"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Applies one imported transaction to oPosition. bPositionExists chooses the path: False opens
    ''' the position from this transaction; True closes or extends it, but only when its ManagerID
    ''' is already in the open collection, otherwise only the transaction is appended.
    ''' nOpenPositions and nHistPositions are running totals the caller carries across calls. On
    ''' error the method logs and returns, so the counters may already be partly updated.
    ''' </summary>
    Private Sub LoadTransaction(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
                                ByVal oPosition As IPosition, ByVal tTransaction As IPosition.TypePositionTransaction, _
                                ByVal bPositionExists As Boolean, ByVal dAmount As Double, _
                                ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer)

        Const sPROCEDURE As String = "LoadTransaction"

        On Error GoTo ProcError

        Dim nTransactionType As IOrder.enuOrderAction
        Dim oRcdNSDPBase As CNSDPBase
        Dim oPos As IPosition
        Dim oPosManager As IPositionManager
        Dim oTP As INSTradePeriodPC = Nothing

        ' A daily, compression-1 data point for the symbol supplies the trade period that turns
        ' transaction dates into bar dates; with no data point or no records, oTP stays Nothing
        ' and bar dates are left unset.
        oRcdNSDPBase = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, enuPeriodicity.enuPeriodDaily, 1)
        If (Not (oRcdNSDPBase Is Nothing)) Then
            If (oRcdNSDPBase.NumRec > 0) Then
                oTP = oRcdNSDPBase.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)
            End If
        End If

        ' The first transaction opens: a positive quantity is a buy, otherwise a short sale. On
        ' later transactions a negative quantity is a sell and anything else a cover.
        If oPosition.NumTransactions = 0 Then
            nTransactionType = CInt(IIf(tTransaction.fQuantity > 0, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort))
        Else
            nTransactionType = CInt(IIf(tTransaction.fQuantity < 0, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover))
        End If

        ' The append happens before the copy below, so oPos holds this transaction too and the
        ' realized P/L sum includes its amount.
        Call oPosition.AddTransaction("", tTransaction.dTransDate, nTransactionType, IOrder.enuOrderType.enuMarket, tTransaction.bMultiLeg, tTransaction.fQuantity, tTransaction.dPrice, tTransaction.dCommission, tTransaction.dFees, dAmount)

        If bPositionExists = True Then
            ' oPos is a copy taken after the append; oPosition itself is emptied next, so the copy
            ' is what goes back into a collection.
            oPos = New CPosition
            Call oPos.CopyProperties(oPosition)
            If mcolOpenPositions.ContainsPosition(oPosition.ManagerID) Then
                ' The position and its value leave the open collection and the account; the copy
                ' below comes back as the closed or the grown position.
                Call RemoveOpenPosition(oPosition, True)
                ' Length - 1 is the transaction count before this call's append, so the counter
                ' loses what the position contributed before: 3 transactions after the append take
                ' 2 off.
                nOpenPositions = nOpenPositions - (oPosition.Transactions.Length - 1)
                Do While oPosition.Transactions.Length > 0
                    Call oPosition.DeleteTransaction(0)
                Loop
                oPosition.AggregateQuantity = 0
                
                ' A quantity that brings the aggregate to zero closes the position, e.g. 100 held
                ' and -100 traded; 100 and -40 instead goes to the else branch and leaves 60 open.
                If oPos.AggregateQuantity + tTransaction.fQuantity = 0 Then
                    oPos.ExitDate = tTransaction.dTransDate
                    oPos.ExitPrice = tTransaction.dPrice
                    If (oTP Is Nothing = False) Then
                        oPos.BarExitDate = oTP.MakeTradeDate(oPos.ExitDate)
                    End If
                    ' Realized P/L is rebuilt from zero as the sum of every transaction's dAmount,
                    ' including the one just appended.
                    oPos.RealizedPL = 0
                    Dim tTrans As IPosition.TypePositionTransaction
                    For Each tTrans In oPos.Transactions
                        oPos.RealizedPL = oPos.RealizedPL + tTrans.dAmount
                    Next
                    ' In both outcomes the copy is re-added only when its ManagerID is not already
                    ' in the history collection. Otherwise neither counter grows.
                    If mcolHistPositions.ContainsPosition(oPos.ManagerID) = False Then
                        ' The closed copy is added with the third argument True, as
                        ' InitTestPosition's closed position is in TestPortfolio; the still-open
                        ' copy below uses False.
                        AddPosition(oPos, True, True)
                        nHistPositions = nHistPositions + 1
                    End If
                Else
                    oPos.AggregateQuantity = oPos.AggregateQuantity + tTransaction.fQuantity
                    If mcolHistPositions.ContainsPosition(oPos.ManagerID) = False Then
                        AddPosition(oPos, True, False)
                        ' A grown position counts one per transaction it now holds, restoring the
                        ' earlier subtraction plus one for the new transaction.
                        nOpenPositions = nOpenPositions + oPos.Transactions.Length
                    End If
                End If
            End If
        Else
            ' A new position takes its entry price, last price and aggregate quantity from this
            ' first transaction alone.
            oPosition.EntryDate = tTransaction.dTransDate
            oPosition.EntryPrice = tTransaction.dPrice
            oPosition.LastPrice = tTransaction.dPrice
            oPosition.AggregateQuantity = tTransaction.fQuantity

            'Load A Datapoint
            oPosition.Periodicity = enuPeriodicity.enuPeriodDaily
            oPosition.Compression = 1

            If (oTP Is Nothing = False) Then
                oPosition.BarEntryDate = oTP.MakeTradeDate(oPosition.EntryDate)
            End If

            ' A manager is created only for a ManagerID not yet in the open collection, and its ID
            ' is written back so later calls with bPositionExists find the position there.
            If mcolOpenPositions.ContainsPosition(oPosition.ManagerID) = False Then
                oPosManager = CBrokerUtils.CreatePosition(oPosition)
                Call mcolOpenPositions.AddPosition(oPosManager)
                oPosition.ManagerID = oPosManager.ID
            End If
            ' The count grows by one whether or not a manager was just created.
            Call AddPosition(oPosition, True, False)
            nOpenPositions = nOpenPositions + 1
        End If

ProcExit:
        Exit Sub

ProcError:
        ' Logging replaces raising here, so callers see no failure beyond what the log records.
        Call LogError(Err.GetException(), Err.Number, Err.Description, sPROCEDURE)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Cuts the next field off the front of sLine, where nDelimiter is the delimiter index the
    ''' caller found: 0 yields an empty field, -1 the whole line. The field and its delimiter are
    ''' removed from sLine. With -1, Remove(0, 0) leaves sLine unchanged, so callers must stop on -1
    ''' rather than wait for an empty line.
    ''' </summary>
    Private Function GetNextField(ByRef sLine As String, ByVal nDelimiter As Integer, ByVal sDelimiter As String) As String
        Dim sNextField As String

        If nDelimiter = 0 Then
            sNextField = ""
        ElseIf nDelimiter <> -1 Then
            sNextField = sLine.Substring(0, nDelimiter)
        Else
            sNextField = sLine
        End If

        ' An empty field skips trimming and quote handling; only the delimiter is consumed.
        If sNextField.Length = 0 Then
            sLine = sLine.Remove(0, nDelimiter + 1)
            GetNextField = sNextField
            Exit Function
        End If

        ' For any delimiter but tab, spaces and then tabs are trimmed from each end of the field.
        If sDelimiter <> vbTab Then
            sNextField = sNextField.TrimStart(" ".ToCharArray)
            sNextField = sNextField.TrimStart(vbTab.ToCharArray)
            sNextField = sNextField.TrimEnd(" ".ToCharArray)
            sNextField = sNextField.TrimEnd(vbTab.ToCharArray)
        End If

        ' Surrounding quotes are removed only when the field both starts and ends with one, so
        ' "ABC" in quotes yields ABC.
        If sNextField.IndexOf("""") = 0 Then
            If sNextField.LastIndexOf("""") = sNextField.Length - 1 Then sNextField = sNextField.Substring(1, sNextField.Length - 2)
        End If

        sLine = sLine.Remove(0, nDelimiter + 1)

        ' Leading padding of the rest is dropped so the caller's next IndexOf lands on the real
        ' delimiter; tab-delimited lines skip this, since stripping leading tabs would swallow
        ' empty fields.
        If sDelimiter <> vbTab Then
            sLine = sLine.TrimStart(" ".ToCharArray)
            sLine = sLine.TrimStart(vbTab.ToCharArray)
        End If

        GetNextField = sNextField
    End Function

    ''' <summary>
    ''' Returns the index of the first separator in sLine, or -1. When a quote pair closes before
    ''' that separator, the search runs again from just after the closing quote.
    ''' </summary>
    Private Function GetSeparatorPosition(ByVal sLine As String, ByVal sSeparator As String) As Integer
        Dim nFirstQuote As Integer
        Dim nSecondQuote As Integer
        Dim nSeparatorPos As Integer

        nFirstQuote = sLine.IndexOf("""")
        nSecondQuote = sLine.IndexOf("""", nFirstQuote + 1)
        nSeparatorPos = sLine.IndexOf(sSeparator)

        If ((nFirstQuote <> -1) And (nSecondQuote <> -1) And (nSecondQuote < nSeparatorPos)) Then
            GetSeparatorPosition = sLine.IndexOf(sSeparator, nSecondQuote + 1)
        Else
            GetSeparatorPosition = nSeparatorPos
        End If

    End Function

    ''' <summary>
    ''' Reads a CSV export whose first line names the columns and collects each row's Account Name
    ''' and Folio Name into parallel arrays, growing them by one per row that has both. A line
    ''' containing ***** after its first character ends the read with True; at end of stream the
    ''' result says whether any folio was stored. Rows are written from index 0, overwriting what
    ''' the arrays held.
    ''' </summary>
    Private Function GetFolios(ByVal oReader As System.IO.StreamReader, ByRef asAccounts() As String, ByRef asFolios() As String) As Boolean
        Dim sHeaders As String
        Dim sHeaderLine As String
        Dim sLine As String
        Dim nFieldNameDelimiter As Integer
        Dim nFieldValueDelimiter As Integer
        Const sDelimiter As String = ","
        Dim nIndex As Integer
        Dim sFieldName As String
        Dim sFieldValue As String
        Dim sAcct As String
        Dim sFolio As String

        sHeaders = oReader.ReadLine()

        Do
            sLine = oReader.ReadLine()
            If sLine Is Nothing Then Exit Do
            ' Blank lines are skipped without touching the arrays.
            If sLine.Length = 0 Then Continue Do
            If sLine.IndexOf("*****") > 0 Then
                GetFolios = True
                Exit Function
            End If

            ' Each row starts from a fresh copy of the header, because GetNextField consumes it.
            ' Header and row advance together, so the n-th name labels the n-th value: header
            ' Account Name,Folio Name and row Main, Growth give Account Name/Main, then, both
            ' delimiters -1, Folio Name/Growth.
            sHeaderLine = sHeaders
            sAcct = ""
            sFolio = ""
            Do
                nFieldNameDelimiter = sHeaderLine.IndexOf(sDelimiter)
                sFieldName = GetNextField(sHeaderLine, nFieldNameDelimiter, sDelimiter)
                ' Only the row's delimiters end the loop, so header columns past the row's last
                ' value are never read.
                nFieldValueDelimiter = sLine.IndexOf(sDelimiter)
                sFieldValue = GetNextField(sLine, nFieldValueDelimiter, sDelimiter)
                Select Case sFieldName
                    Case "Account Name" : sAcct = sFieldValue
                    Case "Folio Name" : sFolio = sFieldValue
                End Select
            Loop While nFieldValueDelimiter <> -1

            ' Rows missing either value are dropped, keeping the two arrays aligned index for
            ' index.
            If sFolio.Length > 0 AndAlso sAcct.Length > 0 Then
                ReDim Preserve asAccounts(nIndex)
                ReDim Preserve asFolios(nIndex)
                asAccounts(nIndex) = sAcct
                asFolios(nIndex) = sFolio
                nIndex += 1
            End If
        Loop

        GetFolios = UBound(asFolios) >= 0
    End Function

    ''' <summary>
    ''' Rewrites a symbol ending in a three-letter month and a three-character year as root,
    ''' one-letter month code and year, dropping the one character before the month. ES-JUN-09 has
    ''' length 9: year -09, month JUN, root ES, giving ESM-09. Symbols under 7 characters come back
    ''' unchanged; an unlisted month keeps its letters but still loses that character. Matching
    ''' ignores case.
    ''' </summary>
    Private Function TranslateSymbolMonth(ByVal sSymbol As String) As String

        Dim nLen As Integer
        Dim sYear As String
        Dim sRoot As String
        Dim sMonth As String

        nLen = sSymbol.Length
        If nLen < 7 Then Return sSymbol

        sYear = sSymbol.Substring(nLen - 3, 3)
        sMonth = sSymbol.Substring(nLen - 6, 3)
        sRoot = sSymbol.Substring(0, nLen - 7)

        Select Case sMonth.ToUpper
            Case "JAN" : sMonth = "F"
            Case "FEB" : sMonth = "G"
            Case "MAR" : sMonth = "H"
            Case "APR" : sMonth = "J"
            Case "MAY" : sMonth = "K"
            Case "JUN" : sMonth = "M"
            Case "JUL" : sMonth = "N"
            Case "AUG" : sMonth = "Q"
            Case "SEP" : sMonth = "U"
            Case "OCT" : sMonth = "V"
            Case "NOV" : sMonth = "X"
            Case "DEC" : sMonth = "Z"
        End Select

        Return sRoot & sMonth & sYear

    End Function

    ''' <summary>
    ''' Runs one scripted test, counting it in nNumTests and, on failure, in nNumFailed before
    ''' rethrowing. It builds and tears down the Test account in order: account, an open AA and a
    ''' closed DELL position, two orders, then closing positions, cancelling orders and deleting the
    ''' account.
    ''' </summary>
    Public Sub TestPortfolio(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
        Const sPROCEDURE As String = "TestPortfolio"

        Dim sHiddenMsg As String = String.Empty

        ' The outer handler catches only exceptions for which FilterNativeException returns True,
        ' evaluated before the stack unwinds, and logs sHiddenMsg as native details; other
        ' exceptions reach the caller.
        Try

            Dim tOrderDetails As CTypePlaceOrderDetails
            Dim oOrder As IOrder
            Dim oOrders As List(Of IOrder)
            Dim sErrorDescription As String
            Dim oInitPortPosition As IPosition
            Dim oCommissions As ICommissions
            Dim objResult As String
            Dim listOrders As List(Of ITradePlanOrder)

            tOrderDetails = New CTypePlaceOrderDetails
            sErrorDescription = Nothing

            nNumTests = nNumTests + 1

            Try
                Call ShowAccountInfo()

                ' The account must exist first, since every later step refers to it by the name
                ' Test.
                Call AddAccount("Test", _
                                "Test", _
                                10000.0#, _
                                oCommissions, _
                                0.5, _
                                False, _
                                goGlobals.OT_Now, _
                                sErrorDescription)

                'Init and Add a position to the portfolio
                oInitPortPosition = InitTestPosition("Test", "AA", False)
                AddPosition(oInitPortPosition, True, False)

                'Init and Add a command position to the portfolio
                oInitPortPosition = InitTestPosition("Test", "DELL", True)
                AddPosition(oInitPortPosition, True, True)

                'Show Position Info
                Call ShowPositionInfo()

                'Place a generic order
                tOrderDetails.sAccountName = "Test"
                tOrderDetails.sSymbol = "CSCO"
                tOrderDetails.nPeriodicity = enuPeriodicity.enuPeriodDaily
                tOrderDetails.nCompression = 1
                tOrderDetails.nOrderAction = IOrder.enuOrderAction.enuBuy
                tOrderDetails.nOrderType = IOrder.enuOrderType.enuMarketClose
                tOrderDetails.nOrderTIF = IOrder.enuTimeInForce.enuDay
                tOrderDetails.sOrderRoute = COrderUtils.DefaultRoute
                tOrderDetails.fQuantity = 100
                Call PlaceOrder(tOrderDetails, objResult, listOrders)

                ' The same details object is reused, so the GOOG order keeps account,
                ' market-on-close type, day time-in-force and quantity 100; only symbol and action
                ' change.
                tOrderDetails.sSymbol = "GOOG"
                tOrderDetails.nOrderAction = IOrder.enuOrderAction.enuSell
                Call PlaceOrder(tOrderDetails, objResult, listOrders)

                'SHOW ORDER INFO
                Call ShowOrderInfo()

                ' Open orders are captured before CancelAllOrdersInAccount so the confirmation and
                ' cancel loops below still have them.
                oOrders = mcolOpenOrders.OrdersByAccount("Test")

                'Close All Positions
                Call CloseAllPositionsInAccount("Test", sErrorDescription)

                'Cancel All Current Orders
                Call CancelAllOrdersInAccount("Test", sErrorDescription)

                'Close NS Analyzer
                Call moNSManager.Close()

                'Show Notifications
                Call ShowNotifications()

                'Add confirmations
                For Each oOrder In oOrders
                    Call AddOpenConfirmation(oOrder)
                Next
                'Cancel the orders
                For Each oOrder In oOrders
                    Call CancelOrder(oOrder.OrderNumber, sErrorDescription)
                Next

                Call moNotifyConfirm.Close()

                Call DeleteAccount("Test", sErrorDescription)

            Catch oEx As Exception
                ' The failure is counted before rethrowing; Finally sets the status text either
                ' way.
                nNumFailed = nNumFailed + 1
                Call Log("An error occurred while testing the portfolio.")
                If Len(sErrorDescription) > 0 Then Call Log(TL(sErrorDescription))
                Throw oEx

            Finally
                goProcess.ProcessMajor = "Done."
            End Try

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHiddenMsg)

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)

        End Try

    End Sub
#End Region

#Region "Private Methods"


    ''' <summary>
    ''' Builds a daily, compression-1 test position: a 100-unit buy at 66.66 today with amount
    ''' 6666.0005, about 100 × 66.66; when bHistorical, a -100 sell at 77.77 plus exit date and
    ''' price. Only the open variant sets AggregateQuantity, to 100.
    ''' </summary>
    Private Function InitTestPosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal bHistorical As Boolean) As IPosition
        Dim oPosition As IPosition

        oPosition = New CPosition

        oPosition.AccountName = sAccountName
        oPosition.Symbol = sSymbol
        oPosition.Periodicity = enuPeriodicity.enuPeriodDaily
        oPosition.Compression = 1

        ' With a utility present, the symbol is looked up for country US and its upper-cased
        ' symbol, country, exchange, type, price factor and margin replace the plain name; without
        ' one only the given symbol is set.
        If Not (moOTUtility Is Nothing) Then
            Dim poSymbol As INSSymbol = Nothing
            moOTUtility.GetSymbolInfo(sSymbol, "US", poSymbol)

            oPosition.Symbol = poSymbol.Symbol.ToUpper
            oPosition.Country = poSymbol.Country
            oPosition.Exchange = poSymbol.Exchange
            oPosition.SymbolType = poSymbol.SymbolType
            oPosition.PriceFactor = poSymbol.PriceFactor

            oPosition.Margin = poSymbol.Margin

        End If

        oPosition.EntryDate = Today()
        oPosition.EntryPrice = 66.66!
        oPosition.LastPrice = 66.66!

        Call oPosition.AddTransaction("", Today(), IOrder.enuOrderAction.enuBuy, IOrder.enuOrderType.enuMarket, False, 100, 66.66!, 0, 0, 6666.0005!)
        If bHistorical = True Then
            Call oPosition.AddTransaction("", Now(), IOrder.enuOrderAction.enuSell, IOrder.enuOrderType.enuMarket, False, -100, 77.77!, 0, 0, -7776.9995!)
            oPosition.ExitDate = Now()
            oPosition.ExitPrice = 77.77!
        Else
            oPosition.AggregateQuantity = 100
        End If

        oPosition.Memo = TL("Memo")

        Return oPosition

    End Function
#End Region

End Class
