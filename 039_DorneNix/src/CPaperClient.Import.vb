' Reads broker statement text into the paper broker's positions and account cash. Each loader
' upper-cases and splits the header line and finds its columns by name. It then reads the stream
' one line at a time, splitting each row and parsing its text into numbers and dates. Trade rows
' are resolved through GetSymbolDetails and handed to LoadTransaction, either against the
' account's open position for the symbol or against a new one. Closed-position rows build a
' finished position with an entry and an exit transaction, and cash rows post deposits or
' withdrawals to the account. The ByRef counters are added to, so the Boolean results count
' whatever the caller passed in.
Imports System.IO
Imports System.Collections.Generic
Imports ZenveLor
Imports SyvaNo
Imports VelnoMex

''' <summary>
''' The symbol look-up of the order and import paths, and the readers of the broker statement
''' files that ImportTransactions recognises by their header line: the columns are found by
''' their names, each row becomes a fill (LoadTransaction), a closed position, or a cash entry.
''' </summary>
Partial Public Class CPaperClient

    ''' <summary>
    ''' The symbol's country, exchange and type, and its margin and price factor, from the
    ''' program's symbol information. False when the symbol is unknown.
    ''' </summary>
    Private Function GetSymbolDetails(ByVal sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType,
                                      ByRef dMargin As Double, ByRef dPriceFactor As Double, ByVal nListIndex As Integer) As Boolean
        Dim oSymbol As INSSymbol = Nothing
        ' On an empty symbol or a missing utility, False is returned before any ByRef output is
        ' written, so the caller's preset defaults stay as they were.
        If String.IsNullOrEmpty(sSymbol) OrElse moOTUtility Is Nothing Then Return False
        ' The incoming country goes to the lookup with the symbol, and Nothing is turned into an
        ' empty string first.
        If Not moOTUtility.GetSymbolInfo(sSymbol, If(sCountry, ""), oSymbol) OrElse oSymbol Is Nothing Then Return False
        sCountry = oSymbol.Country
        sExchange = oSymbol.Exchange
        nSymbolType = oSymbol.SymbolType
        dMargin = oSymbol.Margin
        dPriceFactor = oSymbol.PriceFactor
        Return True
    End Function

#Region "Statement files"
    ''' <summary>The fields of a comma separated line, quotes removed.</summary>
    Private Function SplitLine(ByVal sLine As String) As List(Of String)
        Dim colFields As New List(Of String)
        Dim nDelimiter As Integer
        ' The field is added before the -1 test, so the last field is kept and an empty line still
        ' yields one field.
        Do
            nDelimiter = GetSeparatorPosition(sLine, ",")
            colFields.Add(GetNextField(sLine, nDelimiter, ","))
        Loop While nDelimiter <> -1
        Return colFields
    End Function

    ''' <summary>The index of the first of the names the header holds (upper case), else -1.</summary>
    Private Shared Function FindColumn(ByVal colHeader As List(Of String), ByVal ParamArray asNames() As String) As Integer
        ' Names are tried in the order given, so an earlier name wins. For example, a header
        ' holding both TRADE DATE and DATE maps dates to TRADE DATE. IndexOf is an exact,
        ' case-sensitive match, which is why callers upper-case the header.
        For Each sName As String In asNames
            Dim nIndex As Integer = colHeader.IndexOf(sName)
            If nIndex >= 0 Then Return nIndex
        Next
        Return -1
    End Function

    Private Shared Function Field(ByVal colRow As List(Of String), ByVal nColumn As Integer) As String
        ' A missing column (-1) or a short row reads as an empty string, so optional columns
        ' simply come out blank or zero.
        If nColumn < 0 OrElse nColumn >= colRow.Count Then Return ""
        Return colRow(nColumn).Trim
    End Function

    Private Shared Function FieldNumber(ByVal colRow As List(Of String), ByVal nColumn As Integer) As Double
        Dim dValue As Double
        ' Dollar signs and thousands separators are stripped, and parentheses mean a negative
        ' amount. For example, ($1,234.50) becomes (1234.50), then -1234.50.
        Dim sText As String = Field(colRow, nColumn).Replace("$", "").Replace(",", "")
        If sText.StartsWith("(") AndAlso sText.EndsWith(")") Then sText = "-" & sText.Trim("("c, ")"c)
        ' The result is ignored: text that cannot be parsed, including an empty field, leaves the
        ' value at 0.
        Double.TryParse(sText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dValue)
        Return dValue
    End Function

    Private Shared Function FieldDate(ByVal colRow As List(Of String), ByVal nColumn As Integer, ByRef dDate As Date) As Boolean
        Dim sText As String = Field(colRow, nColumn).Replace(",", " ")
        ' Commas become spaces, then the invariant culture is tried first and the current culture
        ' second.
        Return Date.TryParse(sText, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, dDate) OrElse Date.TryParse(sText, dDate)
    End Function

    ''' <summary>
    ''' The folio and account number filters are passed through only here. The other three loaders
    ''' pass empty strings, so none of their rows are filtered out.
    ''' </summary>
    Private Function LoadFolioFNFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByVal sFolio As String, ByVal sAccountNum As String,
                                     ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Return LoadTransactionFile(sHeader, oStream, sAccountName, sFolio, sAccountNum, nOpenPositions, nHistPositions, sError)
    End Function

    Private Function LoadMBTradingFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Return LoadTransactionFile(sHeader, oStream, sAccountName, "", "", nOpenPositions, nHistPositions, sError)
    End Function

    Private Function LoadIBFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Return LoadTransactionFile(sHeader, oStream, sAccountName, "", "", nOpenPositions, nHistPositions, sError)
    End Function

    Private Function LoadDalrizaSpecTransactionFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Return LoadTransactionFile(sHeader, oStream, sAccountName, "", "", nOpenPositions, nHistPositions, sError)
    End Function

    ''' <summary>
    ''' One fill a row: date, symbol, quantity (negative, or an action starting with S, for a
    ''' sale), price, commission and fees. A folio file's rows count only for the chosen folio and
    ''' account number.
    ''' </summary>
    Private Function LoadTransactionFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByVal sFolio As String, ByVal sAccountNum As String,
                                         ByRef nOpenPositions As Integer, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        ' The header is upper-cased so that the column names match in any case. Row values are
        ' upper-cased only for the symbol and the action.
        Dim colHeader As List(Of String) = SplitLine(sHeader.ToUpper)
        Dim nDate As Integer = FindColumn(colHeader, "TRANSACTION DATE", "TRADE DATE", "DATE/TIME", "DATE TIME", "DATE")
        Dim nSymbol As Integer = FindColumn(colHeader, "SYMBOL", "CUSIPSYMBOL", "TICKER")
        Dim nQuantity As Integer = FindColumn(colHeader, "QUANTITY", "QTY", "SHARES")
        ' The action column is optional and only decides the sign of a positive quantity.
        Dim nAction As Integer = FindColumn(colHeader, "ACTION", "BUY/SELL", "SIDE", "TRANSACTION TYPE", "TYPE")
        Dim nPrice As Integer = FindColumn(colHeader, "PRICE", "T. PRICE", "TRADE PRICE", "FILL PRICE")
        Dim nCommission As Integer = FindColumn(colHeader, "COMMISSION", "COMM/FEE", "COMM")
        Dim nFees As Integer = FindColumn(colHeader, "FEES", "FEE")
        Dim nFolio As Integer = FindColumn(colHeader, "FOLIO NAME")
        Dim nAccountNum As Integer = FindColumn(colHeader, "ACCOUNT NAME", "ACCOUNT NUMBER")
        Dim sLine As String
        Dim colRow As List(Of String)
        Dim tTransaction As IPosition.TypePositionTransaction
        Dim oPosition As IPosition = Nothing
        Dim sSymbol As String, sCountry As String, sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim dMargin, dPriceFactor As Double
        Dim bExists As Boolean

        ' Action, commission, fees, folio and account columns are optional; missing ones read as
        ' empty or zero.
        If nDate < 0 OrElse nSymbol < 0 OrElse nQuantity < 0 OrElse nPrice < 0 Then
            sError = TL("The file has no date, symbol, quantity or price column.")
            Return False
        End If
        Do
            sLine = oStream.ReadLine
            If sLine Is Nothing Then Exit Do
            If sLine.Trim.Length = 0 Then Continue Do
            colRow = SplitLine(sLine)
            ' The folio filter applies only when both the column and a folio name exist, and the
            ' comparison ignores case.
            If nFolio >= 0 AndAlso sFolio.Length > 0 AndAlso Not String.Equals(Field(colRow, nFolio), sFolio, StringComparison.OrdinalIgnoreCase) Then Continue Do
            ' The ACCOUNT NAME or ACCOUNT NUMBER column is compared with sAccountNum, and the
            ' check is skipped when either is missing.
            If nAccountNum >= 0 AndAlso Not String.IsNullOrEmpty(sAccountNum) AndAlso Not String.Equals(Field(colRow, nAccountNum), sAccountNum, StringComparison.OrdinalIgnoreCase) Then Continue Do

            tTransaction = New IPosition.TypePositionTransaction
            ' A row whose date cannot be parsed is skipped without any error.
            If Not FieldDate(colRow, nDate, tTransaction.dTransDate) Then Continue Do
            sSymbol = TranslateSymbolMonth(Field(colRow, nSymbol).ToUpper)
            tTransaction.fQuantity = CSng(FieldNumber(colRow, nQuantity))
            ' Only a positive quantity is flipped, so a file that already signs its sales is not
            ' flipped twice. For example, 100 with action SELL becomes -100, while -100 stays
            ' -100.
            If tTransaction.fQuantity > 0 AndAlso Field(colRow, nAction).ToUpper.StartsWith("S") Then tTransaction.fQuantity = -tTransaction.fQuantity
            ' Price, commission and fees are made non-negative so that the direction is carried by
            ' the quantity alone.
            tTransaction.dPrice = Math.Abs(FieldNumber(colRow, nPrice))
            tTransaction.dCommission = Math.Abs(FieldNumber(colRow, nCommission))
            tTransaction.dFees = Math.Abs(FieldNumber(colRow, nFees))
            ' Rows with no symbol, a zero quantity or a zero price add nothing.
            If sSymbol.Length = 0 OrElse tTransaction.fQuantity = 0 OrElse tTransaction.dPrice = 0 Then Continue Do

            ' The defaults are reset for every row because GetSymbolDetails leaves them untouched
            ' on failure, and the country is also the lookup's input. Without the reset, the
            ' previous row's country would be carried forward.
            sCountry = "" : sExchange = "" : nSymbolType = enuSymbolType.enuSymbolTypeStock : dMargin = 1 : dPriceFactor = 1
            If Not GetSymbolDetails(sSymbol, sCountry, sExchange, nSymbolType, dMargin, dPriceFactor, -1) Then
                ' An unknown symbol does not stop the import. sError keeps the last such message,
                ' even when the function later returns True.
                sError = TL("The symbol '%1' is not known.", sSymbol)
                Continue Do
            End If

            ' A fill of a symbol the account holds goes to its open position, which LoadTransaction
            ' replaces with the grown or the closed copy; any other fill opens a new position.
            Dim oManager As IPositionManager = mcolOpenPositions.Position(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            ' bExists tells LoadTransaction whether oPosition is the account's open position or
            ' the new one built below.
            bExists = oManager IsNot Nothing AndAlso oManager.ContainsPosition(sSymbol, nSymbolType)
            If bExists Then
                oPosition = oManager.Position(sSymbol, nSymbolType)
            Else
                oPosition = New CPosition
                oPosition.AccountName = sAccountName
                oPosition.Symbol = sSymbol
                oPosition.Country = sCountry
                oPosition.Exchange = sExchange
                oPosition.SymbolType = nSymbolType
                oPosition.UnderlyerSymbol = sSymbol
                oPosition.UnderlyerCountry = sCountry
                oPosition.UnderlyerExchange = sExchange
                oPosition.UnderlyerSymbolType = nSymbolType
                oPosition.Margin = dMargin
                oPosition.PriceFactor = dPriceFactor
            End If
            ' The cash amount is the negated price times quantity, less costs. For example, buying
            ' 100 at 10 with commission 1 and fees 0.5 gives -1000 - 1 - 0.5 = -1001.5, and
            ' selling -100 at 10 with the same costs gives 1000 - 1.5 = 998.5.
            LoadTransaction(sSymbol, sCountry, sExchange, nSymbolType, oPosition, tTransaction, bExists,
                            -tTransaction.dPrice * tTransaction.fQuantity - tTransaction.dCommission - tTransaction.dFees, nOpenPositions, nHistPositions)
        Loop
        ' LoadTransaction updates both counters, and the result is True when either is above zero,
        ' including any count passed in.
        Return nOpenPositions + nHistPositions > 0
    End Function

    ''' <summary>One closed position a row: symbol, quantity (negative for a short), entry and exit date and price, commission.</summary>
    Private Function LoadDalrizaSpecPositionFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByRef nHistPositions As Integer, ByRef sError As String) As Boolean
        Dim colHeader As List(Of String) = SplitLine(sHeader.ToUpper)
        Dim nSymbol As Integer = FindColumn(colHeader, "SYMBOL")
        Dim nQuantity As Integer = FindColumn(colHeader, "QUANTITY", "SHARES")
        Dim nEntryDate As Integer = FindColumn(colHeader, "ENTRY DATE")
        Dim nEntryPrice As Integer = FindColumn(colHeader, "ENTRY PRICE")
        Dim nExitDate As Integer = FindColumn(colHeader, "EXIT DATE")
        Dim nExitPrice As Integer = FindColumn(colHeader, "EXIT PRICE")
        Dim nCommission As Integer = FindColumn(colHeader, "COMMISSION")
        Dim sLine As String
        Dim colRow As List(Of String)
        Dim oPosition As IPosition
        Dim sSymbol, sCountry, sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim dMargin, dPriceFactor As Double
        Dim dEntry, dExit As Date
        Dim fQuantity As Single
        Dim dCommission As Double

        ' Commission is the only optional column; when it is missing, the commission reads as
        ' zero.
        If nSymbol < 0 OrElse nQuantity < 0 OrElse nEntryDate < 0 OrElse nEntryPrice < 0 OrElse nExitDate < 0 OrElse nExitPrice < 0 Then
            sError = TL("The file has no symbol, quantity, entry or exit column.")
            Return False
        End If
        Do
            sLine = oStream.ReadLine
            If sLine Is Nothing Then Exit Do
            If sLine.Trim.Length = 0 Then Continue Do
            colRow = SplitLine(sLine)
            sSymbol = TranslateSymbolMonth(Field(colRow, nSymbol).ToUpper)
            fQuantity = CSng(FieldNumber(colRow, nQuantity))
            ' Rows with no symbol, a zero quantity, or an entry or exit date that cannot be parsed
            ' are skipped silently.
            If sSymbol.Length = 0 OrElse fQuantity = 0 OrElse Not FieldDate(colRow, nEntryDate, dEntry) OrElse Not FieldDate(colRow, nExitDate, dExit) Then Continue Do
            ' The defaults are reset per row for the same reason as in LoadTransactionFile: failed
            ' lookups leave them untouched.
            sCountry = "" : sExchange = "" : nSymbolType = enuSymbolType.enuSymbolTypeStock : dMargin = 1 : dPriceFactor = 1
            If Not GetSymbolDetails(sSymbol, sCountry, sExchange, nSymbolType, dMargin, dPriceFactor, -1) Then
                sError = TL("The symbol '%1' is not known.", sSymbol)
                Continue Do
            End If
            dCommission = Math.Abs(FieldNumber(colRow, nCommission))

            oPosition = New CPosition
            oPosition.AccountName = sAccountName
            oPosition.Symbol = sSymbol
            oPosition.Country = sCountry
            oPosition.Exchange = sExchange
            oPosition.SymbolType = nSymbolType
            oPosition.Margin = dMargin
            oPosition.PriceFactor = dPriceFactor
            ' Imported closed positions are always marked daily with compression 1.
            oPosition.Periodicity = enuPeriodicity.enuPeriodDaily
            oPosition.Compression = 1
            oPosition.EntryDate = dEntry
            oPosition.ExitDate = dExit
            oPosition.EntryPrice = Math.Abs(FieldNumber(colRow, nEntryPrice))
            oPosition.ExitPrice = Math.Abs(FieldNumber(colRow, nExitPrice))
            ' The entry and the exit: a long buys and sells, a short sells short and covers.
            oPosition.AddTransaction("", dEntry, If(fQuantity > 0, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort), IOrder.enuOrderType.enuMarket,
                                     False, fQuantity, oPosition.EntryPrice, dCommission / 2, 0, -oPosition.EntryPrice * fQuantity - dCommission / 2)
            ' The exit leg reverses the quantity. For the long exited at 12, the cash is 1200 - 1
            ' = 1199. For the short, the exit is a Cover of 100 whose cash is 12 × -100 - 1 =
            ' -1201.
            oPosition.AddTransaction("", dExit, If(fQuantity > 0, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover), IOrder.enuOrderType.enuMarket,
                                     False, -fQuantity, oPosition.ExitPrice, dCommission / 2, 0, oPosition.ExitPrice * fQuantity - dCommission / 2)
            ' The realized profit or loss scales by the price factor and subtracts the full
            ' commission. For example, (12 - 10) × 100 × 1 - 2 = 198 for the long, and (12 - 10) ×
            ' -100 × 1 - 2 = -202 for the short.
            oPosition.RealizedPL = (oPosition.ExitPrice - oPosition.EntryPrice) * fQuantity * dPriceFactor - dCommission
            AddPosition(oPosition, True, True)
            ' Every added position is counted, so the result reflects rows actually imported plus
            ' any count passed in.
            nHistPositions += 1
        Loop
        Return nHistPositions > 0
    End Function

    ''' <summary>One cash entry a row: date, amount (a deposit, or a withdrawal when negative), memo.</summary>
    Private Function LoadDalrizaSpecCashFile(ByVal sHeader As String, ByVal oStream As StreamReader, ByVal sAccountName As String, ByRef nCashTrans As Integer, ByRef sError As String) As Boolean
        Dim colHeader As List(Of String) = SplitLine(sHeader.ToUpper)
        ' DATE is tried before TRANSACTION DATE.
        Dim nDate As Integer = FindColumn(colHeader, "DATE", "TRANSACTION DATE")
        Dim nAmount As Integer = FindColumn(colHeader, "CASH AMOUNT")
        Dim nMemo As Integer = FindColumn(colHeader, "MEMO", "DESCRIPTION")
        Dim oAccount As IAccount = mcolAccounts.Account(sAccountName)
        Dim sLine As String
        Dim colRow As List(Of String)
        Dim dDate As Date
        Dim dAmount As Double

        ' An unknown account also ends the import here, with the same column message.
        If oAccount Is Nothing OrElse nDate < 0 OrElse nAmount < 0 Then
            sError = TL("The file has no date or cash amount column.")
            Return False
        End If
        Do
            sLine = oStream.ReadLine
            If sLine Is Nothing Then Exit Do
            If sLine.Trim.Length = 0 Then Continue Do
            colRow = SplitLine(sLine)
            dAmount = FieldNumber(colRow, nAmount)
            ' Zero amounts and rows whose date cannot be parsed are skipped.
            If dAmount = 0 OrElse Not FieldDate(colRow, nDate, dDate) Then Continue Do
            ' The sign picks deposit or withdrawal, while the amount is passed with its sign
            ' unchanged.
            oAccount.AddTransaction(dDate, If(dAmount > 0, IAccount.enuTransactionType.enuDeposit, IAccount.enuTransactionType.enuWithdrawal), dAmount, Field(colRow, nMemo))
            ' The account's current cash is kept in step with each posted entry.
            oAccount.CurrentCash += dAmount
            nCashTrans += 1
        Loop
        ' The account is saved once after all rows, and only when the counter, including any value
        ' passed in, is above zero.
        If nCashTrans > 0 Then UpdateAccount(oAccount, False)
        Return nCashTrans > 0
    End Function
#End Region

End Class
