Imports System.Collections.Generic

''' <summary>
''' The fulcrums of a broker's accounts, kept in the brokerage database's Fulcrums table. The
''' chart editing and the fulcrum analysis belong to the chart and strategy parts that call them.
''' </summary>
Public Class CFulcrumManager
    Implements IFulcrumManager

    Private ReadOnly moBrokerageDB As DAO.Database
    Private ReadOnly msBroker As String
    Private ReadOnly mcolFulcrums As New SortedList

    Friend Sub New(ByVal oBrokerageDB As DAO.Database, ByVal sBroker As String)
        moBrokerageDB = oBrokerageDB
        msBroker = sBroker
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

    ' The chart editor and the fulcrum analysis are not part of this engine: the members below
    ' answer that nothing was done.
    Public Sub AddFulcrum(ByVal oGraph As IOTGraph, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, ByVal dCreationDate As Date, ByVal sProfile As String) Implements IFulcrumManager.AddFulcrum
    End Sub
    Public Sub BringEditorToFront() Implements IFulcrumManager.BringEditorToFront
    End Sub
    Public Function UpdateFulcrum(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements IFulcrumManager.UpdateFulcrum
        Return False
    End Function
    Public Function EditFulcrum(ByVal nFulcrumID As Integer, ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase, ByVal sProfile As String) As Boolean Implements IFulcrumManager.EditFulcrum
        Return False
    End Function
    Public Function EditStrategyFulcrum(ByRef oFulcrum As IFulcrum, ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType, ByRef sPositionLong As String, ByRef sPositionShort As String, ByVal sPath As String, ByVal sUniqueID As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal bBlockReadOnly As Boolean) As Boolean Implements IFulcrumManager.EditStrategyFulcrum
        Return False
    End Function
    Public Function AnalyzeFulcrum(ByVal oFulcrum As IFulcrum, ByVal oDP As CNSDPBase, ByVal nActivatedRec As Integer, ByVal nCurrentRec As Integer, ByVal bStrategyBlock As Boolean, ByRef fOrderCushionLevel As Single) As IOrder.enuOrderAction Implements IFulcrumManager.AnalyzeFulcrum
        Return IOrder.enuOrderAction.enuNoAction
    End Function
    Public Function CalculateFulcrumLevels(ByVal oFulcrum As IFulcrum, ByVal oDP As CNSDPBase, ByVal dCalcDate As Date, ByVal nActivatedRec As Integer) As Boolean Implements IFulcrumManager.CalculateFulcrumLevels
        Return False
    End Function
    Public Sub EstablishFulcrumLevels(ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal fPositionLong As Single, ByVal fPositionShort As Single, ByRef oFulcrum As IFulcrum) Implements IFulcrumManager.EstablishFulcrumLevels
    End Sub
    Public Sub CloseEditSession(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IFulcrumManager.CloseEditSession
    End Sub
    Public Sub CloseAnyEditSession() Implements IFulcrumManager.CloseAnyEditSession
    End Sub
    Public Function UpdateGraph(ByVal oDP As CNSDPBase, ByVal oGraph As IOTGraph) As Boolean Implements IFulcrumManager.UpdateGraph
        Return False
    End Function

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
