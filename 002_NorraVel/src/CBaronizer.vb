' Rewrites a parsed VBA-style script into generated VB statements that run once per record, with a
' loop variable Bar going from oInfo.sStartRec to oInfo.sEndRec over arrays such as Close.
' Baronize drives the work. It works out which variables must become per-record arrays, moves
' declarations out, rewrites plot calls and checks argument counts. It then hoists function calls
' and call-free subexpressions into numbered temporaries in oInfo.oParsed, ahead of one main bar
' loop held in oInfo.oLoop. All methods share state through the CParseInfo argument: the variable
' table colVars (which UniqueName also reads for fresh names), the call cache colFuncVar, and the
' output lists oPreamble, oDeclarations, oParsed, oLoop and oReturnCode, which GenerateCode joins
' in that order. Option Compare Text makes the plain = and <> comparisons on variable names
' case-insensitive, like the SortedList tables built here.
Option Compare Text

''' <summary>
''' Has only Shared members and no fields, so every call works on the CParseInfo passed in, and
''' calls on different CParseInfo objects share nothing through this class.
''' </summary>
Friend Class CBaronizer

    '==================================================================
    Friend Shared Function Baronize(ByVal oInfo As CParseInfo, ByVal oVBA As CStatements, ByVal bOptimizeCode As Boolean) As CStatements

        Dim colVars As SortedList(Of String, TypeDeclInfo)
        Dim bProgress As Boolean
        Dim bContinue As Boolean
        Dim nItem As Integer
        Dim oCode As CStatements
        Dim oStatement As CStatementBase

        bProgress = True
        ' nItem indexes the top-level statement of oVBA being examined. It only advances when a
        ' statement stays in oVBA, because Remove shifts the next statement into the same index.
        nItem = 0
        ' oCode receives whatever ConvertToBarExpression hoists out of the main loop body at the
        ' end; those statements are then placed at the head of that body.
        oCode = New CStatements

        'Create a variable table to use for parsing and add init variables
        colVars = New SortedList(Of String, TypeDeclInfo)(StringComparer.CurrentCultureIgnoreCase)

        ' Has to run before the other steps. It settles which variables hold one value per record
        ' (array types), and that decision drives how every later step indexes, hoists or loops
        ' over each variable.
        DetermineVariableType(oInfo, oVBA.Statements, oInfo.oReturnType, colVars)
        ' Declares the price series, NumRec, Bar and the return array in oPreamble, and seeds
        ' oParsed with the resize block, so that block comes before every hoisted statement added
        ' to oParsed later.
        AddPreamble(oInfo)

        ProcessDeclarations(oInfo, oVBA, colVars)
        ' Gives every call statement whose name starts with _plot the current Bar as a new first
        ' argument.
        ProcessPlotCalls(oVBA)

        ' Only a function that a resolver recognised, but whose argument count it rejected, is
        ' reported here; unknown names pass.
        ValidateFunctionCalls(oInfo, oVBA)

        ' Drops the placeholders left by ProcessDeclarations so the index walk below only meets
        ' real statements.
        oVBA.RemoveEmpty()

        ' Any error recorded through SetStatus so far (a duplicate or undeclared variable, a wrong
        ' argument count) ends the pass with an empty result instead of partial code.
        If oInfo.oStatus.bOK = False Then Return New CStatements

        ' Statements already in these lists that carry no source line are stamped with -2. This
        ' happens before the walk below adds code that takes real source lines.
        oInfo.oDeclarations.SetUnassignedLineNumbers(-2)
        oInfo.oLoop.SetUnassignedLineNumbers(-2)
        oInfo.oParsed.SetUnassignedLineNumbers(-2)
        oInfo.oPreamble.SetUnassignedLineNumbers(-2)
        oInfo.oReturnCode.SetUnassignedLineNumbers(-2)

        'Parse the VBA code
        Do While oVBA.Count > 0 _
            AndAlso nItem < oVBA.Count

            oStatement = oVBA(nItem)
            ' A statement may be emitted once, outside the main loop, only when three things hold:
            ' it contains no Return at any depth, no earlier statement reads the variable it
            ' assigns (PriorCodeUse), and no other statement assigns a variable it reads or writes
            ' (AnyCodeAssignments). In [y = x + 1, x = Close] the second statement stays in the
            ' loop because x is read before it.
            bContinue = Not IsReturnStatement(oStatement)
            If bContinue Then bContinue = Not PriorCodeUse(oStatement, oVBA, nItem)
            If bContinue Then bContinue = Not AnyCodeAssignments(oStatement, Nothing, oVBA, nItem)

            ' With bOptimizeCode off, every statement takes the Else path and stays in the main
            ' loop body.
            If bContinue AndAlso bOptimizeCode <> False Then
                'If no prior assignments and there is no usage of it later, there is no point in processing it.
                ProcessLine(oInfo, oStatement, False, True)
                ' ProcessLine has already written the statement into oInfo.oParsed, so it leaves
                ' oVBA. nItem stays put because the next statement now sits at this index.
                oVBA.Remove(nItem)

            Else
                ' A kept statement stays in the main loop body, but its function calls, including
                ' those in nested statements, are hoisted into oInfo.oParsed. Call-free
                ' subexpressions stay in place because bFuncCallsOnly is True.
                PullExpressions(oInfo, oInfo.oParsed, oStatement, True, False, True)
                nItem += 1
            End If
        Loop

        ' Hoisting above tends to leave runs of separate bar loops in oParsed; they are merged
        ' before returns are rewritten and the main loop is built.
        CondenseForLoops(oInfo.oParsed)

        'Add code to handle the return statement
        ProcessReturn(oInfo, oVBA)

        ' If every statement was hoisted, no main loop is emitted and only the other sections
        ' appear in the output.
        If oVBA.Count > 0 Then
            ' For each array variable the body assigns, prepends a statement that copies the
            ' previous bar's value into the current one. The original statements become a single
            ' nested item after a blank line.
            oVBA = AddPriorBarAssignments(oInfo, oVBA)

            ' The parentheses pass oVBA by value to the ByRef parameter, so nodes inside it can be
            ' rewritten but any replacement of the argument itself is discarded. Array reads
            ' become Bar-indexed, and statements hoisted out are collected in oCode.
            ConvertToBarExpression(oInfo, (oVBA), oCode, True, True, True, True)
            ' Hoisted statements are inserted ahead of the body so they run first on each bar.
            If oCode.Count > 0 Then oVBA.Insert(0, oCode)

            ' Target of the Goto ReturnLabel statements written by ProcessReturn. Because it is
            ' placed last in the loop body, a Return in the script ends only the current bar's
            ' iteration, and the loop goes on with the next bar.
            oVBA.Add(New CStatementLiteral("ReturnLabel:", 0))

            ' The main loop wraps everything still in oVBA, with Bar running from oInfo.sStartRec
            ' to oInfo.sEndRec; it is the only statement this method adds to oInfo.oLoop.
            oInfo.oLoop.Add( _
                New CStatementForLoop( _
                New CExprVariableReference("Bar"), _
                New CExprLiteral(oInfo.sStartRec), New CExprLiteral(oInfo.sEndRec), _
                oVBA, True))
        End If

        ' Builds the final statement list from the sections filled above.
        Return GenerateCode(oInfo)
    End Function

    ''' <summary>
    ''' Writes one statement into oInfo.oParsed in per-bar form, and recurses into the bodies of
    ''' compound statements. bWithinConditional means the statement sits inside an If, Select, For
    ''' or Loop; such assignments are rewritten in place and stay in their parent. Outside them, an
    ''' assignment is added to oParsed itself and the caller's slot becomes CStatementEmpty. bTop is
    ''' True only for the call from Baronize, where a compound statement gets its own bar loop once
    ''' its body is done.
    ''' </summary>
    Private Shared Sub ProcessLine(ByVal oInfo As CParseInfo, ByRef oStatement As CStatementBase, ByVal bWithinConditional As Boolean, ByVal bTop As Boolean)
        'ProcessLine is called for EVERY line of code so be very diligent about processing that
        'takes place in this method. Place code in here VERY carefully.
        'NEVER place code in the base of this subroutine or it might execute many times.

        Dim oStatements() As CStatementBase
        Dim bInForLoop As Boolean
        Dim bSelfReferer As Boolean
        Dim bHasBarRefs As Boolean
        Dim oBarOffsetExpr As CExprBase
        Dim nItem As Integer

        If TypeOf oStatement Is CStatementEmpty Then Exit Sub
        If TypeOf oStatement Is CStatementPragma Then Exit Sub
        If oStatement.GenerateCode.Trim.Length = 0 Then Exit Sub

        ' Literal text is copied to oParsed untouched, with no loop around it.
        If TypeOf oStatement Is CStatementLiteral Then
            oInfo.oParsed.Add(oStatement)

        ElseIf TypeOf oStatement Is CStatementAssignment Then
            ' Computed before any rewriting. It asks whether the target is a non-parameter array
            ' that its own right side reads directly (x = x + 1), which decides whether the
            ' previous bar's value is carried forward.
            bSelfReferer = IsPlainSelfReferer(oInfo, CType(oStatement, CStatementAssignment))

            ' Inside a compound statement the assignment stays in its parent's body. Its calls and
            ' conversions go into oParsed ahead of it, and a bar-offset guard wraps it: an
            ' assignment reading Close at bar offset 2 gets the guard (Bar - 2) >= 0, so it never
            ' indexes below zero.
            If bWithinConditional Then
                PullFunctionCalls(oInfo, oInfo.oParsed, oStatement, False)
                ' The statement is wrapped in parentheses, so it is passed by value: any
                ' replacement CheckArguments builds for the whole statement is discarded, and only
                ' changes made inside it survive.
                CheckArguments(oInfo, oInfo.oParsed, (oStatement), Nothing, True, True)
                oBarOffsetExpr = DetermineBarOffsetExpr(oInfo, oStatement, True)
                ConvertToBarExpression(oInfo, oStatement, oInfo.oParsed, False, False, False, True)
                If oBarOffsetExpr IsNot Nothing Then
                    oStatement = New CStatementIf(oBarOffsetExpr, oStatement, Nothing)
                End If

            Else
                ' The target itself refers to Bar (the Bar variable or a Bar-indexed array), so
                ' the assignment must run once per bar whatever ProcessAssignment decides.
                If ContainsBarReference(CType(oStatement, CStatementAssignment).LeftExpression) Then
                    CheckArguments(oInfo, oInfo.oParsed, (oStatement), Nothing, True, True)

                    oStatement = ProcessAssignment(oInfo, CType(oStatement, CStatementAssignment), bSelfReferer)
                    ' If ProcessAssignment already returned a bar loop, it is added as is;
                    ' otherwise the assignment is converted to Bar-indexed form and given a loop
                    ' here.
                    If TypeOf oStatement Is CStatementForLoop AndAlso CType(oStatement, CStatementForLoop).IsBarLoop Then
                        oInfo.oParsed.Add(oStatement)
                    Else
                        ConvertToBarExpression(oInfo, (oStatement), oInfo.oParsed, False, True, False, True)
                        oInfo.oParsed.Add(New CStatementForLoop("Bar", oInfo.sStartRec, oInfo.sEndRec, oStatement, True))
                    End If

                    ' The assignment now lives in oParsed; the placeholder keeps the caller's tree
                    ' from emitting it a second time.
                    oStatement = New CStatementEmpty

                Else
                    PullExpressions(oInfo, oInfo.oParsed, oStatement, True, False, False)
                    ' CheckArguments returns True only when it has already turned a
                    ' self-referencing assignment into a finished loop or statement list, which is
                    ' then added as is. Otherwise ProcessAssignment decides, and any Bar reference
                    ' left forces a bar loop unless one is already there.
                    If Not CheckArguments(oInfo, oInfo.oParsed, oStatement, Nothing, False, False) Then
                        bHasBarRefs = ContainsBarReference(oStatement)
                        oStatement = ProcessAssignment(oInfo, CType(oStatement, CStatementAssignment), bSelfReferer)
                        If bHasBarRefs Then
                            If TypeOf oStatement IsNot CStatementForLoop OrElse CType(oStatement, CStatementForLoop).IsBarLoop = False Then
                                oStatement = New CStatementForLoop("Bar", oInfo.sStartRec, oInfo.sEndRec, oStatement, True)
                            End If
                        End If
                    End If
                    oInfo.oParsed.Add(oStatement)
                    oStatement = New CStatementEmpty
                End If
            End If

        Else
            ' Compound statements, and anything already inside one, have their children processed
            ' as in-loop code. Helpers hoisted for them are added to oParsed as plain assignments,
            ' not each in its own bar loop.
            bInForLoop = TypeOf oStatement Is CStatementIf _
                            OrElse TypeOf oStatement Is CStatementSelectCase _
                            OrElse TypeOf oStatement Is CStatementForLoop _
                            OrElse TypeOf oStatement Is CStatementLoop _
                            OrElse bWithinConditional = True

            PullExpressions(oInfo, oInfo.oParsed, oStatement, bInForLoop, False, False)
            CheckArguments(oInfo, oInfo.oParsed, (oStatement), Nothing, True, False)

            ' Children are processed through the array TopStatements returns, so ProcessLine can
            ' replace elements by reference; the array is then assigned back so the replacements
            ' reach the node.
            oStatements = oStatement.TopStatements
            For nItem = 0 To oStatements.Length - 1
                ProcessLine(oInfo, oStatements(nItem), bInForLoop, False)
            Next
            oStatement.TopStatements = oStatements
            ' Once the children are done, the compound statement's own expressions, such as an If
            ' condition, are rewritten to Bar-indexed form.
            ConvertToBarExpression(oInfo, oStatement, oInfo.oParsed, False, False, False, True)

            ' Only the outermost statement gets a loop; nested compound statements stay inside it.
            If bTop Then
                oInfo.oParsed.Add(New CStatementForLoop("Bar", oInfo.sStartRec, oInfo.sEndRec, oStatement, True))
            End If
        End If

    End Sub

    ''' <summary>
    ''' True when the expression is the variable Bar (compared case-insensitively), is a Bar-indexed
    ''' array, or contains one of these. A variable with another name, or an indexer not flagged
    ''' IsBarExpression, ends the search with False without looking at its children. When no child
    ''' matches, the function ends without a Return and so yields False.
    ''' </summary>
    Private Shared Function ContainsBarReference(ByVal oExpr As CExprBase) As Boolean

        If TypeOf oExpr Is CExprVariableReference Then
            If StrComp(CType(oExpr, CExprVariableReference).VariableName, "Bar", CompareMethod.Text) = 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf TypeOf oExpr Is CExprArrayIndexer Then
            If CType(oExpr, CExprArrayIndexer).IsBarExpression Then Return True
            Return False
        End If

        For Each oExpr2 As CExprBase In oExpr.TopExpressions
            If ContainsBarReference(oExpr2) Then Return True
        Next
    End Function

    ''' <summary>
    ''' Joins the sections in this order: preamble, stack check, user declarations, hoisted code,
    ''' main loop, return code. A comment literal goes before each non-empty section; empty sections
    ''' are skipped, except the stack check, which is always emitted.
    ''' </summary>
    Private Shared Function GenerateCode(ByVal oInfo As CParseInfo) As CStatements
        Dim oCode As CStatements

        oCode = New CStatements

        'Preamble
        If oInfo.oPreamble.Count > 0 Then
            oCode.Add(New CStatementLiteral("' ==== Preamble ===="))
            oCode.Append(oInfo.oPreamble)
        End If

        oCode.Add(New CStatementLiteral(""))
        oCode.Add(New CStatementLiteral("' ==== Check for Stackoverflows ===="))
        ' The emitted line checks the call depth of the generated routine and throws once more
        ' than 1000 frames are on the stack.
        oCode.Add(New CStatementLiteral("If (New StackTrace).FrameCount>1000 Then Throw New StackOverflowException(""VBA: Too many recursive calls"")"))

        'Variable declarations
        If oInfo.oDeclarations.Count > 0 Then
            oCode.Add(New CStatementLiteral(" "))
            oCode.Add(New CStatementLiteral("' ==== User Declarations ===="))
            oCode.Append(oInfo.oDeclarations)
        End If

        If oInfo.oParsed.Count > 0 Then
            oCode.Add(New CStatementLiteral(" "))
            oCode.Add(New CStatementLiteral("' ==== Pulled out of loop ===="))
            oCode.Append(oInfo.oParsed)
        End If

        If oInfo.oLoop.Count > 0 Then
            oCode.Add(New CStatementLiteral(" "))
            oCode.Add(New CStatementLiteral("' ==== Loop ===="))
            oCode.Append(oInfo.oLoop)
        End If

        If oInfo.oReturnCode.Count > 0 Then
            oCode.Add(New CStatementLiteral(" "))
            oCode.Add(New CStatementLiteral("' ==== Return ===="))
            oCode.Append(oInfo.oReturnCode)
        End If

        Return oCode
    End Function

    ''' <summary>
    ''' Merges each run of adjacent bar loops in oParsed into the first loop of the run, appending
    ''' the later loops' bodies to it. Any other statement, or a For loop that is not a bar loop,
    ''' ends the run. For [L1, L2, X, L3, L4], L2's body joins L1 and L4's body joins L3, leaving
    ''' [L1, X, L3].
    ''' </summary>
    Private Shared Sub CondenseForLoops(ByVal oParsed As CStatements)
        Dim n As Integer
        Dim nStatement As Integer
        Dim oStatement As CStatementBase
        Dim oLoop As CStatementForLoop
        Dim oTopLoop As CStatementForLoop = Nothing
        Dim oLoopStatements As CStatements

        n = 0
        Do While n < oParsed.Count
            oStatement = oParsed(n)

            If TypeOf oStatement Is CStatementForLoop Then
                oLoop = oStatement
                If oLoop.IsBarLoop AndAlso oTopLoop Is Nothing Then
                    oTopLoop = oLoop
                ElseIf oLoop.IsBarLoop AndAlso oTopLoop IsNot Nothing Then
                    'There already is a PRA loop, condense all PRA loops by adding the
                    'statements from the BarLarger loop into the top PRA loop, and killing
                    'the second loop.
                    oLoopStatements = oLoop.LoopStatement
                    For nStatement = 0 To oLoopStatements.Count - 1
                        oTopLoop.LoopStatement.Add(oLoopStatements(nStatement))
                    Next
                    ' After Remove the next statement shifts into index n, so n steps back before
                    ' the increment below.
                    oParsed.Remove(n)
                    n -= 1
                Else
                    oTopLoop = Nothing
                End If
            Else
                oTopLoop = Nothing
            End If

            n += 1
        Loop
    End Sub

    ''' <summary>
    ''' Hoists parts of a statement into oCode and replaces them with temporaries, repeating until a
    ''' pass changes nothing. Returns True if any pass changed something, and bFuncCallsOnly limits
    ''' hoisting to function calls. For an assignment only the right side is treated; for other
    ''' statements every top expression is. With bRecurseStatements, child statements are handled
    ''' too, but only on a pass where this level changed nothing. bInForLoop is passed to
    ''' PullFunctionCalls, which then adds helpers without their own bar loops.
    ''' </summary>
    Private Shared Function PullExpressions( _
                ByVal oInfo As CParseInfo, _
                ByVal oCode As CStatements, ByRef oStatement As CStatementBase, _
                ByVal bFuncCallsOnly As Boolean, ByVal bInForLoop As Boolean, _
                ByVal bRecurseStatements As Boolean _
                ) As Boolean
        Dim aoExprs() As CExprBase
        Dim aoStatements() As CStatementBase
        Dim bChange, bMade As Boolean
        Dim nExpr, nStatement As Integer
        Dim oExpr As CExprBase

        Do
            bChange = False

            If TypeOf oStatement Is CStatementAssignment Then
                Dim oAssign = CType(oStatement, CStatementAssignment)

                oExpr = oAssign.RightExpression
                Dim sVariableName As String
                If TypeOf oAssign.LeftExpression Is CExprVariableReference Then
                    sVariableName = CType(oAssign.LeftExpression, CExprVariableReference).VariableName
                Else
                    sVariableName = Nothing
                End If

                ' A right side that is call-free, array-valued, not a literal and not a lone
                ' variable (say Close - Open) is kept whole for the per-bar assignment. Continue
                ' Do jumps to the Loop While test with bChange False, so the method returns
                ' whatever earlier passes achieved.
                If IsSimpleExpression(oExpr) AndAlso _
                    IsArrayExpression(oInfo, oExpr) AndAlso _
                    Not IsLiteralExpression(oExpr) AndAlso _
                    TypeOf oExpr IsNot CExprVariableReference Then
                    Continue Do
                End If

                If bFuncCallsOnly = False Then
                    ' Within a pass the order is: call-free subexpressions first, then calls among
                    ' the children, then the right side itself if it is a call.
                    bChange = PullSimpleExpressions(oInfo, oCode, False, oExpr, bInForLoop)
                End If
                aoExprs = oExpr.TopExpressions
                bChange = bChange Or PullFunctionCalls(oInfo, oCode, aoExprs, bInForLoop)
                ' The array is assigned back through the setter so that elements replaced by
                ' reference reach the node.
                oExpr.TopExpressions = aoExprs
                bChange = bChange Or PullFunctionCalls(oInfo, oCode, oExpr, bInForLoop)

                CType(oStatement, CStatementAssignment).RightExpression = oExpr
            Else
                ' For a call statement, the arguments of its function call are processed rather
                ' than the call itself, so the called routine is never hoisted into a temporary.
                If TypeOf oStatement Is CStatementCall Then
                    aoExprs = oStatement.TopExpressions(0).TopExpressions
                Else
                    aoExprs = oStatement.TopExpressions
                End If

                For nExpr = 0 To aoExprs.Length - 1
                    If bFuncCallsOnly = False Then
                        bChange = bChange Or PullSimpleExpressions(oInfo, oCode, False, aoExprs(nExpr), bInForLoop)
                    End If
                Next

                For nExpr = 0 To aoExprs.Length - 1
                    bChange = bChange Or PullFunctionCalls(oInfo, oCode, aoExprs(nExpr), bInForLoop)
                Next

                If TypeOf oStatement Is CStatementCall Then
                    oStatement.TopExpressions(0).TopExpressions = aoExprs
                Else
                    oStatement.TopExpressions = aoExprs
                End If

                ' Child statements are only visited on a pass where this level changed nothing. Or
                ' does not short-circuit, so every child is processed.
                If bChange = False AndAlso bRecurseStatements Then
                    aoStatements = oStatement.TopStatements
                    For nStatement = 0 To aoStatements.Length - 1
                        bChange = bChange Or PullExpressions(oInfo, oCode, aoStatements(nStatement), bFuncCallsOnly, bInForLoop, bRecurseStatements)
                    Next
                    oStatement.TopStatements = aoStatements
                End If
            End If

            bMade = bMade Or bChange

        Loop While bChange = True

        Return bMade
    End Function

    ''' <summary>
    ''' Replaces each largest call-free, non-trivial subexpression with a fresh temporary, recursing
    ''' through parts that contain a call. Literals and lone variables are left alone unless bForce
    ''' is set. The temporary's name comes from UniqueName, on the Hungarian prefix of its type plus
    ''' Expr; it is registered in colVars and declared in oPreamble. Returns True if anything was
    ''' replaced.
    ''' </summary>
    Private Shared Function PullSimpleExpressions( _
                        ByVal oInfo As CParseInfo, _
                        ByVal oCode As CStatements, _
                        ByVal bForce As Boolean, _
                        ByRef oExpr As CExprBase, _
                        ByVal bInForLoop As Boolean _
                        ) As Boolean

        Dim bRet As Boolean
        Dim aoExprs() As CExprBase
        Dim oStatement As CStatementBase
        Dim oBarOffsetExpr As CExprOperator
        Dim sVarName As String
        Dim oReturnType As Type
        Dim nExpr As Integer

        bRet = False

        If oExpr Is Nothing Then Return False

        If IsSimpleExpression(oExpr) Then
            If bForce = False AndAlso (IsLiteralExpression(oExpr) OrElse TypeOf oExpr Is CExprVariableReference) Then
                Exit Function
            End If

            bRet = True
            oReturnType = DetermineReturnType(oInfo, oExpr)
            sVarName = UniqueName(oInfo, HungarianPrefix(oReturnType) & "Expr")

            ' An array-valued or Bar-referencing expression gets a per-record temporary with
            ' NumRec-1 as upper bound and is evaluated per bar, after being converted to
            ' Bar-indexed form. The assignment targets temp(Bar) when the expression's type is an
            ' array and the plain temp otherwise. A bar-offset guard wraps it when the expression
            ' reads earlier bars.
            If IsArrayExpression(oInfo, oExpr) Or ContainsBarReference(oExpr) Then
                'Its array based so stick it in an array
                oBarOffsetExpr = DetermineBarOffsetExpr(oInfo, oExpr, True)

                oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, oReturnType, oBarOffsetExpr))

                oInfo.oPreamble.Add( _
                    New CStatementVariableDeclaration( _
                    sVarName, _
                    oReturnType, _
                    CStatementVariableDeclaration.enuAccess.enuDim, _
                    Nothing, "NumRec-1"))

                ConvertToBarExpression(oInfo, oExpr, oCode, True, True, True, False)

                If oReturnType.IsArray Then
                    oStatement = New CStatementAssignment( _
                        New CExprArrayIndexer(New CExprVariableReference(sVarName), New CExprVariableReference("Bar")), _
                        oExpr)
                Else
                    oStatement = New CStatementAssignment(New CExprVariableReference(sVarName), oExpr)
                End If

                If oBarOffsetExpr IsNot Nothing Then
                    oStatement = New CStatementIf(oBarOffsetExpr, oStatement, Nothing)
                End If

                ' The Is test compares references. Code headed for oInfo.oParsed gets its own bar
                ' loop; any other list receives the statement without a loop.
                If oCode Is oInfo.oParsed Then
                    Dim oForLoop = New CStatementForLoop( _
                                    "Bar", oInfo.sStartRec, oInfo.sEndRec, oStatement, True)
                    oForLoop.SetUnassignedLineNumbers(oExpr.SourceLineNumber)
                    oCode.Add(oForLoop)
                Else
                    oStatement.SetUnassignedLineNumbers(oExpr.SourceLineNumber)
                    oCode.Add(oStatement)
                End If

            Else
                'its just a simple expression so stick it in a simple variable
                oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, oReturnType, Nothing))

                ' A call-free expression with no array or Bar in it is evaluated once, so its
                ' scalar temporary is declared without a size and assigned a single time.
                oInfo.oPreamble.Add( _
                    New CStatementVariableDeclaration( _
                    sVarName, _
                    oReturnType, _
                    CStatementVariableDeclaration.enuAccess.enuDim, _
                    Nothing, Nothing))

                oStatement = New CStatementAssignment(New CExprVariableReference(sVarName), oExpr)
                oStatement.SetUnassignedLineNumbers(oExpr.SourceLineNumber)
                oCode.Add(oStatement)
            End If

            ' The caller's reference now points at the temporary, so the enclosing expression
            ' reads it instead of recomputing the value.
            oExpr = New CExprVariableReference(sVarName)
        Else
            ' The expression contains a call somewhere, so only its parts are examined, and the
            ' largest call-free parts are the ones replaced.
            aoExprs = oExpr.TopExpressions
            For nExpr = 0 To aoExprs.Length - 1
                bRet = bRet Or PullSimpleExpressions(oInfo, oCode, False, aoExprs(nExpr), bInForLoop)
            Next
            oExpr.TopExpressions = aoExprs
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Applies the single-expression overload to each element by reference. Or does not
    ''' short-circuit, so every element is processed even after one has changed.
    ''' </summary>
    Private Shared Function PullFunctionCalls( _
                ByVal oInfo As CParseInfo, _
                ByVal oCode As CStatements, _
                ByVal aoExpr() As CExprBase, _
                ByVal bInForLoop As Boolean _
                ) As Boolean
        Dim nExpr As Integer
        Dim bMade As Boolean

        If aoExpr Is Nothing Then Return False

        For nExpr = 0 To aoExpr.Length - 1
            bMade = bMade Or PullFunctionCalls(oInfo, oCode, aoExpr(nExpr), bInForLoop)
        Next

        Return bMade
    End Function

    ''' <summary>
    ''' Hoists one function call into a temporary, innermost first. It recurses into the children
    ''' and only treats this node when nothing below it changed, so nested calls come out one level
    ''' per pass of PullExpressions. A call qualifies when its name is non-empty, CTokenize.IsName
    ''' accepts it, and every variable it reads is settled according to IsDetermined.
    ''' </summary>
    Private Shared Function PullFunctionCalls( _
                ByVal oInfo As CParseInfo, _
                ByVal oCode As CStatements, _
                ByRef oExpr As CExprBase, _
                ByVal bInForLoop As Boolean _
                ) As Boolean

        Dim aoTypes() As Type
        Dim oFuncType As Type
        Dim oFuncCall As CExprFunctionCall
        Dim bRet As Boolean
        Dim sVarName As String
        Dim nLine As Integer
        Dim aoExprs() As CExprBase
        Dim bGotType As Boolean
        Dim oBarOffsetExpr As CExprOperator

        bRet = False

        If oExpr Is Nothing Then Return False
        nLine = oExpr.SourceLineNumber

        aoExprs = oExpr.TopExpressions
        bRet = PullFunctionCalls(oInfo, oCode, aoExprs, bInForLoop)        'Depth first search through the tree
        oExpr.TopExpressions = aoExprs

        'After the recursion, we find ourselves as a terminal node up the tree, ACTUALLY process this one
        If bRet = False Then
            If TypeOf oExpr Is CExprFunctionCall Then
                oFuncCall = oExpr
                If oFuncCall.FunctionName.Length > 0 AndAlso IsDetermined(oInfo, oFuncCall) Then
                    If CTokenize.IsName(oFuncCall.FunctionName, False) = True Then

                        bGotType = GetArgType(oInfo, oFuncCall, aoTypes, oFuncType)

                        ' An array-returning call gets a per-record temporary; Single() is assumed
                        ' when no return type is known.
                        If IsArrayExpression(oInfo, oFuncCall) Then

                            If oFuncType Is Nothing Then
                                oFuncType = GetType(Single())
                            End If

                            ' A call already held as a key in colFuncVar reuses its temporary, so
                            ' the same call is computed only once. A clone is stored as the key,
                            ' so later in-place rewriting of this call cannot alter the key.
                            If oInfo.colFuncVar.ContainsKey(oFuncCall) Then
                                sVarName = oInfo.colFuncVar(oFuncCall)

                            Else
                                sVarName = UniqueName(oInfo, HungarianPrefix(oFuncType) & oFuncCall.FunctionName.ToUpper)
                                oInfo.colFuncVar.Add(oFuncCall.Clone, sVarName)

                                oBarOffsetExpr = DetermineBarOffsetExpr(oInfo, oFuncCall, True)

                                oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, oFuncType, oBarOffsetExpr))

                                oInfo.oPreamble.Add( _
                                    New CStatementVariableDeclaration( _
                                    sVarName, _
                                    oFuncType, _
                                    CStatementVariableDeclaration.enuAccess.enuDim, _
                                    Nothing, "NumRec-1"))

                                ' If an argument had to be read per bar, the call is evaluated per
                                ' bar: as a bare assignment when already inside a loop, otherwise
                                ' in a new bar loop, guarded when it reads earlier bars. If not,
                                ' the assignment is added once, with no loop.
                                If ConvertArgumentsToBarExpression(oInfo, oFuncCall, True) Then
                                    CheckArguments(oInfo, oCode, (oFuncCall), oFuncType, False, False)
                                    If bInForLoop Then
                                        oCode.Add( _
                                            New CStatementAssignment( _
                                            New CExprVariableReference(sVarName), _
                                            oFuncCall))
                                    ElseIf oBarOffsetExpr Is Nothing Then
                                        oCode.Add( _
                                            New CStatementForLoop( _
                                            "Bar", oInfo.sStartRec, oInfo.sEndRec, _
                                            New CStatementAssignment( _
                                            New CExprVariableReference(sVarName), oFuncCall), _
                                            True))
                                    Else
                                        oCode.Add( _
                                            New CStatementForLoop( _
                                            "Bar", oInfo.sStartRec, oInfo.sEndRec, _
                                            New CStatementIf( _
                                                oBarOffsetExpr, _
                                                New CStatementAssignment( _
                                                    New CExprVariableReference(sVarName), oFuncCall), _
                                            Nothing), _
                                            True))
                                    End If
                                Else
                                    CheckArguments(oInfo, oCode, (oFuncCall), oFuncType, False, False)
                                    oCode.Add( _
                                        New CStatementAssignment( _
                                        New CExprVariableReference(sVarName), oFuncCall))
                                End If
                            End If

                            ' The call in the tree is replaced by a reference to its temporary.
                            oExpr = New CExprVariableReference(sVarName)
                            bRet = True

                        Else
                            ' A scalar-returning call (Single when unknown) gets a new unsized
                            ' temporary each time, with no cache lookup. It is still evaluated per
                            ' bar, in a new bar loop unless already inside one.
                            If oFuncType Is Nothing Then
                                oFuncType = GetType(Single)
                            End If
                            sVarName = UniqueName(oInfo, HungarianPrefix(oFuncType) & oFuncCall.FunctionName.ToUpper)

                            oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, oFuncType, DetermineBarOffsetExpr(oInfo, oFuncCall, True)))
                            oInfo.oPreamble.Add( _
                                New CStatementVariableDeclaration( _
                                sVarName, _
                                oFuncType, _
                                CStatementVariableDeclaration.enuAccess.enuDim, _
                                Nothing, Nothing))

                            If bInForLoop Then
                                oCode.Add( _
                                    New CStatementAssignment( _
                                    New CExprVariableReference(sVarName), oFuncCall))
                            Else
                                oCode.Add( _
                                    New CStatementForLoop( _
                                    "Bar", oInfo.sStartRec, oInfo.sEndRec, _
                                    New CStatementAssignment( _
                                    New CExprVariableReference(sVarName), oFuncCall), _
                                    True))
                            End If

                            oExpr = New CExprVariableReference(sVarName)
                            bRet = True
                        End If
                    End If
                End If
            End If
        End If

        ' Statements in oCode without a source line take the line of the expression they came
        ' from.
        oCode.SetUnassignedLineNumbers(nLine)

        Return bRet
    End Function

    Private Shared Sub ProcessDeclarations(ByVal oInfo As CParseInfo, ByRef oStatement As CStatementBase, ByVal colTempVars As SortedList(Of String, TypeDeclInfo))
        Dim nStatement As Integer
        Dim oStatements() As CStatementBase
        Dim oVar As TypeDeclInfo
        Dim oExpr As CExprBase
        Dim oPragma As CStatementPragma
        Dim oDecl As CStatementVariableDeclaration
        Dim sVarName As String

        If TypeOf oStatement Is CStatementVariableDeclaration Then
            oDecl = CType(oStatement, CStatementVariableDeclaration)
            sVarName = oDecl.VariableName

            If oInfo.colVars.ContainsKey(sVarName) Then
                modGlobalTypes.SetStatus(oInfo, oStatement.SourceLineNumber, "Variable '" & sVarName & "' is already declared.")
                Exit Sub
            End If

            ' colTempVars must already hold the name; the SortedList indexer throws otherwise.
            oVar = colTempVars(sVarName)

            ' Constants and initialized variables are registered as determined. An initialized
            ' array also gets a bar loop in oDeclarations that stores the expression
            ' MakeArrayType("NumRec-1") returns into every element.
            If oDecl.IsConstant Then
                oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, oVar.oType, Nothing))
                oInfo.oDeclarations.Add(oDecl)
            Else
                If oDecl.IsBeingInitialized Then
                    oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, oVar.bReassign, False, oVar.oType, Nothing))
                    If oVar.oType.IsArray Then
                        oExpr = oDecl.MakeArrayType("NumRec-1")
                        oInfo.oDeclarations.Add(oDecl)
                        oInfo.oDeclarations.Add( _
                            New CStatementForLoop( _
                                "Bar", oInfo.sStartRec, oInfo.sEndRec, _
                                New CStatementAssignment( _
                                    New CExprArrayIndexer( _
                                        New CExprVariableReference(sVarName), _
                                        New CExprVariableReference("Bar")), _
                                     oExpr) _
                                , True))
                    Else
                        oInfo.oDeclarations.Add(oDecl)
                    End If
                Else
                    ' An uninitialized variable is registered as not yet determined, keeping the
                    ' reassign and never-assigned flags from the scan.
                    oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, False, oVar.bReassign, oVar.bNeverAssigned, oVar.oType, Nothing))
                    If oVar.oType.IsArray Then
                        oExpr = oDecl.MakeArrayType("NumRec-1")
                    End If
                    oInfo.oDeclarations.Add(oDecl)
                End If
            End If

            oStatement = New CStatementEmpty

        ElseIf TypeOf oStatement Is CStatementPragma Then
            oPragma = CType(oStatement, CStatementPragma)
            If oPragma.PragmaType = CStatementPragma.enuPragmaType.enuParam Then
                sVarName = oPragma.Pragma

                If oInfo.colVars.ContainsKey(sVarName) Then
                    modGlobalTypes.SetStatus(oInfo, oStatement.SourceLineNumber, "Variable '" & sVarName & "' is already declared.")
                    Exit Sub
                End If

                oVar = colTempVars(sVarName)
                oVar.bParam = True
                oInfo.colVars.Add(sVarName, oVar)
                If oVar.oType.IsArray Then
                    oExpr = New CExprLiteral("afParam(" & oPragma.ParamIndex & ")")
                    oInfo.oDeclarations.Add(New CStatementVariableDeclaration(sVarName, oVar.oType, CStatementVariableDeclaration.enuAccess.enuDim, Nothing, "NumRec-1"))
                    oInfo.oDeclarations.Add( _
                        New CStatementForLoop("Bar", oInfo.sStartRec, oInfo.sEndRec, _
                            New CStatementAssignment(New CExprArrayIndexer(New CExprVariableReference(sVarName), New CExprVariableReference("Bar")), oExpr), True))
                Else
                    oInfo.oDeclarations.Add(oPragma)
                End If

                oStatement = New CStatementEmpty
            End If
        End If

        '' If the variable is array based, we will need to scan the child statements to 
        '' determine the offset and data needed.

        oStatements = oStatement.TopStatements
        ' Children are visited after the node itself, and so also after its slot has been set to
        ' CStatementEmpty.
        For nStatement = 0 To oStatements.Length - 1
            ProcessDeclarations(oInfo, oStatements(nStatement), colTempVars)
        Next
        oStatement.TopStatements = oStatements

    End Sub

    Private Shared Sub DetermineVariableType(ByVal oInfo As CParseInfo, ByVal aoStatements() As CStatementBase, ByVal oReturnType As Type, ByVal colTempVars As SortedList(Of String, TypeDeclInfo))
        'This function determines if a variable needs to be an array based on its use.
        Dim oVar As TypeDeclInfo
        Dim bContinue As Boolean
        Dim nVar As Integer
        Dim oExpr As CExprBase
        Dim nStatement As Integer
        Dim oStatement As CStatementBase
        Dim oPragma As CStatementPragma
        Dim oDecl As CStatementVariableDeclaration
        Dim sVarName As String

        'Set the variables back to their default values. These might change though.
        'We want to ultimately prove it does not change if we don't know.
        modGlobalTypes.SetDefaultVariables(colTempVars, oReturnType)

        Do
            bContinue = False

            'Clear out the old noone knows yet
            For nVar = 0 To colTempVars.Count - 1
                ' Each entry's flags are cleared at the start of a pass. The entry is copied out,
                ' changed and stored back.
                oVar = colTempVars(colTempVars.Keys(nVar))
                oVar.bDetermined = False
                oVar.bReassign = False
                oVar.bNeverAssigned = True
                colTempVars(colTempVars.Keys(nVar)) = oVar
            Next

            'Set the variables back to their default values. These might change though.
            'We want to ultimately prove it does not change if we don't know.
            modGlobalTypes.SetDefaultVariables(colTempVars, oReturnType)

            'Figure out what the variables DO need to be
            For nStatement = 0 To aoStatements.Length - 1
                oStatement = aoStatements(nStatement)

                If TypeOf oStatement Is CStatementVariableDeclaration Then
                    oDecl = CType(oStatement, CStatementVariableDeclaration)

                    sVarName = oDecl.VariableName
                    ' A declaration starts undetermined, not reassigned and never assigned, with
                    ' its declared type.
                    If colTempVars.ContainsKey(sVarName) = False Then
                        colTempVars.Add(sVarName, New TypeDeclInfo(sVarName, False, False, True, oDecl.VariableType, Nothing))
                        bContinue = True
                    End If

                ElseIf TypeOf oStatement Is CStatementPragma Then
                    oPragma = CType(oStatement, CStatementPragma)

                    If oPragma.PragmaType = CStatementPragma.enuPragmaType.enuParam Then
                        sVarName = oPragma.Pragma
                        If colTempVars.ContainsKey(sVarName) = False Then
                            colTempVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, GetType(Single), Nothing))
                            bContinue = True
                        End If
                    End If

                ElseIf TypeOf oStatement Is CStatementAssignment Then
                    oExpr = CType(oStatement, CStatementAssignment).RightExpression

                    If TypeOf CType(oStatement, CStatementAssignment).LeftExpression Is CExprVariableReference Then
                        sVarName = CType(CType(oStatement, CStatementAssignment).LeftExpression, CExprVariableReference).VariableName
                        If colTempVars.ContainsKey(sVarName) = False Then
                            ' Assigning an undeclared name records an error and abandons the whole
                            ' scan; Baronize then returns no code when it checks the status.
                            SetStatus(oInfo, aoStatements(nStatement).SourceLineNumber, "Use of variable '" & sVarName & "' prior to declaration.")
                            Exit Sub
                        End If

                        oVar = colTempVars(sVarName)
                        oVar.bNeverAssigned = False

                        ' The target is passed as the root argument, so reading itself (x = x + 1)
                        ' does not make the right side undetermined. A second determined
                        ' assignment marks the variable as reassigned, which later makes
                        ' IsDetermined reject expressions that read it.
                        If IsDetermined(oInfo, oExpr, sVarName) Then
                            If oVar.bDetermined Then
                                oVar.bReassign = True
                            End If
                            oVar.bDetermined = True
                        End If

                        ' The working table is handed to oInfo before the type checks, because
                        ' IsArrayExpression looks variables up through oInfo.
                        oInfo.SetVariables(colTempVars)
                        Dim oVar2 = colTempVars(sVarName)

                        ' oVar2 is read after the hand-over, so the check sees the current type;
                        ' oVar, the copy being updated, is what gets stored back below.
                        If Not oVar2.oType.IsArray Then
                            If IsArrayExpression(oInfo, oExpr) OrElse _
                                ContainsBarReference(oExpr) Then
                                bContinue = True
                                oVar.oType = oVar.oType.MakeArrayType
                            End If
                        End If

                        ' Remove then Add stores the updated copy under the same name.
                        colTempVars.Remove(sVarName)
                        colTempVars.Add(sVarName, oVar)
                    End If
                ElseIf TypeOf oStatement Is CStatementForLoop Then
                    ' A For loop counts as an assignment of its loop variable, which must already
                    ' be declared.
                    sVarName = CType(oStatement, CStatementForLoop).LoopVariable
                    If colTempVars.ContainsKey(sVarName) = False Then
                        SetStatus(oInfo, aoStatements(nStatement).SourceLineNumber, "Use of variable '" & sVarName & "' prior to declaration.")
                        Exit Sub
                    End If

                    oVar = colTempVars(sVarName)
                    oVar.bNeverAssigned = False

                    colTempVars.Remove(sVarName)
                    colTempVars.Add(sVarName, oVar)
                End If

                oInfo.SetVariables(colTempVars)
                ' Variables read at a bar offset anywhere in this statement's top expressions are
                ' promoted as well.
                If DetermineVariableTypeByBarOffset( _
                            oInfo, _
                            aoStatements(nStatement).TopExpressions, _
                            aoStatements(nStatement).SourceLineNumber) Then bContinue = True

            Next

            'Loop trying to determine everything and changes are still being made
        Loop While bContinue = True

        ' An empty table is handed back, so the table ProcessDeclarations and AddPreamble fill
        ' starts without this scan's entries.
        oInfo.SetVariables(New SortedList(Of String, TypeDeclInfo)(StringComparer.CurrentCultureIgnoreCase))

    End Sub

    ''' <summary>
    ''' Promotes to an array any variable that is the left side of a bar-offset operator anywhere in
    ''' the given expressions, updating oInfo.colVars. Returns True if something was promoted, so
    ''' the caller runs another pass. A name missing from the table records an error and ends the
    ''' search with False.
    ''' </summary>
    Private Shared Function DetermineVariableTypeByBarOffset( _
                ByVal oInfo As CParseInfo, _
                ByVal aoExpr() As CExprBase, _
                ByVal nSourceLineNumber As Integer _
                ) As Boolean

        Dim oVar As TypeDeclInfo
        Dim bContinue As Boolean
        Dim nExpr As Integer
        Dim sVarName As String
        Dim oBarOffset As CExprOperator

        For nExpr = 0 To aoExpr.Length - 1
            If TypeOf aoExpr(nExpr) Is CExprOperator Then
                oBarOffset = aoExpr(nExpr)
                If oBarOffset.Operand = CExprOperator.enuOperator.enuBarOffset AndAlso _
                    TypeOf oBarOffset.LeftExpression Is CExprVariableReference Then
                    sVarName = CType(oBarOffset.LeftExpression, CExprVariableReference).VariableName
                    If oInfo.colVars.ContainsKey(sVarName) = False Then
                        modGlobalTypes.SetStatus(oInfo, nSourceLineNumber, "Use of variable '" & sVarName & "' prior to declaration.")
                        Exit Function
                    End If

                    oVar = oInfo.colVars(sVarName)

                    If oVar.oType.IsArray = False Then
                        bContinue = True
                        oVar.oType = oVar.oType.MakeArrayType
                        oInfo.colVars.Remove(sVarName)
                        oInfo.colVars.Add(sVarName, oVar)
                    End If
                End If
            End If

            If DetermineVariableTypeByBarOffset(oInfo, aoExpr(nExpr).TopExpressions, nSourceLineNumber) Then bContinue = True
        Next

        Return bContinue
    End Function

    ''' <summary>
    ''' Checks every call among oVBA.Expressions against the resolvers in GetArgTypeEx. Only a call
    ''' to a known function with a rejected argument count records an error, for example IIF with
    ''' two arguments when no resolver delegate claims IIF. The first such error ends the check.
    ''' </summary>
    Private Shared Sub ValidateFunctionCalls(ByVal oInfo As CParseInfo, ByVal oVBA As CStatements)
        Dim oExpr As CExprBase
        Dim oFunc As CExprFunctionCall
        Dim aoArgTypes() As Type
        Dim oReturnType As Type
        Dim bFound As Boolean

        For Each oExpr In oVBA.Expressions
            If TypeOf oExpr Is CExprFunctionCall Then
                oFunc = CType(oExpr, CExprFunctionCall)
                If GetArgTypeEx(oInfo, oFunc, aoArgTypes, oReturnType, bFound) = False Then
                    If bFound Then
                        SetStatus(oInfo, oFunc.SourceLineNumber, "Invalid number of arguments to '" & oFunc.FunctionName & "()'.")
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub

    '====================================================================================
    '============================= Process Expressions ==================================
    '====================================================================================
    Private Shared Function ProcessAssignment(ByVal oInfo As CParseInfo, ByVal oAssignment As CStatementAssignment, ByVal bSelfReferer As Boolean) As CStatementBase
        '' After a decision has been made that the code (Equality) is no
        '' longer true, the remaining equations on the line must be considered to fall false.
        '' In this routine, we build an equation that forces the remaining
        '' equations on the line to be false if the first one is false.
        '' EX: x = (y=5) AND (z=4)
        '' becomes:	X = Permanent and Y=5 and Z=4
        ''			permanent = permanent AND Y=5
        ''			permanent = permanent AND Z=4

        Dim aoExprs() As CExprBase
        ' Returns either the assignment itself, to run inside the main loop, or a new bar loop
        ' that computes it on every bar ahead of that loop. It first records in colVars that the
        ' target has been determined, marking it reassigned the second time. It also merges the
        ' target's stored bar-offset guard with the right side's guard.
        Dim oAssignToBarExpression As CExprBase
        Dim bContinueOnLine As Boolean
        Dim bMustContinue As Boolean
        Dim oType1, oType2 As Type
        Dim oPrependStatement As CStatementBase
        Dim nExpr As Integer
        Dim sVariable As String = ""
        Dim oVar As TypeDeclInfo

        bMustContinue = False
        bContinueOnLine = False

        If TypeOf oAssignment.LeftExpression Is CExprVariableReference Then
            sVariable = CType(oAssignment.LeftExpression, CExprVariableReference).VariableName
            ' The target must already be registered in colVars; the indexer throws otherwise.
            oVar = oInfo.colVars(sVariable)
            If oVar.bDetermined Then oVar.bReassign = True
            oVar.bDetermined = True
            oVar.oBarOffsetExpr = GetVarBarOffset(oVar.oBarOffsetExpr, DetermineBarOffsetExpr(oInfo, oAssignment.RightExpression, True))
            oInfo.colVars.Remove(sVariable)
            oInfo.colVars.Add(sVariable, oVar)
        Else
            sVariable = Nothing
        End If

        ' Evaluating per bar is needed when any of these holds: the right side has any operator;
        ' the target is an array and the right side is not; both sides are plain variables of
        ' different types; the target is scalar and the right side is an array; or the target
        ' reads itself. A plain copy between arrays of the same type, or between scalars, comes
        ' back unchanged.
        bContinueOnLine = IsOperatorExpression(oAssignment.RightExpression)

        If IsArrayExpression(oInfo, oAssignment.LeftExpression) Then
            bContinueOnLine = bContinueOnLine Or Not IsArrayExpression(oInfo, oAssignment.RightExpression)

            If TypeOf oAssignment.LeftExpression Is CExprVariableReference AndAlso _
                TypeOf oAssignment.RightExpression Is CExprVariableReference Then
                oType1 = oInfo.colVars(CType(oAssignment.LeftExpression, CExprVariableReference).VariableName).oType
                oType2 = oInfo.colVars(CType(oAssignment.RightExpression, CExprVariableReference).VariableName).oType

                bContinueOnLine = bContinueOnLine Or oType1 IsNot oType2
            End If
        End If

        If Not IsArrayExpression(oInfo, oAssignment.LeftExpression) And _
                IsArrayExpression(oInfo, oAssignment.RightExpression) Then
            bContinueOnLine = True
        End If

        If bSelfReferer Then
            bContinueOnLine = True
        End If

        If bContinueOnLine Then
            '' Test the RightExpression and Go to the Next Test or Test for Truth
            If Not UsesVariable(oAssignment.RightExpression, sVariable) Then
                aoExprs = oAssignment.RightExpression.TopExpressions
                For nExpr = 0 To aoExprs.Length - 1
                    PullSimpleExpressions(oInfo, oInfo.oParsed, False, aoExprs(nExpr), False)
                Next
                oAssignment.RightExpression.TopExpressions = aoExprs
            End If

            ' The guard is taken before ConvertToBarExpression, which replaces the bar-offset
            ' operators the guard is built from with plain indexing.
            oAssignToBarExpression = DetermineBarOffsetExpr(oInfo, oAssignment.RightExpression, True)
            ConvertToBarExpression(oInfo, (oAssignment), oInfo.oParsed, True, True, True, False)
            If oAssignToBarExpression IsNot Nothing Then
                oPrependStatement = New CStatementIf( _
                        oAssignToBarExpression, _
                        oAssignment, Nothing)
            Else
                oPrependStatement = oAssignment
            End If

            ' For a self-referencing target, the previous bar's element is first copied into the
            ' current one when Bar > 0, so on each bar the right side reads the value carried over
            ' from the bar before.
            If bSelfReferer Then
                oPrependStatement = AddPriorBarAssignment(sVariable, oPrependStatement)
            End If

            Return New CStatementForLoop( _
                    "Bar", oInfo.sStartRec, oInfo.sEndRec, _
                    oPrependStatement, True)

        Else
            Return oAssignment
        End If

    End Function

    ''' <summary>
    ''' Builds the carry-forward header for the main loop body. For each top-level assignment target
    ''' that is a non-parameter array and not the return variable, it adds an assignment of x to x
    ''' at bar offset 1. Names are collected in a case-insensitive SortedList, so each variable gets
    ''' one statement, in name order. With no such variable, oVBA is returned unchanged; otherwise
    ''' the header, a blank line and oVBA nested as one item.
    ''' </summary>
    Private Shared Function AddPriorBarAssignments(ByVal oInfo As CParseInfo, ByVal oVBA As CStatements) As CStatements
        Dim oVBA2 As CStatements
        Dim colVariables As SortedList(Of String, String)
        Dim oAssignment As CStatementAssignment
        Dim oStatement As CStatementBase
        Dim oVar As TypeDeclInfo
        Dim sVarName As String

        oVBA2 = New CStatements

        colVariables = New SortedList(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        For Each oStatement In oVBA.Statements
            If TypeOf oStatement Is CStatementAssignment Then
                oAssignment = CType(oStatement, CStatementAssignment)
                If TypeOf oAssignment.LeftExpression Is CExprVariableReference Then
                    sVarName = CType(oAssignment.LeftExpression, CExprVariableReference).VariableName
                    If StrComp(sVarName, GetReturnVarName(oInfo.oReturnType), CompareMethod.Text) <> 0 Then
                        oVar = oInfo.colVars(sVarName)
                        If oVar.oType.IsArray AndAlso oVar.bParam = False Then
                            colVariables(sVarName) = sVarName
                        End If
                    End If
                End If
            End If
        Next

        For Each sVarName In colVariables.Values
            oStatement = New CStatementAssignment( _
                New CExprVariableReference(sVarName), _
                New CExprOperator( _
                    New CExprVariableReference(sVarName), _
                        CExprOperator.enuOperator.enuBarOffset, _
                        New CExprLiteral("1")))
            oStatement.Comment = "' Assign prior value to the current bar"
            oVBA2.Add(oStatement)
        Next

        If oVBA2.Count > 0 Then
            oVBA2.Add(New CStatementLiteral(""))
            oVBA2.Add(oVBA)
            Return oVBA2
        Else
            Return oVBA
        End If

    End Function

    ''' <summary>
    ''' Returns a two-item list: If bar &gt; 0 Then x(Bar) = x(Bar - 1), followed by the given
    ''' statement. The Bar &gt; 0 test keeps Bar = 0 from reading index -1; the lower-case bar names
    ''' the same variable, since VB is case-insensitive.
    ''' </summary>
    Private Shared Function AddPriorBarAssignment(ByVal sVarName As String, ByVal oStatement As CStatementBase) As CStatements
        Dim oVBA2 As CStatements
        Dim oStatement2 As CStatementBase

        oVBA2 = New CStatements

        oStatement2 = New CStatementIf( _
                   New CExprOperator(New CExprVariableReference("bar"), CExprOperator.enuOperator.enuLarger, New CExprLiteral("0")), _
                    New CStatementAssignment( _
                        New CExprArrayIndexer(New CExprVariableReference(sVarName), New CExprVariableReference("Bar")), _
                        New CExprArrayIndexer(New CExprVariableReference(sVarName), _
                            New CExprOperator(New CExprVariableReference("Bar"), CExprOperator.enuOperator.enuSubstract, New CExprLiteral("1")))), _
                    Nothing)

        oStatement2.Comment = "' Assign prior value to the current bar"

        oVBA2.Add(oStatement2)

        oVBA2.Add(oStatement)

        Return oVBA2
    End Function

    ''' <summary>
    ''' Statement adapter: passes the statement as an expression to the main overload and stores
    ''' back whatever replacement comes out, such as a bar loop.
    ''' </summary>
    Private Shared Function CheckArguments( _
                    ByVal oInfo As CParseInfo, _
                    ByVal oCode As CStatements, _
                    ByRef oStatement As CStatementBase, _
                    ByVal oExpectedType As Type, _
                    ByVal bInForLoop As Boolean, _
                    ByVal bRecurseStatements As Boolean _
                    ) As Boolean
        Dim oExpr As CExprBase = oStatement
        Dim bRet As Boolean = CheckArguments(oInfo, oCode, oExpr, oExpectedType, bInForLoop, bRecurseStatements)
        oStatement = oExpr
        Return bRet
    End Function

    ''' <summary>
    ''' Walks a statement or expression and makes each value match the type its context expects,
    ''' through CheckArgumentsConvert. An assignment's right side is matched to the target's type,
    ''' If conditions to Boolean, a Return to oInfo.oReturnType, and each function argument to the
    ''' parameter type from GetArgType. Helper statements go to oCode. Returns True only when a
    ''' self-referencing assignment outside a loop was rebuilt into oExpr; every other path returns
    ''' False.
    ''' </summary>
    Private Shared Function CheckArguments( _
                ByVal oInfo As CParseInfo, _
                ByVal oCode As CStatements, _
                ByRef oExpr As CExprBase, _
                ByVal oExpectedType As Type, _
                ByVal bInForLoop As Boolean, _
                ByVal bRecurseStatements As Boolean _
                ) As Boolean

        Dim aoTypes() As Type
        Dim aoExprs() As CExprBase
        Dim aoStatements() As CStatementBase
        Dim bGotType, bSelfReferer As Boolean
        Dim oAssign As CStatementAssignment
        Dim oStatements As CStatements
        Dim oExpr2 As CExprBase
        Dim oFuncCall As CExprFunctionCall
        Dim oArgType As Type
        Dim oVar As CExprVariableReference
        Dim nExpr, nStatement As Integer

        If TypeOf oExpr Is CStatementBase Then
            If TypeOf oExpr Is CStatementAssignment Then
                oAssign = CType(oExpr, CStatementAssignment)
                oExpr2 = oAssign.RightExpression

                If TypeOf oAssign.LeftExpression Is CExprVariableReference Then
                    oVar = CType(oAssign.LeftExpression, CExprVariableReference)
                    ' Inside a loop, or when the right side does not read the target, conversions
                    ' go straight to oCode.
                    If bInForLoop Then
                        CheckArguments( _
                            oInfo, oCode, oExpr2, _
                            oInfo.colVars(oVar.VariableName).oType, _
                            bInForLoop, _
                            bRecurseStatements)

                    ElseIf UsesVariable(oExpr2, oVar.VariableName) = False Then
                        'The expression does NOT use the variable and everything executes within the code one line at a time
                        CheckArguments( _
                            oInfo, oCode, oExpr2, _
                            oInfo.colVars(oVar.VariableName).oType, _
                            bInForLoop, _
                            bRecurseStatements)
                    Else
                        ' Here the right side reads the target outside any loop, so conversions
                        ' are collected in a private list. If there are any, they go in front of
                        ' the assignment (after a carry-forward for a self-referencing array), and
                        ' the group becomes the new statement, wrapped in a bar loop unless
                        ' already in one. When the target is an array and the right side is
                        ' array-valued, both sides are indexed by Bar.
                        bSelfReferer = IsPlainSelfReferer(oInfo, oAssign)
                        oStatements = New CStatements
                        CheckArguments( _
                            oInfo, oStatements, oExpr2, _
                            oInfo.colVars(oVar.VariableName).oType, _
                            bInForLoop, _
                            bRecurseStatements)

                        If oStatements.Count > 0 Then
                            If bSelfReferer Then
                                oStatements = AddPriorBarAssignment(oVar.VariableName, oStatements)
                            End If

                            If oInfo.colVars(oVar.VariableName).oType.IsArray AndAlso _
                                IsArrayExpression(oInfo, oExpr2) Then
                                oExpr2 = New CExprArrayIndexer(oExpr2, New CExprVariableReference("Bar"))
                                oAssign.LeftExpression = New CExprArrayIndexer(oVar, New CExprVariableReference("Bar"))
                            End If

                            oAssign.RightExpression = oExpr2
                            oStatements.Add(oAssign)
                            If bInForLoop Then
                                oExpr = oStatements
                            Else
                                oExpr = New CStatementForLoop("Bar", oInfo.sStartRec, oInfo.sEndRec, oStatements, True)
                            End If
                            Return True
                        End If
                    End If

                ElseIf TypeOf oAssign.LeftExpression Is CExprFunctionCall Then
                    ' A call on the left takes its expected type from the return type GetArgType
                    ' reports, which is Object when the function is not resolved.
                    oFuncCall = CType(oAssign.LeftExpression, CExprFunctionCall)
                    bGotType = GetArgType(oInfo, oFuncCall, aoTypes, oArgType)
                    CheckArguments(oInfo, oCode, oExpr2, oArgType, bInForLoop, bRecurseStatements)

                ElseIf TypeOf oAssign.LeftExpression Is CExprVariableReference Then
                    oArgType = oInfo.colVars(CType(oAssign.LeftExpression, CExprVariableReference).VariableName).oType
                    CheckArguments(oInfo, oCode, oExpr2, oArgType, bInForLoop, bRecurseStatements)

                Else
                    ' Any other kind of target accepts a value of any type.
                    CheckArguments(oInfo, oCode, oExpr2, GetType(Object), bInForLoop, bRecurseStatements)

                End If

                oAssign.RightExpression = oExpr2

            ElseIf TypeOf oExpr Is CStatementIf Then
                ' Each condition expression of an If is expected to be Boolean.
                aoExprs = oExpr.TopExpressions
                For nExpr = 0 To aoExprs.Length - 1
                    CheckArguments(oInfo, oCode, aoExprs(nExpr), GetType(Boolean), bInForLoop, bRecurseStatements)
                Next
                oExpr.TopExpressions = aoExprs

            ElseIf TypeOf oExpr Is CStatementCall Then
                ' A call statement's function call is checked with no expected type, so only its
                ' arguments are converted.
                CheckArguments(oInfo, oCode, CType(oExpr, CStatementCall).TopExpressions(0), Nothing, bInForLoop, bRecurseStatements)

            ElseIf TypeOf oExpr Is CStatementReturn Then
                CheckArguments(oInfo, oCode, CType(oExpr, CStatementReturn).ReturnExpression, oInfo.oReturnType, bInForLoop, bRecurseStatements)

            End If

            ' Each child statement gets its own helper list. When that list is not empty, the
            ' child is replaced by a list of the helpers followed by the child, so the helpers run
            ' right before it.
            If bRecurseStatements Then
                aoStatements = CType(oExpr, CStatementBase).TopStatements
                For nStatement = 0 To aoStatements.Length - 1
                    oStatements = New CStatements
                    CheckArguments(oInfo, oStatements, (aoStatements(nStatement)), Nothing, bInForLoop, bRecurseStatements)
                    If oStatements.Count > 0 Then
                        oStatements.Add(aoStatements(nStatement))
                        aoStatements(nStatement) = oStatements
                    End If
                Next
                CType(oExpr, CStatementBase).TopStatements = aoStatements
            End If

        End If

        ' For a function call, each argument is checked against its parameter type from
        ' GetArgType, which types every argument as Object when the function is not resolved.
        If Not TypeOf oExpr Is CStatementBase Then
            If TypeOf oExpr Is CExprFunctionCall Then
                oFuncCall = CType(oExpr, CExprFunctionCall)
                bGotType = GetArgType(oInfo, oFuncCall, aoTypes, oArgType)
                aoExprs = oExpr.TopExpressions
                For nExpr = 0 To aoExprs.Length - 1
                    CheckArguments(oInfo, oCode, aoExprs(nExpr), aoTypes(nExpr), bInForLoop, False)
                Next
                oExpr.TopExpressions = aoExprs
            End If

            ' Last, the expression itself is converted to the expected type, if there is one.
            CheckArgumentsConvert(oInfo, oCode, oExpr, bInForLoop, False, oExpectedType)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Makes one expression fit oExpectedType, and does nothing when no type is expected. An array
    ''' variable used where a scalar is expected just becomes x(Bar). When the expression is an
    ''' operator over arrays, or an array type is expected and the expression's type differs, the
    ''' value is stored in a new temporary of the expected type, made an array if the expression is
    ''' one. oExpr is then replaced by a reference to that temporary.
    ''' </summary>
    Private Shared Sub CheckArgumentsConvert( _
                ByVal oInfo As CParseInfo, _
                ByVal oCode As CStatements, _
                ByRef oExpr As CExprBase, _
                ByVal bInForLoop As Boolean, _
                ByVal bAddIfExpr As Boolean, _
                ByVal oExpectedType As Type _
                )

        Dim oBarOffsetExpr As CExprOperator
        Dim bChange As Boolean
        Dim oExprDest As CExprBase
        Dim sVarName As String
        Dim oVar As TypeDeclInfo
        Dim oExprSource As CExprBase
        Dim oStatement As CStatementBase
        Dim aoArgTypes() As Type
        Dim aoExprs() As CExprBase
        Dim nExpr As Integer
        Dim oExpectedType2 As Type
        Dim oExprType As Type

        bChange = False

        If oExpectedType Is Nothing Then Exit Sub

        ' The expression's type is taken before any hoisting below changes oExpr.
        oExprType = DetermineReturnType(oInfo, oExpr)
        If TypeOf oExpr Is CExprOperator AndAlso IsArrayExpression(oInfo, CType(oExpr, CExprOperator)) Then
            bChange = True
        ElseIf oExpectedType.IsArray Then
            If oExpectedType IsNot oExprType Then
                bChange = True
            End If
        ElseIf oExprType.IsArray AndAlso _
            TypeOf oExpr Is CExprVariableReference AndAlso _
            oExprType.IsArray AndAlso oExpectedType.IsArray = False Then
            oExpr = New CExprArrayIndexer(oExpr, New CExprVariableReference("Bar"))
        End If

        If bChange Then
            ' Calls and operators are reduced first: their calls and call-free parts are hoisted,
            ' then their arguments are checked against the parameter types, or against Object for
            ' operator operands.
            If TypeOf oExpr Is CExprFunctionCall OrElse _
                TypeOf oExpr Is CExprOperator Then

                'We have a scalar being pushed to a simple
                PullFunctionCalls(oInfo, oCode, oExpr, bInForLoop)
                PullSimpleExpressions(oInfo, oCode, False, oExpr, bInForLoop)
                aoExprs = oExpr.TopExpressions
                If TypeOf oExpr Is CExprFunctionCall Then
                    GetArgType(oInfo, CType(oExpr, CExprFunctionCall), aoArgTypes, Nothing)
                    For nExpr = 0 To aoExprs.Length - 1
                        CheckArguments(oInfo, oCode, aoExprs(nExpr), aoArgTypes(nExpr), True, False)
                    Next
                Else
                    For nExpr = 0 To aoExprs.Length - 1
                        CheckArguments(oInfo, oCode, aoExprs(nExpr), GetType(Object), True, False)
                    Next
                End If
                oExpr.TopExpressions = aoExprs
            End If

            ' If hoisting already left a variable of exactly the expected type, no temporary is
            ' needed.
            If TypeOf oExpr Is CExprVariableReference Then
                oVar = oInfo.colVars(CType(oExpr, CExprVariableReference).VariableName)
                If oVar.oType Is oExpectedType Then Exit Sub
            End If

            ' For example, an operator over Close of type Single() where Single is expected makes
            ' the temporary a Single() array, filled as temp(Bar) = expression, and the caller
            ' then reads temp(Bar).
            oExpectedType2 = oExpectedType
            If oExprType.IsArray And oExpectedType2.IsArray = False Then
                oExpectedType2 = oExpectedType2.MakeArrayType
            End If

            If TypeOf oExpr Is CExprFunctionCall Then
                sVarName = UniqueName(oInfo, HungarianPrefix(oExpectedType2) & CType(oExpr, CExprFunctionCall).FunctionName)
            Else
                sVarName = UniqueName(oInfo, HungarianPrefix(oExpectedType2) & "Expr")
            End If

            oBarOffsetExpr = DetermineBarOffsetExpr(oInfo, oExpr, True)

            oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, oExpectedType2, oBarOffsetExpr))

            ' The temporary is always declared with NumRec-1 as upper bound, and is registered in
            ' colVars with the expression's bar-offset guard.
            oInfo.oPreamble.Add(New CStatementVariableDeclaration(sVarName, oExpectedType2, CStatementVariableDeclaration.enuAccess.enuDim, Nothing, "NumRec-1"))

            If oExpectedType2.IsArray Then
                oExprDest = New CExprArrayIndexer(New CExprVariableReference(sVarName), New CExprVariableReference("Bar"))
            Else
                oExprDest = New CExprVariableReference(sVarName)
            End If

            ' An array-valued source is read per bar: an operator is converted to Bar-indexed
            ' form, and anything else gets (Bar) appended.
            If oExprType.IsArray Then
                If TypeOf oExpr Is CExprOperator Then
                    ConvertToBarExpression(oInfo, oExpr, oCode, bInForLoop, True, True, bAddIfExpr)
                    oExprSource = oExpr
                Else
                    oExprSource = New CExprArrayIndexer(oExpr, New CExprVariableReference("Bar"))
                End If
            Else
                oExprSource = oExpr
            End If

            oStatement = New CStatementAssignment(oExprDest, oExprSource)

            If oBarOffsetExpr IsNot Nothing Then
                oStatement = New CStatementIf(oBarOffsetExpr, oStatement, Nothing)
            End If

            ' An assignment headed for oInfo.oParsed gets its own bar loop; in any other list it
            ' is added bare.
            If oCode Is oInfo.oParsed Then
                oCode.Add(New CStatementForLoop("Bar", oInfo.sStartRec, oInfo.sEndRec, oStatement, True))
            Else
                oCode.Add(oStatement)
            End If

            If oExpectedType2.IsArray And Not oExpectedType.IsArray Then
                oExpr = New CExprArrayIndexer(New CExprVariableReference(sVarName), New CExprVariableReference("Bar"))
            Else
                oExpr = New CExprVariableReference(sVarName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works out the type a value expression produces. Variables take their colVars type. Numeric
    ''' literals are Single; other literals are Object unless the optional delIsNETConstant resolver
    ''' supplies a type. Calls use GetArgType, falling back to Object, and other node kinds are
    ''' Single. An operator gets Boolean for boolean math, Single for numeric math, String for
    ''' concatenation, and the left side's element type for a bar offset; it becomes an array when
    ''' any part is array-valued. Close + 1, with Close as Single(), gives Single and then Single().
    ''' </summary>
    Private Shared Function DetermineReturnType(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase) As Type
        Dim bRet As Boolean
        Dim aoTypes() As Type
        Dim oReturnType As System.Type
        Dim oOperator As CExprOperator
        Dim sLiteral As String

        If TypeOf oExpr Is CExprFunctionCall Then
            bRet = GetArgType(oInfo, CType(oExpr, CExprFunctionCall), aoTypes, oReturnType)

        ElseIf TypeOf oExpr Is CExprVariableReference Then
            oReturnType = oInfo.colVars(CType(oExpr, CExprVariableReference).VariableName).oType

        ElseIf TypeOf oExpr Is CExprLiteral Then
            sLiteral = CType(oExpr, CExprLiteral).LiteralData
            If CTokenize.IsNumber(sLiteral) Then
                oReturnType = GetType(Single)
            ElseIf oInfo.delIsNETConstant IsNot Nothing AndAlso oInfo.delIsNETConstant.Invoke(sLiteral, oReturnType) Then
                ' oReturnType set
            Else
                oReturnType = GetType(Object)
            End If

        ElseIf TypeOf oExpr Is CExprOperator Then
            oOperator = CType(oExpr, CExprOperator)
            If oOperator.IsBooleanMath Then
                oReturnType = GetType(Boolean)
            ElseIf oOperator.IsNumericMath Then
                oReturnType = GetType(Single)
            ElseIf oOperator.Operand = CExprOperator.enuOperator.enuConcatenate Then
                oReturnType = GetType(String)
            ElseIf oOperator.Operand = CExprOperator.enuOperator.enuBarOffset Then
                ' A bar offset reads one element, so the element type is taken. The check below
                ' makes the type an array again when the left side is array-valued, because
                ' IsArrayExpression judges a bar offset by its left side.
                oReturnType = DetermineReturnType(oInfo, CType(oExpr, CExprOperator).LeftExpression)
                If oReturnType.IsArray Then oReturnType = oReturnType.GetElementType
            Else
                oReturnType = GetType(Single)
            End If
            If IsArrayExpression(oInfo, oOperator) Then
                oReturnType = oReturnType.MakeArrayType
            End If
        ElseIf TypeOf oExpr Is CExprArrayIndexer Then
            ' An indexer yields the element type of the expression it indexes.
            oReturnType = DetermineReturnType(oInfo, CType(oExpr, CExprArrayIndexer).TopExpressions(0))
            If oReturnType.IsArray Then oReturnType = oReturnType.GetElementType
        Else
            oReturnType = GetType(Single)
        End If

        Return oReturnType
    End Function

    ''' <summary>
    ''' Statement adapter: passes the statement as an expression and stores back the replacement,
    ''' such as an If guard around it.
    ''' </summary>
    Private Shared Sub ConvertToBarExpression(ByVal oInfo As CParseInfo, ByRef oStatement As CStatementBase, ByVal oCode As CStatements, ByVal bInForLoop As Boolean, ByVal bRecurseStatements As Boolean, ByVal bConvertFunc As Boolean, ByVal bAddIfExpr As Boolean)
        Dim oExpr As CExprBase = oStatement
        ConvertToBarExpression(oInfo, oExpr, oCode, bInForLoop, bRecurseStatements, bConvertFunc, bAddIfExpr)
        oStatement = oExpr
    End Sub

    ''' <summary>
    ''' Rewrites array reads so they take the current bar's element, and with bAddIfExpr wraps a
    ''' statement in a guard for its bar offsets. With bConvertFunc, an array variable x becomes
    ''' x(Bar), x at bar offset k becomes x(Bar - k), and an array-returning call gets (Bar)
    ''' appended. Call arguments are matched to parameter types: an array argument for a scalar
    ''' parameter is indexed, and a scalar argument for an array parameter goes into an array
    ''' temporary. Hoisted helpers go to oCode.
    ''' </summary>
    Private Shared Sub ConvertToBarExpression(ByVal oInfo As CParseInfo, ByRef oExpr As CExprBase, ByVal oCode As CStatements, ByVal bInForLoop As Boolean, ByVal bRecurseStatements As Boolean, ByVal bConvertFunc As Boolean, ByVal bAddIfExpr As Boolean)
        Dim aoArgTypes() As Type
        Dim aoExprs() As CExprBase
        Dim aoStatements() As CStatementBase
        Dim nExpr, nStatement As Integer
        Dim oOperator As CExprOperator
        Dim oFunc As CExprFunctionCall
        Dim oReturnType As Type
        Dim oExpr2, oBarOffsetExpr As CExprBase
        Dim oNewStatements As CStatements
        Dim oAssignment As CStatementAssignment

        If oExpr Is Nothing Then Exit Sub

        If bAddIfExpr Then
            ' The guard has to be collected before the rewriting below, which replaces the
            ' bar-offset operators it is built from.
            oBarOffsetExpr = DetermineBarOffsetExpr(oInfo, oExpr, False)
        End If

        ' Close at offset 2 becomes Close(Bar - 2). The left side is first reduced to a temporary
        ' if it is a compound expression, and an array-valued offset is itself converted so it is
        ' read per bar.
        If TypeOf oExpr Is CExprOperator AndAlso CType(oExpr, CExprOperator).Operand = CExprOperator.enuOperator.enuBarOffset Then
            oOperator = oExpr
            oExpr2 = oOperator.LeftExpression
            PullSimpleExpressions(oInfo, oCode, False, oExpr2, bInForLoop)
            ConvertToBarExpression(oInfo, oExpr2, oCode, bInForLoop, False, False, False)
            oOperator.LeftExpression = oExpr2
            Dim oExpr3 = oOperator.RightExpression
            If IsArrayExpression(oInfo, oExpr3) Then
                ConvertToBarExpression(oInfo, oExpr3, oCode, bInForLoop, True, True, False)
            End If
            If bConvertFunc Then
                oExpr = New CExprArrayIndexer( _
                        oOperator.LeftExpression, _
                        New CExprOperator(New CExprVariableReference("Bar"), CExprOperator.enuOperator.enuSubstract, oExpr3))
            End If

        ElseIf TypeOf oExpr Is CExprVariableReference Then
            If oInfo.colVars(CType(oExpr, CExprVariableReference).VariableName).oType.IsArray Then
                If bConvertFunc Then
                    oExpr = New CExprArrayIndexer( _
                            oExpr, New CExprVariableReference("Bar"))
                End If
            End If

        ElseIf TypeOf oExpr Is CExprFunctionCall Then
            oFunc = CType(oExpr, CExprFunctionCall)
            GetArgType(oInfo, oFunc, aoArgTypes, oReturnType)

            aoExprs = oExpr.TopExpressions
            For nExpr = 0 To aoExprs.Length - 1
                If IsArrayExpression(oInfo, aoExprs(nExpr)) And aoArgTypes(nExpr).IsArray = False Then
                    ConvertToBarExpression(oInfo, aoExprs(nExpr), oCode, bInForLoop, False, True, False)
                    ' If the argument still counts as array-valued after conversion, (Bar) is
                    ' appended to it explicitly.
                    If IsArrayExpression(oInfo, aoExprs(nExpr)) And aoArgTypes(nExpr).IsArray = False Then
                        aoExprs(nExpr) = New CExprArrayIndexer(aoExprs(nExpr), New CExprVariableReference("Bar"))
                    End If
                ElseIf IsArrayExpression(oInfo, aoExprs(nExpr)) = False And aoArgTypes(nExpr).IsArray Then
                    PullSimpleExpressions(oInfo, oCode, False, aoExprs(nExpr), bInForLoop)
                    PullFunctionCalls(oInfo, oCode, aoExprs, bInForLoop)
                    CheckArgumentsConvert(oInfo, oCode, aoExprs(nExpr), bInForLoop, True, aoArgTypes(nExpr))
                Else
                    If TypeOf aoExprs(nExpr) IsNot CExprLiteral Then
                        CheckArguments(oInfo, oCode, aoExprs(nExpr), aoArgTypes(nExpr), bInForLoop, False)
                    End If
                End If

            Next
            oExpr.TopExpressions = aoExprs

            ' An array-returning call is itself indexed, so it reads this bar's element of its
            ' result.
            If bConvertFunc AndAlso oReturnType.IsArray Then
                oExpr = New CExprArrayIndexer(oFunc, New CExprVariableReference("Bar"))
            End If

        ElseIf TypeOf oExpr Is CExprArrayIndexer AndAlso _
            CType(oExpr, CExprArrayIndexer).IsBarExpression Then

            ' A Bar-indexed indexer keeps its index; only the parts of the expression being
            ' indexed are converted.
            aoExprs = oExpr.TopExpressions(0).TopExpressions
            For nExpr = 0 To aoExprs.Length - 1
                ConvertToBarExpression( _
                        oInfo, aoExprs(nExpr), oCode, bInForLoop, _
                        bRecurseStatements, Not TypeOf oExpr Is CStatementCall, False)
            Next
            oExpr.TopExpressions(0).TopExpressions = aoExprs
        Else
            aoExprs = oExpr.TopExpressions
            For nExpr = 0 To aoExprs.Length - 1
                ' Children of a CStatementCall are visited with bConvertFunc False, so array reads
                ' directly in it are not indexed. Every other node passes True to its children,
                ' whatever this call received.
                ConvertToBarExpression( _
                        oInfo, aoExprs(nExpr), oCode, bInForLoop, _
                        bRecurseStatements, Not TypeOf oExpr Is CStatementCall, False)
            Next
            oExpr.TopExpressions = aoExprs
        End If


        If TypeOf oExpr Is CStatementBase Then

            If TypeOf oExpr Is CStatementAssignment Then
                oAssignment = CType(oExpr, CStatementAssignment)
                ' An array-valued right side that is still left after conversion is indexed by
                ' Bar.
                If IsArrayExpression(oInfo, oAssignment.RightExpression) Then
                    oAssignment.RightExpression = New CExprArrayIndexer(oAssignment.RightExpression, New CExprVariableReference("Bar"))
                End If
            End If

            If bRecurseStatements Then
                aoStatements = CType(oExpr, CStatementBase).TopStatements
                For nStatement = 0 To aoStatements.Length - 1
                    oNewStatements = New CStatements
                    ' Each child statement collects its own helpers, which are placed right before
                    ' it by replacing the child with a list of the helpers followed by the child.
                    ConvertToBarExpression(oInfo, aoStatements(nStatement), oNewStatements, bInForLoop, bRecurseStatements, True, bAddIfExpr)
                    If oNewStatements.Count > 0 Then
                        oNewStatements.Add(aoStatements(nStatement))
                        aoStatements(nStatement) = oNewStatements
                    End If
                Next
                CType(oExpr, CStatementBase).TopStatements = aoStatements
            End If

            ' A statement list is never wrapped; any other statement with bar offsets becomes If
            ' guard Then statement.
            If oBarOffsetExpr IsNot Nothing AndAlso Not TypeOf oExpr Is CStatements Then
                oExpr = New CStatementIf(oBarOffsetExpr, oExpr, Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prepares a call's arguments for per-bar evaluation. It returns True if any argument had to
    ''' be read per bar, which tells PullFunctionCalls to evaluate the call inside a bar loop. An
    ''' argument is converted when the function is unresolved or when an array-valued argument meets
    ''' a scalar parameter. An argument is replaced by a temporary of the parameter's type when it
    ''' is a variable of another type (unless both are scalars), or when an array parameter gets a
    ''' scalar expression.
    ''' </summary>
    Private Shared Function ConvertArgumentsToBarExpression(ByVal oInfo As CParseInfo, ByVal oFunc As CExprFunctionCall, ByVal bAddIfExpr As Boolean) As Boolean
        Dim bGotType, bContinue As Boolean
        Dim aoTypes() As Type
        Dim nArg As Integer
        Dim aoExprs() As CExprBase
        Dim bChange As Boolean
        Dim oVar As TypeDeclInfo
        Dim sVarName As String

        Dim oFuncType As Type = Nothing
        bChange = False

        bGotType = GetArgType(oInfo, oFunc, aoTypes, oFuncType)

        aoExprs = oFunc.TopExpressions
        For nArg = 0 To oFunc.NumParameters - 1
            bContinue = False

            If bGotType = False OrElse _
                (aoTypes(nArg).IsArray = False AndAlso _
                IsArrayExpression(oInfo, aoExprs(nArg))) Then
                bChange = True
                ConvertToBarExpression(oInfo, aoExprs(nArg), oInfo.oParsed, True, True, True, bAddIfExpr)
            End If

            If TypeOf aoExprs(nArg) Is CExprVariableReference Then
                If aoTypes(nArg) IsNot oInfo.colVars(CType(aoExprs(nArg), CExprVariableReference).VariableName).oType Then
                    If aoTypes(nArg).IsArray = False Then
                        oVar = oInfo.colVars(CType(aoExprs(nArg), CExprVariableReference).VariableName)
                        If oVar.oType.IsArray = False Then
                            ' A scalar variable passed to a scalar parameter of another type is
                            ' left as it is.
                            Continue For
                        End If
                    End If
                    bContinue = True
                End If
            End If

            If bContinue OrElse _
                (aoTypes(nArg).IsArray AndAlso _
                IsArrayExpression(oInfo, aoExprs(nArg)) = False) Then
                sVarName = UniqueName(oInfo, HungarianPrefix(aoTypes(nArg)) & oFunc.FunctionName.ToUpper)
                oInfo.colVars.Add(sVarName, New TypeDeclInfo(sVarName, True, False, False, aoTypes(nArg), DetermineBarOffsetExpr(oInfo, oFunc, True)))

                ' For an array parameter, the temporary has NumRec-1 as upper bound and is filled
                ' per bar in its own loop in oParsed, so each element holds that bar's argument
                ' value. A scalar parameter gets one plain assignment.
                If aoTypes(nArg).IsArray Then
                    oInfo.oPreamble.Add(New CStatementVariableDeclaration(sVarName, aoTypes(nArg), CStatementVariableDeclaration.enuAccess.enuDim, Nothing, "NumRec-1"))
                    oInfo.oParsed.Add( _
                        New CStatementForLoop( _
                            "Bar", oInfo.sStartRec, oInfo.sEndRec, _
                                New CStatementAssignment( _
                                    New CExprArrayIndexer( _
                                        New CExprVariableReference(sVarName), _
                                        New CExprVariableReference("Bar")), aoExprs(nArg)), True))
                Else
                    oInfo.oPreamble.Add(New CStatementVariableDeclaration(sVarName, aoTypes(nArg), CStatementVariableDeclaration.enuAccess.enuDim, Nothing, Nothing))
                    oInfo.oParsed.Add(New CStatementAssignment(New CExprVariableReference(sVarName), aoExprs(nArg)))
                End If
                aoExprs(nArg) = New CExprVariableReference(sVarName)
            End If

        Next
        oFunc.TopExpressions = aoExprs

        Return bChange
    End Function

    ''' <summary>
    ''' Returns the guard that keeps every bar offset in the expression inside the array, or Nothing
    ''' when there is none. The collected tests are cloned and joined left to right with AndAlso.
    ''' Reads of Close at offset 1 and Open at offset k give ((Bar - 1) &gt;= 0) AndAlso ((Bar - k)
    ''' &gt;= 0 AndAlso k &gt;= 0). With bRecurseStatements, statement bodies are searched too.
    ''' </summary>
    Private Shared Function DetermineBarOffsetExpr(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase, ByVal bRecurseStatements As Boolean) As CExprOperator
        Dim aoExprs() As CExprOperator = New CExprOperator() {}
        Dim oExpr2, oTestOperator As CExprOperator
        Dim nExpr As Integer

        DetermineBarOffsetExpr(oInfo, oExpr, bRecurseStatements, aoExprs)

        oExpr2 = Nothing
        For nExpr = 0 To aoExprs.Length - 1
            oTestOperator = aoExprs(nExpr).Clone
            If nExpr = 0 Then
                oExpr2 = oTestOperator
            Else
                oExpr2 = New CExprOperator(oExpr2, CExprOperator.enuOperator.enuANDALSO, oTestOperator)
            End If
        Next

        Return oExpr2
    End Function

    ''' <summary>
    ''' Adds one test to aoIfTest for each bar-offset operator found under oExpr. A non-negative
    ''' numeric literal offset n needs only Bar - n &gt;= 0; any other offset k also needs k &gt;=
    ''' 0. A test equal to one already collected, or whose generated text contains an existing
    ''' test's text or is contained in it, is not added again.
    ''' </summary>
    Private Shared Sub DetermineBarOffsetExpr(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase, ByVal bRecurseStatements As Boolean, ByRef aoIfTest() As CExprOperator)
        Dim bRepeat As Boolean
        Dim nExpr As Integer
        Dim oExpr2 As CExprBase
        Dim oStatement As CExprBase
        Dim oOperator, oTestOperator As CExprOperator

        oTestOperator = Nothing
        bRepeat = True

        If TypeOf oExpr Is CExprOperator Then
            oOperator = oExpr
            If oOperator.Operand = CExprOperator.enuOperator.enuBarOffset Then
                ' An array-valued offset is converted first, so the test reads that offset's value
                ' at the current bar; any helpers this hoists go into oInfo.oParsed.
                If IsArrayExpression(oInfo, oOperator.RightExpression) Then
                    oExpr2 = oOperator.RightExpression
                    ConvertToBarExpression(oInfo, oExpr2, oInfo.oParsed, False, True, True, False)
                Else
                    oExpr2 = oOperator.RightExpression
                End If
                If TypeOf oExpr2 Is CExprLiteral AndAlso IsNumeric(oExpr2.GenerateCode) AndAlso CType(oExpr2.GenerateCode, Single) >= 0 Then
                    oTestOperator = New CExprOperator( _
                        New CExprOperator( _
                                New CExprVariableReference("Bar"), _
                                CExprOperator.enuOperator.enuSubstract, _
                                oExpr2), _
                        CExprOperator.enuOperator.enuLargerOrEqual, _
                        New CExprLiteral("0"))
                Else
                    oTestOperator = New CExprOperator( _
                            New CExprOperator( _
                                New CExprOperator( _
                                    New CExprVariableReference("Bar"), _
                                    CExprOperator.enuOperator.enuSubstract, _
                                    oExpr2), _
                                CExprOperator.enuOperator.enuLargerOrEqual, _
                                New CExprLiteral("0")), _
                        CExprOperator.enuOperator.enuANDALSO, _
                        New CExprOperator(oExpr2, CExprOperator.enuOperator.enuLargerOrEqual, New CExprLiteral("0")))
                End If
            End If
        End If

        If oTestOperator IsNot Nothing Then
            oTestOperator = oTestOperator.Clone

            For nExpr = 0 To aoIfTest.Length - 1
                If aoIfTest(nExpr).CompareTo(oTestOperator) = 0 OrElse _
                    aoIfTest(nExpr).GenerateCode.Contains(oTestOperator.GenerateCode) OrElse _
                    oTestOperator.GenerateCode.Contains(aoIfTest(nExpr).GenerateCode) Then
                    bRepeat = False
                    Exit For
                End If
            Next

            If bRepeat Then
                ' ReDim Preserve grows the array by one slot and keeps the tests already
                ' collected.
                ReDim Preserve aoIfTest(aoIfTest.Length)
                aoIfTest(aoIfTest.Length - 1) = oTestOperator
            End If
        End If

        For Each oExpr2 In oExpr.TopExpressions
            DetermineBarOffsetExpr(oInfo, oExpr2, bRecurseStatements, aoIfTest)
        Next

        If bRecurseStatements AndAlso TypeOf oExpr Is CStatementBase Then
            For Each oStatement In CType(oExpr, CStatementBase).Statements
                DetermineBarOffsetExpr(oInfo, oStatement, bRecurseStatements, aoIfTest)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Turns the script's Return statements into code for the main loop, and does nothing when
    ''' there is no return type. Suppose the body ends in a Return, no other top-level statement or
    ''' direct child of one is a Return, and the returned value is a variable or simple call whose
    ''' type matches oInfo.oReturnType. Then that last Return moves unchanged to oReturnCode.
    ''' Otherwise every Return at any depth stores its value in the return variable and jumps to
    ''' ReturnLabel, and oReturnCode returns the return variable.
    ''' </summary>
    Private Shared Sub ProcessReturn(ByVal oInfo As CParseInfo, ByVal oVBA As CStatements)
        Dim bHasReturn, bDidReturn As Boolean
        Dim oReturnType As Type = Nothing
        Dim oStatement As CStatementBase
        Dim aoStatements() As CStatementBase
        Dim oStatements() As CStatementBase
        Dim oFunc As CExprFunctionCall
        Dim oVariable As CExprVariableReference
        Dim aoArgTypes() As Type

        bDidReturn = False
        bHasReturn = False
        ' Placeholders are removed first, so the last element really is the final statement.
        oVBA.RemoveEmpty()

        If oInfo.oReturnType Is Nothing Then Exit Sub

        oStatements = oVBA.TopStatements
        'It ends in a return
        If oStatements.Length > 0 AndAlso TypeOf oStatements(oStatements.Length - 1) Is CStatementReturn Then

            oStatement = oStatements(oStatements.Length - 1)

            For nStatement As Integer = 0 To oStatements.Length - 2
                If TypeOf oStatements(nStatement) Is CStatementReturn Then
                    bHasReturn = True
                    Exit For
                End If

                aoStatements = oStatements(nStatement).Statements
                For nStatementChild As Integer = 0 To aoStatements.Length - 1
                    If TypeOf aoStatements(nStatementChild) Is CStatementReturn Then
                        bHasReturn = True
                        Exit For
                    End If
                Next
            Next

            If bHasReturn Then
                'It is too complicated if it's got nested "RETURN" statements.

            ElseIf TypeOf (CType(oStatement, CStatementReturn).ReturnExpression) Is CExprFunctionCall Then
                oFunc = CType(CType(oStatement, CStatementReturn).ReturnExpression, CExprFunctionCall)

                If IsSimpleFunction(oInfo, oFunc) Then
                    If GetArgType(oInfo, oFunc, aoArgTypes, oReturnType) AndAlso oReturnType Is oInfo.oReturnType Then
                        bDidReturn = True
                    End If
                End If

            ElseIf TypeOf (CType(oStatement, CStatementReturn).ReturnExpression) Is CExprVariableReference Then
                oVariable = CType(CType(oStatement, CStatementReturn).ReturnExpression, CExprVariableReference)
                oReturnType = oInfo.colVars(oVariable.VariableName).oType
                bDidReturn = True
            End If

            If bDidReturn AndAlso oReturnType Is oInfo.oReturnType Then
                oInfo.oReturnCode.Add(oStatements(oStatements.Length - 1))
                ' The moved Return leaves the loop body, so it runs once, after the main loop.
                oVBA.Remove(oStatements.Length - 1)
                Exit Sub
            End If
        End If

        ProcessReturn(oVBA, oInfo.oReturnType)
        oInfo.oReturnCode.Add( _
            New CStatementReturn(New CExprVariableReference(GetReturnVarName(oInfo.oReturnType))))
    End Sub

    ''' <summary>
    ''' Replaces a Return with a two-statement list: store its value in the return variable, then
    ''' Goto ReturnLabel. Other statements are searched through their children, and the replacements
    ''' are written back through TopStatements.
    ''' </summary>
    Private Shared Sub ProcessReturn(ByRef oStatement As CStatementBase, ByVal oReturnType As Type)
        Dim oStatements() As CStatementBase
        Dim nStatement As Integer

        If TypeOf oStatement Is CStatementReturn Then
            Dim oReturnExpr As CExprBase = CType(oStatement, CStatementReturn).ReturnExpression
            Dim oCode As New CStatements
            oCode.Add(New CStatementAssignment(New CExprVariableReference(GetReturnVarName(oReturnType)), oReturnExpr))
            oCode.Add(New CStatementGoto("ReturnLabel"))
            oStatement = oCode
        Else
            oStatements = oStatement.TopStatements
            For nStatement = 0 To oStatements.Length - 1
                ProcessReturn(oStatements(nStatement), oReturnType)
            Next
            oStatement.TopStatements = oStatements
        End If

    End Sub

    ''' <summary>
    ''' Inserts Bar as the first argument of every call statement whose name begins with _plot in
    ''' any case, shifting the others right, so arguments (Close, 1) become (Bar, Close, 1). A new
    ''' call object replaces the old one and keeps its source line. Other statements are searched
    ''' through their children.
    ''' </summary>
    Private Shared Sub ProcessPlotCalls(ByRef oStatement As CStatementBase)
        Dim oCall As CStatementCall
        Dim oFunc As CExprFunctionCall
        Dim aoExprs() As CExprBase
        Dim oStatements() As CStatementBase
        Dim nStatement As Integer

        If TypeOf oStatement Is CStatementCall Then
            oCall = CType(oStatement, CStatementCall)
            If oCall.FunctionName.StartsWith("_plot", StringComparison.CurrentCultureIgnoreCase) Then
                oFunc = CType(oCall.TopExpressions(0), CExprFunctionCall)
                aoExprs = oFunc.TopExpressions
                ReDim Preserve aoExprs(aoExprs.Length)
                ' The copy runs from the end, so no argument is overwritten before it has moved.
                For nStatement = aoExprs.Length - 1 To 1 Step -1
                    aoExprs(nStatement) = aoExprs(nStatement - 1)
                Next
                aoExprs(0) = New CExprVariableReference("Bar")
                oFunc = New CExprFunctionCall(oFunc.FunctionName, aoExprs)
                oStatement = New CStatementCall(oFunc)
                oStatement.SourceLineNumber = oCall.SourceLineNumber
            End If
        Else
            oStatements = oStatement.TopStatements
            For nStatement = 0 To oStatements.Length - 1
                ProcessPlotCalls(oStatements(nStatement))
            Next
            oStatement.TopStatements = oStatements
        End If

    End Sub

    '====================================================================================
    '==================== Auxillary Support Functions ===================================
    '====================================================================================
    Private Shared Sub AddPreamble(ByVal oInfo As CParseInfo)

        ' Declares the five price series as Single arrays bound to the matching SymbolData arrays,
        ' NumRec from SymbolData.NumRec, and Bar as an Integer; the generated code reads these
        ' names.
        oInfo.oPreamble.Add( _
                New CStatementVariableDeclaration( _
                "Open", _
                GetType(Single()), _
                CStatementVariableDeclaration.enuAccess.enuDim, _
                New CExprLiteral("SymbolData.ArrOpen")))

        oInfo.oPreamble.Add( _
                New CStatementVariableDeclaration( _
                "High", _
                GetType(Single()), _
                CStatementVariableDeclaration.enuAccess.enuDim, _
                New CExprLiteral("SymbolData.ArrHigh")))

        oInfo.oPreamble.Add( _
                New CStatementVariableDeclaration( _
                "Low", _
                GetType(Single()), _
                CStatementVariableDeclaration.enuAccess.enuDim, _
                New CExprLiteral("SymbolData.ArrLow")))

        oInfo.oPreamble.Add( _
                New CStatementVariableDeclaration( _
                "Close", _
                GetType(Single()), _
                CStatementVariableDeclaration.enuAccess.enuDim, _
                New CExprLiteral("SymbolData.ArrClose")))

        oInfo.oPreamble.Add( _
                New CStatementVariableDeclaration( _
                "Volume", _
                GetType(Single()), _
                CStatementVariableDeclaration.enuAccess.enuDim, _
                New CExprLiteral("SymbolData.ArrVolume")))

        oInfo.oPreamble.Add( _
                New CStatementVariableDeclaration( _
                "NumRec", _
                GetType(Integer), _
                CStatementVariableDeclaration.enuAccess.enuDim, _
                New CExprLiteral("SymbolData.NumRec")))

        oInfo.oPreamble.Add( _
                 New CStatementVariableDeclaration( _
                 "Bar", _
                 GetType(Integer), _
                 CStatementVariableDeclaration.enuAccess.enuDim, _
                 Nothing))

        If Not oInfo.oReturnType Is Nothing Then
            ' The return variable is an array with one element per record, NumRec-1 as upper
            ' bound.
            oInfo.oPreamble.Add( _
                    New CStatementVariableDeclaration( _
                    GetReturnVarName(oInfo.oReturnType), _
                    oInfo.oReturnType, _
                    CStatementVariableDeclaration.enuAccess.enuDim, _
                    Nothing, "NumRec-1"))
        End If

        ' These literals open oParsed, so the resize runs before any hoisted code: series arrays
        ' longer than NumRec are cut to NumRec elements with ReDim Preserve, keeping their
        ' existing values.
        oInfo.oParsed.Add(New CStatementLiteral("' In certain cases the arrays are bigger than actual number of records. Resize them so they are correct."))
        oInfo.oParsed.Add(New CStatementLiteral("If NumRec < Close.Length Then"))
        oInfo.oParsed.Add(New CStatementLiteral("    ReDim Preserve Open(NumRec-1)"))
        oInfo.oParsed.Add(New CStatementLiteral("    ReDim Preserve High(NumRec-1)"))
        oInfo.oParsed.Add(New CStatementLiteral("    ReDim Preserve Low(NumRec-1)"))
        oInfo.oParsed.Add(New CStatementLiteral("    ReDim Preserve Close(NumRec-1)"))
        oInfo.oParsed.Add(New CStatementLiteral("    ReDim Preserve Volume(NumRec-1)"))
        oInfo.oParsed.Add(New CStatementLiteral("End If"))
        oInfo.oParsed.Add(New CStatementLiteral(""))

        ' Runs on oInfo.colVars, the table ProcessDeclarations fills next with the user's
        ' variables.
        SetDefaultVariables(oInfo.colVars, oInfo.oReturnType)
    End Sub

    ''' <summary>
    ''' Same check with no exempt variable.
    ''' </summary>
    Private Shared Function IsDetermined(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase) As Boolean
        Return IsDetermined(oInfo, oExpr, Nothing)
    End Function

    ''' <summary>
    ''' True when every variable the expression reads has a settled value. A variable fails if it is
    ''' not in colVars, if it was assigned but not determined, or if it was reassigned; a
    ''' never-assigned variable passes. sRootArgument, compared case-insensitively, is exempt, so an
    ''' assignment may read its own target. Calls, operators and indexers pass when all their parts
    ''' pass; any other node kind fails.
    ''' </summary>
    Private Shared Function IsDetermined(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase, ByVal sRootArgument As String) As Boolean
        'Insures that each variable in the expression is determined
        Dim oVariable As TypeDeclInfo
        Dim sVariable As String
        Dim nExpr As Integer

        If TypeOf oExpr Is CExprLiteral Then
            '' Literal is OK
        ElseIf TypeOf oExpr Is CExprVariableReference Then
            sVariable = CType(oExpr, CExprVariableReference).VariableName
            If oInfo.colVars.ContainsKey(sVariable) = False Then Return False
            oVariable = oInfo.colVars(sVariable)

            If sVariable <> sRootArgument Then
                If Not oVariable.bDetermined And Not oVariable.bNeverAssigned Then Return False
                If oVariable.bReassign Then Return False
            End If

        ElseIf TypeOf oExpr Is CExprFunctionCall OrElse _
            TypeOf oExpr Is CExprOperator OrElse _
            TypeOf oExpr Is CExprArrayIndexer Then
        Else
            Return False
        End If

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If Not IsDetermined(oInfo, oExpr.TopExpressions(nExpr), sRootArgument) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when some statement in oStatement assigns a plain variable that oExpr reads or assigns.
    ''' The statement at index nItem is oExpr's own place, so it is skipped, though its children are
    ''' searched; other positions are searched whole. An assignment's target is checked against
    ''' every assignment, while its right side is checked with the target excluded, so x = x + 1
    ''' does not match itself through the x it reads.
    ''' </summary>
    Private Shared Function AnyCodeAssignments( _
                ByVal oExpr As CExprBase, _
                ByVal sExcludeVar As String, _
                ByVal oStatement As CStatementBase, _
                ByVal nItem As Integer _
                ) As Boolean

        Dim oExpr2 As CExprBase
        Dim aoStatements() As CStatementBase
        Dim aoStatements2() As CStatementBase
        Dim oAssign As CStatementAssignment
        Dim sVar As String
        Dim nTempExpr, nSubStatement, nTempStatement As Integer

        If TypeOf oExpr Is CExprVariableReference Then
            sVar = CType(oExpr, CExprVariableReference).VariableName

            If TypeOf oStatement Is CStatementAssignment AndAlso sVar <> sExcludeVar Then
                oExpr2 = CType(oStatement, CStatementAssignment).LeftExpression
                If TypeOf oExpr2 Is CExprVariableReference Then
                    If StrComp(CType(oExpr2, CExprVariableReference).VariableName, sVar, CompareMethod.Text) = 0 Then
                        Return True
                    End If
                End If
            Else
                'NOrmal searchtype
                aoStatements = oStatement.TopStatements
                For nTempStatement = 0 To aoStatements.Length - 1
                    If nTempStatement <> nItem Then
                        If AnyCodeAssignments(oExpr, sExcludeVar, aoStatements(nTempStatement), -1) Then Return True
                    Else
                        aoStatements2 = aoStatements(nTempStatement).TopStatements
                        For nSubStatement = 0 To aoStatements2.Length - 1
                            If AnyCodeAssignments(oExpr, sExcludeVar, aoStatements2(nSubStatement), -1) Then Return True
                        Next
                    End If
                Next
            End If

        ElseIf TypeOf oExpr Is CStatementAssignment Then
            oAssign = CType(oExpr, CStatementAssignment)
            If TypeOf oAssign.LeftExpression Is CExprVariableReference Then
                sVar = CType(oAssign.LeftExpression, CExprVariableReference).VariableName
                If AnyCodeAssignments(oAssign.LeftExpression, Nothing, oStatement, nItem) Then Return True
                If AnyCodeAssignments(oAssign.RightExpression, sVar, oStatement, nItem) Then Return True
            Else
                If AnyCodeAssignments(oAssign.RightExpression, Nothing, oStatement, nItem) Then Return True
            End If
        Else
            For nTempExpr = 0 To oExpr.TopExpressions.Length - 1
                If AnyCodeAssignments(oExpr.TopExpressions(nTempExpr), sExcludeVar, oStatement, nItem) Then Return True
            Next
            If TypeOf oExpr Is CStatementBase Then
                aoStatements = CType(oExpr, CStatementBase).TopStatements
                For nSubStatement = 0 To aoStatements.Length - 1
                    If AnyCodeAssignments(aoStatements(nSubStatement), Nothing, oStatement, nItem) Then Return True
                Next
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when an assignment to a plain variable appearing in oExpr occurs in oStatement. In a
    ''' statement list the items up to and including nItem are searched, or all of them when nItem
    ''' is -1. Variables in oExpr's own child statements are checked the same way.
    ''' </summary>
    Private Shared Function PriorCodeAssigns(ByVal oExpr As CExprBase, ByVal oStatement As CStatementBase, ByVal nItem As Integer) As Boolean
        'Figures the prior line the statement is on. If the statement is program linear, then we return the prior statement.
        'If the statement is NOT program linear (comes from within an IF or FOR loop) then return the prior statement to
        'the top mose conditional or action loop outside the condition or program linear statement.

        Dim nExpr As Integer
        Dim oExpr2 As CExprBase
        Dim oStatements As CStatements
        Dim aoStatements() As CStatementBase
        Dim nStatement, nTempStatement, nEndItem, nInnerStatement As Integer
        Dim sVar As String

        If TypeOf oExpr Is CExprVariableReference Then
            sVar = CType(oExpr, CExprVariableReference).VariableName
            If TypeOf oStatement Is CStatementAssignment Then
                oExpr2 = CType(oStatement, CStatementAssignment).LeftExpression
                If TypeOf oExpr2 Is CExprVariableReference Then
                    If StrComp(CType(oExpr2, CExprVariableReference).VariableName, sVar, CompareMethod.Text) = 0 Then
                        Return True
                    End If
                End If
            ElseIf TypeOf oStatement Is CStatements Then
                oStatements = CType(oStatement, CStatements)
                If nItem = -1 Then
                    nEndItem = oStatements.Count - 1
                Else
                    nEndItem = nItem
                End If
                For nTempStatement = 0 To nEndItem
                    If PriorCodeAssigns(oExpr, oStatements(nTempStatement), -1) Then Return True
                Next
            Else
                'NOrmal searchtype
                aoStatements = oStatement.TopStatements
                For nInnerStatement = 0 To aoStatements.Length - 1
                    If PriorCodeAssigns(oExpr, aoStatements(nInnerStatement), -1) Then Return True
                Next

            End If
        End If

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If PriorCodeAssigns(oExpr.TopExpressions(nExpr), oStatement, nItem) Then
                Return True
            End If
        Next

        If TypeOf oExpr Is CStatementBase Then
            aoStatements = CType(oExpr, CStatementBase).TopStatements
            For nStatement = 0 To aoStatements.Length - 1
                If PriorCodeAssigns(aoStatements(nStatement), oStatement, nItem) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when no variable appears anywhere in the tree, so 2 * 3 and a call with only literal
    ''' arguments both count as literal; the check looks only at the shape of the tree.
    ''' </summary>
    Private Shared Function IsLiteralExpression(ByVal oExpr As CExprBase) As Boolean
        'Literals are integers and strings. Not variables and not expression. Just literals.
        Dim nExpr As Integer

        If TypeOf oExpr Is CExprVariableReference Then Return False

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If Not IsLiteralExpression(oExpr.TopExpressions(nExpr)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when every argument of the call can be passed as is. Allowed arguments are a literal
    ''' for a non-array parameter, a variable whose type is exactly the parameter type, or a nested
    ''' simple call returning exactly the parameter type. Any operator, indexer or other argument
    ''' kind makes the call not simple, and any expression that is not a call is not simple.
    ''' </summary>
    Private Shared Function IsSimpleFunction(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase) As Boolean
        Dim nExpr As Integer
        Dim oType1, oType2 As Type
        Dim aoTypes1(), aoTypes2() As System.Type
        Dim oVar As CExprVariableReference
        Dim oFunc2 As CExprFunctionCall

        If TypeOf oExpr IsNot CExprFunctionCall Then Return False

        Dim oFunc As CExprFunctionCall = oExpr

        GetArgType(oInfo, oFunc, aoTypes1, oType2)

        For nExpr = 0 To oFunc.TopExpressions.Length - 1
            Select Case True
                Case TypeOf oFunc.TopExpressions(nExpr) Is CExprOperator
                    Return False
                Case TypeOf oFunc.TopExpressions(nExpr) Is CExprArrayIndexer
                    Return False
                Case TypeOf oFunc.TopExpressions(nExpr) Is CExprLiteral
                    If aoTypes1(nExpr).IsArray Then Return False
                Case TypeOf oFunc.TopExpressions(nExpr) Is CExprVariableReference
                    oVar = CType(oFunc.TopExpressions(nExpr), CExprVariableReference)
                    If aoTypes1(nExpr) IsNot oInfo.colVars(oVar.VariableName).oType Then Return False
                Case TypeOf oFunc.TopExpressions(nExpr) Is CExprFunctionCall
                    oFunc2 = CType(oFunc.TopExpressions(nExpr), CExprFunctionCall)
                    If Not IsSimpleFunction(oInfo, oFunc2) Then Return False
                    GetArgType(oInfo, oFunc2, aoTypes2, oType1)
                    If aoTypes1(nExpr) IsNot oType1 Then
                        Return False
                    End If
                Case Else
                    Return False

            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when no function call appears anywhere in the tree; literals, variables, operators and
    ''' indexers all count as simple.
    ''' </summary>
    Private Shared Function IsSimpleExpression(ByVal oExpr As CExprBase) As Boolean
        Dim nExpr As Integer

        If TypeOf oExpr Is CExprFunctionCall Then Return False

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If Not IsSimpleExpression(oExpr.TopExpressions(nExpr)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when any operator node, bar offsets included, appears anywhere in the tree.
    ''' </summary>
    Private Shared Function IsOperatorExpression(ByVal oExpr As CExprBase) As Boolean
        Dim nExpr As Integer

        If TypeOf oExpr Is CExprOperator Then Return True

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If IsOperatorExpression(oExpr.TopExpressions(nExpr)) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' True when the expression yields one value per record: an array variable, a call whose
    ''' resolved return type is an array, or any node with such a part. A bar offset is judged by
    ''' its left side alone, and an indexer is never array-valued because it already picks one
    ''' element. A call returning a scalar still counts when one of its arguments is array-valued.
    ''' An unknown variable name throws from the table indexer.
    ''' </summary>
    Private Shared Function IsArrayExpression(ByVal oInfo As CParseInfo, ByVal oExpr As CExprBase) As Boolean
        Dim nExpr As Integer
        Dim aoTypes() As Type
        Dim oFunc As CExprFunctionCall
        Dim oReturnType As Type
        Dim sVar As String

        If TypeOf oExpr Is CExprVariableReference Then
            sVar = CType(oExpr, CExprVariableReference).VariableName
            If oInfo.colVars(sVar).oType.IsArray Then Return True

        ElseIf TypeOf oExpr Is CExprOperator AndAlso CType(oExpr, CExprOperator).Operand = CExprOperator.enuOperator.enuBarOffset Then
            Return IsArrayExpression(oInfo, CType(oExpr, CExprOperator).LeftExpression)

        ElseIf TypeOf oExpr Is CExprArrayIndexer Then
            Return False

        ElseIf TypeOf oExpr Is CExprFunctionCall Then
            oFunc = CType(oExpr, CExprFunctionCall)
            GetArgType(oInfo, oFunc, aoTypes, oReturnType)
            If oReturnType IsNot Nothing AndAlso oReturnType.IsArray = True Then
                Return True
            End If

        End If

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If IsArrayExpression(oInfo, oExpr.TopExpressions(nExpr)) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' True when the target is a non-parameter array variable and its own right side reads it
    ''' directly; reads through a bar offset or an indexer do not count. x = x + 1 is a
    ''' self-referer, while x at offset 1 plus 1 assigned to x is not.
    ''' </summary>
    Private Shared Function IsPlainSelfReferer(ByVal oInfo As CParseInfo, ByVal oAssignment As CStatementAssignment) As Boolean
        Dim sVarName As String
        Dim oVar As TypeDeclInfo

        If TypeOf oAssignment.LeftExpression Is CExprVariableReference Then
            sVarName = CType(oAssignment.LeftExpression, CExprVariableReference).VariableName
            oVar = oInfo.colVars(sVarName)
            If oVar.oType.IsArray AndAlso oVar.bParam = False Then
                Return IsPlainSelfReferer(oAssignment.RightExpression, sVarName)
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Descends through the tree but stops at bar offsets and indexers, which give False for their
    ''' whole subtree; a missing or empty name never matches.
    ''' </summary>
    Private Shared Function IsPlainSelfReferer(ByVal oExpr As CExprBase, ByVal sVarName As String) As Boolean
        Dim nExpr As Integer

        If sVarName Is Nothing OrElse sVarName.Length = 0 Then Return False

        If TypeOf oExpr Is CExprVariableReference Then
            Return StrComp(CType(oExpr, CExprVariableReference).VariableName, sVarName, CompareMethod.Text) = 0

        ElseIf TypeOf oExpr Is CExprOperator AndAlso CType(oExpr, CExprOperator).Operand = CExprOperator.enuOperator.enuBarOffset Then
            Return False

        ElseIf TypeOf oExpr Is CExprArrayIndexer Then
            Return False
        End If

        For nExpr = 0 To oExpr.TopExpressions.Length - 1
            If IsPlainSelfReferer(oExpr.TopExpressions(nExpr), sVarName) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' True when a Return appears at any depth of nested statements.
    ''' </summary>
    Private Shared Function IsReturnStatement(ByVal oStatement As CStatementBase) As Boolean
        Dim nStatement As Integer

        If TypeOf oStatement Is CStatementReturn Then
            Return True
        End If

        For nStatement = 0 To oStatement.TopStatements.Length - 1
            If IsReturnStatement(oStatement.TopStatements(nStatement)) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' For an assignment to x, true when x is read before that assignment. It searches the earlier
    ''' items of oStatement (those before nItem, or all of them when nItem is -1) and oStatement's
    ''' own expressions, where a direct variable child named x matches and other children are
    ''' searched deeper. A compound test statement is checked through each of its child statements.
    ''' In [y = x + 1, x = Close] with nItem 1, the result is True because the first item reads x.
    ''' </summary>
    Private Shared Function PriorCodeUse(ByVal oTestExpr As CExprBase, ByVal oStatement As CExprBase, ByVal nItem As Integer) As Boolean
        Dim aoStatements() As CStatementBase
        Dim aoExprs() As CExprBase
        Dim nStatement, nTempStatement, nTempExpr, nInnerStatement As Integer
        Dim oAssignExpr As CStatementAssignment
        Dim sVar As String

        If TypeOf oTestExpr Is CStatementAssignment Then
            oAssignExpr = CType(oTestExpr, CStatementAssignment)
            If TypeOf oAssignExpr.LeftExpression Is CExprVariableReference Then
                sVar = CType(oAssignExpr.LeftExpression, CExprVariableReference).VariableName

                If TypeOf oStatement Is CStatementBase Then
                    aoStatements = CType(oStatement, CStatementBase).TopStatements
                    If nItem = -1 Then
                        nStatement = aoStatements.Length - 1
                    Else
                        nStatement = nItem - 1
                    End If
                    For nTempStatement = 0 To nStatement
                        If PriorCodeUse(oTestExpr, aoStatements(nTempStatement), -1) Then
                            Return True
                        End If
                    Next
                End If

                aoExprs = oStatement.TopExpressions
                For nTempExpr = 0 To aoExprs.Length - 1
                    If TypeOf aoExprs(nTempExpr) Is CExprVariableReference Then
                        If StrComp(CType(aoExprs(nTempExpr), CExprVariableReference).VariableName, sVar, CompareMethod.Text) = 0 Then
                            Return True 'Variable Assignment Statement
                        End If
                    Else
                        If PriorCodeUse(oTestExpr, aoExprs(nTempExpr), -1) Then
                            Return True 'Function call arguments
                        End If
                    End If
                Next

            End If
        End If

        If TypeOf oTestExpr Is CStatementBase Then
            'NOrmal searchtype
            aoStatements = CType(oTestExpr, CStatementBase).TopStatements
            For nInnerStatement = 0 To aoStatements.Length - 1
                If PriorCodeUse(aoStatements(nInnerStatement), oStatement, nItem) Then
                    Return True 'In child statement
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when the named variable appears anywhere in the expression or statement tree, child
    ''' statements included. The = comparison is case-insensitive under Option Compare Text, and a
    ''' missing or empty name never matches.
    ''' </summary>
    Private Shared Function UsesVariable(ByVal oExpr As CExprBase, ByVal sVariable As String) As Boolean
        Dim nSubExpr, nStatement As Integer
        Dim aoStatements() As CStatementBase

        If sVariable Is Nothing OrElse sVariable.Length = 0 Then Return False

        If TypeOf oExpr Is CExprVariableReference Then
            Return CType(oExpr, CExprVariableReference).VariableName = sVariable
        End If

        For nSubExpr = 0 To oExpr.TopExpressions.Length - 1
            If UsesVariable(oExpr.TopExpressions(nSubExpr), sVariable) Then Return True
        Next

        If TypeOf oExpr Is CStatementBase Then
            aoStatements = CType(oExpr, CStatementBase).TopStatements
            For nStatement = 0 To aoStatements.Length - 1
                If UsesVariable(aoStatements(nStatement), sVariable) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same result as GetArgTypeEx, for callers that do not need to know whether the function was
    ''' found.
    ''' </summary>
    Private Shared Function GetArgType(ByVal oInfo As CParseInfo, ByVal oFunc As CExprFunctionCall, ByRef aoArgTypes() As Type, ByRef oReturnType As Type) As Boolean
        Return GetArgTypeEx(oInfo, oFunc, aoArgTypes, oReturnType, Nothing)
    End Function

    ''' <summary>
    ''' Resolves a call's parameter and return types. It tries, in order, the native resolver
    ''' delegate, the script resolver delegate, the built-in IIF rule, and finally a fallback that
    ''' types everything as Object. The first source that reports the method found decides the
    ''' result, and bFoundMethod tells whether any did. It returns False on the fallback path and
    ''' when a source rejects the call, as IIF does for an argument count other than three.
    ''' </summary>
    Private Shared Function GetArgTypeEx(ByVal oInfo As CParseInfo, ByVal oFunc As CExprFunctionCall, ByRef aoArgTypes() As Type, ByRef oReturnType As Type, ByRef bFoundMethod As Boolean) As Boolean
        Dim bRet As Boolean
        Dim oLeft, oRight As Type
        Dim nArg As Integer

        bFoundMethod = False
        If oInfo.delNativeArgType IsNot Nothing Then
            ' Before the native resolver runs, arguments whose generated text starts with a double
            ' quote are typed String; the others start as Nothing.
            ReDim aoArgTypes(oFunc.NumParameters - 1)
            For nArg = 0 To oFunc.NumParameters - 1
                If oFunc.TopExpressions(nArg).GenerateCode.StartsWith("""") Then
                    aoArgTypes(nArg) = GetType(String)
                End If
            Next
            bRet = oInfo.delNativeArgType.Invoke(oInfo.sVBAPath, oFunc.FunctionName, oFunc.NumParameters, oInfo.bLinkToCustom, aoArgTypes, oReturnType, bFoundMethod)
            If bFoundMethod Then Return bRet
        End If

        If oInfo.delVBAArgType IsNot Nothing Then
            bRet = oInfo.delVBAArgType.Invoke(oInfo.sVBAPath, oFunc.FunctionName, oFunc.NumParameters, oInfo.bLinkToCustom, aoArgTypes, oReturnType, bFoundMethod)
            If bFoundMethod Then Return bRet
        End If

        If StrComp(oFunc.FunctionName, "IIF", CompareMethod.Text) = 0 Then
            bFoundMethod = True
            If oFunc.NumParameters <> 3 Then Return False
            ReDim aoArgTypes(2)
            aoArgTypes(0) = GetType(Boolean)

            oLeft = DetermineReturnType(oInfo, oFunc.TopExpressions(1))
            oRight = DetermineReturnType(oInfo, oFunc.TopExpressions(2))

            ' Equal branch types are used as they are. An array and its own element type resolve
            ' to the scalar type, so IIF(c, Close, 0), with Close as Single() and 0 as Single, is
            ' typed Single. Any other pair falls back to Object.
            If oLeft Is oRight Then
                aoArgTypes(1) = oLeft
                aoArgTypes(2) = oLeft
                oReturnType = oLeft
            ElseIf oLeft.IsArray AndAlso Not oRight.IsArray AndAlso oLeft.GetElementType Is oRight Then
                aoArgTypes(1) = oRight
                aoArgTypes(2) = oRight
                oReturnType = oRight
            ElseIf oRight.IsArray AndAlso Not oLeft.IsArray AndAlso oRight.GetElementType Is oLeft Then
                aoArgTypes(1) = oLeft
                aoArgTypes(2) = oLeft
                oReturnType = oLeft
            Else
                aoArgTypes(1) = GetType(Object)
                aoArgTypes(2) = GetType(Object)
                oReturnType = GetType(Object)
            End If
            Return True
        End If

        ReDim aoArgTypes(oFunc.NumParameters - 1)
        For nArg = 0 To oFunc.NumParameters - 1
            aoArgTypes(nArg) = GetType(Object)
        Next
        oReturnType = GetType(Object)
        Return False
    End Function

    ''' <summary>
    ''' Combines two guards: a missing one yields the other, equal ones (CompareTo = 0) yield the
    ''' first, and different ones are joined with AndAlso.
    ''' </summary>
    Private Shared Function GetVarBarOffset(ByVal oBarOffset1 As CExprOperator, ByVal oBaroffset2 As CExprOperator) As CExprOperator
        If oBarOffset1 Is Nothing Then Return oBaroffset2
        If oBaroffset2 Is Nothing Then Return oBarOffset1

        If oBarOffset1.CompareTo(oBaroffset2) = 0 Then
            Return oBarOffset1
        End If

        Return New CExprOperator( _
                        oBarOffset1, _
                        CExprOperator.enuOperator.enuANDALSO, _
                        oBaroffset2)
    End Function

    ''' <summary>
    ''' Returns the base name plus the first free numeric suffix, starting one above colVars.Count -
    ''' 12 (never below 0). With 20 entries and base Expr it tries Expr_9, then Expr_10 and so on,
    ''' until a name not yet in colVars turns up. A base that IsName rejects has its dots replaced
    ''' by underscores, and if it is still rejected, afExpr is used. The name is not reserved here;
    ''' callers add it to colVars right after.
    ''' </summary>
    Private Shared Function UniqueName(ByVal oInfo As CParseInfo, ByVal sBaseName As String) As String
        Dim nVar As Integer
        Dim sVar As String

        nVar = oInfo.colVars.Count - 12

        If nVar < 0 Then nVar = 0
        If CTokenize.IsName(sBaseName, False) = False Then
            sBaseName = Replace(sBaseName, ".", "_")
            If CTokenize.IsName(sBaseName, False) = False Then
                sBaseName = "afExpr"
            End If
        End If
        Do
            nVar += 1
            sVar = sBaseName & "_" & nVar.ToString
        Loop While oInfo.colVars.ContainsKey(sVar)

        Return sVar
    End Function

    ''' <summary>
    ''' Lists each variable on its own line as its name, Determined or Undetermined, then Array or
    ''' Non-Array, in the table's key order.
    ''' </summary>
    Private Shared Function DumpVars(ByVal colVars As SortedList(Of String, TypeDeclInfo)) As String
        Dim nVar As Integer
        Dim oVar As TypeDeclInfo
        Dim sText As String = ""

        For nVar = 0 To colVars.Count - 1
            oVar = colVars(colVars.Keys(nVar))
            sText &= oVar.sVarName & " " & CStr(IIf(oVar.bDetermined, "Determined", "Undetermined")) & " " & _
                    CStr(IIf(oVar.oType.IsArray, "Array", "Non-Array")) & vbNewLine
        Next

        Return sText
    End Function

End Class
