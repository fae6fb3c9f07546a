Imports System.Collections.Generic

''' <summary>
''' The fulcrums of a broker's accounts, kept in the brokerage database's Fulcrums table: those
''' drawn on charts, and the fulcrum of a strategy's Fulcrum block; their levels and cushions, and
''' the analysis of a bar into a fulcrum's trade.
''' </summary>
Public Class CFulcrumManager
    Implements IFulcrumManager
    Implements INSAnalyzeNotify

    Private ReadOnly moBrokerageDB As DAO.Database
    Private ReadOnly msBroker As String
    Private ReadOnly mcolFulcrums As New SortedList
    ''' <summary>The broker's trade plan manager: the fulcrums' templates and account.</summary>
    Private ReadOnly moTradePlanManager As CTradePlanManager

    Friend Sub New(ByVal oBrokerageDB As DAO.Database, ByVal sBroker As String, ByVal oTradePlanManager As CTradePlanManager)
        moBrokerageDB = oBrokerageDB
        msBroker = sBroker
        moTradePlanManager = oTradePlanManager
        Load()
    End Sub

    ''' <summary>Reads the broker's fulcrums: each column into the fulcrum's property of that name.</summary>
    Private Sub Load()
        Dim oQuery As DAO.QueryDef
        Dim oRS As DAO.Recordset
        Dim oFulcrum As IFulcrum
        If moBrokerageDB Is Nothing OrElse Not CDBUtils.TableExists(moBrokerageDB, "Fulcrums") Then Exit Sub
        oQuery = moBrokerageDB.CreateQueryDef("", "Parameters [parBroker] Text; Select * From [Fulcrums] Where [Broker] = [parBroker]")
        oQuery.Parameters("parBroker").Value = msBroker
        oRS = oQuery.OpenRecordset()
        Do Until oRS.EOF
            oFulcrum = New CFulcrum
            For Each oField As DAO.Field In oRS.Fields
                Dim oProperty = GetType(CFulcrum).GetProperty(oField.Name)
                If oProperty IsNot Nothing AndAlso oProperty.CanWrite AndAlso Not IsDBNull(oField.Value) Then
                    oProperty.SetValue(oFulcrum, Convert.ChangeType(oField.Value, If(oProperty.PropertyType.IsEnum, [Enum].GetUnderlyingType(oProperty.PropertyType), oProperty.PropertyType)), Nothing)
                End If
            Next
            mcolFulcrums(oFulcrum.FulcrumID) = oFulcrum
            oRS.MoveNext()
        Loop
        oRS.Close()
        oQuery.Close()
    End Sub

    Public Function Fulcrums() As SortedList Implements IFulcrumManager.Fulcrums
        Return mcolFulcrums
    End Function

    Public Function FulcrumLoaded(ByVal nFulcrumID As Integer) As Boolean Implements IFulcrumManager.FulcrumLoaded
        Return mcolFulcrums.ContainsKey(nFulcrumID)
    End Function

    Public Function ActiveFulcrumExists(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IFulcrumManager.ActiveFulcrumExists
        For Each oFulcrum As IFulcrum In mcolFulcrums.Values
            If oFulcrum.Active AndAlso String.Equals(oFulcrum.Symbol, sSymbol, StringComparison.OrdinalIgnoreCase) AndAlso oFulcrum.Country = sCountry AndAlso
               oFulcrum.Exchange = sExchange AndAlso oFulcrum.SymbolType = nSymbolType Then Return True
        Next
        Return False
    End Function

    Public Function InitializeFulcrum() As IFulcrum Implements IFulcrumManager.InitializeFulcrum
        Return New CFulcrum With {.Broker = msBroker, .State = IFulcrum.enuFulcrumState.enuActive}
    End Function

    Public Function DeleteFulcrum(ByVal nFulcrumID As Integer) As Boolean Implements IFulcrumManager.DeleteFulcrum
        If Not mcolFulcrums.ContainsKey(nFulcrumID) Then Return False
        Dim oQuery As DAO.QueryDef = moBrokerageDB.CreateQueryDef("", "Parameters [parID] Long; Delete From [Fulcrums] Where [FulcrumID] = [parID]")
        oQuery.Parameters("parID").Value = nFulcrumID
        oQuery.Execute()
        oQuery.Close()
        mcolFulcrums.Remove(nFulcrumID)
        Return True
    End Function

    ''' <summary>Removes every fulcrum of the broker (a reset of the paper accounts clears them).</summary>
    Public Function ClearFulcrums() As Boolean Implements IFulcrumManager.ClearFulcrums
        If moBrokerageDB IsNot Nothing AndAlso CDBUtils.TableExists(moBrokerageDB, "Fulcrums") Then
            Dim oQuery As DAO.QueryDef = moBrokerageDB.CreateQueryDef("", "Parameters [parBroker] Text; Delete From [Fulcrums] Where [Broker] = [parBroker]")
            oQuery.Parameters("parBroker").Value = msBroker
            oQuery.Execute()
            oQuery.Close()
        End If
        mcolFulcrums.Clear()
        Return True
    End Function

    ''' <summary>The state of the symbol's first active fulcrum in a chart's trade plan state.</summary>
    Public Sub FulcrumState(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tStateInfo As ITradePlan.TypeTradePlanState) Implements IFulcrumManager.FulcrumState
        Dim tFulcrum As ITradePlan.TypeTradePlanStateFulcrum
        For Each oFulcrum As IFulcrum In mcolFulcrums.Values
            If oFulcrum.Active AndAlso String.Equals(oFulcrum.Symbol, sSymbol, StringComparison.OrdinalIgnoreCase) AndAlso oFulcrum.SymbolType = nSymbolType Then
                tFulcrum.nID = oFulcrum.FulcrumID
                tFulcrum.bArmed = oFulcrum.State = IFulcrum.enuFulcrumState.enuArmed
                tFulcrum.nArmedCondition = oFulcrum.ArmedCondition
                tFulcrum.nTradeCondition = oFulcrum.TradeCondition
                tFulcrum.fLevel = oFulcrum.FulcrumLevel
                tFulcrum.fUpperTradingLevel = oFulcrum.TradingUpperCushionLevel
                tFulcrum.fLowerTradingLevel = oFulcrum.TradingLowerCushionLevel
                tFulcrum.nPeriodicity = oFulcrum.Periodicity
                tFulcrum.nCompression = oFulcrum.Compression
                tStateInfo.AddFulcrum(tFulcrum)
                tStateInfo.bFulcrum = True
            End If
        Next
    End Sub

    ''' <summary>A price inside the fulcrum's cushion arms it for the side it trades.</summary>
    Public Function Armed(ByVal oFulcrum As IFulcrum, ByVal fPrice As Single, ByVal fFulcrumLowerCushionLevel As Single, ByVal fFulcrumUpperCushionLevel As Single, ByVal bLong As Boolean) As Boolean Implements IFulcrumManager.Armed
        If oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.enuLong AndAlso Not bLong Then Return False
        If oFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.enuShort AndAlso bLong Then Return False
        Return fPrice >= fFulcrumLowerCushionLevel AndAlso fPrice <= fFulcrumUpperCushionLevel
    End Function

    ''' <summary>The program's one fulcrum list, showing the fulcrums of the manager that opened it last.</summary>
    Private Shared mfrmFulcrumList As frmFulcrumList

    ''' <summary>Shows the fulcrum list of this broker's fulcrums (the open one is filled again and brought forward).</summary>
    Public Sub ShowFulcrumList() Implements IFulcrumManager.ShowFulcrumList
        If mfrmFulcrumList Is Nothing OrElse mfrmFulcrumList.IsDisposed Then mfrmFulcrumList = New frmFulcrumList
        mfrmFulcrumList.Initialize(Me)
        mfrmFulcrumList.Show()
        mfrmFulcrumList.Activate()
    End Sub

#Region "Chart fulcrums"
    ''' <summary>The fulcrum a chart's fulcrum drawing stands for (its tag is the fulcrum's ID).</summary>
    Private Function GraphFulcrum(ByVal oGraph As IOTGraph) As IFulcrum
        If oGraph Is Nothing Then Return Nothing
        Dim nID As Integer = CInt(Val(oGraph.GetProperties(enuFulcrumProp.enuLinePropTag)))
        If Not mcolFulcrums.ContainsKey(nID) Then Return Nothing
        Return CType(mcolFulcrums(nID), IFulcrum)
    End Function

    ''' <summary>The drawing's two points and cushions into the fulcrum.</summary>
    Private Shared Sub FromGraph(ByVal oGraph As IOTGraph, ByVal oFulcrum As IFulcrum)
        With oFulcrum
            .Date1 = CDate(oGraph.GetProperties(enuFulcrumProp.enuLinePropDate1))
            .Date2 = CDate(oGraph.GetProperties(enuFulcrumProp.enuLinePropDate2))
            .Price1 = CSng(oGraph.GetProperties(enuFulcrumProp.enuLinePropPrice1))
            .Price2 = CSng(oGraph.GetProperties(enuFulcrumProp.enuLinePropPrice2))
            .TradingCushionActive = CBool(oGraph.GetProperties(enuFulcrumProp.enuLinePropTradingCushionActive))
            .TradingCushion = CSng(oGraph.GetProperties(enuFulcrumProp.enuLinePropTradingCushion))
            .TradingCushionUnit = CType(CInt(oGraph.GetProperties(enuFulcrumProp.enuLinePropTradingCushionUnit)), IOrder.enuOffsetUnit)
            .FulcrumCushionActive = CBool(oGraph.GetProperties(enuFulcrumProp.enuLinePropFulcrumCushionActive))
            .FulcrumCushion = CSng(oGraph.GetProperties(enuFulcrumProp.enuLinePropFulcrumCushion))
            .FulcrumCushionUnit = CType(CInt(oGraph.GetProperties(enuFulcrumProp.enuLinePropFulcrumCushionUnit)), IOrder.enuOffsetUnit)
            .ATRPeriods = CInt(oGraph.GetProperties(enuFulcrumProp.enuLinePropATRPeriods))
            .TradeCondition = CType(CInt(oGraph.GetProperties(enuFulcrumProp.enuLinePropTradeCondition)), IFulcrum.enuFulcrumTradeCondition)
        End With
    End Sub

    ''' <summary>
    ''' A fulcrum drawn on a chart becomes the broker's fulcrum on the symbol: its points and
    ''' cushions from the drawing, the default account and template, active from dCreationDate; it
    ''' is stored and the drawing tagged with its ID.
    ''' </summary>
    Public Sub AddFulcrum(ByVal oGraph As IOTGraph, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, ByVal dCreationDate As Date, ByVal sProfile As String) Implements IFulcrumManager.AddFulcrum
        If oGraph Is Nothing OrElse oDP Is Nothing Then Exit Sub
        Dim oFulcrum As IFulcrum = InitializeFulcrum()
        With oFulcrum
            .Symbol = oDP.Symbol
            .Country = oDP.Country
            .Exchange = oDP.Exchange
            .SymbolType = oDP.SymbolType
            .Periodicity = oDP.Periodicity
            .Compression = oDP.Compression
            .DateActivated = dCreationDate
            .TradePlan = moTradePlanManager.DefaultTemplate
            .AccountName = moTradePlanManager.DefaultAccountName
        End With
        FromGraph(oGraph, oFulcrum)
        CalculateFulcrumLevels(oFulcrum, oDP, dCreationDate, oDP.FindRecordByDate(dCreationDate))
        SaveFulcrum(oFulcrum)
        oGraph.SetProperties(enuFulcrumProp.enuLinePropTag, oFulcrum.FulcrumID)
    End Sub

    ''' <summary>The chart's fulcrum editor is modal: nothing stays open to bring forward.</summary>
    Public Sub BringEditorToFront() Implements IFulcrumManager.BringEditorToFront
    End Sub

    ''' <summary>A fulcrum drawing moved or changed: the fulcrum takes its points and cushions, and its levels anew.</summary>
    Public Function UpdateFulcrum(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements IFulcrumManager.UpdateFulcrum
        Dim oFulcrum As IFulcrum = GraphFulcrum(oGraph)
        If oFulcrum Is Nothing OrElse oDP Is Nothing OrElse oDP.NumRec = 0 Then Return False
        FromGraph(oGraph, oFulcrum)
        CalculateFulcrumLevels(oFulcrum, oDP, oDP.Date(oDP.NumRec - 1), oDP.FindRecordByDate(oFulcrum.DateActivated))
        SaveFulcrum(oFulcrum)
        Return True
    End Function

    ''' <summary>The fulcrum's state into its drawing: cushions, trade condition, activation and expiry.</summary>
    Public Function UpdateGraph(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements IFulcrumManager.UpdateGraph
        Dim oFulcrum As IFulcrum = GraphFulcrum(oGraph)
        If oFulcrum Is Nothing Then Return False
        With oFulcrum
            oGraph.SetProperties(enuFulcrumProp.enuLinePropTradingCushionActive, .TradingCushionActive)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropTradingCushion, .TradingCushion)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropTradingCushionUnit, CInt(.TradingCushionUnit))
            oGraph.SetProperties(enuFulcrumProp.enuLinePropFulcrumCushionActive, .FulcrumCushionActive)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropFulcrumCushion, .FulcrumCushion)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropFulcrumCushionUnit, CInt(.FulcrumCushionUnit))
            oGraph.SetProperties(enuFulcrumProp.enuLinePropATRPeriods, .ATRPeriods)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropTradeCondition, CInt(.TradeCondition))
            oGraph.SetProperties(enuFulcrumProp.enuLinePropDateActivated, .DateActivated)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropDateExpired, .DateExpired)
            oGraph.SetProperties(enuFulcrumProp.enuLinePropExpired, .State = IFulcrum.enuFulcrumState.enuExpired)
        End With
        Return True
    End Function

    ''' <summary>A chart's fulcrum in the settings window (with its quantity and template); stored on OK.</summary>
    Public Function EditFulcrum(ByVal nFulcrumID As Integer, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, ByVal sProfile As String) As Boolean Implements IFulcrumManager.EditFulcrum
        Dim sNone As String = ""
        If Not mcolFulcrums.ContainsKey(nFulcrumID) Then Return False
        Dim oFulcrum As IFulcrum = CType(mcolFulcrums(nFulcrumID), IFulcrum).Clone
        Using oWindow As New frmFulcrumSettings
            If Not oWindow.Edit(oFulcrum, TL("Fulcrum - %1", oFulcrum.Symbol), sNone, sNone, Nothing, moTradePlanManager.TemplateNames, False) Then Return False
        End Using
        If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then CalculateFulcrumLevels(oFulcrum, oDP, oDP.Date(oDP.NumRec - 1), oDP.FindRecordByDate(oFulcrum.DateActivated))
        SaveFulcrum(oFulcrum)
        Return True
    End Function

    ''' <summary>
    ''' The Fulcrum block's settings: the fulcrum, where its long and short fulcrums lie and the
    ''' sides it enters, with its template in the trade plan editor (Trade Plan); True on OK.
    ''' </summary>
    Public Function EditStrategyFulcrum(ByRef oFulcrum As IFulcrum, ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByRef sPositionLong As String, ByRef sPositionShort As String, ByVal sPath As String, ByVal sUniqueID As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal bBlockReadOnly As Boolean) As Boolean Implements IFulcrumManager.EditStrategyFulcrum
        Dim oEdited As IFulcrum = oFulcrum.Clone
        Dim oPlan As ITradePlanTemplate = oTemplate
        Dim nEntry As ITradePlan.enuEntryType = nEntryType
        Dim fnEditPlan As Func(Of Boolean) = Function() moTradePlanManager.EditTemplate(oPlan, nEntry, IO.Path.GetFileNameWithoutExtension(sPath), True, delAddParam, bBlockReadOnly)
        Using oWindow As New frmFulcrumSettings
            If Not oWindow.Edit(oEdited, TL("Fulcrum - %1", IO.Path.GetFileNameWithoutExtension(sPath)), sPositionLong, sPositionShort, fnEditPlan, Nothing, bBlockReadOnly) Then Return False
        End Using
        oFulcrum = oEdited
        oTemplate = oPlan
        nEntryType = nEntry
        Return True
    End Function

    ''' <summary>Writes the fulcrum (a new one gets the next ID): each column from the property of its name.</summary>
    Private Sub SaveFulcrum(ByVal oFulcrum As IFulcrum)
        Dim oRS As DAO.Recordset
        If moBrokerageDB Is Nothing Then Exit Sub
        If oFulcrum.FulcrumID > 0 Then DeleteFulcrum(oFulcrum.FulcrumID)
        oRS = moBrokerageDB.OpenRecordset("Select * From [Fulcrums]", DAO.RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        For Each oField As DAO.Field In oRS.Fields
            Dim oProperty = GetType(CFulcrum).GetProperty(oField.Name)
            If oProperty IsNot Nothing AndAlso (oField.Name <> "FulcrumID" OrElse oFulcrum.FulcrumID > 0) Then
                oField.Value = If(oProperty.PropertyType.IsEnum, CInt(oProperty.GetValue(oFulcrum, Nothing)), oProperty.GetValue(oFulcrum, Nothing))
            End If
        Next
        oRS.Update()
        oRS.Close()
        If oFulcrum.FulcrumID = 0 Then
            oRS = moBrokerageDB.OpenRecordset("Select Max([FulcrumID]) As [nID] From [Fulcrums]", DAO.RecordsetTypeEnum.dbOpenSnapshot)
            oFulcrum.FulcrumID = CInt(oRS.Fields("nID").Value)
            oRS.Close()
        End If
        mcolFulcrums(oFulcrum.FulcrumID) = oFulcrum
    End Sub
#End Region

#Region "Levels and analysis"
    ''' <summary>A cushion in price: points, a percent of the level, ATRs at the bar, or pips.</summary>
    Private Shared Function CushionAmount(ByVal fCushion As Single, ByVal nUnit As IOrder.enuOffsetUnit, ByVal fLevel As Single, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal nATRPeriods As Integer) As Single
        Select Case nUnit
            Case IOrder.enuOffsetUnit.enuOffsetUnitPercent : Return fLevel * fCushion / 100
            Case IOrder.enuOffsetUnit.enuOffsetUnitATR : Return fCushion * AverageTrueRange(oDP, nRec, nATRPeriods)
            Case IOrder.enuOffsetUnit.enuOffsetUnitPip : Return fCushion * 0.0001F
            Case IOrder.enuOffsetUnit.enuOffsetUnitPoints : Return fCushion
        End Select
        Return 0
    End Function

    ''' <summary>The average true range of the nPeriods bars up to nRec.</summary>
    Private Shared Function AverageTrueRange(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal nPeriods As Integer) As Single
        Dim dSum, dRange As Double
        Dim nCount As Integer
        If oDP Is Nothing OrElse nRec < 0 OrElse nRec >= oDP.NumRec Then Return 0
        For nIndex As Integer = Math.Max(nRec - Math.Max(nPeriods, 1) + 1, 0) To nRec
            dRange = oDP.High(nIndex) - oDP.Low(nIndex)
            If nIndex > 0 Then dRange = Math.Max(dRange, Math.Max(Math.Abs(oDP.High(nIndex) - oDP.Close(nIndex - 1)), Math.Abs(oDP.Low(nIndex) - oDP.Close(nIndex - 1))))
            dSum += dRange
            nCount += 1
        Next
        Return CSng(dSum / nCount)
    End Function

    ''' <summary>
    ''' The fulcrum's levels at the long and short positions on bar nRec (a position of 0 takes
    ''' the other's): the fulcrum level (the short one for a fulcrum that trades shorts only), the
    ''' zone the fulcrum cushion spans around the positions (a price in it arms the fulcrum), and
    ''' the levels the trading cushion puts above the long position and below the short one (a
    ''' price crossing them fires it).
    ''' </summary>
    Public Sub EstablishFulcrumLevels(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal fPositionLong As Single, ByVal fPositionShort As Single, ByRef oFulcrum As IFulcrum) Implements IFulcrumManager.EstablishFulcrumLevels
        If fPositionLong <= 0 Then fPositionLong = fPositionShort
        If fPositionShort <= 0 Then fPositionShort = fPositionLong
        With oFulcrum
            .FulcrumLevel = If(.TradeCondition = IFulcrum.enuFulcrumTradeCondition.enuShort, fPositionShort, fPositionLong)
            Dim fFulcrumCushion As Single = If(.FulcrumCushionActive, CushionAmount(.FulcrumCushion, .FulcrumCushionUnit, .FulcrumLevel, oDP, nRec, .ATRPeriods), 0)
            Dim fTradingCushion As Single = If(.TradingCushionActive, CushionAmount(.TradingCushion, .TradingCushionUnit, .FulcrumLevel, oDP, nRec, .ATRPeriods), 0)
            .FulcrumUpperCushionLevel = Math.Max(fPositionLong, fPositionShort) + fFulcrumCushion
            .FulcrumLowerCushionLevel = Math.Min(fPositionLong, fPositionShort) - fFulcrumCushion
            .TradingUpperCushionLevel = fPositionLong + fTradingCushion
            .TradingLowerCushionLevel = fPositionShort - fTradingCushion
        End With
    End Sub

    ''' <summary>
    ''' A chart fulcrum's levels on the bar of dCalcDate: the level of its line through its two
    ''' points (Date1, Price1 and Date2, Price2) at that bar, with its cushions; False without the bar.
    ''' </summary>
    Public Function CalculateFulcrumLevels(ByVal oFulcrum As IFulcrum, ByVal oDP As CNSDPBase, ByVal dCalcDate As Date, ByVal nActivatedRec As Integer) As Boolean Implements IFulcrumManager.CalculateFulcrumLevels
        Dim nRec, nRec1, nRec2 As Integer
        Dim fLevel As Single
        If oFulcrum Is Nothing OrElse oDP Is Nothing OrElse oDP.NumRec = 0 Then Return False
        nRec = oDP.FindRecordByDate(dCalcDate)
        If nRec < 0 Then Return False
        nRec1 = oDP.FindRecordByDate(oFulcrum.Date1)
        nRec2 = oDP.FindRecordByDate(oFulcrum.Date2)
        fLevel = oFulcrum.Price1
        If nRec1 >= 0 AndAlso nRec2 > nRec1 Then fLevel = CSng(oFulcrum.Price1 + (oFulcrum.Price2 - oFulcrum.Price1) * (nRec - nRec1) / (nRec2 - nRec1))
        EstablishFulcrumLevels(oDP, nRec, fLevel, fLevel, oFulcrum)
        If Not oFulcrum.AlwaysActive AndAlso oFulcrum.PeriodsActive > 0 AndAlso nActivatedRec >= 0 Then oFulcrum.PeriodsRemaining = Math.Max(oFulcrum.PeriodsActive - (nRec - nActivatedRec), 0)
        Return True
    End Function

    ''' <summary>True when bar nRec crosses the level by the rule: upwards from a close below it (or downwards from one above).</summary>
    Private Shared Function Crosses(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal fLevel As Single, ByVal bUp As Boolean, ByVal nRule As IFulcrum.enuFulcrumTradeRule) As Boolean
        Dim bCloses As Boolean = nRule = IFulcrum.enuFulcrumTradeRule.enuBarClosesThruLevel
        If fLevel <= 0 Then Return False
        If bUp Then Return oDP.Close(nRec - 1) < fLevel AndAlso If(bCloses, oDP.Close(nRec), oDP.High(nRec)) >= fLevel
        Return oDP.Close(nRec - 1) > fLevel AndAlso If(bCloses, oDP.Close(nRec), oDP.Low(nRec)) <= fLevel
    End Function

    ''' <summary>
    ''' The fulcrum on bar nCurrentRec, once past the bar it was activated on: a buy when a long
    ''' fulcrum's price crosses up through its trading level, a short sale when a short one's
    ''' crosses down through its own (fOrderCushionLevel is that level), else no action. A fulcrum
    ''' not always active lapses PeriodsActive bars after its activation; one outside a strategy
    ''' block is fired by its trade.
    ''' </summary>
    Public Function AnalyzeFulcrum(ByVal oFulcrum As IFulcrum, ByVal oDP As CNSDPBase, ByVal nActivatedRec As Integer, ByVal nCurrentRec As Integer, ByVal bStrategyBlock As Boolean, ByRef fOrderCushionLevel As Single) As IOrder.enuOrderAction Implements IFulcrumManager.AnalyzeFulcrum
        Dim nAction As IOrder.enuOrderAction = IOrder.enuOrderAction.enuNoAction
        If oFulcrum Is Nothing OrElse oDP Is Nothing OrElse nCurrentRec <= Math.Max(nActivatedRec, 0) OrElse nCurrentRec >= oDP.NumRec Then Return nAction
        With oFulcrum
            .DateLastAnalyzed = oDP.Date(nCurrentRec)
            If Not .AlwaysActive AndAlso .PeriodsActive > 0 Then
                .PeriodsRemaining = Math.Max(.PeriodsActive - (nCurrentRec - nActivatedRec), 0)
                If .PeriodsRemaining = 0 Then
                    .State = IFulcrum.enuFulcrumState.enuExpired
                    .DateExpired = oDP.Date(nCurrentRec)
                    Return nAction
                End If
            End If
            Dim fLong As Single = If(.TradingUpperCushionLevel > 0, .TradingUpperCushionLevel, .FulcrumLevel)
            Dim fShort As Single = If(.TradingLowerCushionLevel > 0, .TradingLowerCushionLevel, .FulcrumLevel)
            If .TradeCondition <> IFulcrum.enuFulcrumTradeCondition.enuShort AndAlso Crosses(oDP, nCurrentRec, fLong, True, .TradeRule) Then
                nAction = IOrder.enuOrderAction.enuBuy
                fOrderCushionLevel = fLong
            ElseIf .TradeCondition <> IFulcrum.enuFulcrumTradeCondition.enuLong AndAlso Crosses(oDP, nCurrentRec, fShort, False, .TradeRule) Then
                nAction = IOrder.enuOrderAction.enuSellShort
                fOrderCushionLevel = fShort
            End If
            If nAction <> IOrder.enuOrderAction.enuNoAction AndAlso Not bStrategyBlock Then .State = IFulcrum.enuFulcrumState.enuFired
        End With
        Return nAction
    End Function
#End Region

    ''' <summary>The chart's fulcrum editor is modal: no session stays open.</summary>
    Public Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IFulcrumManager.CloseEditSession
    End Sub
    Public Sub CloseAnyEditSession() Implements IFulcrumManager.CloseAnyEditSession
    End Sub

    Public ReadOnly Property Name() As String Implements INSAnalyzeNotify.Name
        Get
            Return "FulcrumManager_" & msBroker
        End Get
    End Property

    ''' <summary>
    ''' The lab's bar (088 CLabControl AdvanceBar) for the chart's fulcrums: nothing in this program
    ''' trades a chart's fulcrum on a bar yet (AnalyzeFulcrum serves only the strategies' Fulcrum
    ''' block, 084 CBlockFulcrum), so the bar has nothing to run here.
    ''' </summary>
    Public Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalOP As Integer, ByVal nPreviousSignalOP As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPrevSignalEnum As enuSignals) Implements INSAnalyzeNotify.NotifyVote
    End Sub
    Public Sub NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef tPatternInfo() As TypePatternInfo) Implements INSAnalyzeNotify.NotifyPattern
    End Sub
    Public Sub NotifyThrottle() Implements INSAnalyzeNotify.NotifyThrottle
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mcolFulcrums.Clear()
    End Sub

End Class

''' <summary>One fulcrum: a level between two chart points with its cushions and trade rules.</summary>
Public Class CFulcrum
    Implements IFulcrum

    Public Property FulcrumID As Integer Implements IFulcrum.FulcrumID
    Public Property State As IFulcrum.enuFulcrumState Implements IFulcrum.State
    Public Property AdjustPosition As Boolean Implements IFulcrum.AdjustPosition
    Public Property ArmWithinZone As Boolean Implements IFulcrum.ArmWithinZone
    Public Property ATRPeriods As Integer Implements IFulcrum.ATRPeriods
    Public Property ArmedCondition As IFulcrum.enuFulcrumTradeCondition Implements IFulcrum.ArmedCondition
    Public Property Broker As String = "" Implements IFulcrum.Broker
    Public Property Symbol As String = "" Implements IFulcrum.Symbol
    Public Property Country As String = "" Implements IFulcrum.Country
    Public Property Exchange As String = "" Implements IFulcrum.Exchange
    Public Property SymbolType As enuSymbolType Implements IFulcrum.SymbolType
    Public Property Periodicity As enuPeriodicity Implements IFulcrum.Periodicity
    Public Property Compression As Short Implements IFulcrum.Compression
    Public Property Date1 As Date Implements IFulcrum.Date1
    Public Property Date2 As Date Implements IFulcrum.Date2
    Public Property DateActivated As Date Implements IFulcrum.DateActivated
    Public Property DateExpired As Date Implements IFulcrum.DateExpired
    Public Property DateLastAnalyzed As Date Implements IFulcrum.DateLastAnalyzed
    Public Property Price1 As Single Implements IFulcrum.Price1
    Public Property Price2 As Single Implements IFulcrum.Price2
    Public Property TradingCushionActive As Boolean Implements IFulcrum.TradingCushionActive
    Public Property TradingCushion As Single Implements IFulcrum.TradingCushion
    Public Property TradingCushionUnit As IOrder.enuOffsetUnit Implements IFulcrum.TradingCushionUnit
    Public Property TradingUpperCushionLevel As Single Implements IFulcrum.TradingUpperCushionLevel
    Public Property TradingLowerCushionLevel As Single Implements IFulcrum.TradingLowerCushionLevel
    Public Property FulcrumCushionActive As Boolean Implements IFulcrum.FulcrumCushionActive
    Public Property FulcrumCushion As Single Implements IFulcrum.FulcrumCushion
    Public Property FulcrumCushionUnit As IOrder.enuOffsetUnit Implements IFulcrum.FulcrumCushionUnit
    Public Property FulcrumUpperCushionLevel As Single Implements IFulcrum.FulcrumUpperCushionLevel
    Public Property FulcrumLowerCushionLevel As Single Implements IFulcrum.FulcrumLowerCushionLevel
    Public Property FulcrumLevel As Single Implements IFulcrum.FulcrumLevel
    Public Property RespectSignalDirection As Boolean Implements IFulcrum.RespectSignalDirection
    Public Property AlwaysActive As Boolean Implements IFulcrum.AlwaysActive
    Public Property PeriodsActive As Integer Implements IFulcrum.PeriodsActive
    Public Property PeriodsRemaining As Integer Implements IFulcrum.PeriodsRemaining
    Public Property AccountName As String = "" Implements IFulcrum.AccountName
    Public Property InitialQuantity As Single Implements IFulcrum.InitialQuantity
    Public Property TradePlan As String = "" Implements IFulcrum.TradePlan
    Public Property ArmedRule As IFulcrum.enuFulcrumArmedRule Implements IFulcrum.ArmedRule
    Public Property TradeRule As IFulcrum.enuFulcrumTradeRule Implements IFulcrum.TradeRule
    Public Property TradeCondition As IFulcrum.enuFulcrumTradeCondition Implements IFulcrum.TradeCondition
    Public Property ReActivateCount As Integer Implements IFulcrum.ReActivateCount

    ''' <summary>Active or armed: not yet fired, traded or expired.</summary>
    Public ReadOnly Property Active As Boolean Implements IFulcrum.Active
        Get
            Return State = IFulcrum.enuFulcrumState.enuActive OrElse State = IFulcrum.enuFulcrumState.enuArmed
        End Get
    End Property

    Public Function Clone() As IFulcrum Implements IFulcrum.Clone
        Return CType(Me.MemberwiseClone, CFulcrum)
    End Function

    Public Function Initialize() As IFulcrum Implements IFulcrum.Initialize
        State = IFulcrum.enuFulcrumState.enuActive
        PeriodsRemaining = PeriodsActive
        Return Me
    End Function

    Public Sub CopyProperties(ByVal oFulcrum As IFulcrum) Implements IFulcrum.CopyProperties
        For Each oProperty In GetType(IFulcrum).GetProperties()
            If oProperty.CanWrite Then oProperty.SetValue(Me, oProperty.GetValue(oFulcrum, Nothing), Nothing)
        Next
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return FulcrumID.CompareTo(CType(obj, IFulcrum).FulcrumID)
    End Function

End Class
