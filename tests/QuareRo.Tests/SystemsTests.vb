Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' The built-in systems, loaded from the program folder's Dlls\QuareRo.dll and created the way the
''' voting engine's loader does it, then run on made price series. These systems need no indicator
''' library.
''' </summary>
Public Class SystemsTests

    Friend Shared ReadOnly msDll As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(SystemsTests).Assembly.Location), "..", "..", "..", "..", "out", "Dlls", "QuareRo.dll"))

    ' As the loader finds plug-ins: public concrete classes with tBase in their base chain, by
    ' Namespace.Name.
    Friend Shared Function ProgIDs(ByVal tBase As Type) As List(Of String)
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

    ''' <summary>The system registered under sShortName, with its default parameters.</summary>
    Friend Shared Function CreateSystem(ByVal sShortName As String) As CSystemBase
        Return LoadSystems()(sShortName)
    End Function

    ' The loader keys its list by ShortName and refuses a second system of the same name.
    Private Shared Function LoadSystems() As SortedList(Of String, CSystemBase)
        Dim colSystems As New SortedList(Of String, CSystemBase)(StringComparer.CurrentCultureIgnoreCase)
        For Each sProgID As String In ProgIDs(GetType(CSystemBase))
            Dim oSystem As CSystemBase = CType(Activator.CreateInstanceFrom(msDll, sProgID).Unwrap(), CSystemBase)
            If Not colSystems.ContainsKey(oSystem.ShortName) Then colSystems.Add(oSystem.ShortName, oSystem)
        Next
        Return colSystems
    End Function

    Friend Shared Function RunSystem(ByVal oSystem As CSystemBase, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase) As String()
        Dim oSignals As New CSignalRecorder
        oSystem.CreateSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators)
        Return oSignals.Signals.ToArray()
    End Function

    ' {open, high, low, close}
    Private Shared Function Bar(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single) As Single()
        Return New Single() {fOpen, fHigh, fLow, fClose}
    End Function

    <Fact>
    Public Sub TheLoaderRegistersTheLibraryAndEverySystemUnderItsShortName()
        Dim asLibraries As List(Of String) = ProgIDs(GetType(CLibraryBase))
        Assert.Equal(New String() {"QuareRo.CSystemsLib"}, asLibraries.ToArray())
        Dim oLibrary As CLibraryBase = CType(Activator.CreateInstanceFrom(msDll, asLibraries(0)).Unwrap(), CLibraryBase)
        Assert.False(String.IsNullOrEmpty(oLibrary.Name))

        Dim colSystems As SortedList(Of String, CSystemBase) = LoadSystems()
        Assert.Equal(66, ProgIDs(GetType(CSystemBase)).Count)
        Assert.Equal(66, colSystems.Count)
        For Each oSystem As CSystemBase In colSystems.Values
            Assert.False(String.IsNullOrEmpty(oSystem.AdvisorText), oSystem.ShortName)
        Next
        Assert.Equal("a Bollinger Band Crossover", colSystems("BOLC").AdvisorText)
    End Sub

    ''' <summary>
    ''' Bars 0-4 fall (closes 20 to 16) and bar 5 is a hammer: body 0.3, lower shadow 0.7 (over
    ''' twice the body), upper shadow 0.05 (under 0.3 of it). Bars 6-10 rise (closes 16.5 to 20.5)
    ''' and bar 11 has the same shape with a body of -0.2: a hanging man.
    ''' </summary>
    <Fact>
    Public Sub AHammerAfterAFallIsLongAndAHangingManAfterARiseIsShort()
        Dim aafBars As New List(Of Single())
        For i As Integer = 0 To 4
            aafBars.Add(Bar(20.5F - i, 20.6F - i, 19.9F - i, 20 - i))
        Next
        aafBars.Add(Bar(15.2F, 15.55F, 14.5F, 15.5F))
        For i As Integer = 0 To 4
            aafBars.Add(Bar(16 + i, 16.6F + i, 15.9F + i, 16.5F + i))
        Next
        aafBars.Add(Bar(21, 21.05F, 20.3F, 20.8F))

        Assert.Equal(New String() {"Long 5", "Short 11"}, RunSystem(CreateSystem("CNHMR"), New CMadeSeries(aafBars.ToArray()), Nothing))
    End Sub

    ''' <summary>
    ''' Four doji at 20, then a falling bar from 20 to 16 and a small rising bar (17.9 to 18.2) whose
    ''' body lies inside it and is under an eighth of it: a bullish harami on bar 5.
    ''' </summary>
    <Fact>
    Public Sub ASmallBodyInsideAFallingBarIsALongHarami()
        Dim aafBars As New List(Of Single())
        For i As Integer = 0 To 3
            aafBars.Add(Bar(20, 20, 20, 20))
        Next
        aafBars.Add(Bar(20, 20.2F, 15.8F, 16))
        aafBars.Add(Bar(17.9F, 18.3F, 17.8F, 18.2F))

        Assert.Equal(New String() {"Long 5"}, RunSystem(CreateSystem("CNHAM"), New CMadeSeries(aafBars.ToArray()), Nothing))
    End Sub

    ''' <summary>
    ''' Lows rise by 0.5 a bar from 10 (closes 1 above, highs 2 above) over bars 0-19. On bar 20 the
    ''' 16-bar window is bars 4-19: the support line runs through the lowest lows of its halves, 12 on
    ''' bar 4 and 16 on bar 12, and reaches 20 on bar 20. The close of 19.5 is more than 1 percent
    ''' below it (19.8), after a close of 20.5 that was not: a short break.
    ''' </summary>
    <Fact>
    Public Sub ACloseBelowARisingTrendLineIsAShortBreak()
        Dim aafBars As New List(Of Single())
        For i As Integer = 0 To 19
            Dim fLow As Single = 10 + 0.5F * i
            aafBars.Add(Bar(fLow + 1, fLow + 2, fLow, fLow + 1))
        Next
        aafBars.Add(Bar(21, 21.2F, 19, 19.5F))

        Assert.Equal(New String() {"Short 20"}, RunSystem(CreateSystem("TLNBS"), New CMadeSeries(aafBars.ToArray()), Nothing))
    End Sub

    ''' <summary>
    ''' Bars rise by 1 with a range of 1 (low i, high i + 1, close i + 0.5), so each True Range after
    ''' bar 0 is 1.5. With look-backs 2 to 3, bar 3's rise from bar 0's low, 4 over 1.33 * Sqrt(3),
    ''' is 1.73 average ranges: the index of the highs passes 1 from bar 3 on, each bar a long.
    ''' </summary>
    <Fact>
    Public Sub ARiseOfMoreThanTheAverageRangeOverTheLookBacksIsALongRandomWalkBreakout()
        Dim aafBars As New List(Of Single())
        For i As Integer = 0 To 7
            aafBars.Add(Bar(i + 0.5F, i + 1, i, i + 0.5F))
        Next
        Dim oSystem As CSystemBase = CreateSystem("RWI")
        oSystem.ParameterValue(0) = 2
        oSystem.ParameterValue(1) = 3

        Assert.Equal(New String() {"Long 3", "Long 4", "Long 5", "Long 6", "Long 7"}, RunSystem(oSystem, New CMadeSeries(aafBars.ToArray()), Nothing))
    End Sub

End Class
