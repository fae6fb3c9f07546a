Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' The option side of the trade plans: a symbol's option chain shown and written out, the option
''' plan of an options template (the contracts its option orders choose), and the spread plan of
''' a spreads template.
''' </summary>
Partial Public Class CTradePlanManager

    ''' <summary>The program's one option chain window, shared by every manager.</summary>
    Private Shared mfrmOptionChain As frmOptionChain

    ''' <summary>The data's option data, loaded from the options data manager the first time.</summary>
    Friend Shared Function OptionableOf(ByVal oDP As CNSDPBase) As IOptionable
        If oDP Is Nothing Then Return Nothing
        If oDP.OptionData Is Nothing AndAlso goOptionsDataManager IsNot Nothing Then
            oDP.OptionData = goOptionsDataManager.LoadOptionable(oDP.Symbol, oDP.Country, oDP.Exchange, enuSymbolType.enuSymbolTypeOption)
        End If
        Return oDP.OptionData
    End Function

    ''' <summary>The symbol's option chain in its window (the open one shows the new symbol); its options can join the focus list.</summary>
    Public Sub ShowOptionChain(ByVal oDP As COTDPBase, ByVal bAddOptionToSelectedGroup As Boolean, ByVal sGroup As String, ByVal sName As String, ByRef oWindowinfo As IWindowInfo) Implements ITradePlanManager.ShowOptionChain
        If oDP Is Nothing Then Exit Sub
        If mfrmOptionChain Is Nothing OrElse mfrmOptionChain.IsDisposed Then mfrmOptionChain = New frmOptionChain
        mfrmOptionChain.Initialize(oDP, OptionableOf(oDP), bAddOptionToSelectedGroup, sGroup, sName)
        mfrmOptionChain.Show()
        mfrmOptionChain.Activate()
    End Sub

    ''' <summary>The chain of the date (contracts expiring on or after it) written to sPath, a line a strike.</summary>
    Public Sub DumpOptionChain(ByVal oDP As COTDPBase, ByVal sPath As String, ByVal dDate As Date) Implements ITradePlanManager.DumpOptionChain
        Dim colLines As New List(Of String)
        colLines.Add("Expiration,Strike,CallLast,CallBid,CallAsk,CallVolume,CallOI,CallIV,PutLast,PutBid,PutAsk,PutVolume,PutOI,PutIV")
        For Each tRow As frmOptionChain.TypeChainRow In frmOptionChain.ChainRows(OptionableOf(oDP), dDate)
            colLines.Add(tRow.dExpiration.ToString("yyyy-MM-dd") & "," & tRow.fStrike.ToString("0.00") & "," & String.Join(",", frmOptionChain.ContractFields(tRow.oCall)) & "," & String.Join(",", frmOptionChain.ContractFields(tRow.oPut)))
        Next
        File.WriteAllLines(sPath, colLines)
    End Sub

    ''' <summary>The option finder of a chart: the chart's symbol's chain, to pick contracts from; True when it has one.</summary>
    Public Function ShowOptionFinder(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements ITradePlanManager.ShowOptionFinder
        If oDP Is Nothing Then Return False
        ShowOptionChain(CType(oDP, COTDPBase), True, "", "", Nothing)
        Return frmOptionChain.ChainRows(OptionableOf(oDP), If(oDP.NumRec > 0, oDP.Date(oDP.NumRec - 1), Today)).Count > 0
    End Function

    ''' <summary>The open option finder follows the chart's data; False when none is open.</summary>
    Public Function UpdateOptionFinder(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements ITradePlanManager.UpdateOptionFinder
        If oDP Is Nothing OrElse mfrmOptionChain Is Nothing OrElse mfrmOptionChain.IsDisposed OrElse Not mfrmOptionChain.Visible Then Return False
        mfrmOptionChain.Initialize(oDP, OptionableOf(oDP), True, "", "")
        Return True
    End Function

    ''' <summary>
    ''' The plan of an options template on bar nRec: the long or short plan with each option order
    ''' given the contract it asks for (the call or put that far in or out of the money, that many
    ''' expirations out) at the bar's close; Nothing when a contract can't be found.
    ''' </summary>
    Public Function FindOptionPlan(ByVal oTemplate As ITradePlanTemplate, ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal bLong As Boolean, ByVal fInitialQuantity As Single, ByVal bAutoTrade As Boolean, ByVal bUpdateOptionsData As Boolean) As ITradePlan Implements ITradePlanManager.FindOptionPlan
        Dim oPlan As ITradePlan
        Dim oOptionable As IOptionable
        Dim oContract As IOptionContract
        If oTemplate Is Nothing OrElse oDP Is Nothing OrElse nRec < 0 OrElse nRec >= oDP.NumRec Then Return Nothing
        If bUpdateOptionsData AndAlso goOptionsDataManager IsNot Nothing Then goOptionsDataManager.UpdateOptionable(oDP.Symbol, oDP.Country, oDP.Exchange, enuSymbolType.enuSymbolTypeOption, True, False, False)
        oOptionable = OptionableOf(oDP)
        If oOptionable Is Nothing Then Return Nothing
        If bLong OrElse Not oTemplate.CopyLong Then
            oPlan = CloneTradePlan(If(bLong, oTemplate.LongPlan, oTemplate.ShortPlan))
        Else
            oPlan = CloneTradePlan(oTemplate.LongPlan)
            oPlan.SetPlanDirection(IOrder.enuOrderAction.enuSellShort)
        End If
        For Each oOrder As ITradePlanOrder In CType(oPlan, CTradePlan).AllOrders
            If oOrder.OrderClass = IOrder.enuOrderClass.enuCall OrElse oOrder.OrderClass = IOrder.enuOrderClass.enuPut Then
                oContract = oOptionable.GetContractsByInTheMoney(oOrder.OptionOffsetAmount, oOrder.OptionITM, oOrder.OptionOffset, oOrder.OptionExpiration, oOrder.OptionRoll, oOrder.OrderClass = IOrder.enuOrderClass.enuCall,
                                                                 oDP.Close(nRec), oDP.Date(nRec), oDP.Symbol, oOrder.UseWeeklyOptions, nRec = oDP.NumRec - 1)
                If oContract Is Nothing OrElse oContract.Contract Is Nothing Then Return Nothing
                oOrder.OptionContract = oContract.Contract
            End If
        Next
        oPlan.Symbol = oDP.Symbol
        oPlan.Country = oDP.Country
        oPlan.Exchange = oDP.Exchange
        oPlan.SymbolType = oDP.SymbolType
        oPlan.InitialQuantity = fInitialQuantity
        oPlan.TradePlanBase = oTemplate.TemplateName
        oPlan.IdentifyLegs()
        Return oPlan
    End Function

    ''' <summary>
    ''' A spreads plan: each order on the spread (its stock or future orders) becomes the order on
    ''' its first symbol and gets the order on the second, the other way round and of the same kind
    ''' and share (ApplySpreadRatio then sizes the second by the pair's weight). A plan that has its
    ''' second orders already is left as it is.
    ''' </summary>
    Public Sub CreateSpreadPlan(ByVal oTradePlan As ITradePlan, ByVal bTemplateStyle As Boolean) Implements ITradePlanManager.CreateSpreadPlan
        If oTradePlan Is Nothing OrElse CType(oTradePlan, CTradePlan).AllOrders.Exists(Function(o) o.OrderClass = IOrder.enuOrderClass.enuSpreadB) Then Exit Sub
        For Each oStep As ITradeStep In oTradePlan.Steps
            For Each oCondition As ITradeCondition In oStep.Conditions
                For Each oOrder As ITradePlanOrder In oCondition.OrdersCopy
                    If oOrder.OrderClass = IOrder.enuOrderClass.enuStockFuture OrElse oOrder.OrderClass = IOrder.enuOrderClass.enuSpread Then
                        oOrder.OrderClass = IOrder.enuOrderClass.enuSpreadA
                        Dim oSecond As ITradePlanOrder = oOrder.Clone
                        oSecond.OrderClass = IOrder.enuOrderClass.enuSpreadB
                        oSecond.OrderAction = CTradePlan.Opposite(oOrder.OrderAction)
                        If bTemplateStyle Then oSecond.Quantity = 0
                        oCondition.Orders.Add(oSecond)
                    End If
                Next
            Next
        Next
        oTradePlan.IdentifyLegs()
    End Sub

End Class
