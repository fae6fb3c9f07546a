Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The world (goWorld): the profile's symbols and groups, as its focus list (the FocusList table
''' of the profile's database) holds them, and everything else the profile knows (its timeframes,
''' test periods, mode, settings), which the profile itself answers (CProfile, whose own symbol
''' members ask the world). The 3-D view of the symbols that the world once drew is not rebuilt:
''' the symbols are shown in charts.
''' </summary>
Public Class CWorld
    Implements IWorld

    Private Const TABLE_FOCUSLIST As String = "FocusList"
    ''' <summary>The signal statistics the analysis writes per symbol (103 CProfile.GetUpdateStatsSQL takes those the table has).</summary>
    Private Const STATS_COLUMNS As String = "[Sig] LONG, [ADV] LONG, [Bars] LONG, [SigType] LONG, [AdvisorCutoff] LONG, [Strategy] TEXT(255), [SigRunDate] DATETIME, " &
        "[BTHR] LONG, [BTAPR] LONG, [BTProfPct] LONG, [BTNL] LONG, [BTNS] LONG, [BTNT] LONG, [BTPL] LONG, [BTPS] LONG, [BTPT] LONG, [BTZS] LONG, [BTTDays] LONG, " &
        "[FTHR] LONG, [FTAPR] LONG, [FTProfPct] LONG, [FTNL] LONG, [FTNS] LONG, [FTNT] LONG, [FTPL] LONG, [FTPS] LONG, [FTPT] LONG, [FTZS] LONG, [FTTDays] LONG, " &
        "[ATR] SINGLE, [BPY] LONG, [GSig] LONG, [GSigCount] SINGLE, [Fulcrum] LONG, [PAT] TEXT(50), [PName] TEXT(255), [STR] SHORT, [PD] SHORT, [DSSRank] LONG"
    Private ReadOnly moProfile As CProfile
    Private ReadOnly moLaunch As CVTLaunch
    Private msSelectedGroup As String = String.Empty

    Friend Sub New(ByVal oProfile As CProfile, ByVal oLaunch As CVTLaunch)
        moProfile = oProfile
        moLaunch = oLaunch
    End Sub

    Private ReadOnly Property Profile() As IWorld
        Get
            Return moProfile
        End Get
    End Property

    ''' <summary>
    ''' The profile database's focus list, made when the profile is new: a symbol a row, with its
    ''' country, exchange, type, name, group (NVIndustry), trading session and data source.
    ''' </summary>
    Friend Shared Sub CreateTables(ByVal oDB As DAO.Database)
        For Each oTable As DAO.TableDef In oDB.TableDefs
            If String.Compare(oTable.Name, TABLE_FOCUSLIST, True) = 0 Then Exit Sub
        Next
        oDB.Execute("CREATE TABLE [FocusList] ([Symbol] TEXT(50), [Country] TEXT(10), [Exchange] TEXT(50), [ExchangeName] TEXT(50), [Type] SHORT, [Name] TEXT(255), [BaseSymbol] TEXT(50), " &
                    "[NVIndustry] TEXT(255), [TradeSession] SHORT, [WatchList] BIT, [DataSource] TEXT(50), [DataPath] TEXT(255), [DisplaySymbol] TEXT(50), [DisplayGroup] TEXT(255), " & STATS_COLUMNS & ")")
    End Sub

    ''' <summary>The focus list's rows as symbols (sGroup from NVIndustry).</summary>
    Private Function ReadSymbols(ByVal sWhere As String, ByVal ParamArray aoValues() As Object) As List(Of tSymbol)
        Dim colSymbols As New List(Of tSymbol)
        Dim oQuery As DAO.QueryDef = Query("SELECT * FROM [FocusList]" & sWhere & " ORDER BY [NVIndustry], [Symbol]", aoValues)
        Dim rs As DAO.Recordset = oQuery.OpenRecordset()
        Do While Not rs.EOF
            Dim tSymbol As New tSymbol
            tSymbol.sSymbol = CStr(rs.Fields("Symbol").Value)
            tSymbol.sDisplaySymbol = goGlobals.DisplaySymbol(tSymbol.sSymbol)
            tSymbol.sCountry = NullText(rs.Fields("Country").Value)
            tSymbol.sExchange = NullText(rs.Fields("ExchangeName").Value)
            tSymbol.nSymbolType = CType(If(IsDBNull(rs.Fields("Type").Value), 0, rs.Fields("Type").Value), enuSymbolType)
            tSymbol.sName = NullText(rs.Fields("Name").Value)
            tSymbol.sGroup = NullText(rs.Fields("NVIndustry").Value)
            colSymbols.Add(tSymbol)
            rs.MoveNext()
        Loop
        rs.Close()
        Return colSymbols
    End Function

    ''' <summary>A query of the profile's database, its values given as the parameters [par1], [par2]... in order.</summary>
    Private Shared Function Query(ByVal sSQL As String, ByVal aoValues() As Object, Optional ByVal oDB As DAO.Database = Nothing) As DAO.QueryDef
        Dim oQuery As DAO.QueryDef = If(oDB, goGlobals.gdbProfile).CreateQueryDef("", sSQL)
        For nIndex As Integer = 0 To aoValues.Length - 1
            oQuery.Parameters("par" & (nIndex + 1)).Value = aoValues(nIndex)
        Next
        Return oQuery
    End Function

    Private Shared Function NullText(ByVal vValue As Object) As String
        Return If(IsDBNull(vValue) OrElse vValue Is Nothing, String.Empty, CStr(vValue))
    End Function

    ''' <summary>The data source the symbol's row names (else the data settings' service, else the program's own store).</summary>
    Friend Sub GetDataSource(ByVal sSymbol As String, ByRef sDataSource As String, ByRef sDataPath As String)
        Dim rs As DAO.Recordset = Query("SELECT [DataSource], [DataPath] FROM [FocusList] WHERE [Symbol] = [par1]", {sSymbol}).OpenRecordset()
        If Not rs.EOF Then
            sDataSource = NullText(rs.Fields("DataSource").Value)
            sDataPath = NullText(rs.Fields("DataPath").Value)
        End If
        rs.Close()
        If Len(sDataSource) = 0 Then sDataSource = CType(moLaunch, IOTProcessCallback).GetDefaultDataSource()
        ' A data file named within the program folder (Data\ACME.csv) is found there.
        If Len(sDataPath) > 0 AndAlso Not IO.Path.IsPathRooted(sDataPath.Replace("\", "/")) Then sDataPath = VelnoMex.modAppUtils.AppPath & sDataPath
    End Sub

    ''' <summary>
    ''' The symbols' last signals of a strategy in a timeframe, from the strategy's focus list table
    ''' (FocusList_strategy_periodicity_compression, its Sig column: the masked signal); none before the analysis made it.
    ''' </summary>
    Friend Function StrategySignals(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Dictionary(Of String, Integer)
        Dim colSignals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim sTable As String = "FocusList_" & sStrategy & "_" & CInt(nPeriodicity) & "_" & nCompression
        For Each oTable As DAO.TableDef In goGlobals.gdbProfile.TableDefs
            If String.Compare(oTable.Name, sTable, True) <> 0 Then Continue For
            Dim rs As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset("SELECT [Symbol], [Sig] FROM [" & oTable.Name & "]")
            Do While Not rs.EOF
                colSignals(CStr(rs.Fields("Symbol").Value)) = CInt(If(IsDBNull(rs.Fields("Sig").Value), 0, rs.Fields("Sig").Value))
                rs.MoveNext()
            Loop
            rs.Close()
        Next
        Return colSignals
    End Function

    Friend Const LONG_SIGNALS As enuSignals = enuSignals.enuSignalsPendingLong Or enuSignals.enuSignalsLong Or enuSignals.enuSignalsReinforcingLong Or enuSignals.enuSignalsTradingLong
    Friend Const SHORT_SIGNALS As enuSignals = enuSignals.enuSignalsPendingShort Or enuSignals.enuSignalsShort Or enuSignals.enuSignalsReinforcingShort Or enuSignals.enuSignalsTradingShort

    ''' <summary>
    ''' The signal of a masked signal code (103 modSignals' ID_ codes, as StrategySignals gives
    ''' them): Pending (Enter), New, Reinforcing (X) or Trading (In), long or short; none for Exit,
    ''' No Signal, a dash or no code.
    ''' </summary>
    Friend Shared Function SignalOfCode(ByVal nCode As Integer) As enuSignals
        Select Case nCode
            Case ID_ENTER_LONG : Return enuSignals.enuSignalsPendingLong
            Case ID_ENTER_SHORT : Return enuSignals.enuSignalsPendingShort
            Case ID_LONG : Return enuSignals.enuSignalsLong
            Case ID_SHORT : Return enuSignals.enuSignalsShort
            Case ID_XLONG : Return enuSignals.enuSignalsReinforcingLong
            Case ID_XSHORT : Return enuSignals.enuSignalsReinforcingShort
            Case ID_IN_LONG : Return enuSignals.enuSignalsTradingLong
            Case ID_IN_SHORT : Return enuSignals.enuSignalsTradingShort
        End Select
        Return enuSignals.enuSignalsNone
    End Function

    ''' <summary>A symbol charted from outside the profile joins it (in the group of its type).</summary>
    Friend Sub AddToProfile(ByVal tSymbol As tSymbol)
        With tSymbol
            AddSymbol(.sSymbol, .sCountry, .sExchange, .nSymbolType, .sName, .sSymbol, .sGroup, 0, CType(moLaunch, IOTProcessCallback).GetDefaultDataSource(), "", False, False, True)
        End With
    End Sub

#Region "The symbols and groups"
    Public Function GetAllSymbols(ByRef atSymbols() As tSymbol) As Integer Implements IWorld.GetAllSymbols
        atSymbols = ReadSymbols("").ToArray()
        Return atSymbols.Length
    End Function

    ''' <summary>The groups (one entry a group, its name in sSymbol and sGroup).</summary>
    Public Function GetAllGroups(ByRef atGroups() As tSymbol) As Integer Implements IWorld.GetAllGroups
        Dim colGroups As New List(Of tSymbol)
        For Each sGroup As String In ReadSymbols("").Select(Function(t) t.sGroup).Where(Function(s) Len(s) > 0).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim tGroup As New tSymbol
            tGroup.sSymbol = sGroup : tGroup.sDisplaySymbol = sGroup : tGroup.sName = sGroup : tGroup.sGroup = sGroup
            tGroup.nSymbolType = enuSymbolType.enuSymbolTypeGroup
            colGroups.Add(tGroup)
        Next
        atGroups = colGroups.ToArray()
        Return atGroups.Length
    End Function

    ''' <summary>The focus list shows every group.</summary>
    Public Function GetMainFocusListGroups(ByRef atGroups() As tSymbol) As Integer Implements IWorld.GetMainFocusListGroups
        Return GetAllGroups(atGroups)
    End Function

    ''' <summary>The second list (the selected group's symbols) lists no groups of its own.</summary>
    Public Function GetSecondFocusListGroups(ByRef atGroups() As tSymbol) As Integer Implements IWorld.GetSecondFocusListGroups
        atGroups = New tSymbol() {}
        Return 0
    End Function

    ''' <summary>The symbols the user added to the profile (those of the selected group when one is selected).</summary>
    Public Function GetMySymbols(ByRef atSymbols() As tSymbol) As Integer Implements IWorld.GetMySymbols
        If Len(msSelectedGroup) = 0 Then Return GetAllSymbols(atSymbols)
        atSymbols = ReadSymbols(" WHERE [NVIndustry] = [par1]", msSelectedGroup).ToArray()
        Return atSymbols.Length
    End Function

    Public Function GroupExists(ByVal sGroup As String) As Boolean Implements IWorld.GroupExists
        Return ReadSymbols(" WHERE [NVIndustry] = [par1]", sGroup).Count > 0
    End Function

    Public Function FindSymbolEx(ByVal sSymbol As String, ByRef sBaseSymbol As String, ByRef sName As String, ByRef sCountry As String, ByRef sExchange As String, ByRef sGroup As String, ByRef nSymbolType As enuSymbolType) As Boolean Implements IWorld.FindSymbolEx
        Dim colSymbols As List(Of tSymbol) = ReadSymbols(" WHERE [Symbol] = [par1]", sSymbol)
        If colSymbols.Count = 0 Then Return False
        With colSymbols(0)
            sBaseSymbol = .sSymbol : sName = .sName : sCountry = .sCountry : sExchange = .sExchange
            sGroup = .sGroup : nSymbolType = .nSymbolType
        End With
        Return True
    End Function

    ''' <summary>A symbol joins the group in the focus list (the group too, when new); False when it was in that group already (a symbol may stand in several groups).</summary>
    Public Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As Integer, ByVal sName As String, ByVal sBaseSymbol As String, ByVal sGroup As String, ByVal nTradeSession As Integer, ByVal sDataSource As String, ByVal sDataPath As String, ByRef bGroupAdded As Boolean, ByRef bSymbolAlreadyExists As Boolean, ByVal bUpdateWorld As Boolean) As Boolean Implements IWorld.AddSymbol
        bSymbolAlreadyExists = ReadSymbols(" WHERE [Symbol] = [par1] AND [Country] = [par2] AND [ExchangeName] = [par3]", sSymbol, sCountry, sExchange).Any(Function(t) String.Compare(t.sGroup, If(sGroup, ""), True) = 0)
        If bSymbolAlreadyExists Then Return False
        bGroupAdded = Len(sGroup) > 0 AndAlso Not GroupExists(sGroup)
        Query("PARAMETERS [par4] SHORT, [par7] SHORT; INSERT INTO [FocusList] ([Symbol], [Country], [Exchange], [ExchangeName], [Type], [Name], [NVIndustry], [TradeSession], [DataSource], [DataPath], [BaseSymbol], [WatchList]) " &
              "VALUES ([par1], [par2], [par3], [par3], [par4], [par5], [par6], [par7], [par8], [par9], [par10], 0)",
              {sSymbol, sCountry, sExchange, nType, sName, sGroup, nTradeSession, sDataSource, sDataPath, sBaseSymbol}).Execute()
        ' The symbols database knows each symbol of the focus list (the analysis reads its row there): a new
        ' one joins its type's table (CSymbol.AddNew, all strategies), a stock also the Stocks list (AllStocks).
        If Not goGlobals.gdbSymbols Is Nothing Then
            Using oSymbol As New VTProcess110.CSymbol
                If oSymbol.AddNew(sSymbol, sName, CType(nType, enuSymbolType), sExchange, sCountry) AndAlso nType = enuSymbolType.enuSymbolTypeStock Then
                    Query("PARAMETERS [par4] SHORT; INSERT INTO [AllStocks] ([Symbol], [Country], [Exchange], [Type], [Name], [NVIndustry], [TradeSession]) VALUES ([par1], [par2], [par3], [par4], [par5], '', 0)",
                          {sSymbol, sCountry, sExchange, nType, sName}, goGlobals.gdbSymbols).Execute()
                End If
            End Using
        End If
        If bUpdateWorld Then UpdateWorld(True)
        Return True
    End Function

    ''' <summary>The symbol leaves the group (it stays in its other groups).</summary>
    Public Sub RemoveSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As Integer, ByVal sGroup As String, ByVal bUpdateWorld As Boolean) Implements IWorld.RemoveSymbol
        Query("DELETE FROM [FocusList] WHERE [Symbol] = [par1] AND [Country] = [par2] AND [ExchangeName] = [par3] AND ([NVIndustry] = [par4] OR ([NVIndustry] Is Null AND [par4] = ''))", {sSymbol, sCountry, sExchange, If(sGroup, "")}).Execute()
        If bUpdateWorld Then UpdateWorld(True)
    End Sub

    Public Sub RemoveGroup(ByVal sGroup As String, ByVal bUpdateWorld As Boolean) Implements IWorld.RemoveGroup
        Query("DELETE FROM [FocusList] WHERE [NVIndustry] = [par1]", {sGroup}).Execute()
        If String.Compare(msSelectedGroup, sGroup, True) = 0 Then msSelectedGroup = String.Empty
        If bUpdateWorld Then UpdateWorld(True)
    End Sub

    ''' <summary>The group selected in the focus list (its charts, its popup menu).</summary>
    Friend Property SelectedGroup() As String
        Get
            Return msSelectedGroup
        End Get
        Set(ByVal sGroup As String)
            msSelectedGroup = If(sGroup, String.Empty)
        End Set
    End Property

    Public Function IsGroupSelected() As Boolean Implements IWorld.IsGroupSelected
        Return Len(msSelectedGroup) > 0
    End Function

    ''' <summary>The group is selected and its first symbol charted.</summary>
    Public Sub ChartGroup(ByVal sGroup As String) Implements IWorld.ChartGroup
        msSelectedGroup = sGroup
        Dim atSymbols() As tSymbol = Nothing
        If GetMySymbols(atSymbols) > 0 AndAlso Not moLaunch.Main Is Nothing Then moLaunch.Main.ReplaceChart(atSymbols(0).sSymbol, True, False)
    End Sub

    ''' <summary>The group's data object (the data server's group symbol).</summary>
    Public Function GetRTDataGroup(ByVal sGroup As String) As IOTRTData Implements IWorld.GetRTDataGroup
        If Not GroupExists(sGroup) Then Return Nothing
        Return VTProcess110.modMain.goDataServer.GetReference(sGroup, "", "", enuSymbolType.enuSymbolTypeGroup, Nothing)
    End Function

    Public Function IsSymbolsListEditable() As Boolean Implements IWorld.IsSymbolsListEditable
        Return Profile.IsSymbolsListEditable()
    End Function

    ''' <summary>The charts show what changed in the profile's symbols (the focus list's title and charts).</summary>
    Public Sub UpdateWorld(ByVal bForced As Boolean) Implements IWorld.UpdateWorld
        If moLaunch.Main Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moLaunch.Main.Windows.Values
            If bForced Then oWindow.Render() Else oWindow.RenderIfDirty()
        Next
    End Sub

    ''' <summary>The charts' plots are made anew (after the strategies or the templates changed).</summary>
    Public Sub UpdatePlots() Implements IWorld.UpdatePlots
        If moLaunch.Main Is Nothing Then Exit Sub
        For Each oWindow As CChartWindow In moLaunch.Main.Windows.Values
            oWindow.Rebind()
        Next
    End Sub

    ''' <summary>The transform (the symbols' layout by their analysis) is redone: the world is drawn again.</summary>
    Public Sub Transform() Implements IWorld.Transform
        UpdateWorld(True)
    End Sub

    ''' <summary>A click on a vote (a bar of a chart's analysis): the chart goes to that bar's date.</summary>
    Public Sub ClickVote(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal nRec As Integer, ByVal oDP As IOTDP, ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IWorld.ClickVote
        If moLaunch.Main Is Nothing OrElse moLaunch.Main.ActiveChart Is Nothing OrElse oDP Is Nothing Then Exit Sub
        If nRec < 0 OrElse nRec >= oDP.NumRec Then Exit Sub
        CType(moLaunch.Main.ActiveChart.Chart, IGalmeLia).RightDate = oDP.Date(nRec)
        moLaunch.Main.ActiveChart.Render()
    End Sub

    ''' <summary>The symbol's position changed (the brokerage wrote it into the symbol's Pos field): the charts are drawn again, the focus list shows it.</summary>
    Public Sub SetPosition(ByVal sSymbol As String, ByVal nValue As Integer) Implements IWorld.SetPosition
        UpdateWorld(True)
        If Not moLaunch.Main Is Nothing Then moLaunch.Main.RefreshFocusList()
    End Sub

    Public Sub SetindIcatorValue(ByVal sSymbol As String, ByVal sIndicator As String, ByVal fValue As Single) Implements IWorld.SetindIcatorValue
        Profile.SetindIcatorValue(sSymbol, sIndicator, fValue)
    End Sub
#End Region

#Region "What the profile answers"
    Public Property Name() As String Implements IWorld.Name
        Get
            Return Profile.Name
        End Get
        Set(ByVal sName As String)
            Profile.Name = sName
        End Set
    End Property

    Public ReadOnly Property BTLength() As Integer Implements IWorld.BTLength
        Get
            Return Profile.BTLength
        End Get
    End Property

    Public ReadOnly Property FTLength() As Integer Implements IWorld.FTLength
        Get
            Return Profile.FTLength
        End Get
    End Property

    Public ReadOnly Property MinPeriodicity() As enuPeriodicity Implements IWorld.MinPeriodicity
        Get
            Return Profile.MinPeriodicity
        End Get
    End Property

    Public ReadOnly Property MinCompression() As Short Implements IWorld.MinCompression
        Get
            Return Profile.MinCompression
        End Get
    End Property

    Public Function GetAnalyzeSettings(ByVal oTP As INSTradePeriodPC, ByVal nMinPeriodicity As enuPeriodicity, ByVal nMinCompression As Short, ByRef tSettings As TypeAnalyzeSettings) As Boolean Implements IWorld.GetAnalyzeSettings
        Return Profile.GetAnalyzeSettings(oTP, nMinPeriodicity, nMinCompression, tSettings)
    End Function

    Public ReadOnly Property ProfileMode() As enuProfileMode Implements IWorld.ProfileMode
        Get
            Return Profile.ProfileMode
        End Get
    End Property

    Public ReadOnly Property IsEODProfile() As Boolean Implements IWorld.IsEODProfile
        Get
            Return Profile.IsEODProfile
        End Get
    End Property

    Public ReadOnly Property IsRTProfile() As Boolean Implements IWorld.IsRTProfile
        Get
            Return Profile.IsRTProfile
        End Get
    End Property

    Public ReadOnly Property IsTestProfile() As Boolean Implements IWorld.IsTestProfile
        Get
            Return Profile.IsTestProfile
        End Get
    End Property

    Public Function PCAnalyzed(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IWorld.PCAnalyzed
        Return Profile.PCAnalyzed(nPeriodicity, nCompression)
    End Function

    Public ReadOnly Property NumPCS() As Integer Implements IWorld.NumPCS
        Get
            Return Profile.NumPCS
        End Get
    End Property

    Public Sub PCByIndex(ByVal nIndex As Integer, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef bAnalyzeStrategies As Boolean, ByRef bAnalyzePatterns As Boolean) Implements IWorld.PCByIndex
        Profile.PCByIndex(nIndex, nPeriodicity, nCompression, bAnalyzeStrategies, bAnalyzePatterns)
    End Sub

    Public Sub ResetDataLoadStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IWorld.ResetDataLoadStatistics
        Profile.ResetDataLoadStatistics(nPeriodicity, nCompression)
    End Sub

    Public Function AddIndicatorColumnToConfigDatabase(ByVal sDatabaseField As String, ByVal sColumnName As String, ByVal sDescription As String, ByVal nPosition As Integer, ByVal sSettings As String, ByVal bProfile As Boolean, ByVal bGlobal As Boolean, ByVal bEasyView As Boolean) As Boolean Implements IWorld.AddIndicatorColumnToConfigDatabase
        Return Profile.AddIndicatorColumnToConfigDatabase(sDatabaseField, sColumnName, sDescription, nPosition, sSettings, bProfile, bGlobal, bEasyView)
    End Function

    Public Function RemoveColumnFromConfigDatabase(ByVal sColumnName As String, ByVal bProfile As Boolean, ByVal bGlobal As Boolean, ByVal bEasyView As Boolean) As Boolean Implements IWorld.RemoveColumnFromConfigDatabase
        Return Profile.RemoveColumnFromConfigDatabase(sColumnName, bProfile, bGlobal, bEasyView)
    End Function

    Public Function GetIndicatorColumns(ByRef asFields() As String, ByRef asSettings() As String) As Integer Implements IWorld.GetIndicatorColumns
        Return Profile.GetIndicatorColumns(asFields, asSettings)
    End Function

    Public Sub CheckSymbolsDataSource(ByVal sService As String) Implements IWorld.CheckSymbolsDataSource
        Profile.CheckSymbolsDataSource(sService)
    End Sub

    Public Sub ReInitialize() Implements IWorld.ReInitialize
        Profile.ReInitialize()
    End Sub

    Public Sub LoadGroupTraderSettings(ByVal bETF As Boolean, ByRef tSettings As TypeGroupTraderSettings) Implements IWorld.LoadGroupTraderSettings
        Profile.LoadGroupTraderSettings(bETF, tSettings)
    End Sub

    Public Sub SaveGroupTraderSettings(ByVal bETF As Boolean, ByRef tSettings As TypeGroupTraderSettings) Implements IWorld.SaveGroupTraderSettings
        Profile.SaveGroupTraderSettings(bETF, tSettings)
    End Sub

    Public Sub SaveNTBPeriodsSettings() Implements IWorld.SaveNTBPeriodsSettings
        Profile.SaveNTBPeriodsSettings()
    End Sub

    Public Property AnalyzeFormingBars() As Boolean Implements IWorld.AnalyzeFormingBars
        Get
            Return Profile.AnalyzeFormingBars
        End Get
        Set(ByVal bValue As Boolean)
            Profile.AnalyzeFormingBars = bValue
        End Set
    End Property

    Public Property AnalyzePriorToCompletion() As Boolean Implements IWorld.AnalyzePriorToCompletion
        Get
            Return Profile.AnalyzePriorToCompletion
        End Get
        Set(ByVal bValue As Boolean)
            Profile.AnalyzePriorToCompletion = bValue
        End Set
    End Property

    Public Property LongSignalColor() As Integer Implements IWorld.LongSignalColor, IVTUserInterface.LongSignalColor
        Get
            Return Profile.LongSignalColor
        End Get
        Set(ByVal nColor As Integer)
            Profile.LongSignalColor = nColor
        End Set
    End Property

    Public Property ShortSignalColor() As Integer Implements IWorld.ShortSignalColor, IVTUserInterface.ShortSignalColor
        Get
            Return Profile.ShortSignalColor
        End Get
        Set(ByVal nColor As Integer)
            Profile.ShortSignalColor = nColor
        End Set
    End Property

    ''' <summary>The analysis of the main timeframe has run on every symbol's last bar, and no symbol waits for it (the process layer's answer).</summary>
    Public ReadOnly Property AnalysisComplete() As Boolean Implements IWorld.AnalysisComplete
        Get
            Return New VTProcess110.CProcessGlobals().AnalysisComplete()
        End Get
    End Property

    ''' <summary>No symbol waits to be processed.</summary>
    Public ReadOnly Property AnalysisQueueIsEmpty() As Boolean Implements IWorld.AnalysisQueueIsEmpty
        Get
            Return moLaunch.Main Is Nothing OrElse moLaunch.Main.QueuedSymbols = 0
        End Get
    End Property

    ''' <summary>The latest bar of the timeframe over the world's symbols, as the data server holds them (1/1/1900: none yet).</summary>
    Public Function DataLastBar(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date Implements IWorld.DataLastBar
        Return VTProcess110.modMain.goDataServer.DataLastBar(nPeriodicity, nCompression)
    End Function
#End Region
End Class
