' Turns stop rules into exit bars, exit levels and finished order records for a strategy block.
' ApplyPureStops asks each configured stop for its exit and merges the answers. CalculateExit then
' adjusts those levels for gaps and stores them in a tPSTD record. TradeCalculate starts from such
' a record, lets generated exits, reversing signals and all-trade signals pull the exit earlier,
' rewrites the signal array between entry and exit, and returns the exit bar as the new entry
' record. CreateOrders turns each finished order into entry and exit trade plans, one pair of
' plans per leg for pair traders, with commissions and gross, net and annualised returns.
Imports System.Runtime.Serialization

Imports ZenveLor
Imports VelnoMex
Imports VTReportingEngine110

Partial Public Class CBlockStops : Inherits CStrategyBlockBase : Implements ISerializable, IDisposable

  '============================================================
  'INDICATOR MEMBERS
  '============================================================

    'Stop objects

    'Stop book

#Region " Interface Implementation - Create Order Strategies "

  ''' <summary>
  ''' Fills the trade plans and return figures of the first nNumOrders orders in aoOrders in place,
  ''' so aoOrders must already hold that many order objects with entry and exit records, prices and
  ''' dates set. Pair traders get four plans per order (leg 1 entry, leg 2 entry, leg 1 exit, leg 2
  ''' exit) and a combined return over both legs. Other data providers get two plans (entry, exit)
  ''' and take their returns straight from one profit calculation.
  ''' </summary>
  Private Function CreateOrders(ByVal oDP As CNSDPBase, ByVal tCommissions As TypeTradeCommissions, ByVal anTBO() As Integer, ByVal nNumBarsPerYear As Integer, _
                                ByVal anSig() As Integer, ByVal nNumOrders As Integer, ByRef aoOrders() As COrderStrategy) As Boolean

    Dim oOrderData As New COrderData()
    Dim oTradePlans As New CBlockTradePlans()

    Dim nHoldPeriod As Integer

    Dim nNumTrades As Integer = 0

    Dim fPAT1() As Single
    Dim fPAT1Net() As Single

    Dim dCommissions As Double

    Dim oOrder As COrderStrategy

    Dim oProfit1 As New modProfit.TypeProfit()
    Dim oProfit2 As New modProfit.TypeProfit()

    ReDim fPAT1(nNumOrders - 1)
    ReDim fPAT1Net(nNumOrders - 1)

    oTradePlans = New CBlockTradePlans()

    For nOrder As Int32 = 0 To (nNumOrders - 1)

      oOrder = aoOrders(nOrder)

      'Redim the trade plans according to # of symbols due to possible changes after calculations
      If (oDP.IsPairTrader) Then
        ReDim oOrder.aoOrderTradePlan(3)
      Else
        ReDim oOrder.aoOrderTradePlan(1)
      End If
      ' ReDim without Preserve discards any plans the order held, so every slot is filled with a
      ' fresh COrderTradePlan before it is used; slots 2 and 3 exist only for pairs.
      oOrder.aoOrderTradePlan(0) = New COrderTradePlan()
      oOrder.aoOrderTradePlan(1) = New COrderTradePlan()

      If (oDP.IsPairTrader) Then
        oOrder.aoOrderTradePlan(2) = New COrderTradePlan()
        oOrder.aoOrderTradePlan(3) = New COrderTradePlan()

        ' Each leg's profit data is calculated with the entry record and price as both ends, and
        ' the entry plans below read Margin, PriceFactor and ExchangeRate from that state. The
        ' exit plans read them only after the second calculation with the real exit.
        oDP.PairDP1.ProfitData.Calculate(oOrder.nEntryRec, oOrder.fEntryPairPrice1, oOrder.nEntryRec, oOrder.fEntryPairPrice1)
        oDP.PairDP1.ProfitData.SetCalculatedFields(oDP.PairDP1.ProfitData.Margin, oDP.PairDP1.ProfitData.ExchangeRate)
        oDP.PairDP2.ProfitData.Calculate(oOrder.nEntryRec, oOrder.fEntryPairPrice2, oOrder.nEntryRec, oOrder.fEntryPairPrice2)
        oDP.PairDP2.ProfitData.SetCalculatedFields(oDP.PairDP2.ProfitData.Margin, oDP.PairDP2.ProfitData.ExchangeRate)

        'trade plan for the entry transaction of pair 1
        With oOrder.aoOrderTradePlan(0)
          .sSymbol = oDP.PairDP1.Symbol
          .sCountry = oDP.PairDP1.Country
          .sExchange = oDP.PairDP1.Exchange
          .nSymbolType = oDP.PairDP1.SymbolType
          ' Leg 1 always trades one unit in the order's direction: +1 for a long order, -1 for a
          ' short one.
          .fQuantity = CType(IIf(oOrder.bLong, 1, -1), Single)
          ' TBO is read through a cast to COTDPBase, so the data provider passed in must be of
          ' that type or the cast throws.
          .nTBO = CType(oDP, COTDPBase).TBO(oOrder.nEntryRec)
          .dDate = oOrder.dEntryDate
          .fPrice = oOrder.fEntryPairPrice1
          .dMargin = oDP.PairDP1.ProfitData.Margin
          .dPriceFactor = oDP.PairDP1.ProfitData.PriceFactor
          .fExchangeRate = oDP.PairDP1.ProfitData.ExchangeRate
          .nStep = 0
          .nLegID = 0                                  'indicate pair or mtf leg
          .sCondition = modSignals.SigOrderTypeName(oOrder.nEntryExecution)
          'calculate trade commissions
          .fCommissions = modProfit.CalcTradePlanCommissions(tCommissions, oDP.PairDP1.ProfitData, .fPrice, .fQuantity, True)
        End With

        'trade plan for the entry transaction of pair 2
        With oOrder.aoOrderTradePlan(1)
          .sSymbol = oDP.PairDP2.Symbol
          .sCountry = oDP.PairDP2.Country
          .sExchange = oDP.PairDP2.Exchange
          .nSymbolType = oDP.PairDP2.SymbolType
          ' Leg 2 takes the side opposite to leg 1, sized by the absolute pair weight at the
          ' signal entry bar and rounded to two places. For a long order with a weight of -0.756
          ' at that bar, the quantity is -1 * 0.756, rounded to -0.76.
          .fQuantity = Math.Round(CType(IIf(oOrder.bLong, -1, 1), Single) * Math.Abs(oDP.PairWeight2(oOrder.nSigEntryRec)), 2)
          .nTBO = CType(oDP, COTDPBase).TBO(oOrder.nEntryRec)
          .dDate = oOrder.dEntryDate
          .fPrice = oOrder.fEntryPairPrice2
          .dMargin = oDP.PairDP2.ProfitData.Margin
          .dPriceFactor = oDP.PairDP2.ProfitData.PriceFactor
          .fExchangeRate = oDP.PairDP2.ProfitData.ExchangeRate
          .nStep = 0
          .nLegID = 1                                  'indicate pair or mtf leg
          .sCondition = modSignals.SigOrderTypeName(oOrder.nEntryExecution)
          'calculate trade commissions
          .fCommissions = modProfit.CalcTradePlanCommissions(tCommissions, oDP.PairDP2.ProfitData, .fPrice, .fQuantity, True)
        End With

        ' The calculation is repeated with the real exit record and prices, so the exit plans
        ' carry exit-time margin, price factor and exchange rate.
        oDP.PairDP1.ProfitData.Calculate(oOrder.nEntryRec, oOrder.fEntryPairPrice1, oOrder.nExitRec, oOrder.fExitPairPrice1)
        oDP.PairDP1.ProfitData.SetCalculatedFields(oDP.PairDP1.ProfitData.Margin, oDP.PairDP1.ProfitData.ExchangeRate)
        oDP.PairDP2.ProfitData.Calculate(oOrder.nEntryRec, oOrder.fEntryPairPrice2, oOrder.nExitRec, oOrder.fExitPairPrice2)
        oDP.PairDP2.ProfitData.SetCalculatedFields(oDP.PairDP2.ProfitData.Margin, oDP.PairDP2.ProfitData.ExchangeRate)

        'trade plan for the exit transaction of pair 1
        With oOrder.aoOrderTradePlan(2)
          .sSymbol = oDP.PairDP1.Symbol
          .sCountry = oDP.PairDP1.Country
          .sExchange = oDP.PairDP1.Exchange
          .nSymbolType = oDP.PairDP1.SymbolType
          ' The exit quantity negates the entry quantity, so each leg is flat once the order
          ' closes.
          .fQuantity = (-1 * oOrder.aoOrderTradePlan(0).fQuantity)
          .nTBO = CType(oDP, COTDPBase).TBO(oOrder.nExitRec)
          .dDate = oOrder.dExitDate
          .fPrice = oOrder.fExitPairPrice1
          .dMargin = oDP.PairDP1.ProfitData.Margin
          .dPriceFactor = oDP.PairDP1.ProfitData.PriceFactor
          .fExchangeRate = oDP.PairDP1.ProfitData.ExchangeRate
          .nStep = 1
          .nLegID = 0                                  'indicate pair or mtf leg

          ' An exit whose flags carry the end-of-data or generated-exit bit is labelled "In
          ' Trade". Any other exit takes its label from the signal at the signal exit bar. The
          ' same rule is used for leg 2 and for single-symbol orders.
          If (oOrder.nExitExecution And enuStops.enuStopEndOfData) = enuStops.enuStopEndOfData Or _
             (oOrder.nExitExecution And enuStops.enuStopGENERATED) = enuStops.enuStopGENERATED Then
            .sCondition = "In Trade"
          Else
            .sCondition = modSignals.SigExitName(anSig(oOrder.nSigExitRec))
          End If

          'calculate trade commissions
          .fCommissions = modProfit.CalcTradePlanCommissions(tCommissions, oDP.PairDP1.ProfitData, .fPrice, .fQuantity, False)
        End With

        'trade plan for the exit transaction of pair 2
        With oOrder.aoOrderTradePlan(3)
          .sSymbol = oDP.PairDP2.Symbol
          .sCountry = oDP.PairDP2.Country
          .sExchange = oDP.PairDP2.Exchange
          .nSymbolType = oDP.PairDP2.SymbolType
          .fQuantity = (-1 * oOrder.aoOrderTradePlan(1).fQuantity)
          .nTBO = CType(oDP, COTDPBase).TBO(oOrder.nExitRec)
          .dDate = oOrder.dExitDate
          .fPrice = oOrder.fExitPairPrice2
          .dMargin = oDP.PairDP2.ProfitData.Margin
          .dPriceFactor = oDP.PairDP2.ProfitData.PriceFactor
          .fExchangeRate = oDP.PairDP2.ProfitData.ExchangeRate
          .nStep = 1
          .nLegID = 1                                  'indicate pair or mtf leg

          If (oOrder.nExitExecution And enuStops.enuStopEndOfData) = enuStops.enuStopEndOfData Or _
             (oOrder.nExitExecution And enuStops.enuStopGENERATED) = enuStops.enuStopGENERATED Then
            .sCondition = "In Trade"
          Else
            .sCondition = modSignals.SigExitName(anSig(oOrder.nSigExitRec))
          End If

          'calculate trade commissions
          .fCommissions = modProfit.CalcTradePlanCommissions(tCommissions, oDP.PairDP2.ProfitData, .fPrice, .fQuantity, False)
        End With

        'total profit % gross/net for each leg separately
        oProfit1.Calculate(anTBO, nNumBarsPerYear, oDP.PairDP1.ProfitData, (oOrder.aoOrderTradePlan(0).fCommissions + oOrder.aoOrderTradePlan(2).fCommissions), CType(IIf(oOrder.bLong, enuSigSign.enuLong, enuSigSign.enuShort), enuSigSign), _
                            oOrder.nEntryRec, oOrder.aoOrderTradePlan(0).fPrice, oOrder.nExitRec, oOrder.aoOrderTradePlan(2).fPrice)
        ' Each leg's commissions are its entry plus exit plan commissions. The second leg passes
        ' the opposite of the order's direction, the side its entry plan takes.
        oProfit2.Calculate(anTBO, nNumBarsPerYear, oDP.PairDP2.ProfitData, (oOrder.aoOrderTradePlan(1).fCommissions + oOrder.aoOrderTradePlan(3).fCommissions), CType(IIf(oOrder.bLong, enuSigSign.enuShort, enuSigSign.enuLong), enuSigSign), _
                            oOrder.nEntryRec, oOrder.aoOrderTradePlan(1).fPrice, oOrder.nExitRec, oOrder.aoOrderTradePlan(3).fPrice)

        'calculate capital invested during the order
        Dim dGross1 As Double
        Dim dGross2 As Double

        ' Capital per leg is the contract value (entry price times price factor) for futures, the
        ' margin when the leg uses margin, and the entry price otherwise. For example, a future at
        ' 50 with a factor of 20 ties up 1000.
        If (oDP.PairDP1.ProfitData.SymbolType = enuSymbolType.enuSymbolTypeFuture) Then
          dGross1 = (oOrder.aoOrderTradePlan(0).fPrice * oDP.PairDP1.ProfitData.PriceFactor)
        Else
          If (oDP.PairDP1.ProfitData.UseMargin = True) Then
            dGross1 = oDP.PairDP1.ProfitData.Margin
          Else
            dGross1 = oOrder.aoOrderTradePlan(0).fPrice
          End If
        End If
        If (oDP.PairDP2.ProfitData.SymbolType = enuSymbolType.enuSymbolTypeFuture) Then
          dGross2 = (oOrder.aoOrderTradePlan(1).fPrice * oDP.PairDP2.ProfitData.PriceFactor)
        Else
          If (oDP.PairDP2.ProfitData.UseMargin = True) Then
            dGross2 = oDP.PairDP2.ProfitData.Margin
          Else
            dGross2 = oOrder.aoOrderTradePlan(1).fPrice
          End If
        End If

        'return on investment for the whole order
        oOrder.fProfitPctGross = Math.Round(((oProfit1.fGross + oProfit2.fGross) / (dGross1 + dGross2)) * 100, 2)
        ' Both returns divide the summed leg profits by the summed capital. Gross profits of 30
        ' and -10 on capital of 800 and 200 give (20 / 1000) * 100 = 2.00 percent; the net figure
        ' uses the same capital.
        oOrder.fProfitPctNet = Math.Round(((oProfit1.fNet + oProfit2.fNet) / (dGross1 + dGross2)) * 100, 2)

        ' The holding period is counted in TBO units from entry to exit, and the net percentage is
        ' scaled to a year. A net 2 percent held for 10 units, with 250 units per year, gives an
        ' APR of (2 / 10) * 250 = 50.
        nHoldPeriod = anTBO(oOrder.nExitRec) - anTBO(oOrder.nEntryRec)
        oOrder.fAPR = (oOrder.fProfitPctNet / nHoldPeriod) * nNumBarsPerYear

        nNumTrades = nNumTrades + 1

      Else

        'trade plan for the entry transaction of pair 1
        With oOrder.aoOrderTradePlan(0)
          ' Single-symbol orders use the order's own entry and exit values and exchange rates
          ' instead of recalculated pair profit data.
          .sSymbol = oDP.Symbol
          .sCountry = oDP.Country
          .sExchange = oDP.Exchange
          .nSymbolType = oDP.SymbolType
          .fQuantity = CType(IIf(oOrder.bLong, 1, -1), Single)
          .nTBO = CType(oDP, COTDPBase).TBO(oOrder.nEntryRec)
          .dDate = oOrder.dEntryDate
          .fPrice = oOrder.fEntryValue
          ' SetCalculatedFields runs before Margin is read two lines later, so the entry plan's
          ' margin reflects the order's stored margin and entry exchange rate. The exit plan
          ' reuses that same margin.
          oDP.ProfitData.SetCalculatedFields(oOrder.fMargin, oOrder.fEntryExchangeRate)
          .fExchangeRate = oOrder.fEntryExchangeRate
          .dMargin = oDP.ProfitData.Margin
          .nStep = 0
          .sCondition = modSignals.SigOrderTypeName(oOrder.nEntryExecution)
          'calculate trade commissions
          .fCommissions = modProfit.CalcTradePlanCommissions(tCommissions, oDP.ProfitData, oOrder.fEntryValue, .fQuantity, True)
        End With

        'trade plan for the exit transaction of pair 1
        With oOrder.aoOrderTradePlan(1)
          .sSymbol = oDP.Symbol
          .sCountry = oDP.Country
          .sExchange = oDP.Exchange
          .nSymbolType = oDP.SymbolType
          .fQuantity = (-1 * oOrder.aoOrderTradePlan(0).fQuantity)
          .nTBO = CType(oDP, COTDPBase).TBO(oOrder.nExitRec)
          .dDate = oOrder.dExitDate
          .fPrice = oOrder.fExitValue
          .fExchangeRate = oOrder.fExitExchangeRate
          .nSymbolType = oDP.SymbolType
          .dMargin = oDP.ProfitData.Margin
          .nStep = 1

          If (oOrder.nExitExecution And enuStops.enuStopEndOfData) = enuStops.enuStopEndOfData Or _
             (oOrder.nExitExecution And enuStops.enuStopGENERATED) = enuStops.enuStopGENERATED Then
            .sCondition = "In Trade"
          Else
            .sCondition = modSignals.SigExitName(anSig(oOrder.nSigExitRec))
          End If

          'calculate trade commissions
          .fCommissions = modProfit.CalcTradePlanCommissions(tCommissions, oDP.ProfitData, oOrder.fExitValue, .fQuantity, False)
        End With

        'total commissions of entry and exit
        dCommissions = oOrder.aoOrderTradePlan(0).fCommissions + oOrder.aoOrderTradePlan(1).fCommissions

        ' One profit calculation covers the whole order, using the summed commissions of both
        ' plans and the order's direction as its sign. Its percentage and net APR figures are
        ' copied straight into the order.
        oProfit1.Calculate(anTBO, nNumBarsPerYear, oDP.ProfitData, dCommissions, CType(IIf(oOrder.bLong, enuSigSign.enuLong, enuSigSign.enuShort), enuSigSign), _
                            oOrder.nEntryRec, oOrder.fEntryValue, oOrder.nExitRec, oOrder.fExitValue)

        'return on investment for the whole order
        oOrder.fProfitPctGross = oProfit1.fPctGross
        oOrder.fProfitPctNet = oProfit1.fPctNet
        oOrder.fAPR = oProfit1.fAPRNet

      End If

    Next nOrder

  End Function

#End Region

  ''' <summary>
  ''' Settles one trade's exit and rewrites the signal array around it. It starts from the exit
  ''' stored in tExits, then lets up to three checks move the exit bar earlier. Each later check
  ''' scans only up to the bar the earlier checks left, so the earliest bar wins; on an equal bar,
  ''' the later check's code and label win. On return, nEntryRec equals the exit record and nState
  ''' says whether the exit bar also opens a new position.
  ''' </summary>
  Private Sub TradeCalculate(ByVal bLong As Boolean, ByVal bUseRepeatingSignals As Boolean, ByVal bAllTrades As Boolean, _
                             ByVal nExitExecution As CBlockStops.enumExitExecution, ByVal oDP As CNSDPBase, ByVal nEnd As Integer, _
                             ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef tExits As CBlockStops.tPSTD, ByRef fLossLevel As Single, ByRef sLossStop As String, ByRef fProfitLevel As Single, ByRef sProfitStop As String, ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByRef nState As CBlockStops.enuSignalState, _
                             ByRef asStops() As String, ByRef afStopLevels() As Single, ByRef abStopActive() As Boolean)

    'NOTES: Stops as signal generators have slippage in the calcultion
    'DATA: Stops List of stops set for the order

    Dim i As Integer
    Dim nCurSignal As Integer
    Dim fExit As Single

    'By default exit when another trade appears
    nCurSignal = tExits.sigExit
    ' With no signal-based exit, the trade ends on the bar and with the exit code chosen by the
    ' pure stops.
    nExitRec = tExits.nBarExit

    fLossLevel = tExits.fLossLevel
    sLossStop = tExits.sLossStop
    fProfitLevel = tExits.fProfitLevel
    sProfitStop = tExits.sProfitStop

    ' These assignments share the array objects held by tExits rather than copying them, so
    ' changes through the ByRef arrays are seen by both.
    asStops = tExits.asStops
    afStopLevels = tExits.afStopLevels
    abStopActive = tExits.abStopActive

    'Test for stops in the following order of significance
    '1. User generated exit signals
    If anExitSig IsNot Nothing AndAlso GeneratedStop(bLong, oDP, anExitSig, nEntryRec, nExitRec, nCurSignal, fExit) Then
      fLossLevel = fExit
      fProfitLevel = fExit
      sLossStop = "Generated Exit"
      sProfitStop = "Generated Exit"
    End If

    '2. Reverse signals
    If mbReversingSignals Then
      ' Reversing and all-trades exits report an exit price of 0, which sets both the loss and
      ' profit levels to zero.
      If ReversingSignalStop(bLong, oDP, anSig, nEntryRec, nExitRec, nCurSignal, fExit) Then
        fLossLevel = fExit
        fProfitLevel = fExit
        sLossStop = "Reversing Signals"
        sProfitStop = "Reversing Signals"
      End If
    End If

    '3. All trade signals
    If bAllTrades Then
      If AllTradesStop(bLong, oDP, anSig, nEntryRec, nExitRec, nCurSignal, fExit) Then
        fLossLevel = fExit
        fProfitLevel = fExit
        sLossStop = "All Trades"
        sProfitStop = "All Trades"
      End If
    End If

    'Force Repeating Signals
    For i = nEntryRec + 1 To nExitRec - 1

      ' Bars strictly between entry and exit are normalised. With repeating signals, a plain
      ' same-side entry becomes a reinforcing signal; with all trades it is kept. Anything else,
      ' including opposite-side signals and bars with combined flags, is cleared to none.
      If bLong Then
        If (bUseRepeatingSignals And (anSig(i) = enuSignals.enuSignalsLong)) Then
          anSig(i) = enuSignals.enuSignalsReinforcingLong
        ElseIf (bAllTrades And (anSig(i) = enuSignals.enuSignalsLong)) Then
          anSig(i) = enuSignals.enuSignalsLong
        Else
          anSig(i) = enuSignals.enuSignalsNone
        End If
      Else
        If (bUseRepeatingSignals And (anSig(i) = enuSignals.enuSignalsShort)) Then
          anSig(i) = enuSignals.enuSignalsReinforcingShort
        ElseIf (bAllTrades And (anSig(i) = enuSignals.enuSignalsShort)) Then
          anSig(i) = enuSignals.enuSignalsShort
        Else
          anSig(i) = enuSignals.enuSignalsNone
        End If
      End If
    Next i

    'Add exit signal to element
    Select Case nCurSignal

      ' A reversing exit also opens the opposite position on the exit bar, but only when three
      ' conditions hold. Exit execution must be neither stop-market nor market-on-open, the bar
      ' must hold exactly the opposite entry signal, and the entry settings must allow that side.
      ' Otherwise only the reversing flag is added and the state goes flat.
      Case CType(enuStops.enuStopReversing, Short)
        If nExitExecution <> CBlockStops.enumExitExecution.enuStopMarket And nExitExecution <> CBlockStops.enumExitExecution.enuMarketOnOpen Then
          If bLong And anSig(nExitRec) = enuSignals.enuSignalsShort And (mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuBoth Or mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuShorts) Then
            anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopReversing Or enuSignals.enuSignalsShort
            nState = enuSignalState.InShort
          ElseIf (Not bLong) And anSig(nExitRec) = enuSignals.enuSignalsLong And (mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuBoth Or mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuLongs) Then
            anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopReversing Or enuSignals.enuSignalsLong
            nState = enuSignalState.InLong
          Else
            anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopReversing
            nState = enuSignalState.None
          End If
        Else
          anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopReversing
          nState = enuSignalState.None
        End If

      ' The all-trades exit follows the same pattern, except that it re-enters on the same side
      ' when the exit bar holds exactly that side's signal.
      Case CType(enuStops.enuStopSystemDefined, Short)
        If nExitExecution <> enumExitExecution.enuStopMarket And nExitExecution <> enumExitExecution.enuMarketOnOpen Then
          If bLong And anSig(nExitRec) = enuSignals.enuSignalsLong And (mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuBoth Or mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuLongs) Then
            anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopSystemDefined Or enuSignals.enuSignalsLong
            nState = enuSignalState.InLong
          ElseIf (Not bLong) And anSig(nExitRec) = enuSignals.enuSignalsShort And (mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuBoth Or mtEntryExecution.mnEnterTrades = CBlockStops.enumEnterTrades.enuShorts) Then
            anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopSystemDefined Or enuSignals.enuSignalsShort
            nState = enuSignalState.InShort
          Else
            anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopSystemDefined
            nState = enuSignalState.None
          End If
        Else
          anSig(nExitRec) = anSig(nExitRec) Or enuStops.enuStopSystemDefined
          nState = enuSignalState.None
        End If

      Case enuSignals.enuSignalsExit

        ' The generated-exit flag is added only when the exit bar has no SIG_ENTER bits set.
        Dim nExitState As Integer = 0
        If (anSig(nExitRec) And modSignals.SIG_ENTER) = 0 Then
          nExitState = enuStops.enuStopGENERATED
        End If

        If bLong Then
          ' A plain same-side signal on the exit bar is turned into a reinforcing signal alongside
          ' the exit. In every branch, the opposite side's bit is then cleared.
          If anSig(nExitRec) = enuSignals.enuSignalsLong Then
            anSig(nExitRec) = anSig(nExitRec) Or enuSignals.enuSignalsReinforcingLong Or enuSignals.enuSignalsExit Or nExitState
          ElseIf (anSig(nExitRec) And modSignals.SIG_ENTER) = 0 Then
            anSig(nExitRec) = anSig(nExitRec) Or enuSignals.enuSignalsExit Or nExitState
          Else
            anSig(nExitRec) = anSig(nExitRec) Or enuSignals.enuSignalsExit
          End If
          ' Always calculated on close
          anSig(nExitRec) = anSig(nExitRec) And Not CType(enuSignals.enuSignalsShort, Integer)
        Else
          If anSig(nExitRec) = enuSignals.enuSignalsShort Then
            anSig(nExitRec) = anSig(nExitRec) Or enuSignals.enuSignalsReinforcingShort Or enuSignals.enuSignalsExit Or nExitState
          Else
            anSig(nExitRec) = anSig(nExitRec) Or enuSignals.enuSignalsExit Or nExitState
          End If
          ' Always calculated on close
          anSig(nExitRec) = anSig(nExitRec) And Not CType(enuSignals.enuSignalsLong, Integer)
        End If

      ' Any other code, such as the exit code reported by a pure stop, is merged into the exit
      ' bar's flags by OR, and the trade ends flat.
      Case Else
        'For pure stops like max bars in trade, add the actual exit value here
        anSig(nExitRec) = anSig(nExitRec) Or nCurSignal
        nState = enuSignalState.None

    End Select

    ' The exit bar is handed back through the ByRef entry record.
    nEntryRec = nExitRec

  End Sub

#Region "Stop book - find stop"

  ''' <summary>
  ''' Scans from the entry bar itself up to the current exit bar for the first bar whose long and
  ''' short bits, taken together, equal the opposite side alone; a bar with both bits set does not
  ''' match. On a hit it shortens nExitBar, sets the reversing code and returns True. Without a hit,
  ''' the ByRef values are left untouched.
  ''' </summary>
  Private Function ReversingSignalStop(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByRef anSig() As Integer, _
                                        ByVal nEntryRec As Integer, ByRef nExitBar As Integer, ByRef nSigExit As Integer, ByRef fPrcExit As Single) As Boolean

    Dim nCurRec As Integer
    Dim nSignalState As Integer

    If (bLong) Then
      nSignalState = enuSignals.enuSignalsShort
    Else
      nSignalState = enuSignals.enuSignalsLong
    End If

    For nCurRec = nEntryRec To nExitBar
      ' Test for reversing signal on next bar
      If (anSig(nCurRec) And (enuSignals.enuSignalsLong Or enuSignals.enuSignalsShort)) = nSignalState Then
        nSigExit = enuStops.enuStopReversing
        nExitBar = nCurRec
        fPrcExit = 0
        Return True
      End If
    Next nCurRec

    Return False

  End Function

  ''' <summary>
  ''' Runs the same scan as ReversingSignalStop but for the entry's own side, starting one bar after
  ''' entry so the entry signal itself is never taken as the exit. A hit is marked system-defined.
  ''' </summary>
  Private Function AllTradesStop(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByRef anSig() As Integer, _
                                        ByVal nEntryRec As Integer, ByRef nExitBar As Integer, ByRef nSigExit As Integer, ByRef fPrcExit As Single) As Boolean

    Dim nCurRec As Integer
    Dim nSignalState As Integer

    If (bLong) Then
      nSignalState = enuSignals.enuSignalsLong
    Else
      nSignalState = enuSignals.enuSignalsShort
    End If

    For nCurRec = nEntryRec + 1 To nExitBar
      ' Test for signal the same as entry signal
      If (anSig(nCurRec) And (enuSignals.enuSignalsLong Or enuSignals.enuSignalsShort)) = nSignalState Then
        nSigExit = enuStops.enuStopSystemDefined
        nExitBar = nCurRec
        fPrcExit = 0
        Return True
      End If
    Next nCurRec

    Return False

  End Function

  ''' <summary>
  ''' Looks from the bar after entry for the first bar carrying any bit of the side's order-exit
  ''' mask. Because the test is a non-zero AND, a bar that carries other flags as well still
  ''' matches.
  ''' </summary>
  Private Function GeneratedStop(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByRef anSig() As Integer, _
                                        ByVal nEntryRec As Integer, ByRef nExitBar As Integer, ByRef nSigExit As Integer, ByRef fPrcExit As Single) As Boolean

    Dim nCurRec As Integer
    Dim nSignalState As Integer

    If (bLong) Then
      nSignalState = modSignals.SIG_ORDER_EXIT_LONG
    Else
      nSignalState = modSignals.SIG_ORDER_EXIT_SHORT
    End If

    For nCurRec = nEntryRec + 1 To nExitBar
      ' Test for a generated exit signal
      If (anSig(nCurRec) And nSignalState) <> 0 Then
        ' Generated exits are closed at the close of the bar
        nSigExit = enuStops.enuStopGENERATED
        nExitBar = nCurRec
        fPrcExit = oDP.Close(nExitBar)
        Return True
      End If
    Next nCurRec

    Return False

  End Function

  ''' <summary>
  ''' Runs the pure stops for one trade and stores the outcome in tPSTD. The entry price is the
  ''' close of the entry bar, the exit bar and code come from ApplyPureStops, and the loss and
  ''' profit levels are adjusted for gaps at the exit bar's open. The long and short branches differ
  ''' only in the direction of those gap comparisons. The signal entry and exit bars are set equal
  ''' to the trade bars, and nRec is reset to 0.
  ''' </summary>
  Private Sub CalculateExit(ByVal nCache As Integer, ByRef tPSTD As CBlockStops.tPSTD, ByVal oDP As CNSDPBase, _
                                        ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal nEndRec As Integer, ByVal fEntryValue As Single, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)

    Dim abStopActive() As Boolean
    Dim afStopLevels() As Single
    Dim asStops() As String

    Dim fLossLevel As Single
    Dim fProfitLevel As Single
    Dim nExitRec As Integer

    Dim nSigExit As enuStops

    Dim sLossStop As String
    Dim sProfitStop As String

    ApplyPureStops((mcolStops), oDP, bLong, nEntryRec, nEndRec, anLongAdvisor, anShortAdvisor, _
                    nSigExit, nExitRec, fLossLevel, sLossStop, _
                    fProfitLevel, sProfitStop, fEntryValue, asStops, afStopLevels, abStopActive)

    If bLong Then

      'Long position was opened on Entry Signal
      tPSTD.fPrcEntry = oDP.Close(nEntryRec)

      'Add pure stops
      If fLossLevel <= 0 Then
        ' A level of zero or below means no price stop set it. For the N-bar exit the trade closes
        ' at the exit bar's close; otherwise the level stays 0.
        If nSigExit = enuStops.enuStopNBar Then
          tPSTD.fLossLevel = oDP.Close(nExitRec)
        Else
          tPSTD.fLossLevel = 0
        End If
      ElseIf fLossLevel > oDP.Open(nExitRec) Then       'long: exit on the next day if we never exceeded the stop level
        ' A long loss stop above the exit bar's open means the price gapped through it, so the
        ' fill is the open: a stop at 95 with an open of 92 fills at 92.
        tPSTD.fLossLevel = oDP.Open(nExitRec)
      Else
        tPSTD.fLossLevel = fLossLevel
      End If

      tPSTD.sLossStop = sLossStop

      If fProfitLevel <= 0 Then
        If nSigExit = enuStops.enuStopNBar Then
          tPSTD.fProfitLevel = oDP.Close(nExitRec)
        Else
          tPSTD.fProfitLevel = 0
        End If
      ElseIf fProfitLevel < oDP.Open(nExitRec) Then       'gap up
        ' A long profit target below the open fills at the better open price: a target at 110 with
        ' an open of 113 gives 113.
        tPSTD.fProfitLevel = oDP.Open(nExitRec)
      Else
        tPSTD.fProfitLevel = fProfitLevel
      End If

      tPSTD.sProfitStop = sProfitStop

      tPSTD.nBarEntry = nEntryRec
      tPSTD.nBarExit = nExitRec

      tPSTD.nBarSigEntry = nEntryRec
      tPSTD.nBarSigExit = nExitRec
      tPSTD.sigExit = nSigExit
      tPSTD.nRec = 0
      tPSTD.asStops = asStops
      tPSTD.afStopLevels = afStopLevels
      tPSTD.abStopActive = abStopActive

    Else
      'Short position was opened on Entry Signal
      tPSTD.fPrcEntry = oDP.Close(nEntryRec)

      'Add pure stops
      If fLossLevel <= 0 Then
        If nSigExit = enuStops.enuStopNBar Then
          tPSTD.fLossLevel = oDP.Close(nExitRec)
        Else
          tPSTD.fLossLevel = 0
        End If
      ElseIf fLossLevel < oDP.Open(nExitRec) Then       'short: exit on the next day if we never exceeded the stop level
        ' For a short, a loss stop below the open means the price gapped up through it: a stop at
        ' 105 with an open of 108 fills at 108.
        tPSTD.fLossLevel = oDP.Open(nExitRec)
      Else
        tPSTD.fLossLevel = fLossLevel
      End If

      tPSTD.sLossStop = sLossStop

      If fProfitLevel <= 0 Then
        If nSigExit = enuStops.enuStopNBar Then
          tPSTD.fProfitLevel = oDP.Close(nExitRec)
        Else
          tPSTD.fProfitLevel = 0
        End If
      ElseIf fProfitLevel > oDP.Open(nExitRec) Then       'gap down
        ' A short profit target above the open fills at the lower open price.
        tPSTD.fProfitLevel = oDP.Open(nExitRec)
      Else
        tPSTD.fProfitLevel = fProfitLevel
      End If

      tPSTD.sProfitStop = sProfitStop

      tPSTD.nBarEntry = nEntryRec
      tPSTD.nBarExit = nExitRec

      tPSTD.nBarSigEntry = nEntryRec
      tPSTD.nBarSigExit = nExitRec
      tPSTD.sigExit = nSigExit
      tPSTD.nRec = 0
      tPSTD.asStops = asStops
      tPSTD.afStopLevels = afStopLevels
      tPSTD.abStopActive = abStopActive

    End If

  End Sub

  ''' <summary>
  ''' Asks every stop in oColStops, in the list's sorted order, for its exit and merges the answers
  ''' into one exit bar, exit code and loss or profit level. The defaults are nEndRec, the N-bar
  ''' code and zero levels, so with no stops, or none firing, the trade runs to nEndRec. The three
  ''' display arrays get one entry per stop whether or not it fired.
  ''' </summary>
  Private Sub ApplyPureStops(ByVal oColStops As Collections.SortedList, ByVal oDP As CNSDPBase, _
                                        ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal nEndRec As Integer, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef nSigExit As enuStops, ByRef nExitRec As Integer, ByRef fLossLevel As Single, ByRef sLossStop As String, _
                                        ByRef fProfitLevel As Single, ByRef sProfitStop As String, ByVal fEntryValue As Single, ByRef asStops() As String, ByRef afStopLevels() As Single, _
                                        ByRef abStopActive() As Boolean)

    Dim oStopInfo As CBlockStops.TypeStopInfo
    Dim nRec As Integer

    Dim tStopExitInfo As INSStops.TypeExitInfo
    Dim nStops As Integer
    Dim oStop As CStopBase
    Dim bExitAtClose As Boolean

    'Exit 
    fLossLevel = 0.0#
    fProfitLevel = 0.0#
    sLossStop = ""
    sProfitStop = ""
    nExitRec = nEndRec
    nRec = nExitRec

    tStopExitInfo.nExitBar = nExitRec
    nSigExit = enuStops.enuStopNBar
    ' Only the market-on-close-through-stop execution asks the stops to exit at the close.
    bExitAtClose = (mtExitExecution.mnExecution = enumExitExecution.enuMarketOnCloseThruStop)

    ' With an empty collection, the arrays are redimensioned with an upper bound of -1, which
    ' gives zero-length arrays.
    ReDim asStops(oColStops.Count - 1)
    ReDim afStopLevels(oColStops.Count - 1)
    ReDim abStopActive(oColStops.Count - 1)

    For nStops = 0 To oColStops.Count - 1

      oStopInfo = CType(oColStops.GetByIndex(nStops), CBlockStops.TypeStopInfo)
      ' These result fields are cleared before each stop, so a stop that leaves them alone cannot
      ' carry over the previous stop's levels, flag or code.
      tStopExitInfo.bActive = False
      tStopExitInfo.fNextLossLevel = 0
      tStopExitInfo.fNextProfitLevel = 0
      tStopExitInfo.fCurrentLossLevel = 0
      tStopExitInfo.fCurrentProfitLevel = 0
      tStopExitInfo.nSigExit = 0

      oStop = oStopInfo.oStop
      oStop.CalculateExit(bLong, oDP, goIndiLib, nEntryRec, fEntryValue, bExitAtClose, anLongAdvisor, anShortAdvisor, tStopExitInfo)

      asStops(nStops) = oStop.Name
      ' The displayed level is the larger of the stop's next loss level and next profit level.
      afStopLevels(nStops) = Math.Max(tStopExitInfo.fNextLossLevel, tStopExitInfo.fNextProfitLevel)
      abStopActive(nStops) = tStopExitInfo.bActive

      ' A stop with an exit code of zero did not fire and only contributes to the display arrays.
      If tStopExitInfo.nSigExit <> 0 Then

        ' A strictly earlier exit bar replaces everything chosen so far and keeps only one level.
        ' That is the loss level when the stop reports a positive loss level or no positive profit
        ' level, and the profit level otherwise; the other level and name are cleared.
        If tStopExitInfo.nExitBar < nRec Then
          nRec = tStopExitInfo.nExitBar
          nSigExit = CType(tStopExitInfo.nSigExit, enuStops)
          If tStopExitInfo.fCurrentLossLevel > 0 Or (tStopExitInfo.fCurrentProfitLevel <= 0) Then
            fLossLevel = tStopExitInfo.fCurrentLossLevel
            sLossStop = oStopInfo.oStop.Name
            fProfitLevel = 0
            sProfitStop = ""
          Else
            fProfitLevel = tStopExitInfo.fCurrentProfitLevel
            sProfitStop = oStopInfo.oStop.Name
            fLossLevel = 0
            sLossStop = ""
          End If
        ElseIf tStopExitInfo.nExitBar = nRec Then
          ' On an equal bar where the current choice is still the default N-bar code, the new stop
          ' takes over the code and one level but leaves the other level as it was.
          If nSigExit = enuStops.enuStopNBar Then
            nSigExit = CType(tStopExitInfo.nSigExit, enuStops)
            If tStopExitInfo.fCurrentLossLevel > 0 Or (tStopExitInfo.fCurrentProfitLevel <= 0) Then
              fLossLevel = tStopExitInfo.fCurrentLossLevel
              sLossStop = oStopInfo.oStop.Name
            Else
              fProfitLevel = tStopExitInfo.fCurrentProfitLevel
              sProfitStop = oStopInfo.oStop.Name
            End If
          ElseIf tStopExitInfo.fCurrentLossLevel <> 0 Or tStopExitInfo.fCurrentProfitLevel <> 0 Then
            ' Otherwise the more conservative level wins: for a long, the higher loss level or the
            ' lower profit level; for a short, the reverse. Two long stops on the same bar with
            ' loss levels 96 and 98 keep 98, together with that stop's code and name.
            If tStopExitInfo.fCurrentLossLevel > 0 Or (tStopExitInfo.fCurrentProfitLevel <= 0) Then
              If bLong Then
                If fLossLevel = 0 Or tStopExitInfo.fCurrentLossLevel > fLossLevel Then
                  fLossLevel = tStopExitInfo.fCurrentLossLevel
                  nSigExit = CType(tStopExitInfo.nSigExit, enuStops)
                  sLossStop = oStopInfo.oStop.Name
                End If
              Else
                If fLossLevel = 0 Or tStopExitInfo.fCurrentLossLevel < fLossLevel Then
                  fLossLevel = tStopExitInfo.fCurrentLossLevel
                  nSigExit = CType(tStopExitInfo.nSigExit, enuStops)
                  sLossStop = oStopInfo.oStop.Name
                End If
              End If
            Else
              If bLong Then
                If fProfitLevel = 0 Or (tStopExitInfo.fCurrentProfitLevel < fProfitLevel) Then
                  fProfitLevel = tStopExitInfo.fCurrentProfitLevel
                  nSigExit = CType(tStopExitInfo.nSigExit, enuStops)
                  sProfitStop = oStopInfo.oStop.Name
                End If
              Else
                If fProfitLevel = 0 Or (tStopExitInfo.fCurrentProfitLevel > fProfitLevel) Then
                  fProfitLevel = tStopExitInfo.fCurrentProfitLevel
                  nSigExit = CType(tStopExitInfo.nSigExit, enuStops)
                  sProfitStop = oStopInfo.oStop.Name
                End If
              End If
            End If
          End If
        End If

      End If

    Next nStops

    nExitRec = nRec

  End Sub

  ''' <summary>
  ''' Returns the Stop value of the last non-deleted row whose Enabled column is True, or an empty
  ''' string when there is no such row. Deleted rows are skipped because reading their current
  ''' values throws.
  ''' </summary>
  Private Function GetStopDetails(ByVal dtStopsTable As DataTable) As String
    Dim sStop As String = ""
    For Each oRow As DataRow In dtStopsTable.Rows
      If oRow.RowState <> DataRowState.Deleted Then
        If CType(oRow("Enabled"), Boolean) Then
          sStop = CType(oRow("Stop"), String)
        End If
      End If
    Next oRow
    Return sStop
  End Function


#End Region

End Class
