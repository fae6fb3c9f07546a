Option Compare Text

Imports System.Runtime.InteropServices

''' <summary>
''' Turns script source into a CStatements tree in stages: join "_" continuations, classify each
''' line and split ":" separators, check block structure, parentheses and quotes, then tokenize
''' the lines and their expressions. Errors go to oInfo.oStatus through SetStatus, with the line
''' number they belong to.
''' </summary>
Public Class CTokenize

  Private Enum enuTokenType
    enuNumeric
    enuVariable
    enuFunction
    enuOperator
    enuStringLiteral
  End Enum

  ''' <summary>
  ''' One RPN entry. nNumArguments is meaningful only for function tokens and is filled in when
  ''' the call's ")" is reached.
  ''' </summary>
  Private Structure TypeRPN

    Public sToken As String
    Public nType As enuTokenType
    Public nNumArguments As Integer

    Public Sub New(ByVal sToken As String, ByVal nType As enuTokenType)
      Me.New(sToken, nType, 0)
    End Sub

    Public Sub New(ByVal sToken As String, ByVal nType As enuTokenType, ByVal nNumArguments As Integer)
      Me.sToken = sToken
      Me.nType = nType
      Me.nNumArguments = nNumArguments
    End Sub

  End Structure

  ''' <summary>
  ''' Line kinds assigned by DetermineVBStatements. Continue, GoTo, With, SynchLock, Using, Try,
  ''' Catch, Finally, End Try, On and Resume are recognized only so ValidateStructure can reject
  ''' them.
  ''' </summary>
  Private Enum enuVBStatements
    enuUnknown
    enuDeclaration
    enuIfThenSingleLine
    enuIfThen
    enuIfElse
    enuIfElseIf
    enuEndIf
    enuSelect
    enuCase
    enuCaseElse
    enuExitSelect
    enuSelectEndSelect
    enuFor
    enuForEach
    enuExitFor
    enuNext
    enuWhile
    enuExitWhile
    enuEndWhile
    enuDoWhile
    enuDoUntil
    enuExitDo
    enuLoop
    enuDo
    enuLoopWhile
    enuLoopUntil
    enuComment
    enuEmptyLine
    enuReturn
    enuCallStatement
    enuAssignment
    enuPragma
    enuContinue
    enuGoto
    enuWith
    enuSynchLock
    enuUsing
    enuTry
    enuCatch
    enuFinally
    enuEndTry
    enuResume
    enuOnError
  End Enum

  '----------------------------------------------------------------------------------------------------
  'Purpose:	Main procedure to be called.  Tokenize Visual Basic code.
  '           Function will tokenize general Visual Basic code and return a CStatements object. It will
  '           also test for many syntax errors in Visual Basic code. It does not check for syntax
  '           in general,but enough to correct and identify errors in Visual Basic code of a script or
  '           function.  For any syntax error, function will return an empty CStatements object and
  '           update the status through parameter oInfo.
  '----------------------------------------------------------------------------------------------------
  Friend Shared Function Tokenize(ByVal sCode As String, ByVal oInfo As CParseInfo) As CStatements
    ' Entry point. Seeds the variable list, tokenizes, then rewrites function names and "Bar[n]"
    ' in the result. Errors found before tokenizing return an empty CStatements; in every case
    ' oInfo.oStatus carries the error and its line.
    Dim oVBA As CStatements
    ' Keys ignore case, so "myVar" and "MYVAR" are the same variable and redeclaring one in a
    ' different case is reported as a duplicate.
    Dim colVars As New SortedList(Of String, TypeDeclInfo)(StringComparer.CurrentCultureIgnoreCase)  'Case insensitive comparer

    ' Names added by SetDefaultVariables must be in place before tokenizing so IsVariable and
    ' the duplicate check see them.
    SetDefaultVariables(colVars, oInfo.oReturnType)

    oVBA = Tokenize(sCode, 0, colVars, oInfo)

    ' Both passes run once, on the finished result of this top-level call only.
    FixFunctionNames(oVBA, oInfo.delTranslate)
    FixBarDereference(oVBA)

    Return oVBA

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Tokenize part of code. Used by "Tokenize" and whenever we need to divide a code in smaller
  '           units, like parsing code in a for-next block.
  '----------------------------------------------------------------------------------------------------
  Private Shared Function Tokenize(ByVal sCode As String, ByVal nLineOffset As Integer, ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatements
    ' Also called for the parts of a single-line If, with the If's line number passed as
    ' nLineOffset.
    Dim anLineNumbers() As Integer
    Dim anStatements() As enuVBStatements = Nothing
    Dim asLines() As String

    ' The status is reset on entry, including on the nested calls made for single-line If parts.
    oInfo.oStatus.bOK = True
    oInfo.oStatus.nLineNumber = -1
    oInfo.oStatus.sErrorMsg = Nothing

    'First take care of '_' line continuations
    asLines = CParser.SplitIntoLines(sCode, nLineOffset, True, anLineNumbers)

    Dim nLine, nNumLines As Integer
    nNumLines = asLines.Length
    ' Runs from the last line upward so a chain of continued lines collapses into the first.
    ' When line n takes line n + 1, that line has already absorbed n + 2. Absorbed lines are
    ' left as empty strings rather than removed, which keeps asLines and anLineNumbers aligned.
    For nLine = nNumLines - 1 To 0 Step -1

      ' An underscore after an unquoted apostrophe belongs to the comment and does not continue
      ' the line.
      If asLines(nLine).EndsWith("_") AndAlso Not CommentWithinLine(asLines(nLine)) Then
        'must be space before '_'
        If asLines(nLine).EndsWith(" _") OrElse asLines(nLine).EndsWith(vbTab & "_") Then
          ' Only the underscore is cut. The space or tab before it stays and separates the
          ' joined text. On the last line the underscore is simply dropped.
          asLines(nLine) = asLines(nLine).Substring(0, asLines(nLine).Length - 1)
          If nLine + 1 <= nNumLines - 1 Then
            asLines(nLine) &= asLines(nLine + 1)
            asLines(nLine + 1) = ""
          End If
        Else
          'Space or tab is required before '_' character!
          SetStatus(oInfo, anLineNumbers(nLine), "Space or tab is required before '_' character!")
          Return New CStatements
        End If
      End If

    Next nLine

    ' asLines and anLineNumbers are ByRef and grow here when ":" separators are split.
    anStatements = DetermineVBStatements(asLines, anLineNumbers, oInfo)

    'Parse VBA statements in structures, looking for syntax errors
    If Not ValidCode(anStatements, asLines, anLineNumbers, oInfo) Then
      ' Structure, parentheses and quotes are checked over the whole range before any
      ' tokenizing. The first failure ends the call with an empty CStatements.
      Return New CStatements
    End If

    'Now that we have a good syntax, tokenize
    Dim nParamIndex As Integer
    Return TokenizeLines(asLines, anStatements, anLineNumbers, 0, asLines.Length - 1, colVars, nParamIndex, oInfo)

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Identify what type of VBA statement is in each line.  Report if any error found.
  '----------------------------------------------------------------------------------------------------
  Private Shared Function DetermineVBStatements(ByRef asLines() As String, ByRef anLineNumbers() As Integer, ByVal oInfo As CParseInfo) As enuVBStatements()
    ' Assigns one statement kind per line and may split lines on ":", so asLines, anLineNumbers
    ' and the returned array can come back longer than they went in. Option Compare Text makes
    ' every comparison here ignore case, so "end if" and "PARAM" match the cases below.
    Dim nIndex, i As Integer
    Dim sComment As String = ""
    Dim asWords() As String
    Dim anStatements(asLines.Length - 1) As enuVBStatements
    Dim nIfAssignment As Integer
    Dim sLine As String

    nIndex = 0
    ' The length is re-read on every pass because ProcessLineSeparator inserts lines after
    ' nIndex. The loop stops at the first error SetStatus records.
    While nIndex < asLines.Length AndAlso oInfo.oStatus.bOK
      asWords = GetWords(asLines(nIndex), sComment)
      If asWords.Length > 0 Then
        sLine = asWords(0)

        Select Case sLine
          Case "Dim", "Const"
            anStatements(nIndex) = enuVBStatements.enuDeclaration
          Case "Call"
            anStatements(nIndex) = enuVBStatements.enuCallStatement
          Case "Return"
            anStatements(nIndex) = enuVBStatements.enuReturn
          Case "If"
            If IsIfSingleLine(asWords) Then
              anStatements(nIndex) = enuVBStatements.enuIfThenSingleLine
            Else
              anStatements(nIndex) = enuVBStatements.enuIfThen
            End If
          Case "Else"
            anStatements(nIndex) = enuVBStatements.enuIfElse
            If asWords.Length >= 2 Then
              If asWords(1) = "If" Then
                anStatements(nIndex) = enuVBStatements.enuIfElseIf
              ElseIf asWords(1) <> ":" AndAlso asWords(1) <> "_" Then
                'Format single line if statement  eg. "Else X=1:Y=1" to "Else : X=1:Y=1"
                ReDim Preserve asWords(asWords.Length)
                ' "Else X = 1" gets a ":" inserted after "Else" and becomes "Else : X = 1". The
                ' separator split then moves the statement onto its own entry, and this line
                ' stays a bare Else. "Else If" and "Else :" are left alone.
                For i = asWords.Length - 1 To 2 Step -1
                  asWords(i) = asWords(i - 1)
                Next i
                asWords(1) = ":"
                asLines(nIndex) = String.Join(" ", asWords)
              End If
            End If
          Case "ElseIf"
            anStatements(nIndex) = enuVBStatements.enuIfElseIf
          Case "End"
            If asWords.Length >= 2 Then
              Select Case asWords(1)
                Case "If"
                  anStatements(nIndex) = enuVBStatements.enuEndIf
                Case "While"
                  anStatements(nIndex) = enuVBStatements.enuEndWhile
                Case "Select"
                  anStatements(nIndex) = enuVBStatements.enuSelectEndSelect
                Case "Try"
                  anStatements(nIndex) = enuVBStatements.enuEndTry
                Case Else
                  SetStatus(oInfo, anLineNumbers(nIndex), "'End' statement not valid ('" & asWords(1) & "').")
              End Select
            Else
              SetStatus(oInfo, anLineNumbers(nIndex), "'End' must be followed by 'If', 'While' or 'Select'.")
            End If
          Case "For"
            If asWords.Length >= 2 AndAlso asWords(1) = "Each" Then  'valid samples: "For Each...", "For Each>< ..." or "For Each>vnBars_I[1]<(...)"
              anStatements(nIndex) = enuVBStatements.enuForEach
            Else
              anStatements(nIndex) = enuVBStatements.enuFor
            End If
          Case "Next"
            anStatements(nIndex) = enuVBStatements.enuNext
          Case "Do"
            If asWords.Length >= 2 AndAlso asWords(1) = "While" Then
              anStatements(nIndex) = enuVBStatements.enuDoWhile
            ElseIf asWords.Length >= 2 AndAlso asWords(1) = "Until" Then
              anStatements(nIndex) = enuVBStatements.enuDoUntil
            Else
              anStatements(nIndex) = enuVBStatements.enuDo
            End If
          Case "Loop"
            If asWords.Length >= 2 AndAlso asWords(1) = "While" Then
              anStatements(nIndex) = enuVBStatements.enuLoopWhile
            ElseIf asWords.Length >= 2 AndAlso asWords(1) = "Until" Then
              anStatements(nIndex) = enuVBStatements.enuLoopUntil
            Else
              anStatements(nIndex) = enuVBStatements.enuLoop
            End If
          Case "While"
            anStatements(nIndex) = enuVBStatements.enuWhile
          Case "Select"
            anStatements(nIndex) = enuVBStatements.enuSelect
          Case "Case"
            If asWords.Length >= 2 AndAlso asWords(1) = "Else" Then
              anStatements(nIndex) = enuVBStatements.enuCaseElse
            Else
              anStatements(nIndex) = enuVBStatements.enuCase
            End If
          Case "Exit"
            If asWords.Length >= 2 Then
              Select Case asWords(1)
                Case "Do"
                  anStatements(nIndex) = enuVBStatements.enuExitDo
                Case "For"
                  anStatements(nIndex) = enuVBStatements.enuExitFor
                Case "While"
                  anStatements(nIndex) = enuVBStatements.enuExitWhile
                Case "Select"
                  anStatements(nIndex) = enuVBStatements.enuExitSelect
                Case Else
                  SetStatus(oInfo, anLineNumbers(nIndex), "'Exit' statement not valid ('" & asWords(1) & "').")
              End Select
            Else
              SetStatus(oInfo, anLineNumbers(nIndex), "'Exit' must be followed by 'Do', 'While', 'For' or 'Select'.")
            End If
          Case "#"
            If asWords.Length >= 2 Then
              Select Case asWords(1)
                ' This list must stay in step with the cases in TokenizePragma. A name accepted
                ' here but missing there is reported as an invalid directive later.
                Case "Indicator", "System", "Stop", "NamedFormula", "Float", "Boolean", _
                   "Filter", "ColorCharts", "TradePlans", "TechnicalFormula", "Measurement", _
                   "OmniPilot", _
                   "PARAM", "Description", "ShortName"
                  anStatements(nIndex) = enuVBStatements.enuPragma
                Case Else
                  SetStatus(oInfo, anLineNumbers(nIndex), "Invalid '#' directive ('#" & asWords(1) & "')!")
              End Select
            Else
              SetStatus(oInfo, anLineNumbers(nIndex), "Invalid '#' directive!")
            End If
          Case "Continue"
            anStatements(nIndex) = enuVBStatements.enuContinue
          Case "GoTo"
            anStatements(nIndex) = enuVBStatements.enuGoto
          Case "SynchLock"
            anStatements(nIndex) = enuVBStatements.enuSynchLock
          Case "With"
            anStatements(nIndex) = enuVBStatements.enuWith
          Case "Using"
            anStatements(nIndex) = enuVBStatements.enuUsing
          Case "Try"
            anStatements(nIndex) = enuVBStatements.enuTry
          Case "Catch"
            anStatements(nIndex) = enuVBStatements.enuCatch
          Case "Finally"
            anStatements(nIndex) = enuVBStatements.enuFinally
          Case "On"
            anStatements(nIndex) = enuVBStatements.enuOnError
          Case "Resume"
            anStatements(nIndex) = enuVBStatements.enuResume
          Case Else
            'Check if line is assignment.  If found, sLine is the left side of the assignment,
            'which will be the start of an expression. The lft of the line must be the assignment.
            If IsAssignment(asWords, nIfAssignment) Then
              anStatements(nIndex) = enuVBStatements.enuAssignment
            ElseIf asWords(0) = ":" Then
              'Separator on line, empty line
              anStatements(nIndex) = enuVBStatements.enuEmptyLine
            Else
              'VBA error, default for now to call statement, which
              'can handle any function and check if all parameters are valid.
              'The external user define function may have a different
              'parameter list and need to be checked.
              anStatements(nIndex) = enuVBStatements.enuCallStatement
            End If

        End Select 'Select Case sLine

        'Take care of possible ":" separator in this line. A single-line If keeps its separators:
        'they belong to its Then or Else part, which GetIfExpressions tokenizes on its own.
        If anStatements(nIndex) <> enuVBStatements.enuIfThenSingleLine Then ProcessLineSeparator(asWords, sComment, nIndex, anLineNumbers(nIndex), asLines, anLineNumbers, anStatements)

      ElseIf sComment.Length > 0 Then
        anStatements(nIndex) = enuVBStatements.enuComment
      Else
        anStatements(nIndex) = enuVBStatements.enuEmptyLine
      End If

      ' Pieces split off by ":" sit at nIndex + 1 onward and are classified on the following
      ' passes.
      nIndex += 1
    End While  'Next line

    Return anStatements

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Split a line at the first ':' separator into two lines.
  'Parameter:
  '   asWords         in      Expression of current line.  Will be empty if no expression or function.
  '   sComment        in      Comment for current line
  '   nLineIndex      in      Index in array of current line being processed.  May not correspond to
  '                           original line number in script.
  '   nOrigLineNumber in      Original line number in script being processed.
  '----------------------------------------------------------------------------------------------------
  Private Shared Sub ProcessLineSeparator(ByVal asWords() As String, ByVal sComment As String, _
                            ByVal nLineIndex As Integer, ByVal nOrigLineNumber As Integer, _
                            ByRef asLines() As String, ByRef anLineNumber() As Integer, _
                            ByRef anStatements() As enuVBStatements)
    ' Splits at the first ":" and recurses on the remainder, so "A : B : C" becomes three
    ' consecutive entries. A trailing comment always moves to the last piece.
    Dim i, j As Integer
    Dim nSeparatorPos As Integer = -1

    For i = 0 To asWords.Length - 1
      If StrComp(asWords(i).Trim, ":", CompareMethod.Text) = 0 Then 'check for any type of space "End If:" or "1 +:2"
        nSeparatorPos = i
        Exit For
      End If
    Next i

    If nSeparatorPos >= 0 Then  '"X =1:Y=1"
      'Increase size and move statements to end to make room for separator
      ReDim Preserve asLines(asLines.Length), anLineNumber(asLines.Length - 1), anStatements(asLines.Length - 1)
      ' Only asLines and anLineNumber shift, to open a gap at nLineIndex + 1. anStatements
      ' entries after nLineIndex have not been classified yet, so they hold nothing that needs
      ' moving.
      For j = asLines.Length - 2 To nLineIndex + 1 Step -1
        asLines(j + 1) = asLines(j)
        anLineNumber(j + 1) = anLineNumber(j)
      Next j
      'Line we reduced the length of to the left of separator
      asLines(nLineIndex + 1) = (String.Join(" ", asWords, nSeparatorPos + 1, asWords.Length - nSeparatorPos - 1).Trim & " " & sComment).Trim
      ' For "X = 1 : Y = 2 ' c", this entry keeps "X = 1" and the new entry holds "Y = 2 ' c".
      asLines(nLineIndex) = String.Join(" ", asWords, 0, nSeparatorPos).Trim
      anLineNumber(nLineIndex + 1) = nOrigLineNumber
      asWords = GetWords(asLines(nLineIndex + 1), sComment)  'contains next line with separator
      ProcessLineSeparator(asWords, sComment, nLineIndex + 1, nOrigLineNumber, asLines, anLineNumber, anStatements)
    End If

  End Sub

  Private Shared Function IsIfSingleLine(ByVal asWords() As String) As Boolean
    Dim i As Integer
    Dim nThenPos As Integer = -1

    For i = 0 To asWords.Length - 1
      If StrComp(asWords(i).Trim, "Then", CompareMethod.Text) = 0 Then
        nThenPos = i
        Exit For
      End If
    Next i

    'if then exists and there are other words after then, then it is a singlel line if
    If nThenPos >= 0 Then
      ' An If is single-line only when a word other than ":" or a comment follows "Then". "If x
      ' Then : y = 1" stays a block If, and the ":" split puts "y = 1" on the next entry.
      If nThenPos < asWords.Length - 1 AndAlso asWords(nThenPos + 1) <> ":" AndAlso Not IsComment(asWords(nThenPos + 1)) Then
        Return True
      End If
      Return False
    Else
      Return False
    End If

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Returns True if a comment follows a line of code, indicated by an unquoted apostrophe "'"
  'Assumes:   Quotes used as part of a string literal are always even quotes to each other.  In strings,
  '           if one or more single quotes is required, double quotes are used. Examples,
  '           Message = "Don't shoot," she said "Dog is 5'2"""
  '           Message = "'Give it to me' she said, or thought she did."
  '           Balance = "Balance is $1'132.23."
  '----------------------------------------------------------------------------------------------------
  Private Shared Function CommentWithinLine(ByVal sLine As String) As Boolean
    ' Each double quote flips the in-string state, so a doubled quote inside a literal flips
    ' twice and leaves it unchanged.
    Dim asChar() As Char
    Dim bInQuotes As Boolean

    asChar = sLine.ToCharArray
    For i As Integer = 0 To asChar.Length - 1
      If asChar(i) = Chr(34) Then
        bInQuotes = Not bInQuotes
      ElseIf asChar(i) = "'"c AndAlso Not bInQuotes Then
        Return True
      End If
    Next

    Return False

  End Function

  Private Shared Function ValidCode(ByVal anStatements() As enuVBStatements, ByVal asLines() As String, _
                                    ByVal anLineNumber() As Integer, ByVal oInfo As CParseInfo) As Boolean

    ' AndAlso stops at the first failed check, so structure, parentheses and quotes are checked
    ' in that order and only one error is reported.
    If ValidateStructure(anStatements, anLineNumber, oInfo, 0) AndAlso _
       ValidParenthesis(asLines, anLineNumber, oInfo) AndAlso _
       ValidDoubleQuotes(asLines, anLineNumber, oInfo) Then

      Return True
    Else
      Return False
    End If

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Checks for syntax errors in the Visual Basic statements structures.
  '           Looking for for-next, while-end, if-end if...
  '----------------------------------------------------------------------------------------------------
  Private Shared Function ValidateStructure(ByVal anStatements() As enuVBStatements, _
                           ByVal anLineNumbers() As Integer, ByVal oInfo As CParseInfo, ByRef nLineIndex As Integer) As Boolean

    ' Checks block nesting with one pending opener per call. The top-level call starts at index
    ' 0 and tracks outer blocks itself. An opener met while another is pending is checked by a
    ' recursive call starting at that line. nLineIndex is ByRef: a nested call returns True with
    ' it left on the closing line, and the caller's loop then steps past it. For "For / If / End
    ' If / Next" at indices 0 to 3, the If at 1 is checked by a nested call that returns at 2,
    ' and index 3 closes the For in the top-level call.
    Dim nPrevStatement As enuVBStatements = enuVBStatements.enuUnknown
    Dim nPrevLine As Integer = 0
    Dim bElse As Boolean = False
    ' Only a call starting at index 0 is the top level, because nested calls always start at an
    ' opener after it. At the top level a closer clears the pending opener and scanning goes on;
    ' a nested call returns at its closer instead.
    Dim bEndOfStatements As Boolean = (nLineIndex = 0)

    If anStatements.Length = 0 Then Return True

    While nLineIndex < anStatements.Length
      'Various loops
      Select Case anStatements(nLineIndex)

        'Statements to not check
        Case enuVBStatements.enuUnknown, enuVBStatements.enuDeclaration, enuVBStatements.enuComment, _
             enuVBStatements.enuEmptyLine, enuVBStatements.enuPragma, enuVBStatements.enuReturn, _
             enuVBStatements.enuCallStatement, enuVBStatements.enuAssignment, enuVBStatements.enuIfThenSingleLine, _
             enuVBStatements.enuExitDo, enuVBStatements.enuExitFor, enuVBStatements.enuExitWhile, _
             enuVBStatements.enuExitSelect
          'Known VBA statements, but not valid in OmniLanguage/OmniScript
        Case enuVBStatements.enuContinue
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Continue' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuGoto
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'GoTo' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuWith
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'With' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuSynchLock
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'SynchLock' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuUsing
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Using' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuTry
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Try' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuCatch
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Catch' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuFinally
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Finally' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuEndTry
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'End Try' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuOnError
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'On Error' statement is not allowed in OmniLanguage/OmniScript.")
        Case enuVBStatements.enuResume
          Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Resume' statement is not allowed in OmniLanguage/OmniScript.")

          'New loop
        Case enuVBStatements.enuIfThen, enuVBStatements.enuSelect, enuVBStatements.enuFor, enuVBStatements.enuForEach, _
             enuVBStatements.enuWhile, enuVBStatements.enuDoWhile, enuVBStatements.enuDoUntil, enuVBStatements.enuDo
          'Process the start of a new loop recursively
          If nPrevStatement <> enuVBStatements.enuUnknown Then
            ' The nested call consumes lines up to and including the index of this opener's
            ' closer.
            If Not ValidateStructure(anStatements, anLineNumbers, oInfo, nLineIndex) Then Return False
          Else
            nPrevStatement = anStatements(nLineIndex)
            nPrevLine = anLineNumbers(nLineIndex)
          End If
          'End of statement
        Case enuVBStatements.enuCase
          If nPrevStatement <> enuVBStatements.enuSelect Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          ElseIf bElse Then   ' Else can only be after the last Case.
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'Case' cannot follow 'Case Else' in the same 'Select' statement.")
          End If

        Case enuVBStatements.enuCaseElse
          If nPrevStatement <> enuVBStatements.enuSelect Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            bElse = True
          End If

        Case enuVBStatements.enuSelectEndSelect
          If nPrevStatement <> enuVBStatements.enuSelect Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              nPrevStatement = enuVBStatements.enuUnknown
            Else
              'we are still processing the current loop in Tokenize() as this is called recursively, can return true
              Return True
            End If
          End If

        Case enuVBStatements.enuIfElse
          If nPrevStatement <> enuVBStatements.enuIfThen Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            bElse = True '.  Only permitted statements are ElseIf and End If.
          End If

        Case enuVBStatements.enuIfElseIf
          If nPrevStatement <> enuVBStatements.enuIfThen Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          ElseIf bElse Then   ' Else can only be in the last section.
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), "'ElseIf' cannot follow 'Else' in the same 'If' statement.")
          End If

        Case enuVBStatements.enuEndIf
          If nPrevStatement <> enuVBStatements.enuIfThen Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              'Reset
              nPrevStatement = enuVBStatements.enuUnknown
              bElse = False
            Else
              Return True
            End If
          End If

        Case enuVBStatements.enuNext
          If (nPrevStatement <> enuVBStatements.enuFor) AndAlso (nPrevStatement <> enuVBStatements.enuForEach) Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              nPrevStatement = enuVBStatements.enuUnknown
            Else
              Return True
            End If
          End If

        Case enuVBStatements.enuEndWhile
          If nPrevStatement <> enuVBStatements.enuWhile Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              nPrevStatement = enuVBStatements.enuUnknown
            Else
              Return True
            End If
          End If

        Case enuVBStatements.enuLoop
          If (nPrevStatement <> enuVBStatements.enuDoWhile) AndAlso _
              (nPrevStatement <> enuVBStatements.enuDoUntil) AndAlso _
               (nPrevStatement <> enuVBStatements.enuDo) Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              nPrevStatement = enuVBStatements.enuUnknown
            Else
              Return True
            End If
          End If

        Case enuVBStatements.enuLoopWhile
          ' "Loop While" and "Loop Until" close only a plain "Do", so "Do While ... Loop While"
          ' is reported.
          If nPrevStatement <> enuVBStatements.enuDo Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              nPrevStatement = enuVBStatements.enuUnknown
            Else
              Return True
            End If
          End If

        Case enuVBStatements.enuLoopUntil
          If nPrevStatement <> enuVBStatements.enuDo Then
            Return SetStatus(oInfo, anLineNumbers(nLineIndex), MissingStatement(anStatements(nLineIndex)))
          Else
            If bEndOfStatements Then
              nPrevStatement = enuVBStatements.enuUnknown
            Else
              Return True
            End If
          End If

        Case Else
          SetStatus(oInfo, anLineNumbers(nLineIndex), "Invalid statement.")

      End Select 'Select Case anStatements(nLineIndex)

      nLineIndex += 1  'Going one by one (searching statements) and recursively calling this function here

    End While   'While nLineIndex < anStatements.Length

    ' An opener still pending here has no closer. The error names the opener's own line, not the
    ' last line.
    Return (nPrevStatement = enuVBStatements.enuUnknown OrElse SetStatus(oInfo, nPrevLine, MissingStatement(nPrevStatement)))

  End Function

  ''' <summary>
  ''' Counts per line, after continuations are joined. The running count must never go negative,
  ''' so "a)(b" fails even though the totals match. Scanning stops at the first apostrophe.
  ''' </summary>
  Private Shared Function ValidParenthesis(ByVal asLines() As String, ByVal anLineNumber() As Integer, ByVal oInfo As CParseInfo) As Boolean
    Dim asChar() As Char
    Dim nCount As Integer
    Dim nLine, nChar As Integer

    For nLine = 0 To asLines.Length - 1
      If asLines(nLine).Contains("(") Or asLines(nLine).Contains(")") Then
        nCount = 0  '# of "(" - # of ")", should return 0
        asChar = asLines(nLine).Trim.ToCharArray
        For nChar = 0 To asChar.Length - 1
          If asChar(nChar) = "("c Then
            nCount += 1
          End If
          If asChar(nChar) = ")"c Then
            nCount -= 1
          End If
          'Comments after parenthesis must be ignored
          If asChar(nChar) = "'" Then
            Exit For
          End If
          If nCount < 0 Then
            SetStatus(oInfo, anLineNumber(nLine), "Too many closing parenthesis ')'.")
            Return False
          End If
        Next nChar
        If nCount <> 0 Then
          SetStatus(oInfo, anLineNumber(nLine), "Missing closing parenthesis ')'.")
          Return False
        End If
      End If
    Next nLine

    Return True
  End Function

  ''' <summary>
  ''' An odd number of quotes before any comment means an unterminated literal. An apostrophe ends
  ''' the scan only when the count so far is even, that is, outside a literal. Doubled quotes add
  ''' two and keep the parity.
  ''' </summary>
  Private Shared Function ValidDoubleQuotes(ByVal asLines() As String, ByVal anLineNumber() As Integer, ByVal oInfo As CParseInfo) As Boolean
    Dim asChar() As Char
    Dim nCount As Integer
    Dim nLine, nChar As Integer

    For nLine = 0 To asLines.Length - 1
      If asLines(nLine).Contains(Chr(34)) Then
        nCount = 0
        asChar = asLines(nLine).Trim.ToCharArray
        For nChar = 0 To asChar.Length - 1
          'Check string literal quotes
          If asChar(nChar) = Chr(34) Then
            nCount += 1
          End If
          'Comments after double quotes must be ignored
          If asChar(nChar) = "'" AndAlso (nCount Mod 2 = 0) Then
            Exit For
          End If
        Next nChar
        If nCount Mod 2 = 1 Then
          SetStatus(oInfo, anLineNumber(nLine), "Missing double quote.")
          Return False
        End If
      End If
    Next nLine

    Return True
  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Return an error message for statement missing another statement
  '----------------------------------------------------------------------------------------------------
  Private Shared Function MissingStatement(ByVal nPrevStatement As enuVBStatements) As String
    ' Openers get "must end with" messages and are reported at the opener's line; closers and
    ' middle keywords get "must be preceded by" messages.
    Select Case nPrevStatement
      Case enuVBStatements.enuIfThen : Return "'If' must end with a matching 'End If'."
      Case enuVBStatements.enuSelect : Return "'Select Case' must end with a matching 'End Select'."
      Case enuVBStatements.enuFor : Return "'For' must end with a matching 'Next'."
      Case enuVBStatements.enuForEach : Return "'For Each' must end with a matching 'Next'."
      Case enuVBStatements.enuWhile : Return "'While' must end with a matching 'End While'."
      Case enuVBStatements.enuDoWhile : Return "'Do While' must end with a matching 'Loop'."
      Case enuVBStatements.enuDoUntil : Return "'Do Until' must end with a matching 'Loop'."
      Case enuVBStatements.enuDo : Return "'Do' must end with a matching 'Loop While' or 'Loop Until'."

      Case enuVBStatements.enuCase : Return "'Case' can only appear inside a 'Select Case' statement."
      Case enuVBStatements.enuCaseElse : Return "'Case Else' can only appear inside a 'Select Case' statement."
      Case enuVBStatements.enuSelectEndSelect : Return "'End Select' must be preceded by a matching 'Select Case'."
      Case enuVBStatements.enuIfElse : Return "'Else' must be preceded by a matching 'If' or 'ElseIf'."
      Case enuVBStatements.enuIfElseIf : Return "'ElseIf' must be preceded by a matching 'If' or 'ElseIf'."
      Case enuVBStatements.enuEndIf : Return "'End If' must be preceded by a matching 'If'."
      Case enuVBStatements.enuNext : Return "'Next' must be preceded by a matching 'For'."
      Case enuVBStatements.enuEndWhile : Return "'End While' must be preceded by a matching 'While'."
      Case enuVBStatements.enuLoop : Return "'Loop' must be preceded by a matching 'Do'."
      Case enuVBStatements.enuLoopWhile : Return "'Loop While' must be preceded by a matching 'Do'."
      Case enuVBStatements.enuLoopUntil : Return "'Loop Until' must be preceded by a matching 'Do'."
      Case Else : Return "Missing statement: " & nPrevStatement
    End Select

  End Function

  ''' <summary>
  ''' Tokenizes lines nStartLine to nEndLine. Block tokenizers receive nIndex ByRef and leave it
  ''' on their closing line, so the increment at the bottom moves past the whole block. On return
  ''' nStartLine holds the first index not processed. Declarations go into the shared colVars with
  ''' no block scope, so a name declared inside a loop body stays declared for every later line.
  ''' </summary>
  Private Shared Function TokenizeLines(ByVal asLines() As String, ByVal anStatements() As enuVBStatements, _
                                        ByVal anLineNumbers() As Integer, ByRef nStartLine As Integer, _
                                        ByVal nEndLine As Integer, ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                                        ByRef nParamIndex As Integer, ByVal oInfo As CParseInfo) As CStatements
    Dim nIndex As Integer
    Dim sComment As String = ""
    Dim asWords() As String

    'Initialize
    Dim oVBA As New CStatements
    Dim oStatement As CStatementBase = Nothing

    nIndex = nStartLine
    ' Stops early at a Nothing entry or as soon as any step has recorded an error.
    While nIndex <= nEndLine AndAlso (Not (asLines(nIndex) Is Nothing) AndAlso oInfo.oStatus.bOK)

      'Dissect Word elements (variables, functions, ect...)
      'and ignore end-of-line comment
      asWords = GetWords(asLines(nIndex), sComment)

      oStatement = Nothing

      Select Case anStatements(nIndex)
        Case enuVBStatements.enuDeclaration
          oStatement = TokenizeVariableDeclaration(asLines, anStatements, anLineNumbers, asWords, nIndex, colVars, oInfo)
        Case enuVBStatements.enuReturn
          oStatement = TokenizeReturn(asLines, anStatements, anLineNumbers, asWords, nIndex, colVars, oInfo)
        Case enuVBStatements.enuCallStatement
          oStatement = TokenizeCallStatement(asLines, anStatements, anLineNumbers, asWords, nIndex, colVars, oInfo)
        Case enuVBStatements.enuAssignment
          oStatement = TokenizeAssignment(asLines, anStatements, anLineNumbers, asWords, nIndex, colVars, oInfo)
        Case enuVBStatements.enuComment
          'watch ahead for comment, but it does not need tokenizing
          oStatement = New CStatementLiteral("")

        Case enuVBStatements.enuEmptyLine
          oStatement = New CStatementLiteral("")
        Case enuVBStatements.enuUnknown
          'Error, the statement is not known.
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuPragma
          oStatement = TokenizePragma(asLines(nIndex), asWords, anLineNumbers, nIndex, colVars, oInfo, nParamIndex)
        Case enuVBStatements.enuIfThenSingleLine
          oStatement = TokenizeIfSingleLine(asLines, anStatements, anLineNumbers, asWords, nIndex, sComment, nIndex, colVars, oInfo)
        Case enuVBStatements.enuIfThen
          oStatement = TokenizeIfThenElse(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuIfElse
          ' Middle and closing keywords are consumed by their block tokenizer, which jumps past
          ' them. One that reaches this loop lies outside any block in the range.
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuIfElseIf
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuEndIf
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuFor
          oStatement = TokenizeFor(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuForEach
          oStatement = TokenizeFor(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuExitFor
          oStatement = New CStatementExit(CStatementExit.enuExitType.enuExitFor)
        Case enuVBStatements.enuNext
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuWhile
          oStatement = TokenizeWhile(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuExitWhile
          oStatement = New CStatementExit(CStatementExit.enuExitType.enuExitWhile)
        Case enuVBStatements.enuEndWhile
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuDo
          oStatement = TokenizeDo(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuDoWhile
          oStatement = TokenizeDo(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuDoUntil
          oStatement = TokenizeDo(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuExitDo
          oStatement = New CStatementExit(CStatementExit.enuExitType.enuExitDo)
        Case enuVBStatements.enuLoop
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuLoopWhile
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuLoopUntil
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuSelect
          oStatement = TokenizeSelectCase(asLines, anStatements, anLineNumbers, asWords, nIndex, nEndLine, colVars, oInfo)
        Case enuVBStatements.enuSelectEndSelect
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuCase
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuCaseElse
          oStatement = New CStatementInvalidSyntax(asLines(nIndex))
        Case enuVBStatements.enuExitSelect
          oStatement = New CStatementExit(CStatementExit.enuExitType.enuExitSelect)
        Case Else
          oStatement = New CStatementLiteral("Not Handled: " & anStatements(nIndex))
          SetStatus(oInfo, anLineNumbers(nIndex), "Invalid parser limitation: case statement not handled: " & anStatements(nIndex))

      End Select

      'Capture the corresponding VBA statement in oVBA
      oStatement.Comment = sComment
      oStatement.SetUnassignedLineNumbers(anLineNumbers(nIndex))
      oVBA.Add(oStatement)
      nIndex += 1
    End While

    nStartLine = nIndex
    Return oVBA

  End Function

  ''' <summary>
  ''' Handles "Dim" and "Const" lines with one or more groups of the form "names As Type [=
  ''' value]", separated by commas. All declarations on the line come back together in one
  ''' CStatements. Each loop pass consumes one group and moves nStartIndex to the first word of
  ''' the next.
  ''' </summary>
  Private Shared Function TokenizeVariableDeclaration(ByVal asLines() As String, _
                     ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
                     ByVal asWords() As String, ByVal nStartLine As Integer, _
                     ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    Dim eAccess As CStatementVariableDeclaration.enuAccess
    Dim sVariable, sValue As String
    Dim oValueExpr As CExprBase
    Dim nIndex As Integer
    Dim nStartIndex As Integer
    Dim nCommaPos As Integer
    Dim oType As System.Type

    Dim oVBA As New CStatements

    eAccess = CStatementVariableDeclaration.enuAccess.enuDim
    nStartIndex = 1

    If asWords.Length < 2 Then
      SetStatus(oInfo, anLineNumbers(nStartLine), "Invalid syntax for variable declaration.")
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    Select Case asWords(0)
      Case "Dim"
        eAccess = CStatementVariableDeclaration.enuAccess.enuDim
      Case "Const"
        eAccess = CStatementVariableDeclaration.enuAccess.enuConst
      Case Else
        SetStatus(oInfo, anLineNumbers(nStartLine), "Invalid syntax for variable declaration.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
    End Select

    'Multiple declarations possible in one Dim statement.
    Do
      oType = Nothing

      'Find the "As" keyword, and parse the type
      For nIndex = nStartIndex To asWords.Length - 2
        If asWords(nIndex) = "As" Then
          ' Language aliases become framework type names before lookup: Integer to Int32, Long
          ' to Int64, Date to DateTime.
          If asWords(nIndex + 1) = "Integer" Then asWords(nIndex + 1) = "Int32"
          If asWords(nIndex + 1) = "Long" Then asWords(nIndex + 1) = "Int64"
          If asWords(nIndex + 1) = "Date" Then asWords(nIndex + 1) = "DateTime"
          ' The bare name is tried first, then with "System." in front. For example, "double"
          ' becomes "Double", which does not resolve, then "System.Double", which does. The
          ' final True makes the lookup ignore case. That matters because FixTypeCase also
          ' lowers the rest of each part, turning "DateTime" into "Datetime".
          oType = System.Type.GetType(FixTypeCase(asWords(nIndex + 1)), False, True)
          If oType Is Nothing Then
            oType = System.Type.GetType(FixTypeCase("System." & asWords(nIndex + 1)), False, True)
          End If
          Exit For
        End If
      Next nIndex

      ' When the scan finds no "As", nIndex ends one past its bound, on the last word. A line
      ' ending in "As" therefore passes this test and is reported below as "Type expected". If
      ' the scan range was empty, nIndex stays at nStartIndex.
      If asWords(nIndex) <> "As" Then
        SetStatus(oInfo, anLineNumbers(nStartLine), "'As' expected.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      ElseIf nIndex + 1 >= asWords.Length Then
        SetStatus(oInfo, anLineNumbers(nStartLine), "Type expected.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      ElseIf nIndex = 1 Then
        SetStatus(oInfo, anLineNumbers(nStartLine), "Variable name expected.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      ElseIf oType Is Nothing Then
        ' Type was not found
        SetStatus(oInfo, anLineNumbers(nStartLine), "Type '" & asWords(nIndex + 1) & "' is not defined.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      End If


      ' Exactly one name before "As"; only this form may carry "= value".
      If nIndex - nStartIndex = 1 Then
        'Only one variable and one type

        If nIndex + 3 < asWords.Length AndAlso asWords(nIndex + 2) = "=" Then
          'We have an assignment
          'We can assume that whatever comes after this is an expression.

          'find the next comma
          For nCommaPos = nIndex + 4 To asWords.Length - 1
            ' The scan starts one word past the first value word, so that word is never taken as
            ' the separator. Without a comma, nCommaPos ends at asWords.Length.
            If asWords(nCommaPos) = "," Then
              Exit For
            End If
          Next nCommaPos

          'Add the declaration and assignment operations to the list
          sVariable = FixVariableNames(asWords(nIndex - 1))
          If Not ValidateVariable(sVariable, anLineNumbers(nStartLine), colVars, oInfo) Then Return New CStatementInvalidSyntax(asLines(nStartLine))
          ' For "Dim x As Double = 1 + 2, y As Integer" the words are Dim x As Double = 1 + 2 ,
          ' y As Integer. "As" is at 2, the value is the three words from index 5 ("1 + 2"), the
          ' comma is at 8, and the next group starts at 9.
          sValue = String.Join(" ", asWords, nIndex + 3, nCommaPos - nIndex - 3)
          oValueExpr = TokenizeExpression(sValue, colVars, oInfo, anLineNumbers(nStartLine))
          If oValueExpr Is Nothing Then
            Return New CStatementInvalidSyntax(asLines(nStartLine))
          End If

          ' The name is added to colVars only after its value is tokenized, so the initializer
          ' cannot refer to the variable being declared.
          oVBA.Add(New CStatementVariableDeclaration(sVariable, oType, eAccess, oValueExpr))
          'Add to the list
          colVars.Add(sVariable, New TypeDeclInfo(sVariable, True, False, False, oType, Nothing))

          'processing non-commas between current variable and next comma
          nStartIndex = nCommaPos + 1

        Else
          'No assignment
          sVariable = FixVariableNames(asWords(nIndex - 1))
          If Not ValidateVariable(sVariable, anLineNumbers(nStartLine), colVars, oInfo) Then Return New CStatementInvalidSyntax(asLines(nStartLine))
          oVBA.Add(New CStatementVariableDeclaration(sVariable, oType, eAccess))
          ' The next group starts three words on, past the type and the comma: in "Dim a As
          ' Integer, b As Long" that is "b".
          colVars.Add(sVariable, New TypeDeclInfo(sVariable, False, False, False, oType, Nothing))

          'processing inside current variable: name, comma, nex variable name
          nStartIndex = nIndex + 3

        End If
      Else
        'Many variables to declare

        'Many variable available for one type
        For nCommaPos = nStartIndex To nIndex - 1 Step 2
          'make sure there is a comma.  This is required.
          If nCommaPos + 1 = nIndex OrElse asWords(nCommaPos + 1) = "," Then
            ' In "Dim a, b, c As Double" the names sit at 1, 3 and 5. Every name except the one
            ' directly before "As" must be followed by a comma, and a "(" after a name is an
            ' array declaration.
            sVariable = FixVariableNames(asWords(nCommaPos))
            If Not ValidateVariable(sVariable, anLineNumbers(nStartLine), colVars, oInfo) Then Return New CStatementInvalidSyntax(asLines(nStartLine))
            oVBA.Add(New CStatementVariableDeclaration(sVariable, oType, eAccess))
            'Add to the list
            colVars.Add(sVariable, New TypeDeclInfo(sVariable, False, False, False, oType, Nothing))
          ElseIf asWords(nCommaPos + 1) = "(" Then
            SetStatus(oInfo, anLineNumbers(nStartLine), "Array declarations are not supported.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
          Else
            SetStatus(oInfo, anLineNumbers(nStartLine), "Invalid syntax for variable declaration.")
            Return New CStatementInvalidSyntax(asLines(nStartLine))
          End If
        Next nCommaPos
        nStartIndex = nIndex + 3

      End If

      ' A group followed by a comma and nothing else, as in "Dim a As Integer,", leaves no words
      ' and ends on ",".
      If asWords.Length - nStartIndex = 0 AndAlso asWords(nStartIndex - 1) = "," Then
        SetStatus(oInfo, anLineNumbers(nStartLine), "Variable declaration expected.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      End If

    Loop While asWords.Length - nStartIndex > 0  'Process next variable declaration

    Return oVBA

  End Function

  Private Shared Function ValidateVariable(ByVal sVariable As String, _
                 ByVal nLineNumber As Integer, ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                 ByVal oInfo As CParseInfo) As Boolean

    ' Checked in this order: identifier shape, reserved word, then duplicate. colVars ignores
    ' case, so the duplicate test does too. A name that passes is not added here; callers add
    ' it.
    If sVariable.Length = 0 OrElse Not IsName(sVariable, False) Then
      SetStatus(oInfo, nLineNumber, "Identifier expected.")
      Return False
    ElseIf IsReservedKeyword(oInfo, sVariable, oInfo.oReturnType) Then
      SetStatus(oInfo, nLineNumber, "Keyword '" & sVariable & "' is a reserved keyword, and is not valid as an identifier.")
      Return False
    ElseIf colVars.ContainsKey(sVariable) Then
      'Local variable '{0}' is already declared in the current block.
      SetStatus(oInfo, nLineNumber, "Local variable '" & sVariable & "' is already declared in the current block.")
      Return False
    End If

    Return True

  End Function

  Private Shared Function TokenizePragma(ByVal sLine As String, ByVal asWords() As String, ByVal anLineNumbers() As Integer, _
               ByVal nLineIndex As Integer, ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo, _
               ByRef nParamIndex As Integer) As CStatementBase
    Dim sParamDescription As String
    Dim sParamName As String
    Dim asParams() As String
    Dim nIndex As Integer

    If asWords.Length >= 2 Then
      Select Case asWords(1)
        Case "Indicator", "System", "Stop", "NamedFormula", "Float", "Boolean", _
           "Filter", "ColorCharts", "TradePlans", "TechnicalFormula", "Measurement", _
           "OmniPilot"
          'Other directives
          Return New CStatementPragma(CStatementPragma.enuPragmaType.enuOther, sLine)
        ' "#Param" arrives as the words "#", "Param", the name, then its values. A quoted name
        ' has its quotes removed and an unquoted name is taken as is. A quote at only one end,
        ' or an empty "" pair, is rejected.
        Case "Param"
          'Param description that interacts with user
          sParamName = asWords(2).Trim
          'check for double quotes which surround literal parameter name
          If sParamName.StartsWith(Chr(34)) AndAlso sParamName.EndsWith(Chr(34)) AndAlso sParamName.Length > 2 Then
            sParamName = sParamName.Substring(1, (sParamName.Length - 2))
          ElseIf sParamName.StartsWith(Chr(34)) OrElse sParamName.EndsWith(Chr(34)) OrElse sParamName.Length < 1 Then
            SetStatus(oInfo, anLineNumbers(nLineIndex), "Parameter name '" & sParamName & "' needs to be enclosed in double quotes!")
            Return New CStatementInvalidSyntax(sLine)
          End If

          ' Tested first so a repeated parameter gets its own message; ValidateVariable would
          ' report the same clash as a local variable.
          If colVars.ContainsKey(sParamName) Then
            SetStatus(oInfo, anLineNumbers(nLineIndex), "Parameter '" & sParamName & "' is already declared in the current block.")
            Return New CStatementInvalidSyntax(sLine)
          ElseIf Not ValidateVariable(sParamName, anLineNumbers(nLineIndex), colVars, oInfo) Then
            Return New CStatementInvalidSyntax(sLine)
          Else
            'Add to variable list
            colVars.Add(sParamName, New TypeDeclInfo(sParamName, True, False, False, GetType(Single), Nothing))
          End If

          ' asParams receives the words after the name. With none, the bound is -1 and the array
          ' is empty.
          ReDim asParams(asWords.Length - 4)
          Array.Copy(asWords, 3, asParams, 0, asParams.Length)
          'Check that expressions do not contain other variables, 
          'functions, except for '-', '+' and 'Signal.'
          For nIndex = 0 To asParams.Length - 1
            'watch out for "42" and "1+2" and "1-2"
            If IsVariable(asParams(nIndex), colVars) OrElse _
                (IsReservedKeyword(oInfo, asParams(nIndex), Nothing) AndAlso _
                 StrComp(asParams(nIndex), "True", CompareMethod.Text) <> 0 AndAlso _
                 StrComp(asParams(nIndex), "False", CompareMethod.Text) <> 0) OrElse _
                 (Not IsNumber(asParams(nIndex)) AndAlso Not IsStringLiteral(asParams(nIndex)) AndAlso InStr(asParams(nIndex), ".", CompareMethod.Text) > 0) Then
              ' Rejected values are a declared name, a reserved word other than True or False,
              ' or a dotted word that is neither a number nor a string. "1.5" passes, "x.y" does
              ' not.
              SetStatus(oInfo, anLineNumbers(nLineIndex), "Parameters cannot reference other variables or parameters: '" & asParams(nIndex) & "'.")
              Return New CStatementInvalidSyntax(sLine)
            End If
          Next nIndex

          ' Returns the index from before the increment, so #Param lines are numbered 0, 1, 2 in
          ' the order met within one running count.
          nParamIndex += 1
          Return New CStatementPragma(sParamName, nParamIndex - 1, asParams)

        Case "Description"
          '#Description takes only one parameter.
          If asWords.Length > 3 Then
            SetStatus(oInfo, anLineNumbers(nLineIndex), "#Description takes only one parameter.")
            Return New CStatementInvalidSyntax(sLine)
          Else
            ' Only one word may follow the directive. A quoted text with spaces is still a
            ' single word, because GetWords keeps literals whole.
            sParamDescription = String.Join(" ", asWords, 2, asWords.Length - 2)
            Return New CStatementPragma(CStatementPragma.enuPragmaType.enuDescription, sParamDescription)
          End If

        Case "ShortName"
          If asWords.Length > 3 Then
            '#ShortName takes only one parameter.
            SetStatus(oInfo, anLineNumbers(nLineIndex), "#ShortName takes only one parameter.")
            Return New CStatementInvalidSyntax(sLine)
          Else
            sParamDescription = String.Join(" ", asWords, 2, asWords.Length - 2)
            Return New CStatementPragma(CStatementPragma.enuPragmaType.enuShortName, sParamDescription)
          End If

        Case Else
          SetStatus(oInfo, anLineNumbers(nLineIndex), "Invalid # directive ('#" & asWords(1) & ").")
          Return New CStatementInvalidSyntax(sLine)

      End Select
    End If

    SetStatus(oInfo, anLineNumbers(nLineIndex), "Invalid # directive!")
    Return New CStatementInvalidSyntax(sLine)

  End Function

  Private Shared Function TokenizeReturn(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    Dim sExpr As String = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
    Dim oExpr As CExprBase

    ' With no return type a bare Return is required and becomes an empty literal. With a return
    ' type the value is mandatory.
    If oInfo.oReturnType Is Nothing Then
      If sExpr.Trim.Length = 0 Then
        Return New CStatementReturn(New CExprLiteral(""))
      Else
        SetStatus(oInfo, anLineNumbers(nStartLine), "'Return' statement cannot return a value.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      End If
    Else
      If sExpr.Length = 0 Then
        SetStatus(oInfo, anLineNumbers(nStartLine), "'Return' statement must return a value.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
      End If
    End If

    oExpr = TokenizeExpression(sExpr, colVars, oInfo, anLineNumbers(nStartLine))
    If oExpr Is Nothing Then
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    Return New CStatementReturn(oExpr)

  End Function

  Private Shared Function TokenizeCallStatement(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    Dim nPos As Integer
    Dim oFunct As CExprBase

    If asWords(0) = "Call" Then nPos = 1 Else nPos = 0
    Dim sFunct As String = String.Join(" ", asWords, nPos, asWords.Length - nPos)

    If sFunct.Length = 0 Then
      SetStatus(oInfo, anLineNumbers(nStartLine), "Expression expected.")
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    oFunct = TokenizeExpression(sFunct, colVars, oInfo, anLineNumbers(nStartLine))
    If oFunct Is Nothing Then
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    ' Every line no other kind matched also ends up here, so a stray expression such as "x + 1"
    ' is reported as not a method.
    If TypeOf oFunct Is CExprFunctionCall Then
      Return New CStatementCall(oFunct)
    Else
      SetStatus(oInfo, anLineNumbers(nStartLine), "Expression is not a method.")
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

  End Function

  Private Shared Function TokenizeAssignment(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    Dim nAssignment As Integer
    Dim sLeftExpr, sRightExpr As String
    Dim oDest, oRefExpr, oExpr As CExprBase


    ' The operator position is found again because classification did not keep it.
    IsAssignment(asWords, nAssignment)

    sLeftExpr = String.Join(" ", asWords, 0, nAssignment)
    sRightExpr = String.Join(" ", asWords, nAssignment + 1, asWords.Length - nAssignment - 1)

    oDest = TokenizeExpression(sLeftExpr, colVars, oInfo, anLineNumbers(nStartLine))
    If oDest Is Nothing Then
      SetStatus(oInfo, anLineNumbers(nStartLine), "Syntax error. No expression found to assign to.")
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    ' A bar offset anywhere in the target, as in "Close[1] = 5", is rejected.
    If UsesBaroffset(oDest) Then
      SetStatus(oInfo, anLineNumbers(nStartLine), "Syntax error. Left hand side of an assignment cannot use the bar-offset operator.")
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    oRefExpr = TokenizeExpression(sRightExpr, colVars, oInfo, anLineNumbers(nStartLine))
    If oRefExpr Is Nothing Then
      SetStatus(oInfo, anLineNumbers(nStartLine), "Expression expected. No assignment expression found.")
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    Select Case asWords(nAssignment)
      Case "="
        'simple assignment, use oExpr as is
        oExpr = oRefExpr
      Case "+="
        ' Compound forms expand to plain assignment, e.g. "x += 2" becomes x = x + 2. The target
        ' appears twice, so the left operand is a clone rather than the destination node itself.
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuAdd, oRefExpr)
      Case "-="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuSubstract, oRefExpr)
      Case "*="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuMultiply, oRefExpr)
      Case "/="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuDivide, oRefExpr)
      Case "\="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuIntDivide, oRefExpr)
      Case "^="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuPowerOf, oRefExpr)
      Case "<<="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuBitwiseShiftLeft, oRefExpr)
      Case ">>="
        oExpr = New CExprOperator(oDest.Clone, CExprOperator.enuOperator.enuBitwiseShiftRight, oRefExpr)
      ' Other words ending in "=" that reach here, such as "&=" or "<=", are reported as
      ' improper.
      Case Else
        SetStatus(oInfo, anLineNumbers(nStartLine), "Syntax error. '" & asWords(nAssignment) & _
                               "' is an improper assignment.")
        Return New CStatementInvalidSyntax(asLines(nStartLine))
    End Select

    Return New CStatementAssignment(oDest, oExpr)

  End Function

  Private Shared Function TokenizeIfSingleLine(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByVal nLineIndex As Integer, _
               ByVal sComment As String, ByRef nStartLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    Dim oIfExpr As CExprBase = Nothing
    Dim oThenStatement As CStatementBase = Nothing
    Dim oElseStatement As CStatementBase = Nothing
    Dim oStatement As CStatementIf
    Dim oCondThen(0) As CExprBase
    Dim oStatementThen(0) As CStatementBase

    'Get the IF's Expression
    'If the IF is single line, the THEN will be a CStatements with 1 statement 
    'in a code block by itself.
    If Not GetIfExpressions(asWords, anLineNumbers(nLineIndex), sComment, True, _
                     oIfExpr, oThenStatement, oElseStatement, colVars, oInfo) Then
      Return New CStatementInvalidSyntax(asLines(nStartLine))
    End If

    'Create the single IF with its Condition and Statements
    oCondThen(0) = oIfExpr
    oStatementThen(0) = oThenStatement

    'Create the IF statement object with single lines in code block
    oStatement = New CStatementIf(oCondThen, oStatementThen, oElseStatement)

    oStatement.SetUnassignedLineNumbers(anLineNumbers(nLineIndex))
    oStatement.EndIfLineNumber = nLineIndex   'not original end if line number but easier to comment a single line if in the same line

    'Return the new block of statements
    Return oStatement

  End Function


  Private Shared Function TokenizeIfThenElse(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, ByVal nEndLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    ' Walks from the If line to its matching End If, counting only block Ifs; single-line Ifs
    ' have their own kind and leave the depth alone. Else and ElseIf at depth 1 close the
    ' previous branch, whose lines are tokenized recursively. Deeper ones are handled when the
    ' inner If is tokenized. nStartLine is left on the End If.
    Dim nStartIfLine, nEndIfLine As Integer
    Dim nIndex As Integer
    Dim nNestDepth As Integer = 0
    Dim bElseFound As Boolean = False
    Dim nIfCount As Integer = 0
    Dim oIfExprs() As CExprBase = Nothing
    Dim oStatements() As CStatementBase = Nothing
    Dim oElseStatements As CStatementBase = Nothing
    Dim sComment As String = ""
    Dim oIfStatement As CStatementIf

    nStartIfLine = -1
    nEndIfLine = -1

    For nIndex = nStartLine To nEndLine

      Select Case anStatements(nIndex)

        Case enuVBStatements.enuIfThen
          nNestDepth += 1

          If nNestDepth = 1 Then
            'Beginning of new If block
            nStartIfLine = nIndex
            ReDim oIfExprs(nIfCount), oStatements(nIfCount)

            ' asWords holds the If line's words; depth 1 is reached only on the first iteration.
            If Not GetIfExpressions(asWords, anLineNumbers(nIndex), sComment, False, _
                             oIfExprs(nIfCount), Nothing, Nothing, colVars, oInfo) Then
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If

          End If

        Case enuVBStatements.enuIfElseIf
          If nNestDepth = 1 Then
            If nStartIfLine < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'ElseIf' must be preceded by a matching 'If' or 'ElseIf'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            Else
              'Convert previous if for analysis
              oStatements(nIfCount) = TokenizeLines(asLines, anStatements, anLineNumbers, nStartIfLine + 1, nIndex - 1, colVars, 0, oInfo)

              'New if section
              nIfCount += 1
              nStartIfLine = nIndex
              ReDim Preserve oIfExprs(nIfCount), oStatements(nIfCount)

              ' An ElseIf needs its own words, since asWords still holds the If line.
              asWords = GetWords(asLines(nIndex), sComment)
              If Not GetIfExpressions(asWords, anLineNumbers(nIndex), sComment, False, _
                               oIfExprs(nIfCount), Nothing, Nothing, _
                               colVars, oInfo) Then
                Return New CStatementInvalidSyntax(asLines(nIndex))
              End If
            End If
          End If

        Case enuVBStatements.enuIfElse
          If nNestDepth = 1 Then
            If nStartIfLine < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'Else' must be preceded by a matching 'If' or 'ElseIf'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            Else
              'Convert previous if for analysis
              oStatements(nIfCount) = TokenizeLines(asLines, anStatements, anLineNumbers, nStartIfLine + 1, nIndex - 1, colVars, 0, oInfo)
              'New if section is the else portion
              oStatements(nIfCount).SetUnassignedLineNumbers(anLineNumbers(nIndex)) 'line number of else instead, save code
              nStartIfLine = nIndex
              bElseFound = True
            End If
          End If

        Case enuVBStatements.enuEndIf
          nNestDepth -= 1

          If nNestDepth = 0 Then
            If nStartIfLine < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'End If' must be preceded by a matching 'If' or 'ElseIf'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If
            If bElseFound Then
              ' Block bodies are tokenized with a literal 0 for the ByRef nParamIndex. #Param
              ' lines inside a block therefore start their own count and do not advance the
              ' top-level one.
              oElseStatements = TokenizeLines(asLines, anStatements, anLineNumbers, nStartIfLine + 1, nIndex - 1, colVars, 0, oInfo)
              ' The Else body takes the Else line's number where its statements have none, just
              ' as the last Then body takes its header's.
              oElseStatements.SetUnassignedLineNumbers(anLineNumbers(nStartIfLine)) 'else line number instead
            Else
              oStatements(nIfCount) = TokenizeLines(asLines, anStatements, anLineNumbers, nStartIfLine + 1, nIndex - 1, colVars, 0, oInfo)
              oStatements(nIfCount).SetUnassignedLineNumbers(anLineNumbers(nStartIfLine)) 'if line number instead
            End If

            nEndIfLine = nIndex
            Exit For

          End If

      End Select 'Select Case anStatements(nIndex)

    Next nIndex

    If nNestDepth > 0 Then
      SetStatus(oInfo, anLineNumbers(nIndex), "Missing 'End If'.")
      Return New CStatementInvalidSyntax(asLines(nIndex))
    End If

    nStartLine = nIndex
    oIfStatement = New CStatementIf(oIfExprs, oStatements, oElseStatements)

    oIfStatement.EndIfLineNumber = anLineNumbers(nEndIfLine) 'used for code generator when commenting out code for multiple returns

    Return oIfStatement

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Analyse words for an IF exression and place result in variables.  eCondTest will be nothing
  '           if an invalid condition is found.
  'Assumes:   asWords are between the keywords "If" and "Then"+
  'Returns:   False if syntax error.
  '----------------------------------------------------------------------------------------------------
  Private Shared Function GetIfExpressions(ByVal asWords() As String, ByVal nLineNumber As Integer, ByVal sComment As String, _
                 ByVal bSingleLine As Boolean, _
                 ByRef oIfExpr As CExprBase, ByRef oThenStatement As CStatementBase, ByRef oElseStatement As CStatementBase, _
                 ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As Boolean
    ' Finds the first "Then" after word 0 and the first "Else" after that "Then". In single-line
    ' form the Then and Else parts go through a full nested Tokenize, so ":" separators and
    ' declarations work inside them. Block form requires "Then" to be the last word. A line with
    ' no "Then" is accepted and everything after the keyword is the condition.
    Dim nIndex As Integer   'Points to the current word
    Dim nThenPos As Integer = -1 'Points to the "Then" keyword
    Dim nElsePos As Integer = -1
    Dim sExpression As String
    Dim sStatement As String

    oThenStatement = Nothing
    oElseStatement = Nothing

    'Find "Then" keyword (skipping the first word "If"  or "...AndAlso If ...")
    For nIndex = 1 To asWords.Length - 1
      If asWords(nIndex) = "Then" AndAlso nThenPos <= -1 Then
        nThenPos = nIndex
      End If
      'If the object is a single if, then, else and the else is valid, then the "Then"
      'found pointer must be past the first element <= for the Else If condition is met
      If asWords(nIndex) = "Else" AndAlso nElsePos <= -1 AndAlso nThenPos >= 1 Then
        nElsePos = nIndex
      End If
    Next nIndex

    If bSingleLine Then
      If nThenPos < 0 Then
        SetStatus(oInfo, nLineNumber, "Missing 'Then'.")
        Return False
      End If

      'get expression portion (not the actions to take) 
      sExpression = String.Join(" ", asWords, 1, nThenPos - 1)

      If nElsePos >= 0 Then
        'Preparing so we can parse the THEN statement
        sStatement = String.Join(" ", asWords, nThenPos + 1, nElsePos - nThenPos - 1)
        ' For "If a > 1 Then x = 1 Else x = 2", Then is at 4 and Else at 8. The condition is
        ' words 1 to 3, the Then part words 5 to 7, and the Else part words 9 to 11.
        oThenStatement = Tokenize(sStatement, nLineNumber, colVars, oInfo)
        ' The Else part's Tokenize resets the status, so an error in the Then part ends here.
        If Not oInfo.oStatus.bOK Then Return False
        sStatement = String.Join(" ", asWords, nElsePos + 1, asWords.Length - nElsePos - 1)
        oElseStatement = Tokenize(sStatement, nLineNumber, colVars, oInfo)
      Else
        'Preparing so we can parse the THEN statement
        sStatement = String.Join(" ", asWords, nThenPos + 1, asWords.Length - nThenPos - 1)
        oThenStatement = Tokenize(sStatement, nLineNumber, colVars, oInfo)
      End If
    Else
      'Find "Then" keyword (skipping the first word "If")
      If nThenPos >= 0 Then
        If nThenPos < asWords.Length - 1 Then
          SetStatus(oInfo, nLineNumber, "Syntax error: found words after 'Then' keyword.")
          Return False
        End If
        ' "Else If" is two words and both are skipped; "ElseIf" is one.
        If asWords.Length >= 2 AndAlso asWords(0) = "Else" AndAlso asWords(1) = "If" Then
          sExpression = String.Join(" ", asWords, 2, nThenPos - 2)
        Else
          sExpression = String.Join(" ", asWords, 1, nThenPos - 1)
        End If
      Else 'no then statement but could be a while statement or else if statement
        If asWords.Length >= 2 AndAlso asWords(0) = "Else" AndAlso asWords(1) = "If" Then
          sExpression = String.Join(" ", asWords, 2, asWords.Length - 2)
        Else
          sExpression = String.Join(" ", asWords, 1, asWords.Length - 1)
        End If
        'no then - nothing to do for THEN or ELSE statements since buffers already dimmed by caller program and where left empty
      End If
    End If

    If oThenStatement IsNot Nothing Then oThenStatement.SetUnassignedLineNumbers(nLineNumber)
    If oElseStatement IsNot Nothing Then oElseStatement.SetUnassignedLineNumbers(nLineNumber)

    'All statements have been parsed into code objects (oThenStatement, [oElseStatement, oElseIfStatement])
    'Now create the condition in the IF (CondThen object)
    oIfExpr = TokenizeExpression(sExpression, colVars, oInfo, nLineNumber)

    Return (oIfExpr IsNot Nothing)


  End Function

  Private Shared Function TokenizeSelectCase(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, ByVal nEndLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    ' Walks from the Select line to its End Select. Each Case body is tokenized only when the
    ' next Case, Case Else or End Select is met. nCaseCount is raised after the body is stored,
    ' which keeps oCaseExpressions and oStatements the same length. The Case Else body goes to
    ' oElseStatements, and nStartLine is left on End Select.
    Dim nIndex As Integer
    Dim nNestDepth As Integer
    Dim nStart As Integer = -1
    Dim sExpression As String
    Dim oStatements() As CStatementBase = {}
    Dim oCaseExpressions() As CExprBase = {}
    Dim oExpr As CExprBase = Nothing
    Dim oElseStatements As CStatementBase = Nothing
    Dim bElseFound As Boolean
    Dim nCaseCount As Integer
    Dim sComment As String = ""

    nStart = -1             ' Location of Case statement being processed
    nCaseCount = 0          ' Number of Case expressions processed
    nNestDepth = 0          ' Tracks level of nested Select statements

    For nIndex = nStartLine To nEndLine

      Select Case anStatements(nIndex)

        Case enuVBStatements.enuSelect
          nNestDepth += 1

          If nNestDepth = 1 Then
            'Beginning of new Select block, process the expression
            'to be compared with each of the Case expressions

            If asWords.Length >= 2 AndAlso asWords(1) = "Case" Then
              ' Accepts both "Select Case x" and a bare "Select x".
              sExpression = String.Join(" ", asWords, 2, asWords.Length - 2).Trim
            Else
              sExpression = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
            End If

            If sExpression.Length = 0 Then
              SetStatus(oInfo, anLineNumbers(nStartLine), "Expression expected.")
              Return New CStatementInvalidSyntax(asLines(nStartLine))
            End If

            'Parse expression for the Select statement
            oExpr = TokenizeExpression(sExpression, colVars, oInfo, anLineNumbers(nIndex))
            If oExpr Is Nothing Then
              SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If

          End If

        Case enuVBStatements.enuCase
          'Process top level Case statement in code
          If nNestDepth = 1 Then

            If nStart >= 0 Then

              'The first time through this loop a new case statement will be true and no code will be processed
              'each time a new case statement is encoutered, we jump back to the top of the loop and the previous code block will be processed
              'remember that nStart is updated as the last action in this CASE section!!!

              oStatements(nCaseCount) = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)

              nCaseCount += 1
            End If

            nStart = nIndex

            'Resize arrays to accomodate new values
            ReDim Preserve oCaseExpressions(nCaseCount)
            ReDim Preserve oStatements(nCaseCount)

            asWords = GetWords(asLines(nIndex), sComment)
            sExpression = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
            If sExpression.Length = 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If

            'Place "case" statement as a function with multiple pararmeters.  
            'This will allow the best analysis when needed.
            oCaseExpressions(nCaseCount) = TokenizeExpression("func ( " & sExpression & " )", colVars, oInfo, anLineNumbers(nIndex))
            If oCaseExpressions(nCaseCount) Is Nothing Then
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If
            ' Case values are tokenized inside a call named func so that their commas become
            ' arguments. "Case 1, 3 To 5" gives the two arguments 1 and 3 To 5, because "To"
            ' binds lowest. The name is then cleared. The cast relies on that wrapper call being
            ' the top node.
            CType(oCaseExpressions(nCaseCount), CExprFunctionCall).FunctionName = "" 'Clear the name so it won't be used, since
            '"func(" is only used to separate the case values.
            'oStatements(nCaseCount) will be intialized during the next pass through the loop

            If oExpr Is Nothing Then
              SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If

          End If

        Case enuVBStatements.enuCaseElse
          If nNestDepth = 1 Then
            If nStart >= 0 Then
              oStatements(nCaseCount) = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)
            End If
            nStart = nIndex
            bElseFound = True   ' After found, continue looking for end select.
          End If

        Case enuVBStatements.enuSelectEndSelect
          nNestDepth -= 1

          If nNestDepth = 0 Then
            If nStart >= 0 Then
              If bElseFound Then
                oElseStatements = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)
              Else
                oStatements(nCaseCount) = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)
              End If
            End If
            nStart = nIndex
            GoTo EndSelect

          End If

      End Select 'Select Case anStatements(nIndex)

    Next nIndex

EndSelect:

    If nNestDepth > 0 Then
      SetStatus(oInfo, anLineNumbers(nIndex), "Missing 'End Select'.")
      Return New CStatementInvalidSyntax(asLines(nIndex))
    End If

    nStartLine = nIndex

    Dim oSelectCase As New CStatementSelectCase(oExpr, oCaseExpressions, oStatements, oElseStatements)
    ' The source line stored is the End Select line.
    oSelectCase.SourceLineNumber = anLineNumbers(nIndex)
    Return oSelectCase

  End Function

  Private Shared Function TokenizeFor(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, ByVal nEndLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    ' Finds the matching Next, counting For and For Each alike, and tokenizes the lines strictly
    ' between header and Next. A type in the header is rejected after parsing, so only a loop
    ' variable without "As" is accepted. nStartLine is left on the Next line.
    Dim nIndex As Integer
    Dim nNestDepth As Integer = 0
    Dim nStartStatements As Integer
    Dim nNextLineNumber As Integer = -1
    Dim oType As System.Type = Nothing
    Dim pVariable As CExprVariableReference = Nothing
    Dim oStartExpr As CExprBase = Nothing
    Dim oEndExpr As CExprBase = Nothing
    Dim oStepExpr As CExprBase = Nothing
    Dim oGroupExpr As CExprBase = Nothing
    Dim oVBA As CStatements = Nothing
    Dim oFor As CStatementForLoop

    For nIndex = nStartLine To nEndLine

      Select Case anStatements(nIndex)
        Case enuVBStatements.enuFor

          nNestDepth += 1

          If nNestDepth = 1 Then
            'Beginning of new For block
            nStartStatements = nIndex
            If Not GetForExpression(asWords, anLineNumbers(nIndex), colVars, oInfo, _
                             pVariable, oType, oStartExpr, oEndExpr, oStepExpr) Then
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If
          End If

        Case enuVBStatements.enuForEach
          nNestDepth += 1
          If nNestDepth = 1 Then
            'Beginning of new ForEach block
            nStartStatements = nIndex
            If Not GetForEachExpression(asWords, anLineNumbers(nIndex), colVars, oInfo, _
                                 pVariable, oType, oGroupExpr) Then
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If
          End If

        Case enuVBStatements.enuNext
          nNestDepth -= 1
          If nNestDepth = 0 Then
            If nStartStatements < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'Next' must be preceded by a matching 'For'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If
            oVBA = TokenizeLines(asLines, anStatements, anLineNumbers, nStartStatements + 1, nIndex - 1, colVars, 0, oInfo)
            nNextLineNumber = anLineNumbers(nIndex)
            GoTo EndFor
          End If

      End Select

    Next nIndex

EndFor:
    If nNestDepth > 0 Then
      SetStatus(oInfo, anLineNumbers(nIndex), "Missing 'Next'.")
      Return New CStatementInvalidSyntax(asLines(nIndex))
    End If

    'if we found a variable as a type, then it could be a declaration.  Declarations are not allowed in omni.
    'this was causing a problem in the code generator because the variable did not have a type
    If oType IsNot Nothing Then
      SetStatus(oInfo, anLineNumbers(nIndex), "Variable declaration within a 'For' statement is not supported.")
      Return New CStatementInvalidSyntax(asLines(nIndex))
    ElseIf anStatements(nStartLine) = enuVBStatements.enuFor Then
      nStartLine = nIndex
      oFor = New CStatementForLoop(pVariable, oType, oStartExpr, oEndExpr, oStepExpr, oVBA, False)

    ElseIf anStatements(nStartLine) = enuVBStatements.enuForEach Then
      nStartLine = nIndex
      oFor = New CStatementForLoop(pVariable, oType, oGroupExpr, oVBA)

    Else
      'Should never happen.  Out program is bad.
      nStartLine = nIndex
      Throw New Exception("Tokenize failed to tokenize For Loop properly!")
    End If

    oFor.NextLineNumber = nNextLineNumber
    oFor.SetUnassignedLineNumbers(anLineNumbers(nStartStatements))
    Return oFor

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Analyse words for a FOR...NEXT exression and place result in variables.
  'Assumes:   "For" is at position 0.
  '----------------------------------------------------------------------------------------------------
  Private Shared Function GetForExpression(ByVal asWords() As String, ByVal nLineNumber As Integer, ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo, _
               ByRef oVariable As CExprVariableReference, ByRef oType As System.Type, _
               ByRef oStartExpr As CExprBase, ByRef oEndExpr As CExprBase, ByRef oStepExpr As CExprBase) As Boolean
    ' Expects "For v [As T] = start To end [Step s]". The shortest form is 6 words ("For i = 1
    ' To 10"), or 8 with a type. For "For i = 1 To n - 1 Step 2", To is at 4 and Step at 8,
    ' giving start "1", end "n - 1" and step "2".
    Dim nIndex As Integer   'Points to current word
    Dim nStartLoopExpr As Integer = -1
    Dim nToPos As Integer = -1
    Dim nStepPos As Integer = -1

    ' Initialize
    oVariable = Nothing
    oType = Nothing
    oStartExpr = Nothing
    oEndExpr = Nothing
    oStepExpr = Nothing

    ' Make sure syntax is at least long enough
    '   "For vbX = X" & "To X"
    If asWords.Length < 6 Then
      SetStatus(oInfo, nLineNumber, "Invalid Syntax.")
      Return False
    End If

    oVariable = New CExprVariableReference(asWords(1))

    ' Accommodate a declaration of the variable within the "For" statement.
    ' eg.  "For vbX As Integer = X To X"
    If asWords(2) = "As" Then
      If asWords.Length < 8 Then
        SetStatus(oInfo, nLineNumber, "Invalid Syntax.")
        Return False
      End If
      If asWords(3) = "Integer" Then asWords(3) = "Int32"
      oType = System.Type.GetType(FixTypeCase(asWords(3)), False, True)
      If oType Is Nothing Then
        oType = System.Type.GetType(FixTypeCase("System." & asWords(3)), False, True)
      End If

      nStartLoopExpr = 4
    Else
      nStartLoopExpr = 2
    End If

    'find equal sign
    If asWords(nStartLoopExpr) <> "=" Then
      SetStatus(oInfo, nLineNumber, "'=' expected in 'For' statement.")
      Return False
    End If

    'skip past equal sign to find To
    For nIndex = nStartLoopExpr + 1 To asWords.Length - 1
      If asWords(nIndex) = "To" Then
        nToPos = nIndex
        Exit For
      End If
    Next nIndex

    If nToPos < 0 Then
      SetStatus(oInfo, nLineNumber, "'To' expected in 'For' statement.")
      Return False
    End If

    'check to see if step exists after to
    For nIndex = nToPos + 1 To asWords.Length - 1
      If asWords(nIndex) = "Step" Then
        nStepPos = nIndex
        Exit For
      End If
    Next nIndex

    Dim sExpression As String

    'get start condition
    sExpression = String.Join(" ", asWords, nStartLoopExpr + 1, nToPos - nStartLoopExpr - 1).Trim
    If sExpression.Length = 0 Then
      SetStatus(oInfo, nLineNumber, "Expression expected.")
      Return False
    End If

    'get start function
    oStartExpr = TokenizeExpression(sExpression, colVars, oInfo, nLineNumber)
    If oStartExpr Is Nothing Then
      SetStatus(oInfo, nLineNumber, "Expression expected.")
      Return False
    End If

    'get step expression
    'e.g. if the find step variable was found (i.e. beyond the "to" and "step" position), then assign the find step value
    ' to the nStepPos variable, otherwise assign value asWords.length for later proccessing (increment by one)
    If nStepPos >= 0 Then
      sExpression = String.Join(" ", asWords, nStepPos + 1, asWords.Length - nStepPos - 1).Trim
      If sExpression.Length = 0 Then
        SetStatus(oInfo, nLineNumber, "Expression expected.")
        Return False
      End If
      oStepExpr = TokenizeExpression(sExpression, colVars, oInfo, nLineNumber)
      If oStepExpr Is Nothing Then
        SetStatus(oInfo, nLineNumber, "Expression expected.")
        Return False
      End If

      'if the step option in not entered, then assume a value of 1
    Else
      ' Without Step, oStepExpr stays Nothing and nStepPos is set to the word count, so the end
      ' expression runs to the last word.
      nStepPos = asWords.Length
    End If

    'get end expression
    sExpression = String.Join(" ", asWords, nToPos + 1, nStepPos - nToPos - 1).Trim
    If sExpression.Length = 0 Then
      SetStatus(oInfo, nLineNumber, "Expression expected.")
      Return False
    End If
    oEndExpr = TokenizeExpression(sExpression, colVars, oInfo, nLineNumber)
    If oEndExpr Is Nothing Then
      SetStatus(oInfo, nLineNumber, "Expression expected.")
      Return False
    End If

    Return True

  End Function



  Private Shared Function GetForEachExpression(ByVal asWords() As String, ByVal nLineNumber As Integer, ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo, _
               ByRef oVariable As CExprVariableReference, ByRef oType As System.Type, ByRef oGroupExpr As CExprBase) As Boolean
    ' Expects "For Each v [As T] In group": at least 5 words, or 7 with a type.
    Dim nStartLoopExpr As Integer = -1
    Dim sExpression As String

    ' Make sure syntax is at least long enough
    '   "For Each vbX In X" 
    If asWords.Length < 5 Then
      SetStatus(oInfo, nLineNumber, "Invalid Syntax.")
      Return False
    End If

    oVariable = New CExprVariableReference(asWords(2))

    ' Accommodate a declaration of the variable within the "For" statement.
    ' eg.  "For vbX As Integer="
    If asWords(3) = "As" Then
      If asWords.Length < 7 Then
        SetStatus(oInfo, nLineNumber, "Invalid Syntax.")
        Return False
      End If
      If asWords(4) = "Integer" Then asWords(4) = "Int32"
      oType = System.Type.GetType(asWords(4), False, True)
      If oType Is Nothing Then
        oType = System.Type.GetType(FixTypeCase("System." & asWords(4)), False, True)
      End If
      nStartLoopExpr = 5
    Else
      nStartLoopExpr = 3
    End If

    If asWords(nStartLoopExpr) <> "In" Then
      'Missing statement 'In' in ForEach loop
      SetStatus(oInfo, nLineNumber, "'In' expected in 'For Each' statement.")
      Return False
    End If

    'get group expression
    sExpression = String.Join(" ", asWords, nStartLoopExpr + 1, asWords.Length - nStartLoopExpr - 1).Trim
    If sExpression.Length = 0 Then
      SetStatus(oInfo, nLineNumber, "Expression expected.")
      Return False
    End If

    oGroupExpr = TokenizeExpression(sExpression, colVars, oInfo, nLineNumber)
    If oGroupExpr Is Nothing Then
      SetStatus(oInfo, nLineNumber, "Expression expected.")
      Return False
    End If

    Return True

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Find end of While...End While, nest as encountered, identify as enuBlockVBStatements type,
  '           and analyze each While...End While block.
  'Notes:     While statement has condition ahead of code.
  '           If condition is False in first iteration, When loop is skipped.
  '----------------------------------------------------------------------------------------------------
  Private Shared Function TokenizeWhile(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, ByVal nEndLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    Dim nNestDepth As Integer
    Dim nIndex As Integer
    Dim nStart As Integer = -1
    Dim oExpr As CExprBase = Nothing
    Dim oStatements As CStatementBase = Nothing
    Dim sExpression As String

    nStart = -1   ' Start of While with Test condition
    nNestDepth = 0

    ' Navigate lines until an End While is found with nest depth = 0. 
    For nIndex = nStartLine To nEndLine

      Select Case anStatements(nIndex)

        Case enuVBStatements.enuWhile
          nNestDepth += 1

          If nNestDepth = 1 Then
            nStart = nIndex

            ' asWords is the While line's; depth 1 is reached only on the first iteration. An
            ' empty condition becomes an empty literal rather than an error.
            sExpression = String.Join(" ", asWords, 1, asWords.Length - 1).Trim
            If sExpression.Length = 0 Then
              oExpr = New CExprLiteral("")
            Else
              oExpr = TokenizeExpression(sExpression, colVars, oInfo, anLineNumbers(nIndex))
              If oExpr Is Nothing Then
                SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
                Return New CStatementInvalidSyntax(asLines(nIndex))
              End If
            End If

          End If

        Case enuVBStatements.enuEndWhile
          nNestDepth -= 1
          If nNestDepth = 0 Then
            If nStart < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'End While' must be preceded by a matching 'While'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            Else
              oStatements = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)
              GoTo EndWhile

            End If
          End If

      End Select 'Select Case anStatements(nIndex)

    Next nIndex

EndWhile:

    If nNestDepth > 0 Then
      SetStatus(oInfo, anLineNumbers(nIndex), "Missing 'End While'.")
      Return New CStatementInvalidSyntax(asLines(nIndex))
    End If

    nStartLine = nIndex

    Dim oWhile As New CStatementLoop(CStatementLoop.enuLoopType.enuWhile, oExpr, oStatements)
    oWhile.SourceLineNumber = anLineNumbers(nIndex)
    Return oWhile

  End Function


  Private Shared Function TokenizeDo(ByVal asLines() As String, _
               ByVal anStatements() As enuVBStatements, ByVal anLineNumbers() As Integer, _
               ByVal asWords() As String, ByRef nStartLine As Integer, ByVal nEndLine As Integer, _
               ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oInfo As CParseInfo) As CStatementBase
    ' Handles "Do While/Until ... Loop", "Do ... Loop While/Until" and a plain "Do ... Loop",
    ' which keeps enuDoLoop and has no condition. Do While and Do Until count toward nesting
    ' like a plain Do.
    Dim nIndex, nLineNumber As Integer
    Dim nNestDepth As Integer
    Dim nStart As Integer = -1
    Dim oExpr As CExprBase = Nothing
    Dim oStatements As CStatementBase = Nothing
    Dim oDoLoop As CStatementBase = Nothing
    Dim nLoopType As CStatementLoop.enuLoopType = CStatementLoop.enuLoopType.enuDoLoop
    Dim sComment As String = ""
    Dim sExpression As String

    nStart = -1   ' Start of "Do" with Test condition
    nNestDepth = 0

    ' Navigate lines until the matching Loop is found with nest depth = 0. 
    For nIndex = nStartLine To nEndLine

      Select Case anStatements(nIndex)

        Case enuVBStatements.enuDo
          nNestDepth += 1

          If nNestDepth = 1 Then
            nStart = nIndex
            nLineNumber = nIndex
          End If

        Case enuVBStatements.enuLoopWhile, enuVBStatements.enuLoopUntil
          nNestDepth -= 1
          If nNestDepth = 0 Then
            If anStatements(nIndex) = enuVBStatements.enuLoopWhile Then
              nLoopType = CStatementLoop.enuLoopType.enuDoLoopWhile
            ElseIf anStatements(nIndex) = enuVBStatements.enuLoopUntil Then
              nLoopType = CStatementLoop.enuLoopType.enuDoLoopUntil
            End If

            If nStart < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'Loop' must be preceded by a matching 'Do'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            Else
              'Get loop's condition
              asWords = GetWords(asLines(nIndex), sComment)
              'Must be a condition, always check beforehand
              If asWords.Length >= 2 Then
                ' "Loop While x > 0" yields the condition from word 2 on.
                sExpression = String.Join(" ", asWords, 2, asWords.Length - 2).Trim
              Else
                sExpression = ""
              End If

              If sExpression.Length = 0 Then
                SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
                Return New CStatementInvalidSyntax(asLines(nIndex))
              End If

              oExpr = TokenizeExpression(sExpression, colVars, oInfo, anLineNumbers(nIndex))
              If oExpr Is Nothing Then
                SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
                Return New CStatementInvalidSyntax(asLines(nIndex))
              End If

              'Parse loop's statements
              oStatements = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)

              GoTo EndDo
            End If
          End If

        Case enuVBStatements.enuDoWhile, enuVBStatements.enuDoUntil
          nNestDepth += 1 ' should be >= 0
          If nNestDepth = 1 Then
            nStart = nIndex
            If anStatements(nIndex) = enuVBStatements.enuDoWhile Then
              nLoopType = CStatementLoop.enuLoopType.enuDoWhile
            Else
              nLoopType = CStatementLoop.enuLoopType.enuDoUntil
            End If
            If asWords.Length >= 2 Then
              sExpression = String.Join(" ", asWords, 2, asWords.Length - 2).Trim
            Else
              sExpression = ""
            End If

            If sExpression.Length = 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If

            oExpr = TokenizeExpression(sExpression, colVars, oInfo, anLineNumbers(nIndex))
            If oExpr Is Nothing Then
              SetStatus(oInfo, anLineNumbers(nIndex), "Expression expected.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            End If
          End If

        Case enuVBStatements.enuLoop
          nNestDepth -= 1
          If nNestDepth = 0 Then
            If nStart < 0 Then
              SetStatus(oInfo, anLineNumbers(nIndex), "'Loop' must be preceded by a matching 'Do'.")
              Return New CStatementInvalidSyntax(asLines(nIndex))
            Else
              nLineNumber = nIndex 'include this one also
              oStatements = TokenizeLines(asLines, anStatements, anLineNumbers, nStart + 1, nIndex - 1, colVars, 0, oInfo)
              GoTo EndDo
            End If
          End If

      End Select 'Select Case anStatements(nIndex)

    Next nIndex

EndDo:

    If nNestDepth > 0 Then
      SetStatus(oInfo, anLineNumbers(nIndex), "Missing 'Loop'.")
      Return New CStatementInvalidSyntax(asLines(nIndex))
    End If

    nStartLine = nIndex
    oDoLoop = New CStatementLoop(nLoopType, oExpr, oStatements)
    oDoLoop.SourceLineNumber = anLineNumbers(nLineNumber)
    Return oDoLoop

  End Function

  Private Shared Function TokenizeExpression(ByVal sExpr As String, ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                 ByVal oInfo As CParseInfo, ByVal nLineNumber As Integer) As CExprBase
    Dim oRPN As List(Of TypeRPN)

    oRPN = ConvertToRPN(sExpr.ToCharArray, colVars, oInfo, nLineNumber)
    ' The status test also stops here when an earlier step on the same line already failed.
    If oRPN Is Nothing OrElse Not oInfo.oStatus.bOK Then Return Nothing

    Return ConvertRPNToExpr(oRPN, nLineNumber, oInfo)

  End Function

  ''' <summary>
  ''' Shunting-yard conversion. Tokens are read by GetNextToken, so every operator, parenthesis
  ''' and comma must be separated by whitespace; callers pass strings rebuilt with String.Join("
  ''' ", words) from GetWords, which spaces out each symbol. aeListOfTokens is the operator stack
  ''' and alistofterms the output. nNumOfParams is a stack of argument counts, one per open call,
  ''' indexed by nFunctionIndex. Sizing it to the character count is enough because every open
  ''' call needs at least one character for its name.
  ''' </summary>
  Private Shared Function ConvertToRPN(ByVal asChars() As Char, ByVal colVars As SortedList(Of String, TypeDeclInfo), _
                 ByVal oInfo As CParseInfo, ByVal nLineNumber As Integer) As List(Of TypeRPN)
    '"9 * (5 + min(3 * sum(6, 7, 8 * 9.1, 10), 13 / 2)) - 6" is transformed to 
    '9, 5, 3, 6, 7, 8, 9.1, Multiply, 10, Sum, 13, 2, Divide, Min, Add, Multiply, 6, Subtract
    ' This works my linking the count to a Function integer, push on the stack.
    ' when comma, pop off operator, then convert last value to function with parameter count.
    Dim aeListOfTokens As New Stack(Of TypeRPN)
    Dim alistofterms As New List(Of TypeRPN) 'Output array
    Dim nFunctionIndex As Integer = -1
    Dim nNumOfParams() As Integer
    Dim nIndex As Integer = 0
    Dim sToken As String = ""
    Dim nNumChars As Integer = asChars.Length - 1
    Dim bValueAvailable As Boolean = False  'true if a token is only made of a value, not a new expression

    If asChars Is Nothing OrElse asChars.Length <= 0 Then
      SetStatus(oInfo, nLineNumber, "Missing expression.")
      Return Nothing
    End If

    ReDim nNumOfParams(asChars.Length - 1)

    For nIndex = 0 To nNumChars
      sToken = GetNextToken(asChars, nIndex).Trim

      If sToken.Length = 0 Then Continue For

      ' The order of these tests sets priority. Numbers and string literals come first, then
      ' declared variables, so a declared name wins over a constant or external function with
      ' the same spelling. Names that match nothing else end up as zero-argument calls further
      ' down.
      If IsNumber(sToken) Then
        alistofterms.Add(New TypeRPN(sToken, enuTokenType.enuNumeric))
        bValueAvailable = True
      ElseIf IsStringLiteral(sToken) Then
        alistofterms.Add(New TypeRPN(sToken, enuTokenType.enuStringLiteral))
        bValueAvailable = True
      ElseIf IsVariable(sToken, colVars) Then
        '  'Local variable always wins.
        Dim sVariableName As String
        ' The output carries the full field name and the spelling stored with the declaration,
        ' whatever case the source used.
        sVariableName = FixVariableCase(FixVariableNames(sToken), colVars)
        alistofterms.Add(New TypeRPN(sVariableName, enuTokenType.enuVariable))
        bValueAvailable = True
      ElseIf IsOperator(sToken) Then
        ' First, put all operators in stack that are of lower precedence on 
        ' the stack in the output array.  If greater or higher, simply 
        ' stack.
        While aeListOfTokens.Count > 0 AndAlso _
               IsOperator(aeListOfTokens.Peek.sToken) AndAlso _
               LowerPrecedence(sToken, aeListOfTokens.Peek.sToken, bValueAvailable)
          ' Stacked operators are popped while the incoming one does not bind tighter. "(" and
          ' function tokens are not in IsOperator's list, so popping stops at them and a
          ' parenthesised group is never split. Equal precedence also pops, which makes
          ' operators group left to right: "2 ^ 3 ^ 2" becomes 2 3 ^ 2 ^, which is 64.
          alistofterms.Add(aeListOfTokens.Pop())
        End While
        'Handle the addition and subtraction unary operator to convert
        '+A and -A to 0+A and 0-A
        If sToken = "-" OrElse sToken = "+" Then
          ' A sign with no value before it (at the start, or after an operator, "(" or ",") is
          ' unary. A "0" is emitted first so the sign becomes an ordinary binary operator: "a *
          ' -b" gives a 0 b - *, that is a * (0 - b). The sign ranks 50 only when it arrives;
          ' once on the stack it is compared as 8.
          If Not bValueAvailable Then
            alistofterms.Add(New TypeRPN("0", enuTokenType.enuNumeric))
          End If
        End If
        aeListOfTokens.Push(New TypeRPN(sToken, enuTokenType.enuOperator))
        ' "[" is stacked with a "(" above it, so the matching "]" pops only down to that "(" and
        ' leaves "[" behind as a binary operator. "Close [ 1 ]" becomes Close 1 [, the bar
        ' offset of Close by 1.
        If sToken = "[" Then
          aeListOfTokens.Push(New TypeRPN("(", enuTokenType.enuOperator))
        End If
        bValueAvailable = False
      ElseIf IsFunctionWithParenthesis(sToken, asChars, nIndex) Then
        aeListOfTokens.Push(New TypeRPN(sToken, enuTokenType.enuFunction, 0))
        ' Opens a new argument-count entry for this call. The entry is released when the
        ' matching ")" pops the function token.
        nFunctionIndex += 1
        ' Words are joined by single spaces, so a call with no arguments reads "f ( )", and the
        ' three characters after the space that ended the name are "(", " " and ")". When fewer
        ' characters remain, as with "f ( )" at the very end, the else branch also counts zero
        ' arguments.
        If nIndex + 3 < asChars.Length - 1 Then
          If asChars(nIndex + 1) = "(" AndAlso _
            asChars(nIndex + 2) = " " AndAlso _
            asChars(nIndex + 3) = ")" Then
            nNumOfParams(nFunctionIndex) = 0
            bValueAvailable = True 'this is the case of a function without parameters, i.e. "test()"
          Else
            nNumOfParams(nFunctionIndex) = 1
            bValueAvailable = False
          End If
        Else
          nNumOfParams(nFunctionIndex) = 0
          bValueAvailable = True
        End If
      ElseIf IsVBConstant(oInfo, sToken) Then
        alistofterms.Add(New TypeRPN(sToken, enuTokenType.enuNumeric))
        bValueAvailable = True
        'Note: do not catch "-" as part of a name, do not include in IsName().
      ElseIf IsName(sToken, True) Then
        'Assuming this is external function.  Need to validate syntax.remove ":" to find if function
        'some functions may contain background information, ie: "Signal.", "Earning."
        alistofterms.Add(New TypeRPN(sToken, enuTokenType.enuFunction, 0))
        ' A bare name counts as a complete value, like a zero-argument call, so a sign after it
        ' is binary.
        bValueAvailable = True
      ElseIf sToken = "," Then
        'If comma, then there has to be more than one item on the stack
        'for a RPN value and function is is in the stack and is the last
        'element which has parsed and is a function.
        While aeListOfTokens.Count > 0 AndAlso aeListOfTokens.Peek.sToken <> "("
          alistofterms.Add(aeListOfTokens.Pop())
        End While
        'Check if a "(" was found 
        If aeListOfTokens.Count = 0 Then
          SetStatus(oInfo, nLineNumber, "Missing '(', or invalid ','.")
          Return Nothing
        End If
        'Change token to next index in funciton parameter count, add 1 parameter.
        'Check if current function index is valid for encountered ",".
        If nFunctionIndex < 0 Then
          SetStatus(oInfo, nLineNumber, "Expression is not a method, and cannot have an argument list.")
          Return Nothing
        End If
        bValueAvailable = False
        ' A comma flushes operators back to the innermost "(" and adds one argument to the
        ' innermost open call. A comma with no call open, as in "( a , b )", is rejected.
        nNumOfParams(nFunctionIndex) += 1 'increment number of parameters in funciton call

      ElseIf sToken = "(" Then
        aeListOfTokens.Push(New TypeRPN(sToken, enuTokenType.enuOperator))
        bValueAvailable = False
      ElseIf sToken = "]" Then
        'all terms up to the "(" go in the output array.
        While aeListOfTokens.Count > 0 AndAlso aeListOfTokens.Peek.sToken <> "("
          alistofterms.Add(aeListOfTokens.Pop())
        End While
        ' a "(" was not found or parenthesis mismatch.
        If aeListOfTokens.Count = 0 Then
          SetStatus(oInfo, nLineNumber, "Missing '[' or parenthesis mismatch.")
          Return Nothing
        End If
        aeListOfTokens.Pop()
        bValueAvailable = True
      ElseIf sToken = ")" Then
        'all terms up to the "(" go in the output array.
        While aeListOfTokens.Count > 0 AndAlso aeListOfTokens.Peek.sToken <> "("
          alistofterms.Add(aeListOfTokens.Pop())
        End While
        ' a "(" was not found or parenthesis mismatch.
        If aeListOfTokens.Count = 0 Then
          SetStatus(oInfo, nLineNumber, "Missing '(' or parenthesis mismatch.")
          Return Nothing
        End If
        aeListOfTokens.Pop()
        'second, add function to array, need to take care of more than 1 parameter
        If aeListOfTokens.Count > 0 AndAlso aeListOfTokens.Peek.nType = enuTokenType.enuFunction Then
          Dim oTempTypeRPN As TypeRPN = aeListOfTokens.Pop
          oTempTypeRPN.nNumArguments = nNumOfParams(nFunctionIndex)
          alistofterms.Add(oTempTypeRPN)
          nFunctionIndex -= 1
        End If
        bValueAvailable = True
      Else
        SetStatus(oInfo, nLineNumber, "Invalid token '" & sToken & "' in expression.")
        Return Nothing
      End If
    Next nIndex

    While aeListOfTokens.Count > 0
      ' Any "(" still stacked here was never closed.
      If aeListOfTokens.Peek.sToken = "(" Or aeListOfTokens.Peek.sToken = ")" Then
        SetStatus(oInfo, nLineNumber, "Parenthesis mismatch.")
        Return Nothing
      Else
        alistofterms.Add(aeListOfTokens.Pop())
      End If
    End While

    Return alistofterms

  End Function

  Private Shared Function GetNextToken(ByVal asChars() As Char, ByRef nIndex As Integer) As String
    ' Reads one token from nIndex and leaves nIndex on the whitespace that ended it; the
    ' caller's For loop then steps over that whitespace. A token starting with a double quote
    ' keeps absorbing whitespace while it holds an odd number of quotes, so a quoted "a b" stays
    ' one token. Doubled quotes add two and keep the parity. Whitespace at nIndex returns an
    ' empty token, which the caller skips.
    Dim sToken As String = ""
    Dim i As Integer
    Dim nNumChars As Integer = asChars.Length - 1
    Dim bOpenQuotes As Boolean = False
    Dim asChar() As Char

    While nIndex <= nNumChars
      If Not Char.IsWhiteSpace(asChars(nIndex)) Then
        sToken &= asChars(nIndex)
      ElseIf sToken.StartsWith(Chr(34)) Then
        'ignore the quotes
        If nIndex < asChars.Length - 1 AndAlso asChars(nIndex + 1) = Chr(34) Then
          sToken &= asChars(nIndex)
        Else
          'There was a space inside the quotes
          'Check if number of quotes is even, meaning we are outside.
          Dim nQuoteCount As Integer = 0
          asChar = sToken.ToCharArray
          For i = 0 To asChar.Length - 1
            If asChar(i) = Chr(34) Then
              nQuoteCount += 1
            End If
          Next i
          ' An even count means the literal is closed, so this whitespace ends it. A token
          ' holding only its opening quote and a letter has one quote and continues; after its
          ' closing quote it has two and stops.
          If nQuoteCount Mod 2 = 0 Then
            Return sToken
          Else
            sToken &= asChars(nIndex)
          End If
        End If
      Else
        Return sToken
      End If
      nIndex += 1
    End While

    Return sToken

  End Function

  ''' <summary>
  ''' Builds the expression tree in place over an array parallel to the RPN list, where each slot
  ''' holds a finished subexpression or Nothing. An operator takes the nearest filled slot to its
  ''' left as its right operand and the next filled one as its left operand. It stores the result
  ''' in the left operand's slot and clears the right one. For "a - b * c" the RPN is a b c * -:
  ''' "*" puts b * c into slot 1 and clears slot 2, then "-" puts a - (b * c) into slot 0. A
  ''' well-formed expression therefore ends with its result in slot 0 and every other slot empty.
  ''' </summary>
  Private Shared Function ConvertRPNToExpr(ByVal oRPN As List(Of TypeRPN), ByVal nLineNumber As Integer, _
                  ByVal oInfo As CParseInfo) As CExprBase
    Dim nIndex, nArgIndex, nGatherChartIDX, nIndex2, nParam As Integer
    Dim argumentExpressions() As CExprBase
    Dim oRPNExpressions(oRPN.Count - 1) As CExprBase 'Object containing RPN as expressions
    Dim eOperator As CExprOperator.enuOperator
    Dim n As Integer

    ' Find function calls, gather parameters.
    ' Find variables and operator, gather parameters.
    For nIndex = 0 To oRPN.Count - 1
      Select Case oRPN(nIndex).nType
        Case enuTokenType.enuOperator
          'Create the desired operator
          'Find next two expressions in case of "+" or other binary
          'operators, but "not" only has one operand.
          eOperator = OperatorToEnum(oRPN(nIndex).sToken)

          'Look for right expression index, at the nIndex-1 position or before.
          For nIndex2 = nIndex - 1 To 0 Step -1
            If Not oRPNExpressions(nIndex2) Is Nothing Then
              Exit For
            End If
          Next nIndex2
          If eOperator <> CExprOperator.enuOperator.enuNot Then
            'Look for left expression index, at the nIndex2-1 position or before.
            For nGatherChartIDX = nIndex2 - 1 To 0 Step -1
              If Not oRPNExpressions(nGatherChartIDX) Is Nothing Then
                Exit For
              End If
            Next nGatherChartIDX
            If nGatherChartIDX < 0 OrElse nIndex2 < 0 OrElse nGatherChartIDX >= nIndex2 Then
              SetStatus(oInfo, nLineNumber, "Syntax error, missing operand.")
              Return Nothing
            End If
            oRPNExpressions(nGatherChartIDX) = New CExprOperator(oRPNExpressions(nGatherChartIDX), eOperator, oRPNExpressions(nIndex2))
            oRPNExpressions(nIndex2) = Nothing
          Else
            If nIndex2 < 0 Then
              SetStatus(oInfo, nLineNumber, "Syntax error, missing operand.")
              Return Nothing
            End If
            ' "Not" has one operand, so an empty literal fills the left side and the node keeps
            ' the same two-operand shape.
            oRPNExpressions(nIndex2) = New CExprOperator(New CExprLiteral(""), eOperator, oRPNExpressions(nIndex2))
          End If
        Case enuTokenType.enuFunction
          'Create the desired function and assign parameters to it.
          ReDim argumentExpressions(oRPN(nIndex).nNumArguments - 1)

          'Loop for each parameter using the arrays from last to first.
          nArgIndex = nIndex
          ' Arguments are collected from last to first by walking left over filled slots, so
          ' they keep source order. The call lands in the slot of its first argument. With no
          ' arguments this loop never runs, nArgIndex stays at nIndex, and the call takes its
          ' own slot.
          For nParam = oRPN(nIndex).nNumArguments - 1 To 0 Step -1
            For nArgIndex = nArgIndex - 1 To 0 Step -1
              If Not oRPNExpressions(nArgIndex) Is Nothing Then
                Exit For
              End If
            Next nArgIndex
            If nArgIndex < 0 Then
              SetStatus(oInfo, nLineNumber, "Syntax error, missing operands for function.")
              Return Nothing
            End If
            'assign argument starting with the last 
            argumentExpressions(nParam) = oRPNExpressions(nArgIndex)
            oRPNExpressions(nArgIndex) = Nothing
          Next nParam

          oRPNExpressions(nArgIndex) = New CExprFunctionCall(oRPN(nIndex).sToken, argumentExpressions)

        Case enuTokenType.enuNumeric
          oRPNExpressions(nIndex) = New CExprLiteral(oRPN(nIndex).sToken)
        Case enuTokenType.enuStringLiteral
          oRPNExpressions(nIndex) = New CExprLiteral(oRPN(nIndex).sToken)
        Case enuTokenType.enuVariable
          oRPNExpressions(nIndex) = New CExprVariableReference(oRPN(nIndex).sToken)

        Case Else
          SetStatus(oInfo, nLineNumber, "Syntax error: enuTokenType not implemented: " & oRPN(0).nType)
          Return Nothing
      End Select
    Next nIndex

    ' Make sure we found one expression
    If oRPNExpressions Is Nothing OrElse oRPNExpressions(0) Is Nothing Then
      SetStatus(oInfo, nLineNumber, "Syntax error: no valid expression found.")
      Return New CExprLiteral("0")
    End If

    ' Make sure all the expressions are gone!
    For n = 1 To oRPNExpressions.Length - 1
      If Not (oRPNExpressions(n) Is Nothing) Then
        SetStatus(oInfo, nLineNumber, "Syntax error: invalid expression.")
      End If
    Next n

    oRPNExpressions(0).SetUnassignedLineNumbers(nLineNumber)

    Return oRPNExpressions(0)

  End Function

  ''' <summary>
  ''' Splits a line into words and returns its comment through sComment. Every symbol outside a
  ''' string literal gets a space on each side, except an "&amp;" that starts an "&amp;H" or
  ''' "&amp;O" literal. So x=(a+"b,c") comes out as x, =, (, a, +, "b,c", ).
  ''' </summary>
  Private Shared Function GetWords(ByVal sLine As String, ByRef sComment As String) As String()
    Dim nIndex As Integer
    Dim nPos As Integer
    Dim asWords() As String

    Dim asSymbols() As Char = "^+-*/\&<>={}()[],:#".ToCharArray
    Dim aInStr() As String
    Dim anInStr() As String = {}
    Dim bLiteralFound As Boolean
    Dim bOpen As Boolean = False
    Dim i, j As Integer
    Dim sPart As String

    sComment = GetComment(sLine)
    bLiteralFound = (sLine.IndexOf(""""c, 0) >= 0)
    i = 0
    j = sLine.IndexOfAny(asSymbols, 0)
    While j >= 0
      If bLiteralFound Then
        Do
          nPos = sLine.IndexOf(Chr(34), i)
          If nPos >= 0 Then
            If nPos <= j Then
              ' bOpen flips on each quote up to the symbol at j, which tells whether that symbol
              ' lies inside a literal and must be left alone.
              bOpen = Not bOpen
            End If
            i = nPos + 1
          End If
        Loop While nPos >= 0 AndAlso nPos <= j
        i = j
      End If
      If Not bOpen Then
        sPart = sLine.Substring(j, 1)
        If sPart <> "&" OrElse (StrComp(sLine.Substring(j, 2), "&H", CompareMethod.Text) <> 0 AndAlso _
                   StrComp(sLine.Substring(j, 2), "&O", CompareMethod.Text) <> 0) Then
          sLine = sLine.Substring(0, j) & " " & sPart & " " & sLine.Substring(j + 1)

        End If

        ' After the insert the symbol sits at j + 1 with a space after it, so the search resumes
        ' at j + 2.
        j = sLine.IndexOfAny(asSymbols, j + 2)

      Else
        j = sLine.IndexOfAny(asSymbols, j + 1)
      End If

    End While

    'find the symbols outside of quotes
    'create list of words outside quotes and between symbols
    'varA  =       (bgig ) 'comment    => varA,=,(,bgig,)
    aInStr = sLine.Split(""""c)
    ' After splitting on quotes, even entries lie outside literals and odd ones inside; only the
    ' even ones are normalized.
    For i = 0 To aInStr.Length - 1 Step 2
      If aInStr(i).Length > 0 Then
        ' Repeated until nothing changes: tabs become spaces, then runs of spaces collapse to
        ' one.
        aInStr(i) = InfiniteReplace(aInStr(i), vbTab, " ")
        aInStr(i) = InfiniteReplace(aInStr(i), "  ", " ")
        ' Symbol spacing broke compound operators apart, e.g. "+=" into "+ =" and "<>" into "<
        ' >"; these lines rejoin them.
        aInStr(i) = aInStr(i).Replace("^ =", "^=")
        aInStr(i) = aInStr(i).Replace("* =", "*=")
        aInStr(i) = aInStr(i).Replace("/ =", "/=")
        aInStr(i) = aInStr(i).Replace("\ =", "\=")
        aInStr(i) = aInStr(i).Replace("+ =", "+=")
        aInStr(i) = aInStr(i).Replace("- =", "-=")
        aInStr(i) = aInStr(i).Replace("& =", "&=")
        aInStr(i) = aInStr(i).Replace("> >", ">>")
        aInStr(i) = aInStr(i).Replace("< <", "<<")
        aInStr(i) = aInStr(i).Replace("< >", "<>")
        aInStr(i) = aInStr(i).Replace("> =", ">=")
        aInStr(i) = aInStr(i).Replace("= >", "=>")
        aInStr(i) = aInStr(i).Replace("< =", "<=")
        aInStr(i) = aInStr(i).Replace("= <", "=<")
      End If
    Next i

    For i = 0 To aInStr.Length - 1
      If i Mod 2 = 0 Then
        If aInStr(i).Length > 0 Then

          asWords = aInStr(i).Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
          nIndex = anInStr.Length
          ReDim Preserve anInStr(anInStr.Length + asWords.Length - 1)
          Array.ConstrainedCopy(asWords, 0, anInStr, nIndex, asWords.Length)

        End If
      Else
        ' A literal starts a new word unless it follows an empty outside part, which is what
        ' lies between the two halves of a doubled quote. The text "a""b" in quotes splits into
        ' "", a, "", b, "" and is rebuilt as the single word "a""b".
        If i = 0 OrElse aInStr(i - 1).Length > 0 OrElse anInStr.Length = 0 Then
          'Add a blank element
          ReDim Preserve anInStr(anInStr.Length)
          anInStr(anInStr.Length - 1) = ""
        End If
        anInStr(anInStr.Length - 1) &= """" & aInStr(i) & """"
      End If
    Next i

    Return anInStr

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Returns the comment of a line, starting at the first unquoted apostrophe, and removes it
  '           from the line.
  '----------------------------------------------------------------------------------------------------
  Public Shared Function GetComment(ByRef sLine As String) As String
    ' sLine is ByRef. The comment, starting at the first unquoted apostrophe and including it,
    ' is cut off, and the rest is trimmed. Each quote flips the in-string state, so doubled
    ' quotes leave it unchanged.
    Dim sNativeExceptionInfo As String = String.Empty
    Dim asChar() As Char
    Dim bInQuotes As Boolean

    Try
      Dim sComment As String = ""
      asChar = sLine.ToCharArray
      For i As Integer = 0 To asChar.Length - 1
        If asChar(i) = Chr(34) Then
          bInQuotes = Not bInQuotes
        ElseIf Not bInQuotes AndAlso asChar(i) = "'"c Then
          sComment = sLine.Substring(i)
          sLine = sLine.Substring(0, i).Trim
          Exit For
        End If
      Next i
      GetComment = sComment
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
    End Try

  End Function

  Private Shared Function InfiniteReplace(ByVal sLine As String, ByVal sSearch As String, ByVal sReplace As String) As String
    ' String.Replace makes one pass and can leave new matches: three spaces replaced pairwise
    ' become two. The loop repeats until the text stops changing, so sSearch must not occur
    ' within sReplace or it never ends.
    Dim sTemp As String

    sTemp = sLine
    Do
      sLine = sTemp
      sTemp = sLine.Replace(sSearch, sReplace)
    Loop While sTemp <> sLine

    Return sTemp

  End Function

  Private Shared Function IsStringLiteral(ByVal sToken As String) As Boolean
    Dim asChars() As Char

    ' Needs a double quote at both ends after trimming; a lone quote fails the length test.
    asChars = sToken.Trim.ToCharArray
    If sToken.Length < 2 OrElse Not (asChars(0) = """" AndAlso asChars(asChars.Length - 1) = """") Then
      Return False
    Else
      Return True
    End If

  End Function

  Friend Shared Function IsName(ByVal sToken As String, ByVal bAllowDots As Boolean) As Boolean
    Dim asChar() As Char
    Dim i As Integer
    Dim bNonUnderlineCharFound As Boolean

    ' Callers must not pass an empty string, because the first character is read without a
    ' length check. A name starts with a letter or underscore. Dots are allowed only with
    ' bAllowDots and never as the last character, so "Signal.Type" passes and "x." does not. A
    ' name of underscores only, or one longer than 1023 characters, is rejected.
    asChar = sToken.ToCharArray

    '     We could start with underline but then it would have to have a second character which is not
    If Not (Char.IsLetter(asChar(0)) Or asChar(0) = "_"c) Then
      Return False
    End If

    For i = 1 To asChar.Length - 1
      If Not (Char.IsLetterOrDigit(asChar(i)) Or asChar(i) = "_"c) Then
        If asChar(i) = "." AndAlso bAllowDots AndAlso (i < asChar.Length - 1) Then

        Else
          Return False
        End If
      End If
    Next i

    'problem here is that the string must include at least one non-underline
    'CHECKING FOR THIS CONDITION

    If asChar(0) = "_"c Then
      bNonUnderlineCharFound = False 'initialize with assumption that only "_" characters exist
      For i = 1 To asChar.Length - 1
        If Char.IsLetterOrDigit(asChar(i)) Then
          bNonUnderlineCharFound = True
          Exit For
        End If

      Next i

      If Not bNonUnderlineCharFound Then Return False

    End If

    If sToken.Length > 1023 Then
      Return False
    End If

    Return True

  End Function

  Private Shared Function IsVariable(ByVal sToken As String, ByVal colVars As SortedList(Of String, TypeDeclInfo)) As Boolean
    ' A declared name counts only without dots. O, H, L, C and V are mapped to Open, High, Low,
    ' Close and Volume before the lookup.
    If Not colVars.ContainsKey(FixVariableNames(sToken)) OrElse Not IsName(sToken, False) Then
      Return False
    End If

    Return True

  End Function

  Private Shared Function IsFunctionWithParenthesis(ByVal sToken As String, ByVal asChars() As Char, ByVal nIndex As Integer) As Boolean
    ' nIndex is on the whitespace after the name, so "(" is expected at nIndex + 1, as in "f ( x
    ' )".
    If nIndex + 1 < asChars.Length AndAlso _
       IsName(sToken, True) AndAlso _
       asChars(nIndex + 1) = "(" Then
      Return True
    Else
      Return False
    End If

  End Function

  Private Shared ms_CultureEnUS As System.Globalization.CultureInfo
  ''' <summary>
  ''' Tried in order: IsNumeric in the current culture, a Single parse with en-US, then a trailing
  ''' type character on otherwise numeric text such as "10i" or "5%". Option Compare Text makes
  ''' the suffix test ignore case.
  ''' </summary>
  Friend Shared Function IsNumber(ByVal sToken As String) As Boolean
    'Makes sure we use the "." as a decimal separator, regardless of the user's culture.
    If ms_CultureEnUS Is Nothing Then ms_CultureEnUS = New Global.System.Globalization.CultureInfo("en-US")

    'Special case, scientific: "1.234E-12" won't be accepted by VB IsNumeric method.
    If IsNumeric(sToken) Then
      Return True
    End If

    '    Then try parsing it with the en-US culture.
    Dim singleData As Single
    ' Using en-US here means "." is accepted as the decimal point even where the current culture
    ' uses a comma.
    If Single.TryParse(sToken, Global.System.Globalization.NumberStyles.Any, ms_CultureEnUS, singleData) Then
      Return True
    End If

    'IsNumeric() will return False when encountering a type character or &H,
    'so check for them manually
    If sToken.Length >= 2 Then
      Dim sTemp As String 'dud token
      Dim sEnd As String 'possible token
      sTemp = sToken.Substring(0, sToken.Length - 1)
      If Not IsNumeric(sTemp) Then Return False

      sEnd = sToken.Substring(sToken.Length - 1)
      Select Case sEnd
        Case "s", "i", "%", "l", "&", "f", "!", "r", "#", "d"
          Return True
        Case Else
          If sTemp.StartsWith("&H") Then Return True
      End Select
    End If

    'Default, the token is not a number
    Return False

  End Function

  Private Shared Function IsComment(ByVal sLine As String) As Boolean
    Return sLine.StartsWith("'")
  End Function

  Private Shared Function IsAssignment(ByVal asWords() As String, ByRef nAssignment As Integer) As Boolean
    Dim nParentheses As Integer = 0
    Dim i As Integer

    '    Find "=" but ignore "=" inside parenthesis.  Also,
    '    Accept any word ending with "=", like "+=", "-=", ...
    nAssignment = -1
    For i = 1 To asWords.Length - 1  'We know that asWords(0) is the variable being assigned.
      If asWords(i) = "(" Then

        nParentheses += 1

      ElseIf asWords(i) = ")" Then

        nParentheses -= 1

      ElseIf nParentheses = 0 Then
        'Either simple assignement or operator assignment
        'Only continue searching if the "=" is not part of parenthesis, i.e. for array declarations
        If asWords(i) = "=" OrElse asWords(i).EndsWith("=") Then
          ' Takes the first word outside parentheses that ends in "=", including "<=" and ">=".
          ' So "a <= b" on its own line is classified as an assignment and then reported by
          ' TokenizeAssignment. Scanning starts at word 1, so word 0 is never taken as the
          ' operator.
          nAssignment = i
          Return True
        End If

      End If
    Next i

    Return False

  End Function

  Private Shared Function UsesBaroffset(ByVal oExpr As CExprBase) As Boolean

    ' Searches the whole tree depth-first through TopExpressions.
    If TypeOf oExpr Is CExprOperator AndAlso _
        CType(oExpr, CExprOperator).Operand = CExprOperator.enuOperator.enuBarOffset Then
      'The expression is the [] operator
      Return True
    End If

    'Check each component of the expression to verify if use of baroffset
    For Each oSubExpr As CExprBase In oExpr.TopExpressions
      If UsesBaroffset(oSubExpr) Then Return True
    Next oSubExpr

    'Nothing returned, ok to continue
    Return False

  End Function

  Private Shared Function IsReservedKeyword(ByVal oInfo As CParseInfo, ByVal sName As String, ByVal oReturnType As System.Type) As Boolean

    Select Case sName
      'List of data fields removed from the keyword list
      'Case computed fields and user cannot assign these variables
      Case "Open", "High", "Low", "Close", "Volume", "Bar"  'C_STR_OPEN, C_STR_HIGH, C_STR_LOW, C_STR_CLOSE, C_STR_VOLUME...
        Return True
      Case "Signal", "LongSignal", "ShortSignal", "ExitSignal"  'C_STR_SIGNAL, C_STR_LONG_SIGNAL, C_STR_SHORT_SIGNAL, C_STR_EXIT_SIGNAL
        'Method
        Return True
      Case "NumRec"
        'NumRec is a keyword added to the keyword lists, may cause problem if same named variable exist in analysis and script
        Return True
      ' The return variable's name for oReturnType is reserved as well; this case is evaluated
      ' on every call.
      Case GetReturnVarName(oReturnType)
        Return True
    End Select

    If oInfo.delIsNETKeyword IsNot Nothing AndAlso oInfo.delIsNETKeyword(sName) Then Return True
    If oInfo.delIsOmniLanguageKeyword IsNot Nothing AndAlso oInfo.delIsOmniLanguageKeyword(sName) Then Return True

    Return False

  End Function

  Private Shared Function IsVBConstant(ByVal oInfo As CParseInfo, ByVal sToken As String) As Boolean

    Dim bConstant As Boolean = False
    Dim oType As System.Type
    If oInfo.delIsNETConstant IsNot Nothing Then
      bConstant = oInfo.delIsNETConstant(sToken, oType)
    End If

    Return bConstant

  End Function

  Private Shared Function IsOperator(ByVal sToken As String) As Boolean
    ' Each operator sits between ";" delimiters and the token is searched as ";token;", so "<"
    ' never matches inside "<<" or "<=". The comparison ignores case. "(", "," and ")" are
    ' absent and handled by the tokenizer itself.
    Return InStr(";+;-;*;/;\;&;^;>>;<<;<;>;=;>=;=>;<=;=<;<>;Mod;Not;And;AndAlso;Or;OrElse;XOR;To;[;", ";" & sToken & ";", CompareMethod.Text) > 0
  End Function

  Private Shared Function OperatorToEnum(ByVal sToken As String) As CExprOperator.enuOperator
    ' Option Compare Text makes these cases ignore case, so an "Or" accepted by IsOperator meets
    ' "OR" here.
    Select Case sToken
      Case "+" : Return CExprOperator.enuOperator.enuAdd
      Case "-" : Return CExprOperator.enuOperator.enuSubstract
      Case "*" : Return CExprOperator.enuOperator.enuMultiply
      Case "/" : Return CExprOperator.enuOperator.enuDivide
      Case "\" : Return CExprOperator.enuOperator.enuIntDivide
      Case "^" : Return CExprOperator.enuOperator.enuPowerOf
      Case "<<" : Return CExprOperator.enuOperator.enuBitwiseShiftLeft
      Case ">>" : Return CExprOperator.enuOperator.enuBitwiseShiftRight
      Case "Mod" : Return CExprOperator.enuOperator.enuModulo
      Case "And" : Return CExprOperator.enuOperator.enuAND
      Case "AndAlso" : Return CExprOperator.enuOperator.enuANDALSO
      Case "OR" : Return CExprOperator.enuOperator.enuOR
      Case "OrElse" : Return CExprOperator.enuOperator.enuORELSE
      Case "XOR" : Return CExprOperator.enuOperator.enuXOR
      Case "Not" : Return CExprOperator.enuOperator.enuNot
      Case ">" : Return CExprOperator.enuOperator.enuLarger
      Case ">=" : Return CExprOperator.enuOperator.enuLargerOrEqual
      Case "=" : Return CExprOperator.enuOperator.enuEqual
      Case "<" : Return CExprOperator.enuOperator.enuSmaller
      Case "<=" : Return CExprOperator.enuOperator.enuSmallerOrEqual
      Case "<>" : Return CExprOperator.enuOperator.enuUnEqual
      Case "&" : Return CExprOperator.enuOperator.enuConcatenate
      Case "[" : Return CExprOperator.enuOperator.enuBarOffset
      Case "To" : Return CExprOperator.enuOperator.enuSelectCaseTo
      Case Else : Return CExprOperator.enuOperator.enuNone
    End Select
  End Function

  Private Shared Function LowerPrecedence(ByVal sToken1 As String, ByVal sToken2 As String, _
                  ByVal bPriorTokenIsValue As Boolean) As Boolean
    ' True means the stacked sToken2 must be output before sToken1 is pushed. The incoming token
    ' uses bPriorTokenIsValue to tell a unary sign from a binary one; a stacked sign is always
    ' ranked as binary.
    Dim nLevel1, nLevel2 As Integer

    nLevel1 = OperatorPrecendence(sToken1, bPriorTokenIsValue)
    nLevel2 = OperatorPrecendence(sToken2, True)

    'Higher number = higher precedence.  On equal precedence, first come - first serve, except for "Not"
    If nLevel1 < nLevel2 Then
      Return True
    ElseIf nLevel1 = nLevel2 AndAlso sToken1 <> "Not" Then
      ' Ties pop, which groups left to right. "Not" is the exception and stacks, so in "Not Not
      ' x" the inner one applies first.
      Return True
    Else
      Return False
    End If

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Determine precedence for given token.  When equal, priority is first come- first serve.
  '           Operators (in order of priority) as follows:
  ' ----------------------------------------------------------------------------------------
  ' Operators                                Precedence(High is higher)
  ' ----------------------------------------------------------------------------------------
  ' [                                        13: Bar offset
  ' ^                                        12: Exponentiation
  ' * /                                      11: Multiplication and Division
  ' \                                        10: Integer Division
  ' Mod                                      9: Modulo/remainder
  ' + -                                      8: Plus and Minus (50 as unary negation)
  ' &                                        7: Concatenation
  ' >> <<                                    6: Bitwise shift
  ' = <> < <= =< > >= =>                     5: Relational
  ' Not                                      4: Logical negation
  ' And AndAlso                              3: Logical AND
  ' Or OrElse                                2: Logical OR
  ' Xor                                      1: Logical exclusion
  ' To                                       -1: Range in Select Case
  '----------------------------------------------------------------------------------------------------
  Private Shared Function OperatorPrecendence(ByVal sToken As String, ByVal bPriorTokenIsValue As Boolean) As Integer
    ' "Not" ranks below the relational operators, so "Not a = b" means Not (a = b). "To" ranks
    ' lowest, so "1 + 2 To 5" means (1 + 2) To 5. Unknown tokens rank 0.
    Select Case sToken
      Case "["
        Return 13
      Case "^"
        Return 12
      Case "*", "/"
        Return 11
      Case "\"
        Return 10
      Case "Mod"
        Return 9
      Case "+", "-"
        If bPriorTokenIsValue Then
          Return 8
        Else
          'Negation token has the highest priority
          Return 50
        End If
      Case "&"
        Return 7
      Case ">>", "<<"
        Return 6
      Case "=", "<>", "<", "<=", "=<", ">", ">=", "=>"
        Return 5
      Case "Not"
        Return 4
      Case "And", "AndAlso"
        Return 3
      Case "Or", "OrElse"
        Return 2
      Case "XOR"
        Return 1
      Case "To"       ' in select case statement
        Return -1
      Case Else
        Return 0
    End Select

  End Function

  Private Shared Function FixVariableNames(ByVal sVariable As String) As String
    'Translate short names of the data fields
    Select Case sVariable
      ' Option Compare Text makes lower-case letters map too, so "c" also becomes "Close".
      Case "O" : Return "Open"
      Case "H" : Return "High"
      Case "L" : Return "Low"
      Case "C" : Return "Close"
      Case "V" : Return "Volume"
    End Select

    Return sVariable

  End Function

  Private Shared Sub FixFunctionNames(ByVal oVBA As CStatements, ByVal delTranslate As CParser.DelegateTranslateFunctionName)

    ' "Signal(...)" becomes "Signal.Type(Bar, ...)". ExitLevel and ProfitLevel take their
    ' Signal-prefixed names and get Bar as their only argument when called with none. Other
    ' names go through the translate delegate when one is set. A resulting name that starts with
    ' "plot" and does not end in "trendline" gets a leading underscore: "Plot" becomes "_Plot"
    ' while "PlotTrendline" is unchanged.
    For Each oExpr As CExprBase In oVBA.Expressions
      If TypeOf oExpr Is CExprFunctionCall Then
        Dim sNewName As String = ""
        Dim oFunct As CExprFunctionCall = oExpr
        Dim oParams() As CExprBase = oFunct.TopExpressions
        Dim oAdditionalParams() As CExprBase = Nothing

        Select Case oFunct.FunctionName
          Case "Signal"
            sNewName = "Signal.Type"
            CExprBase.AddExpressions(oAdditionalParams, New CExprVariableReference("Bar"))
          Case "ExitLevel", "Signal.ExitLevel"
            sNewName = "Signal.ExitLevel"
            If oFunct.NumParameters = 0 Then
              CExprBase.AddExpressions(oAdditionalParams, New CExprVariableReference("Bar"))
            End If
          Case "ProfitLevel", "Signal.ProfitLevel"
            sNewName = "Signal.ProfitLevel"
            If oFunct.NumParameters = 0 Then
              CExprBase.AddExpressions(oAdditionalParams, New CExprVariableReference("Bar"))
            End If
          Case Else
            If delTranslate IsNot Nothing Then
              sNewName = delTranslate(oFunct.FunctionName, True)
              'This is the appropriate location to distinguish send Plot() statements
              'to the usrGraph excel interface within the TO_RGB function.  We only add the
              'underscore if the word plot is used and not the word trendline at the end.
              'If the function used is plotTrendline, then the coloring will be dynamic based
              'on the existing or non-existing of the trendline.
              'If we put the underscore in front of the plot as we did, then the coloring will be
              'very static and not change as the trendline changes from being plotted or not being
              'plotted.
              If sNewName.ToLower.StartsWith("plot") AndAlso Not sNewName.ToLower.EndsWith("trendline") Then
                sNewName = "_" & sNewName
              End If
            ElseIf oFunct.FunctionName.ToLower.StartsWith("plot") AndAlso Not oFunct.FunctionName.ToLower.EndsWith("trendline") Then
              sNewName = "_" & oFunct.FunctionName
            End If
        End Select

        ' The added parameters come first, so Bar becomes argument 0, ahead of the original
        ' arguments.
        CExprBase.AddExpressions(oAdditionalParams, oParams)
        oFunct.TopExpressions = oAdditionalParams

        ' An empty new name keeps the original one.
        If sNewName.Length > 0 Then oFunct.FunctionName = sNewName
      End If
    Next

  End Sub

  '----------------------------------------------------------------------------------------------------
  'Purpose:	Rule that converts the bar-offset operator applied to "Bar" (e.g. "Bar[1]") into a
  '           subtraction.
  '----------------------------------------------------------------------------------------------------
  Private Shared Sub FixBarDereference(ByVal oVBA As CStatements)
    ' "Bar[1]" becomes "Bar - 1" by switching the operator in place. Only entries of
    ' oVBA.Expressions that are themselves operators are examined; their operands are not
    ' searched.
    Dim nIndex As Integer
    Dim oExpressions() As CExprBase = oVBA.Expressions

    For nIndex = 0 To oExpressions.Length - 1
      If TypeOf oExpressions(nIndex) Is CExprOperator Then
        With CType(oExpressions(nIndex), CExprOperator)
          If .Operand = CExprOperator.enuOperator.enuBarOffset AndAlso _
             .LeftExpression.GenerateCode = "Bar" Then

            .Operand = CExprOperator.enuOperator.enuSubstract
          End If
        End With
      End If
    Next

  End Sub

  Private Shared Function FixVariableCase(ByVal sVariable As String, ByVal colVars As SortedList(Of String, TypeDeclInfo)) As String
    ' colVars ignores case, so this returns the name as stored with its declaration rather than
    ' as typed.
    If colVars.ContainsKey(sVariable) Then
      Return colVars.Item(sVariable).sVarName
    Else
      Return sVariable
    End If
  End Function

  Private Shared Function FixTypeCase(ByVal sType As String) As String
    ' Capitalizes the first letter of each dotted part and lowers the rest: "system.int32"
    ' becomes "System.Int32".
    Dim asWords() As String = sType.Split(CChar("."))
    For i As Integer = 0 To asWords.Length - 1
      asWords(i) = asWords(i).ToLower
      Mid(asWords(i), 1, 1) = Mid(asWords(i), 1, 1).ToUpper
    Next i
    Return String.Join(".", asWords)
  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:   Debug function to verify a RNP array
  '           does not contain  nested expressions, ie) 11 * (sum(5) - 8)
  '----------------------------------------------------------------------------------------------------
  Private Shared Function DumpRPN(ByVal oRPN As List(Of TypeRPN)) As String
    Dim s As String = ""
    Dim i As Integer

    For i = 0 To oRPN.Count - 1
      s &= oRPN(i).sToken & " "
    Next i
    Return s.Trim

  End Function


  '----------------------------------------------------------------------------------------------------
  'Purpose:   Debug function to list the expressions of a CStatements object, one per line.
  '----------------------------------------------------------------------------------------------------
  Friend Shared Function DumpExpressionsFromStatements(ByVal oVBA As CStatements) As String
    Dim s As String = ""
    Dim i As Integer
    Dim oExpressions() As CExprBase

    oExpressions = oVBA.Expressions
    For i = 0 To oExpressions.Length - 1
      s &= oExpressions(i).ToString() & vbCrLf
    Next i
    Return s.Trim

  End Function

  '----------------------------------------------------------------------------------------------------
  'Purpose:	Debug function to verify the eVBAStatements array is ok.
  '----------------------------------------------------------------------------------------------------
  Friend Shared Function DumpTokens(ByVal oVBA As CStatements) As String
    Dim i As Integer
    Dim s As String = ""
    Dim oStatements() As CStatementBase

    oStatements = oVBA.Statements
    For i = 0 To oStatements.Length - 1
      s &= oStatements(i).ToString & vbCrLf
    Next i
    Return s.Trim

  End Function

End Class
