Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110

<ComClass("F340273C-C2D0-4AAB-82BA-CC33D4ED583D", "1249CE65-99BE-42D7-B2CE-37DD698813D7", "6596788E-9A22-4EFF-BC79-59B162D80001")>
Partial Public Class COrders

    ''' <summary>
    ''' COrders keeps each strategy's orders in its own Orders_ table in the results database,
    ''' with one serialized COrderData per symbol. Its statistics are computed over whatever
    ''' LoadOrders or LoadOrdersForSymbol last put into maoOrderData. _SymbolsFilter is a link
    ''' table that InitializeDB rebuilds and Dispose removes.
    ''' </summary>
    Private Const SYMBOLS_FILTER_TABLE As String = "_SymbolsFilter"
    Private Const RESULTS_DB_EXT As String = ".otr"
    Private Const PROFILE_DB_EXT As String = ".vtp"
    Private Const RESULTS_FOLDER As String = "\Results\"
    Private Const PROFILE_FOLDER As String = "\Profiles\"
    Private Const TABLE_NAME_BASE As String = "Orders_"
    ''' <summary>
    ''' These are Friend so other classes can test the profile for these tables. InitializeDB
    ''' prefers _AnalyzedSymbols over _SimulationSymbols.
    ''' </summary>
    Friend Const ANALYZED_SYMBOLS_TABLE As String = "_AnalyzedSymbols"
    Friend Const SIMULATION_SYMBOLS_TABLE As String = "_SimulationSymbols"

    ''' <summary>
    ''' Size of each piece written with AppendChunk in SaveOrderDataToBinary.
    ''' </summary>
    Private Const CHUNK_SIZE As Integer = 16384      '16 * 1024

    Private moDBResults As DAO.Database
    Private moSymbolMgr As CResultSymbolMgr
    Private moConditionMgr As CConditionManager
    Private msTableName As String
    Private mtSettings As TypeAnalyzeSettings
    Private mbBTFilterDisabled As Boolean

    ''' <summary>
    ''' Holds one COrderData per symbol. It is Nothing until a load and after Dispose, and
    ''' entries can be Nothing when a stored OrderData was Null.
    ''' </summary>
    Private maoOrderData() As COrderData

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The results database its order tables live in (see SetResultsDatabase).
    ''' </summary>
    Public Sub New(ByVal oDBResults As DAO.Database)
        MyBase.New()
        SetResultsDatabase(oDBResults)
    End Sub

    ''' <summary>
    ''' Must run before any other member. The symbol and condition managers created here serve
    ''' every table query and the reading and writing of OrderData.
    ''' </summary>
    Public Sub SetResultsDatabase(ByVal oDBResults As DAO.Database)

        Dim sNativeInfo As String = String.Empty

        Try
            moDBResults = oDBResults
            moSymbolMgr = New CResultSymbolMgr(oDBResults)

            moConditionMgr = New CConditionManager(oDBResults)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the _SymbolsFilter link that InitializeDB created in the results database. The
    ''' database reference is only dropped; Close is not called on it here.
    ''' </summary>
    Public Sub Dispose()

        Dim sNativeInfo As String = String.Empty

        Try
            If moSymbolMgr IsNot Nothing Then
                moSymbolMgr.Dispose()
                moSymbolMgr = Nothing
            End If

            If moDBResults IsNot Nothing Then
                DAODeleteTable(moDBResults, SYMBOLS_FILTER_TABLE)
                moDBResults = Nothing
            End If

            maoOrderData = Nothing

            GC.SuppressFinalize(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Name of the linked filter table, for other code that joins against it.
    ''' </summary>
    Public Shared Function SymbolFilterTable() As String

        Dim sNativeInfo As String = String.Empty

        Try
            SymbolFilterTable = SYMBOLS_FILTER_TABLE

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Absolute value of the position opened across legs, using the first trade plan entry of
    ''' each leg ID. Example: leg 0 at 100 × 10 = 1,000 and leg 1 at 5 × -20 = -100 give |900| =
    ''' 900, so opposite legs reduce the divisor. A plan with no entries gives 0.
    ''' </summary>
    Public Shared Function ProfitPctDivisor(ByVal aoOrderTradePlan() As COrderTradePlan) As Single

        Dim sNativeInfo As String = String.Empty

        Try
            Dim fTotalPosition As Single = 0
            Dim nLeg As Integer

            Dim oOrderTradePlanBucket As SortedList(Of Short, COrderTradePlan())
            oOrderTradePlanBucket = GetOrderTradplanGroupedByLegID(aoOrderTradePlan)

            If oOrderTradePlanBucket Is Nothing OrElse oOrderTradePlanBucket.Count = 0 Then
                ProfitPctDivisor = fTotalPosition
                Exit Function
            End If

            For nLeg = 0 To oOrderTradePlanBucket.Count - 1
                aoOrderTradePlan = oOrderTradePlanBucket.Values(nLeg)
                fTotalPosition += aoOrderTradePlan(0).fPrice * aoOrderTradePlan(0).fQuantity
            Next

            ProfitPctDivisor = System.Math.Abs(fTotalPosition)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores tSettings for NumberOfYearsInTestPeriod and selects the strategy table. It then
    ''' sets the current symbol, which SaveOrders writes under.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyName As String, _
                            ByVal sSymbol As String, _
                            ByVal sCountry As String, _
                            ByVal sExchange As String, _
                            ByVal nSymbolType As enuSymbolType, _
                            ByVal nPeriodicity As enuPeriodicity, _
                            ByVal nCompression As Short, _
                            ByRef tSettings As TypeAnalyzeSettings, _
                            ByVal sList As String)

        Dim sNativeInfo As String = String.Empty

        Try
            mtSettings = tSettings

            InitializeDB(sStrategyName, sList)

            moSymbolMgr.SetSymbolInfo(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other overload, this leaves moSymbolMgr's current symbol unchanged.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyName As String, _
                            ByRef tSettings As TypeAnalyzeSettings, _
                            ByVal sList As String)

        Dim sNativeInfo As String = String.Empty

        Try
            mtSettings = tSettings

            InitializeDB(sStrategyName, sList)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Points this instance at the orders table for sStrategyName, creating the table if
    ''' missing, and rebuilds the _SymbolsFilter link in the results database. Returns False
    ''' when either database is missing.
    ''' </summary>
    Public Function InitializeDB(ByVal sStrategyName As String, ByVal sActiveList As String) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            If moDBResults Is Nothing Or goGlobals.gdbProfile Is Nothing Then
                InitializeDB = False
                Exit Function
            End If

            ' An empty or Nothing strategy name maps to the table for All Strategies.
            If sStrategyName Is Nothing OrElse sStrategyName.Length = 0 Then sStrategyName = "All Strategies"

            msTableName = SafeTableName(TABLE_NAME_BASE & sStrategyName)

            ' Refreshing lets TableExists see tables created or dropped through other objects
            ' since the collection was last read.
            moDBResults.TableDefs.Refresh()
            If Not TableExists(moDBResults, msTableName) Then
                CreateOrdersTable(msTableName)
            End If

            'Refresh the filter table
            DAODeleteTable(moDBResults, SYMBOLS_FILTER_TABLE)
            ' The link source is the first of _AnalyzedSymbols or _SimulationSymbols found in
            ' the profile, with FocusList as the fallback. LoadOrders and GetSymbols join
            ' against this link.
            If DAOTableExists(goGlobals.gdbProfile, ANALYZED_SYMBOLS_TABLE) Then
                DAOCreateLinkedTable(moDBResults, SYMBOLS_FILTER_TABLE, ANALYZED_SYMBOLS_TABLE, goGlobals.gdbProfile.Name)
            ElseIf DAOTableExists(goGlobals.gdbProfile, SIMULATION_SYMBOLS_TABLE) Then
                DAOCreateLinkedTable(moDBResults, SYMBOLS_FILTER_TABLE, SIMULATION_SYMBOLS_TABLE, goGlobals.gdbProfile.Name)
            Else
                'this is neccessary for simulation alerts
                DAOCreateLinkedTable(moDBResults, SYMBOLS_FILTER_TABLE, "FocusList", goGlobals.gdbProfile.Name)
            End If

            InitializeDB = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub SaveOrders(ByVal oDP As CNSDPBase, _
                            ByVal aoOrders() As COrderStrategy, _
                            ByVal tStats As TSTATS, _
                            ByVal tSettings As TypeAnalyzeSettings)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim tOrderData As New COrderData

            tOrderData = ConvertOrders(oDP, aoOrders, tStats, tSettings)
            SaveOrderData(tOrderData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub SaveOrders(ByVal oDP As CNSDPBase, _
                            ByVal sSymbol As String, _
                            ByVal sCountry As String, _
                            ByVal sExchange As String, _
                            ByVal nSymbolType As enuSymbolType, _
                            ByVal oProfitData As IProfitData, _
                            ByVal nBTBegin As Integer, _
                            ByVal nBTLen As Integer, _
                            ByVal nFTBegin As Integer, _
                            ByVal nFTLen As Integer, _
                            ByVal aoOrders() As COrderStrategy, _
                            ByVal tStats As TSTATS, _
                            ByVal tSettings As TypeAnalyzeSettings)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim tOrderData As New COrderData

            tOrderData = ConvertOrders(oDP, sSymbol, sCountry, sExchange, nSymbolType, oProfitData, nBTBegin, nBTLen, nFTBegin, nFTLen, aoOrders, tStats, tSettings)
            SaveOrderData(tOrderData)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the symbol details and profit data from oDP, gets the backtest and forward-test
    ''' intervals for oDP and tSettings, then passes everything to the full overload. oDP must
    ''' not be Nothing here.
    ''' </summary>
    Public Function ConvertOrders(ByVal oDP As CNSDPBase, _
                                    ByVal aoOrders() As COrderStrategy, _
                                    ByVal tStats As TSTATS, _
                                    ByVal tSettings As TypeAnalyzeSettings) As COrderData

        Dim sNativeInfo As String = String.Empty
        Dim nBTBegin As Integer
        Dim nBTLen As Integer
        Dim nFTBegin As Integer
        Dim nFTLen As Integer

        Try
            CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, nBTBegin, nBTLen, nFTBegin, nFTLen)
            ConvertOrders = ConvertOrders(oDP, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.ProfitData, nBTBegin, nBTLen, nFTBegin, nFTLen, aoOrders, tStats, tSettings)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Turns one symbol's strategy orders into a COrderData ready for saving. An order is kept
    ''' only when it has both an entry and an exit execution, does not exit before it enters,
    ''' and enters inside the backtest or forward-test window. When aoOrders is Nothing or
    ''' empty, the result is a COrderData with no order array, which SaveOrderData then skips.
    ''' </summary>
    Public Function ConvertOrders(ByVal oDP As CNSDPBase, _
                                    ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nSymbolType As enuSymbolType, _
                                    ByVal oProfitData As IProfitData, _
                                    ByVal nBTBegin As Integer, _
                                    ByVal nBTLen As Integer, _
                                    ByVal nFTBegin As Integer, _
                                    ByVal nFTLen As Integer, _
                                    ByVal aoOrders() As COrderStrategy, _
                                    ByVal tStats As TSTATS, _
                                    ByVal tSettings As TypeAnalyzeSettings) As COrderData

        Dim sNativeInfo As String = String.Empty
        Dim oOrderData As New COrderData
        Dim oOrder As COrderStrategy
        Dim nOrderIndex As Integer
        Dim nTPIndex As Integer
        Dim colDynamicScansSymbols As Dictionary(Of DateTime, HashSet(Of String)) = Nothing
        Dim colSymbols As HashSet(Of String) = Nothing

        Try
            If aoOrders IsNot Nothing AndAlso aoOrders.Length > 0 Then

                oOrderData = New COrderData

                oOrderData.sSymbol = sSymbol
                oOrderData.sCountry = sCountry
                oOrderData.sExchange = sExchange
                oOrderData.nSymbolType = nSymbolType
                ' oProfitData must be set whenever there are orders, because it is read before
                ' any order is looked at.
                oOrderData.nCurrencyIndicator = oProfitData.CurrencyIndicator
                oOrderData.dPriceFactor = oProfitData.PriceFactor
                oOrderData.nNumBarsPerYear = tStats.BarsPerYear
                oOrderData.tBTStats = tStats
                oOrderData.nBTLength = nBTLen
                oOrderData.nFTLength = nFTLen

                If tSettings.bDynamicScans Then
                    ' colDynamicScansSymbols must hold a Dictionary(Of DateTime, HashSet(Of
                    ' String)), because CType throws for any other type.
                    colDynamicScansSymbols = CType(tSettings.colDynamicScansSymbols, Dictionary(Of DateTime, HashSet(Of String)))
                End If

                ReDim oOrderData.aoOrders(aoOrders.Length - 1)
                For Each oOrder In aoOrders
                    ' With dynamic scans, an order survives only if the scan selected sSymbol
                    ' on the calendar day of its signal entry. The time part is dropped before
                    ' the lookup. A date missing from the dictionary drops the order just like
                    ' a missing symbol, and skipped orders take no slot in the output.
                    If tSettings.bDynamicScans Then
                        If Not colDynamicScansSymbols.TryGetValue(oOrder.dSigEntryDate.Date, colSymbols) Then Continue For
                        If Not colSymbols.Contains(sSymbol) Then Continue For
                    End If

                    ' The slot is filled before the remaining checks, and nOrderIndex only
                    ' moves on when an order is kept. A rejected order therefore leaves its
                    ' record to be overwritten by the next kept order, or cut off by the final
                    ' resize.
                    oOrderData.aoOrders(nOrderIndex) = New COrderRecord
                    If oOrder.nEntryExecution <> 0 AndAlso _
                        oOrder.nExitExecution <> 0 AndAlso _
                        oOrder.nExitRec >= oOrder.nEntryRec Then
                        ' Both windows are inclusive. With nBTBegin 100 and nBTLength 50 the
                        ' backtest covers bars 100 to 149, so an entry at bar 150 must fall
                        ' inside the forward window to be kept.
                        If ((oOrder.nEntryRec >= nBTBegin) And (oOrder.nEntryRec <= nBTBegin + oOrderData.nBTLength - 1)) OrElse _
                            ((oOrder.nEntryRec >= nFTBegin) And (oOrder.nEntryRec <= nFTBegin + oOrderData.nFTLength - 1)) Then

                            ' Under auto testing, a trade that entered in the backtest window
                            ' and is still open on its last bar is dropped. With the window
                            ' 100 to 149, entry 140 with exit 149 is dropped, while entry 140
                            ' with exit 148 is kept.
                            If goGlobals.AutoTesting Then
                                If oOrder.nEntryRec <= nBTBegin + oOrderData.nBTLength - 1 AndAlso oOrder.nExitRec >= nBTBegin + oOrderData.nBTLength - 1 Then
                                    Continue For
                                End If
                            Else
                                ' An entry on or before the last backtest bar counts as
                                ' backtest, even where the forward window overlaps the
                                ' backtest window.
                                oOrderData.aoOrders(nOrderIndex).bBackTest = oOrder.nEntryRec <= (nBTBegin + oOrderData.nBTLength - 1)
                            End If

                            ' With price data, the high, low and both dates come from the
                            ' bars. Without it they come from the order itself, and when there
                            ' is a trade plan the dates come from its first and last entries.
                            If oDP IsNot Nothing Then
                                oOrderData.aoOrders(nOrderIndex).fHighestHigh = HighestHigh(oOrder, oDP)
                                oOrderData.aoOrders(nOrderIndex).fLowestLow = LowestLow(oOrder, oDP)

                                oOrderData.aoOrders(nOrderIndex).dEntryDate = oDP.Date(oOrder.nEntryRec)
                                oOrderData.aoOrders(nOrderIndex).dExitDate = oDP.Date(oOrder.nExitRec)
                            Else
                                oOrderData.aoOrders(nOrderIndex).fHighestHigh = oOrder.fHighestHigh
                                oOrderData.aoOrders(nOrderIndex).fLowestLow = oOrder.fLowestLow
                                If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length = 0 Then
                                    oOrderData.aoOrders(nOrderIndex).dEntryDate = oOrder.dEntryDate
                                    oOrderData.aoOrders(nOrderIndex).dExitDate = oOrder.dExitDate
                                Else
                                    oOrderData.aoOrders(nOrderIndex).dEntryDate = oOrder.aoOrderTradePlan(0).dDate
                                    oOrderData.aoOrders(nOrderIndex).dExitDate = oOrder.aoOrderTradePlan(oOrder.aoOrderTradePlan.Length - 1).dDate
                                End If
                            End If

                            oOrderData.aoOrders(nOrderIndex).dMargin = oOrder.fMargin
                            oOrderData.aoOrders(nOrderIndex).fEntryValue = oOrder.fEntryValue
                            oOrderData.aoOrders(nOrderIndex).fExitValue = oOrder.fExitValue
                            oOrderData.aoOrders(nOrderIndex).bLong = oOrder.bLong
                            oOrderData.aoOrders(nOrderIndex).nADV = oOrder.nADV
                            If oOrder.aoOrderTradePlan IsNot Nothing Then
                                ' The trade plan array is rebuilt here, so its length no
                                ' longer depends on the source order's array.
                                ReDim oOrderData.aoOrders(nOrderIndex).aoOrderTradePlan(oOrder.aoOrderTradePlan.Length - 1)
                                oOrderData.aoOrders(nOrderIndex).nNumOrderTradePlan = oOrder.aoOrderTradePlan.Length
                                For nTPIndex = 0 To oOrder.aoOrderTradePlan.Length - 1
                                    oOrderData.aoOrders(nOrderIndex).aoOrderTradePlan(nTPIndex) = oOrder.aoOrderTradePlan(nTPIndex)
                                Next
                            End If

                            nOrderIndex += 1

                        End If

                    End If
                Next    'oOrder

                ' Cuts off the unused tail. When no order was kept the upper bound becomes -1,
                ' so aoOrders is an empty array rather than Nothing.
                If oOrderData.aoOrders.Length <> nOrderIndex Then ReDim Preserve oOrderData.aoOrders(nOrderIndex - 1)

            End If

            ConvertOrders = oOrderData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces maoOrderData with one COrderData per symbol stored in the current strategy
    ''' table. A symbol is included only when its row matches the given periodicity and
    ''' compression and it also appears in _SymbolsFilter, matched on Symbol, Country, Exchange
    ''' and Type. InitializeDB must already have set msTableName and built the filter link.
    ''' </summary>
    Public Sub LoadOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim sNativeInfo As String = String.Empty
        Dim rsOrders As DAO.Recordset
        Dim sSQL As String
        Dim sJoin As String
        Dim nTradesIndex As Integer
        Dim sTableName As String

        Try
            If moDBResults Is Nothing Then Exit Sub

            ' Erase sets the array to Nothing, so a failure below leaves no data loaded
            ' instead of the previous symbols.
            Erase maoOrderData

            sTableName = "[" & SQLFixup(moSymbolMgr.TableName) & "]"
            sSQL = "Select [" & msTableName & "].[OrderData]" & _
                   " From [" & msTableName & "]" & _
                   " Where [" & msTableName & "].[SymbolIndex] In " & _
                   "(Select " & sTableName & ".[SymbolIndex]" & _
                   " From " & sTableName & _
                   " Inner Join [{0}] On " & sTableName & ".[Symbol] = [{0}].[Symbol] Where " & _
                      sTableName & ".[Country] = [{0}].[Country] AND " & _
                      "      " & sTableName & ".[Exchange] = [{0}].[Exchange] AND " & _
                      "      " & sTableName & ".[SymbolType] = [{0}].[Type] AND " & _
                      "      " & sTableName & ".[Periodicity] = " & nPeriodicity & " AND " & _
                      "      " & sTableName & ".[Compression] = " & nCompression & ")"

            ' {0} is the only placeholder in sSQL, and Format puts the filter table name into
            ' every occurrence.
            sJoin = String.Format(sSQL, SYMBOLS_FILTER_TABLE)

            rsOrders = moDBResults.OpenRecordset(sJoin, DAO.RecordsetTypeEnum.dbOpenDynaset)
            ' A DAO dynaset reports a full RecordCount only after the last record has been
            ' reached, so the cursor moves to the end and back before the array is sized. With
            ' no rows, RecordCount is 0 and the array becomes empty, not Nothing.
            If Not rsOrders.EOF Then
                rsOrders.MoveLast()
                rsOrders.MoveFirst()
            End If
            ReDim maoOrderData(rsOrders.RecordCount - 1)
            While Not rsOrders.EOF
                ' If RecordCount still falls short, the array grows by 1001 slots. The trim
                ' after the loop removes whatever tail is left unused.
                If nTradesIndex >= maoOrderData.Length Then
                    ReDim Preserve maoOrderData(nTradesIndex + 1000)
                End If
                maoOrderData(nTradesIndex) = GetOrderData(rsOrders.Fields("OrderData"))

                nTradesIndex += 1
                rsOrders.MoveNext()

            End While

            ' When no row was read this resizes to an upper bound of -1, which is an empty
            ' array.
            If maoOrderData.Length <> nTradesIndex Then ReDim Preserve maoOrderData(nTradesIndex - 1)

            rsOrders.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads only the chosen symbol and also makes it moSymbolMgr's current symbol, so a later
    ''' SaveOrderData writes under this symbol. The primary key allows at most one row. When
    ''' there is none, maoOrderData stays Nothing.
    ''' </summary>
    Public Sub LoadOrdersForSymbol(ByVal sSymbol As String, _
                                    ByVal sCountry As String, _
                                    ByVal sExchange As String, _
                                    ByVal nSymbolType As enuSymbolType, _
                                    ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short)

        Dim sNativeInfo As String = String.Empty
        Dim rsOrders As DAO.Recordset
        Dim sSQL As String

        Try
            If moDBResults Is Nothing Then Exit Sub

            Erase maoOrderData

            moSymbolMgr.SetSymbolInfo(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

            sSQL = "Select [OrderData] From [" & msTableName & "] Where [SymbolIndex] = " & moSymbolMgr.SymbolIndex
            rsOrders = moDBResults.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
            If Not rsOrders.EOF Then
                ReDim maoOrderData(0)
                maoOrderData(0) = GetOrderData(rsOrders.Fields("OrderData"))
            End If
            rsOrders.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one entry. Setting the upper bound to the old Length grows the array by exactly
    ''' one.
    ''' </summary>
    Public Sub AddOrderData(ByVal tOrderData As COrderData)

        Dim sNativeInfo As String = String.Empty

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length < 0 Then
                ReDim maoOrderData(0)
            Else
                ReDim Preserve maoOrderData(maoOrderData.Length)
            End If

            maoOrderData(maoOrderData.Length - 1) = tOrderData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub DeleteAllOrders(ByVal sProfileName As String, ByVal sStrategyName As String)

        Dim sNativeInfo As String = String.Empty
        Dim oOrders As COrders
        Dim tSettings As TypeAnalyzeSettings

        Try
            oOrders = New COrders(moDBResults)

            oOrders.Initialize(sStrategyName, tSettings, "")

            oOrders.DeleteAllOrders()

            ' The helper shares this instance's database, so its filter link must stay.
            oOrders.moDBResults = Nothing
            oOrders.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Drops the current strategy's whole orders table, not just its rows. InitializeDB or
    ''' ChangeOrdersTable creates it again.
    ''' </summary>
    Public Sub DeleteAllOrders()

        Dim sNativeInfo As String = String.Empty

        Try
            If msTableName Is Nothing OrElse msTableName.Length = 0 Then Exit Sub
            If moDBResults Is Nothing Then Exit Sub

            moDBResults.TableDefs.Refresh()

            If TableExists(moDBResults, msTableName) Then
                moDBResults.Execute("DROP TABLE [" & msTableName & "]")
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Compares only symbol, country and type, so matching rows are removed across all
    ''' exchanges, periodicities and compressions. Access needs the table.* form to delete
    ''' through a join.
    ''' </summary>
    Public Sub DeleteSymbolOrders(ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)

        Dim sNativeInfo As String = String.Empty
        Dim sSQL As String
        Dim sTableName As String

        Try
            If msTableName Is Nothing OrElse msTableName.Length = 0 Then Exit Sub
            If moDBResults Is Nothing Then Exit Sub

            sTableName = "[" & SQLFixup(moSymbolMgr.TableName) & "]"
            sSQL = "Delete [" & SQLFixup(msTableName) & "].* From [" & SQLFixup(msTableName) & "]" & _
                   " Inner Join " & sTableName & _
                   " On [" & SQLFixup(msTableName) & "].[SymbolIndex] = " & sTableName & ".[SymbolIndex]" & _
                   " Where " & sTableName & ".[Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                        "      " & sTableName & ".[Country] = '" & SQLFixup(sCountry) & "' AND " & _
                        "      " & sTableName & ".[SymbolType] = " & nSymbolType

            moDBResults.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub DeleteSymbolsNotInFL(ByVal sProfileDBPath As String)

        Dim sNativeInfo As String = String.Empty

        Try
            If moSymbolMgr Is Nothing Then Exit Sub

            moSymbolMgr.DeleteSymbolsNotInFL(sProfileDBPath)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub DeleteSymbolsByFilter(ByVal sProfilePath As String, _
                                    ByVal sOmniDataDBPath As String, _
                                    ByVal sKeepFilter As String, _
                                    ByVal bStaticList As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            If moSymbolMgr Is Nothing Then Exit Sub

            moSymbolMgr.DeleteSymbolsByFilter(sProfilePath, sOmniDataDBPath, sKeepFilter, bStaticList)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes order rows whose SymbolIndex no longer has a row in the results symbol table. An
    ''' empty name selects the current strategy table.
    ''' </summary>
    Public Sub CleanupTable(ByVal sTableName As String)

        Dim sNativeInfo As String = String.Empty
        Dim sSQL As String
        Dim sResultsSymbolsTable As String

        Try
            If sTableName.Length = 0 Then sTableName = msTableName

            If Not DAOTableExists(moDBResults, sTableName) Then Exit Sub

            sResultsSymbolsTable = "[" & SQLFixup(moSymbolMgr.TableName) & "]"
            sSQL = "DELETE [" & SQLFixup(sTableName) & "].* FROM [" & SQLFixup(sTableName) & "] " & _
                    "LEFT JOIN " & sResultsSymbolsTable & " ON " & _
                    "[" & sTableName & "].[SymbolIndex]=" & sResultsSymbolsTable & ".[SymbolIndex] " & _
                    "WHERE " & sResultsSymbolsTable & ".[SymbolIndex] IS NULL"

            moDBResults.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends to a comma-separated file the trades of one strategy whose entry date lies in
    ''' [dStartDate, dEndDate], both ends inclusive. It re-runs Initialize and LoadOrders, which
    ''' changes this instance's current table, filter link, settings and loaded orders. An empty
    ''' strategy name writes nothing.
    ''' </summary>
    Public Sub DumpTrades(ByVal sStrategy As String, _
                            ByVal nPeriodicity As enuPeriodicity, _
                            ByVal nCompression As Short, _
                            ByVal dStartDate As Date, _
                            ByVal dEndDate As Date, _
                            ByVal sFile As String, ByVal sList As String)

        Dim sNativeInfo As String = String.Empty
        Dim bWriteHeader As Boolean
        Dim i As Integer
        Dim oOrderData As COrderData
        Dim oOut As System.IO.StreamWriter = Nothing
        Dim sLine As String
        Dim oSettings As TypeAnalyzeSettings

        Try
            If sStrategy.Length > 0 Then
                Initialize(sStrategy, oSettings, sList)

                LoadOrders(nPeriodicity, nCompression)

                If maoOrderData IsNot Nothing AndAlso maoOrderData.Length > 0 Then
                    ' The header is written only when the file did not exist before this call.
                    bWriteHeader = Not FileExists(sFile)

                    ' FileShare.ReadWrite lets other handles read and write the file while it
                    ' is open here.
                    oOut = New System.IO.StreamWriter(New System.IO.FileStream(sFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite))
                    oOut.AutoFlush = True
                    If bWriteHeader Then
                        oOut.WriteLine("Symbol, Entry Date, Exit Date, Entry Price, Exit Price, Score")
                    End If
                    For Each oOrderData In maoOrderData
                        If oOrderData.aoOrders IsNot Nothing Then
                            With oOrderData
                                For i = 0 To .aoOrders.Length - 1
                                    If .aoOrders(i).dEntryDate >= dStartDate AndAlso .aoOrders(i).dEntryDate <= dEndDate Then
                                        ' The Score column holds nADV.
                                        sLine = .sSymbol & ", " & .aoOrders(i).dEntryDate & ", " & .aoOrders(i).dExitDate & ", " & _
                                                    .aoOrders(i).EntryValue & ", " & .aoOrders(i).ExitValue & ", " & .aoOrders(i).nADV
                                        oOut.WriteLine(sLine)
                                    End If
                                Next i
                            End With
                        End If
                    Next
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            If oOut IsNot Nothing Then oOut.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Switches to another strategy's orders table like InitializeDB does, but keeps the
    ''' existing _SymbolsFilter link and needs only the results database.
    ''' </summary>
    Public Sub ChangeOrdersTable(ByVal sStrategyName As String)

        Dim sNativeInfo As String = String.Empty

        Try
            If moDBResults Is Nothing Then Exit Sub

            If sStrategyName Is Nothing OrElse sStrategyName.Length = 0 Then sStrategyName = "All Strategies"

            msTableName = SafeTableName(TABLE_NAME_BASE & sStrategyName)

            moDBResults.TableDefs.Refresh()
            If Not TableExists(moDBResults, msTableName) Then
                CreateOrdersTable(msTableName)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns clones of the loaded data filtered by symbol, backtest flag and trade direction,
    ''' and by advisor level when bAdvisorFilter is set. Returns Nothing when nothing is loaded.
    ''' A symbol whose orders were all removed stays in the result with an empty order array.
    ''' </summary>
    Public Function FilterOrderData(ByVal sSymbol As String, _
                                    ByVal bBacktest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes, _
                                    ByVal bAdvisorFilter As Boolean, _
                                    ByVal nAdvisorLevel As Integer) As COrderData()

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim i As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                FilterOrderData = Nothing
                Exit Function
            End If

            ReDim aoOrderData(maoOrderData.Length - 1)

            For i = 0 To maoOrderData.Length - 1
                ' The filters below overwrite and resize each element's aoOrders in place, so
                ' they are given these clones rather than maoOrderData.
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterBySymbol(sSymbol, aoOrderData)
            aoOrderData = FilterByBackTest(bBacktest, aoOrderData)
            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)
            If bAdvisorFilter Then
                aoOrderData = FilterByAdvisor(nAdvisorLevel, aoOrderData)
            End If
            FilterOrderData = aoOrderData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but an inclusive entry date range replaces the backtest
    ''' flag.
    ''' </summary>
    Public Function FilterOrderData(ByVal sSymbol As String, _
                                ByVal dMinDate As Date, _
                                ByVal dMaxDate As Date, _
                                ByVal nOrderType As enuTradeTypes, _
                                 ByVal bAdvisorFilter As Boolean, _
                                 ByVal nAdvisorLevel As Integer) As COrderData()

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim i As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                FilterOrderData = Nothing
                Exit Function
            End If

            ReDim aoOrderData(maoOrderData.Length - 1)

            For i = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterBySymbol(sSymbol, aoOrderData)
            aoOrderData = FilterByDateRange(dMinDate, dMaxDate, aoOrderData)
            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)
            If bAdvisorFilter Then
                aoOrderData = FilterByAdvisor(nAdvisorLevel, aoOrderData)
            End If
            FilterOrderData = aoOrderData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Covers every symbol and filters only by inclusive entry date range and direction. There
    ''' is no symbol or advisor filter.
    ''' </summary>
    Public Function FilterOrderData(ByVal dMinDate As Date, _
                                  ByVal dMaxDate As Date, _
                                  ByVal nOrderType As enuTradeTypes) As COrderData()

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim i As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                FilterOrderData = Nothing
                Exit Function
            End If

            ReDim aoOrderData(maoOrderData.Length - 1)

            For i = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterByDateRange(dMinDate, dMaxDate, aoOrderData)
            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)
            FilterOrderData = aoOrderData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' When True, FilterByBackTest passes everything through, so backtest and forward-test
    ''' statistics both cover all orders.
    ''' </summary>
    Public Property BTFilterDisabled() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                BTFilterDisabled = mbBTFilterDisabled

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbBTFilterDisabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the internal array itself, so changes made through it act on the loaded data.
    ''' </summary>
    Public Property OrderData() As COrderData()
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                OrderData = maoOrderData

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As COrderData())
            maoOrderData = Value
        End Set
    End Property

    ''' <summary>
    ''' Recreates sTableName in the profile database and fills it with the symbols of the chosen
    ''' list. Does nothing unless OmniScans is on and iOmniScans, the profile and the profile
    ''' database are all set.
    ''' </summary>
    Public Sub CreateListSymbolsTable(ByVal nWhatList As enuScanList, _
                                        ByVal sListID As String, _
                                        ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short, _
                                        ByVal sTableName As String, _
                                        ByRef iOmniScans As IOmniScans)

        Dim sNativeInfo As String = String.Empty
        Dim sFilter As String
        Dim bStaticList As Boolean
        Dim sSQL As String
        Dim oTableDef As DAO.TableDef

        Try
            If goGlobals.OmniScans = False Then Exit Sub
            If iOmniScans Is Nothing Then Exit Sub
            If goProfile Is Nothing Then Exit Sub
            If goGlobals.gdbProfile Is Nothing Then Exit Sub

            DAODeleteTable(goGlobals.gdbProfile, sTableName)

            oTableDef = DAOCreateTable(goGlobals.gdbProfile, sTableName)
            ' Text columns hold at most 16 characters. Country and ExchangeName default to US,
            ' and Type defaults to 0.
            CreateDBFieldText(oTableDef, "Symbol", 16, True, "")
            CreateDBFieldText(oTableDef, "Country", 16, True, "US")
            CreateDBFieldText(oTableDef, "ExchangeName", 16, True, "US")
            CreateDBField(oTableDef, "Type", DAO.DataTypeEnum.dbInteger, True, "0")
            goGlobals.gdbProfile.TableDefs.Append(oTableDef)

            sFilter = GetProfileFilter(goGlobals.gdbProfile, goProfileIni, nWhatList, goGlobals.OmniScans, sListID, bStaticList, iOmniScans)
            sFilter = FormatListFilter(sFilter)

            ' An empty filter copies the whole FocusList. A static list selects from FocusList
            ' joined to Stocks, and any other list selects from Symbols joined to FocusList
            ' and Stocks.
            If Len(sFilter) > 0 Then
                If bStaticList Then
                    'JOIN WITH STOCKS AND STATIC SCANS
                    sSQL = "INSERT INTO [" & sTableName & "] " & _
                            "SELECT FocusList.Symbol, FocusList.Country, FocusList.ExchangeName, FocusList.Type " & _
                            "FROM [FocusList] LEFT JOIN [Stocks] ON FocusList.Symbol = Stocks.Symbol AND FocusList.Country = Stocks.Country AND FocusList.ExchangeName = Stocks.ExchangeName " & _
                            " WHERE " & sFilter
                Else
                    ' Symbols.Exchange is renamed to ExchangeName to fit the target column.
                    sSQL = "INSERT INTO [" & sTableName & "] " & _
                        "SELECT Symbols.Symbol, Symbols.Country, Symbols.Exchange As ExchangeName, Symbols.Type " & _
                        "FROM ([Symbols] LEFT JOIN [FocusList] ON Symbols.Symbol = FocusList.Symbol AND Symbols.Country = FocusList.Country AND Symbols.Exchange = FocusList.ExchangeName AND Symbols.Type = FocusList.Type) " & _
                        "LEFT JOIN [Stocks] ON Symbols.Symbol = Stocks.Symbol AND Symbols.Country = Stocks.Country AND Symbols.Exchange = Stocks.ExchangeName " & _
                        "WHERE " & sFilter
                End If
            Else
                sSQL = "INSERT INTO [" & sTableName & "] " & _
                       "SELECT Symbol, Country, ExchangeName, Type " & _
                       "FROM [FocusList]"
            End If
            goGlobals.gdbProfile.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a local copy in the results database of the distinct symbols that dynamic scan
    ''' sListId selected. It goes through a temporary link to the profile's DynamicScanSymbols,
    ''' and that link is removed at the end.
    ''' </summary>
    Private Sub CreateResultsFilterTableForDynamicScans(ByVal sListId As String, ByVal sTableName As String)

        Dim sSQL As String
        Dim oTableDef As DAO.TableDef

        If moDBResults Is Nothing Then Exit Sub
        If goGlobals.gdbProfile Is Nothing Then Exit Sub

        DAODeleteTable(moDBResults, sTableName)
        If DAOTableExists(moDBResults, "DynamicScanSymbols") Then
            DAODeleteTable(moDBResults, "DynamicScanSymbols")
        End If

        DAOCreateLinkedTable(moDBResults, "DynamicScanSymbols", "DynamicScanSymbols", goGlobals.gdbProfile.Name)

        oTableDef = DAOCreateTable(moDBResults, sTableName)
        CreateDBFieldText(oTableDef, "Symbol", 16, True, "")
        CreateDBFieldText(oTableDef, "Country", 16, True, "US")
        CreateDBFieldText(oTableDef, "ExchangeName", 16, True, "US")
        CreateDBField(oTableDef, "Type", DAO.DataTypeEnum.dbInteger, True, "0")
        moDBResults.TableDefs.Append(oTableDef)

        sSQL = "INSERT INTO [" & sTableName & "] " & _
                "SELECT DISTINCT DynamicScanSymbols.Symbol, DynamicScanSymbols.Country, DynamicScanSymbols.Exchange As ExchangeName, DynamicScanSymbols.SymbolType AS [Type]" & _
                "FROM [DynamicScanSymbols] " & _
                "WHERE [List]='" & SQLFixup(sListId) & "'"
        moDBResults.Execute(sSQL)

        DAODeleteTable(moDBResults, "DynamicScanSymbols")

    End Sub

    ''' <summary>
    ''' When the {p} marker is present, the whole filter is lowercased, quoted values included,
    ''' before the marker is removed. Without the marker the text comes back unchanged.
    ''' </summary>
    Public Function FormatListFilter(ByVal sFilter As String) As String

        Dim sNativeInfo As String = String.Empty

        Try
            'remove the static shortcut
            If sFilter.IndexOf("{p}", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                sFilter = sFilter.ToLower.Replace("{p}", "")
            End If

            FormatListFilter = sFilter

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Works out the list ID and SQL filter for nWhatList, and reports through bStaticList
    ''' whether the list is static. Returns an empty string when there is no profile, when
    ''' OmniScans is off, for the current selection, or when the list does not exist.
    ''' </summary>
    Public Function GetProfileFilter(ByVal dbProfile As DAO.Database, _
                                     ByVal oProfileIni As INSINI, _
                                     ByVal nWhatList As enuScanList, _
                                     ByVal bOmniScan As Boolean, _
                                     ByRef sListID As String, _
                                     ByRef bStaticList As Boolean, _
                                     ByRef iOmniScan As IOmniScans) As String

        Dim sNativeInfo As String = String.Empty
        Dim sFilter As String
        Dim bExists As Boolean

        Try
            sFilter = ""
            If goProfile Is Nothing Then
                GetProfileFilter = sFilter
                Exit Function
            End If

            If Not bOmniScan Then
                GetProfileFilter = sFilter
                Exit Function
            End If

            Select Case nWhatList
                Case enuScanList.enuScanListFocusList
                    sListID = "1"

                Case enuScanList.enuScanListCurrent, enuScanList.enuScanListMySymbols
                    sListID = oProfileIni.LoadString("OmniScans", "ActiveList", "0")

                ' nCurrentScan keeps the sListID passed in.
                Case enuScanList.enuScanListSpecific

                Case enuScanList.enuScanListAll

            End Select

            If nWhatList = enuScanList.enuScanListAll Then
                bStaticList = True

                sFilter = ""

            Else
                sFilter = iOmniScan.GetListFilter(sListID, True, bStaticList, bExists)
                If Not bExists Then
                    GetProfileFilter = ""
                    Exit Function
                End If

                ' For list 1, the filter from GetListFilter is replaced by the analyzed static
                ' lists, ORed with the analyzed scan lists and positions. The list counts as
                ' static only when there is no scan part.
                If sListID = "1" Then
                    sFilter = iOmniScan.GetStaticListsAnalyzedSQL(dbProfile)

                    Dim sScanFilter As String = iOmniScan.GetScanListsAnalyzedSQL(dbProfile)
                    If Len(sScanFilter) > 0 Then
                        sFilter = sFilter & " OR (" & sScanFilter & ")"
                        bStaticList = False
                    Else
                        bStaticList = True
                    End If

                    Dim sPositionFilter As String = iOmniScan.GetPositionsAnalyzedSQL
                    If Len(sPositionFilter) > 0 Then
                        sFilter = sFilter & " OR (" & sPositionFilter & ")"
                    End If

                End If

            End If

            ' The outer parentheses keep the OR terms together when the caller adds its own
            ' conditions.
            If sFilter <> "" Then sFilter = "(" & sFilter & ")"
            GetProfileFilter = sFilter

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Prunes every stored order the dynamic scan did not select, for each strategy and period
    ''' pair, and writes the pruned orders back. bForceAll reads the scan's symbols for all
    ''' dates. Otherwise only rows dated on or after dStartDate are read.
    ''' </summary>
    Public Sub FilterDynamicScansOrders(ByVal dbProfile As DAO.Database, _
                                        ByVal sScanId As String, _
                                        ByVal dStartDate As DateTime, _
                                        ByVal bForceAll As Boolean, _
                                        ByRef asStrategies As String(), _
                                        ByRef aoPeriods As CPeriod())

        Dim sNativeInfo As String = String.Empty

        Try
            goProcess.ProcessMajor = TL("Finalyzing Dynamic Scans analysis...")

            If goGlobals.gdbProfile Is Nothing OrElse goProfile Is Nothing Then
                goProcess.ProcessMajor = TL("Error: Can't finalyze Dynamic Scans analysis - profile not set.")
                Exit Sub
            End If

            Dim rsDynamicSymbols As DAO.Recordset

            If bForceAll Then
                rsDynamicSymbols = dbProfile.OpenRecordset("SELECT [Date],[Symbol] FROM [DynamicScanSymbols] WHERE [List]='" & SQLFixup(sScanId) & "'")
            Else
                ' Jet SQL reads date literals between # signs in US month/day/year order,
                ' which is why DateFormatToUS is used.
                rsDynamicSymbols = dbProfile.OpenRecordset("SELECT [Date],[Symbol] FROM [DynamicScanSymbols] WHERE [List]='" & SQLFixup(sScanId) & "' AND [Date] >=#" & DateFormatToUS(dStartDate.Date) & "#")
            End If

            If rsDynamicSymbols.EOF Then
                ' When nothing was selected and bForceAll is set, the whole orders table of
                ' the strategy currently in msTableName is dropped.
                If bForceAll Then
                    DeleteAllOrders()
                End If
                rsDynamicSymbols.Close()
                goProcess.ProcessMajor = TL("Dynamic Scans analysis completed.")
                Exit Sub
            End If

            Dim oTradePeriodBackTest As INSTradePeriodPC = goTradePeriodMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1)

            Using oProgressForm As New frmProgress()
                oProgressForm.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
                oProgressForm.Initialize(0, 100, New IntPtr(goMainWindow.Handle), TL("Finalizing dynamic scan analysis..."), True)
                oProgressForm.Show()

                Dim sStrategy As String
                Dim oPeriod As CPeriod

                For Each sStrategy In asStrategies
                    For Each oPeriod In aoPeriods
                        ' Exit For leaves only the period loop. Each later strategy pass exits
                        ' at once because the cancel flag stays set.
                        If oProgressForm.ProcessCanceled Then Exit For
                        ' Each pair gets an equal share of the progress; for example, 2
                        ' strategies and 3 periods give 1/6 each.
                        FilterDynamicScansOrdersInternal(rsDynamicSymbols, sScanId, sStrategy, oPeriod, oTradePeriodBackTest, oProgressForm, 1 / (asStrategies.Length * aoPeriods.Length))
                    Next
                Next

                goProcess.ProcessMajor = TL("Dynamic scans analysis %1.", If(oProgressForm.ProcessCanceled, "canceled", "completed"))
                oProgressForm.Close()

            End Using

            rsDynamicSymbols.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads each strategy and period through InitializeDB and LoadOrders. Afterwards
    ''' msTableName, the filter link and maoOrderData hold the last pair processed.
    ''' </summary>
    Private Sub FilterDynamicScansOrdersInternal(ByVal rsDynamicSymbols As DAO.Recordset, ByVal sScanId As String, ByVal sStrategy As String, ByVal oPeriod As CPeriod, ByVal oTPBackTest As INSTradePeriodPC, ByVal oProgressForm As frmProgress, ByVal dProcessSlice As Double)

        InitializeDB(sStrategy, sScanId)
        LoadOrders(oPeriod.Periodicity, oPeriod.Compression)

        ' LoadOrders leaves an empty array rather than Nothing when no rows match.
        If maoOrderData.Length = 0 Then Exit Sub

        oProgressForm.Message = TL("Running dynamic scan analysis for %1 / %2", sScanId, oPeriod.ShortDescriptionTL)

        Dim progressStartPosition As Integer = oProgressForm.CurrentProgress

        ' -3- Now start looking for trades
        Dim oSymbolData As COrderData
        Dim nSymbolIndex As Integer
        For nSymbolIndex = 0 To maoOrderData.Length - 1
            oSymbolData = maoOrderData(nSymbolIndex)

            'assuming that in dynamic scans are always used only NOT-leveraged symbols with Futures commissions model
            Dim aoOrdersNew As COrderRecord() = New COrderRecord(oSymbolData.aoOrders.Length - 1) {}
            Dim index As Integer = 0

            For Each oOrderRecord As COrderRecord In oSymbolData.aoOrders
                'getting the next trade date and checking whether this trade date exists in _DynamicScanSymbols table
                Dim dtNextTradeDate As Date = oTPBackTest.NextTradeDate(oOrderRecord.dEntryDate.Date)
                ' The date looked up is the trade date after the entry date, not the entry
                ' date itself. FindFirst scans the recordset once per order, so the cost grows
                ' with orders times scan rows.
                rsDynamicSymbols.MoveFirst()
                rsDynamicSymbols.FindFirst(String.Format("Symbol='{0}' AND [Date]=#{1}#", SQLFixup(oSymbolData.sSymbol), DateFormatToUS(dtNextTradeDate.Date)))
                If Not rsDynamicSymbols.NoMatch Then
                    'yes, this order record is matching, adding it to result array
                    aoOrdersNew(index) = oOrderRecord
                    index += 1
                End If
            Next

            ' Keeps only the filled part. With no match the upper bound becomes -1, and the
            ' symbol's order array ends up empty.
            If aoOrdersNew.Length <> index Then ReDim Preserve aoOrdersNew(index - 1)

            'replacing all orders only with matching ones
            oSymbolData.aoOrders = aoOrdersNew

            'saving changes in database
            moSymbolMgr.SetSymbolInfo(oSymbolData.sSymbol, oSymbolData.sCountry, oSymbolData.sExchange, oSymbolData.nSymbolType, oPeriod.Periodicity, oPeriod.Compression)
            SaveOrderData(oSymbolData)

            oProgressForm.UpdateProgress(progressStartPosition + CInt(100 * dProcessSlice * ((nSymbolIndex + 1) / maoOrderData.Length)))
            ' DoEvents lets the progress form repaint and register a cancel click while this
            ' loop runs.
            System.Windows.Forms.Application.DoEvents()
            If oProgressForm.ProcessCanceled Then Exit For
        Next

    End Sub

    ''' <summary>
    ''' Sample standard deviation (divisor n - 1) of PctNetProfit over the filtered trades.
    ''' Fewer than 2 trades give 0. NumberofTrades and AverageNetProfitPct each repeat the
    ''' clone-and-filter pass.
    ''' </summary>
    Public Function StandardDeviation(ByVal sSymbol As String, _
                                        ByVal bBackTest As Boolean, _
                                        ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim oOrderData() As COrderData
        Dim oOrderRecord As COrderRecord
        Dim oOrder As COrderData
        Dim fAverageAPR As Single
        Dim dSum As Double
        Dim fStdDev As Single
        Dim nNumTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            oOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If oOrderData IsNot Nothing Then
                nNumTrades = NumberofTrades(sSymbol, bBackTest, nOrderType)
                If nNumTrades < 2 Then
                    StandardDeviation = 0
                    GoTo ExitProc
                End If

                fAverageAPR = AverageNetProfitPct(sSymbol, bBackTest, nOrderType)

                For Each oOrder In oOrderData
                    For Each oOrderRecord In oOrder.aoOrders
                        dSum += (oOrderRecord.PctNetProfit(oOrder.sSymbol, oOrder.sCountry, oOrder.sExchange, oOrder.nSymbolType, oOrder.dPriceFactor) - fAverageAPR) ^ 2
                    Next
                Next
            End If

            ' Example: returns 2, 4 and 6 have mean 4 and squared deviations 4 + 0 + 4 = 8.
            ' Then 8 / 2 = 4, so the deviation is 2.
            fStdDev = CSng(Math.Sqrt(dSum / (nNumTrades - 1)))

            StandardDeviation = fStdDev

ExitProc:

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Sample excess kurtosis of PctNetProfit. Below 4 trades the (n - 2)(n - 3) divisors can
    ''' reach zero, so 0 is returned instead.
    ''' </summary>
    Public Function Kurtosis(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Double

        Dim sNativeInfo As String = String.Empty
        Dim oOrderData() As COrderData
        Dim oOrderRecord As COrderRecord
        Dim oOrder As COrderData
        Dim fAverageAPR As Single
        Dim dSum As Double
        Dim dAverageStdDevPower4 As Double
        Dim nNumTrades As Integer

        Dim dKurtosis As Double

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            oOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If oOrderData IsNot Nothing Then
                nNumTrades = NumberofTrades(sSymbol, bBackTest, nOrderType)
                If nNumTrades < 4 Then
                    Kurtosis = 0
                    GoTo ExitProc
                End If

                fAverageAPR = AverageNetProfitPct(sSymbol, bBackTest, nOrderType)

                For Each oOrder In oOrderData
                    For Each oOrderRecord In oOrder.aoOrders
                        dSum += (oOrderRecord.PctNetProfit(oOrder.sSymbol, oOrder.sCountry, oOrder.sExchange, oOrder.nSymbolType, oOrder.dPriceFactor) - fAverageAPR) ^ 4
                    Next
                Next
            End If

            dAverageStdDevPower4 = StandardDeviation(sSymbol, bBackTest, nOrderType) ^ 4

            ' Computes n(n + 1)Σ(x - mean)^4 / ((n - 1)(n - 2)(n - 3)s^4) - 3(n - 1)² / ((n -
            ' 2)(n - 3)). Example: returns 1, 2, 3 and 4 have mean 2.5, Σ = 10.25 and s^4 =
            ' 25/9. The first term is 20/6 × 3.69 = 12.3 and the second is 13.5, so the result
            ' is -1.2.
            dKurtosis = ((dSum * nNumTrades * (nNumTrades + 1)) / ((dAverageStdDevPower4) * (nNumTrades - 1) * (nNumTrades - 2) * (nNumTrades - 3))) - _
                         ((3 * (nNumTrades - 1) ^ 2) / ((nNumTrades - 2) * (nNumTrades - 3)))

            Kurtosis = dKurtosis

ExitProc:

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts orders of one direction over all loaded symbols, ignoring the symbol and the
    ''' backtest flag.
    ''' </summary>
    Public Function NumOrders(ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrder As COrderData
        Dim i As Integer
        Dim nNumOrders As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                NumOrders = 0
                Exit Function
            End If

            ' The copy is one slot longer than maoOrderData, and its last slot stays Nothing.
            ' FilterByOrderType passes over that slot and the loop below skips it.
            ReDim aoOrderData(maoOrderData.Length)

            For i = 0 To maoOrderData.Length - 1
                aoOrderData(i) = maoOrderData(i).Clone()
            Next

            aoOrderData = FilterByOrderType(nOrderType, aoOrderData)

            If aoOrderData IsNot Nothing Then
                For Each oOrder In aoOrderData
                    If oOrder IsNot Nothing Then
                        nNumOrders += oOrder.aoOrders.Length
                    End If
                Next
            End If

            NumOrders = nNumOrders

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetSymbols(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String()

        Dim sNativeInfo As String = String.Empty
        Dim sSymbols() As String

        Try
            If moDBResults Is Nothing Then
                GetSymbols = Nothing
                Exit Function
            End If

            sSymbols = moSymbolMgr.GetOrderSymbols(nPeriodicity, nCompression, msTableName, SYMBOLS_FILTER_TABLE)

            GetSymbols = sSymbols

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts the COrderData entries left after filtering, including any whose orders were all
    ''' removed by the backtest or direction filters. Returns 0 when nothing is loaded.
    ''' </summary>
    Public Function UniqueSymbolCount(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
            Else
                aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

                If aoOrderData IsNot Nothing Then
                    UniqueSymbolCount = aoOrderData.Length
                    Exit Function
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes nNumBarsPerYear from the first entry only. Returns 0 when nothing is loaded or the
    ''' filter leaves no entries.
    ''' </summary>
    Public Function BarsPerYear(ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim i As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
            Else

                ' One slot longer than the source, with the last slot left Nothing. Only
                ' element 0 is read.
                ReDim aoOrderData(maoOrderData.Length)

                For i = 0 To maoOrderData.Length - 1
                    aoOrderData(i) = maoOrderData(i).Clone()
                Next

                aoOrderData = FilterByOrderType(nOrderType, aoOrderData)

                If aoOrderData IsNot Nothing AndAlso aoOrderData.Length > 0 Then
                    BarsPerYear = aoOrderData(0).nNumBarsPerYear
                    Exit Function
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function NumberofTrades(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrder As COrderData
        Dim nNumTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrder In aoOrderData
                    If oOrder.aoOrders IsNot Nothing Then
                        nNumTrades += oOrder.aoOrders.Length
                    End If
                Next
            End If

ExitProc:

            NumberofTrades = nNumTrades

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function NumberofTrades(ByVal sSymbol As String, _
                                ByVal dMinDate As Date, _
                                ByVal dMaxDate As Date, _
                                ByVal nOrderType As enuTradeTypes, _
                                ByVal bAdvisorFilter As Boolean, _
                                ByVal nAdvisorLevel As Integer) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrder As COrderData
        Dim nNumTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, dMinDate, dMaxDate, nOrderType, bAdvisorFilter, nAdvisorLevel)

            If aoOrderData IsNot Nothing Then
                For Each oOrder In aoOrderData
                    If oOrder.aoOrders IsNot Nothing Then
                        nNumTrades += oOrder.aoOrders.Length
                    End If
                Next
            End If

ExitProc:

            NumberofTrades = nNumTrades

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Sums COrderData.BarsInTrade once per symbol, whereas TotalTradeLength sums BarsInTrade
    ''' per order.
    ''' </summary>
    Public Function NumberOfBarsInTrade(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrder As COrderData
        Dim nNumTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrder In aoOrderData
                    If oOrder.aoOrders IsNot Nothing Then
                        nNumTrades += oOrder.BarsInTrade()
                    End If
                Next
            End If

ExitProc:

            NumberOfBarsInTrade = nNumTrades

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the lengths in the settings given to Initialize; for example, 504 bars at 252 per
    ''' year gives 2. Here / is floating division, so a zero bars-per-year value gives Infinity,
    ''' or NaN when the length is also 0, instead of an exception.
    ''' </summary>
    Public Function NumberOfYearsInTestPeriod(ByVal bBackTest As Boolean, _
                                ByVal nNumBarsPerYear As Integer) As Single

        Dim sNativeInfo As String = String.Empty

        Try
            If bBackTest Then
                NumberOfYearsInTestPeriod = mtSettings.nLenBT / nNumBarsPerYear
            Else
                NumberOfYearsInTestPeriod = mtSettings.nLenFT / nNumBarsPerYear
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts trades whose net CalculateProfit on the trade plan is above 0, unlike the
    ''' percent-based statistics. An order without a trade plan has profit 0 and is never
    ''' counted.
    ''' </summary>
    Public Function ProfitableTrades(ByVal sSymbol As String, _
                                        ByVal bBackTest As Boolean, _
                                        ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If CalculateProfit(oOrderRecord.aoOrderTradePlan, oOrderData.nSymbolType, oOrderData.dPriceFactor, True, True) > 0 Then
                                nTrades += 1
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            ProfitableTrades = nTrades

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Percent of trades with a profit above 0; for example, 3 of 12 gives 25. Returns 0 when
    ''' there are no trades.
    ''' </summary>
    Public Function AverageHitRate(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim nNumTrades As Integer
        Dim nProfitableTrades As Integer
        Dim fHitRate As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If
            nNumTrades = NumberofTrades(sSymbol, bBackTest, nOrderType)
            nProfitableTrades = ProfitableTrades(sSymbol, bBackTest, nOrderType)

            If nNumTrades > 0 Then
                fHitRate = nProfitableTrades / nNumTrades
            End If

ExitProc:

            AverageHitRate = fHitRate * 100

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AverageNetProfitPct(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nTrades As Integer
        Dim fSum As Single
        Dim fAPR As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fSum += oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            nTrades += 1
                        Next
                    End If
                Next
                If nTrades > 0 Then
                    fAPR = fSum / nTrades
                End If
            End If

ExitProc:

            AverageNetProfitPct = fAPR

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Sum of every trade's PctNetProfit divided by the number of distinct symbols, which is
    ''' the average total per symbol. Example: symbol A with 2 and 4 and symbol B with 3 give 9
    ''' / 2 = 4.5. Symbols with no remaining orders are not counted.
    ''' </summary>
    Public Function AverageNetProfitPctSymbol(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fSum As Single
        Dim fAPR As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                Dim oSymbolsInorderData As New System.Collections.Specialized.StringCollection
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing AndAlso oOrderData.aoOrders.Length > 0 Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fSum += oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                        Next
                        If Not oSymbolsInorderData.Contains(oOrderData.sSymbol) Then
                            oSymbolsInorderData.Add(oOrderData.sSymbol)
                        End If
                    End If
                Next
                If oSymbolsInorderData.Count > 0 Then
                    fAPR = fSum / oSymbolsInorderData.Count
                End If
            End If

ExitProc:

            AverageNetProfitPctSymbol = fAPR

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Mean NetProfit per trade, as an amount, not a percent.
    ''' </summary>
    Public Function AverageNetProfit(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nTrades As Integer
        Dim fSum As Single
        Dim fAPR As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fSum += oOrderRecord.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            nTrades += 1
                        Next
                    End If
                Next
                If nTrades > 0 Then
                    fAPR = fSum / nTrades
                End If
            End If

ExitProc:

            AverageNetProfit = fAPR

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AverageTradeLength(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nTrades As Integer
        Dim nSum As Integer
        Dim fAverageTradeLength As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            nSum += oOrderRecord.BarsInTrade()
                            nTrades += 1
                        Next
                    End If
                Next
                If nTrades > 0 Then
                    fAverageTradeLength = nSum / nTrades
                End If
            End If

ExitProc:

            AverageTradeLength = fAverageTradeLength

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' APR averaged with each trade weighted by its bars in trade. APR 10 over 5 bars and 40
    ''' over 15 bars give (50 + 600) / 20 = 32.5. Trades of zero bars add nothing.
    ''' </summary>
    Public Function AverageAPR(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fSum As Single
        Dim fAPR As Single

        Dim nOrderLength As Integer
        Dim nTotalLength As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            nOrderLength = oOrderRecord.BarsInTrade()
                            fSum += oOrderRecord.APR(oOrderData.nNumBarsPerYear, oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor) * nOrderLength
                            nTotalLength += nOrderLength
                        Next
                    End If
                Next

                If nTotalLength <> 0 Then
                    fAPR = fSum / nTotalLength
                End If
            End If

ExitProc:

            AverageAPR = fAPR

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Raises the per-trade geometric mean to BarsPerYear divided by the average exposure,
    ''' before MakePercent. Example: mean 1.01 with 252 bars per year and exposure 12.6 gives
    ''' 1.01^20 ≈ 1.220. Zero exposure returns 0 instead of dividing by it.
    ''' </summary>
    Public Function EPR(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim fGeometricAverageAPR As Single
        Dim fAveragePctExposure As Single
        Dim fResult As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                EPR = 0
                Exit Function
            End If

            fAveragePctExposure = AverageExposure(sSymbol, bBackTest, nOrderType)

            If fAveragePctExposure = 0 Then
                EPR = 0
                Exit Function
            End If

            fGeometricAverageAPR = GeometryMean(sSymbol, bBackTest, nOrderType)
            fResult = CSng(fGeometricAverageAPR ^ (BarsPerYear(nOrderType) / fAveragePctExposure))

            EPR = MakePercent(fResult)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as EPR, with the average trade length as the divisor. Mean 1.005 with 252 bars per
    ''' year and an average length of 10 gives 1.005^25.2 ≈ 1.134.
    ''' </summary>
    Public Function LPR(ByVal sSymbol As String, _
                            ByVal bBackTest As Boolean, _
                            ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim fGeometricAverageAPR As Single
        Dim fAverageTradeLength As Single
        Dim fResult As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                LPR = 0
                Exit Function
            End If

            fAverageTradeLength = AverageTradeLength(sSymbol, bBackTest, nOrderType)

            If fAverageTradeLength = 0 Then
                LPR = 0
                Exit Function
            End If

            fGeometricAverageAPR = GeometryMean(sSymbol, bBackTest, nOrderType)
            fResult = CSng(fGeometricAverageAPR ^ (BarsPerYear(nOrderType) / fAverageTradeLength))

            LPR = MakePercent(fResult)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the best scaled geometric mean from GeometryMeanF. The literal 0 passed as
    ''' fBestAlpha becomes a temporary, so the alpha found there is discarded.
    ''' </summary>
    Public Function EPROptimal(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim fGeometricAverageAPR As Single
        Dim fAveragePctExposure As Single
        Dim fResult As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                EPROptimal = 0
                Exit Function
            End If

            fAveragePctExposure = AverageExposure(sSymbol, bBackTest, nOrderType)

            If fAveragePctExposure = 0 Then
                EPROptimal = 0
                Exit Function
            End If

            fGeometricAverageAPR = GeometryMeanF(sSymbol, bBackTest, nOrderType, 0)
            fResult = CSng(fGeometricAverageAPR ^ (BarsPerYear(nOrderType) / fAveragePctExposure))

            EPROptimal = MakePercent(fResult)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as LPR with the best scaled geometric mean. As in EPROptimal, the alpha found is
    ''' discarded.
    ''' </summary>
    Public Function LPROptimal(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim fGeometricAverageAPR As Single
        Dim fAverageTradeLength As Single
        Dim fResult As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                LPROptimal = 0
                Exit Function
            End If

            fAverageTradeLength = AverageTradeLength(sSymbol, bBackTest, nOrderType)

            If fAverageTradeLength = 0 Then
                LPROptimal = 0
                Exit Function
            End If

            fGeometricAverageAPR = GeometryMeanF(sSymbol, bBackTest, nOrderType, 0)
            fResult = CSng(fGeometricAverageAPR ^ (BarsPerYear(nOrderType) / fAverageTradeLength))

            LPROptimal = MakePercent(fResult)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the scaling factor in 0 to 10, in steps of 0.05, that gives the largest
    ''' geometric mean of returns. Returns 0 when nothing is loaded or when no positive factor
    ''' beats factor 0.
    ''' </summary>
    Public Function OptimalAlpha(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim fBestAlpha As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                OptimalAlpha = 0
                Exit Function
            End If
            GeometryMeanF(sSymbol, bBackTest, nOrderType, fBestAlpha)
            OptimalAlpha = fBestAlpha

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as the other overload, but trades are selected by entry date range instead of the
    ''' backtest flag, with the advisor filter off.
    ''' </summary>
    Public Function OptimalAlpha(ByVal sSymbol As String, _
                               ByVal dMinDate As Date, _
                               ByVal dMaxDate As Date, _
                               ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim fBestAlpha As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                OptimalAlpha = 0
                Exit Function
            End If
            GeometryMeanF(sSymbol, dMinDate, dMaxDate, nOrderType, fBestAlpha)
            OptimalAlpha = fBestAlpha

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Total simple percent profit scaled to a year by the bars spent in trades. For example,
    ''' 12 over 126 trade bars at 252 bars per year gives 24. Zero trade bars return 0.
    ''' </summary>
    Public Function AverageAPROffProfitPct(ByVal sSymbol As String, _
                            ByVal bBackTest As Boolean, _
                            ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fAverageAPROffProfitPct As Single

        Dim nNumBarsPerYear As Integer
        Dim nTotalLength As Integer
        Dim fTotalProfitPct As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            nNumBarsPerYear = BarsPerYear(nOrderType)
            nTotalLength = TotalTradeLength(sSymbol, bBackTest, nOrderType)

            If nTotalLength > 0 Then

                aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

                If aoOrderData IsNot Nothing Then
                    For Each oOrderData In aoOrderData
                        If oOrderData.aoOrders IsNot Nothing Then
                            For Each oOrderRecord In oOrderData.aoOrders
                                fTotalProfitPct += oOrderRecord.PctNetProfitSimple(oOrderData, nNumBarsPerYear)
                            Next
                        End If
                    Next

                    fAverageAPROffProfitPct = fTotalProfitPct * nNumBarsPerYear / nTotalLength
                End If
            End If

ExitProc:

            AverageAPROffProfitPct = fAverageAPROffProfitPct

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function LongestTrade(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nLongestTrade As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If nLongestTrade < oOrderRecord.BarsInTrade Then
                                nLongestTrade = oOrderRecord.BarsInTrade
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            LongestTrade = nLongestTrade

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function ShortestTrade(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nShortestTrade As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            ' Starting from the longest trade lets the minimum search only go down. With no
            ' trades, both values are 0.
            nShortestTrade = LongestTrade(sSymbol, bBackTest, nOrderType)

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If nShortestTrade > oOrderRecord.BarsInTrade Then
                                nShortestTrade = oOrderRecord.BarsInTrade
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            ShortestTrade = nShortestTrade

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds each filtered symbol's stored window length once, whether or not any of its orders
    ''' remain after filtering.
    ''' </summary>
    Public Function TotalPeriodLength(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim nTotalLength As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData

                    If bBackTest Then
                        nTotalLength += oOrderData.nBTLength
                    Else
                        nTotalLength += oOrderData.nFTLength
                    End If
                Next
            End If

ExitProc:

            TotalPeriodLength = nTotalLength

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function TotalTradeLength(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nTotalLength As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            nTotalLength += oOrderRecord.BarsInTrade()
                        Next
                    End If
                Next
            End If

ExitProc:

            TotalTradeLength = nTotalLength

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AverageProfitNotLoss(ByVal sSymbol As String, _
                                            ByVal bBackTest As Boolean, _
                                            ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fProfit As Single
        Dim fSum As Single
        Dim fAverageProfit As Single
        Dim nNumTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fProfit = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fProfit > 0 Then
                                fSum += fProfit
                                nNumTrades += 1
                            End If
                        Next
                    End If
                Next
                If nNumTrades > 0 Then
                    fAverageProfit = fSum / nNumTrades
                End If
            End If

ExitProc:

            AverageProfitNotLoss = fAverageProfit

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Largest PctNetProfit among trades above 0. Returns 0 when no trade made a profit.
    ''' </summary>
    Public Function HighestProfit(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fProfit As Single
        Dim fHighestProfit As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fProfit = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fProfit > 0 AndAlso fHighestProfit < fProfit Then
                                fHighestProfit = fProfit
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            HighestProfit = fHighestProfit

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Smallest positive PctNetProfit, starting from HighestProfit. Returns 0 when no trade
    ''' made a profit.
    ''' </summary>
    Public Function LowestProfit(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fProfit As Single
        Dim fLowestProfit As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            fLowestProfit = HighestProfit(sSymbol, bBackTest, nOrderType)

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fProfit = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fProfit > 0 AndAlso fProfit < fLowestProfit Then
                                fLowestProfit = fProfit
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            LowestProfit = fLowestProfit

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Longest run of trades with NetProfit above 0, in stored order. The run is not reset
    ''' between symbols, so one symbol's last trades can join the next symbol's first trades. A
    ''' zero-profit trade ends the run.
    ''' </summary>
    Public Function ConsecutiveWins(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nConsecutiveWins As Integer
        Dim nMaxWins As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If oOrderRecord.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) > 0 Then
                                nConsecutiveWins += 1
                                If nConsecutiveWins > nMaxWins Then nMaxWins = nConsecutiveWins
                            Else
                                nConsecutiveWins = 0
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            ConsecutiveWins = nMaxWins

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Mean of the negative PctNetProfit values only, so the result is 0 or below.
    ''' </summary>
    Public Function AverageLoss(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fProfit As Single
        Dim fSum As Single
        Dim fAverageProfit As Single
        Dim nNumTrades As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fProfit = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fProfit < 0 Then
                                fSum += fProfit
                                nNumTrades += 1
                            End If
                        Next
                    End If
                Next
                If nNumTrades > 0 Then
                    fAverageProfit = fSum / nNumTrades
                End If
            End If

ExitProc:

            AverageLoss = fAverageProfit

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Most negative PctNetProfit, which is the biggest loss. Returns 0 when no trade lost.
    ''' </summary>
    Public Function HighestLoss(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fProfit As Single
        Dim fLowestLoss As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fProfit = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fProfit < 0 AndAlso fProfit < fLowestLoss Then
                                fLowestLoss = fProfit
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            HighestLoss = fLowestLoss

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Negative PctNetProfit closest to zero, which is the smallest loss. It starts from
    ''' HighestLoss and gives 0 when no trade lost.
    ''' </summary>
    Public Function LowestLoss(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fProfit As Single
        Dim fHighestLoss As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            fHighestLoss = HighestLoss(sSymbol, bBackTest, nOrderType)

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fProfit = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor)
                            If fProfit < 0 AndAlso fProfit > fHighestLoss Then
                                fHighestLoss = fProfit
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            LowestLoss = fHighestLoss

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Longest run of trades with NetProfit below 0, counted the same way as ConsecutiveWins. A
    ''' zero-profit trade ends this run as well.
    ''' </summary>
    Public Function ConsecutiveLosses(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Integer

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nConsecutiveLosses As Integer
        Dim nMaxLoss As Integer

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If oOrderRecord.NetProfit(oOrderData.nSymbolType, oOrderData.dPriceFactor) < 0 Then
                                nConsecutiveLosses += 1
                                If nConsecutiveLosses > nMaxLoss Then nMaxLoss = nConsecutiveLosses
                            Else
                                nConsecutiveLosses = 0
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            ConsecutiveLosses = nMaxLoss

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AverageWDD(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nNumTrades As Integer
        Dim fWDD As Single
        Dim fSum As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fSum += oOrderRecord.WDD
                            nNumTrades += 1
                        Next
                    End If
                Next
                If nNumTrades > 0 Then
                    fWDD = fSum / nNumTrades
                End If
            End If

ExitProc:

            AverageWDD = fWDD

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Largest WDD over the filtered trades, never below 0.
    ''' </summary>
    Public Function WorstWDD(ByVal sSymbol As String, _
                                ByVal bBackTest As Boolean, _
                                ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim fWDD As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If oOrderRecord.WDD > fWDD Then
                                fWDD = oOrderRecord.WDD
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            WorstWDD = fWDD

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Bars spent in trades over the summed backtest or forward-test lengths of every filtered
    ''' symbol, in percent. For example, 125 trade bars across two symbols of 250 bars each
    ''' gives 25. This checks moDBResults rather than whether data is loaded.
    ''' </summary>
    Public Function PercentInTrade(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim nTotalPeriodLen As Integer
        Dim nTradeLen As Integer
        Dim fInTrade As Single

        Try
            If moDBResults Is Nothing Then
                GoTo ExitProc
            End If

            nTotalPeriodLen = TotalPeriodLength(sSymbol, bBackTest, nOrderType)
            nTradeLen = TotalTradeLength(sSymbol, bBackTest, nOrderType)

            If nTotalPeriodLen > 0 Then
                fInTrade = (nTradeLen / nTotalPeriodLen) * 100
            End If

ExitProc:

            PercentInTrade = fInTrade

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Largest UnrealizedGain over the filtered trades, never below 0.
    ''' </summary>
    Public Function LargestUnrealGain(ByVal sSymbol As String, _
    ByVal bBackTest As Boolean, _
    ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nLargest As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If oOrderRecord.UnrealizedGain > nLargest Then
                                nLargest = oOrderRecord.UnrealizedGain
                            End If
                        Next
                    End If
                Next
            End If

ExitProc:

            LargestUnrealGain = nLargest

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function AverageEfficiency(ByVal sSymbol As String, _
            ByVal bBackTest As Boolean, _
            ByVal nOrderType As enuTradeTypes) As Single

        Dim sNativeInfo As String = String.Empty
        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nNumTrades As Integer
        Dim fSum As Single
        Dim fAverageEfficiency As Single

        Try
            If maoOrderData Is Nothing OrElse maoOrderData.Length <= 0 Then
                GoTo ExitProc
            End If

            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            fSum += oOrderRecord.Efficiency()
                            nNumTrades += 1
                        Next
                    End If
                Next
                If nNumTrades > 0 Then
                    fAverageEfficiency = fSum / nNumTrades
                End If
            End If

ExitProc:

            AverageEfficiency = fAverageEfficiency

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Keeps the entries whose sSymbol equals sSymbol under String.Compare, which is
    ''' case-sensitive and culture-aware. A Nothing or empty sSymbol keeps everything, and no
    ''' match gives an empty array.
    ''' </summary>
    Private Function FilterBySymbol(ByVal sSymbol As String, _
                                    ByVal aoOrderData() As COrderData) As COrderData()

        Dim aoFilteredOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim nIndex As Integer

        If aoOrderData Is Nothing Then
            Return Nothing
        End If

        If sSymbol Is Nothing OrElse sSymbol.Length = 0 Then
            Return aoOrderData
        End If

        ReDim aoFilteredOrderData(-1)

        For Each oOrderData In aoOrderData
            If oOrderData IsNot Nothing AndAlso String.Compare(oOrderData.sSymbol, sSymbol) = 0 Then
                If nIndex >= aoFilteredOrderData.Length Then
                    ' Grows 1001 slots at a time, and the final resize trims the unused tail.
                    ReDim Preserve aoFilteredOrderData(nIndex + 1000)
                End If
                aoFilteredOrderData(nIndex) = oOrderData
                nIndex += 1
            End If
        Next

        If aoFilteredOrderData.Length <> nIndex Then ReDim Preserve aoFilteredOrderData(nIndex - 1)

        Return (aoFilteredOrderData)

    End Function

    ''' <summary>
    ''' Keeps, per symbol, the orders whose bBackTest equals the flag. Orders whose trade plan
    ''' has exactly one entry are always removed here. Orders with no plan, or with several
    ''' entries, are kept when the flag matches.
    ''' </summary>
    Private Function FilterByBackTest(ByVal bBackTest As Boolean, _
                                    ByVal aoOrderData() As COrderData) As COrderData()

        Dim aoOrders() As COrderRecord
        Dim nOrderIndex As Integer
        Dim i As Integer
        Dim oOrderRecord As COrderRecord

        If aoOrderData Is Nothing Then
            Return Nothing
        End If

        ' When BTFilterDisabled is set, the data comes back untouched. Backtest and
        ' forward-test callers then both see every order, including single-entry plans.
        If mbBTFilterDisabled Then
            Return aoOrderData
        End If

        For i = 0 To aoOrderData.Length - 1
            If aoOrderData(i) IsNot Nothing AndAlso aoOrderData(i).aoOrders IsNot Nothing AndAlso aoOrderData(i).aoOrders.Length > 0 Then
                ' Orders are cloned into a scratch array first, because the kept ones are
                ' written back into the same aoOrders array while it is being compacted.
                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For nOrderIndex = 0 To aoOrderData(i).aoOrders.Length - 1
                    If aoOrderData(i).aoOrders(nOrderIndex) IsNot Nothing Then
                        aoOrders(nOrderIndex) = aoOrderData(i).aoOrders(nOrderIndex).Clone
                    End If
                Next

                nOrderIndex = 0
                For Each oOrderRecord In aoOrders
                    If oOrderRecord.aoOrderTradePlan Is Nothing OrElse oOrderRecord.aoOrderTradePlan.Length <> 1 Then
                        If ((oOrderRecord.bBackTest = bBackTest)) Then
                            aoOrderData(i).aoOrders(nOrderIndex) = oOrderRecord
                            nOrderIndex = nOrderIndex + 1
                        End If
                    End If
                Next

                ' When no order is kept, the array resizes to an upper bound of -1, which is
                ' empty, not Nothing.
                If aoOrderData(i).aoOrders.Length <> nOrderIndex Then ReDim Preserve aoOrderData(i).aoOrders(nOrderIndex - 1)
            End If
        Next

        Return (aoOrderData)

    End Function

    ''' <summary>
    ''' Keeps orders whose entry date lies in [dMinDate, dMaxDate], both ends inclusive. A
    ''' dMaxDate at midnight therefore excludes entries later that day. Single-entry trade plans
    ''' are removed here, the same as in FilterByBackTest.
    ''' </summary>
    Private Function FilterByDateRange(ByVal dMinDate As Date, _
                                ByVal dMaxDate As Date, _
                                ByVal aoOrderData() As COrderData) As COrderData()

        Dim aoOrders() As COrderRecord
        Dim nOrderIndex As Integer
        Dim i As Integer
        Dim oOrderRecord As COrderRecord

        If aoOrderData Is Nothing Then
            Return Nothing
        End If

        For i = 0 To aoOrderData.Length - 1
            If aoOrderData(i) IsNot Nothing AndAlso aoOrderData(i).aoOrders IsNot Nothing AndAlso aoOrderData(i).aoOrders.Length > 0 Then
                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For nOrderIndex = 0 To aoOrderData(i).aoOrders.Length - 1
                    If aoOrderData(i).aoOrders(nOrderIndex) IsNot Nothing Then
                        aoOrders(nOrderIndex) = aoOrderData(i).aoOrders(nOrderIndex).Clone
                    End If
                Next

                nOrderIndex = 0

                For Each oOrderRecord In aoOrders
                    If oOrderRecord.aoOrderTradePlan Is Nothing OrElse oOrderRecord.aoOrderTradePlan.Length <> 1 Then
                        If oOrderRecord.dEntryDate >= dMinDate And oOrderRecord.dEntryDate <= dMaxDate Then
                            aoOrderData(i).aoOrders(nOrderIndex) = oOrderRecord
                            nOrderIndex = nOrderIndex + 1
                        End If
                    End If
                Next

                If aoOrderData(i).aoOrders.Length <> nOrderIndex Then ReDim Preserve aoOrderData(i).aoOrders(nOrderIndex - 1)
            End If
        Next

        Return (aoOrderData)

    End Function

    ''' <summary>
    ''' nTradeTypeAll returns the data untouched and nTradeTypeLong keeps long orders. Any other
    ''' value keeps every order that is not long.
    ''' </summary>
    Private Function FilterByOrderType(ByVal nOrderType As enuTradeTypes, _
                                ByVal aoOrderData() As COrderData) As COrderData()

        Dim aoOrders() As COrderRecord
        Dim nOrderIndex As Integer
        Dim i As Integer
        Dim oOrderRecord As COrderRecord

        If aoOrderData Is Nothing Then
            Return Nothing
        End If

        If nOrderType = enuTradeTypes.enuBoth Then
            Return aoOrderData
        End If

        For i = 0 To aoOrderData.Length - 1
            If aoOrderData(i) IsNot Nothing AndAlso aoOrderData(i).aoOrders IsNot Nothing AndAlso aoOrderData(i).aoOrders.Length > 0 Then
                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For nOrderIndex = 0 To aoOrderData(i).aoOrders.Length - 1
                    If aoOrderData(i).aoOrders(nOrderIndex) IsNot Nothing Then
                        aoOrders(nOrderIndex) = aoOrderData(i).aoOrders(nOrderIndex).Clone
                    End If
                Next

                nOrderIndex = 0

                For Each oOrderRecord In aoOrders
                    If oOrderRecord.IsLong() = (nOrderType = enuTradeTypes.enuLongs) Then
                        aoOrderData(i).aoOrders(nOrderIndex) = oOrderRecord
                        nOrderIndex += 1
                    End If
                Next

                If aoOrderData(i).aoOrders.Length <> nOrderIndex Then ReDim Preserve aoOrderData(i).aoOrders(nOrderIndex - 1)
            End If
        Next

        Return (aoOrderData)

    End Function

    ''' <summary>
    ''' Level 0 returns the data untouched. Any other level keeps only orders whose nADV is at
    ''' or above it.
    ''' </summary>
    Private Function FilterByAdvisor(ByVal nAdvisorLevel As Integer, _
                                ByVal aoOrderData() As COrderData) As COrderData()

        Dim aoOrders() As COrderRecord
        Dim nOrderIndex As Integer
        Dim i As Integer
        Dim oOrderRecord As COrderRecord

        If aoOrderData Is Nothing Then
            Return Nothing
        End If

        If nAdvisorLevel = 0 Then
            Return aoOrderData
        End If

        'assuming input list is ranked
        For i = 0 To aoOrderData.Length - 1
            If aoOrderData(i) IsNot Nothing AndAlso aoOrderData(i).aoOrders IsNot Nothing AndAlso aoOrderData(i).aoOrders.Length > 0 Then
                ReDim aoOrders(aoOrderData(i).aoOrders.Length - 1)
                For nOrderIndex = 0 To aoOrderData(i).aoOrders.Length - 1
                    If aoOrderData(i).aoOrders(nOrderIndex) IsNot Nothing Then
                        aoOrders(nOrderIndex) = aoOrderData(i).aoOrders(nOrderIndex).Clone
                    End If
                Next

                nOrderIndex = 0

                For Each oOrderRecord In aoOrders
                    If oOrderRecord.nADV >= nAdvisorLevel Then
                        aoOrderData(i).aoOrders(nOrderIndex) = oOrderRecord
                        nOrderIndex += 1
                    End If
                Next

                If aoOrderData(i).aoOrders.Length <> nOrderIndex Then ReDim Preserve aoOrderData(i).aoOrders(nOrderIndex - 1)
            End If
        Next

        Return (aoOrderData)

    End Function

    ''' <summary>
    ''' Rebuilds a COrderData from the long binary field in one GetChunk call. A Null field
    ''' gives Nothing, so arrays filled from here can contain Nothing entries. moConditionMgr
    ''' must already be set, which SetResultsDatabase does.
    ''' </summary>
    Private Function GetOrderData(ByVal oDataField As DAO.Field) As COrderData

        Dim tOrderData As New COrderData
        Dim oBR As IO.BinaryReader
        Dim oMStream As IO.MemoryStream
        Dim abBytes() As Byte
        Dim lSize As Integer

        abBytes = Nothing

        If IsDBNull(oDataField.Value) Or oDataField.Value Is Nothing Then
            Return Nothing
        End If

        ' FieldSize is the stored byte count of a long binary value, so the chunk covers the
        ' entire value.
        lSize = oDataField.FieldSize

        abBytes = oDataField.GetChunk(0, lSize)

        'create a memory stream and put the bytes in the stream with corret offset
        oMStream = New System.IO.MemoryStream(abBytes)
        oBR = New IO.BinaryReader(oMStream)

        tOrderData.FromBinary(oBR, moConditionMgr)

        ' Closing the reader also closes the memory stream under it.
        oBR.Close()

        Return (tOrderData)

    End Function

    ''' <summary>
    ''' Writes the single row keyed by moSymbolMgr.SymbolIndex: the row is added when missing
    ''' and its OrderData overwritten when present.
    ''' </summary>
    Private Sub SaveOrderData(ByVal tOrderData As COrderData)

        Dim sSQL As String
        Dim rsOrders As DAO.Recordset

        ' With no orders nothing is written, so a row already stored for the symbol keeps its
        ' previous content.
        If tOrderData.aoOrders Is Nothing Then Exit Sub
        If tOrderData.aoOrders.Length <= 0 Then Exit Sub

        ' The row is chosen by the symbol moSymbolMgr currently holds, not by
        ' tOrderData.sSymbol. That symbol is set through Initialize, SetSymbolInfo or
        ' LoadOrdersForSymbol.
        sSQL = "Select * From [" & SQLFixup(msTableName) & "] Where [SymbolIndex] = " & moSymbolMgr.SymbolIndex
        rsOrders = moDBResults.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' SymbolIndex is the primary key, so at most one row can match.
        If rsOrders.EOF Then
            rsOrders.AddNew()
            rsOrders.Fields("SymbolIndex").Value = moSymbolMgr.SymbolIndex
        Else
            rsOrders.Edit()
        End If

        SaveOrderDataToBinary(tOrderData, rsOrders.Fields("OrderData"))

        rsOrders.Update()
        rsOrders.Close()

    End Sub

    ''' <summary>
    ''' Serializes tOrderData with ToBinary into memory, then writes the bytes into the long
    ''' binary field in CHUNK_SIZE pieces. The recordset must already be in AddNew or Edit mode,
    ''' which SaveOrderData sets before calling this.
    ''' </summary>
    Private Sub SaveOrderDataToBinary(ByVal tOrderData As COrderData, _
                                        ByVal oField As DAO.Field)

        Dim oBW As IO.BinaryWriter
        Dim oMStream As IO.MemoryStream
        Dim abOrderData() As Byte
        Dim lMaxBytes As Integer = CHUNK_SIZE

        If tOrderData.aoOrders Is Nothing Then Exit Sub
        If tOrderData.aoOrders.Length = 0 Then Exit Sub

        'initialize a memory stream and store the binary data
        oMStream = New System.IO.MemoryStream
        oBW = New IO.BinaryWriter(oMStream)
        tOrderData.ToBinary(oBW, moConditionMgr)
        'set the position of the stream back to the beggining
        oMStream.Position = 0
        ' Clearing the field first makes AppendChunk start from an empty value instead of
        ' adding to the bytes already stored for this symbol.
        oField.Value = Nothing
        'loop through the stream adding the data to the olefield
        Do While oMStream.Position < oMStream.Length
            ' The last piece is cut to what is left. A 40,000-byte stream goes out as 16,384,
            ' 16,384 and 7,232 bytes.
            If oMStream.Position + lMaxBytes > oMStream.Length Then
                lMaxBytes = CInt(oMStream.Length - oMStream.Position)
            End If
            ReDim abOrderData(lMaxBytes - 1)
            oMStream.Read(abOrderData, 0, lMaxBytes)
            oField.AppendChunk(abOrderData)
        Loop

        oMStream.Close()

    End Sub

    ''' <summary>
    ''' Creates a table with one row per symbol: SymbolIndex is the primary key, and OrderData
    ''' holds the symbol's whole serialized COrderData. In Jet DDL, IMAGE creates a long binary
    ''' (OLE Object) column, which is the type GetChunk and AppendChunk work on.
    ''' </summary>
    Private Sub CreateOrdersTable(ByVal sTableName As String)

        Dim sSQL As String

        sSQL = "CREATE TABLE [" & sTableName & "] " & _
               "([SymbolIndex]  INT NOT NULL, " & _
                " [OrderData]    IMAGE, " & _
               "Primary Key ([SymbolIndex]))"

        moDBResults.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' Matches case-insensitively, the same way Access treats table names. It only sees what
    ''' TableDefs held at its last refresh, which is why callers run TableDefs.Refresh first.
    ''' </summary>
    Private Shared Function TableExists(ByVal oDB As DAO.Database, ByVal sTableName As String) As Boolean

        Dim i As Integer
        Dim bFound As Boolean

        For i = 0 To oDB.TableDefs.Count - 1
            If StrComp(oDB.TableDefs(i).Name, sTableName, CompareMethod.Text) = 0 Then
                bFound = True
                Exit For
            End If
        Next
        TableExists = bFound

    End Function

    ''' <summary>
    ''' Computes the profit of a trade plan. Every entry adds -quantity × price × price factor,
    ''' and commissions are taken off when bNet is set. Example: +10 at 50 then -10 at 55 with
    ''' factor 1 gives -500 + 550 = 50. A Nothing or empty plan gives 0.
    ''' </summary>
    Public Shared Function CalculateProfit(ByVal aoOrderTradePlan() As COrderTradePlan, _
                                            ByVal nMainSymbolType As enuSymbolType, _
                                            ByVal dMainPriceFactor As Double, _
                                            ByVal bNet As Boolean, _
                                            ByVal bWeighted As Boolean) As Single

        Dim sNativeInfo As String = String.Empty
        Dim dblCalculatedProfit As Double
        Dim dblLegProfit As Double
        Dim nSymbolType As enuSymbolType
        Dim dPriceFactor As Double
        Dim nGlobalCurrencyIndicator As enuGlobalCurrencyIndicator
        Dim fTotalCommissions As Single = 0
        Dim dExchangeRate As Double

        Try
            If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then
                CalculateProfit = 0
                Exit Function
            End If

            For nTradeLegIndex As Integer = 0 To aoOrderTradePlan.Length - 1

                With aoOrderTradePlan(nTradeLegIndex)
                    ' Main-symbol entries use the symbol type and factor passed in. Other
                    ' entries use the values of their own trade-on symbol.
                    If .bMainSymbol Then
                        nSymbolType = nMainSymbolType
                        dPriceFactor = dMainPriceFactor
                    Else
                        nSymbolType = .oTradeOnSymbolX.nSymbolType
                        dPriceFactor = .oTradeOnSymbolX.dblPriceFactor
                    End If
                    If bNet Then
                        fTotalCommissions += .fCommissions
                    End If
                    ' Futures entries take the factor stored on the trade plan entry itself,
                    ' not the factor chosen just above.
                    If nSymbolType = enuSymbolType.enuSymbolTypeFuture Then
                        dblLegProfit = -.fQuantity * .fPrice * .dPriceFactor
                    Else
                        dblLegProfit = -.fQuantity * .fPrice * dPriceFactor
                    End If
                End With

                dblCalculatedProfit += dblLegProfit
                ' This is overwritten on every pass, so only the last entry's exchange rate is
                ' used for the conversion below.
                dExchangeRate = aoOrderTradePlan(nTradeLegIndex).fExchangeRate
            Next

            ' The currency check looks only at the first entry's symbol type and symbol. For
            ' indicator 1 or 3 against USD, the whole sum is divided by the rate.
            If aoOrderTradePlan(0).nSymbolType = enuSymbolType.enuSymbolTypeForex Then
                nGlobalCurrencyIndicator = ForexGlobalCurrencyIndicator(aoOrderTradePlan(0).sSymbol, "USD")
                If nGlobalCurrencyIndicator = 1 OrElse nGlobalCurrencyIndicator = 3 Then
                    dblCalculatedProfit = (dblCalculatedProfit) / dExchangeRate
                End If
            End If

            ' Commissions are subtracted after the division, so they are not converted by the
            ' exchange rate.
            dblCalculatedProfit -= fTotalCommissions

            CalculateProfit = CSng(dblCalculatedProfit)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Largest total absolute quantity held across all legs at any step. Example: step 0 with
    ''' +10 and -5 gives 15 and step 1 with +10 and 0 gives 10, so the result is 15. A Nothing
    ''' plan gives 1, and with bWeighted the result is never below 1.
    ''' </summary>
    Public Shared Function LargestInvestment(ByVal aoOrderTradePlan() As COrderTradePlan, ByVal bWeighted As Boolean) As Single

        Dim sNativeInfo As String = String.Empty
        Dim nLargest As Single
        Dim nLeg As Integer
        Dim nStep As Integer

        Dim afQuantity()() As Single = Nothing     '1st index is for Steps 2nd index is for legs
        Dim fValue As Single

        Try
            If aoOrderTradePlan Is Nothing Then
                LargestInvestment = 1
                Exit Function
            End If

            nLargest = 0
            If bWeighted Then nLargest = 1

            GetClosableQuantityForEachLegPerStep(aoOrderTradePlan, afQuantity)
            For nStep = 0 To afQuantity.GetLength(0) - 1
                fValue = 0
                If afQuantity(nStep) IsNot Nothing Then
                    For nLeg = 0 To afQuantity(nStep).Length - 1
                        fValue += Math.Abs(afQuantity(nStep)(nLeg))
                    Next nLeg
                End If
                If nLargest < fValue Then nLargest = fValue
            Next nStep

            LargestInvestment = nLargest

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds anQuantity(step)(leg), the running quantity of each leg after each step. A leg's
    ''' value at a step is its value at the previous step plus the quantities of that step's
    ''' entries. Example: at step 0 legs 0 and 1 take +10 and -10, and at step 1 leg 0 takes -4;
    ''' the rows are [10, -10] and [6, 0].
    ''' </summary>
    Public Shared Sub GetClosableQuantityForEachLegPerStep(ByVal aoOrderTradePlan() As COrderTradePlan, ByRef anQuantity()() As Single)

        Dim sNativeInfo As String = String.Empty
        Dim nTPIndex As Integer
        Dim nLegID As Integer
        Dim nStep As Integer
        Dim nTotalSteps As Integer

        Try
            anQuantity = Nothing
            'validating input - parameters
            If aoOrderTradePlan Is Nothing Then Exit Sub

            ' -1- Getting all legs from tradeplan grouped by LegID
            Dim oOrderTradePlanBucket As SortedList(Of Short, COrderTradePlan())
            oOrderTradePlanBucket = GetOrderTradplanGroupedByLegID(aoOrderTradePlan)

            ' -2- Calculating total amount of steps in aoOrderTradeplan
            nTotalSteps = GetTotalSteps(aoOrderTradePlan)

            ' Steps and leg IDs are used directly as indexes. Steps must run from 0 to the
            ' highest step, and leg IDs from 0 to the number of distinct legs minus 1. Rows
            ' for steps without entries stay Nothing, and the step after such a row starts
            ' with no carried value.
            ReDim anQuantity(nTotalSteps - 1)
            ' The previous row is read at the moment each entry is processed. Entries must
            ' therefore come in ascending step order for the carry to see a complete previous
            ' row. A leg with no entry at a step keeps 0 in that row, not its earlier
            ' quantity.
            For nTPIndex = 0 To aoOrderTradePlan.Length - 1
                If aoOrderTradePlan(nTPIndex) IsNot Nothing Then
                    nStep = aoOrderTradePlan(nTPIndex).nStep
                    nLegID = aoOrderTradePlan(nTPIndex).nLegID
                    ' -1- Checking is (.nStep, .nlegID) is already added into array anQuantity
                    If anQuantity(nStep) IsNot Nothing Then
                        ' If yes then adding TP(nTPIndex).Quantity into a (.nStep, .nlegID) item
                        If nStep > 0 AndAlso anQuantity(nStep - 1) IsNot Nothing AndAlso GetOrderTradeplanIndexByStepAndLegId(aoOrderTradePlan, nStep, nLegID) = nTPIndex Then
                            anQuantity(nStep)(nLegID) += anQuantity(nStep - 1)(nLegID)
                        End If
                        anQuantity(nStep)(nLegID) += aoOrderTradePlan(nTPIndex).fQuantity
                    Else
                        ' If no then creating row with length based on number of unique leg 
                        ReDim anQuantity(nStep)(oOrderTradePlanBucket.Count - 1)
                        If nStep > 0 AndAlso anQuantity(nStep - 1) IsNot Nothing Then
                            anQuantity(nStep)(nLegID) += anQuantity(nStep - 1)(nLegID)
                        End If
                        anQuantity(nStep)(nLegID) += aoOrderTradePlan(nTPIndex).fQuantity
                    End If
                End If
            Next nTPIndex

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same running-quantity table as GetClosableQuantityForEachLegPerStep, limited
    ''' to steps up to nAtStep, and returns only the row for nAtStep. afQuantity is Nothing when
    ''' nAtStep is past the last step or that step has no entries.
    ''' </summary>
    Public Shared Sub GetClosableQuantityForEachLegAtStep(ByVal aoOrderTradePlan() As COrderTradePlan, _
                                                          ByVal nAtStep As Integer, _
                                                          ByRef afQuantity() As Single)

        Dim sNativeInfo As String = String.Empty
        Dim nTPIndex As Integer
        Dim nLegID As Integer
        Dim nStep As Integer
        Dim nTotalSteps As Integer

        Try
            Dim anQuantity()() As Single = Nothing     '1st index is for Steps 2nd index is for legs

            afQuantity = Nothing
            'validating input - parameters
            If aoOrderTradePlan Is Nothing Then Exit Sub

            ' -1- Getting all legs from tradeplan grouped by LegID
            Dim oOrderTradePlanBucket As SortedList(Of Short, COrderTradePlan())
            oOrderTradePlanBucket = GetOrderTradplanGroupedByLegID(aoOrderTradePlan)

            ' -2- Calculating total amount of steps in aoOrderTradeplan
            nTotalSteps = GetTotalSteps(aoOrderTradePlan)

            ReDim anQuantity(nTotalSteps - 1)
            For nTPIndex = 0 To aoOrderTradePlan.Length - 1
                If aoOrderTradePlan(nTPIndex) IsNot Nothing Then
                    nStep = aoOrderTradePlan(nTPIndex).nStep
                    nLegID = aoOrderTradePlan(nTPIndex).nLegID
                    If nStep <= nAtStep Then
                        ' -1- Checking is (.nStep, .nlegID) is already added into array anQuantity
                        If anQuantity(nStep) IsNot Nothing Then
                            ' If yes then adding TP(nTPIndex).Quantity into a (.nStep, .nlegID) item
                            If nStep > 0 AndAlso GetOrderTradeplanIndexByStepAndLegId(aoOrderTradePlan, nStep, nLegID) = nTPIndex Then
                                ' The previous row is read here without a check. Every step
                                ' below a step that has entries must itself have at least one
                                ' entry.
                                anQuantity(nStep)(nLegID) += anQuantity(nStep - 1)(nLegID)
                            End If
                            anQuantity(nStep)(nLegID) += aoOrderTradePlan(nTPIndex).fQuantity
                        Else
                            ' If no then creating row with length based on number of unique leg 
                            ReDim anQuantity(nStep)(oOrderTradePlanBucket.Count - 1)
                            If nStep > 0 Then
                                anQuantity(nStep)(nLegID) += anQuantity(nStep - 1)(nLegID)
                            End If
                            anQuantity(nStep)(nLegID) += aoOrderTradePlan(nTPIndex).fQuantity
                        End If
                    End If
                End If
            Next nTPIndex

            ' anQuantity has GetTotalSteps rows, so this test covers an nAtStep beyond the end
            ' of the plan.
            If anQuantity IsNot Nothing AndAlso anQuantity.Length >= nAtStep + 1 Then
                afQuantity = anQuantity(nAtStep)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the highest nStep plus one. A plan of only Nothing entries gives 1, and negative
    ''' steps never raise the result because the maximum starts at 0.
    ''' </summary>
    Private Shared Function GetTotalSteps(ByVal aoOrderTradeplan() As COrderTradePlan) As Integer

        Dim nTPIndex As Integer
        Dim nStep As Integer

        For nTPIndex = 0 To aoOrderTradeplan.Length - 1
            If aoOrderTradeplan(nTPIndex) IsNot Nothing AndAlso aoOrderTradeplan(nTPIndex).nStep > nStep Then nStep = aoOrderTradeplan(nTPIndex).nStep
        Next nTPIndex

        GetTotalSteps = nStep + 1

    End Function

    ''' <summary>
    ''' Without a trade plan, the stored percent comes back as a fraction, so 5 becomes 0.05.
    ''' With a plan, the plan-based overload below is used.
    ''' </summary>
    Public Shared Function CalculateProfitPercent(ByVal oOrder As COrderStrategy, _
                                ByVal sSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sExchange As String, _
                                ByVal nSymbolType As enuSymbolType, _
                                ByVal dPriceFactor As Double, _
                                ByVal dMargin As Double, _
                                ByVal bNet As Boolean) As Single

        Dim sNativeInfo As String = String.Empty

        Try
            If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length <= 0 Then
                If bNet Then CalculateProfitPercent = oOrder.fProfitPctNet / 100 Else CalculateProfitPercent = oOrder.fProfitPctGross / 100
            Else
                CalculateProfitPercent = CalculateProfitPercent(oOrder.aoOrderTradePlan, sSymbol, sCountry, sExchange, nSymbolType, dPriceFactor, dMargin, bNet)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The margin from CTradeStats.Margin is divided by the first entry's absolute quantity,
    ''' and the profit is divided by that. Example: margin 2,000 with first quantity 100 gives
    ''' 20, so a profit of 50 returns 2.5. Zero margin or a zero first quantity returns 0
    ''' instead of dividing.
    ''' </summary>
    Public Shared Function CalculateProfitPercent(ByVal aoOrderTradePlan() As COrderTradePlan, _
                        ByVal sSymbol As String, _
                        ByVal sCountry As String, _
                        ByVal sExchange As String, _
                        ByVal nSymbolType As enuSymbolType, _
                        ByVal dPriceFactor As Double, _
                        ByVal dMargin As Double, _
                        ByVal bNet As Boolean) As Single

        Dim sNativeInfo As String = String.Empty
        Dim nMargin As Single

        Try
            If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then
                CalculateProfitPercent = 0
                Exit Function
            End If

            nMargin = CSng(CTradeStats.Margin(aoOrderTradePlan, 1, sSymbol, sCountry, sExchange))

            If nMargin = 0 Then
                CalculateProfitPercent = 0
                Exit Function
            End If

            If aoOrderTradePlan(0).fQuantity = 0 Then
                CalculateProfitPercent = 0
                Exit Function
            End If

            nMargin = nMargin / Math.Abs(aoOrderTradePlan(0).fQuantity)

            CalculateProfitPercent = CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, bNet, True) / nMargin

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as CalculateProfitPercent, except that bWeighted is passed to CalculateProfit as
    ''' False.
    ''' </summary>
    Public Shared Function CalculateProfitPercentUnWeighted(ByVal oOrder As COrderStrategy, _
                                ByVal sSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sExchange As String, _
                                ByVal nSymbolType As enuSymbolType, _
                                ByVal dPriceFactor As Double, _
                                ByVal dMargin As Double, _
                                ByVal bNet As Boolean) As Single

        Dim sNativeInfo As String = String.Empty

        Try
            If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length <= 0 Then
                If bNet Then CalculateProfitPercentUnWeighted = oOrder.fProfitPctNet / 100 Else CalculateProfitPercentUnWeighted = oOrder.fProfitPctGross / 100
            Else
                CalculateProfitPercentUnWeighted = CalculateProfitPercentUnWeighted(oOrder.aoOrderTradePlan, sSymbol, sCountry, sExchange, nSymbolType, dPriceFactor, dMargin, bNet)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function CalculateProfitPercentUnWeighted(ByVal aoOrderTradePlan() As COrderTradePlan, _
                        ByVal sSymbol As String, _
                        ByVal sCountry As String, _
                        ByVal sExchange As String, _
                        ByVal nSymbolType As enuSymbolType, _
                        ByVal dPriceFactor As Double, _
                        ByVal dMargin As Double, _
                        ByVal bNet As Boolean) As Single

        Dim sNativeInfo As String = String.Empty
        Dim nMargin As Single

        Try
            If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then
                CalculateProfitPercentUnWeighted = 0
                Exit Function
            End If

            nMargin = CSng(CTradeStats.Margin(aoOrderTradePlan, 1, sSymbol, sCountry, sExchange))

            If nMargin = 0 Then
                CalculateProfitPercentUnWeighted = 0
                Exit Function
            End If

            If aoOrderTradePlan(0).fQuantity = 0 Then
                CalculateProfitPercentUnWeighted = 0
                Exit Function
            End If

            nMargin = nMargin / Math.Abs(aoOrderTradePlan(0).fQuantity)

            CalculateProfitPercentUnWeighted = CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, bNet, False) / nMargin

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest value reached while the order was open, from the entry bar to the
    ''' exit bar inclusive. Without a trade plan this is the highest bar High. With a plan it is
    ''' the highest per-bar sum over legs of price × quantity, using the first entry of each leg
    ''' ID.
    ''' </summary>
    Public Shared Function HighestHigh(ByVal oOrder As COrderStrategy, ByVal oDP As CNSDPBase) As Single

        Dim sNativeInfo As String = String.Empty

        Try
            Dim nHighest As Single
            Dim nTotalValue As Single
            Dim i As Integer
            Dim nLeg As Integer

            Dim oOrderTradePlanBucket As SortedList(Of Short, COrderTradePlan)
            oOrderTradePlanBucket = GetSecurityByLegID(oOrder)
            If oOrderTradePlanBucket Is Nothing Then
                nHighest = oDP.High(oOrder.nEntryRec)
                For i = oOrder.nEntryRec + 1 To oOrder.nExitRec
                    If oDP.High(i) > nHighest Then nHighest = oDP.High(i)
                Next
                Return nHighest
            End If

            ' The maximum starts at 0, so a bar sum below 0 never becomes the result, and a
            ' range where every sum is negative returns 0.
            nHighest = 0

            ' The option contract of each non-main leg is looked up once, before the bar loop.
            Dim aoLegContract(oOrderTradePlanBucket.Count - 1) As IOptionContract
            For nLeg = 0 To oOrderTradePlanBucket.Count - 1
                If Not oOrderTradePlanBucket.Values(nLeg).bMainSymbol Then aoLegContract(nLeg) = oDP.OptionData.GetHistOptionContract(oOrderTradePlanBucket.Values(nLeg).oTradeOnSymbolX.sSymbol)
            Next nLeg

            For i = oOrder.nEntryRec To oOrder.nExitRec
                nTotalValue = 0
                For nLeg = 0 To oOrderTradePlanBucket.Count - 1
                    If oOrderTradePlanBucket.Values(nLeg).bMainSymbol Then
                        nTotalValue += oDP.High(i) * oOrderTradePlanBucket.Values(nLeg).fQuantity
                    Else
                        nTotalValue += aoLegContract(nLeg).HistHigh(oDP, i) * oOrderTradePlanBucket.Values(nLeg).fQuantity
                    End If
                Next nLeg
                If nHighest < nTotalValue Then nHighest = nTotalValue
            Next i

            HighestHigh = nHighest

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns one trade plan entry per leg ID, the first met in array order, sorted by leg ID.
    ''' Returns Nothing when there is no plan.
    ''' </summary>
    Private Shared Function GetSecurityByLegID(ByVal oOrder As COrderStrategy) As SortedList(Of Short, COrderTradePlan)

        Dim i As Integer
        Dim oSortedlist As New SortedList(Of Short, COrderTradePlan)

        If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length = 0 Then Return Nothing

        For i = 0 To oOrder.aoOrderTradePlan.Length - 1
            With oOrder.aoOrderTradePlan(i)
                If Not oSortedlist.ContainsKey(.nLegID) Then
                    oSortedlist.Add(.nLegID, oOrder.aoOrderTradePlan(i))
                End If
            End With
        Next i

        Return oSortedlist

    End Function

    Friend Shared Function GetSecurityByLegID(ByVal oOrder As COrderRecord) As SortedList(Of Short, COrderTradePlan)

        Dim i As Integer
        Dim oSortedlist As New SortedList(Of Short, COrderTradePlan)

        If oOrder.aoOrderTradePlan Is Nothing OrElse oOrder.aoOrderTradePlan.Length = 0 Then Return Nothing

        For i = 0 To oOrder.aoOrderTradePlan.Length - 1
            With oOrder.aoOrderTradePlan(i)
                If Not oSortedlist.ContainsKey(.nLegID) Then
                    oSortedlist.Add(.nLegID, oOrder.aoOrderTradePlan(i))
                End If
            End With
        Next i

        Return oSortedlist

    End Function

    ''' <summary>
    ''' Groups trade plan entries by leg ID in ascending ID order, keeping array order within
    ''' each leg. Values(n)(0) is therefore a leg's first entry and its last element is the
    ''' leg's last entry. Nothing entries are skipped, and an empty or Nothing plan returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetOrderTradplanGroupedByLegID(ByVal aoOrderTradeplan() As COrderTradePlan) As SortedList(Of Short, COrderTradePlan())

        Dim i As Integer
        Dim aoTradeplan() As COrderTradePlan
        Dim aoArrayList As ArrayList
        Dim oSortedBucket As New SortedList(Of Short, ArrayList)
        Dim oSortedlist As New SortedList(Of Short, COrderTradePlan())

        If aoOrderTradeplan Is Nothing OrElse aoOrderTradeplan.Length = 0 Then Return Nothing

        For i = 0 To aoOrderTradeplan.Length - 1
            If aoOrderTradeplan(i) IsNot Nothing Then
                If oSortedBucket.ContainsKey(aoOrderTradeplan(i).nLegID) Then
                    aoArrayList = oSortedBucket.Item(aoOrderTradeplan(i).nLegID)
                    aoArrayList.Add(aoOrderTradeplan(i))
                Else
                    aoArrayList = New ArrayList
                    aoArrayList.Add(aoOrderTradeplan(i))
                    oSortedBucket.Add(aoOrderTradeplan(i).nLegID, aoArrayList)
                End If
            End If
        Next i

        For i = 0 To oSortedBucket.Count - 1
            ReDim aoTradeplan(oSortedBucket.Values(i).Count - 1)
            aoTradeplan = CType(oSortedBucket.Values(i).ToArray(GetType(COrderTradePlan)), COrderTradePlan())
            oSortedlist.Add(oSortedBucket.Keys(i), aoTradeplan)
        Next

        Return oSortedlist
    End Function

    ''' <summary>
    ''' Mirror of HighestHigh using lows. A plan-based minimum starts at Single.MaxValue and is
    ''' returned as-is only for an empty bar range. ConvertOrders calls this only when the exit
    ''' bar is not before the entry bar.
    ''' </summary>
    Public Shared Function LowestLow(ByVal oOrder As COrderStrategy, ByVal oDP As CNSDPBase) As Single

        Dim sNativeInfo As String = String.Empty

        Try
            Dim nLowest As Single
            Dim nTotalValue As Single
            Dim i As Integer
            Dim nLeg As Integer

            Dim oOrderTradePlanBucket As SortedList(Of Short, COrderTradePlan)
            oOrderTradePlanBucket = GetSecurityByLegID(oOrder)
            If oOrderTradePlanBucket Is Nothing Then
                nLowest = oDP.Low(oOrder.nEntryRec)
                For i = oOrder.nEntryRec + 1 To oOrder.nExitRec
                    If oDP.Low(i) < nLowest Then nLowest = oDP.Low(i)
                Next
                Return nLowest
            End If

            nLowest = Single.MaxValue

            ' The option contract of each non-main leg is looked up once, before the bar loop.
            Dim aoLegContract(oOrderTradePlanBucket.Count - 1) As IOptionContract
            For nLeg = 0 To oOrderTradePlanBucket.Count - 1
                If Not oOrderTradePlanBucket.Values(nLeg).bMainSymbol Then aoLegContract(nLeg) = oDP.OptionData.GetHistOptionContract(oOrderTradePlanBucket.Values(nLeg).oTradeOnSymbolX.sSymbol)
            Next nLeg

            For i = oOrder.nEntryRec To oOrder.nExitRec
                nTotalValue = 0
                For nLeg = 0 To oOrderTradePlanBucket.Count - 1
                    If oOrderTradePlanBucket.Values(nLeg).bMainSymbol Then
                        nTotalValue += oDP.Low(i) * oOrderTradePlanBucket.Values(nLeg).fQuantity
                    Else
                        nTotalValue += aoLegContract(nLeg).HistLow(oDP, i) * oOrderTradePlanBucket.Values(nLeg).fQuantity
                    End If
                Next nLeg
                If nLowest > nTotalValue Then nLowest = nTotalValue
            Next i

            LowestLow = nLowest

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Worst adverse move against the entry, as a percent of entry value. A long entered at 50
    ''' with a lowest low of 45 gives 10. A short entered at 50 with a highest high of 54 gives
    ''' 8. A move that never went against the trade gives 0, and an entry value of 0 or less
    ''' returns 0 rather than being divided by.
    ''' </summary>
    Friend Shared Function WDD(ByVal tOrder As COrderRecord, ByVal fHighestHigh As Single, ByVal fLowestLow As Single) As Single

        Dim nWDD As Single

        If tOrder.EntryValue <= 0 Then
            Return 0
        End If

        If tOrder.IsLong Then
            If tOrder.EntryValue - fLowestLow > 0 Then
                nWDD = (tOrder.EntryValue - fLowestLow) / tOrder.EntryValue
            End If
        Else
            If (fHighestHigh - tOrder.EntryValue) > 0 Then
                nWDD = Math.Abs((tOrder.EntryValue - fHighestHigh) / tOrder.EntryValue)
            End If
        End If

        Return nWDD * 100

    End Function

    ''' <summary>
    ''' Share of the high-to-low range captured between entry and exit, in percent. A long with
    ''' entry 50, exit 55, high 60 and low 45 gives 5 / 15 = 33.3. The absolute value makes
    ''' losing trades positive as well. A zero-width range returns 0 instead of dividing by
    ''' zero.
    ''' </summary>
    Friend Shared Function Efficiency(ByVal tOrder As COrderRecord, ByVal fHighestHigh As Single, ByVal fLowestLow As Single) As Single

        Dim nEfficiency As Single

        If fHighestHigh = fLowestLow Then
            Return 0
        End If

        If tOrder.IsLong Then
            nEfficiency = Math.Abs((tOrder.ExitValue - tOrder.EntryValue) / (fHighestHigh - fLowestLow))
        Else
            nEfficiency = Math.Abs((tOrder.EntryValue - tOrder.ExitValue) / (fHighestHigh - fLowestLow))
        End If

        Return nEfficiency * 100

    End Function

    ''' <summary>
    ''' Best open gain beyond what the exit kept, as a percent of entry value. A long entered at
    ''' 50 and exited at 52 with a high of 60 gives 20, while exiting at the high gives 0.
    ''' </summary>
    Friend Shared Function UnrealizedGain(ByVal tOrder As COrderRecord, ByVal fHighestHigh As Single, ByVal fLowestLow As Single) As Single

        Dim nGain As Single

        If tOrder.EntryValue <= 0 Then
            Return 0
        End If

        If tOrder.IsLong Then
            If tOrder.ExitValue - tOrder.EntryValue < fHighestHigh - tOrder.EntryValue Then
                nGain = (fHighestHigh - tOrder.EntryValue) / tOrder.EntryValue
            End If
        Else
            If tOrder.EntryValue - tOrder.ExitValue < tOrder.EntryValue - fLowestLow Then
                nGain = (tOrder.EntryValue - fLowestLow) / tOrder.EntryValue
            End If
        End If

        Return nGain * 100

    End Function

    ''' <summary>
    ''' Sums price × quantity of each leg's first entry into fEntryPrice and of its last entry
    ''' into fExitPrice, so the signs follow the quantities. Example: 10 bought at 50 and -10
    ''' sold at 55 give 500 and -550. Both are 0 when there is no plan.
    ''' </summary>
    Public Shared Sub CalcEntryExitPriceForWholePosition(ByVal oOrderStrategy As COrderStrategy, ByRef fEntryPrice As Single, ByRef fExitPrice As Single)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oOrderTradePlanBucket As SortedList(Of Short, COrderTradePlan())
            Dim aoTradeAlign As COrderTradePlan()
            Dim nLeg As Integer

            oOrderTradePlanBucket = GetOrderTradplanGroupedByLegID(oOrderStrategy.aoOrderTradePlan)

            fEntryPrice = 0
            fExitPrice = 0

            If oOrderTradePlanBucket Is Nothing OrElse oOrderTradePlanBucket.Count = 0 Then
                Exit Sub
            End If

            For nLeg = 0 To oOrderTradePlanBucket.Count - 1
                aoTradeAlign = oOrderTradePlanBucket.Values(nLeg)
                fEntryPrice += aoTradeAlign(0).fPrice * aoTradeAlign(0).fQuantity
                fExitPrice += aoTradeAlign(aoTradeAlign.Length - 1).fPrice * aoTradeAlign(aoTradeAlign.Length - 1).fQuantity
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Index of the first entry with this step and leg ID, or -1 when there is none.
    ''' </summary>
    Private Shared Function GetOrderTradeplanIndexByStepAndLegId(ByVal aoOrderTradeplan() As COrderTradePlan, _
                                                                 ByVal nStep As Integer, _
                                                                 ByVal nLegID As Integer) As Integer
        Dim i As Integer
        For i = 0 To aoOrderTradeplan.Length - 1
            If aoOrderTradeplan(i) IsNot Nothing AndAlso aoOrderTradeplan(i).nLegID = nLegID AndAlso aoOrderTradeplan(i).nStep = nStep Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Plain geometric mean with factor 1 of the filtered trades' returns, taken as fractions.
    ''' Returns 0 when nothing is loaded.
    ''' </summary>
    Private Function GeometryMean(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim aoReturns() As Single
        Dim oOrderRecord As COrderRecord
        Dim nTrades As Integer

        If maoOrderData Is Nothing Then
        Else
            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            nTrades = 0
            ReDim aoReturns(-1)

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            If nTrades >= aoReturns.Length Then
                                ReDim Preserve aoReturns(nTrades + 1000)
                            End If

                            aoReturns(nTrades) = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor) / 100
                            nTrades += 1
                        Next
                    End If
                Next
            End If

            Return GeometryMean(aoReturns, nTrades, 1)
        End If

    End Function

    Private Function GeometryMeanF(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes, _
                                    ByRef fBestAlpha As Single) As Single

        Dim aoOrderData() As COrderData

        If maoOrderData Is Nothing Then
            Return 0
        End If

        aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)

        Return GeometryMeanF(aoOrderData, fBestAlpha)

    End Function

    Private Function GeometryMeanF(ByVal sSymbol As String, _
                           ByVal dMinDate As Date, _
                           ByVal dMaxDate As Date, _
                           ByVal nOrderType As enuTradeTypes, _
                           ByRef fBestAlpha As Single) As Single

        Dim aoOrderData() As COrderData

        If maoOrderData Is Nothing Then
            Return 0
        End If

        aoOrderData = FilterOrderData(sSymbol, dMinDate, dMaxDate, nOrderType, False, 0)

        Return GeometryMeanF(aoOrderData, fBestAlpha)

    End Function

    ''' <summary>
    ''' Tries 201 scaling factors from 0 to 10 in steps of 0.05, returns the largest geometric
    ''' mean and sets fBestAlpha to its factor. Factor 0 always gives exactly 1, so with any
    ''' trade the result is at least 1. fBestAlpha stays at the first factor that gives the
    ''' maximum, so it changes from 0 only when a positive factor is strictly better. With no
    ''' trades the result is 0 and fBestAlpha is not touched.
    ''' </summary>
    Private Function GeometryMeanF(ByVal aoOrderData() As COrderData, ByRef fBestAlpha As Single) As Single

        Dim oOrderData As COrderData
        Dim aoReturns() As Single
        Dim oOrderRecord As COrderRecord
        Dim i As Integer
        Dim fFactor As Single
        Dim fProduct As Single
        Dim fMaxProduct As Single
        Dim nTrades As Integer

        nTrades = 0
        ReDim aoReturns(-1)

        If aoOrderData IsNot Nothing Then
            For Each oOrderData In aoOrderData
                If oOrderData.aoOrders IsNot Nothing Then
                    For Each oOrderRecord In oOrderData.aoOrders
                        If nTrades >= aoReturns.Length Then ReDim Preserve aoReturns(nTrades + 1000)
                        ' Percent returns are turned into fractions, so 5 becomes 0.05.
                        aoReturns(nTrades) = oOrderRecord.PctNetProfit(oOrderData.sSymbol, oOrderData.sCountry, oOrderData.sExchange, oOrderData.nSymbolType, oOrderData.dPriceFactor) / 100
                        nTrades += 1
                    Next
                End If
            Next
        End If

        If nTrades = 0 Then Return 0

        ReDim Preserve aoReturns(nTrades - 1)

        For i = 0 To 200
            fFactor = CSng(i) / 20.0F
            fProduct = GeometryMean(aoReturns, nTrades, fFactor)

            If fProduct > fMaxProduct Then
                fMaxProduct = fProduct
                fBestAlpha = fFactor
            End If
        Next

        Return fMaxProduct

    End Function

    ''' <summary>
    ''' Returns the geometric mean of 1 + fFactor × return over the first nNumValues returns;
    ''' slots past that count are ignored. Example: returns 0.10 and -0.05 give √(1.10 × 0.95) ≈
    ''' 1.0223 with factor 1, and √(1.20 × 0.90) ≈ 1.0392 with factor 2.
    ''' </summary>
    Private Function GeometryMean(ByVal afData() As Single, ByVal nNumValues As Integer, ByVal fFactor As Single) As Single

        Dim i As Integer
        Dim nProduct As Single

        If nNumValues = 0 Then Return 0
        nProduct = 1

        For i = 0 To nNumValues - 1
            nProduct *= (1 + (fFactor * afData(i)))
            ' Once the running product drops below 0 the result is 0. For example, a return of
            ' -0.6 with factor 2 gives 1 - 1.2 = -0.2. A product of exactly 0 is not caught
            ' here, but it stays 0 through later factors anyway.
            If nProduct < 0 Then
                nProduct = 0
                Exit For
            End If
        Next

        Return nProduct ^ (1 / nNumValues)

    End Function

    ''' <summary>
    ''' Mean Exposure over the filtered trades. Returns 0 when there are no trades or nothing is
    ''' loaded; EPR and EPROptimal check for that 0 before dividing by it.
    ''' </summary>
    Private Function AverageExposure(ByVal sSymbol As String, _
                                    ByVal bBackTest As Boolean, _
                                    ByVal nOrderType As enuTradeTypes) As Single

        Dim aoOrderData() As COrderData
        Dim oOrderData As COrderData
        Dim oOrderRecord As COrderRecord
        Dim nSum As Single
        Dim nTrades As Integer

        If maoOrderData Is Nothing Then
        Else
            aoOrderData = FilterOrderData(sSymbol, bBackTest, nOrderType, False, 0)
            nSum = 0
            nTrades = 0

            If aoOrderData IsNot Nothing Then
                For Each oOrderData In aoOrderData
                    If oOrderData.aoOrders IsNot Nothing Then
                        For Each oOrderRecord In oOrderData.aoOrders
                            nSum += oOrderRecord.Exposure
                            nTrades += 1
                        Next
                    End If
                Next
            End If
            If nTrades = 0 Then Return 0

            Return nSum / nTrades

        End If

    End Function

End Class
