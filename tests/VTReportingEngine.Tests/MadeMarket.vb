Imports System.IO
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports ZenveLor
Imports VelnoMex

' The engine keeps its error log, process status and licence in module globals, as the program
' has one of each: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Stands in for one of the program's objects that the simulation is handed (the data manager, the
''' price series, the trade period, the portfolio, a chart calculation): answers the members a
''' test names, gives every other call its type's empty value, and records the calls.
''' </summary>
Friend Class CAnswers
    Inherits RealProxy

    Private ReadOnly mcolAnswers As New Dictionary(Of String, Func(Of Object(), Object))
    Friend ReadOnly Calls As New List(Of KeyValuePair(Of String, Object()))

    Friend Sub New(ByVal oType As Type)
        MyBase.New(oType)
    End Sub

    Friend Function Answer(ByVal sMember As String, ByVal fnAnswer As Func(Of Object(), Object)) As CAnswers
        mcolAnswers(sMember) = fnAnswer
        Return Me
    End Function

    Friend Function Make(Of T)() As T
        Return DirectCast(GetTransparentProxy(), T)
    End Function

    Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
        Dim oCall As IMethodCallMessage = DirectCast(oMessage, IMethodCallMessage)
        Dim aoArgs() As Object = oCall.Args
        Dim oType As Type = DirectCast(oCall.MethodBase, Reflection.MethodInfo).ReturnType
        Dim oResult As Object = Nothing

        Calls.Add(New KeyValuePair(Of String, Object())(oCall.MethodName, aoArgs))
        If mcolAnswers.ContainsKey(oCall.MethodName) Then
            oResult = mcolAnswers(oCall.MethodName)(aoArgs)
        ElseIf oType.IsValueType AndAlso oType IsNot GetType(Void) Then
            oResult = Activator.CreateInstance(oType)
        End If
        Return New ReturnMessage(oResult, aoArgs, aoArgs.Length, oCall.LogicalCallContext, oCall)
    End Function
End Class

''' <summary>
''' A made market for the portfolio simulation: one stock whose daily closes the test gives, the
''' days as trading days, and the account's trades as the portfolio hands them on.
''' </summary>
Friend Class CMadeMarket
    Friend Shared ReadOnly FirstDay As Date = #1/1/2024#
    Friend ReadOnly Closes() As Single
    Friend ReadOnly Orders As New List(Of CEquityOrder)
    Friend ReadOnly DP As CNSDPBase
    Friend ReadOnly DPManager As IOTDPMgr
    Friend ReadOnly TradePeriod As INSTradePeriodPC
    Friend ReadOnly Portfolio As IOTSignalWatch
    ''' <summary>What a test sets on each enabled method before the run, and a method it adds.</summary>
    Friend Optimize As Action(Of CSimulationMethodBase)
    Friend Extra As CSimulationMethodBase

    Friend Sub New(ByVal ParamArray afCloses() As Single)
        Closes = afCloses
        Dim adDates(afCloses.Length - 1) As Date
        For i As Integer = 0 To afCloses.Length - 1
            adDates(i) = FirstDay.AddDays(i)
        Next
        Dim oDP As New CAnswers(GetType(COTDPBase))
        DP = oDP.Make(Of COTDPBase)()
        oDP.Answer("get_NumRec", Function(a) afCloses.Length) _
           .Answer("ArrDate", Function(a) adDates) _
           .Answer("get_Close", Function(a) afCloses(CInt(a(0)))) _
           .Answer("Copy", Function(a) DP)
        DPManager = New CAnswers(GetType(IOTDPMgr)).Answer("GetDataReference", Function(a) DP).Make(Of IOTDPMgr)()
        TradePeriod = New CAnswers(GetType(INSTradePeriodPC)) _
            .Answer("GetDateBounds", Function(a)
                                         a(0) = adDates(0) : a(1) = adDates(adDates.Length - 1)
                                         Return Nothing
                                     End Function) _
            .Answer("IsValidDate", Function(a) True) _
            .Answer("MakeTradeDate", Function(a) a(0)) _
            .Answer("NextTradeDate", Function(a) CDate(a(0)).AddDays(1)) _
            .Answer("NumTradeBarsBetween", Function(a) CInt((CDate(a(1)) - CDate(a(0))).TotalDays)) _
            .Make(Of INSTradePeriodPC)()
        Portfolio = New CAnswers(GetType(IOTSignalWatch)) _
            .Answer("GetSimulationOrdersFromPortfolio", Function(a)
                                                            a(1) = Orders.ToArray()
                                                            Return Orders.Count
                                                        End Function) _
            .Make(Of IOTSignalWatch)()
    End Sub

    ''' <summary>A one-unit trade of the stock: bought (or shorted) and closed at those days' closes.</summary>
    Friend Sub Trade(ByVal nEntryDay As Integer, ByVal nExitDay As Integer, Optional ByVal bLong As Boolean = True)
        Dim nTradeID As Integer = Orders.Count \ 2
        Orders.Add(MadeOrder(nTradeID, nEntryDay, If(bLong, 1, -1), True, False, bLong))
        Orders.Add(MadeOrder(nTradeID, nExitDay, If(bLong, -1, 1), False, True, bLong))
    End Sub

    Private Function MadeOrder(ByVal nTradeID As Integer, ByVal nDay As Integer, ByVal fQuantity As Single, ByVal bNew As Boolean, ByVal bExit As Boolean, ByVal bLong As Boolean) As CEquityOrder
        Return New CEquityOrder With {.nTradeID = nTradeID, .sSymbol = "MADE", .sCountry = "US", .sExchange = "NYSE", .sStrategy = "Made",
                                      .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nBaseSymbolType = enuSymbolType.enuSymbolTypeStock,
                                      .dDate = FirstDay.AddDays(nDay), .fQuantity = fQuantity, .fCurrentPrice = Closes(nDay),
                                      .bNewPosition = bNew, .bExit = bExit, .bLong = bLong}
    End Function

    Friend Shared Function Parameters() As CEquityParameters
        Return New CEquityParameters With {.nTradeSource = enuSymbolSource.enuPortfolio, .sAccount = "Made", .sStrategy = "Made", .sProfile = "Stocks",
                                           .nTestPeriod = enuSimulationPeriod.enuDateRange, .dStartDate = FirstDay, .dEndDate = FirstDay.AddDays(6),
                                           .dblStartingBalance = 10000, .nLeverage = 1, .nPeriodicity = enuPeriodicity.enuPeriodDaily, .nCompression = 1}
    End Function

    ''' <summary>
    ''' Runs the account's trades (the engine made on the folder's results database) with only the
    ''' named methods enabled, each with its first parameter fixed at the value that follows it.
    ''' </summary>
    Friend Function Run(ByVal oParameters As CEquityParameters, ByRef aoCalc() As CAnswers, ByRef aoStats() As CEquityStatistics, ByVal ParamArray aoMethods() As Object) As VTReportingEngine110.CEquity
        Dim oEquity As New VTReportingEngine110.CEquity(ProgramFolder.ResultsDatabase())
        If Extra IsNot Nothing Then oEquity.SimulationMethods.Add(Extra)
        For Each oMethod As CSimulationMethodBase In oEquity.SimulationMethods
            Dim nIndex As Integer = Array.IndexOf(aoMethods, oMethod.Name)
            oMethod.Enabled = (nIndex >= 0)
            If oMethod.Enabled Then oMethod.SetParameterFixedValue(0, CSng(aoMethods(nIndex + 1)))
            If oMethod.Enabled AndAlso Optimize IsNot Nothing Then Optimize(oMethod)
        Next
        Xunit.Assert.True(oEquity.CalculateEquityCurve(oParameters, DPManager, TradePeriod, Portfolio, Calculations(oEquity.SimulationMethods.Count, aoCalc), Nothing, aoStats, False), ProgramFolder.ErrorLog())
        Return oEquity
    End Function

    ''' <summary>The equity curve the run handed to the method's chart calculation.</summary>
    Friend Shared Function EquityCurve(ByVal oCalc As CAnswers) As Single()
        Dim oCall = oCalc.Calls.Last(Function(c) c.Key = "SetArraySingleData" AndAlso CShort(c.Value(0)) = CCalculationsBase.COMPARATIVE)
        Return DirectCast(oCall.Value(1), Single())
    End Function

    ''' <summary>A chart calculation per method, as the simulation fills them.</summary>
    Friend Shared Function Calculations(ByVal nCount As Integer, ByRef aoAnswers() As CAnswers) As CCalculationsBase()
        Dim aoCalc(nCount - 1) As CCalculationsBase
        ReDim aoAnswers(nCount - 1)
        For i As Integer = 0 To nCount - 1
            aoAnswers(i) = New CAnswers(GetType(CCalculationsBase))
            aoCalc(i) = aoAnswers(i).Make(Of CCalculationsBase)()
        Next
        Return aoCalc
    End Function
End Class

''' <summary>
''' A program folder of its own for a test: the error log, the results database of a profile, the
''' program icon the windows load, the process status, and the reporting engine started as the
''' program starts it (the licence asked).
''' </summary>
Friend Module ProgramFolder
    Friend msDir As String

    Friend Function NewFolder() As String
        msDir = Path.Combine(Path.GetTempPath(), "reporting-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Bitmaps"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "009_ZenveLor", "src", "Bitmaps", "VelmeVik.ico"), Path.Combine(msDir, "Bitmaps", "VelmeVik.ico"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Reporting.log", oBusy, oBusy)
        goGlobals = New CGlobals
        goGlobals.Utility = New CUtility
        Call New VTReportingEngine110.CReportingEngineLib().Initialize()
        Return msDir
    End Function

    Friend Function ResultsDatabase() As DAO.Database
        goGlobals.Utility.InitializeResults("Stocks")
        Return modUtility.goDBResults()
    End Function

    ''' <summary>
    ''' Shows a report (oShow returns when its modal window closes): once the report window is up,
    ''' oRead reads it and the window is closed; what oRead threw is thrown here.
    ''' </summary>
    Friend Sub ShowAndRead(ByVal oShow As Action, ByVal oRead As Action(Of System.Windows.Forms.Form))
        Dim exRead As Exception = Nothing
        Dim oTimer As New System.Windows.Forms.Timer() With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                        If oForm.Visible AndAlso oForm.Name = "frmReport" Then
                                            oTimer.Stop()
                                            oForm.BeginInvoke(New Action(Sub()
                                                                             Try
                                                                                 oRead(oForm)
                                                                             Catch ex As Exception
                                                                                 exRead = ex
                                                                             Finally
                                                                                 oForm.Close()
                                                                             End Try
                                                                         End Sub))
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        oShow()
        oTimer.Stop()
        If exRead IsNot Nothing Then Throw New Exception("Reading the report window failed.", exRead)
    End Sub

    ''' <summary>The profile's database, whose focus list holds the symbols whose orders the reports read.</summary>
    Friend Sub Profile(ByVal ParamArray asSymbols() As String)
        goGlobals.gdbProfile = modUtility.goDBEngine().CreateDatabase(Path.Combine(msDir, "Stocks.vtp"), DAO.LanguageConstants.dbLangGeneral)
        goGlobals.gdbProfile.Execute("CREATE TABLE [FocusList] ([Symbol] TEXT(16), [Country] TEXT(16), [Exchange] TEXT(16), [Type] INT)")
        For Each sSymbol As String In asSymbols
            goGlobals.gdbProfile.Execute("INSERT INTO [FocusList] VALUES ('" & sSymbol & "', 'US', 'NYSE', " & CInt(enuSymbolType.enuSymbolTypeStock) & ")")
        Next
        goProfileIni = New CIni(Path.Combine(msDir, "Stocks.vtp"), "INI")
    End Sub

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Reporting.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function
End Module
