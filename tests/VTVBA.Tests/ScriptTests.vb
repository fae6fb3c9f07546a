Imports System.IO
Imports VTVBA110

''' <summary>
''' Scripts compiled by the script IDE (goIDE) as the program compiles them, and run through the
''' wrappers the voting engine creates. Values are worked out by hand in the comments.
''' </summary>
<Collection(CProgramFolder.COLLECTION)>
Public Class ScriptTests

    Private ReadOnly moFolder As CProgramFolder

    Public Sub New(ByVal oFolder As CProgramFolder)
        moFolder = oFolder
    End Sub

    ' Bars {open, high, low, close}.
    Private Shared Function MadeSeries() As CMadeSeries
        Return New CMadeSeries({10, 12, 9, 11}, {11, 13, 10, 12}, {12, 14, 10, 13}, {13, 14, 12, 12})
    End Function

    Private Shared Function Run(ByVal oIndicator As CVBAIndicator) As Single()
        Dim afLong() As Single = Nothing, afShort() As Single = Nothing
        Assert.True(oIndicator.GetEntryFilterData(MadeSeries(), Nothing, afLong, afShort, False))
        Return afLong.Select(Function(f) CSng(Math.Round(f, 4))).ToArray()
    End Function

    <Fact>
    Public Sub IndicatorScriptIsCompiledAndRunOnASeries()
        Dim sPath As String = moFolder.WriteScript("Indicators", "Spread", "#Indicator", "#PARAM ""Len"", 2, 1, 50", "Return Average(Close, Len) - Low")
        Dim sErrors As String = Nothing
        Assert.True(goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Date.MinValue, sErrors), sErrors)
        Assert.Equal("", sErrors)

        ' The script's init gave the indicator its parameter.
        Dim oIndicator As New CVBAIndicator(sPath, False)
        Assert.True(oIndicator.Compiled)
        Assert.Equal({"Len"}, {oIndicator.ParameterName(0)})
        ' The 2-bar average of the closes is 0 (no value yet), 11.5, 12.5, 12.5; less the lows 9,
        ' 10, 10, 12.
        Assert.Equal(New Single() {-9, 1.5, 2.5, 0.5}, Run(oIndicator))
        ' Over 3 bars: 0, 0, 12, 12.333.
        oIndicator.ParameterValue(0) = 3
        Assert.Equal(New Single() {-9, -10, 2, 0.3333}, Run(oIndicator))
    End Sub

    <Fact>
    Public Sub CompileErrorIsReportedWithItsScriptLine()
        Dim sPath As String = moFolder.WriteScript("Errors", "Bad", "#Indicator", "Dim x As Single", "", "x = 1", "Return Close + Foo(x)")
        Try
            Dim sErrors As String = Nothing
            Assert.True(goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, False, Date.MinValue, sErrors), sErrors)
            Assert.False(goIDE.Compile(enuVBACompileProject.enuCompileUserDefined, "Errors", False, False, False, True, Date.MinValue, sErrors))

            ' The parser lets the unknown function through; the compiler's error is told on the
            ' script's line 5.
            Dim atErrors() As CIDE.VBAErrorMsg = CIDE.GetFailedFileVBAErrorMsg(sErrors)
            Assert.Equal({"Bad.txt"}, atErrors.Select(Function(t) t.sName))
            Assert.Equal(5, atErrors(0).nLine)
            Assert.StartsWith("BC30451: 'Foo' is not declared", atErrors(0).sDescription)
        Finally
            File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub PluginWrapperIsBuiltAndCalledFromAScript()
        ' The voting engine hands on the wrapper of an indicator plug-in; the next compile builds
        ' it, the editor learns its function and a script calls it.
        Dim oIndicator As CIndicatorBase = New VTIndi110.CSimpleMovAvg
        Dim oWrapper As CCreateWrapper = CCreateWrapper.GetInstance()
        oWrapper.Init(oIndicator, "VTIndi110.CSimpleMovAvg")
        oWrapper.GenerateWrapper()
        modSDKWrapper.AddToModule(oWrapper.GetWrapper, "VTIndi110.CSimpleMovAvg", Date.Today)
        Call New VTLanguage110.CLanguageLib().InitSDK(New SortedList From {{"Simple Moving Average", "VTIndi110.CSimpleMovAvg"}})
        Dim sPath As String = moFolder.WriteScript("Indicators", "UsesPlugin", "#Indicator", "Return SDK_Simple_Moving_Average(2)")
        Try
            Dim sErrors As String = Nothing
            Assert.True(goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Date.MinValue, sErrors), sErrors)
            Assert.True(modSDKWrapper.SDKCompiled)

            ' The 2-bar average of the closes 11, 12, 13, 12 (none on the first bar).
            Assert.Equal(New Single() {0, 11.5, 12.5, 12.5}, Run(New CVBAIndicator(sPath, False)))
        Finally
            File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub ProjectFolderWithADotInItsNameIsCompiled()
        Dim sFolder As String = Path.Combine(moFolder.Folder, "VBA", "Ideas.2024")
        Directory.CreateDirectory(sFolder)
        Dim sPath As String = moFolder.WriteScript("Ideas.2024", "BarRange", "#Indicator", "Return High - Low")
        Try
            Dim sErrors As String = Nothing
            Assert.True(goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, False, Date.MinValue, sErrors), sErrors)
            Assert.True(goIDE.Compile(enuVBACompileProject.enuCompileAllUserDefined, "", False, False, False, True, Date.MinValue, sErrors), sErrors)

            ' Highs 12, 13, 14, 14 less lows 9, 10, 10, 12.
            Assert.Equal(New Single() {3, 3, 4, 2}, Run(New CVBAIndicator(sPath, False)))
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
