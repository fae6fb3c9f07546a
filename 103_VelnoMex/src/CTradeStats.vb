Imports ZenveLor

''' <summary>
''' This class is used to compute various type of stats for trading portfolio such as margin required, sharpe ratio, etc...
''' </summary>
Public Class CTradeStats

    ''' <summary>
    ''' Compute the margin of a given vector of positions. This is implementing cross margining rules.
    ''' </summary>
    ''' <param name="aoEquityOrders"></param>
    ''' <param name="fStocksLeverage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Margin(ByVal aoEquityOrders() As ZenveLor.CEquityOrder, _
                                  ByVal fStocksLeverage As Single) As Double
        ' Filled by FilterNativeException while the Catch filter is evaluated, then appended to
        ' the logged stack trace so native exception details are kept.
        Dim sErrorDescription As String = String.Empty

        Try

            ' A Nothing or empty order array yields zero margin without building any positions.
            If aoEquityOrders Is Nothing OrElse aoEquityOrders.Length = 0 Then
                Return 0
            End If

            ' Each order becomes exactly one CPositionInfo, in the same order as the input array,
            ' so the combination search later sees one entry per order.
            Dim vPositions As New List(Of CPositionInfo)
            ' This list contains all past and current
            ' positions that we need to keep track of (SRs, symbols
            ' that are traded in SRs and underlier symbols)

            For i As Integer = 0 To aoEquityOrders.Length - 1
                Dim sym As String
                Dim oOption As IOption
                Dim oPositionInfo As CPositionInfo

                With aoEquityOrders(i)
                    oPositionInfo = New CPositionInfo(Nothing, True)

                    ' When the order trades on another symbol through oTradeOnSymbolX, the
                    ' position's identity and type come from that symbol rather than from the
                    ' order's own symbol fields.
                    If .oTradeOnSymbolX Is Nothing Then
                        oPositionInfo.Symbol = .sSymbol
                        oPositionInfo.Country = .sCountry
                        oPositionInfo.Exchange = .sExchange
                        oPositionInfo.SymbolType = .nSymbolType
                    Else
                        oPositionInfo.Symbol = .oTradeOnSymbolX.sSymbol
                        oPositionInfo.Country = .oTradeOnSymbolX.sCountry
                        oPositionInfo.Exchange = .oTradeOnSymbolX.sExchange
                        oPositionInfo.SymbolType = .oTradeOnSymbolX.nSymbolType
                    End If

                    ' EntryPrice is taken from the order's current price, so every margin rule
                    ' downstream works from current prices for these positions.
                    oPositionInfo.EntryPrice = .fCurrentPrice
                    oPositionInfo.Quantity = .fQuantity
                    ' For options, ParseOptionSymbol is handed the position symbol together with
                    ' the new COption's Call, ExpirationDate and StrikePrice, and that contract is
                    ' what MarginEx1 to MarginEx4 later compare.
                    If oPositionInfo.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                        oOption = New COption
                        ParseOptionSymbol(oPositionInfo.Symbol, oOption.Call, sym, oOption.ExpirationDate, oOption.StrikePrice)
                        oPositionInfo.Contract = oOption
                        ' For an option, StockPriceAtEntry holds the underlier price, which
                        ' MarginEx1 and MarginEx2 use to compute the strike-versus-underlier
                        ' amount of a short or covered option.
                        oPositionInfo.StockPriceAtEntry = .fUnderlyerPrice
                    Else
                        ' Non-options carry no contract; the order's per-unit dMargin is stored
                        ' because MarginEx1 uses it as the per-unit requirement for futures and
                        ' forex.
                        oPositionInfo.Contract = Nothing
                        oPositionInfo.Margin = .dMargin
                        oPositionInfo.StockPriceAtEntry = .fCurrentPrice
                    End If

                    vPositions.Add(oPositionInfo)
                End With

            Next
            ' The converted list goes to the list-based overload, which does all the
            ' cross-margining.
            Return Margin(vPositions, fStocksLeverage)
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try

    End Function

    ''' <summary>
    ''' Compute the margin of a given vector of positions. This is implementing cross margining rules.
    ''' </summary>
    ''' <param name="aoOrderTradePlan"></param>
    ''' <param name="fStocksLeverage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Margin(ByVal aoOrderTradePlan() As ZenveLor.COrderTradePlan, _
                                  ByVal fStocksLeverage As Single, _
                                  ByVal sSymbol As String, _
                                  ByVal sCountry As String, _
                                  ByVal sExchange As String) As Double
        ' Receives native exception details from the Catch filter for logging.
        Dim sErrorDescription As String = String.Empty

        Dim nCount As Integer
        Dim sOptSymbol As String

        Try

            ' A Nothing or empty plan yields zero margin.
            If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then
                Return 0
            End If

            'First count how many orders are proposed
            For i As Integer = 0 To aoOrderTradePlan.Length - 1
                If aoOrderTradePlan(i).nStep = 0 Then
                    nCount += 1
                End If
            Next

            Dim vPositions As New List(Of CPositionInfo)
            ' This list contains all past and current
            ' positions that we need to keep track of (SRs, symbols
            ' that are traded in SRs and underlier symbols)

            nCount = 0

            ' Only plan entries whose nStep is 0 are converted below; entries with any other step
            ' value are skipped, so they never contribute margin.
            For i As Integer = 0 To aoOrderTradePlan.Length - 1
                With aoOrderTradePlan(i)
                    Dim oOption As IOption
                    Dim oPositionInfo As CPositionInfo

                    If .nStep = 0 Then

                        oPositionInfo = New CPositionInfo(Nothing, True)
                        oPositionInfo.EntryPrice = .fPrice
                        oPositionInfo.Quantity = .fQuantity

                        ' With oTradeOnSymbolX set, symbol, type and per-unit margin come from
                        ' that symbol and the stock price from fUnderlyerPrice; otherwise the
                        ' caller's sSymbol, sCountry and sExchange are used with the plan's own
                        ' type, margin and price.
                        If Not .oTradeOnSymbolX Is Nothing Then
                            oPositionInfo.Symbol = .oTradeOnSymbolX.sSymbol
                            oPositionInfo.Country = .oTradeOnSymbolX.sCountry
                            oPositionInfo.Exchange = .oTradeOnSymbolX.sExchange
                            oPositionInfo.SymbolType = .oTradeOnSymbolX.nSymbolType
                            oPositionInfo.Margin = .oTradeOnSymbolX.dblMargin
                            oPositionInfo.StockPriceAtEntry = .fUnderlyerPrice
                        Else
                            oPositionInfo.Symbol = sSymbol
                            oPositionInfo.Country = sCountry
                            oPositionInfo.Exchange = sExchange
                            oPositionInfo.SymbolType = .nSymbolType
                            oPositionInfo.Margin = .dMargin
                            oPositionInfo.StockPriceAtEntry = .fPrice
                        End If

                        ' Options get a parsed COption contract; every other type gets Nothing,
                        ' which the later margin rules rely on to tell option legs from the rest.
                        If oPositionInfo.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                            oOption = New COption
                            ParseOptionSymbol(oPositionInfo.Symbol, oOption.Call, sOptSymbol, oOption.ExpirationDate, oOption.StrikePrice)
                            oPositionInfo.Contract = oOption
                        Else
                            oPositionInfo.Contract = Nothing
                        End If

                        vPositions.Add(oPositionInfo)
                        nCount += 1
                    End If

                End With

            Next
            ' Hands the step-0 positions to the list-based overload for the combination search.
            Return Margin(vPositions, fStocksLeverage)
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the lowest positive total found, starting from the sum of stand-alone margins. For
    ''' each pair, triple and quadruple it margins the chosen group and the remaining positions
    ''' through two MarginEx calls; a split counts only if both return True, and MarginEx returns
    ''' False for a remainder of more than four. Example: five positions give ten pairs whose
    ''' remainder of three goes to MarginEx3, and five quadruples whose remainder of one always
    ''' succeeds. Exactly two positions give one pair with an empty remainder, which counts as zero.
    ''' </summary>
    Public Shared Function Margin(ByVal colPositionsSrc As List(Of CPositionInfo), _
                                  ByVal fStocksLeverage As Single) As Double
        Dim sErrorDescription As String = String.Empty

        Try
            Dim oTempPositionsInfo As New List(Of CPositionInfo)
            Dim oTempPositionRemainingInfo As New List(Of CPositionInfo)

            Dim dMargin As Double
            ' dMarginMax starts as the sum of single-position margins and is lowered whenever a
            ' grouping gives a smaller positive total; it is the value returned.
            Dim dMarginMax As Double
            Dim dMarginSimple As Double
            Dim dMarginIterationMax As Double
            Dim dMarginRemainingMax As Double
            Dim fMinQuantity As Single
            Dim bHedge As Boolean

            'Compute 1 by 1 first
            For i As Integer = 0 To colPositionsSrc.Count - 1

                ' fMinQuantity ends as the smallest absolute quantity in the list, seeded from the
                ' first position. Example: quantities 300, -100 and 200 give 100.
                If i = 0 OrElse Math.Abs(colPositionsSrc(i).Quantity) < fMinQuantity Then
                    fMinQuantity = Math.Abs(colPositionsSrc(i).Quantity)
                End If

                oTempPositionsInfo = New List(Of CPositionInfo)
                oTempPositionsInfo.Add(colPositionsSrc(i))

                ' MarginEx1 has no False path, so every position adds its stand-alone margin to
                ' the baseline.
                If MarginEx(oTempPositionsInfo, fStocksLeverage, dMarginSimple) Then
                    dMarginMax += dMarginSimple
                End If

            Next

            If colPositionsSrc.Count >= 2 Then
                'Compute 2 by 2
                For i As Integer = 0 To colPositionsSrc.Count - 1

                    ' Once bHedge turns True it stays True, because the first test then fails and
                    ' the Else runs. It becomes True when any position has a contract and an
                    ' absolute quantity other than fMinQuantity. Example: 100 shares with a call
                    ' of quantity -200 sets it, since the call's 200 differs from the minimum of
                    ' 100.
                    If Not bHedge AndAlso (colPositionsSrc(i).Contract Is Nothing OrElse Math.Abs(colPositionsSrc(i).Quantity) = fMinQuantity) Then
                        bHedge = False
                    Else
                        bHedge = True
                    End If

                Next

                If bHedge Then
                    ' Splitting into equal lots lets the pair, triple and quadruple rules, which
                    ' all demand matching absolute quantities, match pieces of unequal positions.
                    ' colPositionsSrc is passed ByVal here, so the replacement changes only this
                    ' function's local list; the stand-alone baseline above was computed from the
                    ' unsplit positions.
                    FlattenPositions(colPositionsSrc, fMinQuantity)
                End If

                ' i2 starts above i1, so each unordered pair is tried once; the remainder keeps
                ' the other positions in their original order.
                For i1 As Integer = 0 To colPositionsSrc.Count - 1
                    For i2 As Integer = i1 + 1 To colPositionsSrc.Count - 1
                        oTempPositionsInfo = New List(Of CPositionInfo)
                        oTempPositionRemainingInfo = New List(Of CPositionInfo)

                        oTempPositionsInfo.Add(colPositionsSrc(i1))
                        oTempPositionsInfo.Add(colPositionsSrc(i2))
                        For i As Integer = 0 To colPositionsSrc.Count - 1
                            If i <> i1 AndAlso i <> i2 Then

                                oTempPositionRemainingInfo.Add(colPositionsSrc(i))
                            End If
                        Next

                        ' The pair and the remainder must both be recognized. The dMargin > 0 test
                        ' stops a zero or negative total from replacing the baseline. Example: a
                        ' baseline of 1500 and a pair margined at 1200 with an empty remainder
                        ' worth 0 gives 1200, which replaces it.
                        If MarginEx(oTempPositionsInfo, fStocksLeverage, dMarginIterationMax) Then
                            If MarginEx(oTempPositionRemainingInfo, fStocksLeverage, dMarginRemainingMax) Then
                                dMargin = dMarginIterationMax + dMarginRemainingMax
                                If dMargin < dMarginMax AndAlso dMargin > 0 Then
                                    dMarginMax = dMargin
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' Same search over every triple, whose remainder must itself be margined by MarginEx;
            ' a triple is tried even when a pair has already lowered dMarginMax.
            If colPositionsSrc.Count >= 3 Then
                'Compute 3 by 3
                For i1 As Integer = 0 To colPositionsSrc.Count - 1
                    For i2 As Integer = i1 + 1 To colPositionsSrc.Count - 1
                        For i3 As Integer = i2 + 1 To colPositionsSrc.Count - 1
                            oTempPositionsInfo = New List(Of CPositionInfo)
                            oTempPositionRemainingInfo = New List(Of CPositionInfo)

                            oTempPositionsInfo.Add(colPositionsSrc(i1))
                            oTempPositionsInfo.Add(colPositionsSrc(i2))
                            oTempPositionsInfo.Add(colPositionsSrc(i3))
                            For i As Integer = 0 To colPositionsSrc.Count - 1
                                If i <> i1 AndAlso i <> i2 AndAlso i <> i3 Then

                                    oTempPositionRemainingInfo.Add(colPositionsSrc(i))
                                End If
                            Next

                            ' Accepts the triple split only when both parts are recognized and the
                            ' total is positive and lower than the best so far.
                            If MarginEx(oTempPositionsInfo, fStocksLeverage, dMarginIterationMax) Then
                                If MarginEx(oTempPositionRemainingInfo, fStocksLeverage, dMarginRemainingMax) Then
                                    dMargin = dMarginIterationMax + dMarginRemainingMax
                                    If dMargin < dMarginMax AndAlso dMargin > 0 Then
                                        dMarginMax = dMargin
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            ' Same search over every quadruple; with more than eight positions, the remainder
            ' exceeds four and MarginEx rejects every such split.
            If colPositionsSrc.Count >= 4 Then
                'Compute 4 by 4
                For i1 As Integer = 0 To colPositionsSrc.Count - 1
                    For i2 As Integer = i1 + 1 To colPositionsSrc.Count - 1
                        For i3 As Integer = i2 + 1 To colPositionsSrc.Count - 1
                            For i4 As Integer = i3 + 1 To colPositionsSrc.Count - 1

                                oTempPositionsInfo = New List(Of CPositionInfo)
                                oTempPositionRemainingInfo = New List(Of CPositionInfo)

                                oTempPositionsInfo.Add(colPositionsSrc(i1))
                                oTempPositionsInfo.Add(colPositionsSrc(i2))
                                oTempPositionsInfo.Add(colPositionsSrc(i3))
                                oTempPositionsInfo.Add(colPositionsSrc(i4))
                                For i As Integer = 0 To colPositionsSrc.Count - 1
                                    If i <> i1 AndAlso i <> i2 AndAlso i <> i3 AndAlso i <> i4 Then

                                        oTempPositionRemainingInfo.Add(colPositionsSrc(i))
                                    End If
                                Next

                                ' Accepts the quadruple split on the same conditions as pairs and
                                ' triples.
                                If MarginEx(oTempPositionsInfo, fStocksLeverage, dMarginIterationMax) Then
                                    If MarginEx(oTempPositionRemainingInfo, fStocksLeverage, dMarginRemainingMax) Then
                                        dMargin = dMarginIterationMax + dMarginRemainingMax
                                        If dMargin < dMarginMax AndAlso dMargin > 0 Then
                                            dMarginMax = dMargin
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next
                Next
            End If
            ' The minimum over the baseline and every accepted split.
            Return dMarginMax

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
        ' Reached only after the Catch has logged an exception; Nothing converts to 0 for a
        ' Double.
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets dMargin to zero first, then dispatches on group size. An empty list succeeds with zero,
    ''' so a group that uses every position stands alone; more than four positions returns False, so
    ''' splits leaving a large remainder are skipped.
    ''' </summary>
    Private Shared Function MarginEx(ByVal colPositions As List(Of CPositionInfo), _
                                     ByVal fStockLeverage As Single, _
                                     ByRef dMargin As Double) As Boolean
        dMargin = 0
        Select Case colPositions.Count
            Case 0
                Return True
            Case 1
                Return MarginEx1(colPositions, fStockLeverage, dMargin)
            Case 2
                Return MarginEx2(colPositions, fStockLeverage, dMargin)
            Case 3
                Return MarginEx3(colPositions, fStockLeverage, dMargin)
            Case 4
                Return MarginEx4(colPositions, fStockLeverage, dMargin)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Stand-alone margin: absolute quantity times a per-unit requirement chosen by symbol type.
    ''' Always returns True, so it can also serve as a building block for MarginEx2.
    ''' </summary>
    Private Shared Function MarginEx1(ByVal colPositions As List(Of CPositionInfo), _
                                      ByVal fStockLeverage As Single, _
                                      ByRef dMargin As Double) As Boolean
        'Compute 1 by 1
        Dim dLongContractMargin As Double
        Dim oPosition As CPositionInfo

        oPosition = colPositions(0)
        Select Case oPosition.SymbolType
            Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeOptionableEquity, enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeComposite, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeIndex
                ' Equity-like types are margined at entry price divided by leverage. Example:
                ' entry 50 with leverage 2 gives 25 per share, so 100 shares need 2500.
                dLongContractMargin = oPosition.EntryPrice / fStockLeverage
            ' Futures and forex use the per-unit margin stored on the position rather than its
            ' price.
            Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeForex, enuSymbolType.enuSymbolTypeForex, enuSymbolType.enuSymbolTypeForex
                dLongContractMargin = oPosition.Margin
            Case enuSymbolType.enuSymbolTypeOption, enuSymbolType.enuSymbolTypeOption
                ' A long option, or a zero quantity, requires its full premium per unit.
                If oPosition.Quantity >= 0 Then
                    dLongContractMargin = oPosition.EntryPrice
                Else
                    Dim dIntrinsicValue As Double, dRegMargin1 As Double, dRegMargin2 As Double, dRegMargin3 As Double
                    ' Assuming TIIf gives 1 for a call and -1 for a put, this is how far the
                    ' strike sits above the underlier for a call, or below it for a put, floored
                    ' at 0.
                    dIntrinsicValue = Math.Max(0, TIIf(oPosition.Contract.Call, 1, -1) * (oPosition.Contract.StrikePrice - oPosition.StockPriceAtEntry))
                    dRegMargin1 = 0.2 * oPosition.StockPriceAtEntry - dIntrinsicValue
                    dRegMargin2 = 0.1 * oPosition.StockPriceAtEntry
                    dRegMargin3 = 2.5
                    ' A short option needs its premium plus the largest of 20% of the underlier
                    ' less the amount above, 10% of the underlier, and 2.5. Example: a short call
                    ' with strike 110, underlier 100 and premium 3 gives amount 10, candidates 10,
                    ' 10 and 2.5, so 13 per unit; quantity -100 gives 1300.
                    dLongContractMargin = oPosition.EntryPrice + Math.Max(dRegMargin1, Math.Max(dRegMargin2, dRegMargin3))
                End If
            Case Else
                dLongContractMargin = oPosition.EntryPrice
        End Select
        ' Absolute quantity keeps short positions from producing a negative margin.
        dMargin = Math.Abs(oPosition.Quantity) * dLongContractMargin
        Return True
    End Function

    ''' <summary>
    ''' Pair margin for a stock with an option on it, or for two options on the same underlier.
    ''' Returns False whenever the pair is not one of the handled shapes, which makes Margin skip
    ''' that split.
    ''' </summary>
    Private Shared Function MarginEx2(ByVal colPositions As List(Of CPositionInfo), _
                                      ByVal fStockLeverage As Single, _
                                      ByRef dMargin As Double) As Boolean
        dMargin = 0
        'Special case: only spread eligible for margin is same strike same expiration same underlier call/put or bear call/put spread
        If Math.Abs(colPositions(0).Quantity) <> Math.Abs(colPositions(1).Quantity) Then
            Return False
        End If

        Dim oPos As CPositionInfo
        Dim oOpt As CPositionInfo

        ' oPos and oOpt are set only when exactly one leg is an option; two non-options leave both
        ' Nothing and fall to the option-pair block, which also rejects them.
        If colPositions(0).SymbolType <> enuSymbolType.enuSymbolTypeOption AndAlso colPositions(1).SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPos = colPositions(0)
            oOpt = colPositions(1)
        ElseIf colPositions(1).SymbolType <> enuSymbolType.enuSymbolTypeOption AndAlso colPositions(0).SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPos = colPositions(1)
            oOpt = colPositions(0)
        End If

        ' The option must be written on the stock's own symbol, compared with the contract's
        ' UnderlyingSymbol; otherwise the pair is rejected.
        If Not oPos Is Nothing AndAlso Not oOpt Is Nothing Then
            'Short stock against long call: [-s][+c] = -s + c
            'Margin = -s + [current_price] - strike(if positive)
            'Long stock against short call: [+s][-c] = s - c
            'Margin = s - [current_price] + strike(if positive)
            If oPos.Symbol <> oOpt.Contract.UnderlyingSymbol Then
                Return False
            End If

            ' Long stock with a short call, or short stock with a long put.
            If (oPos.Quantity > 0 AndAlso oOpt.Contract.Call AndAlso oOpt.Quantity < 0) OrElse _
                (oPos.Quantity < 0 AndAlso Not oOpt.Contract.Call AndAlso oOpt.Quantity > 0) Then
                'CoverCall
                Dim dIntrinsicValue As Double, colTP1 As List(Of CPositionInfo)
                ' Same strike-versus-underlier amount as in MarginEx1: for a call, strike above
                ' underlier; for a put, strike below it; never negative.
                dIntrinsicValue = Math.Max(0, TIIf(oOpt.Contract.Call, 1.0F, -1.0F) * (oOpt.Contract.StrikePrice - oOpt.StockPriceAtEntry))
                colTP1 = New List(Of CPositionInfo)
                colTP1.Add(oPos)
                ' The stock leg is margined alone, with leverage, through MarginEx1.
                MarginEx1(colTP1, fStockLeverage, dMargin)
                ' Example: 100 shares at 50 with leverage 2 give 2500; a short call struck at 55
                ' with underlier 50 adds 100 × 5, so 3000.
                dMargin = dMargin + Math.Abs(oOpt.Quantity) * dIntrinsicValue
                Return True
            ElseIf (oPos.Quantity > 0 AndAlso Not oOpt.Contract.Call AndAlso oOpt.Quantity > 0) OrElse _
                (oPos.Quantity < 0 AndAlso oOpt.Contract.Call AndAlso oOpt.Quantity > 0) Then
                ' Long stock with a long put, or short stock with a long call.
                Dim colTP1 As List(Of CPositionInfo)
                colTP1 = New List(Of CPositionInfo)
                colTP1.Add(oPos)
                MarginEx1(colTP1, fStockLeverage, dMargin)
                ' The option quantity is positive in both matched cases, so its premium cost is
                ' added to the stock's stand-alone margin.
                dMargin = dMargin + oOpt.Quantity * oOpt.EntryPrice
                Return True
            End If
        End If

        'Same expiration same underlier call spread / same expiration same underlier put spread
        'Same expiration same underlier sell irregular call spread / same expiration same underlier sell irregular put spread
        'Same expiration same underlier long strong buy call spread / same expiration same underlier long strong buy put spread
        If colPositions(0).SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso colPositions(1).SymbolType = enuSymbolType.enuSymbolTypeOption Then
            ' Two option legs must share an underlier.
            If colPositions(0).Contract.UnderlyingSymbol <> colPositions(1).Contract.UnderlyingSymbol Then
                Return False
            End If

            ' Two calls with opposite signs are treated as a call spread.
            If colPositions(0).Contract.Call AndAlso colPositions(1).Contract.Call Then
                'Same expiration same underlier bull call spread
                If (colPositions(0).Quantity > 0 AndAlso colPositions(1).Quantity < 0) OrElse _
                    (colPositions(0).Quantity < 0 AndAlso colPositions(1).Quantity > 0) Then

                    Dim oCallBought As CPositionInfo
                    Dim oCallSold As CPositionInfo
                    ' The positive leg is the bought call and the negative leg the sold one,
                    ' whichever order they arrive in.
                    If colPositions(0).Quantity > 0 Then
                        oCallBought = colPositions(0)
                        oCallSold = colPositions(1)
                    Else
                        oCallBought = colPositions(1)
                        oCallSold = colPositions(0)
                    End If

                    ' The spread is recognized only when the bought call expires no earlier than
                    ' the sold one; otherwise the pair falls through and is rejected.
                    If oCallBought.Contract.ExpirationDate >= oCallSold.Contract.ExpirationDate Then
                        Dim dStrike As Single
                        ' Strike gap counted only when the bought call's strike is higher.
                        dStrike = Math.Max(oCallBought.Contract.StrikePrice - oCallSold.Contract.StrikePrice, 0)
                        ' Sold quantity is negative, so its premium is credited. Example: buy 100
                        ' calls struck at 105 for 2 and sell 100 struck at 100 for 4: gap 5 gives
                        ' 500, plus 200, minus 400, for 300.
                        dMargin = oCallBought.Quantity * dStrike + oCallBought.Quantity * oCallBought.EntryPrice + oCallSold.Quantity * oCallSold.EntryPrice
                        Return True
                    End If
                End If
            ElseIf Not colPositions(0).Contract.Call AndAlso Not colPositions(1).Contract.Call Then
                'Same expiration same underlier bear put spread
                If (colPositions(0).Quantity > 0 AndAlso colPositions(1).Quantity < 0) OrElse _
                    (colPositions(0).Quantity < 0 AndAlso colPositions(1).Quantity > 0) Then

                    Dim oPutBought As CPositionInfo
                    Dim oPutSold As CPositionInfo
                    If colPositions(0).Quantity > 0 Then
                        oPutBought = colPositions(0)
                        oPutSold = colPositions(1)
                    Else
                        oPutBought = colPositions(1)
                        oPutSold = colPositions(0)
                    End If

                    If oPutBought.Contract.ExpirationDate >= oPutSold.Contract.ExpirationDate Then
                        Dim dStrike As Single
                        ' For puts the gap counts when the sold put's strike is above the bought
                        ' put's.
                        dStrike = Math.Max(oPutSold.Contract.StrikePrice - oPutBought.Contract.StrikePrice, 0)
                        ' Same formula as the call spread: bought quantity times the gap, plus the
                        ' net premium with the sold leg credited.
                        dMargin = oPutBought.Quantity * dStrike + oPutBought.Quantity * oPutBought.EntryPrice + oPutSold.Quantity * oPutSold.EntryPrice
                        Return True
                    End If
                End If
            End If

            ' Two short puts on one underlier.
            If Not colPositions(0).Contract.Call AndAlso Not colPositions(1).Contract.Call Then
                'Put sell, sell
                If colPositions(0).Quantity < 0 AndAlso colPositions(1).Quantity < 0 Then
                    Dim colTP1 As List(Of CPositionInfo)
                    Dim dMarginT1 As Double
                    Dim dMarginT2 As Double

                    colTP1 = New List(Of CPositionInfo)
                    colTP1.Add(colPositions(0))
                    MarginEx1(colTP1, fStockLeverage, dMarginT1)
                    colTP1 = New List(Of CPositionInfo)
                    colTP1.Add(colPositions(1))
                    MarginEx1(colTP1, fStockLeverage, dMarginT2)

                    ' Only the larger of the two stand-alone short-put margins is charged, not
                    ' their sum.
                    dMargin = Math.Max(dMarginT1, dMarginT2)
                    Return True
                End If
            End If
        End If

        ' Any other pair shape, including matched spreads whose expirations fail the test, is not
        ' recognized.
        Return False
    End Function

    ''' <summary>
    ''' Three-leg margin for one non-option position with two options on it. Requires one expiration
    ''' for both options, the stock's symbol as their underlier, equal absolute quantities, and one
    ''' long and one short option.
    ''' </summary>
    Private Shared Function MarginEx3(ByVal colPositions As List(Of CPositionInfo), _
                                      ByVal fStockLeverage As Single, _
                                      ByRef dMargin As Double) As Boolean
        dMargin = 0
        Dim oPos As CPositionInfo
        Dim oPut As CPositionInfo
        Dim oCall As CPositionInfo
        ' The first option in list order lands in oPut and the second in oCall regardless of their
        ' Call flags; the actual call/put roles are checked below.
        If colPositions(0).SymbolType <> enuSymbolType.enuSymbolTypeOption AndAlso _
            colPositions(1).SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso _
            colPositions(2).SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPos = colPositions(0)
            oPut = colPositions(1)
            oCall = colPositions(2)
        ElseIf colPositions(0).SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso _
            colPositions(1).SymbolType <> enuSymbolType.enuSymbolTypeOption AndAlso _
            colPositions(2).SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPos = colPositions(1)
            oPut = colPositions(0)
            oCall = colPositions(2)
        ElseIf colPositions(0).SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso _
            colPositions(1).SymbolType = enuSymbolType.enuSymbolTypeOption AndAlso _
            colPositions(2).SymbolType <> enuSymbolType.enuSymbolTypeOption Then
            oPos = colPositions(2)
            oPut = colPositions(0)
            oCall = colPositions(1)
        Else
            ' Lists that do not hold exactly one non-option are rejected.
            Return False
        End If

        'Same expiration same underlier long strong buy put / call
        'Same expiration same underlier sell call
        'Same expiration same underlier short strong sold put / call
        'Same expiration same underlier buy call
        If oPut.Contract.ExpirationDate <> oCall.Contract.ExpirationDate Then
            Return False
        End If

        If oPut.Contract.UnderlyingSymbol <> oCall.Contract.UnderlyingSymbol OrElse _
            oPut.Contract.UnderlyingSymbol <> oPos.Symbol Then
            Return False
        End If

        ' Quantities are compared by absolute value, since the legs differ in sign.
        If Math.Abs(oPos.Quantity) <> Math.Abs(oPut.Quantity) OrElse _
            Math.Abs(oPos.Quantity) <> Math.Abs(oCall.Quantity) Then
            Return False
        End If

        Dim oOpt1 As CPositionInfo
        Dim oOpt2 As CPositionInfo

        ' oOpt1 is the long option and oOpt2 the short one; two longs or two shorts are rejected.
        If oPut.Quantity > 0 AndAlso oCall.Quantity < 0 Then
            oOpt1 = oPut
            oOpt2 = oCall
        ElseIf oCall.Quantity > 0 AndAlso oPut.Quantity < 0 Then
            oOpt1 = oCall
            oOpt2 = oPut
        Else
            Return False
        End If

        ' Long stock, long put and short call with the put strike at or below the call strike:
        ' margin is the net cost of all three legs. Example: 100 shares at 50 give 5000, a long
        ' put of 100 at 1 adds 100, a short call of -100 at 2 subtracts 200, for 4900.
        If oPos.Quantity > 0 AndAlso Not oOpt1.Contract.Call AndAlso oOpt2.Contract.Call AndAlso _
            oOpt1.Contract.StrikePrice <= oOpt2.Contract.StrikePrice Then
            dMargin = (oPos.Quantity * oPos.EntryPrice) + (oOpt1.Quantity * oOpt1.EntryPrice) + (oOpt2.Quantity * oOpt2.EntryPrice)
            Return True
        ElseIf oPos.Quantity < 0 AndAlso oOpt1.Contract.Call AndAlso Not oOpt2.Contract.Call AndAlso _
            oOpt1.Contract.StrikePrice = oOpt2.Contract.StrikePrice Then
            ' Short stock, long call and short put at one strike: the strike's excess over the
            ' stock price, floored at 0, added once.
            Dim dIntrinsicValue As Double
            dIntrinsicValue = Math.Max(oOpt2.Contract.StrikePrice - oPos.EntryPrice, 0)
            'Margin = 50% * value of underlying + intrinsic value of option premiums
            dMargin = (0.5 * -oPos.Quantity * oPos.EntryPrice) + dIntrinsicValue + (oOpt1.Quantity * oOpt1.EntryPrice) + (oOpt2.Quantity * oOpt2.EntryPrice)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Handles four option legs with one expiration, one underlying and one absolute quantity.
    ''' </summary>
    Private Shared Function MarginEx4(ByVal colPositions As List(Of CPositionInfo), _
                                      ByVal fStockLeverage As Single, _
                                      ByRef dMargin As Double) As Boolean
        ' Recognizes four option legs in one of several box or butterfly layouts; anything else
        ' returns False. Legs are sorted by sign in list order, not by type: the first long goes
        ' to oCallBought and the second to oPutBought, the first short to oCallSold and the second
        ' to oPutSold.
        dMargin = 0
        'Box
        If colPositions(0).SymbolType <> enuSymbolType.enuSymbolTypeOption OrElse _
            colPositions(1).SymbolType <> enuSymbolType.enuSymbolTypeOption OrElse _
            colPositions(2).SymbolType <> enuSymbolType.enuSymbolTypeOption OrElse _
            colPositions(3).SymbolType <> enuSymbolType.enuSymbolTypeOption Then
            Return False
        End If
        ' All four legs must share one expiration.
        If colPositions(0).Contract.ExpirationDate <> colPositions(1).Contract.ExpirationDate OrElse _
            colPositions(0).Contract.ExpirationDate <> colPositions(2).Contract.ExpirationDate OrElse _
            colPositions(0).Contract.ExpirationDate <> colPositions(3).Contract.ExpirationDate Then
            Return False
        End If

        If colPositions(0).Contract.UnderlyingSymbol <> colPositions(1).Contract.UnderlyingSymbol OrElse _
            colPositions(0).Contract.UnderlyingSymbol <> colPositions(2).Contract.UnderlyingSymbol OrElse _
            colPositions(0).Contract.UnderlyingSymbol <> colPositions(3).Contract.UnderlyingSymbol Then
            Return False
        End If

        If Math.Abs(colPositions(0).Quantity) <> Math.Abs(colPositions(1).Quantity) OrElse _
            Math.Abs(colPositions(0).Quantity) <> Math.Abs(colPositions(2).Quantity) OrElse _
            Math.Abs(colPositions(0).Quantity) <> Math.Abs(colPositions(3).Quantity) Then
            Return False
        End If

        ' These four buckets are filled by quantity sign and list position only; the names do not
        ' guarantee call or put type.
        Dim oCallBought As CPositionInfo = Nothing
        Dim oCallSold As CPositionInfo = Nothing
        Dim oPutBought As CPositionInfo = Nothing
        Dim oPutSold As CPositionInfo = Nothing
        ' A zero quantity fills no bucket, and a third leg of one sign overwrites the second-slot
        ' variable, so the Nothing check below requires two positive and two negative legs only in
        ' the case where each bucket was filled.
        For i As Integer = 0 To colPositions.Count - 1
            If colPositions(i).Quantity > 0 Then
                If oCallBought Is Nothing Then
                    oCallBought = colPositions(i)
                Else
                    oPutBought = colPositions(i)
                End If
            ElseIf colPositions(i).Quantity < 0 Then
                If oCallSold Is Nothing Then
                    oCallSold = colPositions(i)
                Else
                    oPutSold = colPositions(i)
                End If
            End If
        Next

        ' Rejects layouts lacking a leg in any of the four sign slots.
        If oCallBought Is Nothing OrElse _
            oPutBought Is Nothing OrElse _
            oCallSold Is Nothing OrElse _
            oPutSold Is Nothing Then
            Return False
        End If

        ' All four of one type with both short legs at one strike.
        If oCallBought.Contract.Call = oPutBought.Contract.Call AndAlso _
            oCallBought.Contract.Call = oCallSold.Contract.Call AndAlso _
            oCallBought.Contract.Call = oPutSold.Contract.Call AndAlso _
            oCallSold.Contract.StrikePrice = oPutSold.Contract.StrikePrice Then
            If (oCallBought.Contract.StrikePrice > oCallSold.Contract.StrikePrice AndAlso _
                oPutBought.Contract.StrikePrice < oCallSold.Contract.StrikePrice) OrElse _
                (oCallBought.Contract.StrikePrice < oCallSold.Contract.StrikePrice AndAlso _
                oPutBought.Contract.StrikePrice > oCallSold.Contract.StrikePrice) Then
                ' Long strikes must sit the same distance on either side of the shared short
                ' strike. Example: longs at 95 and 105 with both shorts at 100 give 100 - 95 = 105
                ' - 100.
                If oCallSold.Contract.StrikePrice - oCallBought.Contract.StrikePrice = oPutBought.Contract.StrikePrice - oCallSold.Contract.StrikePrice Then
                    ' Margin is the net premium, with short legs credited.
                    dMargin = (oCallBought.Quantity * oCallBought.EntryPrice) + (oPutBought.Quantity * oPutBought.EntryPrice) + (oCallSold.Quantity * oCallSold.EntryPrice) + (oPutSold.Quantity * oPutSold.EntryPrice)
                    Return True
                End If
            End If
        End If

        ' All four of one type with both long legs at one strike.
        If oCallBought.Contract.Call = oPutBought.Contract.Call AndAlso _
            oCallBought.Contract.Call = oCallSold.Contract.Call AndAlso _
            oCallBought.Contract.Call = oPutSold.Contract.Call AndAlso _
            oCallBought.Contract.StrikePrice = oPutBought.Contract.StrikePrice Then
            If (oCallSold.Contract.StrikePrice > oCallBought.Contract.StrikePrice AndAlso _
                oPutSold.Contract.StrikePrice < oCallBought.Contract.StrikePrice) OrElse _
                (oCallSold.Contract.StrikePrice < oCallBought.Contract.StrikePrice AndAlso _
                oPutSold.Contract.StrikePrice > oCallBought.Contract.StrikePrice) Then
                ' Short strikes must sit the same distance on either side of the shared long
                ' strike, for example shorts at 95 and 105 around longs at 100.
                If oCallBought.Contract.StrikePrice - oCallSold.Contract.StrikePrice = oPutSold.Contract.StrikePrice - oCallBought.Contract.StrikePrice Then
                    ' Strike distance (5 in that example) plus the net premium; the distance is
                    ' not multiplied by quantity.
                    dMargin = Math.Abs(oCallBought.Contract.StrikePrice - oCallSold.Contract.StrikePrice) + _
                        (oCallBought.Quantity * oCallBought.EntryPrice) + (oPutBought.Quantity * oPutBought.EntryPrice) + (oCallSold.Quantity * oCallSold.EntryPrice) + (oPutSold.Quantity * oPutSold.EntryPrice)
                    Return True
                End If
            End If
        End If

        ' Legs are now re-sorted by their Call flags. Two longs of one type leave a slot Nothing,
        ' which the check below rejects.
        Dim oOptionCallBought As CPositionInfo
        Dim oOptionCallSold As CPositionInfo
        Dim oOptionPutBought As CPositionInfo
        Dim oOptionPutSold As CPositionInfo

        If oCallBought.Contract.Call Then
            oOptionCallBought = oCallBought
        Else
            oOptionPutBought = oCallBought
        End If
        If oPutBought.Contract.Call Then
            oOptionCallBought = oPutBought
        Else
            oOptionPutBought = oPutBought
        End If
        If oCallSold.Contract.Call Then
            oOptionCallSold = oCallSold
        Else
            oOptionPutSold = oCallSold
        End If
        If oPutSold.Contract.Call Then
            oOptionCallSold = oPutSold
        Else
            oOptionPutSold = oPutSold
        End If

        If Not oOptionCallBought Is Nothing AndAlso Not oOptionPutBought Is Nothing AndAlso Not oOptionCallSold Is Nothing AndAlso Not oOptionPutSold Is Nothing Then
            ' Requires the long call's strike to equal the short put's and the long put's to equal
            ' the short call's. A long call below the short call is charged the net premium; above
            ' it, the larger of 1.02 times the net premium and the strike width times the long
            ' call quantity. Any other layout, including unequal pairings, falls to the last
            ' branch: long call quantity times long call plus long put strikes minus both short
            ' strikes. Example: 100, 110, 105 and 95 with quantity 100 give 1000.
            If oOptionCallBought.Contract.StrikePrice = oOptionPutSold.Contract.StrikePrice AndAlso _
                oOptionPutBought.Contract.StrikePrice = oOptionCallSold.Contract.StrikePrice AndAlso _
                oOptionCallBought.Contract.StrikePrice < oOptionCallSold.Contract.StrikePrice Then
                'Bull Box (Synthetic long stock), buy ITM call, sell ITM put
                dMargin = (oCallBought.Quantity * oCallBought.EntryPrice) + (oPutBought.Quantity * oPutBought.EntryPrice) + (oCallSold.Quantity * oCallSold.EntryPrice) + (oPutSold.Quantity * oPutSold.EntryPrice)
                Return True
            ElseIf oOptionCallBought.Contract.StrikePrice = oOptionPutSold.Contract.StrikePrice AndAlso _
                oOptionPutBought.Contract.StrikePrice = oOptionCallSold.Contract.StrikePrice AndAlso _
                oOptionCallBought.Contract.StrikePrice > oOptionCallSold.Contract.StrikePrice Then
                Dim dB1 As Double
                Dim dB2 As Double
                'Bear Box (Synthetic short stock), buy OTM call, sell OTM put
                'Margin = Max of 1.02 * (credit) or the intrinsic value of the put's sold.
                'The Margin Department may allow for a less restrictive requirement than the minimum of the credit plus 2% of the exercise price.
                dB1 = 1.02 * ((oCallBought.Quantity * oCallBought.EntryPrice) + (oPutBought.Quantity * oPutBought.EntryPrice) + (oCallSold.Quantity * oCallSold.EntryPrice) + (oPutSold.Quantity * oPutSold.EntryPrice))
                ' Example: long call and short put at 105, long put and short call at 100,
                ' quantity 100: 100 × 5 = 500.
                dB2 = oOptionCallBought.Quantity * (oOptionCallBought.Contract.StrikePrice - oOptionCallSold.Contract.StrikePrice)
                dMargin = Math.Max(dB1, dB2)
                Return True
            Else
                'Strong Buy Box Spread - higher margin
                dMargin = oOptionCallBought.Quantity * (oOptionCallBought.Contract.StrikePrice + oOptionPutBought.Contract.StrikePrice - oOptionCallSold.Contract.StrikePrice - oOptionPutSold.Contract.StrikePrice)
                Return True
            End If
        End If

        ' Reached when the call/put sort leaves a slot empty.
        Return False
    End Function

    ''' <summary>
    ''' Splits every position into lots of fMinQuantity carrying the original sign, with a smaller
    ''' final lot for any leftover. The caller's list is replaced only when the split yields at most
    ''' ten lots; otherwise it is left as it was.
    ''' </summary>
    Private Shared Sub FlattenPositions(ByRef colPositionsSrc As List(Of CPositionInfo), _
                                        ByVal fMinQuantity As Single)
        Dim oPositionInfo As CPositionInfo
        Dim fRemainingQuantity As Single
        Dim fOriginalQuantity As Single
        Dim oCol As New List(Of CPositionInfo)

        ' A zero or negative minimum would never shrink the remainder, so the loop below could not
        ' end; such input leaves the list unchanged.
        If fMinQuantity <= 0 Then
            Exit Sub
        End If

        ' Each lot is produced by Clone on the source position with only Quantity overwritten.
        For i As Integer = 0 To colPositionsSrc.Count - 1
            fOriginalQuantity = colPositionsSrc(i).Quantity
            fRemainingQuantity = Math.Abs(colPositionsSrc(i).Quantity)
            ' Stops once the remainder falls below 5% of the lot size, so small leftovers are
            ' dropped.
            Do Until fRemainingQuantity < fMinQuantity * 0.05
                oPositionInfo = colPositionsSrc(i).Clone
                ' A remainder above 95% of the lot size becomes a full lot. Example: lot 100 and
                ' quantity -250 give -100, -100 and -50. Quantity 196 gives 100 and then 100,
                ' because 96 is above 95, leaving -4, which ends the loop.
                oPositionInfo.Quantity = TIIf(fRemainingQuantity > fMinQuantity * 0.95, _
                                             TIIf(fOriginalQuantity > 0, fMinQuantity, -fMinQuantity), _
                                             TIIf(fOriginalQuantity > 0, fRemainingQuantity, -fRemainingQuantity))
                oCol.Add(oPositionInfo)
                fRemainingQuantity -= fMinQuantity
            Loop
        Next

        ' More than ten lots leaves colPositionsSrc untouched, so Margin keeps working on the
        ' unsplit positions.
        If oCol.Count <= 10 Then
            colPositionsSrc = oCol
        End If
    End Sub

    ''' <summary>
    ''' Compute the value of a given vector of positions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PositionValueAtEntry(ByVal colPositions As List(Of CPositionInfo)) As Double
        Dim sErrorDescription As String = String.Empty
        Dim dAmount As Double

        Try
            ' Nothing yields 0; an empty list also sums to 0.
            If colPositions Is Nothing Then
                Return 0
            End If

            ' Quantity times entry price, so short positions reduce the total.
            For i As Integer = 0 To colPositions.Count - 1
                With colPositions(i)
                    dAmount = dAmount + (.Quantity * .EntryPrice)
                End With
            Next
            Return dAmount

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Compute the value of a given vector of positions. Use bid/ask based price whenever appropriate but not level one data.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PositionValueAtBidAsk(ByVal colPositions As List(Of CPositionInfo), ByVal nDPRec As Integer, _
                                                 ByVal dDate As Date, ByVal fPriceUnderlier As Single) As Double
        ' Receives native exception details for logging.
        Dim sErrorDescription As String = String.Empty
        Dim dAmount As Double

        Try
            If colPositions Is Nothing Then
                Return 0
            End If

            ' Each position is priced from quotes where available, falling back to the last price
            ' and then to a model.
            For i As Integer = 0 To colPositions.Count - 1
                Dim dPrice As Single
                With colPositions(i)
                    ' Long positions are valued at the bid and short positions at the ask, the
                    ' side each would trade at to close.
                    If .Quantity > 0 Then dPrice = .Bid Else dPrice = .Ask
                    ' A zero quote falls back to the last trade price.
                    If dPrice = 0 Then dPrice = .Last
                    ' With neither a quote nor a last price, an option is priced by
                    ' CalculateOptionValue from the underlier price, its strike and expiration,
                    ' and the interest and IV at record nDPRec on dDate; any other position takes
                    ' the underlier price.
                    If dPrice = 0 Then
                        If .SymbolType = enuSymbolType.enuSymbolTypeOption Then
                            CalculateOptionValue(.Contract.Call, fPriceUnderlier, .Contract.StrikePrice, .Interest(nDPRec), .IV(nDPRec), dDate, .Contract.ExpirationDate, dPrice)
                        Else
                            dPrice = fPriceUnderlier
                        End If
                    End If
                    dAmount = dAmount + (.Quantity * dPrice)
                End With
            Next
            Return dAmount

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Compute the value of a given vector of positions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PositionValue(ByVal colPositions As List(Of CPositionInfo), _
                                         ByVal oDP As CNSDPBase, ByVal nRec As Integer) As Double
        ' Values positions at the bar nRec of oDP: options from the daily series, other positions
        ' from oDP's close. Non-options must carry oDP's own symbol.
        Dim sErrorDescription As String = String.Empty
        Dim dAmount As Double
        Dim oDateCurrent As Date
        Dim nRecDaily As Integer

        Try
            If colPositions Is Nothing Then
                Return 0
            End If

            ' In game or simulation mode the bar date is capped at OT_Now, so a later bar is
            ' valued as of OT_Now.
            oDateCurrent = oDP.Date(nRec)

            If goGlobals.Mode = enuMode.GAME_MODE OrElse goGlobals.Mode = enuMode.SIMULATION_MODE Then
                If oDateCurrent > goGlobals.OT_Now Then
                    oDateCurrent = goGlobals.OT_Now
                End If
            End If

            Dim oDPDaily As CNSDPBase
            ' The daily series is looked up by the capped date; its record index is what
            ' OptionLast reads.
            oDPDaily = oDP.GetDP(0, enuPeriodicity.enuPeriodDaily, 1)              'Take last confirmed daily bar
            nRecDaily = oDPDaily.FindRecordByDate(oDateCurrent)
            ' A negative bar index or a date missing from the daily series yields 0.
            If nRec < 0 OrElse nRecDaily < 0 Then
                Return 0
            End If

            For i As Integer = 0 To colPositions.Count - 1
                With colPositions(i)
                    ' Options use OptionLast on the daily series and record; everything else uses
                    ' oDP.Close at nRec.
                    If .SymbolType = enuSymbolType.enuSymbolTypeOption Then
                        dAmount = dAmount + (.Quantity * .OptionLast(oDPDaily, nRecDaily))
                    Else
                        If oDP.Symbol = colPositions(i).Symbol Then
                            dAmount = dAmount + (.Quantity * oDP.Close(nRec))
                        Else
                            ' A non-option on a symbol other than oDP's throws; the Catch logs it
                            ' only if the filter accepts it, in which case the function returns 0.
                            Throw New NotImplementedException("Positions not based on underlyer!")
                        End If
                    End If
                End With
            Next
            Return dAmount

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Compute the value of a given vector of positions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PositionValue(ByVal colPositions As List(Of CPositionInfo), _
                                         ByVal oDP As CNSDPBase, _
                                         ByVal dDate As Date, _
                                         ByVal dTargetDate As Date, _
                                         ByVal fPrice As Single) As Double
        ' Receives native exception details for logging.
        Dim sErrorDescription As String = String.Empty
        Dim dAmount As Double
        Dim fPriceT As Single

        Try
            If colPositions Is Nothing Then
                Return 0
            End If

            Dim oDPDaily As CNSDPBase
            Dim nRecDaily As Integer
            oDPDaily = oDP.GetDP(0, enuPeriodicity.enuPeriodDaily, 1)              'Take last confirmed daily bar
            ' The daily record for dDate supplies the interest and IV that every option below
            ' uses.
            nRecDaily = oDPDaily.FindRecordByDate(dDate)
            ' In game or simulation mode a dDate after OT_Now is replaced by OT_Now's record.
            If goGlobals.Mode = enuMode.GAME_MODE OrElse goGlobals.Mode = enuMode.SIMULATION_MODE Then
                If dDate > goGlobals.OT_Now Then
                    nRecDaily = oDPDaily.FindRecordByDate(goGlobals.OT_Now)
                End If
            End If
            ' No matching daily record yields 0.
            If nRecDaily < 0 Then
                Return 0
            End If

            For i As Integer = 0 To colPositions.Count - 1
                With colPositions(i)
                    ' Options are modelled at the underlier price fPrice as of dTargetDate; other
                    ' positions are valued at fPrice.
                    If .SymbolType = enuSymbolType.enuSymbolTypeOption Then
                        CalculateOptionValue(.Contract.Call, fPrice, .Contract.StrikePrice, .Interest(nRecDaily), .IV(nRecDaily), dTargetDate, .Contract.ExpirationDate, fPriceT)
                        dAmount = dAmount + (.Quantity * fPriceT)
                    Else
                        dAmount = dAmount + (.Quantity * fPrice)
                    End If
                End With
            Next
            Return dAmount

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Models the position set's value at fTargetPrice on dDate. Each option gets an implied
    ''' volatility from its quote, or the stored IV, scaled by fIVMultiplier according to how far
    ''' dDate lies toward dMultiplierDate. The result is net of commissions counted twice.
    ''' </summary>
    Public Shared Function PositionValueWithIV(ByVal colPositions As List(Of CPositionInfo), _
                                               ByVal nDPRec As Integer, _
                                               ByVal fIVMultiplier As Single, _
                                               ByVal dCurrentDate As Date, _
                                               ByVal dDate As Date, _
                                               ByVal dMultiplierDate As Date, _
                                               ByVal fPriceUnderlier As Single, _
                                               ByVal fTargetPrice As Single, _
                                               ByVal fCommissionsPerContract As Single) As Single
        Dim sErrorDescription As String = String.Empty
        Dim dIV As Double
        Dim dTimeSpan As TimeSpan
        Dim fPriceBid As Single
        Dim fPriceBidT As Single
        Dim fPriceAsk As Single
        Dim dRetSeed As Double
        Dim nImpliedBid As Integer
        Dim dtExpirationDate As Date
        Dim dLongestTimeSpan As Double
        Dim fPercent As Single
        Dim fOptionPrice As Single
        Dim fCommissions As Single
        Dim fTotal As Single


        Try
            ' Commissions are computed only for a nonzero per-contract rate; otherwise
            ' fCommissions stays 0.
            If fCommissionsPerContract <> 0 Then
                fCommissions = CalcOptionCommissions(colPositions, fCommissionsPerContract)
            End If

            'Get longest date
            Dim dLongestExpirationDate As Date = New Date(621356832000000000)
            For i As Integer = 0 To colPositions.Count - 1
                If colPositions(i).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                    If colPositions(i).Contract.ExpirationDate > dLongestExpirationDate OrElse _
                        dLongestExpirationDate = New Date(621356832000000000) Then
                        dLongestExpirationDate = colPositions(i).Contract.ExpirationDate
                    End If
                End If
            Next

            'Go thru positions
            For i As Integer = 0 To colPositions.Count - 1
                With colPositions(i)
                    ' Non-option legs are valued at the target price; options go through the
                    ' volatility path.
                    If .SymbolType = enuSymbolType.enuSymbolTypeOption Then
                        'No bid ask
                        If .Bid = 0 And .Ask = 0 Then
                            dIV = .IV(nDPRec)
                        Else
                            ' A long option is read at its bid and a short one at its ask; a
                            ' nonpositive price becomes 0.001 so the seed functions get a positive
                            ' price.
                            fPriceBid = IIf(.Quantity > 0, .Bid, .Ask)
                            If fPriceBid <= 0 Then
                                fPriceBid = 0.001
                            End If

                            dtExpirationDate = .Contract.ExpirationDate

                            dTimeSpan = dtExpirationDate.Subtract(dCurrentDate)
                            ' Time to expiry in years using whole days over a 360-day year.
                            ' Example: 90 days gives 0.25.
                            dLongestTimeSpan = dTimeSpan.Days / 360

                            If .Contract.Call Then
                                dRetSeed = SeedCall(fPriceBid, fPriceUnderlier, .Contract.StrikePrice, .Interest(nDPRec), dLongestTimeSpan)
                            Else
                                dRetSeed = SeedPut(fPriceBid, fPriceUnderlier, .Contract.StrikePrice, .Interest(nDPRec), dLongestTimeSpan)
                            End If


                            ' A NaN or infinite seed skips ImpliedVolatility and sets dIV to 0,
                            ' which makes the stored IV take over below.
                            If Double.IsNaN(dRetSeed) OrElse Double.IsInfinity(dRetSeed) Then
                                dIV = 0
                            Else
                                dIV = ImpliedVolatility(dRetSeed, .Contract.Call, fPriceBid, fPriceUnderlier, .Contract.StrikePrice, .Interest(nDPRec), dCurrentDate, .Contract.ExpirationDate, dLongestTimeSpan, fPriceBidT, fPriceAsk, nImpliedBid)
                            End If

                        End If

                        ' When the stored IV is used, fPercent is not recomputed and keeps the
                        ' value from an earlier option in the list, or 0 for the first.
                        If dIV = 0 Then
                            dIV = .IV(nDPRec)
                        Else
                            ' fPercent is the share of the span from dCurrentDate to
                            ' dMultiplierDate still left at dDate. Example: current day 0, dDate
                            ' day 10, multiplier date day 20 give 0.5; if either date is on or
                            ' after the multiplier date, it is 0.
                            If dCurrentDate < dMultiplierDate And dDate < dMultiplierDate Then
                                dTimeSpan = (dMultiplierDate - dDate)
                                fPercent = dTimeSpan.TotalSeconds / (dMultiplierDate - dCurrentDate).TotalSeconds
                            Else
                                fPercent = 0
                            End If
                        End If

                        ' IV is scaled by 1 + (1 - fPercent) × fIVMultiplier and rounded through
                        ' Single. Example: fPercent 0.5 and multiplier 0.2 give IV × 1.1; fPercent
                        ' 0 gives IV × 1.2; a multiplier of 0 leaves IV unchanged.
                        dIV = CSng(dIV * (1 + (1 - fPercent) * fIVMultiplier))
                        CalculateOptionValue(.Contract.Call, fTargetPrice, .Contract.StrikePrice, .Interest(nDPRec), dIV, dDate, .Contract.ExpirationDate, fOptionPrice)

                        ' Option value times signed quantity, so short legs subtract.
                        fTotal = fTotal + (.Quantity * fOptionPrice)
                    Else
                        fTotal = fTotal + (.Quantity * fTargetPrice)
                    End If
                End With
            Next

            ' Commissions are subtracted twice, once for each side of the trade.
            Return fTotal - fCommissions * 2

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Modelled value, with no IV multiplier and no commissions, minus the value at entry prices.
    ''' </summary>
    Public Shared Function ErrorAtEntry(ByVal colPositions As List(Of CPositionInfo), _
                                        ByVal nDPRec As Integer, _
                                        ByVal dCurrentDate As Date, _
                                        ByVal dDate As Date, _
                                        ByVal fPriceUnderlier As Single, _
                                        ByVal bHistorical As Boolean) As Single
        Dim sErrorDescription As String = String.Empty


        Try
            Dim fPositionValueWithIV As Single
            Dim fPositionValue As Single

            ' fIVMultiplier and the commission rate are both 0, so neither the volatility scaling
            ' nor commissions affect this value.
            fPositionValueWithIV = PositionValueWithIV(colPositions, nDPRec, 0, dCurrentDate, dDate, Nothing, fPriceUnderlier, 0, 0)
            fPositionValue = PositionValueAtEntry(colPositions)

            Return fPositionValueWithIV - fPositionValue

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Same modelled value as ErrorAtEntry, compared with the bid/ask valuation instead of entry
    ''' prices.
    ''' </summary>
    Public Shared Function ErrorCurrent(ByVal colPositions As List(Of CPositionInfo), _
                                        ByVal nDPRec As Integer, _
                                        ByVal dCurrentDate As Date, _
                                        ByVal dDate As Date, _
                                        ByVal fPriceUnderlier As Single, _
                                        ByVal bHistorical As Boolean) As Single
        Dim sErrorDescription As String = String.Empty


        Try
            Dim fPositionValueWithIV As Single
            Dim fPositionValue As Single

            fPositionValueWithIV = PositionValueWithIV(colPositions, nDPRec, 0, dCurrentDate, dDate, Nothing, fPriceUnderlier, 0, 0)
            ' Valued at bid or ask with the same fallbacks as PositionValueAtBidAsk, on dDate with
            ' the given underlier price.
            fPositionValue = PositionValueAtBidAsk(colPositions, nDPRec, dDate, fPriceUnderlier)

            Return fPositionValueWithIV - fPositionValue

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Sums ask minus bid times absolute quantity over every position in the list, option or not.
    ''' </summary>
    Public Shared Function CalcOptionBidAskSpread(ByVal colPositions As List(Of CPositionInfo)) As Single
        Dim sErrorDescription As String = String.Empty
        Dim fTotal As Single

        Try
            For i As Integer = 0 To colPositions.Count - 1
                fTotal += (colPositions(i).Ask - colPositions(i).Bid) * Math.Abs(colPositions(i).Quantity)
            Next
            Return fTotal

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts option contracts at 100 units each and multiplies by the per-contract rate.
    ''' </summary>
    Public Shared Function CalcOptionCommissions(ByVal colPositions As List(Of CPositionInfo), _
                                                 ByVal fCommissionPerContract As Single) As Single
        Dim sErrorDescription As String = String.Empty
        Dim nNumberOfContracts As Int32

        Try
            For i As Integer = 0 To colPositions.Count - 1
                If colPositions(i).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                    ' Each addition is rounded back into an Int32 with round-half-to-even.
                    ' Example: two options of 150 units give 0 + 1.5 = 2, then 2 + 1.5 = 4; a
                    ' single option of 50 units gives 0.5, which rounds to 0.
                    nNumberOfContracts += Math.Abs(colPositions(i).Quantity) / 100
                End If
            Next
            Return fCommissionPerContract * nNumberOfContracts

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Finds an underlier price between fMin and fMax at which PositionValueWithIV comes within
    ''' tolerance of fTargetValue. Returns True with the price in fPrice, or False if no match was
    ''' found.
    ''' </summary>
    Public Shared Function PositionValueToPriceBinSearch(ByVal colPositions As List(Of CPositionInfo), _
                                                         ByVal fTargetValue As Single, _
                                                         ByVal fIVMultiplier As Single, _
                                                         ByVal fCommissionPerContract As Single, _
                                                         ByVal fErrorAtEntry As Single, _
                                                         ByVal fBidAskSpread As Single, _
                                                         ByVal nDPRec As Integer, _
                                                         ByVal dTickSize As Double, _
                                                         ByVal dDate As Date, _
                                                         ByVal fMin As Single, _
                                                         ByVal fMax As Single, _
                                                         ByVal bHistorical As Boolean, _
                                                         ByVal dCurrentDate As Date, _
                                                         ByVal dMultiplierDate As Date, _
                                                         ByVal fPriceUnderlier As Single, _
                                                         ByRef fPrice As Single) As Boolean
        Dim sErrorDescription As String = String.Empty
        Dim fValue1 As Single
        Dim fValue2 As Single


        Try
            ' Both ends of the range are valued once here so BinSearch can compare them without
            ' recomputing.
            fValue1 = PositionValueWithIV(colPositions, nDPRec, fIVMultiplier, dCurrentDate, dDate, dMultiplierDate, fPriceUnderlier, fMin, fCommissionPerContract)
            fValue2 = PositionValueWithIV(colPositions, nDPRec, fIVMultiplier, dCurrentDate, dDate, dMultiplierDate, fPriceUnderlier, fMax, fCommissionPerContract)
            ' The search starts at depth 0; the tick size sets the narrowest interval it will
            ' accept.
            Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fMin, fValue1, fMax, fValue2, 0, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Recursive bisection on the underlier price. Each call values the midpoint and then keeps the
    ''' half that still brackets the target, or, when none does, the half indicated by the
    ''' zero-target and near-match rules.
    ''' </summary>
    Private Shared Function BinSearch(ByVal colPositions As List(Of CPositionInfo), _
                                      ByVal fTargetValue As Single, _
                                      ByVal fIVMultiplier As Single, _
                                      ByVal fCommissionPerContract As Single, _
                                      ByVal fErrorAtEntry As Single, _
                                      ByVal fBidAskSpread As Single, _
                                      ByVal nDPRec As Integer, _
                                      ByVal dTickSize As Double, _
                                      ByVal dDate As Date, _
                                      ByVal fPrice1 As Single, _
                                      ByVal fValue1 As Single, _
                                      ByVal fPrice2 As Single, _
                                      ByVal fValue2 As Single, _
                                      ByVal nDepth As Integer, _
                                      ByVal bHistorical As Boolean, _
                                      ByVal dCurrentDate As Date, _
                                      ByVal dMultiplierDate As Date, _
                                      ByVal fPriceUnderlier As Single, _
                                      ByRef fPrice As Single) As Boolean
        Dim fPriceMid As Single
        Dim fValueMid As Single


        fPriceMid = (fPrice2 + fPrice1) / 2
        fValueMid = PositionValueWithIV(colPositions, nDPRec, fIVMultiplier, dCurrentDate, dDate, dMultiplierDate, fPriceUnderlier, fPriceMid, fCommissionPerContract)
        ' Success when the midpoint value is within 0.01 of the target, when the interval is
        ' narrower than a tick after the first level, or when the target is 0 and the value is
        ' within half a tick of zero.
        If Math.Abs(fTargetValue - fValueMid) < 0.01 OrElse (Math.Abs(fPrice1 - fPrice2) < dTickSize AndAlso nDepth > 0) OrElse (fTargetValue = 0 AndAlso Math.Abs(fValueMid) < dTickSize / 2) Then
            fPrice = fPriceMid
            Return True
        ElseIf nDepth > 25 Then
            Return False
        Else
            ' Keeps the half whose ends lie on opposite sides of the target. Example: target 500
            ' with values 300 at 90, 450 at 100 and 700 at 110: the left half does not cross, the
            ' right one does, so the search continues on 100 to 110.
            If (fTargetValue > fValue1) <> (fTargetValue > fValueMid) Then
                Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fPrice1, fValue1, fPriceMid, fValueMid, nDepth + 1, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)
            ElseIf (fTargetValue > fValueMid) <> (fTargetValue > fValue2) Then
                Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fPriceMid, fValueMid, fPrice2, fValue2, nDepth + 1, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)
            ElseIf fTargetValue = 0 AndAlso fValue1 < fValue2 Then
                Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fPrice1, fValue1, fPriceMid, fValueMid, nDepth + 1, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)
            ElseIf fTargetValue = 0 AndAlso fValue2 < fValue1 Then
                Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fPriceMid, fValueMid, fPrice2, fValue2, nDepth + 1, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)
            ElseIf Math.Abs(fValueMid - fTargetValue) < 0.001 * Math.Abs(fValue1 - fTargetValue) Then
                Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fPrice1, fValue1, fPriceMid, fValueMid, nDepth + 1, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)
            ElseIf Math.Abs(fValueMid - fTargetValue) < 0.001 * Math.Abs(fValue2 - fTargetValue) Then
                Return BinSearch(colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, dTickSize, dDate, fPriceMid, fValueMid, fPrice2, fValue2, nDepth + 1, bHistorical, dCurrentDate, dMultiplierDate, fPriceUnderlier, fPrice)
            Else
                ' No bracket and no clear improvement ends the search without a price.
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Compute average entry price for a given position. If Lot or RT strategy, the SRPosition should be
    ''' the postion coming from the entry SR, not the position in the composite symbol.
    ''' </summary>
    ''' <param name="oPosition">Position we to compute an average entry price for.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AvgEntryPrice(ByVal oPosition As IPosition) As Double
        Dim sErrorDescription As String = String.Empty
        Dim dTotPrice As Double
        Dim trans As IPosition.TypePositionTransaction

        Try
            ' If oOffsetPosition <> "" or composite symbol, then there are no partial entries/exits 
            If oPosition.Transactions Is Nothing OrElse oPosition.NumTransactions < 2 Then
                ' With no transaction list or fewer than two transactions, the position's own
                ' entry price is returned.
                Return oPosition.EntryPrice
            End If

            ' Averages transaction prices without weighting by quantity. Example: transactions at
            ' 10, 12 and 14 give 12.
            For Each trans In oPosition.Transactions
                dTotPrice = dTotPrice + trans.dPrice
            Next
            ' Divides by NumTransactions rather than by the number of items enumerated, so both
            ' must agree for a true mean.
            AvgEntryPrice = dTotPrice / oPosition.NumTransactions

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorDescription)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)
        End Try
    End Function

End Class
