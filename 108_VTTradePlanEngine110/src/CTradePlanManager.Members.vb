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
    Private Const INI_SECTION_BASKET_HELD As String = "BasketHeld"
    Private Const INI_SECTION_BASKET_NET As String = "BasketNet"
    Private Const DEFAULT_TEMPLATE As String = "Default"
    Private Const GROUP_BASKET As String = "BASKET:"
    Private Const GROUP_THROTTLE As String = "THROTTLE:"

    ''' <summary>The templates of the program's one templates folder, shared by every broker's manager.</summary>
    Private Shared ReadOnly mcolTemplates As New SortedList(Of String, ITradePlanTemplate)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mcolThrottleTrades As New SortedList(Of String, TypeThrottleTrade)
    ''' <summary>The basket of each position that came in one, by CTradePlanUtils.CreateKey.</summary>
    Private ReadOnly mcolBaskets As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The quantity each basket's symbol held before the basket traded it, by the same key.</summary>
    Private ReadOnly mcolBasketHeld As New Dictionary(Of String, Single)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>What the baskets together traded in each symbol (bought less sold short), by the same key; its sign is the side Close Basket undoes.</summary>
    Private ReadOnly mcolBasketNet As New Dictionary(Of String, Single)(StringComparer.OrdinalIgnoreCase)
    Private mbPrivoTraAborted As Boolean

    ''' <summary>The broker's notification manager (its client hands it in), which tells the position events of a closed basket.</summary>
    Public Property NotifyManager As SyvaNo.CNotificationManager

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
        If mcolTemplates.ContainsKey(sTemplateName.Trim) Then
            sError = TL("The template '%1' already exists.", sTemplateName.Trim)
            Return False
        End If
        Return SaveTemplate(OneStepTemplate(sTemplateName.Trim, ITradePlanTemplate.enuTemplateTarget.enuStocksFutures), sError)
    End Function

    Private Function OneStepTemplate(ByVal sTemplateName As String, ByVal nTarget As ITradePlanTemplate.enuTemplateTarget) As ITradePlanTemplate
        Dim oTemplate As ITradePlanTemplate = EmptyTemplate()
        Dim oStep As New CTradeStep
        oTemplate.TemplateName = sTemplateName
        oTemplate.Target = nTarget
        oStep.Conditions.Add(frmTradePlanEditor.NewOrderCondition(IOrder.enuOrderAction.enuBuy))
        oTemplate.LongPlan.AddTradeStep(oStep)
        Return oTemplate
    End Function

    ''' <summary>The broker's default account ("" without a broker or account).</summary>
    Friend Function DefaultAccountName() As String
        If moBroker Is Nothing OrElse moBroker.DefaultAccount Is Nothing Then Return ""
        Return moBroker.DefaultAccount.AccountName
    End Function

    ''' <summary>The SDK's stops by name (the editor offers them).</summary>
    Friend ReadOnly Property Stops() As SortedList
        Get
            Return mcolStops
        End Get
    End Property

    Friend ReadOnly Property OTUtility() As IOTUtility
        Get
            Return moOTUtility
        End Get
    End Property

    Friend Function StopNames() As List(Of String)
        Dim colNames As New List(Of String)
        If mcolStops IsNot Nothing Then
            For Each sName As String In mcolStops.Keys
                colNames.Add(sName)
            Next
        End If
        Return colNames
    End Function

    Friend Function CreateStop(ByVal sName As String) As CStopBase
        If mcolStops Is Nothing OrElse moOTUtility Is Nothing OrElse Not mcolStops.ContainsKey(sName) Then Return Nothing
        Return moOTUtility.CreateStop(CStr(mcolStops(sName)))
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

    ''' <summary>
    ''' The template of the traded signal's strategy: the signals are the profile's best strategy's,
    ''' which 084's LoadStrategies clears and nothing in the program sets, so they are the analysis'
    ''' "All Strategies" (109 CSignalWatch.GetCurrentSignalsAndPatterns), of no one template.
    ''' Nothing: the callers fall back to the default template.
    ''' </summary>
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

    ''' <summary>No positions are gathered: only TradePlanState asks, and nothing in the program asks for a plan's state.</summary>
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
        Dim atSymbols() As tSymbol = Nothing
        If colPositions Is Nothing Then Exit Sub
        For Each oManager As IPositionManager In colPositions.Positions
            sGrouping = If(oManager.Grouping, "")
            sKey = CTradePlanUtils.CreateKey(sBroker, oManager.AccountName, oManager.Symbol, oManager.Country, oManager.Exchange, oManager.SymbolType)
            If sGrouping.StartsWith(GROUP_BASKET, StringComparison.OrdinalIgnoreCase) Then
                mcolBaskets(sKey) = sGrouping.Substring(GROUP_BASKET.Length)
                Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
                mcolBasketHeld(sKey) = oIni.LoadData(INI_SECTION_BASKET_HELD, sKey, 0.0F)
                mcolBasketNet(sKey) = oIni.LoadData(INI_SECTION_BASKET_NET, sKey, 0.0F)
                oIni.Dispose()
            ElseIf sGrouping.StartsWith(GROUP_THROTTLE, StringComparison.OrdinalIgnoreCase) Then
                tTrade = New TypeThrottleTrade
                tTrade.sBroker = sBroker
                tTrade.sAccount = oManager.AccountName
                ' The symbol's group and name as the focus list holds them (read once), its side, quantity and last price as its position.
                If atSymbols Is Nothing AndAlso goWorld IsNot Nothing Then goWorld.GetAllSymbols(atSymbols)
                tTrade.oSymbol = If(atSymbols, New tSymbol() {}).FirstOrDefault(Function(t) String.Compare(t.sSymbol, oManager.Symbol, True) = 0)
                If oManager.NumPositions > 0 Then
                    With oManager.Positions(0)
                        tTrade.bLong = .AggregateQuantity > 0
                        tTrade.nQuantity = CInt(Math.Abs(.AggregateQuantity))
                        tTrade.dLastPrice = .LastPrice
                        tTrade.dFundsNeeded = tTrade.nQuantity * .LastPrice
                        tTrade.nPeriodicity = .Periodicity
                        tTrade.nCompression = .Compression
                    End With
                End If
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
        Dim sID As String = Nothing
        Return If(mcolBaskets.TryGetValue(PositionKey(sBroker, oPosition), sID), sID, "")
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
                Dim sTemplate As String = If(String.IsNullOrEmpty(tTrade.sTradePlan), sTradePlan, tTrade.sTradePlan)
                Dim tKept As TypeThrottleTrade = tTrade
                Dim tBefore As TypeThrottleTrade = Nothing
                Dim bHeldBefore As Boolean = mcolThrottleTrades.TryGetValue(sKey, tBefore)
                If Not bUseCustomThrottleID OrElse String.IsNullOrEmpty(tKept.sThrottleID) Then tKept.sThrottleID = sTemplate
                ' The trade is the throttle's before it is placed, so that its position is saved with the throttle's grouping.
                mcolThrottleTrades(sKey) = tKept
                If Not PlaceTrade(tTrade, sTemplate, IOrder.enuTimeInForce.enuDay, sError) Then
                    If bHeldBefore Then mcolThrottleTrades(sKey) = tBefore Else mcolThrottleTrades.Remove(sKey)
                    SyvaNo.CLogUtils.LogIt(TL("The throttle trade on '%1' could not be placed: %2", tTrade.oSymbol.sSymbol, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' One trade of the throttle or of a basket: the entry of a plan from the template (when it
    ''' exists) for the trade's quantity, else a market order good for nTIF; sError says why it was
    ''' not placed.
    ''' </summary>
    Private Function PlaceTrade(ByVal tTrade As TypeThrottleTrade, ByVal sTemplate As String, ByVal nTIF As IOrder.enuTimeInForce, ByRef sError As String) As Boolean
        Dim nAction As IOrder.enuOrderAction = If(tTrade.bLong, IOrder.enuOrderAction.enuBuy, IOrder.enuOrderAction.enuSellShort)
        If Not String.IsNullOrEmpty(sTemplate) AndAlso mcolTemplates.ContainsKey(sTemplate) Then
            Dim oPlan As ITradePlan = PlanFromTemplate(sTemplate, tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType, tTrade.nPeriodicity, tTrade.nCompression, nAction, tTrade.nQuantity, sError)
            Return oPlan IsNot Nothing AndAlso StartPlan(oPlan)
        End If
        Dim oDetails As New CTypePlaceOrderDetails
        oDetails.sAccountName = tTrade.sAccount
        oDetails.sSymbol = tTrade.oSymbol.sSymbol
        oDetails.nSymbolType = tTrade.oSymbol.nSymbolType
        oDetails.nPeriodicity = tTrade.nPeriodicity
        oDetails.nCompression = tTrade.nCompression
        oDetails.nOrderAction = nAction
        oDetails.nOrderTIF = nTIF
        oDetails.fQuantity = tTrade.nQuantity
        oDetails.dLastPrice = tTrade.dLastPrice
        Return PlaceMarketOrder(oDetails, sError)
    End Function

    ''' <summary>Places the order at market on the default route; sError says why it was not placed.</summary>
    Private Function PlaceMarketOrder(ByVal oDetails As CTypePlaceOrderDetails, ByRef sError As String) As Boolean
        oDetails.nOrderType = IOrder.enuOrderType.enuMarket
        oDetails.sOrderRoute = COrderUtils.DefaultRoute
        ' The broker hands back the order's token, or on failure the reason in its place.
        Dim sToken As String = ""
        If moBroker.PlaceOrder(oDetails, sToken, Nothing) Then Return True
        sError = sToken
        Return False
    End Function

    ''' <summary>
    ''' The basket's trades (Trade Basket of the focus list): each symbol joins the basket before
    ''' its trade is placed, so that its position is grouped with the basket, and the quantity it
    ''' held before is kept for Close Basket to leave; market orders stay until filled or the
    ''' basket is closed. The number placed.
    ''' </summary>
    Friend Function TradeBasket(ByVal sBasket As String, ByVal colTrades As List(Of TypeThrottleTrade), ByVal sTemplate As String, ByRef sError As String) As Integer
        Dim nPlaced As Integer
        Dim sKey As String
        Dim fHeld As Single
        Dim fNet As Single
        If moBroker Is Nothing Then Return 0
        For Each tTrade As TypeThrottleTrade In colTrades
            sKey = CTradePlanUtils.CreateKey(msBroker, tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType)
            ' What the symbol held before its first basket, and the baskets' part so far (none for one joining now).
            If mcolBaskets.ContainsKey(sKey) Then
                fHeld = mcolBasketHeld(sKey) : fNet = mcolBasketNet(sKey)
            Else
                fHeld = HeldQuantity(OpenPosition(tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType)) : fNet = 0
            End If
            mcolBaskets(sKey) = sBasket
            If PlaceTrade(tTrade, sTemplate, IOrder.enuTimeInForce.enuGTC, sError) Then
                nPlaced += 1
                SetBasketHeld(sKey, fHeld, fNet + If(tTrade.bLong, tTrade.nQuantity, -tTrade.nQuantity))
            Else
                mcolBaskets.Remove(sKey)
                SyvaNo.CLogUtils.LogIt(TL("The basket trade on '%1' could not be placed: %2", tTrade.oSymbol.sSymbol, sError), SyvaNo.CLogUtils.enuLogFrequency.enuNormal)
            End If
        Next
        Return nPlaced
    End Function

    ''' <summary>
    ''' The open throttle's choke (its ChokeValue, in points or a percent of the price) becomes the
    ''' stop of each throttle trade held: below a long position's last price, above a short's. A
    ''' trailing choke only moves a stop toward the price.
    ''' </summary>
    Public Sub SetChokeToPrivoTraTrades() Implements ITradePlanManager.SetChokeToPrivoTraTrades
        Dim oManager As IPositionManager
        Dim tTrade As TypeThrottleTrade
        Dim dStop As Double
        If moThrottle Is Nothing OrElse moBroker Is Nothing OrElse moBroker.OpenPositionCollection Is Nothing Then Exit Sub
        For Each sKey As String In New List(Of String)(mcolThrottleTrades.Keys)
            tTrade = mcolThrottleTrades(sKey)
            oManager = moBroker.OpenPositionCollection.Position(tTrade.sAccount, tTrade.oSymbol.sSymbol, tTrade.oSymbol.sCountry, tTrade.oSymbol.sExchange, tTrade.oSymbol.nSymbolType)
            If oManager Is Nothing OrElse oManager.NumPositions = 0 OrElse oManager.Positions(0).LastPrice <= 0 Then Continue For
            tTrade.dLastPrice = oManager.Positions(0).LastPrice
            tTrade.bLong = oManager.Positions(0).AggregateQuantity > 0
            dStop = If(moThrottle.ChokeInPoints, moThrottle.ChokeValue, tTrade.dLastPrice * moThrottle.ChokeValue / 100)
            dStop = If(tTrade.bLong, tTrade.dLastPrice - dStop, tTrade.dLastPrice + dStop)
            If tTrade.dChokeStop = 0 OrElse Not moThrottle.TrailingChoke OrElse If(tTrade.bLong, dStop > tTrade.dChokeStop, dStop < tTrade.dChokeStop) Then
                tTrade.dChokeStop = dStop
                tTrade.dChokeUpdate = Now
            End If
            mcolThrottleTrades(sKey) = tTrade
        Next
    End Sub

    ''' <summary>Closes the positions of one throttle group (or all) in the account.</summary>
    Public Sub CloseThrottleTrades(ByVal bAllThrottleTrades As Boolean, ByVal sThrottleID As String, ByVal sAccount As String) Implements ITradePlanManager.CloseThrottleTrades
        Dim colClose As New SortedList(Of String, TypeThrottleTrade)
        For Each oPair As KeyValuePair(Of String, TypeThrottleTrade) In mcolThrottleTrades
            If String.Equals(oPair.Value.sAccount, sAccount, StringComparison.OrdinalIgnoreCase) AndAlso (bAllThrottleTrades OrElse oPair.Value.sThrottleID = sThrottleID) Then colClose.Add(oPair.Key, oPair.Value)
        Next
        SubmitPrivoTraTrades(colClose, True, "", False)
    End Sub

    ''' <summary>
    ''' Closes one basket (or all) in the account: each symbol's unfilled orders are cancelled, its
    ''' plan taken off and what the basket bought sold at market (the whole position where nothing
    ''' was held before); a symbol leaves the basket once it holds no position of the basket's.
    ''' </summary>
    Public Sub CloseBasket(ByVal bAllBaskets As Boolean, ByVal sBasket As String, ByVal sAccount As String) Implements ITradePlanManager.CloseBasket
        Dim sError As String = ""
        Dim asKey() As String
        Dim nType As enuSymbolType
        Dim oManager As IPositionManager
        Dim fHeld As Single
        Dim fRest As Single
        Dim fNet As Single
        If moBroker Is Nothing Then Exit Sub
        For Each oPair As KeyValuePair(Of String, String) In New List(Of KeyValuePair(Of String, String))(mcolBaskets)
            ' The key as CTradePlanUtils.CreateKey makes it: broker;account;symbol;country;exchange;type.
            asKey = oPair.Key.Split(";"c)
            If String.Equals(asKey(1), sAccount, StringComparison.OrdinalIgnoreCase) AndAlso (bAllBaskets OrElse oPair.Value = sBasket) Then
                nType = CType(CInt(asKey(5)), enuSymbolType)
                moBroker.CancelOrders(asKey(1), asKey(2), asKey(3), asKey(4), nType, sError)
                UnapplyTradePlan(asKey(1), asKey(2), asKey(3), asKey(4), nType, sError)
                oManager = OpenPosition(asKey(1), asKey(2), asKey(3), asKey(4), nType)
                fHeld = 0
                mcolBasketHeld.TryGetValue(oPair.Key, fHeld)
                If oManager Is Nothing OrElse (fHeld = 0 AndAlso moBroker.CloseEntirePosition(asKey(1), asKey(2), asKey(3), asKey(4), nType, True, sError)) Then
                    mcolBaskets.Remove(oPair.Key)
                ElseIf fHeld <> 0 Then
                    ' The position held before the basket stays: the symbol leaves the basket
                    ' before the sale of the rest, so the position keeps no basket grouping.
                    mcolBaskets.Remove(oPair.Key)
                    ' On the side of the baskets' net part: bought, only what stands above the quantity
                    ' held before is sold; sold short, only what stands below it is covered; else nothing is.
                    fRest = HeldQuantity(oManager) - fHeld
                    fNet = 0
                    mcolBasketNet.TryGetValue(oPair.Key, fNet)
                    If (fRest > 0) <> (fNet > 0) Then fRest = 0
                    If SellBasketPart(oManager.Positions(0), fRest, sError) Then SaveGrouping(oManager) Else mcolBaskets(oPair.Key) = oPair.Value
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The position's grouping saved as it stands now, and the position's update told to the
    ''' broker's position events (a fill does both too; nothing sold, nothing else would).
    ''' </summary>
    Private Sub SaveGrouping(ByVal oManager As IPositionManager)
        If moBrokerageDB Is Nothing Then Exit Sub
        Using oPositionData As New SyvaNo.CPositionDatabase(msBroker, moBrokerageDB)
            oPositionData.SetAndSaveGrouping(msBroker, Me, oManager, oManager.Positions(0))
        End Using
        If NotifyManager IsNot Nothing Then NotifyManager.NotifyPositionEvent(msBroker, SyvaNo.CNotificationManager.enuPositionEvent.enuPositionUpdated, oManager.Positions(0))
    End Sub

    Private Function OpenPosition(ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As enuSymbolType) As IPositionManager
        If moBroker.OpenPositionCollection Is Nothing Then Return Nothing
        Return moBroker.OpenPositionCollection.Position(sAccount, sSymbol, sCountry, sExchange, nType)
    End Function

    ''' <summary>The quantity held before the basket and the baskets' net part, also in the brokerage settings, where SetGroupings finds them after a restart.</summary>
    Private Sub SetBasketHeld(ByVal sKey As String, ByVal fHeld As Single, ByVal fNet As Single)
        mcolBasketHeld(sKey) = fHeld
        mcolBasketNet(sKey) = fNet
        Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
        oIni.SaveData(INI_SECTION_BASKET_HELD, sKey, fHeld)
        oIni.SaveData(INI_SECTION_BASKET_NET, sKey, fNet)
        oIni.Dispose()
    End Sub

    Private Shared Function HeldQuantity(ByVal oManager As IPositionManager) As Single
        If oManager Is Nothing OrElse oManager.NumPositions = 0 Then Return 0
        Return oManager.Positions(0).AggregateQuantity
    End Function

    ''' <summary>Sells (a short: covers) fQuantity of the position at market; nothing to sell is done.</summary>
    Private Function SellBasketPart(ByVal oPosition As IPosition, ByVal fQuantity As Single, ByRef sError As String) As Boolean
        If fQuantity = 0 Then Return True
        Dim oDetails As New CTypePlaceOrderDetails
        oDetails.sAccountName = oPosition.AccountName
        oDetails.sSymbol = oPosition.Symbol
        oDetails.nSymbolType = oPosition.SymbolType
        oDetails.nPeriodicity = oPosition.Periodicity
        oDetails.nCompression = oPosition.Compression
        oDetails.nOrderAction = If(fQuantity > 0, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover)
        oDetails.nOrderTIF = IOrder.enuTimeInForce.enuGTC
        oDetails.fQuantity = Math.Abs(fQuantity)
        oDetails.dLastPrice = oPosition.LastPrice
        Return PlaceMarketOrder(oDetails, sError)
    End Function

    ''' <summary>The broker's numbers of the orders the plans have sent (those that are numbers).</summary>
    Public Function TradeIDs() As List(Of Long) Implements ITradePlanManager.TradeIDs
        Dim colIDs As New List(Of Long)
        Dim nID As Long
        For Each oPlan As ITradePlan In mcolPlans.Values
            For Each oOrder As ITradePlanOrder In CType(oPlan, CTradePlan).AllOrders
                If oOrder.OrderSubmitted AndAlso Long.TryParse(oOrder.OrderNumber, nID) AndAlso Not colIDs.Contains(nID) Then colIDs.Add(nID)
            Next
        Next
        Return colIDs
    End Function
#End Region

#Region "Windows and charts"
    Public Function CreateTradePlan(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal nOrderAction As IOrder.enuOrderAction, ByVal sProfile As String, ByVal bDragging As Boolean, ByVal bAllowAutoTrade As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlan
        Return CreateTradePlanAuto(oDP, nEntryRec, dEntryPrice, sProfile, DefaultTemplate, "", nOrderAction, 0, False, sError)
    End Function
    Public Function CreateTradePlanFromChart(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal dEntryPrice As Double, ByVal sProfile As String, ByVal oOrder As CTypePlaceOrderDetails, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTradePlanFromChart
        Return CreateTradePlanAuto(oDP, nEntryRec, dEntryPrice, sProfile, DefaultTemplate, oOrder.sAccountName, oOrder.nOrderAction, oOrder.fQuantity, False, sError)
    End Function
    ''' <summary>
    ''' The order joins the chart's running plan as a condition of the step being worked that sends
    ''' it at once (its stop and limit prices kept as offsets from the last price); the plan is
    ''' worked at once.
    ''' </summary>
    Public Function AddOrderToTradePlan(ByVal oDP As CNSDPBase, ByVal oOrder As CTypePlaceOrderDetails) As Boolean Implements ITradePlanManager.AddOrderToTradePlan
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        If oPlan Is Nothing OrElse oPlan.CurrentStep < 0 OrElse oPlan.CurrentStep >= oPlan.Steps.Count Then Return False
        Dim dPrice As Double = If(oOrder.dLastPrice <> 0, oOrder.dLastPrice, LastPrice(oPlan))
        Dim oCondition As ITradeCondition = frmTradePlanEditor.NewOrderCondition(oOrder.nOrderAction)
        With oCondition.Orders(0)
            .OrderType = oOrder.nOrderType
            .OrderTIF = oOrder.nOrderTIF
            .OrderRoute = oOrder.sOrderRoute
            .QuantityPercent = 0
            .Quantity = oOrder.fQuantity
            .StopOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitPoints
            .LimitOffsetUnit = IOrder.enuOffsetUnit.enuOffsetUnitPoints
            .StopOffset = Math.Abs(oOrder.dStopPrice - dPrice)
            .StopOffsetDirection = If(oOrder.dStopPrice >= dPrice, IOrder.enuOffsetDirection.enuAboveClose, IOrder.enuOffsetDirection.enuBelowClose)
            .LimitOffset = Math.Abs(oOrder.dLimitPrice - dPrice)
            .LimitOffsetDirection = If(oOrder.dLimitPrice >= dPrice, IOrder.enuOffsetDirection.enuAboveClose, IOrder.enuOffsetDirection.enuBelowClose)
        End With
        oCondition.NextStep = oPlan.CurrentStep + 1
        If oCondition.NextStep >= oPlan.Steps.Count Then oCondition.NextStep = 0
        oPlan.Steps(oPlan.CurrentStep).Conditions.Add(oCondition)
        ProcessPlan(oPlan, dPrice)
        Return True
    End Function

    ''' <summary>The open editor and what it edits: a symbol's key for a running plan, "" for a template.</summary>
    Private Shared mfrmEditor As frmTradePlanEditor
    Private Shared msEditKey As String = ""

    Private Function RunEditor(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByVal bEntryType As Boolean, ByVal sOriginalName As String, ByVal sCaption As String, ByVal bReadOnly As Boolean, ByVal sEditKey As String) As Boolean
        UpdateSDKCollections()
        mfrmEditor = New frmTradePlanEditor
        msEditKey = sEditKey
        Try
            Return mfrmEditor.Edit(Me, oTemplate, nEntryType, bEntryType, sOriginalName, sCaption, bReadOnly)
        Finally
            mfrmEditor.Dispose()
            mfrmEditor = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The editor on a template the manager keeps (sOriginalName "" for a new one); on OK it is
    ''' saved, and a renamed template leaves its old file (and stays the default if it was).
    ''' </summary>
    Private Function EditAndSave(ByVal oTemplate As ITradePlanTemplate, ByVal sOriginalName As String, ByVal bFulcrum As Boolean, ByRef sError As String) As Boolean
        Dim nEntry As ITradePlan.enuEntryType
        Dim bDefault As Boolean = sOriginalName.Length > 0 AndAlso String.Equals(DefaultTemplate, sOriginalName, StringComparison.OrdinalIgnoreCase)
        If Not RunEditor(oTemplate, nEntry, False, sOriginalName, If(bFulcrum, TL("Fulcrum Trade Plan Template"), TL("Trade Plan Template")), False, "") Then Return False
        If Not SaveTemplate(oTemplate, sError) Then Return False
        If sOriginalName.Length > 0 AndAlso Not String.Equals(sOriginalName, oTemplate.TemplateName, StringComparison.OrdinalIgnoreCase) Then
            DeleteTemplate(sOriginalName)
            If bDefault Then SetDefaultTemplate(oTemplate.TemplateName)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The running plan of the chart's symbol in the account, in the editor (bAddStop first gives
    ''' its current step a stop condition that closes the position); on OK the plan takes the
    ''' edited steps, keeps what was already sent and filled, and is worked at dCurrentPrice.
    ''' </summary>
    Public Function EditTradePlan(ByVal sAccount As String, ByVal oDP As CNSDPBase, ByVal dCurrentPrice As Double, ByVal bAddStop As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.EditTradePlan
        Dim oPlan As ITradePlan
        Dim oTemplate As ITradePlanTemplate = EmptyTemplate()
        Dim nEntry As ITradePlan.enuEntryType
        If oDP Is Nothing Then Return False
        oPlan = ActiveTradePlan(If(String.IsNullOrEmpty(sAccount) AndAlso moBroker IsNot Nothing AndAlso moBroker.DefaultAccount IsNot Nothing, moBroker.DefaultAccount.AccountName, sAccount), oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
        If oPlan Is Nothing Then
            sError = TL("'%1' has no active trade plan.", oDP.Symbol)
            Return False
        End If
        oTemplate.TemplateName = oPlan.TradePlanBase
        oTemplate.LongPlan = CloneTradePlan(oPlan)
        If bAddStop AndAlso StopNames.Count > 0 Then
            Dim oCondition As ITradeCondition = frmTradePlanEditor.NewOrderCondition(If(oPlan.LongSide, IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuCover))
            oCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth
            oCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop
            oCondition.Stop = CreateStop(StopNames(0))
            oTemplate.LongPlan.Steps(oPlan.CurrentStep).Conditions.Add(oCondition)
        End If
        If Not RunEditor(oTemplate, nEntry, False, Nothing, TL("Trade Plan - %1", oDP.Symbol), False, Key(oPlan)) Then Return False
        oPlan.Steps.Clear()
        oPlan.Steps.AddRange(oTemplate.LongPlan.Steps)
        oPlan.IdentifyLegs()
        ProcessPlan(oPlan, If(dCurrentPrice <> 0, dCurrentPrice, LastPrice(oPlan)))
        Return True
    End Function
    ''' <summary>A new template of the target in the editor, saved under the name given there.</summary>
    Public Function CreateTemplate(ByVal nTarget As ITradePlanTemplate.enuTemplateTarget, ByRef sError As String) As Boolean Implements ITradePlanManager.CreateTemplate
        Return EditAndSave(OneStepTemplate("", nTarget), "", False, sError)
    End Function
    ''' <summary>The named template in the editor, saved on OK.</summary>
    Public Function EditTemplate(ByVal sTemplate As String, ByVal bFulcrum As Boolean, ByRef sError As String) As Boolean Implements ITradePlanManager.EditTemplate
        Dim oTemplate As ITradePlanTemplate = TradePlanTemplate(sTemplate)
        If oTemplate Is Nothing Then
            sError = TL("The trade plan template '%1' does not exist.", sTemplate)
            Return False
        End If
        Return EditAndSave(oTemplate, oTemplate.TemplateName, bFulcrum, sError)
    End Function
    ''' <summary>The caller's template in the editor; on OK oTemplate is the edited copy (nothing is saved).</summary>
    Public Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByVal bFulcrum As Boolean) As Boolean Implements ITradePlanManager.EditTemplate
        Dim nEntry As ITradePlan.enuEntryType
        Return EditCopy(oTemplate, nEntry, False, TL("Trade Plan Template"), False)
    End Function
    ''' <summary>A strategy block's template and the sides it enters, in the editor (a read-only block's can't be changed).</summary>
    Public Function EditTemplate(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByVal sStrategyName As String, ByVal bFulcrum As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal bBlockReadOnly As Boolean) As Boolean Implements ITradePlanManager.EditTemplate
        Return EditCopy(oTemplate, nEntryType, True, If(String.IsNullOrEmpty(sStrategyName), TL("Trade Plan"), TL("Trade Plan - %1", sStrategyName)), bBlockReadOnly)
    End Function
    ''' <summary>A copy of the template (a new one of one step for none) in the editor; on OK oTemplate becomes the copy.</summary>
    Private Function EditCopy(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByVal bEntryType As Boolean, ByVal sCaption As String, ByVal bReadOnly As Boolean) As Boolean
        Dim oEdited As ITradePlanTemplate = If(oTemplate Is Nothing, OneStepTemplate("", ITradePlanTemplate.enuTemplateTarget.enuStocksFutures), CloneTemplate(oTemplate))
        If Not RunEditor(oEdited, nEntryType, bEntryType, Nothing, sCaption, bReadOnly, "") Then Return False
        oTemplate = oEdited
        Return True
    End Function
    ''' <summary>The templates' window: the templates listed, a new one made, one edited, deleted or made the default.</summary>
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
    ''' <summary>Closes the editor of the symbol's running plan, when open (its changes are dropped).</summary>
    Public Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements ITradePlanManager.CloseEditSession
        If mfrmEditor IsNot Nothing AndAlso msEditKey.Length > 0 AndAlso msEditKey.EndsWith(";" & sSymbol & ";" & sCountry & ";" & sExchange & ";" & CInt(nSymbolType), StringComparison.OrdinalIgnoreCase) Then mfrmEditor.Close()
    End Sub
    ''' <summary>Closes the open editor, whatever it edits (its changes are dropped).</summary>
    Public Sub CloseAnyEditSession() Implements ITradePlanManager.CloseAnyEditSession
        If mfrmEditor IsNot Nothing Then mfrmEditor.Close()
    End Sub
    ''' <summary>The stop of a condition of the chart's plan: its name, parameters and level now.</summary>
    Public Sub ShowStopDetails(ByVal oDP As CNSDPBase, ByVal nStep As Integer, ByVal nStopIndex As Integer) Implements ITradePlanManager.ShowStopDetails
        Dim oPlan As ITradePlan = ChartPlan(oDP)
        If oPlan Is Nothing OrElse nStep < 0 OrElse nStep >= oPlan.Steps.Count OrElse nStopIndex < 0 OrElse nStopIndex >= oPlan.Steps(nStep).Conditions.Count Then Exit Sub
        Dim oCondition As ITradeCondition = oPlan.Steps(nStep).Conditions(nStopIndex)
        Dim tInfo As ITradeCondition.TypeStopInfo = oCondition.StopInfo
        Dim sText As String = TL("Step %1: %2", CStr(nStep + 1), oCondition.ConditionSummary)
        For nIndex As Integer = 0 To tInfo.nNumParams - 1
            sText &= vbNewLine & tInfo.asParamNames(nIndex) & " = " & CStr(tInfo.afParamValues(nIndex))
        Next
        Dim dLevel, dNext As Double
        Dim fThreshold As Single
        Dim nExitRec, nActiveBar As Integer
        Dim bActive As Boolean
        If oCondition.Stop IsNot Nothing AndAlso oDP.NumRec > 0 Then
            oCondition.TestTickStop(oDP, If(moOTUtility Is Nothing, Nothing, moOTUtility.IndicatorLib), oPlan.LongSide, oDP.FindRecordByDate(oPlan.StartDate), oPlan.GetRecentOrderLevel(oPlan.UnderlyerLegID, oDP, oDP.NumRec - 1),
                                    oDP.Close(oDP.NumRec - 1), Nothing, Nothing, Nothing, nExitRec, dLevel, dNext, fThreshold, bActive, nActiveBar)
            sText &= vbNewLine & TL("Stop level: %1", dLevel.ToString("0.00##"))
        End If
        MessageBox.Show(sText, TL("Stop Details"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>The trade plans' script folder (what compiling a Trade Plans block's rules left there) is removed, at the start and the end.</summary>
    Public Sub ClearVBAFolder() Implements ITradePlanManager.ClearVBAFolder
        Dim sFolder As String = Path.Combine(modAppUtils.AppPath, "VBA", "TradePlans")
        If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
    End Sub
    Default Public ReadOnly Property GraphObject(ByVal sChartID As String) As CGraphBase Implements ITradePlanManager.GraphObject
        Get
            Return Nothing
        End Get
    End Property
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
    ''' <summary>
    ''' A new lab session (088 CLabControl) deleted the lab client's accounts with their positions
    ''' and plans: the throttle trades and baskets its connect took back from those positions go too.
    ''' </summary>
    Public Sub StartLabSession() Implements ITradePlanManager.StartLabSession
        mcolThrottleTrades.Clear()
        mcolBaskets.Clear()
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
    ''' <summary>The Trade Basket window on the group's symbols (the default broker trades them).</summary>
    Public Sub DisplayBasketUI(ByVal sGroup As String, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByRef asName() As String) Implements ITradePlanManager.DisplayBasketUI
        Using oWindow As New frmBasket
            oWindow.Initialize(sGroup, asSymbol, asCountry, asExchange, anSymbolType, asName)
            oWindow.ShowDialog()
        End Using
    End Sub
#End Region

End Class
