Imports ZenveLor

Public Class CParser
    ''' <summary>
    ''' The generated procedure body refers to this identifier in its PushPlotFlag call, so the name
    ''' has to resolve inside the emitted procedure whenever bPlot is set.
    ''' </summary>
    Public Const PLOTPARAM As String = "_bPlotFlag"

    ''' <summary>
    ''' Parse a (bit of a) script. The script starts at line sStartRec and ends at line sEndRec.
    ''' Will create a VB.Net module declaration with sModuleName.
    ''' Will return code of a function having code in sProcDeclaration.
    ''' oAssignment is, if not nothing, the to-assign parameter, i.e. myFunc = 3.
    ''' sParamID is the ID of the parameter (x,y) so you can generate a typed wrapper around function to help on the client side
    ''' </summary>
    Public Shared Function Parse(ByVal sModuleName As String, ByVal sScriptPath As String, ByVal sScript As String, ByVal sStartRec As String, ByVal sEndRec As String, _
                                            ByVal bLinkToCustom As Boolean, ByVal sProcDeclaration As String, ByVal sProcName As String, ByVal sParamID As String, ByVal sPlotFlags As String, _
                                            ByVal bCreateWrapper As Boolean, _
                                            ByVal oReturnType As Type, ByVal bPlot As Boolean, ByVal oStatus As CParseStatus, ByRef colLineNumbers As SortedList(Of Integer, Integer), _
                                            ByVal delTranslate As DelegateTranslateFunctionName, ByVal delNativeArgType As DelegateGetArgType, ByVal delVBAArgType As DelegateGetArgType, ByVal delIsNETConstant As DelegateIsNETConstant, ByVal delIsNETKeyword As DelegateIsKeyWord, ByVal delIsOmniLanguageKeyword As DelegateIsKeyWord) As String
     ' Passed to the exception filter and appended to the logged stack trace.
     Dim nativeException As String = String.Empty

     Try
        Dim sTokenized As String = ""

        ' Delegates to the full overload with bAddLineNumbers False; the tokenized listing that
        ' comes back through sTokenized is discarded.
        Return Parse(sModuleName, sScriptPath, sScript, sStartRec, sEndRec, _
                     bLinkToCustom, sProcDeclaration, sProcName, sParamID, sPlotFlags, bCreateWrapper, oReturnType, bPlot, oStatus, False, colLineNumbers, _
                     delTranslate, delNativeArgType, delVBAArgType, delIsNETConstant, delIsNETKeyword, delIsOmniLanguageKeyword, sTokenized)

     Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, _
                                                                 nativeException)
        ' Only exceptions for which FilterNativeException returns True reach this handler; all
        ' others propagate to the caller.
        LogError(ex, Err.Number, Err.Description, _
                 ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nativeException, _
                 False)

     End Try

     ' Reached only after a logged exception, and oStatus is not changed here, so callers must
     ' treat a Nothing result as a failure in its own right.
     Return Nothing
    End Function

    Public Shared Function Parse(ByVal sModuleName As String, ByVal sScriptPath As String, ByVal sScript As String, ByVal sStartRec As String, ByVal sEndRec As String, _
                                            ByVal bLinkToCustom As Boolean, ByVal sProcDeclaration As String, ByVal sProcName As String, ByVal sParamID As String, ByVal sPlotFlags As String, _
                                            ByVal bCreateWrapper As Boolean, _
                                            ByVal oReturnType As Type, ByVal bPlot As Boolean, ByVal oStatus As CParseStatus, ByVal bAddLineNumbers As Boolean, _
                                            ByRef colLineNumbers As SortedList(Of Integer, Integer), _
                                            ByVal delTranslate As DelegateTranslateFunctionName, ByVal delNativeArgType As DelegateGetArgType, ByVal delVBAArgType As DelegateGetArgType, ByVal delIsNETConstant As DelegateIsNETConstant, ByVal delIsNETKeyword As DelegateIsKeyWord, ByVal delIsOmniLanguageKeyword As DelegateIsKeyWord, ByRef sTokenized As String) As String
     Dim nativeException As String = String.Empty

     Try
        ' CParseInfo bundles the line range, return type, script path, status object and lookup
        ' delegates, so the tokenizer and baronizer share one context; its oStatus is the same
        ' object the caller reads afterwards.
        Dim oInfo As New CParseInfo(sStartRec, sEndRec, oReturnType, sScriptPath, bLinkToCustom, oStatus, _
                                    delTranslate, delNativeArgType, delVBAArgType, _
                                    delIsNETConstant, delIsNETKeyword, delIsOmniLanguageKeyword)

        Return ParseInternal(oInfo, sModuleName, sScript, sProcDeclaration, sProcName, sParamID, sPlotFlags, bCreateWrapper, bAddLineNumbers, bPlot, colLineNumbers, sTokenized)

     Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, _
                                                                 nativeException)
        LogError(ex, Err.Number, Err.Description, _
                 ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nativeException, _
                 False)

     End Try

     Return Nothing
    End Function
    
    Private Shared Function ParseInternal(ByVal oInfo As CParseInfo, ByVal sModuleName As String, ByVal sScript As String, ByVal sProcDeclaration As String, ByVal sProcName As String, _
                                           ByVal sParamID As String, _
                                            ByVal sPlotFlags As String, _
                                            ByVal bCreateWrapper As Boolean, ByVal bAddLineNumbers As Boolean, _
                                            ByVal bPlot As Boolean, _
                                            ByRef colLineNumbers As SortedList(Of Integer, Integer), ByRef sTokenized As String) As String
        ' Starts empty; each GenerateCode call below replaces it with one entry per generated
        ' line.
        Dim anMainLineNumbers(-1) As Integer
        Dim sMainLines As String = ""
        ' sFooter is assigned only when tokenizing succeeds; on failure it is still Nothing, and
        ' the later append leaves just a blank line and End Module.
        Dim sFooter As String
        Dim sHeader As String = ""
        Dim sTransWrapper As String = ""

        ' Both ByRef outputs are reset first, so they are defined even when tokenizing fails.
        sTokenized = ""
        colLineNumbers = New SortedList(Of Integer, Integer)

        ' Every line placed in the header counts toward nHeader in CreateLineNumbers, so none of
        ' these lines maps to a script line.
        sHeader = "'#NATIVE                 ' This is native .Net code, and will not be parsed" + vbNewLine + _
         "Option Compare Text      ' String comparison is case-insensitive." + vbNewLine + _
         vbNewLine + _
         "Public Module " + sModuleName + vbNewLine

        ' Tokenize reports problems through oInfo.oStatus, and that flag is checked before
        ' anything is generated from the tree.
        Dim oVBA As CStatements = CTokenize.Tokenize(sScript, oInfo)

        If oInfo.oStatus.bOK Then
            ' The tokenized listing is generated at indent 1 from the tree before conversion;
            ' anMainLineNumbers is reused, and the body generation below overwrites it.
            sTokenized = oVBA.GenerateCode(1, anMainLineNumbers)

            If bAddLineNumbers Then sTokenized = ShowLineNumbers(sTokenized, anMainLineNumbers)

            ' MakeWrapper reads the tokenized tree before Baronize runs; its text goes into the
            ' header, so its lines never receive source numbers.
            If bCreateWrapper Then
                sTransWrapper = MakeWrapper(oVBA, sProcDeclaration, sProcName, sParamID, oInfo.oReturnType, sPlotFlags)
                sHeader = sHeader + sTransWrapper + vbNewLine
            End If

            ' Create .Net code from VBA code
            Dim oBVBA As CStatements

            ' Only this converted tree is emitted as the procedure body; the tokenized tree serves
            ' only for the listing and the wrapper.
            oBVBA = CBaronizer.Baronize(oInfo, oVBA, True)

            If bPlot Then
                ' With plotting, the declaration, PushPlotFlag, a blank line and Try all sit in
                ' the header, and the body goes one level deeper, at indent 3, inside the Try.
                sHeader += CStatementBase.GetIndentation(1) + sProcDeclaration + vbNewLine
                sHeader += CStatementBase.GetIndentation(2) & "PushPlotFlag(" & PLOTPARAM & ")" & vbNewLine & vbNewLine
                sHeader += CStatementBase.GetIndentation(2) & "Try " & vbNewLine

                sMainLines = oBVBA.GenerateCode(3, anMainLineNumbers)

                ' The leading vbNewLine adds a blank line, so four lines follow the body: blank,
                ' Finally, PopPlotFlag and End Try. PopPlotFlag therefore runs even when the body
                ' throws.
                sMainLines += vbNewLine + CStatementBase.GetIndentation(2) & "Finally " & vbNewLine
                sMainLines += CStatementBase.GetIndentation(3) & "PopPlotFlag() " & vbNewLine
                sMainLines += CStatementBase.GetIndentation(2) & "End Try" & vbNewLine

                ' These four -1 entries match the four appended lines, which keeps
                ' anMainLineNumbers one-to-one with the lines of sMainLines for CreateLineNumbers.
                anMainLineNumbers = CExprBase.CombineLineNumbers(anMainLineNumbers, New Integer() {-1, -1, -1, -1})
            Else
                sHeader += CStatementBase.GetIndentation(1) + sProcDeclaration + vbNewLine
                sMainLines = oBVBA.GenerateCode(2, anMainLineNumbers)
            End If

            ' End Sub or End Function is chosen by whether a return type was given, so it has to
            ' agree with the keyword used in sProcDeclaration.
            sFooter = CStatementBase.GetIndentation(1) + CStr(IIf(oInfo.oReturnType Is Nothing, "End Sub", "End Function")) + vbNewLine
        End If

        sFooter += vbNewLine + "End Module" + vbNewLine

        sMainLines = sMainLines

        If oInfo.oStatus.bOK Then
            ' ShowLineNumbers adds a comment to each line without adding or removing lines, so the
            ' map built next still lines up.
            If bAddLineNumbers Then sMainLines = ShowLineNumbers(sMainLines, anMainLineNumbers)

            ' Lines are numbered across the whole returned text: header and footer lines map to
            ' -1, and body lines map to their script lines.
            CreateLineNumbers(colLineNumbers, anMainLineNumbers, sHeader, sMainLines, sFooter)
        Else
            ' On failure only a newline is appended to the message; colLineNumbers stays empty and
            ' the result contains no procedure.
            oInfo.oStatus.sErrorMsg = oInfo.oStatus.sErrorMsg + vbNewLine
        End If

        Return sHeader + sMainLines + sFooter
    End Function

    Private Shared Function MakeWrapper(ByVal oVBA As CStatements, _
                                          ByVal sProcDeclaration As String, _
                                          ByVal sProcName As String, _
                                          ByVal sParamID As String, _
                                          ByVal oReturnType As Type, _
                                          ByVal sPlotFlag As String) As String
        Dim sWrapper As String
        Dim asParam() As String, asParamInfo() As String, asLines() As String
        Dim sDescription As String, sShortName As String
        Dim sDims As String = ""
        Dim sInits As String = ""
        Dim sParams As String = ""
        Dim sLines As String = ""
        Dim nParam As Integer, nLine As Integer

        ' The parameter names, their extra info, the plot line names, the description and the
        ' short name all come from the statement tree.
        GetPoundInfo(oVBA, asParam, asParamInfo, asLines, sDescription, sShortName)

        If sPlotFlag.Length > 0 Then
            ' The plot flag text is removed from the declaration, so the typed wrapper's signature
            ' omits it.
            sProcDeclaration = sProcDeclaration.Replace(sPlotFlag, "")
        End If

        ' Builds the typed parameter list; for example, names a and b give "ByVal a As Single,
        ' ByVal b As Single".
        For nParam = 0 To asParam.Length - 1
            sParams = sParams + "ByVal " + asParam(nParam) + " As Single"
            If nParam < asParam.Length - 1 Then
                sParams = sParams + ", "
            End If
        Next

        sWrapper = New String(" "c, 4) & "' Typed wrapper which takes the individual parameters, instead of an array of parameters. So it can be called from within VBA code." + vbCrLf

        If sParamID.Length > 0 Then
            ' The sParamID text in the declaration is replaced case-insensitively by the typed
            ' list; with an empty sParamID the declaration is copied unchanged.
            sWrapper = sWrapper + vbTab + Replace(sProcDeclaration, sParamID, sParams, , , vbTextCompare) + vbNewLine
        Else
            sWrapper = sWrapper + vbTab + sProcDeclaration + vbNewLine
        End If

        ' Does it return a value? Or is this a void function?
        If oReturnType IsNot Nothing Then
            sWrapper = sWrapper + New String(" "c, 8) & "Return " & sProcName & "(New Single() {" & String.Join(", ", asParam) & "}, False)" & vbNewLine + New String(" "c, 4) & "End Function" + vbNewLine
        Else
            sWrapper = sWrapper + New String(" "c, 8) & "Call " & sProcName & "(New Single() {" & String.Join(", ", asParam) & "}, False)" & vbNewLine + New String(" "c, 4) & "End Sub" + vbNewLine
        End If


        ' The following code is used to initialize OT from our module

        For nParam = 0 To asParam.Length - 1
            ' Writes one PARAM call per parameter with its zero-based index; the asParamInfo text
            ' is appended verbatim after the quoted name, inside the call's parentheses.
            sInits = sInits + New String(" "c, 8) & "oPlottable.PARAM(" & CStr(nParam) & ", """ & asParam(nParam) & """" & CStr(IIf(asParamInfo Is Nothing, "", asParamInfo(nParam))) & ")" & vbNewLine
        Next

        ' InitLineNames receives the count followed by each collected name as code text; with no
        ' plot calls, a single default "Main Line" is registered.
        sLines = New String(" "c, 8) & "oPlottable.InitLineNames("
        If asLines.Length > 0 Then
            sLines = sLines + CStr(asLines.Length)
            For nLine = 0 To asLines.Length - 1
                sLines = sLines + ", " + asLines(nLine)
            Next
        Else
            sLines = sLines & "1, ""Main Line"""
        End If

        sLines = sLines & ")" & vbNewLine

        If sDescription.Length > 0 Then
            sDims = New String(" "c, 8) & "oPlottable.Description(" & sDescription & ")" & vbNewLine
        End If

        If sShortName.Length > 0 Then
            sDims = sDims & New String(" "c, 8) & "oPlottable.ShortName(" & sShortName & ")" & vbNewLine
        End If

        ' A blank line separates the optional calls from SetNumParameters.
        If sDims.Length > 0 Then sDims = vbNewLine + sDims

        ' The init Sub shares sProcName but takes an IVBAPlottable, which makes it an overload; it
        ' registers line names, then each parameter, then the count, then the optional description
        ' and short name.
        sWrapper = sWrapper & vbNewLine + New String(" "c, 4) & "' Initialization back to OT: parameter information, lines, etc" & vbNewLine + New String(" "c, 4) & "Public Sub " + sProcName + "(ByVal oPlottable As IVBAPlottable)" + vbNewLine + sLines + sInits + New String(" "c, 8) + "oPlottable.SetNumParameters(" & CStr(asParam.Length) & ")" + vbNewLine + sDims + New String(" "c, 4) + "End Sub" + vbNewLine

        Return sWrapper
    End Function

    ''' <summary>
    ''' Scans oVBA.Statements in order, and every output is rebuilt from empty on each call.
    ''' </summary>
    Private Shared Sub GetPoundInfo(ByVal oVBA As CStatements, ByRef asParam As String(), ByRef asParamInfo() As String, ByRef asLines As String(), ByRef sDescription As String, ByRef sShortName As String)
        Dim oStatement As CStatementBase()
        Dim i As Integer, n As Integer
        Dim bFound As Boolean
        Dim sName As String

        asParam = New String(-1) {}
        asParamInfo = New String(-1) {}
        asLines = New String(-1) {}
        sDescription = ""
        sShortName = ""

        oStatement = oVBA.Statements

        For i = 0 To oStatement.Length - 1
            If TypeOf oStatement(i) Is CStatementPragma Then
                Dim oPragma As CStatementPragma = CType(oStatement(i), CStatementPragma)

                Select Case oPragma.PragmaType
                    Case CStatementPragma.enuPragmaType.enuParam
                        ' asParam and asParamInfo grow together, so index n in both arrays refers
                        ' to the same parameter.
                        ReDim Preserve asParam(asParam.Length)
                        ReDim Preserve asParamInfo(asParamInfo.Length)
                        asParam(asParam.Length - 1) = oPragma.Pragma
                        asParamInfo(asParamInfo.Length - 1) = oPragma.ParamInfo
                    Case CStatementPragma.enuPragmaType.enuDescription
                        sDescription = oPragma.Pragma
                    Case CStatementPragma.enuPragmaType.enuShortName
                        sShortName = oPragma.Pragma
                    Case CStatementPragma.enuPragmaType.enuOther
                End Select
            ElseIf TypeOf oStatement(i) Is CStatementCall Then
                Dim oCall As CStatementCall = CType(oStatement(i), CStatementCall)

                ' The match is case-insensitive: any call starting with plot or _plot counts as a
                ' plotted line, except plotlabel and _plotlabel.
                If oCall.FunctionName.ToLower().StartsWith("plot") OrElse _
                   oCall.FunctionName.ToLower().StartsWith("_plot") Then
                    If Not oCall.FunctionName.ToLower().StartsWith("plotlabel") AndAlso _
                        Not oCall.FunctionName.ToLower().StartsWith("_plotlabel") Then
                        If oCall.NumParameters >= 1 Then
                            ' The line name is the generated code text of the first argument's
                            ' first top expression.
                            sName = oCall.TopExpressions(0).TopExpressions(0).GenerateCode()
                        Else
                            sName = "Line " + asLines.Length.ToString()
                        End If

                        ' Any doubles ? 
                        bFound = True
                        For n = 0 To asLines.Length - 1
                            If StrComp(asLines(n), sName, vbTextCompare) = 0 Then bFound = False
                        Next

                        If bFound Then
                            ReDim Preserve asLines(asLines.Length)
                            asLines(asLines.Length - 1) = sName
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps every zero-based line index of the returned text to a script line number.
    ''' </summary>
    Private Shared Sub CreateLineNumbers( _
                                         colLineNumbers As SortedList(Of Integer, Integer), _
                                         anLineNumbers As Integer(), _
                                         sHeader As String, sCode As String, sFooter As String)

        Dim nHeader As Integer = CParser.NumLines(sHeader, False)
        Dim nCode As Integer = CParser.NumLines(sCode, False)
        ' Only the footer counts the empty line after its final newline, because the footer ends
        ' the whole text.
        Dim nFooter As Integer = CParser.NumLines(sFooter, True)
        Dim i As Integer
        Dim nLastNum As Integer

        For i = 0 To nHeader + nCode + nFooter - 1
            ' Body lines are those after the header that still have an entry in anLineNumbers;
            ' every other line, footer included, maps to -1.
            If i >= nHeader AndAlso i - nHeader < anLineNumbers.Length Then
                If anLineNumbers(i - nHeader) >= 0 Then
                    nLastNum = anLineNumbers(i - nHeader)
                    colLineNumbers.Add(i, nLastNum)
                Else
                    ' A negative entry inherits the last valid number plus one, so {3, -1, -1}
                    ' yields 3, 4, 4; before any valid number nLastNum is 0, which yields 1.
                    colLineNumbers.Add(i, nLastNum + 1)
                End If
            Else
                colLineNumbers.Add(i, -1)
            End If
        Next
    End Sub

    Private Shared Function ShowLineNumbers(ByVal sOutput As String, ByVal anSourceLineNumbers As Integer()) As String
        Dim sCode As String
        Dim sLineNumber As String
        Dim asLines As String()
        Dim i As Integer

        asLines = CParser.SplitIntoLines(sOutput, False)

        For i = 0 To asLines.Length - 1
            If i < anSourceLineNumbers.Length Then
                If anSourceLineNumbers(i) >= 0 Then
                    sLineNumber = anSourceLineNumbers(i).ToString()
                Else
                    sLineNumber = ""
                End If
            Else
                sLineNumber = "?"
            End If

            If sLineNumber.Length > 0 Then
                ' Every line, the last included, ends with vbNewLine in the result; with no lines,
                ' sCode is never assigned and Nothing is returned.
                sCode = sCode + asLines(i) & " ' Line " & sLineNumber & vbNewLine
            Else
                sCode = sCode + asLines(i) + vbNewLine
            End If
        Next

        Return sCode
    End Function

    ''' <summary>
    ''' Take a piece of code and split it into lines. NOTE: does not copy crlf at the end.
    ''' </summary>
    Public Shared Function SplitIntoLines(ByVal sCode As String, ByVal bTrim As Boolean) As String()
            Dim nativeException As String = String.Empty

            Try

        Dim anLineNumbers() As Integer

        ' Uses offset 0, and the numbers array is thrown away.
        Return SplitIntoLines(sCode, 0, bTrim, anLineNumbers)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, _
                                                                    nativeException)
            LogError(ex, Err.Number, Err.Description, _
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nativeException, _
                     False)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Take a piece of code and split it into lines. NOTE: does not copy crlf at the end.
    ''' On output, anLineNumbers (resized if necessary) will contain nLineOffset for the first line, then incrementally.
    ''' </summary>
    Public Shared Function SplitIntoLines(ByVal sCode As String, ByVal nLineOffset As Integer, ByVal bTrimEnd As Boolean, ByRef anLineNumbers As Integer()) As String()
            Dim nativeException As String = String.Empty

            Try

        Dim asLines As String()
        Dim nLines As Integer
        Dim oSR As IO.StringReader
        Dim i As Integer

        ' Counting without the trailing empty line means a final CrLf adds no empty element, so
        ' "a" & vbCrLf & "b" & vbCrLf gives two lines and an empty string gives zero.
        nLines = CParser.NumLines(sCode, False)
        oSR = New IO.StringReader(sCode)

        ReDim asLines(nLines - 1)
        ' anLineNumbers is replaced by a new array sized to the line count, not resized with its
        ' old contents.
        ReDim anLineNumbers(nLines - 1)

        For i = 0 To nLines - 1
            asLines(i) = oSR.ReadLine()

            If bTrimEnd Then asLines(i) = asLines(i).TrimEnd

            ' With nLineOffset 10, the entries run 10, 11, 12 and so on.
            anLineNumbers(i) = nLineOffset + i
        Next

        oSR.Close()

        Return asLines

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, _
                                                                        nativeException)
                LogError(ex, Err.Number, Err.Description, _
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nativeException, _
                         False)

            End Try

            Return Nothing

    End Function

    ''' <summary>
    ''' Returns the number of lines in strings that are terminated by CrLf
    ''' </summary>
    ''' <param name="sCode"></param>
    ''' <param name="bCountLastEmptyLine"></param>
    ''' <returns></returns>
    ''' <remarks>bCountLastEmptyLine makes a difference only if sCode is terminated by a crlf; in this case, if bCountLastEmptyLine is True, the last empty line will be counted.</remarks>
    Public Shared Function NumLines(ByVal sCode As String, ByVal bCountLastEmptyLine As Boolean) As Integer
            Dim nativeException As String = String.Empty

            Try
        Dim sString As String
        Dim oSR As IO.StringReader
        Dim nCount As Integer

        ' Appending a single quote turns a trailing empty line into one that ReadLine returns: "a"
        ' & vbCrLf counts 1 without the flag and 2 with it, while "a" counts 1 either way.
        oSR = New IO.StringReader(sCode + CStr(IIf(bCountLastEmptyLine, "'", "")))
        Do
            sString = oSR.ReadLine()
            If sString Is Nothing Then
                oSR.Close()
                Return nCount
            End If
            nCount = nCount + 1
        Loop

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, _
                                                                        nativeException)
                LogError(ex, Err.Number, Err.Description, _
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nativeException, _
                         False)

            End Try

            ' After a logged exception, Nothing converts to 0 for this Integer result.
            Return Nothing
    End Function

    ''' <summary>
    ''' Callback shape for the native and VBA argument-type lookups; the types and the found flag
    ''' come back through the ByRef arguments.
    ''' </summary>
    Delegate Function DelegateGetArgType(ByVal sVBAPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, _
                                         ByVal bLinkToCustom As Boolean, ByRef aoTypes() As Type, ByRef oReturnType As Type, ByRef bFoundMethod As Boolean) As Boolean
    ''' <summary>
    ''' Callback shape supplied as delTranslate.
    ''' </summary>
    Delegate Function DelegateTranslateFunctionName(ByVal sName As String, ByVal bLong As Boolean) As String
    ''' <summary>
    ''' Callback shape supplied as delIsNETConstant, with a type returned through the ByRef oType.
    ''' </summary>
    Delegate Function DelegateIsNETConstant(ByVal sToken As String, ByRef oType As Type) As Boolean
    ''' <summary>
    ''' One shape shared by the .NET keyword test and the language keyword test.
    ''' </summary>
    Delegate Function DelegateIsKeyWord(ByVal sToken As String) As Boolean
End Class
