Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' Templates, new plans made from them, the throttle's and baskets' trades, and the members of
''' the chart and window side of trade plans.
''' </summary>
Partial Public Class CTradePlanManager

    Private Const TEMPLATE_TABLE As String = "TemplateData"
    Private Const INI_SECTION As String = "TradePlans"
    Private Const INI_ITEM_DEFAULT_TEMPLATE As String = "DefaultPlan"
    Private Const DEFAULT_TEMPLATE As String = "Default"
    Private Const GROUP_BASKET As String = "BASKET:"
    Private Const GROUP_THROTTLE As String = "THROTTLE:"

    ''' <summary>The templates of the program's one templates folder, shared by every broker's manager.</summary>
    Private Shared ReadOnly mcolTemplates As New SortedList(Of String, ITradePlanTemplate)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mcolThrottleTrades As New SortedList(Of String, TypeThrottleTrade)
    ''' <summary>The basket of each position that came in one, by CTradePlanUtils.CreateKey.</summary>
    Private ReadOnly mcolBaskets As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private mbPrivoTraAborted As Boolean

#Region "Templates"
    ''' <summary>The templates' folder: one Jet file per template (Name.ott) with its TemplateData.</summary>
    Private Shared Function TemplateFolder() As String
        Return Path.Combine(modAppUtils.AppPath, "TradePlans")
    End Function

    Private Shared Function TemplateFile(ByVal sTemplateName As String) As String
        Dim sFile As String = sTemplateName
        For Each cBad As Char In Path.GetInvalidFileNameChars
            sFile = sFile.Replace(cBad, "_"c)
        Next
        Return Path.Combine(TemplateFolder(), sFile & ".ott")
    End Function

    Public Function EmptyTemplate() As ITradePlanTemplate Implements ITradePlanManager.EmptyTemplate
        Return New CTradePlanTemplate
    End Function

    ''' <summary>Reads every template file of the folder into the cache.</summary>
    Public Sub CacheTemplates() Implements ITradePlanManager.CacheTemplates
        Dim oDB As DAO.Database
        Dim oRS As DAO.Recordset
        Dim oReader As BinaryReader
        Dim oTemplate As ITradePlanTemplate
        mcolTemplates.Clear()
        ' A first start (no templates' folder yet) makes the default template that the throttle,
        ' the strategies' trade plan blocks and Quick Trade fall back on: one entry at market.
        If Not Directory.Exists(TemplateFolder()) AndAlso NewTemplate(DEFAULT_TEMPLATE, "") Then SetDefaultTemplate(DEFAULT_TEMPLATE)
        If Not Directory.Exists(TemplateFolder()) Then Exit Sub
        For Each sFile As String In Directory.GetFiles(TemplateFolder(), "*.ott")
            oDB = modUtility.goDBEngine().OpenDatabase(sFile)
            oRS = oDB.OpenRecordset("Select [TradePlanData] From [" & TEMPLATE_TABLE & "]", DAO.RecordsetTypeEnum.dbOpenSnapshot)
            If Not oRS.EOF Then
                oReader = CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
                If oReader IsNot Nothing Then
                    oTemplate = TemplateFromBinary(oReader)
                    oReader.Close()
                    If String.IsNullOrEmpty(oTemplate.TemplateName) Then oTemplate.TemplateName = Path.GetFileNameWithoutExtension(sFile)
                    mcolTemplates(oTemplate.TemplateName) = oTemplate
                End If
            End If
            oRS.Close()
            oDB.Close()
        Next
    End Sub

    ''' <summary>Writes the template to its file (made anew) and into the cache.</summary>
    Public Function SaveTemplate(ByVal oTemplate As ITradePlanTemplate, ByRef sError As String) As Boolean Implements ITradePlanManager.SaveTemplate
        Dim oDB As DAO.Database
        Dim oRS As DAO.Recordset
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim nError As ITradePlan.enuValidationError
        Dim bWarning As Boolean
        Dim sFile As String

        If oTemplate Is Nothing OrElse String.IsNullOrEmpty(oTemplate.TemplateName) Then
            sError = TL("The template has no name.")
            Return False
        End If
        If Not oTemplate.Validate(Nothing, bWarning, nError, sError) Then Return False

        Directory.CreateDirectory(TemplateFolder())
        sFile = TemplateFile(oTemplate.TemplateName)
        If File.Exists(sFile) Then File.Delete(sFile)
        oDB = modUtility.goDBEngine().CreateDatabase(sFile, DAO.LanguageConstants.dbLangGeneral)
        oDB.Execute("CREATE TABLE [" & TEMPLATE_TABLE & "] ([TradePlanData] IMAGE)")
        oRS = oDB.OpenRecordset("Select * From [" & TEMPLATE_TABLE & "]", DAO.RecordsetTypeEnum.dbOpenDynaset)
        oStream = New MemoryStream
        oWriter = New BinaryWriter(oStream)
        oTemplate.ToBinary(oWriter)
        oRS.AddNew()
        CDBUtils.AppendBinaryData(oStream, oRS.Fields("TradePlanData"))
        oRS.Update()
        oWriter.Close()
        oRS.Close()
        oDB.Close()
        UpdateTemplateInCache(oTemplate.TemplateName, oTemplate)
        Return True
    End Function

    ''' <summary>A new template of one step that enters the plan's whole quantity at market (the short side mirrors the long).</summary>
    Friend Function NewTemplate(ByVal sTemplateName As String, ByRef sError As String) As Boolean
        Dim oTemplate As ITradePlanTemplate = EmptyTemplate()
        Dim oCondition As New CTradeCondition With {.ConditionType = ITradeCondition.enuConditionType.enuOrder}
        Dim oStep As New CTradeStep
        If mcolTemplates.ContainsKey(sTemplateName.Trim) Then
            sError = TL("The template '%1' already exists.", sTemplateName.Trim)
            Return False
        End If
        oTemplate.TemplateName = sTemplateName.Trim
        oCondition.Orders.Add(New CTradePlanOrder With {.OrderAction = IOrder.enuOrderAction.enuBuy, .OrderType = IOrder.enuOrderType.enuMarket, .QuantityPercent = 100})
        oStep.Conditions.Add(oCondition)
        oTemplate.LongPlan.AddTradeStep(oStep)
        Return SaveTemplate(oTemplate, sError)
    End Function

    ''' <summary>Removes the template's file and takes it out of the cache.</summary>
    Friend Sub DeleteTemplate(ByVal sTemplateName As String)
        If File.Exists(TemplateFile(sTemplateName)) Then File.Delete(TemplateFile(sTemplateName))
        UpdateTemplateInCache(sTemplateName, Nothing)
    End Sub

    Public Sub UpdateTemplateInCache(ByVal sTemplateName As String, ByVal oTemplate As ITradePlanTemplate) Implements ITradePlanManager.UpdateTemplateInCache
        If oTemplate Is Nothing Then
            mcolTemplates.Remove(sTemplateName)
        Else
            mcolTemplates(sTemplateName) = oTemplate
        End If
    End Sub

    Public Function TemplateNames() As List(Of String) Implements ITradePlanManager.TemplateNames
        Return New List(Of String)(mcolTemplates.Keys)
    End Function

    Public Function TemplateNames(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget) As List(Of String) Implements ITradePlanManager.TemplateNames
        Return Templates(nTarget).ConvertAll(Function(t) t.TemplateName)
    End Function

    Public Function Templates() As List(Of ITradePlanTemplate) Implements ITradePlanManager.Templates
        Return New List(Of ITradePlanTemplate)(mcolTemplates.Values)
    End Function

    Public Function Templates(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget) As List(Of ITradePlanTemplate) Implements ITradePlanManager.Templates
        Return Templates().FindAll(Function(t) t.Target = nTarget)
    End Function

    ''' <summary>A copy of the named template, so that a plan made from it leaves the template as it is.</summary>
    Public Function TradePlanTemplate(ByVal sTemplateName As String) As ITradePlanTemplate Implements ITradePlanManager.TradePlanTemplate
        Dim oTemplate As ITradePlanTemplate = Nothing
        If sTemplateName Is Nothing OrElse Not mcolTemplates.TryGetValue(sTemplateName, oTemplate) Then Return Nothing
        Return CloneTemplate(oTemplate)
    End Function

    ''' <summary>The template set as default in the brokerage settings, else the first one.</summary>
    Public ReadOnly Property DefaultTemplate() As String Implements ITradePlanManager.DefaultTemplate
        Get
            Dim sName As String = ""
            If moBrokerageDB IsNot Nothing AndAlso CDBUtils.TableExists(moBrokerageDB, CDBUtils.INITableName) Then
                Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
                sName = CStr(oIni.LoadData(INI_SECTION, INI_ITEM_DEFAULT_TEMPLATE, ""))
                oIni.Dispose()
            End If
            If sName.Length > 0 AndAlso mcolTemplates.ContainsKey(sName) Then Return sName
            If mcolTemplates.Count > 0 Then Return mcolTemplates.Keys(0)
            Return ""
        End Get
    End Property

    ''' <summary>Sets the template DefaultTemplate answers with, in the brokerage settings.</summary>
    Friend Sub SetDefaultTemplate(ByVal sTemplateName As String)
        Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
        oIni.SaveData(INI_SECTION, INI_ITEM_DEFAULT_TEMPLATE, sTemplateName)
        oIni.Dispose()
    End Sub

    ''' <summary>No template is kept per symbol or signal: the callers fall back to the default.</summary>
    Public Function LoadSignalTemplate(ByVal sProfile As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As ITradePlanTemplate Implements ITradePlanManager.LoadSignalTemplate
        Return Nothing
    End Function

    Public Function LoadSignalTemplate(ByVal sSymbol As String) As ITradePlanTemplate Implements ITradePlanManager.LoadSignalTemplate
        Return Nothing
    End Function

    Public Function TemplateFromBinary(ByVal oBin As BinaryReader) As ITradePlanTemplate Implements ITradePlanManager.TemplateFromBinary
        Dim oTemplate As New CTradePlanTemplate
        oTemplate.FromBinary("", "", "", "", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1, "", mcolStops, moOTUtility, oBin)
        Return oTemplate
    End Function

    Public Function TradePlanFromBinary(ByVal oBin As BinaryReader) As ITradePlan Implements ITradePlanManager.TradePlanFromBinary
        Dim oPlan As New CTradePlan
        oPlan.FromBinary("", "", "", "", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1, "", mcolStops, moOTUtility, oBin)
        Return oPlan
    End Function

    ''' <summary>
    ''' Plans stored by earlier versions are brought to the current form by the brokerage
    ''' database's updates; what reaches here is read in the current form.
    ''' </summary>
    Public Function TradePlanFromPriorBinary(ByVal oBin As BinaryReader, ByVal sVersionFrom As String) As ITradePlan Implements ITradePlanManager.TradePlanFromPriorBinary
        Return TradePlanFromBinary(oBin)
    End Function

    Public Function CloneTradePlan(ByVal oTradePlan As ITradePlan) As ITradePlan Implements ITradePlanManager.CloneTradePlan
        If oTradePlan Is Nothing Then Return Nothing
        Return oTradePlan.Clone(mcolStops, moOTUtility)
    End Function

    Public Function CloneTemplate(ByVal oTemplate As ITradePlanTemplate) As ITradePlanTemplate Implements ITradePlanManager.CloneTemplate
        If oTemplate Is Nothing Then Return Nothing
        Return oTemplate.Clone(mcolStops, moOTUtility)
    End Function
#End Region

#Region "New plans"
    ''' <summary>
    ''' A plan from the template's long or short side for the symbol of the data, with the given
    ''' quantity, set to work at once (or put on the account's open position).
    ''' </summary>
    Public Function CreateTradePlanAuto(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByVal bApplyToPosition As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanAuto
        Dim oPlan As ITradePlan
        Dim oPosition As IPositionManager
        If oDP Is Nothing Then
            sError = TL("No data is available.")
            Return False
        End If
        oPlan = PlanFromTemplate(sTemplate, sAccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, nOrderAction, fQuantity, sError)
        If oPlan Is Nothing Then Return False
        If bApplyToPosition AndAlso moBroker.OpenPositionCollection IsNot Nothing Then
            oPosition = moBroker.OpenPositionCollection.Position(oPlan.AccountName, oPlan.Symbol, oPlan.Country, oPlan.Exchange, oPlan.SymbolType)
            If oPosition IsNot Nothing Then Return ApplyTradePlanToPosition(oPosition, oDP, oPlan)
        End If
        Return StartPlan(oPlan)
    End Function

    Public Function CreateTradePlanAutoEx(ByVal sProfile As String, ByVal sTemplate As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanAutoEx
        Dim oSymbol As INSSymbol = Nothing
        Dim sExchange As String = ""
        Dim nSymbolType As enuSymbolType = enuSymbolType.enuSymbolTypeStock
        Dim oPlan As ITradePlan
        If moOTUtility IsNot Nothing AndAlso moOTUtility.GetSymbolInfo(sSymbol, sCountry, oSymbol) AndAlso oSymbol IsNot Nothing Then
            sCountry = oSymbol.Country
            sExchange = oSymbol.Exchange
            nSymbolType = oSymbol.SymbolType
        End If
        oPlan = PlanFromTemplate(sTemplate, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, enuPeriodicity.enuPeriodDaily, 1, nOrderAction, fQuantity, sError)
        If oPlan Is Nothing Then Return False
        Return StartPlan(oPlan)
    End Function

    Public Function CreateTradePlanFromFulcrum(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal sTemplate As String, ByVal sAccountName As String, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByVal bEdit As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanFromFulcrum
        Return CreateTradePlanAuto(oDP, nEntryRec, dEntryPrice, sProfile, sTemplate, sAccountName, nOrderAction, fQuantity, False, sError)
    End Function

    ''' <summary>The template's plan for the side the action opens, set to the trade; Nothing and sError when it can't be.</summary>
    Private Function PlanFromTemplate(ByVal sTemplate As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOrderAction As IOrder.enuOrderAction, ByVal fQuantity As Single, ByRef sError As String) As ITradePlan
        Dim oTemplate As ITradePlanTemplate
        Dim oPlan As ITradePlan
        Dim bLong As Boolean = CTradePlanUtils.IsBuy(nOrderAction)
        Dim nError As ITradePlan.enuValidationError

        If moBroker Is Nothing Then
            sError = TL("No broker is connected.")
            Return Nothing
        End If
        If String.IsNullOrEmpty(sAccountName) AndAlso moBroker.DefaultAccount IsNot Nothing Then sAccountName = moBroker.DefaultAccount.AccountName
        If HasActiveTradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType) Then
            sError = TL("'%1' already has an active trade plan.", sSymbol)
            Return Nothing
        End If
        oTemplate = TradePlanTemplate(If(String.IsNullOrEmpty(sTemplate), DefaultTemplate, sTemplate))
        If oTemplate Is Nothing Then
            sError = TL("The trade plan template '%1' does not exist.", sTemplate)
            Return Nothing
        End If
        oTemplate.SetTradeInfo(sAccountName, fQuantity, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sExchange)
        If bLong OrElse Not oTemplate.CopyLong Then
            oPlan = If(bLong, oTemplate.LongPlan, oTemplate.ShortPlan)
        Else
            oPlan = oTemplate.LongPlan
            oPlan.SetPlanDirection(IOrder.enuOrderAction.enuSellShort)
        End If
        oPlan.LongSide = bLong
        oPlan.Clean()
        oPlan.InitialQuantity = oPlan.DetermineInitialQuantity(fQuantity)
        If Not ValidateTradePlan(oPlan, moBroker.OrderSupport, True, nError, sError) Then Return Nothing
        Return oPlan
    End Function

    Public Function ValidateTradePlan(ByVal oTradePlan As ITradePlan, ByVal oOrderSupport As IOrderSupport, ByVal bValidateQuantity As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlanManager.ValidateTradePlan
        Dim bWarning As Boolean
        If Not oTradePlan.Validate(oOrderSupport, bWarning, nError, sError) Then Return False
        If bValidateQuantity AndAlso oTradePlan.InitialQuantity <= 0 Then
            nError = ITradePlan.enuValidationError.enuTradePlanError
            sError = TL("The trade plan has no quantity.")
            Return False
        End If
        If moBroker IsNot Nothing AndAlso Not moBroker.ValidateTradePlan(oTradePlan, sError) Then
            nError = ITradePlan.enuValidationError.enuTradePlanError
            Return False
        End If
        Return True
    End Function

    ''' <summary>Symbols need no translation between the program and this broker's plans.</summary>
    Public Sub TranslatePlan(ByRef oTradePlan As ITradePlan) Implements ITradePlanManager.TranslatePlan
    End Sub

    ''' <summary>The running plan of the data's symbol in the broker's default account.</summary>
    Private Function ChartPlan(ByVal oDP As CNSDPBase) As ITradePlan
        If oDP Is Nothing OrElse moBroker Is Nothing OrElse moBroker.DefaultAccount Is Nothing Then Return Nothing
        Return ActiveTradePlan(moBroker.DefaultAccount.AccountName, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
    End Function

    Public Function TradePlanState(ByVal oDP As CNSDPBase, ByVal fAdjuster As Single) As ITradePlan.TypeTradePlanState Implements ITradePlanManager.TradePlanState
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        Dim tState As ITradePlan.TypeTradePlanState
        If oPlan IsNot Nothing Then
            tState = oPlan.GetStateInfo(oDP, Nothing, GetPositionInfo(oPlan, oDP), False, fAdjuster, oPlan.CurrentStep, 0, oDP.NumRec - 1, oDP.Date(oDP.NumRec - 1), oDP.Close(oDP.NumRec - 1))
        End If
        If oDP IsNot Nothing AndAlso moFulcrumManager IsNot Nothing Then moFulcrumManager.FulcrumState(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, tState)
        Return tState
    End Function

    Public Function GetPositionInfo(ByVal oTradePlan As ITradePlan, ByVal oDP As CNSDPBase) As List(Of CPositionInfo) Implements ITradePlanManager.GetPositionInfo
        Return New List(Of CPositionInfo)
    End Function

    ''' <summary>A sent order of the chart's plan moves to a new level (a replace at the broker).</summary>
    Public Function ReplaceOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer, ByVal dLevel As Double, ByVal bStopPrice As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.ReplaceOrder
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        Dim oOrder As ITradePlanOrder
        Dim oDetails As New CTypePlaceOrderDetails
        If oPlan Is Nothing Then Return False
        oOrder = oPlan.Steps(nStep).Conditions(nCondition).Orders(nOrder)
        If bStopPrice Then oOrder.SubmittedStopPrice = dLevel Else oOrder.SubmittedPrice = dLevel
        If oOrder.OrderSubmitted AndAlso Not oOrder.OrderFilled AndAlso Not String.IsNullOrEmpty(oOrder.OrderNumber) Then
            oDetails.sAccountName = oPlan.AccountName
            oDetails.sSymbol = oPlan.Symbol
            oDetails.nSymbolType = oPlan.SymbolType
            oDetails.nPeriodicity = oPlan.Periodicity
            oDetails.nCompression = oPlan.Compression
            oDetails.nOrderAction = oOrder.OrderAction
            oDetails.nOrderType = oOrder.OrderType
            oDetails.nOrderTIF = oOrder.OrderTIF
            oDetails.sOrderRoute = If(String.IsNullOrEmpty(oOrder.OrderRoute), COrderUtils.DefaultRoute, oOrder.OrderRoute)
            oDetails.fQuantity = If(oOrder.Quantity > 0, oOrder.Quantity, CSng(Math.Round(oPlan.InitialQuantity * oOrder.QuantityPercent / 100.0F)))
            oDetails.dStopPrice = oOrder.SubmittedStopPrice
            oDetails.dLimitPrice = If(COrderUtils.IsLimitOrder(oOrder.OrderType), oOrder.SubmittedPrice, 0)
            If Not moBroker.ReplaceOrder(oOrder.OrderNumber, oDetails, sError) Then Return False
        End If
        SavePlan(oPlan)
        Return True
    End Function

    Public Sub AdjustOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer, ByVal dLevel As Double, ByVal bStopPrice As Boolean) Implements ITradePlanManager.AdjustOrder
        Dim sError As String = ""
        ReplaceOrder(oDP, nStep, nCondition, nOrder, dLevel, bStopPrice, sError)
    End Sub

    Public Sub CancelOrder(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nConditionIndex As Integer, ByVal nOrderIndex As Integer) Implements ITradePlanManager.CancelOrder
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        Dim oOrder As ITradePlanOrder
        Dim sError As String = ""
        If oPlan Is Nothing Then Exit Sub
        oOrder = oPlan.Steps(nStep).Conditions(nConditionIndex).Orders(nOrderIndex)
        If oOrder.OrderSubmitted AndAlso Not oOrder.OrderFilled AndAlso Not String.IsNullOrEmpty(oOrder.OrderNumber) Then
            If moBroker.CancelOrder(oOrder.OrderNumber, sError) Then oOrder.OrderError = True
        End If
        SavePlan(oPlan)
    End Sub

    ''' <summary>A stop dragged on the chart: it is worked out from the new entry level from now on.</summary>
    Public Function ReplaceStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal bThreshold As Boolean, ByVal fEntryLevel As Single, ByRef fThreshold As Single, ByRef fStopLevel As Single, ByRef sError As String) As Boolean Implements ITradePlanManager.ReplaceStop
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        Dim oCondition As ITradeCondition
        If oPlan Is Nothing Then Return False
        oCondition = oPlan.Steps(nStep).Conditions(nCondition)
        oCondition.PriorModifiedEntry = oCondition.ModifiedEntry
        oCondition.PriorDateModified = oCondition.DateModified
        oCondition.ModifiedEntry = fEntryLevel
        oCondition.DateModified = Now
        SavePlan(oPlan)
        Return True
    End Function

    Public Sub AdjustStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal bThreshold As Boolean, ByVal fEntryLevel As Single, ByRef fThreshold As Single, ByRef fStopLevel As Single) Implements ITradePlanManager.AdjustStop
        Dim sError As String = ""
        ReplaceStop(oDP, nStep, nCondition, bThreshold, fEntryLevel, fThreshold, fStopLevel, sError)
    End Sub

    Public Sub RemoveStop(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer) Implements ITradePlanManager.RemoveStop
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        If oPlan Is Nothing OrElse nStopIndex < 0 OrElse nStopIndex >= oPlan.Steps(nStep).Conditions.Count Then Exit Sub
        oPlan.Steps(nStep).Conditions.RemoveAt(nStopIndex)
        SavePlan(oPlan)
    End Sub
#End Region

#Region "Throttle and baskets"
    Public ReadOnly Property ThrottleTrades() As SortedList(Of String, TypeThrottleTrade) Implements ITradePlanManager.ThrottleTrades
        Get
            Return mcolThrottleTrades
        End Get
    End Property

    Public Property PrivoTraAborted() As Boolean Implements ITradePlanManager.PrivoTraAborted
        Get
            Return mbPrivoTraAborted
        End Get
        Set(ByVal value As Boolean)
            mbPrivoTraAborted = value
        End Set
    End Property

    ''' <summary>The throttle's trades are entered by plans or orders, without signal or pattern rules.</summary>
    Public ReadOnly Property PrivoTraUsesSignalsOrPatterns() As Boolean Implements ITradePlanManager.PrivoTraUsesSignalsOrPatterns
        Get
            Return False
        End Get
    End Property

    Private Shared Function PositionKey(ByVal sBroker As String, ByVal oPosition As IPosition) As String
        Dim sSymbol As String = If(String.IsNullOrEmpty(oPosition.UnderlyerSymbol), oPosition.Symbol, oPosition.UnderlyerSymbol)
        Dim sCountry As String = If(String.IsNullOrEmpty(oPosition.UnderlyerSymbol), oPosition.Country, oPosition.UnderlyerCountry)
        Dim sExchange As String = If(String.IsNullOrEmpty(oPosition.UnderlyerSymbol), oPosition.Exchange, oPosition.UnderlyerExchange)
        Dim nType As enuSymbolType = If(String.IsNullOrEmpty(oPosition.UnderlyerSymbol), oPosition.SymbolType, oPosition.UnderlyerSymbolType)
        Return CTradePlanUtils.CreateKey(sBroker, oPosition.AccountName, sSymbol, sCountry, sExchange, nType)
    End Function

    ''' <summary>Takes the baskets and throttle trades back from the open positions' stored groupings.</summary>
    Public Sub SetGroupings(ByVal sBroker As String, ByVal colPositions As IPositionCollection) Implements ITradePlanManager.SetGroupings
        Dim sGrouping As String
        Dim sKey As String
        Dim tTrade As TypeThrottleTrade
        If colPositions Is Nothing Then Exit Sub
        For Each oManager As IPositionManager In colPositions.Positions
            sGrouping = If(oManager.Grouping, "")
            sKey = CTradePlanUtils.CreateKey(sBroker, oManager.AccountName, oManager.Symbol, oManager.Country, oManager.Exchange, oManager.SymbolType)
            If sGrouping.StartsWith(GROUP_BASKET, StringComparison.OrdinalIgnoreCase) Then
                mcolBaskets(sKey) = sGrouping.Substring(GROUP_BASKET.Length)
            ElseIf sGrouping.StartsWith(GROUP_THROTTLE, StringComparison.OrdinalIgnoreCase) Then
                tTrade = New TypeThrottleTrade
                tTrade.sBroker = sBroker
                tTrade.sAccount = oManager.AccountName
                tTrade.oSymbol.sSymbol = oManager.Symbol
                tTrade.oSymbol.sDisplaySymbol = oManager.Symbol
                tTrade.oSymbol.sCountry = oManager.Country
                tTrade.oSymbol.sExchange = oManager.Exchange
                tTrade.oSymbol.nSymbolType = oManager.SymbolType
                tTrade.sThrottleID = sGrouping.Substring(GROUP_THROTTLE.Length)
                mcolThrottleTrades(sKey) = tTrade
            End If
        Next
    End Sub

    Public Function IsBasketTrade(ByVal sBroker As String, ByVal oPosition As IPosition) As Boolean Implements ITradePlanManager.IsBasketTrade
        Return mcolBaskets.ContainsKey(PositionKey(sBroker, oPosition))
    End Function

    Public Function GetBasketID(ByVal sBroker As String, ByVal oPosition As IPosition) As String Implements ITradePlanManager.GetBasketID
        Dim sID As String = ""
        mcolBaskets.TryGetValue(PositionKey(sBroker, oPosition), sID)
        Return sID
    End Function

    Public Function IsThrottleTrade(ByVal sBroker As String, ByVal oPosition As IPosition) As Boolean Implements ITradePlanManager.IsThrottleTrade
        Return mcolThrottleTrades.ContainsKey(PositionKey(sBroker, oPosition))
    End Function

    Public Function GetThrottleID(ByVal sBroker As String, ByVal oPosition As IPosition) As String Implements ITradePlanManager.GetThrottleID
        Dim sKey As String = PositionKey(sBroker, oPosition)
        If Not mcolThrottleTrades.ContainsKey(sKey) Then Return ""
        Return mcolThrottleTrades(sKey).sThrottleID
    End Function

    ''' <summary>
    ''' The throttle's trades: to close, each position is closed; to open, each gets a plan from
    ''' the named template with the trade's quantity, or a market order when there is no template.
    ''' </summary>
    Public Sub SubmitPrivoTraTrades(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal bCloseTrades As Boolean, ByVal sTradePlan As String, ByVal bUseCustomThrottleID As Boolean) Implements ITradePlanManager.SubmitPrivoTraTrades
        Dim sError As String = ""
        Dim sKey As String
        Dim oPlan As ITradePlan
        If moBroker Is Nothing OrElse colTrades Is Nothing Then Exit Sub
        For Each tTrade As TypeThrottleTrade In colTrades.Values
            sKey = CTradePlanUtils.CreateKey(msBroker, tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType)
            If bCloseTrades Then
                UnapplyTradePlan(tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType, sError)
                If moBroker.CloseEntirePosition(tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType, True, sError) Then
                    mcolThrottleTrades.Remove(sKey)
                Else
                    SyvaNo.CLogUtils.LogIt(TL("The throttle trade on '%1' could not be closed: %2", tTrade.oSymbol.sSymbol, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                End If
            ElseIf tTrade.nQuantity > 0 Then
                Dim nAction As IOrder.enuOrderAction = If(tTrade.bLong, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort)
                Dim sTemplate As String = If(String.IsNullOrEmpty(tTrade.sTradePlan), sTradePlan, tTrade.sTradePlan)
                Dim bPlaced As Boolean
                If Not String.IsNullOrEmpty(sTemplate) AndAlso mcolTemplates.ContainsKey(sTemplate) Then
                    oPlan = PlanFromTemplate(sTemplate, tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType, tTrade.nPeriodicity, tTrade.nCompression, nAction, tTrade.nQuantity, sError)
                    bPlaced = oPlan IsNot Nothing AndAlso StartPlan(oPlan)
                Else
                    Dim oDetails As New CTypePlaceOrderDetails
                    oDetails.sAccountName = tTrade.sAccount
                    oDetails.sSymbol = tTrade.oSymbol.sSymbol
                    oDetails.nSymbolType = tTrade.oSymbol.nSymbolType
                    oDetails.nPeriodicity = tTrade.nPeriodicity
                    oDetails.nCompression = tTrade.nCompression
                    oDetails.nOrderAction = nAction
                    oDetails.nOrderType = IOrder.enuOrderType.enuMarket
                    oDetails.nOrderTIF = IOrder.enuTimeInForce.enuDay
                    oDetails.sOrderRoute = COrderUtils.DefaultRoute
                    oDetails.fQuantity = tTrade.nQuantity
                    oDetails.dLastPrice = tTrade.dLastPrice
                    bPlaced = moBroker.PlaceOrder(oDetails, sError, Nothing)
                End If
                If bPlaced Then
                    Dim tKept As TypeThrottleTrade = tTrade
                    If Not bUseCustomThrottleID OrElse String.IsNullOrEmpty(tKept.sThrottleID) Then tKept.sThrottleID = sTemplate
                    mcolThrottleTrades(sKey) = tKept
                Else
                    SyvaNo.CLogUtils.LogIt(TL("The throttle trade on '%1' could not be placed: %2", tTrade.oSymbol.sSymbol, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                End If
            End If
        Next
    End Sub

    ''' <summary>The choke stops of the throttle's trades are carried by the trades themselves.</summary>
    Public Sub SetChokeToPrivoTraTrades() Implements ITradePlanManager.SetChokeToPrivoTraTrades
    End Sub

    ''' <summary>Closes the positions of one throttle group (or all) in the account.</summary>
    Public Sub CloseThrottleTrades(ByVal bAllThrottleTrades As Boolean, ByVal sThrottleID As String, ByVal sAccount As String) Implements ITradePlanManager.CloseThrottleTrades
        Dim colClose As New SortedList(Of String, TypeThrottleTrade)
        For Each oPair As KeyValuePair(Of String, TypeThrottleTrade) In mcolThrottleTrades
            If String.Equals(oPair.Value.sAccount, sAccount, StringComparison.OrdinalIgnoreCase) AndAlso (bAllThrottleTrades OrElse oPair.Value.sThrottleID = sThrottleID) Then colClose.Add(oPair.Key, oPair.Value)
        Next
        SubmitPrivoTraTrades(colClose, True, "", False)
    End Sub

    ''' <summary>Closes the positions of one basket (or all) in the account.</summary>
    Public Sub CloseBasket(ByVal bAllBaskets As Boolean, ByVal sBasket As String, ByVal sAccount As String) Implements ITradePlanManager.CloseBasket
        Dim sError As String = ""
        If moBroker Is Nothing OrElse moBroker.OpenPositionCollection Is Nothing Then Exit Sub
        For Each oManager As IPositionManager In New List(Of IPositionManager)(moBroker.OpenPositionCollection.Positions)
            Dim sKey As String = CTradePlanUtils.CreateKey(msBroker, oManager.AccountName, oManager.Symbol, oManager.Country, oManager.Exchange, oManager.SymbolType)
            If String.Equals(oManager.AccountName, sAccount, StringComparison.OrdinalIgnoreCase) AndAlso mcolBaskets.ContainsKey(sKey) AndAlso (bAllBaskets OrElse mcolBaskets(sKey) = sBasket) Then
                UnapplyTradePlan(oManager.AccountName, oManager.Symbol, oManager.Country, oManager.Exchange, oManager.SymbolType, sError)
                If moBroker.CloseEntirePosition(oManager.AccountName, oManager.Symbol, oManager.Country, oManager.Exchange, oManager.SymbolType, True, sError) Then mcolBaskets.Remove(sKey)
            End If
        Next
    End Sub

    Public Function TradeIDs() As List(Of Long) Implements ITradePlanManager.TradeIDs
        Return New List(Of Long)
    End Function
#End Region

#Region "Windows and charts"
    ' The trade plan and template editors, the option chain and finder and the drawing of plans on
    ' charts are windows of other parts; no part of this program builds them, so these members do
    ' nothing and answer that nothing was done.
    Public Function CreateTradePlan(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal nOrderAction As IOrder.enuOrderAction, ByVal sProfile As String, ByVal bDragging As Boolean, ByVal bAllowAutoTrade As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlan
        Return CreateTradePlanAuto(oDP, nEntryRec, dEntryPrice, sProfile, DefaultTemplate, "", nOrderAction, 0, False, sError)
    End Function
    Public Function CreateTradePlanFromChart(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal oOrder As CTypePlaceOrderDetails, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanFromChart
        Return CreateTradePlanAuto(oDP, nEntryRec, dEntryPrice, sProfile, DefaultTemplate, oOrder.sAccountName, oOrder.nOrderAction, oOrder.fQuantity, False, sError)
    End Function
    Public Function AddOrderToTradePlan(ByVal oDP As CNSDPBase, ByVal oOrder As CTypePlaceOrderDetails) As Boolean Implements ITradePlanManager.AddOrderToTradePlan
        Return False
    End Function
    Public Function EditTradePlan(ByVal sAccount As String, ByVal oDP As CNSDPBase, ByVal dCurrentPrice As Double, ByVal bAddStop As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.EditTradePlan
        sError = TL("The trade plan editor is not available.")
        Return False
    End Function
    Public Function CreateTemplate(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTemplate
        sError = TL("The trade plan editor is not available.")
        Return False
    End Function
    Public Function EditTemplate(ByVal sTemplate As String, ByVal bFulcrum As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.EditTemplate
        sError = TL("The trade plan editor is not available.")
        Return False
    End Function
    Public Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByVal bFulcrum As Boolean) As Boolean Implements ITradePlanManager.EditTemplate
        Return False
    End Function
    Public Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByVal sStrategyName As String, ByVal bFulcrum As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal bBlockReadOnly As Boolean) As Boolean Implements ITradePlanManager.EditTemplate
        Return False
    End Function
    ''' <summary>The templates' window: the templates listed, a new one made, one deleted or made the default.</summary>
    Public Function ManageTemplates(ByVal bModal As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.ManageTemplates
        Dim oWindow As New frmTradePlanTemplates
        oWindow.Initialize(Me)
        If bModal Then
            oWindow.ShowDialog()
            oWindow.Dispose()
        Else
            oWindow.Show()
        End If
        Return True
    End Function
    Public Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements ITradePlanManager.CloseEditSession
    End Sub
    Public Sub CloseAnyEditSession() Implements ITradePlanManager.CloseAnyEditSession
    End Sub
    Public Sub ShowStopDetails(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer) Implements ITradePlanManager.ShowStopDetails
    End Sub
    ''' <summary>This engine writes no script files, so there is none to clear.</summary>
    Public Sub ClearVBAFolder() Implements ITradePlanManager.ClearVBAFolder
    End Sub
    Public Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String) Implements ITradePlanManager.DrawIntoBuffers
    End Sub
    Public Sub DrawBuffers(ByVal sChartID As String) Implements ITradePlanManager.DrawBuffers
    End Sub
    Public Sub DestroyPlot(ByVal sChartID As String) Implements ITradePlanManager.DestroyPlot
    End Sub
    Default Public ReadOnly Property GraphObject(ByVal sChartID As String) As CGraphBase Implements ITradePlanManager.GraphObject
        Get
            Return Nothing
        End Get
    End Property
    Public Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer Implements ITradePlanManager.ChevronAreaWidth
        Return 0
    End Function
    Public Sub DumpOptionChain(ByVal oDP As COTDPBase, ByVal sPath As String, ByVal dDate As Date) Implements ITradePlanManager.DumpOptionChain
    End Sub
    Public Sub ShowOptionChain(ByVal oDP As COTDPBase, ByVal bAddOptionToSelectedGroup As Boolean, ByVal sGroup As String, ByVal sName As String, ByRef oWindowinfo As IWindowInfo) Implements ITradePlanManager.ShowOptionChain
    End Sub
    Public Function ShowOptionFinder(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements ITradePlanManager.ShowOptionFinder
        Return False
    End Function
    Public Function UpdateOptionFinder(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements ITradePlanManager.UpdateOptionFinder
        Return False
    End Function
    Public Function FindOptionPlan(ByVal oTemplate As ITradePlanTemplate, ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal bLong As Boolean, ByVal fInitialQuantity As Single, ByVal bAutoTrade As Boolean, ByVal bUpdateOptionsData As Boolean) As ITradePlan Implements ITradePlanManager.FindOptionPlan
        Return Nothing
    End Function
    Public Sub CreateSpreadPlan(ByVal oTradePlan As ITradePlan, ByVal bTemplateStyle As Boolean) Implements ITradePlanManager.CreateSpreadPlan
    End Sub
    ''' <summary>
    ''' The program's one trade throttle (the "Throttle" PrivoTra method that 084 loaded, or the
    ''' PrivoTra method the profile chose), shared by every manager: the menu shows it through the
    ''' engine's default manager, and the throttle and the modes refresh and close it through the
    ''' current broker's.
    ''' </summary>
    Private Shared moThrottle As CPrivoTraMethodBase

    ''' <summary>
    ''' Creates the throttle unless it is open (bReopen, or another method open, closes it first),
    ''' and shows its window from dStartDate: the base throttle, else the profile's PrivoTra
    ''' method ([PrivoTra] CurrentMethod); a method 084 did not load (its licence) shows nothing and
    ''' leaves the open one.
    ''' </summary>
    Public Sub ShowTradeThrottle(ByVal dStartDate As Date, ByVal bBaseThrottle As Boolean, ByVal bReopen As Boolean) Implements ITradePlanManager.ShowTradeThrottle
        Dim sMethod As String = If(bBaseThrottle, "Throttle", CStr(goProfileIni.LoadData("PrivoTra", "CurrentMethod", "Mean Strength")))
        If Not VTVotingEngine110.modSDK.gcolAllPrivoTraMethods.Contains(sMethod) Then Exit Sub
        If bReopen OrElse (moThrottle IsNot Nothing AndAlso moThrottle.Name <> sMethod) Then CloseTradeThrottle(False)
        If moThrottle Is Nothing Then moThrottle = VTVotingEngine110.CVotingEngineLib.CreatePrivoTraMethodObject(CStr(VTVotingEngine110.modSDK.gcolAllPrivoTraMethods(sMethod)))
        If moThrottle Is Nothing Then Exit Sub
        moThrottle.Initialize(moOTUtility, If(moDataManager, goBrokerManager.DataManager), dStartDate, bBaseThrottle)
    End Sub
    ''' <summary>Every caller closes without warning; the throttle's own window asks before its Exit.</summary>
    Public Sub CloseTradeThrottle(ByVal bWarn As Boolean) Implements ITradePlanManager.CloseTradeThrottle
        Dim oThrottle As CPrivoTraMethodBase = moThrottle
        moThrottle = Nothing
        If oThrottle IsNot Nothing Then oThrottle.Shutdown()
    End Sub
    Public Sub RefreshTradeThrottle(ByVal bUpdateMarketState As Boolean) Implements ITradePlanManager.RefreshTradeThrottle
        If moThrottle IsNot Nothing Then moThrottle.RefreshUI(bUpdateMarketState)
    End Sub
    Public Sub StartLabSession() Implements ITradePlanManager.StartLabSession
    End Sub
    ''' <summary>The program's one quick trade window, shared by every manager as the throttle is.</summary>
    Private Shared mfrmQuickTrade As frmQuickTrade

    ''' <summary>Shows the quick trade window on the data's symbol (the open one is brought forward).</summary>
    Public Sub ShowQuickTrade(ByVal oDP As CNSDPBase) Implements ITradePlanManager.ShowQuickTrade
        If mfrmQuickTrade Is Nothing OrElse mfrmQuickTrade.IsDisposed Then mfrmQuickTrade = New frmQuickTrade
        mfrmQuickTrade.Initialize(oDP)
        mfrmQuickTrade.Show()
        mfrmQuickTrade.Activate()
    End Sub
    ''' <summary>A click on another chart moves the open quick trade window to that chart's symbol.</summary>
    Public Sub UpdateQuickTrade(ByVal oDP As CNSDPBase) Implements ITradePlanManager.UpdateQuickTrade
        If mfrmQuickTrade IsNot Nothing AndAlso Not mfrmQuickTrade.IsDisposed AndAlso oDP IsNot Nothing Then mfrmQuickTrade.Initialize(oDP)
    End Sub
    Public Sub DisplayBasketUI(ByVal sGroup As String, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByRef asName() As String) Implements ITradePlanManager.DisplayBasketUI
    End Sub
#End Region

End Class
