' Runs whole scripts through ScriptHost.Parse and checks the generated module text. The tests
' cover an indicator Function, a system Sub, a Plot call and a syntax error, comparing either the
' full text or blocks it must contain. Each test creates a fresh CParseStatus and asserts bOK
' first. Two tests also take the line map from the ByRef parameter and check chosen entries by
' finding the output line's index with Array.IndexOf.
Imports NorraVel
Imports Xunit

''' <summary>
''' CParser.Parse on made scripts, as 048 calls it for an indicator and a system script. The
''' expected text follows the parser's rules: header, typed wrapper and init Sub from the #PARAM
''' and plot lines, the preamble of price arrays, code pulled out of the bar loop, and the footer.
''' </summary>
Public Class ParseJobTests

    ''' <summary>
    ''' A #PARAM line and a Return of Average. Len becomes the typed wrapper's single parameter and
    ''' afParam(0) in the user declarations. Its three numbers pass unchanged to oPlottable.PARAM.
    ''' Average over the whole series is computed once, outside any bar loop, into afAVERAGE_1. That
    ''' array is returned directly, so afReturn is declared but never filled.
    ''' </summary>
    <Fact>
    Public Sub IndicatorFormulaBecomesModuleWithWrapperAndLineMap()
        Dim oStatus As New CParseStatus
        ' Left as Nothing; Parse fills it through its ByRef parameter.
        Dim colLines As SortedList(Of Integer, Integer) = Nothing

        Dim sCode As String = Parse("#PARAM ""Len"", 10, 2, 50" & vbCrLf & "Return Average(Close, Len)" & vbCrLf, True, oStatus, colLines)

        ' sErrorMsg is the assertion message, so a failed parse reports the parser's own error
        ' text.
        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        ' Lines joins with vbCrLf and appends a final one, matching the parser's output. Any
        ' change to the template's spacing, column padding or comment wording therefore fails this
        ' comparison.
        Assert.Equal(Lines(
            "'#NATIVE                 ' This is native .Net code, and will not be parsed",
            "Option Compare Text      ' String comparison is case-insensitive.",
            "",
            "Public Module _modTest",
            "    ' Typed wrapper which takes the individual parameters, instead of an array of parameters. So it can be called from within VBA code.",
            vbTab & "Public Function Test(ByVal Len As Single) As Single()",
            "        Return Test(New Single() {Len}, False)",
            "    End Function",
            "",
            "    ' Initialization back to OT: parameter information, lines, etc",
            "    Public Sub Test(ByVal oPlottable As IVBAPlottable)",
            "        oPlottable.InitLineNames(1, ""Main Line"")",
            "        oPlottable.PARAM(0, ""Len"", 10 , 2 , 50)",
            "        oPlottable.SetNumParameters(1)",
            "    End Sub",
            "",
            "    Public Function Test(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()",
            "        PushPlotFlag(_bPlotFlag)",
            "",
            "        Try ",
            "            ' ==== Preamble ====",
            "            Dim Open()                           As Single = SymbolData.ArrOpen",
            "            Dim High()                           As Single = SymbolData.ArrHigh",
            "            Dim Low()                            As Single = SymbolData.ArrLow",
            "            Dim Close()                          As Single = SymbolData.ArrClose",
            "            Dim Volume()                         As Single = SymbolData.ArrVolume",
            "            Dim NumRec                           As Int32 = SymbolData.NumRec",
            "            Dim Bar                              As Int32",
            "            Dim afReturn(NumRec-1)               As Single",
            "            Dim afAVERAGE_1(NumRec-1)            As Single",
            "            ",
            "            ' ==== Check for Stackoverflows ====",
            "            If (New StackTrace).FrameCount>1000 Then Throw New StackOverflowException(""VBA: Too many recursive calls"")",
            "             ",
            "            ' ==== User Declarations ====",
            "            Dim Len                              As Single = afParam(0)",
            "             ",
            "            ' ==== Pulled out of loop ====",
            "            ' In certain cases the arrays are bigger than actual number of records. Resize them so they are correct.",
            "            If NumRec < Close.Length Then",
            "                ReDim Preserve Open(NumRec-1)",
            "                ReDim Preserve High(NumRec-1)",
            "                ReDim Preserve Low(NumRec-1)",
            "                ReDim Preserve Close(NumRec-1)",
            "                ReDim Preserve Volume(NumRec-1)",
            "            End If",
            "            ",
            "            afAVERAGE_1 = Average(Close, Len)",
            "             ",
            "            ' ==== Return ====",
            "            Return afAVERAGE_1",
            "",
            "        Finally ",
            "            PopPlotFlag() ",
            "        End Try",
            "    End Function",
            "",
            "End Module"), sCode)

        ' Every line of the output has a key; header and footer lines map to -1, generated lines
        ' to the 0-based script line they come from.
        Dim asLines As String() = sCode.Split(New String() {vbCrLf}, StringSplitOptions.None)
        ' Split leaves an empty element after the final vbCrLf, and the map has an entry for it
        ' too.
        Assert.Equal(asLines.Length, colLines.Count)
        Assert.Equal(-1, colLines(Array.IndexOf(asLines, vbTab & "Public Function Test(ByVal Len As Single) As Single()")))
        Assert.Equal(0, colLines(Array.IndexOf(asLines, "            Dim Len                              As Single = afParam(0)")))
        Assert.Equal(1, colLines(Array.IndexOf(asLines, "            afAVERAGE_1 = Average(Close, Len)")))
        Assert.Equal(1, colLines(Array.IndexOf(asLines, "            Return afAVERAGE_1")))
        ' Length - 2 is End Module, because the last element is the empty string after the final
        ' vbCrLf.
        Assert.Equal(-1, colLines(asLines.Length - 2))
    End Sub

    ''' <summary>
    ''' With bIndicator False and no #PARAM, the output is a Sub. The condition becomes two Boolean
    ''' arrays, abExpr_1 for the comparison and abExpr_2 for the If's test, both filled per bar.
    ''' Average stays a whole-series call before the loop. Signal = LongSignal is written to
    ''' Signal.Type(Bar).
    ''' </summary>
    <Fact>
    Public Sub IfThenSignalIsSetPerBarInSystemSub()
        Dim oStatus As New CParseStatus

        Dim sCode As String = Parse("If Close > Average(Close, 10) Then Signal = LongSignal" & vbCrLf, False, oStatus)

        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        ' Each generated array is dimensioned NumRec-1, so it holds one element per bar.
        Assert.Contains(Lines(
            "            Dim afAVERAGE_1(NumRec-1)            As Single",
            "            Dim abExpr_1(NumRec-1)               As Boolean",
            "            Dim abExpr_2(NumRec-1)               As Boolean"), sCode)
        Assert.Contains(Lines(
            "            afAVERAGE_1 = Average(Close, 10)",
            "            For Bar = 0 To NumRec-1",
            "                abExpr_1(Bar) = (Close(Bar) > afAVERAGE_1(Bar))",
            "                abExpr_2(Bar) = abExpr_1(Bar)",
            "                If abExpr_2(Bar) Then",
            "                    Signal.Type(Bar) = LongSignal",
            "                End If",
            "            Next Bar",
            "",
            "        Finally ",
            "            PopPlotFlag() ",
            "        End Try",
            "    End Sub",
            "",
            "End Module"), sCode)
        ' A Sub has no return variable and no Return.
        Assert.DoesNotContain("afReturn", sCode)
        Assert.DoesNotContain("' ==== Return ====", sCode)
    End Sub

    <Fact>
    Public Sub PlotCallNamesLineAndPlotsEachBar()
        Dim oStatus As New CParseStatus

        Dim sCode As String = Parse("Dim x As Single" & vbCrLf & "x = Average(Close, 10)" & vbCrLf & "Plot(""Avg"", x)" & vbCrLf & "Return x" & vbCrLf, True, oStatus)

        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        Assert.Contains(Lines(
            "    Public Sub Test(ByVal oPlottable As IVBAPlottable)",
            "        oPlottable.InitLineNames(1, ""Avg"")",
            "        oPlottable.SetNumParameters(0)",
            "    End Sub"), sCode)
        Assert.Contains(Lines(
            "            Dim x(NumRec-1)                      As Single"), sCode)
        ' Return x hands back the array itself, after the loop, with no per-bar copy.
        Assert.Contains(Lines(
            "            x = afAVERAGE_1",
            "            For Bar = 0 To NumRec-1",
            "                Call _Plot(Bar, ""Avg"", x(Bar))",
            "            Next Bar",
            "             ",
            "            ' ==== Return ====",
            "            Return x"), sCode)
    End Sub

    <Fact>
    Public Sub SyntaxErrorGivesEmptyModuleAndLineOfError()
        Dim oStatus As New CParseStatus
        Dim colLines As SortedList(Of Integer, Integer) = Nothing

        Dim sCode As String = Parse("Dim x As Single" & vbCrLf & "If Close > Open Then" & vbCrLf & "Signal = LongSignal" & vbCrLf, False, oStatus, colLines)

        Assert.False(oStatus.bOK)
        Assert.Equal(2, oStatus.nLineNumber)
        Assert.Equal("Line: 2; 'If' must end with a matching 'End If'." & vbCrLf, oStatus.sErrorMsg)
        Assert.Equal(Lines(
            "'#NATIVE                 ' This is native .Net code, and will not be parsed",
            "Option Compare Text      ' String comparison is case-insensitive.",
            "",
            "Public Module _modTest",
            "",
            "End Module"), sCode)
        ' The map is still created, but it holds no entries.
        Assert.Empty(colLines)
    End Sub

End Class
