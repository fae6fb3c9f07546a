Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.IO
Imports VTBrokerageUI110
Imports SyvaNo
Imports VTTradePlanEngine110
Imports VelnoMex
Imports dao


Partial Public Class CPaperClient


#Region " IBrokerClient interface and related "


#Region " Open and Historical Positions Import files "

    '*********************************************************************************
    'Procedure:     ImportOpenPositionsPortfolio
    'Description:   This procedure will import the open position into the program from the Folio:4
    '               database
    'Modified:      8/3/99
    '***********************************************************************************
    Private Sub ImportOpenPositionsPortfolio(ByVal oPortfolioDB As Database)
        Dim oRS As Recordset
        Dim sCursor As String
        Dim sSymbol As String, sAccountName As String
        Dim nOrderType As Integer
        Dim eEntryOrderType As IOrder.enuOrderAction
        Dim dAccountCash As Double
        Dim oNewPos As IPosition
        Dim bValid As Boolean
        Dim bFound As Boolean
        Dim sCountry As String, sExchange As String
        Dim eSymbolType As enuSymbolType
        Dim dMargin As Double
        Dim dPriceFactor As Double
        Dim fQuantity As Single

        '*************************************************************************************************
        'Get 1 record at a time
        sCursor = "Select * From [Orders] Where " & _
                "UCase([Account Name]) <> '" & "LabMode".ToUpper & "' " & _
               "AND             [Position/Stop] = 1 And [Open?] = " & _
                         True & " And [Submitted?] = " & True

        oRS = oPortfolioDB.OpenRecordset(sCursor, RecordsetTypeEnum.dbOpenForwardOnly)

        Do Until oRS.EOF
            oNewPos = New CPosition
            sSymbol = ScreenForNull(oRS.Fields("Symbol ID").Value, "")
            sAccountName = ScreenForNull(oRS.Fields("Account Name").Value, "")

            nOrderType = ScreenForNull(oRS.Fields("Position Type").Value, 0)
            fQuantity = ScreenForNull(oRS.Fields("Open Quantity").Value, 0)

            oNewPos.AccountName = sAccountName
            ' When the lookup fails, the symbol fields stay unset and the check further down drops
            ' the row.
            bValid = GetSymbolDetails(sSymbol, sCountry, sExchange, eSymbolType, dMargin, dPriceFactor, -1)
            If bValid Then
                oNewPos.Symbol = sSymbol
                oNewPos.Country = sCountry
                oNewPos.Exchange = sExchange
                oNewPos.SymbolType = eSymbolType
                oNewPos.Margin = dMargin
                oNewPos.PriceFactor = dPriceFactor
            End If

            ' 1/1/1970 marks a missing date, and rows carrying it are not imported.
            oNewPos.EntryDate = ScreenForNull(oRS.Fields("Opening Date").Value, #1/1/1970#)
            oNewPos.EntryPrice = ScreenForNull(oRS.Fields("Open Price").Value, 0)
            oNewPos.LastPrice = oNewPos.EntryPrice
            oNewPos.CurrentCommission = ScreenForNull(oRS.Fields("Opening Commission").Value, 0)
            oNewPos.RealizedPL = ScreenForNull(oRS.Fields("Gain/Loss").Value, 0)
            oNewPos.Periodicity = enuPeriodicity.enuPeriodDaily
            oNewPos.Compression = 1

            'Portfolio3:0.9 and later have orders instead of trades,
            'Portfolio3:0.5 had buy orders marked as 2=Buy
            'Both Folio3.0.5 and later convert to buy orders of 1 and sell order of 3
            If nOrderType = 1 Then
                eEntryOrderType = IOrder.enuOrderAction.enuBuy
                oNewPos.AggregateQuantity = fQuantity
            Else
                eEntryOrderType = IOrder.enuOrderAction.enuSell
                ' Any position type other than 1 is taken as a short, so the quantity is stored
                ' negative.
                oNewPos.AggregateQuantity = -fQuantity
            End If

            ' Cash effect of the opening trade, commission included. A long of 100 at 10 with 5
            ' commission gives -10*100-5 = -1005. A short of 100 at 10 gives +1000-5 = 995.
            dAccountCash = -oNewPos.EntryPrice * oNewPos.AggregateQuantity - oNewPos.CurrentCommission

            oNewPos.AddTransaction("", oNewPos.EntryDate, eEntryOrderType, IOrder.enuOrderType.enuMarket, _
                                   False, oNewPos.AggregateQuantity, oNewPos.EntryPrice, oNewPos.CurrentCommission, 0, dAccountCash)

            bFound = mcolOpenPositions.ContainsPosition(sAccountName, oNewPos.Symbol, _
                                                        oNewPos.Country, oNewPos.Exchange, oNewPos.SymbolType)

            ' A row is imported only if its symbol resolved, its entry date is not the 1/1/1970
            ' default and its price is positive. A row whose account already holds an open
            ' position in the same symbol, country, exchange and type is skipped.
            If bValid And Not oNewPos.AccountName Is Nothing And oNewPos.EntryDate <> #1/1/1970# And oNewPos.EntryPrice > 0 _
                    And Not bFound Then
                Call AddOpenPosition(oNewPos)

                'This in put new position into the account cash balance after apply the commission.
                mcolAccounts.Account(oNewPos.AccountName).CurrentCash += dAccountCash

                UpdateAccount(mcolAccounts.Account(oNewPos.AccountName), False)
            End If

            ' Reset for every record so one row's result cannot leak into the next.
            bValid = False
            bFound = False
            oRS.MoveNext()
        Loop

        oRS.Close()
    End Sub

    '*********************************************************************************
    'Procedure:     ImportHistPositionsPortfolio
    'Description:   This procedure will import the historical positions into the program from the Folio:4
    '               database
    'Modified:      8/3/99
    '***********************************************************************************
    Private Sub ImportHistPositionsPortfolio(ByVal oPortfolioDB As Database)
        Dim oRS As Recordset
        Dim sCursor As String
        Dim sSymbol As String, sAccountName As String
        Dim nOrderType As Integer
        Dim eEntryOrderType As IOrder.enuOrderAction
        Dim eExitOrderType As IOrder.enuOrderAction
        Dim dAccountCash As Double, dExitCash As Double
        Dim oNewPos As IPosition
        Dim oSymbol As INSSymbol
        Dim fEntryCommission As Single, fExitCommission As Single
        Dim fEntryQuantity As Single, fExitQuanitity As Single

        '*************************************************************************************************
        'Get 1 record at a time
        sCursor = "Select * From [Orders] Where " & _
                "UCase([Account Name]) <> '" & "LabMode".ToUpper & "' " & _
                "AND             [Position/Stop] = 1 And [Open?] = " & _
                           False & " And [Submitted?] = " & True

        oRS = oPortfolioDB.OpenRecordset(sCursor, RecordsetTypeEnum.dbOpenForwardOnly)

        Do Until oRS.EOF()
            oNewPos = New CPosition
            sSymbol = ScreenForNull(oRS.Fields("Symbol ID").Value, "")
            sAccountName = ScreenForNull(oRS.Fields("Account Name").Value, "")
            nOrderType = ScreenForNull(oRS.Fields("Position Type").Value, 0)

            eEntryOrderType = IIf(nOrderType = 1, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSell)
            ' A buy entry is paired with a sell exit and a sell (short) entry with a cover exit.
            eExitOrderType = IIf(eEntryOrderType = IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover)

            oNewPos.AccountName = sAccountName

            moOTUtility.GetSymbolInfo(sSymbol, Country, oSymbol)
            oNewPos.Symbol = sSymbol
            oNewPos.Country = Country

            If Not oSymbol Is Nothing Then
                oNewPos.Exchange = oSymbol.Exchange
                oNewPos.SymbolType = oSymbol.SymbolType
                oNewPos.Margin = oSymbol.Margin
                oNewPos.PriceFactor = oSymbol.PriceFactor
            Else
                ' Used when the symbol is not found: a stock on NYSE with margin and price factor
                ' 1.
                oNewPos.Exchange = "NYSE"
                oNewPos.SymbolType = enuSymbolType.enuSymbolTypeStock
                oNewPos.Margin = 1
                oNewPos.PriceFactor = 1
            End If

            oNewPos.Periodicity = enuPeriodicity.enuPeriodDaily
            oNewPos.Compression = 1

            oNewPos.EntryDate = ScreenForNull(oRS.Fields("Opening Date").Value, #1/1/1970#)
            oNewPos.ExitDate = ScreenForNull(oRS.Fields("Last Update/ Closing Date").Value, #1/1/1970#)
            oNewPos.EntryPrice = ScreenForNull(oRS.Fields("Open Price").Value, 0)
            oNewPos.ExitPrice = ScreenForNull(oRS.Fields("Last/Close").Value, 0)
            oNewPos.RealizedPL = ScreenForNull(oRS.Fields("Gain/Loss").Value, 0)
            fEntryQuantity = ScreenForNull(oRS.Fields("Open Quantity").Value, 0)
            fExitQuanitity = ScreenForNull(oRS.Fields("Close Quantity").Value, 0)
            fEntryCommission = ScreenForNull(oRS.Fields("Opening Commission").Value, 0)
            fExitCommission = ScreenForNull(oRS.Fields("Closing Commission").Value, 0)

            'Portfolio3:0.9 and later have orders instead of trades,
            'Portfolio3:0.5 had buy orders marked as 2=Buy
            'Both Folio3.0.5 and later convert to buy orders of 1 and sell order of 3
            If eEntryOrderType = IOrder.enuOrderAction.enuSell Then
                ' A short entry carries a negative quantity. For a long, the exit quantity is made
                ' negative instead, so entry and exit always have opposite signs.
                fEntryQuantity = -fEntryQuantity
            Else
                fExitQuanitity = -fExitQuanitity
            End If

            ' Rows missing either date or either price are skipped, so both transactions are added
            ' or neither is.
            If oNewPos.EntryDate <> #1/1/1970# And oNewPos.ExitDate <> #1/1/1970# And _
                    oNewPos.EntryPrice > 0 And oNewPos.ExitPrice > 0 Then

                ' Long 100 in at 10 and out at 12, with 5 commission each way: entry cash =
                ' -10*100-5 = -1005, exit cash = -12*(-100)-5 = 1195.
                dAccountCash = -oNewPos.EntryPrice * fEntryQuantity - fEntryCommission
                dExitCash = -oNewPos.ExitPrice * fExitQuanitity - fExitCommission

                oNewPos.AddTransaction("", oNewPos.EntryDate, eEntryOrderType, IOrder.enuOrderType.enuMarket, _
                                       False, fEntryQuantity, oNewPos.EntryPrice, fEntryCommission, 0, dAccountCash)
                oNewPos.AddTransaction("", oNewPos.ExitDate, eExitOrderType, IOrder.enuOrderType.enuMarket, _
                                       False, fExitQuanitity, oNewPos.ExitPrice, fExitCommission, 0, dExitCash)

                AddPosition(oNewPos, True, True)

            End If

            ' Cleared so a lookup that leaves it unset cannot carry the previous row's symbol into
            ' the next position.
            oSymbol = Nothing

            oRS.MoveNext()
        Loop

        oRS.Close()

    End Sub
#End Region

#Region " Import Account Cash Balance "
    Private Sub ImportAccountTotals(ByVal oAccount As IAccount, ByVal oPortfolioDB As Database)
        Dim oRS As Recordset
        Dim oQuery As QueryDef
        Dim sCursor As String
        Dim lType As Integer
        Dim dDate As Date
        Dim sMemo As String
        Dim dCashIn As Double, dCashOut As Double
        Dim dComm As Double
        Dim dAccCashIn As Double, dAccCashOut As Double
        Dim dAccCommission As Double

        ' The account name goes in as a parameter rather than inside the SQL text. Only confirmed
        ' rows with Position Index 0 are read.
        sCursor = "PARAMETERS [pAccountName] Text ( 255 ); " & _
                    "Select * From [Cash History] Where " & _
                    "[Account Name] = [pAccountName] " & _
                    "And [Confirmed?] = True" & _
                    " And [Position Index] = 0"

        oQuery = oPortfolioDB.CreateQueryDef("", sCursor)
        oQuery.Parameters("pAccountName").Value = If(oAccount.AccountName, "")
        oRS = oQuery.OpenRecordset(RecordsetTypeEnum.dbOpenForwardOnly)

        Do Until oRS.EOF()
            lType = ScreenForNull(oRS.Fields("Type").Value, 0)
            ' A row with no date is recorded at the current time.
            dDate = ScreenForNull(oRS.Fields("Date").Value, Now)
            sMemo = ScreenForNull(oRS.Fields("Memo").Value, "")

            dCashIn = ScreenForNull(oRS.Fields("Cash In").Value, 0)
            dCashOut = ScreenForNull(oRS.Fields("Cash Out").Value, 0)
            dComm = ScreenForNull(oRS.Fields("Commission").Value, 0)

            'Note that in Portfolio the cash and commission was separate but
            'in this program they are combined, need to merge them
            If dCashIn <> 0 Then
                oAccount.AddTransaction(dDate, IAccount.enuTransactionType.enuDeposit, dCashIn, sMemo)
            End If
            If dCashOut <> 0 Then
                ' Cash out and commission are stored as positive amounts and are entered into the
                ' account as negatives.
                oAccount.AddTransaction(dDate, IAccount.enuTransactionType.enuWithdrawal, -dCashOut, sMemo)
            End If
            If dComm <> 0 Then
                oAccount.AddTransaction(dDate, IAccount.enuTransactionType.enuFee, -dComm, sMemo)
            End If

            dAccCashIn += dCashIn
            dAccCashOut += dCashOut
            dAccCommission += dComm

            oRS.MoveNext()
        Loop

        oRS.Close()
        oQuery.Close()

        ' Totals are applied once after the loop. For example, cash in 1000, cash out 200 and
        ' commission 10 raise current cash by 790.
        oAccount.CurrentCash += dAccCashIn - dAccCashOut - dAccCommission

        UpdateAccount(oAccount, False)

    End Sub
#End Region


    '---------------------------------------------------------------------------------------
    ' Procedure : DetermineDates
    ' Description : Given a trade period determine the 3 key dates:
    '               Order date
    '               Execution or delivery data
    '               Trading data from which prices can be fetched
    '               This function sets everything to work properly depending on the simulation
    '               or live mode.
    ' Created : 9/2/05
    '---------------------------------------------------------------------------------------
    Private Function DetermineDates(ByVal oTradePeriod As INSTradePeriodPC, _
                                    ByVal dDataEndDate As Date, _
                                    ByVal nOrderType As IOrder.enuOrderType, _
                                    ByVal dStopPrice As Double, _
                                    ByVal dNow As Date, _
                                    ByRef dCurrentDate As Date, _
                                    ByRef dBarDate As Date, _
                                    ByRef sError As String) As Boolean
        Dim dSessionStart As Date
        Dim dSessionEnd As Date

        Dim dCloseDate As Date
        Dim dDeliveryDate As Date

        ' The session start is the first trading date after the last data bar.
        dSessionStart = oTradePeriod.NextTradeDate(dDataEndDate)
        dSessionEnd = oTradePeriod.SessionClose(dSessionStart, oTradePeriod.SessionNumber(dSessionStart))

        If moOTUtility.SimMode() Then

            If oTradePeriod.Periodicity > 1 Then
                ' In simulation with Periodicity above 1, the order date is the close of the
                ' session holding the last bar. Otherwise it is the bar date itself.
                dCurrentDate = oTradePeriod.SessionClose(dDataEndDate, oTradePeriod.SessionNumber(dDataEndDate))
            Else
                dCurrentDate = dDataEndDate
            End If

            dCloseDate = dCurrentDate
            dDeliveryDate = dSessionStart

        Else
            ' Live orders are dated by the given clock. A date the trade period rejects ends the
            ' call with False and sError set.
            dCurrentDate = dNow
            If oTradePeriod.IsValidDate(dCurrentDate) Then
                dSessionStart = oTradePeriod.NextTradeDate(dCurrentDate)
            Else
                sError = TL("The order date '%1' could not be used, please re-enter.", dCurrentDate)
                Return False
            End If

            ' Inside a session, the close is today's and delivery is the next session's open.
            ' Outside, both come from the next session.
            If oTradePeriod.InSession(dCurrentDate) Then
                dCloseDate = oTradePeriod.SessionClose(dCurrentDate, oTradePeriod.SessionNumber(dCurrentDate))
                dDeliveryDate = oTradePeriod.SessionOpen(oTradePeriod.NextTradeDate(dCloseDate), _
                                                         oTradePeriod.SessionNumber(oTradePeriod.NextTradeDate(dCloseDate)))
            Else
                dCloseDate = oTradePeriod.SessionClose(dSessionStart, oTradePeriod.SessionNumber(dSessionStart))
                dDeliveryDate = dSessionStart
            End If
        End If

        If nOrderType <> IOrder.enuOrderType.enuMarketClose And _
                nOrderType <> IOrder.enuOrderType.enuLimitClose Then
            If moOTUtility.SimMode() Then

                'PortfolioPro:11
                'In live trading a market order is pending until a brokerage allows it to be executed
                'In simulation the brokerage allows it to be executed where the order is placed
                'If you place a market order at the end of the day the next day it will be executed
                'on close since that's the earliest order it may be accepted. In simulation you
                'may decided to buy/sell on the current day at the close
                If nOrderType = IOrder.enuOrderType.enuMarket And _
                    dStopPrice > 0 Then
                    ' In simulation a market order with a stop price above 0 is priced on the
                    ' current bar. Every other order is priced on the delivery date.
                    dBarDate = dCurrentDate
                Else
                    dBarDate = dDeliveryDate
                End If

            Else
                ' In live mode during a session, prices come from the last data bar. Outside a
                ' session they come from the delivery date.
                If Not oTradePeriod.InSession(dCurrentDate) Then
                    dBarDate = dDeliveryDate
                Else
                    'Portfolio:8/2/2002 - in Live, data is from yesterday when market is close
                    dBarDate = dDataEndDate
                End If
            End If
        Else

            ' LOC orders are priced at the close date and MOC orders at the delivery date.
            If nOrderType = IOrder.enuOrderType.enuLimitClose Then
                dBarDate = dCloseDate
            ElseIf nOrderType = IOrder.enuOrderType.enuMarketClose Then
                dBarDate = dDeliveryDate
            End If

        End If

        ' The only way to return False is an invalid live order date.
        DetermineDates = True

    End Function

    Private Function InitializeCommissions() As ICommissions

        ' Defaults are 0.01 per share for stocks, 0 for funds, 2 for futures and 0.05 per options
        ' contract. Minimum, maximum and incremental commissions are all off.
        InitializeCommissions = New CCommissions()
        With InitializeCommissions
            .MaxCommissionEnabled = False
            .MinCommissionEnabled = False
            .IncrementalCommissionEnabled = False
            .CommissionStocks = 0.01
            .CommissionTypeStocks = enuCalculationMethod.enuCalculationMethodNet
            .CommissionReferenceStocks = enuCommissionReference.enuShareContract
            .CommissionFunds = 0
            .CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet
            .CommissionFutures = 2
            .CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet
            .CommissionReferenceFutures = enuCommissionReference.enuShareContract
            .CommissionOptionsPerContract = 0.05
            .CommissionOptionsPerTrade = 0
        End With

    End Function

    'This procedure only deducts the MTM portion of the cash before adding the position to the 
    'open positions collection
    Private Sub RemovePositionValueFromAccount(ByVal oPosition As IPosition, ByVal oAccount As IAccount)
        Dim dCostCash As Double

        'How much to add to current cash is the amount allocated to the trade plus the current P/L off of the plan
        oAccount = mcolAccounts.Account(oPosition.AccountName)
        oAccount.CurrentCash = oAccount.CurrentCash - oPosition.CurrentPL

        ' Futures and futures options tie up margin per contract, not the full price.
        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption Then
            dCostCash = -oPosition.Margin * oPosition.AggregateQuantity
        Else
            dCostCash = -oPosition.LastPrice * oPosition.AggregateQuantity
        End If

        ' This undoes AddPositionValueToAccount. Taking out P/L and adding back -dCostCash
        ' restores the cash that was held before the position's value was added.
        oAccount.CurrentCash = oAccount.CurrentCash - dCostCash

    End Sub

    'This procedure only returns the MTM portion of the cash after adding the position from the 
    'open positions collection
    Private Sub AddPositionValueToAccount(ByVal oPosition As IPosition, ByVal oAccount As IAccount)
        Dim dCostCash As Double

        'How much to add to current cash is the amount allocated to the trade plus the current P/L off of the plan
        oAccount.CurrentCash = oAccount.CurrentCash + oPosition.CurrentPL

        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption Then
            dCostCash = -oPosition.Margin * oPosition.AggregateQuantity
        Else
            'Note there's really no way to find the cost in a position considered closed if all the
            'the units were transferred out. Assume that you sell at the same price you bought the units
            'Note that the last price reflects the exit price if the position was closed or the current price if still open
            dCostCash = -oPosition.AggregateQuantity * oPosition.LastPrice
        End If

        ' Long 100 shares last at 10 with P/L 50 change cash by +50-1000 = -950. A short of 100
        ' changes it by +50+1000.
        oAccount.CurrentCash = oAccount.CurrentCash + dCostCash

    End Sub

    Private Sub ImportTransactions(ByVal sAccountName As String, ByRef sError As String)

        Dim sFile As String
        Dim bValid As Boolean
        Dim sPositionFolio() As String, sPositionNames() As String
        Dim oResult As DialogResult
        Dim nCashTrans As Integer
        Dim nOpenPositions As Integer
        Dim nHistPositions As Integer
        Dim oPortfolioOpenFile As New OpenFileDialog
        Dim oSelect As New frmAccountSelect
        Dim sFolio As String
        Dim sAccountNum As String

        oPortfolioOpenFile.DefaultExt = "csv"
        oPortfolioOpenFile.Filter = "Text files (*.csv; *.xls; *.txt)|*.csv;*.xls;*.txt"

        If oPortfolioOpenFile.ShowDialog() <> DialogResult.OK Then
            oPortfolioOpenFile.Dispose()
            Exit Sub
        End If

        'Open a file, loop through each of the accounts in the file, import and combine the portfolio
        sFile = oPortfolioOpenFile.FileName

        Dim oFile As New FileStream(sFile, FileMode.Open, System.IO.FileAccess.Read)
        Dim oStream As New StreamReader(oFile)
        Dim sLine As String
        Do
            ' Headers are upper-cased and blank leading lines are skipped, so detection runs on
            ' the first non-blank line.
            sLine = oStream.ReadLine.ToUpper
        Loop While sLine.Trim(" ".ToCharArray).Length = 0

        ' The first matching header wins, so a header containing more than one of these keys goes
        ' to the earlier case.
        Select Case True
            Case sLine.IndexOf("FOLIO NAME") <> -1
                ' The file is opened a second time so GetFolios can scan it whole while oStream
                ' stays just past the header.
                Dim oFolioFile As New FileStream(sFile, FileMode.Open, System.IO.FileAccess.Read)
                Dim oStream2 As New StreamReader(oFolioFile)
                If Not GetFolios(oStream2, sPositionFolio, sPositionNames) Then
                    MsgBox(TL("No records found!"), MsgBoxStyle.OkOnly, TL("Folio Failure"))
                Else
                    oSelect.Initialize(sPositionFolio, sPositionNames)
                    oResult = oSelect.ShowDialog(moNSManager)
                    oStream2.Close()
                    oFolioFile.Close()

                    If oResult = DialogResult.OK Then

                        oSelect.GetValues(sFolio, sAccountNum)
                        oSelect.Dispose()

                        ' The header line is passed on so the loader can map its columns.
                        bValid = LoadFolioFNFile(sLine, oStream, sAccountName, sFolio, sAccountNum, nOpenPositions, nHistPositions, sError)
                    End If
                End If

            Case sLine.IndexOf("CUSIPSYMBOL") <> -1
                bValid = LoadMBTradingFile(sLine, oStream, sAccountName, nOpenPositions, nHistPositions, sError)

            Case sLine.IndexOf("QUERY NAME") <> -1 'note IB file has a special format
                Do
                    'Read lines until you find the section with the data
                    sLine = oStream.ReadLine
                    ' This match is case-sensitive because these lines are not upper-cased. The
                    ' line that matches becomes the header given to LoadIBFile.
                    If sLine.IndexOf("Date Time") <> -1 Then
                        Exit Do
                    End If
                Loop

                bValid = LoadIBFile(sLine, oStream, sAccountName, nOpenPositions, nHistPositions, sError)

            Case sLine.IndexOf("TRANSACTION DATE") <> -1
                bValid = LoadDalrizaSpecTransactionFile(sLine, oStream, sAccountName, nOpenPositions, nHistPositions, sError)

            Case sLine.IndexOf("ENTRY DATE") <> -1
                ' A position file fills only the historical count, and a cash file only the cash
                ' count.
                bValid = LoadDalrizaSpecPositionFile(sLine, oStream, sAccountName, nHistPositions, sError)

            Case sLine.IndexOf("CASH AMOUNT") <> -1
                bValid = LoadDalrizaSpecCashFile(sLine, oStream, sAccountName, nCashTrans, sError)

            Case Else
                sError = TL("The file is not in a recognized format.")
                MsgBox(sError, MsgBoxStyle.Information, TL("Invalid File"))
        End Select

        oStream.Close()
        oFile.Close()

        oPortfolioOpenFile.Dispose()

        ' Nothing is reported unless the loader succeeded.
        If bValid Then
            ReportImport(sAccountName, nOpenPositions, nHistPositions, nCashTrans)
        End If

    End Sub

    'Report the results of the data import
    Private Sub ReportImport(ByVal sAccountName As String, ByVal nOpenPositions As Integer, ByVal nHistPositions As Integer, ByVal nCashTrans As Integer)
        Dim sMessage As String = Nothing

        If nHistPositions > 0 Then
            ' %2 takes the plural suffix, so 1 gives "position" and 3 gives "positions".
            sMessage = TL("%1 historical position%2", nHistPositions, IIf(nHistPositions > 1, "s", ""))
        End If
        If nOpenPositions > 0 Then
            If nHistPositions > 0 Then
                sMessage += TL(" and ")
            End If
            sMessage += TL("%1 open position transaction%2", nOpenPositions, IIf(nOpenPositions > 1, "s", ""))
        End If

        ' Cash transactions are reported only when no positions were imported. For example, 2
        ' historical and 1 open read "2 historical positions and 1 open position transaction were
        ' added to account 'X'."
        If nHistPositions = 0 AndAlso nOpenPositions = 0 Then
            If nCashTrans > 0 Then
                sMessage = TL("%1 cash transaction%2", nCashTrans, IIf(nCashTrans > 1, "s were", " was"))
                sMessage += TL(" added to account '%1'.", sAccountName)
            Else
                sMessage = TL("Nothing to import.")
            End If
        Else
            'Report positions then confirm if added to account
            sMessage += TL(IIf(nHistPositions + nOpenPositions > 1, " were", " was"))
            sMessage += TL(" added to account '%1'.", sAccountName)
        End If
        MsgBox(sMessage, MsgBoxStyle.Information, TL("Import Complete."))

    End Sub

#End Region

End Class
