Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' The built-in stops, loaded from the program folder's Dlls\VTStops110.dll and created the way the
''' voting engine's loader does it, then run on made price series. Levels are in points.
''' </summary>
Public Class StopsTests

    Private Shared ReadOnly msDll As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(StopsTests).Assembly.Location), "..", "..", "..", "..", "out", "Dlls", "VTStops110.dll"))

    ' As the loader finds plug-ins: public concrete classes with tBase in their base chain, by
    ' Namespace.Name.
    Private Shared Function ProgIDs(ByVal tBase As Type) As List(Of String)
        Dim asNames As New List(Of String)
        For Each ty As Type In Reflection.Assembly.LoadFrom(msDll).GetTypes()
            Dim bDerived As Boolean = False
            Dim tyBase As Type = ty.BaseType
            Do While tyBase IsNot Nothing
                bDerived = bDerived Or tyBase Is tBase
                tyBase = tyBase.BaseType
            Loop
            If bDerived AndAlso ty.IsPublic AndAlso Not ty.IsAbstract Then asNames.Add(ty.Namespace & "." & ty.Name)
        Next
        Return asNames
    End Function

    Private Shared Function CreateStop(ByVal sClass As String, ByVal nUnit As enuPriceUnit, ParamArray afParam() As Single) As CStopBase
        Dim oStop As CStopBase = CType(Activator.CreateInstanceFrom(msDll, "VTStops110." & sClass).Unwrap(), CStopBase)
        oStop.Unit = nUnit
        For i As Integer = 0 To afParam.Length - 1
            oStop.ParameterValue(i) = afParam(i)
        Next
        Return oStop
    End Function

    Private Shared Function RunStop(ByVal oStop As CStopBase, ByVal oDP As CNSDPBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal nHeldExit As Integer, Optional ByVal bCloseThruStop As Boolean = False) As INSStops.TypeExitInfo
        Dim tExitInfo As INSStops.TypeExitInfo
        tExitInfo.nExitBar = nHeldExit
        oStop.CalculateExit(bLong, oDP, Nothing, lEntryRec, fEntryValue, bCloseThruStop, Nothing, Nothing, tExitInfo)
        Return tExitInfo
    End Function

    ' {open, high, low, close}
    Private Shared Function Bar(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single) As Single()
        Return New Single() {fOpen, fHigh, fLow, fClose}
    End Function

    <Fact>
    Public Sub TheLoaderRegistersTheLibraryAndEveryStopUnderItsOwnName()
        Dim asLibraries As List(Of String) = ProgIDs(GetType(CLibraryBase))
        Assert.Equal(New String() {"VTStops110.CStopsLib"}, asLibraries.ToArray())
        Dim oLibrary As CLibraryBase = CType(Activator.CreateInstanceFrom(msDll, asLibraries(0)).Unwrap(), CLibraryBase)

        ' The loader keys its list by Name and refuses a second stop of the same name.
        Dim colStops As New SortedList(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        For Each sProgID As String In ProgIDs(GetType(CStopBase))
            Dim oStop As CStopBase = CType(Activator.CreateInstanceFrom(msDll, sProgID).Unwrap(), CStopBase)
            oStop.Library = oLibrary
            colStops.Add(oStop.Name, sProgID)
        Next
        Assert.Equal(18, colStops.Count)

        ' The names the voting engine and the order support look stops up by.
        Assert.Equal("VTStops110.CStops_NextPivotPoint", colStops("Next Pivot Point"))
        Assert.Equal("VTStops110.CStops_NBar", colStops("N-Bar"))
        Assert.Equal("VTStops110.CStops_ReversingSignals", colStops("Reversing Signals"))
        Assert.Equal("VTStops110.CStops_FixedLoss", colStops("Fixed Loss Stop"))
        Assert.Equal("VTStops110.CStops_Eights", colStops("Eights Stop"))
        Assert.Equal("VTStops110.CStops_TimeBoundary", colStops("Trade Session Boundary Stop"))
        Assert.Equal("VTStops110.CStops_HighestHighPrice", colStops("Highest High Price"))
    End Sub

    <Fact>
    Public Sub AFixedLossExitsOnTheFirstBarWhoseLowReachesTheStop()
        ' Long at 102 on bar 2 with a stop of 3 points: the stop is 99, and bar 5 is the first low
        ' at or under it.
        Dim oDP As New CMadeSeries(Bar(100, 101, 99, 100), Bar(100, 102, 99.5, 101), Bar(101, 103, 100, 102), Bar(102, 104, 100.5, 103),
                                   Bar(103, 103.5, 99.5, 100), Bar(100, 100.5, 98.9, 99.2), Bar(99, 100, 97, 98))
        Dim tExit As INSStops.TypeExitInfo = RunStop(CreateStop("CStops_FixedLoss", enuPriceUnit.enuPriceUnitPoints, 3), oDP, True, 2, 102, 6)

        Assert.True(tExit.bActive)
        Assert.Equal(99.0F, tExit.fCurrentLossLevel, 3)
        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(enuStops.enuStopFixedLoss, tExit.nSigExit)
    End Sub

    <Fact>
    Public Sub TheEntryCalcOptionPicksThePriceTheStopIsMeasuredFrom()
        Dim oDP As New CMadeSeries(Bar(100, 101, 99, 100), Bar(100, 102, 99.5, 101), Bar(101.5, 103, 100, 102), Bar(102, 104, 100.5, 103))
        Dim oStop As CStopBase = CreateStop("CStops_FixedLoss", enuPriceUnit.enuPriceUnitPoints, 3)

        ' The fill price as given, the entry bar's open, the prior close, and for a long the prior low.
        Dim afExpected() As Single = {99, 98.5, 98, 96.5}
        Dim anOption() As INSStops.enuEntryCalcOptions = {INSStops.enuEntryCalcOptions.enuEntry, INSStops.enuEntryCalcOptions.enuOpen, INSStops.enuEntryCalcOptions.enuClose, INSStops.enuEntryCalcOptions.enuHighLow}
        For i As Integer = 0 To anOption.Length - 1
            oStop.EntryCalcOption = anOption(i)
            Assert.Equal(afExpected(i), RunStop(oStop, oDP, True, 2, 102, 3).fCurrentLossLevel, 3)
        Next
    End Sub

    <Fact>
    Public Sub AShortStopClosedThroughIgnoresAHighThatOnlyTouchesIt()
        ' Short at 100 on bar 1 with a stop of 3 points: 103. Bar 2 reaches 103.5 but closes at 102;
        ' bar 3 closes at 103.2.
        Dim oDP As New CMadeSeries(Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 103.5, 99.5, 102), Bar(102, 104, 101.5, 103.2), Bar(103, 105, 102, 104))
        Dim oStop As CStopBase = CreateStop("CStops_FixedLoss", enuPriceUnit.enuPriceUnitPoints, 3)

        Assert.Equal(2, RunStop(oStop, oDP, False, 1, 100, 4).nExitBar)
        Assert.Equal(3, RunStop(oStop, oDP, False, 1, 100, 4, True).nExitBar)
    End Sub

    <Fact>
    Public Sub ATrailingStopRisesWithTheLowsAndNeverFalls()
        ' Long at 100 on bar 1, trailing 2 points under each low from the next bar on:
        ' bar 1 tests 98 (its low 99 would give 97, so it stays 98), bar 2 tests 98 and lifts it to
        ' 99, bar 3 tests 99 and lifts it to 101, bar 4 tests 101 (its low 102 would give 100, so it
        ' stays 101), bar 5's low 100.8 reaches 101.
        Dim oDP As New CMadeSeries(Bar(99, 100, 98, 99.5), Bar(100, 101, 99, 100.5), Bar(100.5, 103, 101, 102.5), Bar(102.5, 105, 103, 104.5),
                                   Bar(104.5, 105.5, 102, 102.5), Bar(102.5, 103, 100.8, 101), Bar(101, 102, 99, 100))
        Dim tExit As INSStops.TypeExitInfo = RunStop(CreateStop("CStops_SimpleTrailingProfit", enuPriceUnit.enuPriceUnitPoints, 2), oDP, True, 1, 100, 6)

        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(101.0F, tExit.fCurrentLossLevel, 3)
        Assert.Equal(enuStops.enuStopProfitTrail, tExit.nSigExit)
    End Sub

    ''' <summary>
    ''' Long at 97 on bar 16. The medium term's pivots take 7 bars on each side: the low of 90 on bar
    ''' 7 is the last low pivot known on bar 15, so a cushion of 1 point puts the stop at 89, and bar
    ''' 19 is the first low at or under it. The ATR period (parameter 1) is no part of a stop in
    ''' points, so at 0 it changes nothing.
    ''' </summary>
    <Fact>
    Public Sub APivotPointStopInPointsExitsUnderTheLastLowPivotWhateverTheATRPeriod()
        Dim afLow() As Single = {100, 99, 98, 97, 96, 95, 94, 90, 95, 95.5, 96, 96.5, 97, 97.5, 98, 98, 96, 95, 92, 88.5, 91}
        Dim aafBars(afLow.Length - 1)() As Single
        For i As Integer = 0 To afLow.Length - 1
            aafBars(i) = Bar(afLow(i) + 1, afLow(i) + 2, afLow(i), afLow(i) + 1)
        Next
        Dim oDP As New CMadeDP(aafBars)

        For Each fATRPeriod As Single In {14, 0}
            Dim tExit As INSStops.TypeExitInfo = RunStop(CreateStop("CStops_FixedLossPivotPoint", enuPriceUnit.enuPriceUnitPoints, 1, fATRPeriod), oDP, True, 16, 97, 20)

            Assert.True(tExit.bActive)
            Assert.Equal(89.0F, tExit.fCurrentLossLevel, 3)
            Assert.Equal(19, tExit.nExitBar)
            Assert.Equal(enuStops.enuStopLossPivot, tExit.nSigExit)
        Next
    End Sub

    ''' <summary>
    ''' The optimizer lets CalculateParam work out the parameters ParamAdjustable names: for the profit
    ''' pivot stop (short at 97 on bar 16, the low pivot of 90 on bar 7) the one it changes is the
    ''' cushion, not the ATR period or the bar limit.
    ''' </summary>
    <Fact>
    Public Sub TheProfitPivotStopReportsAdjustableTheParameterCalculateParamWorksOut()
        Dim afLow() As Single = {100, 99, 98, 97, 96, 95, 94, 90, 95, 95.5, 96, 96.5, 97, 97.5, 98, 98, 96, 95, 92, 88.5, 91}
        Dim aafBars(afLow.Length - 1)() As Single
        For i As Integer = 0 To afLow.Length - 1
            aafBars(i) = Bar(afLow(i) + 1, afLow(i) + 2, afLow(i), afLow(i) + 1)
        Next
        Dim afBefore() As Single = {0, 14, 0}
        Dim oStop As CStopBase = CreateStop("CStops_ProfitPivotPoint", enuPriceUnit.enuPriceUnitPoints, afBefore)
        Dim fLevel As Single = 50

        oStop.CalculateParam(97, fLevel, New CMadeDP(aafBars), Nothing, 16, 20, False)

        For n As Integer = 0 To 2
            Assert.Equal(oStop.ParameterValue(n) <> afBefore(n), oStop.ParamAdjustable(n))
        Next
    End Sub

    <Fact>
    Public Sub AnNBarStopExitsNBarsAfterEntry()
        Dim oDP As New CMadeSeries(Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100),
                                   Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100))
        Dim tExit As INSStops.TypeExitInfo = RunStop(CreateStop("CStops_NBar", enuPriceUnit.enuPriceUnitNone, 3), oDP, True, 2, 100, 7)

        Assert.Equal(5, tExit.nExitBar)
        Assert.Equal(enuStops.enuStopNBar, tExit.nSigExit)
    End Sub

    <Fact>
    Public Sub AnNBarStopNeverMovesAnEarlierExitLaterAndZeroBarsExitsOnTheEntryBar()
        Dim oDP As New CMadeSeries(Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100), Bar(100, 101, 99, 100),
                                   Bar(100, 101, 99, 100), Bar(100, 101, 99, 100))

        Dim tHeld As INSStops.TypeExitInfo = RunStop(CreateStop("CStops_NBar", enuPriceUnit.enuPriceUnitNone, 3), oDP, True, 2, 100, 4)
        Assert.Equal(4, tHeld.nExitBar)
        Assert.NotEqual(enuStops.enuStopNBar, tHeld.nSigExit)

        Assert.Equal(2, RunStop(CreateStop("CStops_NBar", enuPriceUnit.enuPriceUnitNone, 0), oDP, True, 2, 100, 5).nExitBar)
    End Sub
End Class
