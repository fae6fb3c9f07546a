' Each test parses one short script through ScriptHost.Parse and checks either a fragment of the
' output or the exact error text. ParseOK fails the test with the parser's message if parsing
' fails, and otherwise returns the module text. ParseError always parses as an indicator, requires
' a failure, and returns sErrorMsg with its trailing line break trimmed. Every error begins "Line:
' n;" with the 1-based script line.
Imports NorraVel
Imports Xunit

''' <summary>
''' The rules Parse rests on: operators and their precedence, bar offsets, the mapping of script
''' names to 052's functions, variables and their types, statement separators, and the errors
''' the tokenizer reports with their script line.
''' </summary>
Public Class ParseRuleTests

    Private Shared Function ParseOK(ByVal sScript As String, ByVal bIndicator As Boolean) As String
        Dim oStatus As New CParseStatus
        Dim sCode As String = Parse(sScript, bIndicator, oStatus)
        Assert.True(oStatus.bOK, oStatus.sErrorMsg)
        Return sCode
    End Function

    Private Shared Function ParseError(ByVal sScript As String) As String
        Dim oStatus As New CParseStatus
        Parse(sScript, True, oStatus)
        Assert.False(oStatus.bOK)
        ' The parser ends the message with vbCrLf; trimming it lets tests compare against a
        ' one-line string.
        Return oStatus.sErrorMsg.TrimEnd()
    End Function

#Region "Operators"

    ''' <summary>
    ''' Every binary operation gets its own parentheses, so the expected text spells out the tree. ^
    ''' binds above * and /, which bind above + and -. Equal levels group left first, so 10 - 4 - 3
    ''' is (10 - 4) - 3.
    ''' </summary>
    <Fact>
    Public Sub ArithmeticFollowsPrecedenceAndGroupsLeftToRight()
        Assert.Contains("afReturn(Bar) = ((1 + (2 * 3)) - (4 / (2 ^ 2)))", ParseOK("Return 1 + 2 * 3 - 4 / 2 ^ 2", True))
        Assert.Contains("afReturn(Bar) = ((10 - 4) - 3)", ParseOK("Return 10 - 4 - 3", True))
        ' A leading sign becomes 0 - x; Mod and \ bind tighter than +.
        Assert.Contains("afReturn(Bar) = (((0 - Close(Bar)) + (Close(Bar) Mod 2)) + (Close(Bar) \ 3))", ParseOK("Return -Close + Close Mod 2 + Close \ 3", True))
    End Sub

    <Fact>
    Public Sub LogicalOperatorsBindBelowComparisons()
        Dim sCode As String = ParseOK("If Close > 3 And Close < 5 Or Not Close = 4 Then Signal = LongSignal", False)

        ' And groups before Or, and Not applies only to the comparison Close = 4.
        Assert.Contains("abExpr_1(Bar) = (((Close(Bar) > 3) And (Close(Bar) < 5)) Or Not (Close(Bar) = 4))", sCode)
    End Sub

    <Fact>
    Public Sub CompoundAssignmentExpandsAndImproperOneIsRejected()
        ' n is only ever given scalar values, so the While loop works on plain values. n += 1 is
        ' rewritten as n = (n + 1).
        Dim sCode As String = ParseOK("Dim n As Integer" & vbCrLf & "n = 0" & vbCrLf & "While n < 3" & vbCrLf & "n += 1" & vbCrLf & "End While" & vbCrLf & "Return n", True)

        Assert.Contains(Lines(
            "                While (n < 3)",
            "                    n = (n + 1)",
            "                End While"), sCode)
        Assert.Equal("Line: 2; Syntax error. '&=' is an improper assignment.", ParseError("Dim a As Single" & vbCrLf & "a &= 1"))
    End Sub

    <Fact>
    Public Sub BarOffsetReadsEarlierBarGuardedAtTheStart()
        ' Close[2] reads Close(Bar - 2), and the assignment is skipped while Bar - 2 is negative.
        ' Bars 0 and 1 therefore keep the array's default value.
        Assert.Contains("If ((Bar - 2) >= 0) Then afReturn(Bar) = (Close(Bar - 2) * 2)", ParseOK("Return Close[2] * 2", True))
        ' On Bar itself the offset is a plain subtraction, with no guard.
        Assert.Contains("                afReturn(Bar) = (Bar - 1)", ParseOK("Return Bar[1]", True))
        Assert.Equal("Line: 1; Syntax error. Left hand side of an assignment cannot use the bar-offset operator.", ParseError("Close[1] = 5"))
    End Sub

#End Region

#Region "Function names"

    <Fact>
    Public Sub ScriptNamesMapToLanguageFunctions()
        ' AVG is Average's short name; PlotTrendLine keeps its name and gets no Bar, unlike Plot.
        Dim sCode As String = ParseOK("Dim x As Single" & vbCrLf & "x = AVG(C, 10)" & vbCrLf & "PlotTrendLine(""T"", 1, 2, 3, 4)" & vbCrLf & "Return x", True)

        ' C is Close's short name. AVG resolves to Average and is pulled out of the loop exactly
        ' like a direct Average call.
        Assert.Contains("            afAVERAGE_1 = Average(Close, 10)", sCode)
        Assert.Contains("                Call PlotTrendLine(""T"", 1, 2, 3, 4)", sCode)
        ' ExitLevel is Signal's property, set for the current bar.
        Assert.Contains("                Signal.ExitLevel(Bar) = Low(Bar)", ParseOK("ExitLevel = Low", False))
    End Sub

    <Fact>
    Public Sub KnownFunctionWithWrongArgumentCountIsReported()
        ' ScriptHost only has Average overloads with one and two arguments, so three arguments
        ' match none.
        Assert.Equal("Line: 1; Invalid number of arguments to 'Average()'.", ParseError("Return Average(Close, 1, 2)"))
    End Sub

#End Region

#Region "Variables"

    <Fact>
    Public Sub FieldShortNamesAndDeclaredSpellingAreUsed()
        ' The short names c, h, l, o and v become the full arrays indexed by Bar. MYVAR and myvar
        ' are rewritten to the declared spelling myVar.
        Dim sCode As String = ParseOK("Dim myVar As Single" & vbCrLf & "MYVAR = c * 2 + h - l + o + v" & vbCrLf & "Return myvar", True)

        Assert.Contains("afExpr_1(Bar) = (((((Close(Bar) * 2) + High(Bar)) - Low(Bar)) + Open(Bar)) + Volume(Bar))", sCode)
        Assert.Contains("            myVar = afExpr_1", sCode)
        Assert.Contains("            Return myVar", sCode)
    End Sub

    <Fact>
    Public Sub VariableGivenASeriesBecomesAnArrayOfBars()
        ' k is given only a constant, so it stays a scalar. s is given Close * k, a series, so it
        ' is declared as an array of bars and filled through afExpr_2 in a bar loop.
        Dim sCode As String = ParseOK("Dim k As Single" & vbCrLf & "Dim s As Single" & vbCrLf & "k = 2" & vbCrLf & "s = Close * k" & vbCrLf & "Return s", True)

        Assert.Contains(Lines(
            "            Dim k                                As Single",
            "            Dim s(NumRec-1)                      As Single"), sCode)
        Assert.Contains(Lines(
            "            k = 2",
            "            For Bar = 0 To NumRec-1",
            "                afExpr_2(Bar) = (Close(Bar) * k)",
            "            Next Bar",
            "            s = afExpr_2"), sCode)
    End Sub

    <Fact>
    Public Sub InvalidDeclarationsAreReported()
        ' Each case is reported on the line of its Dim. For the duplicate, the message uses the
        ' second declaration's spelling, A.
        Assert.Equal("Line: 1; Keyword 'Close' is a reserved keyword, and is not valid as an identifier.", ParseError("Dim Close As Single"))
        Assert.Equal("Line: 2; Local variable 'A' is already declared in the current block.", ParseError("Dim a As Single" & vbCrLf & "Dim A As Single"))
        Assert.Equal("Line: 1; Type 'Foo' is not defined.", ParseError("Dim x As Foo"))
    End Sub

#End Region

#Region "Lines and statements"

    <Fact>
    Public Sub ColonSeparatedStatementReportsItsOwnScriptLine()
        Assert.Equal("Line: 2; Local variable 'b' is already declared in the current block.",
                     ParseError("Dim a As Single : a = 1" & vbCrLf & "Dim b As Single : Dim b As Single"))
    End Sub

    <Fact>
    Public Sub SingleLineIfKeepsColonStatementsInItsBranches()
        ' The colon-separated statements after Then and after Else each stay inside their own
        ' branch.
        Dim sCode As String = ParseOK("If Close > Open Then Signal = LongSignal : ExitLevel = Low Else Signal = ShortSignal : ExitLevel = High", False)

        Assert.Contains(Lines(
            "                If abExpr_2(Bar) Then",
            "                    Signal.Type(Bar) = LongSignal",
            "                    Signal.ExitLevel(Bar) = Low(Bar)",
            "                Else",
            "                    Signal.Type(Bar) = ShortSignal",
            "                    Signal.ExitLevel(Bar) = High(Bar)",
            "                End If"), sCode)
    End Sub

    <Fact>
    Public Sub SingleLineIfReportsAnErrorInItsThenPartBeforeAValidElsePart()
        Assert.Equal("Line: 1; 'GoTo' statement is not allowed in OmniLanguage/OmniScript.",
                     ParseError("If Close > Open Then GoTo Done Else Signal = ShortSignal"))
    End Sub

    <Fact>
    Public Sub LineContinuationJoinsOnlyAfterASpace()
        Assert.Contains("afReturn(Bar) = (Close(Bar) + Open(Bar))", ParseOK("Return C + _" & vbCrLf & " O", True))
        Assert.Equal("Line: 1; Space or tab is required before '_' character!", ParseError("Return C +_" & vbCrLf & " O"))
    End Sub

    <Fact>
    Public Sub RejectedStatementsAndUnbalancedParenthesesAreReported()
        Assert.Equal("Line: 2; 'GoTo' statement is not allowed in OmniLanguage/OmniScript.", ParseError("Dim x As Single" & vbCrLf & "GoTo Done"))
        Assert.Equal("Line: 1; Missing closing parenthesis ')'.", ParseError("Return (Close + 1"))
    End Sub

#End Region

End Class
