' Provides the text routines a script parser uses to read script lines, match brackets and quotes,
' split expressions on operators, swap names, record errors and emit small pieces of Visual Basic
' code. The shared functions work on plain strings and call one another. The instance members
' share per-parse state: a case-insensitive map from each trimmed script line to its line
' number(s), a sorted number-to-line list, keyword pairs such as H/High, collected errors and
' loop-condition names. InitLineNumberAndCheckReturn must fill that map before AddToErrors,
' FindOriLineNum, GetEndLineForInequation or IsExpInOriFile can find anything. Option Compare Text
' makes plain string =, <> and Select Case comparisons ignore case, so a mixed-case case label
' such as "plotVolume" still matches a lowered name.
Option Compare Text

Imports NetEdit = Editor
Imports ZenveLor

Public Class CParserUtils
   ''' <summary>
   ''' Prefix of every generated helper function name. GetTheLargest builds names such as
   ''' _NAFunctionExp1Largest from it, and GetInternalFnNameOnly searches lines for it to recover
   ''' those names.
   ''' </summary>
   Public Const FUNCNAME As String = "_NAFunction"

   Dim gbDebug As Boolean = True

   ''//////// public variables:

   Public Const EXPARRVAR As String = "_NAExpArrVar"
   ''' <summary>
   ''' These prefixes name generated variables. TempVarName and TempArrayVarName increment a ByRef
   ''' counter first and then append it, so a counter of 4 yields "_NAExpVar5". AddToErrors and
   ''' FindOriLines test for LANGARRVAR so that such internal names are not quoted back to the user
   ''' as if the user had written them.
   ''' </summary>
   Public Const EXPVAR As String = "_NAExpVar"
   Public Const LANGARRVAR As String = "_NAArrVar"
   Public Const LANGVAR As String = "_NAVar"
   Public Const LANGLOOP As String = "_NALoopVar"
   Public Const EXPLOOP As String = "_NAExpLoopVar"
   Public Const BOOLVAR As String = "_NABoolVar"

   ''' <summary>
   ''' Single shared instance returned by GetInstance; the constructor also assigns it, so the most
   ''' recently built instance is the one handed out.
   ''' </summary>
   Private Shared moUtils As CParserUtils

   ''///////- Maps a line in the original file (key) to its line number
   Dim moOriFile As New Hashtable(New System.Collections.CaseInsensitiveHashCodeProvider, New System.Collections.CaseInsensitiveComparer)
   ''' <summary>
   ''' Maps each script line number to its trimmed text. InitLineNumberAndCheckReturn fills it in
   ''' order, giving each physical line that was folded into a continued line an empty entry.
   ''' GetEndLineForInequation walks it by index.
   ''' </summary>
   Dim moSortedOriFile As New SortedList(New System.Collections.CaseInsensitiveComparer)

   ''/////// for bar array: sort in Variable
   Private moArrVarNamesList As SortedList

   ''//// combined optimization list
   Dim moCombinedOptLists As New SortedList(New System.Collections.CaseInsensitiveComparer)

   ''/////// collect all keywords in the Sorted List.
   Dim moKeyWordTable As New SortedList(New System.Collections.CaseInsensitiveComparer)

   ''' <summary>
   ''' Error strings shaped like Line:3;9;"expr", description. The numbers after "Line:" are every
   ''' script line that holds the same text.
   ''' </summary>
   Dim moErrors As New ArrayList

   ''///// Extra lines generated
   Dim moExtraLines As New Hashtable()

   ''' <summary>
   ''' Entries whose values are searched for in error expressions and replaced by their keys; see
   ''' FindFnCallByInternalVariable.
   ''' </summary>
   Dim moExpFunc As SortedList

   ''' <summary>
   ''' Key to "|"-joined values, appended to by UpdateConvertedFile only when the new value is not
   ''' already a substring of the stored text.
   ''' </summary>
   Dim moConvFile As Hashtable
   ''' <summary>
   ''' Reset to False by InitLineNumberAndCheckReturn at the start of each pass and read through
   ''' HadIIF.
   ''' </summary>
   Dim mbIIFFlag As Boolean

   ''/////// needed for substituting barNumbers with loop var name
   Dim msBar As String
   ''' <summary>
   ''' msBar is the bar variable name that ReplaceBar looks for; msBarLoopVar is the loop variable
   ''' name that FindOriLineNum puts in its place when comparing lines.
   ''' </summary>
   Dim msBarLoopVar As String

   ''' <summary>
   ''' Upper-cased, distinct bar-index expressions collected while mbNeedToCompare is on;
   ''' CompareVariableToLoopCondition searches them.
   ''' </summary>
   Dim moConditionVariableList As New ArrayList
   ''' <summary>
   ''' When True, FindTheMaxNumOfBars records every non-numeric [..] content through
   ''' AddVariableIntoLoopConditionList.
   ''' </summary>
   Dim mbNeedToCompare As Boolean

   ''' <summary>
   ''' Overwrites the shared moUtils, so code calling GetInstance afterwards reaches this instance
   ''' and not an earlier one.
   ''' </summary>
   Friend Sub New()
      moUtils = Me
   End Sub

#Region "Property Routines"

   ''' <summary>
   ''' Returns the live list itself, so callers that add or remove names change what
   ''' CompareVariableToLoopCondition sees.
   ''' </summary>
   Public ReadOnly Property LoopConditionVariables() As ArrayList
      Get
         Dim sNativeInfo As String = String.Empty
         ' Every public member wraps its body in this pattern. The exception is caught only when
         ' modOTError.FilterNativeException, run as a When filter with the current exception
         ' pointers, returns True. It is then logged with sNativeInfo appended, and the function
         ' falls out of the Try, returning the default value of its type (Nothing, False or 0).
         Try
            Return Me.moConditionVariableList
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
   End Property
   ''' <summary>
   ''' Turns on recording of bar-index expressions in FindTheMaxNumOfBars; it stays on until a
   ''' caller sets it back.
   ''' </summary>
   Public Property NeedToCompareLoopCondition() As Boolean
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return mbNeedToCompare
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As Boolean)
         mbNeedToCompare = value

      End Set
   End Property
   ''' <summary>
   ''' Cleared by InitLineNumberAndCheckReturn, so it reflects only the current pass.
   ''' </summary>
   Public ReadOnly Property HadIIF() As Boolean
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return mbIIFFlag
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
   End Property
   ''/////////////////
   Public Property FunctionVariable() As SortedList
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return moExpFunc
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As SortedList)
         moExpFunc = value

      End Set
   End Property

   ''' <summary>
   ''' ConvertExp reads the entry keyed "bar", and ReverseExp reads the long names stored under H,
   ''' L, C, O and V. AddDataKeyWords supplies those five only where a key is missing.
   ''' </summary>
   Public Property KeyWordPairTable() As SortedList
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return moKeyWordTable
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As SortedList)
         moKeyWordTable = value

      End Set
   End Property
   ''' <summary>
   ''' LoopInitValue and LoopEndValue only store and return the strings held in msLoopInit and
   ''' msLoopEnd, which are declared after these properties.
   ''' </summary>
   Public Property LoopInitValue() As String
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return msLoopInit
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As String)
         msLoopInit = value
      End Set
   End Property
   Public Property LoopEndValue() As String
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return msLoopEnd
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As String)
         msLoopEnd = value
      End Set
   End Property
   Dim msLoopInit As String
   Dim msLoopEnd As String

   ''' <summary>
   ''' Emptied at the start of every InitLineNumberAndCheckReturn pass.
   ''' </summary>
   Public ReadOnly Property ExtraLines() As Hashtable
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return Me.moExtraLines
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Replacing the map swaps the table that every line lookup uses. InitLineNumberAndCheckReturn
   ''' rebuilds a case-insensitive table if this has been set to Nothing.
   ''' </summary>
   Public Property OriFile() As Hashtable
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return moOriFile
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As Hashtable)
         moOriFile = value
      End Set
   End Property
   ''' <summary>
   ''' GetBarNum checks ContainsKey on this list before rewriting a call inside [..] with the loop
   ''' variable; while it is Nothing, that rewrite is skipped.
   ''' </summary>
   Public Property ArrayVariableNamesList() As SortedList
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return moArrVarNamesList
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal value As SortedList)
         moArrVarNamesList = value
      End Set
   End Property

   ''' <summary>
   ''' Setting a new list redirects all later AddToErrors output into it.
   ''' </summary>
   Public Property ErrorList() As ArrayList
      Get
         Dim sNativeInfo As String = String.Empty
         Try
            Return moErrors
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal Value As ArrayList)
         moErrors = Value
      End Set
   End Property

#End Region

#Region "Shared Routines"

   ''/////// empty parenthese: ()
   Friend Shared Function IsEmptyParenthese(ByVal sExp As String) As Boolean
      ' True when the trimmed text is empty after removing at most one leading "(" and one
      ' trailing ")". "()" gives True; "( )" gives False because the inner space is not trimmed
      ' again; Nothing and blank text give False.
      If sExp Is Nothing OrElse sExp.Length = 0 Then Return False

      sExp = sExp.Trim()
      If sExp.Length = 0 Then Return False

      ''/// remove the leading ( and the trailing )
      If sExp(0) = "(" Then
         sExp = Right(sExp, sExp.Length - 1)
      End If

      If sExp Is Nothing OrElse sExp.Length = 0 Then Return False

      If sExp(sExp.Length - 1) = ")" Then
         sExp = Left(sExp, sExp.Length - 1)
      End If

      If sExp Is Nothing OrElse sExp.Length = 0 Then Return True

      Return False
   End Function

   ''/////// remove the outer parentheses only if it's a pair.
   ''/// if bPairOnly is false, it will do the best guess.... for example: if left paren has a matching closing before the last one at the end of the string
   Friend Shared Function RemoveOuterParentheses(ByVal sStr As String, ByVal bPairOnly As Boolean) As String
      ' Calls the three-argument form with Nothing for sPref, so the text removed in front is
      ' discarded.
      Return RemoveOuterParentheses(sStr, Nothing, bPairOnly)
   End Function

   ''' <summary>
   ''' Strips enclosing parentheses repeatedly and returns the trimmed core, with sPref receiving
   ''' the part of the trimmed input in front of it. "((a+b))" yields "a+b" and sPref "((". With
   ''' bPairOnly only a pair wrapping the whole string is removed, so "(a)+(b)" comes back
   ''' unchanged. Otherwise the best guesses below also apply. Empty pairs are returned untouched.
   ''' </summary>
   Friend Shared Function RemoveOuterParentheses(ByVal sStr As String, ByRef sPref As String, ByVal bPairOnly As Boolean) As String
      If IsEmptyParenthese(sStr) Then Return sStr

      If sStr Is Nothing Then Return sStr

      Dim nSPos As Integer
      Dim poCloseP, poOP As Integer
      ' Kept untrimmed-then-trimmed copy of the input; the final IndexOf looks the result up in it
      ' to compute sPref.
      Dim soTrim As String = sStr.Trim
      If sStr Is Nothing OrElse sStr.Length = 0 Then Return sStr


      sStr = sStr.Trim()
      If sStr.Length = 0 Then Return sStr

      Do ''/// a trial and error loop, simply remove outer parentheses...
         nSPos = 0

         If sStr(0) = "(" Then

            poOP = FindClosingPosition(sStr, nSPos)

            ''/// whole string is enclosed
            If poOP <> -1 AndAlso poOP = sStr.Length - 1 Then
               ' The first "(" closes at the last character, so exactly one enclosing pair is
               ' peeled and the loop tries again, e.g. "((x))" to "(x)" to "x".
               sStr = sStr.Substring(1, poOP - 1)

            ElseIf Not bPairOnly AndAlso poOP <> -1 AndAlso nSPos > poOP AndAlso poOP - 1 > 0 Then
               ' FindClosingPosition leaves nSPos on the next ")" after the match when no further
               ' "(" exists. So for "(a)b)" poOP is 2 and nSPos is 4, and the text inside the
               ' first pair, "a", is kept.
               sStr = sStr.Substring(1, poOP - 1)

            ElseIf bPairOnly OrElse poOP <> -1 Then ''/// starts with ( ends with ).
               ''/// but the first left parentheses has a matching right one
               Exit Do

               ''un-matched paired parentheses, try to remove the first left paren and repeat.....if neither of these, quit
            ElseIf sStr.Length - 1 > nSPos Then
               ' The leading "(" has no partner (poOP = -1), so it is dropped and the rest
               ' retried; "(a+b" becomes "a+b".
               sStr = Right(sStr, sStr.Length - nSPos - 1).Trim  ''//// remove outerleft paren
            Else
               Exit Do
            End If
         Else
            If bPairOnly Then
               Exit Do
            Else
               ' Without a leading "(", the text is cut at the first ")" when no "(" exists at
               ' all, so "a + b) * c" gives "a + b". When a "(" does exist, the cut happens before
               ' it only if FindClosingPosition reports a match other than nSPos.
               nSPos = sStr.IndexOf("(")
               If nSPos = -1 Then
                  poCloseP = sStr.IndexOf(")")
                  If poCloseP = -1 Then
                     Exit Do
                  Else
                     sStr = sStr.Substring(0, poCloseP).Trim
                     Exit Do
                  End If
               Else
                  poOP = FindClosingPosition(sStr, nSPos)
                  If poOP <> nSPos AndAlso poOP > 0 Then sStr = sStr.Substring(0, nSPos)
                  Exit Do
               End If
            End If
         End If
      Loop

      ' sPref is everything in the trimmed input in front of the first occurrence of the result,
      ' so it is empty whenever nothing was peeled.
      nSPos = soTrim.IndexOf(sStr)
      sPref = soTrim.Substring(0, nSPos)
      Return sStr.Trim
   End Function

   ''////////// taking all variables in asVars after nIndex, first find all variables containing sVar
   '' return them ordered so that containing variables come first. Then add sVar to return array
   Private Shared Function FormSubSet(ByVal asVars() As String, ByVal sVar As String, ByVal nIndex As Integer) As ArrayList
      ' Scans only entries after nIndex for names that contain sVar without being equal to it,
      ' ignoring case. For {"a","ab","xaby"}, sVar "a" and nIndex 0, "ab" is added, then "xaby" is
      ' inserted before "ab" because it contains it. sVar goes last, giving {"xaby","ab","a"}.
      Dim ov0 As New ArrayList
      Dim i, j As Integer
      Dim bVarownWithinContainingVar As Boolean = False
      Dim soTmp As String

      sVar = RemoveOuterParentheses(sVar, False).Trim

      ''/////// find every variable containing sVar
      For i = nIndex + 1 To asVars.Length - 1
         soTmp = asVars(i).Trim
         ' Any entry that contains the name, case-insensitively, qualifies; containment is plain
         ' substring, not a word match.
         If StrComp(soTmp, sVar, CompareMethod.Text) <> 0 AndAlso InStr(soTmp, sVar, CompareMethod.Text) >= 1 Then
            If Not ov0.Contains(soTmp) Then
               bVarownWithinContainingVar = False
               For j = 0 To ov0.Count - 1
                  If InStr(soTmp, CStr(ov0(j)), CompareMethod.Text) >= 1 Then
                     ' A new name that contains one already listed goes in front of it, which
                     ' keeps containing names ahead of the names they contain.
                     ov0.Insert(j, soTmp)
                     bVarownWithinContainingVar = True
                     Exit For
                  End If
               Next
               If Not bVarownWithinContainingVar Then ov0.Add(soTmp)
            End If
         End If
      Next

      ov0.Add(sVar)

      Return ov0
   End Function

   ''' <summary>
   ''' Orders names so that any name containing another comes before it, because replacing the
   ''' shorter one first would damage the longer. For {"a","b","ab"}, step 0 adds "ab","a"; step 1
   ''' adds "b"; the result is {"ab","a","b"}. Entries are trimmed, numbers keep their first
   ''' position, and duplicates are dropped.
   ''' </summary>
   Public Shared Function MoveLongestFnFront(ByVal asVars() As String) As String()
      Dim sNativeInfo As String = String.Empty
      Try
         Dim asNewVars(asVars.Length - 1) As String
         Dim i, j As Integer
         Dim ov As New ArrayList
         Dim ov0 As ArrayList

         ''/// make a copy of the original exp array
         Array.Copy(asVars, asNewVars, asVars.Length)


         Dim soTmp As String
         For i = 0 To asVars.Length - 1
            soTmp = asNewVars(i).Trim
            ' Numbers never contain variable names that matter here, so they are added directly
            ' without building a subset.
            If IsNumeric(soTmp) Then
               If Not ov.Contains(soTmp) Then ov.Add(soTmp)
            Else
               ''//// soTmp always the largest
               ov0 = FormSubSet(asNewVars, soTmp, i) 'subsets of soTmp followed by soTmp itself
               For j = 0 To ov0.Count - 1
                  If Not ov.Contains(ov0(j)) Then ov.Add(ov0(j))
               Next
            End If

            ' Once every distinct input has been placed, later entries can only repeat them, so
            ' the scan stops.
            If ov.Count = asVars.Length Then Exit For
         Next

         asNewVars = CType(ov.ToArray(GetType(String)), String())
         Return asNewVars
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Same search as the four-argument form, starting at position 0.
   ''' </summary>
   Public Shared Function IndexOfAnyInString(ByVal sSource As String, ByVal asStr() As String, ByVal bBitWise As Boolean) As Integer
      Dim sNativeInfo As String = String.Empty
      Try
         Return IndexOfAnyInString(0, sSource, asStr, bBitWise)
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''///////// returns the 0-based position of the first of asStr found outside the first quoted string
   Friend Shared Function IndexOfAnyInString(ByVal nStartPos As Integer, ByVal sSource As String, ByVal asStr() As String, ByVal bBitWise As Boolean) As Integer
      ' Returns the smallest 0-based position at which any token occurs outside the first quoted
      ' string, or -1. Only the first occurrence of each token is examined: one that falls inside
      ' the quote is dropped rather than searched past. If the first quote is never closed, nEndQ
      ' is -1 and anything after the quote is excluded.
      Dim j, nmin As Integer
      Dim nstartQ, nEndQ As Integer
      Dim bFound As Boolean

      nmin = -1

      ''////// find the first top level quote string
      Dim soQuote As String = """"
      ' Only the first top-level quoted string is located, using FindClosedQuote so that doubled
      ' quotes inside it do not end it.
      nstartQ = sSource.IndexOf(soQuote)

      If nstartQ > -1 Then  ''/// find closing quote
         nEndQ = FindClosedQuote(sSource, nstartQ, bFound)
      End If

      Dim posb As Integer
      For j = 0 To asStr.Length - 1
         If bBitWise Then
            ' For keyword search a trailing space is required, so "And" is found in "a And b" but
            ' not in "a Andx". The search is case-insensitive.
            posb = InStr(nStartPos + 1, sSource, asStr(j) & " ", CompareMethod.Text)
         Else
            ''/// first occurrence: starts at nStartPos + 1
            posb = InStr(nStartPos + 1, sSource, asStr(j), CompareMethod.Text)
         End If

         ''//////// the first positive one has to be outside the string....
         If nstartQ = -1 OrElse posb < nstartQ OrElse (nEndQ <> -1 AndAlso posb > nEndQ) Then
            If posb > 0 Then
               If posb < nmin OrElse nmin = -1 Then nmin = posb
            End If

         End If
      Next

      If nmin = -1 Then Return nmin

      Return nmin - 1 ''///  InStr is 1-based
   End Function

   ''//// this returns variable pattern, including the possibility of lowercase and uppercase
   Friend Shared Function VarPatterns(ByVal sVar As String) As String
      ' Turns each character into its own bracket class, letters in both cases, so a
      ' case-sensitive regex still matches any casing: "Ab1" gives "[aA][bB][1]". A "^" or "["
      ' gets an extra "[" in its class so that it is taken literally.
      Dim i As Integer
      Dim sChar As Char
      Dim soPattern As String = Nothing
      Dim soUnCapital, soCapital As String

      For i = 0 To sVar.Length - 1
         sChar = sVar.Chars(i)


         soPattern = soPattern & "["
         If Char.IsLetter(sChar) Then
            soUnCapital = Char.ToLower(sChar)
            soCapital = Char.ToUpper(sChar)
            soPattern = soPattern & soUnCapital
            soPattern = soPattern & soCapital

         ElseIf sChar = "^"c OrElse sChar = "["c Then
            ' Inside a class, "^" would negate if it came first and "[" would open a nested form,
            ' so a "[" is placed ahead of either.
            soPattern = soPattern & "[" & sChar

         Else
            soPattern = soPattern & sChar

         End If

         soPattern = soPattern & "]"
      Next

      Return soPattern
   End Function

   ''' <summary>
   ''' Calls the four-argument form with the bracket rule on, so a name directly followed by "[" is
   ''' left alone.
   ''' </summary>
   Public Shared Function ReplaceStringWith(ByVal sOriExp As String, ByVal sOld As String, ByVal sNew As String) As String
      Dim sNativeInfo As String = String.Empty
      Try
         Return ReplaceStringWith(sOriExp, sOld, sNew, True)
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Replaces whole-name occurrences of sOld with sNew in any casing. A match must be preceded by
   ''' a character that is neither "." nor a word character and followed by one outside letters,
   ''' digits, "._(!&amp;#@%" (plus "[" when bPatternWithBracket). With the bracket rule on, " C[1]
   ''' + C " becomes " C[1] + Close " for C to Close; with it off, both are replaced. Empty sOld, or
   ''' sOld equal to sNew ignoring case, returns the input unchanged.
   ''' </summary>
   Public Shared Function ReplaceStringWith(ByVal sOriExp As String, ByVal sOld As String, ByVal sNew As String, ByVal bPatternWithBracket As Boolean) As String
      Dim sNativeInfo As String = String.Empty
      Try

         Dim i As Int16

         ''////////// important, must first process the LONGER variable names before shorter ones
         Dim regex As System.Text.RegularExpressions.Regex
         Dim match, mtScnd As System.Text.RegularExpressions.Match
         Dim match1 As String
         Dim soPattern0 As String
         Dim somatch As String = Nothing
         sOld = sOld.Trim
         sNew = sNew.Trim


         If sOld Is Nothing OrElse sOld.Length = 0 Then
            ReplaceStringWith = sOriExp
            Exit Function
         End If


         ''/////// the old and new are identical, no need to convert
         If StrComp(sOld, sNew, CompareMethod.Text) = 0 Then
            Return sOriExp
         Else
            ' From here sOld holds the case-blind pattern from VarPatterns, not the plain name.
            sOld = VarPatterns(sOld)


            If bPatternWithBracket Then
               soPattern0 = "[^.\w]" & sOld & "[^a-zA-Z0-9._([!&#@%]"
            Else
               soPattern0 = "[^.\w]" & sOld & "[^a-zA-Z0-9._(!&#@%]"
            End If


            ''/// make sure the first one won't be skipped
            sOriExp = " " & sOriExp & " "


            ' Two passes are needed because each match consumes its delimiters. In " a+a " the
            ' first pass matches " a+", which consumes "+", so the second "a" has no unconsumed
            ' character before it. The second pass then matches "+a ", giving " x+x " for a to x.
            For i = 0 To 1
               regex = New System.Text.RegularExpressions.Regex(soPattern0, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
               match = regex.Match(sOriExp)

               While match.Success

                  match1 = match.Value
                  regex = New System.Text.RegularExpressions.Regex(sOld, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                  mtScnd = regex.Match(match1)
                  If mtScnd.Success Then

                     somatch = match1.Replace(mtScnd.Value, sNew)
                  End If

                  ' String.Replace changes every copy of the matched text, delimiters included,
                  ' not just this match.
                  sOriExp = sOriExp.Replace(match1, somatch)

                  match = match.NextMatch
               End While
            Next
         End If

         ' The result keeps the spaces added for matching on both ends; callers trim when they
         ' need to.
         Return sOriExp
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try


   End Function


   ''' <summary>
   ''' Replaces whole-word, case-insensitive occurrences of sOld outside double-quoted text and
   ''' returns the trimmed line. A word must not follow a letter, digit or "_", and must be followed
   ''' by the end of the line, a space, ",", ")" or "]". For example "x = Bar + 1" with bar to i
   ''' gives "x = i + 1". The replaced span is lowercased, so surrounding letters in it lose their
   ''' case.
   ''' </summary>
   Friend Shared Function ReplaceNonString(ByVal sLine As String, ByVal sOld As String, ByVal sNew As String, ByVal bInFunction As Boolean) As String
      ''///// this replaces non-String old with new, case insensitive
      Dim bInString, bOutString, bFound As Boolean
      Dim i, nParentheses As Integer
      Dim nOldIndex As Integer = 0 ''// points to the char in sOld
      Dim sChar As Char
      Dim k As Integer = -1 ''// position of the last closing quote or last match
      Dim sToBeReplaced, sReplacement As String

      sLine = sLine.Trim

      Dim soTmpLine As String = sLine ''//// a copy of sLine
      sOld = sOld.Trim

      If bInFunction Then
         ' With bInFunction the scan starts just after the first "(" so a leading call name such
         ' as a message function is never replaced; if there is no "(", IndexOf gives -1 and the
         ' scan starts at 0.
         nParentheses = sLine.IndexOf("(") + 1

         If nParentheses < 0 Then Return Nothing
      End If

      For i = nParentheses To sLine.Length - 1
         sChar = sLine.Chars(i)
         ' The first quote opens a string and hands the unquoted stretch before it to
         ' ReplaceStrInRange. Later quotes toggle bOutString, so text between a closing quote and
         ' the next opening quote is scanned again.
         If sChar = """" Then
            If Not bInString Then ''/// starting point
               bInString = True
               If i > nParentheses Then
                  soTmpLine = ReplaceStrInRange(soTmpLine, k + 1, i - 1, sOld, sNew, bFound)
               End If
            ElseIf bOutString Then
               bOutString = False
            ElseIf i = sLine.Length - 1 Then
               bOutString = True ''/////////// ending point
               k = i
            ElseIf sLine.Chars(i - 1) <> """" AndAlso sLine.Chars(i + 1) <> """" Then
               bOutString = True ''/////////// ending point
               k = i
            End If
         End If

         If bInString AndAlso bOutString Then
            ''//// past a closed string
         ElseIf bInString OrElse bOutString Then  ''///// in String
            GoTo ReSet
         End If

         ' Each character must equal the next one of sOld ignoring case. The first must also start
         ' a word: the line start, or not preceded by a letter, digit or underscore.
         If Char.ToLower(sChar) = Char.ToLower(sOld.Chars(nOldIndex)) AndAlso (nOldIndex > 0 OrElse i = 0 OrElse Not Char.IsLetterOrDigit(sLine.Chars(i - 1)) AndAlso sLine.Chars(i - 1) <> "_"c) Then
            nOldIndex = nOldIndex + 1
            If nOldIndex <> sOld.Length Then Continue For

            ''/////////// now found the match, check the following char
            If i <> sLine.Length - 1 AndAlso sLine.Chars(i + 1) <> " "c Then
               ' Only these three characters, besides a space or the line end, may directly follow
               ' a complete match; anything else means sOld is the start of a longer name.
               If sLine.Chars(i + 1) = ","c Then
                  GoTo matchfound1
               ElseIf sLine.Chars(i + 1) = ")"c Then
                  GoTo matchfound1
               ElseIf sLine.Chars(i + 1) = "]" Then
                  GoTo matchfound1
               Else
                  GoTo ReSet
               End If
            End If
matchfound1:

            ''////////////// full varname match
            If i = sLine.Length - 1 Then
               If bInString AndAlso bOutString Then
                  sToBeReplaced = sLine.Substring(k + 1, i - k)
               Else
                  sToBeReplaced = sLine.Substring(i - sOld.Length + 1, sOld.Length)
               End If
            ElseIf bInString AndAlso bOutString Then
               sToBeReplaced = sLine.Substring(k + 1, i - k + 1)
            Else
               sToBeReplaced = sLine.Substring(i - sOld.Length + 1, sOld.Length)
            End If

            ' The span is lowercased before replacement so the case-insensitive match can use a
            ' plain Replace; the whole span comes out lowercase apart from sNew.
            sReplacement = sToBeReplaced.ToLower.Replace(sOld.ToLower, sNew)

            If bInString AndAlso bOutString Then
               soTmpLine = soTmpLine.Replace(sToBeReplaced, sReplacement)
            Else
               ' Earlier replacements may have changed soTmpLine's length, so positions from sLine
               ' are shifted by the difference before cutting; e.g. replacing "bar" with "i"
               ' earlier shifts later positions by -2.
               Dim nShift As Integer = soTmpLine.Length - sLine.Length
               soTmpLine = ReplacePartOfString(i - sOld.Length + 1 + nShift, i + 1 + nShift, soTmpLine, sToBeReplaced, sReplacement)
            End If

            k = i
            nOldIndex = 0 ''/// b4 process next field
            Continue For
         End If

ReSet:
         nOldIndex = 0
      Next
      Return soTmpLine.Trim
   End Function

   ''////////// removes spaces from the non-string parts of sExpression
   ''///////// sExpression can not contain end-of-line comment
   Friend Shared Function RemoveSpaceForNonStrings(ByVal sExpression As String, ByVal nLineNum As Integer) As String
      ' Removes spaces only in the unquoted parts before the last closing quote; quoted strings
      ' keep theirs. For example `a = "x y" & b` gives `a="x y" & b`: the pieces "a = " and `"x
      ' y"` are gathered, and the tail " & b" is appended as it stands. Text with no quotes loses
      ' every space. A quote without a closing partner returns the input unchanged. nLineNum is
      ' not used.
      Dim soEle() As String = Nothing
      Dim j0, j, jstart, jend As Integer
      Dim bFSQuote As Boolean
      Dim soTmp As String = Nothing
      Dim solast As String = Nothing
      Dim ssTmp0 As String
      Dim soResult As String = Nothing

      ''/////// search for the first string
      jstart = sExpression.IndexOf(""""c)
      j = 0
      ' With no quote at all, every space can go at once.
      If jstart <> -1 Then GoTo NewString Else Return sExpression.Replace(" ", "")

NextString:
      ' jstart is an opening quote; FindClosedQuote gives its closing quote, skipping doubled ""
      ' pairs.
      jend = FindClosedQuote(sExpression, jstart, bFSQuote)
      If Not bFSQuote Then
         Return sExpression ''/// no well-defined string
      End If

      ''////////// non-String part and string part
      If soEle Is Nothing Then
         ReDim soEle(1)
      Else
         ReDim Preserve soEle(soEle.Length + 1)
      End If

      ' Each round adds two entries: the unquoted text since j and the quoted string itself,
      ' quotes included.
      soTmp = sExpression.Substring(j, jstart - j)

      ssTmp0 = sExpression.Substring(jstart, jend - jstart + 1)
      soEle(soEle.Length - 2) = soTmp
      soEle(soEle.Length - 1) = ssTmp0

      j = jend + 1

      If j >= sExpression.Length Then GoTo NoMoreStrings

      jstart = sExpression.IndexOf(""""c, j)

NewString:
      If jstart <> -1 Then GoTo NextString

NoMoreStrings:
      ' Text after the last closing quote is appended later without removing its spaces.
      If j < sExpression.Length Then solast = sExpression.Substring(j)

      If soEle Is Nothing OrElse soEle.Length = 0 Then Return sExpression

      For j0 = 0 To soEle.Length - 1
         If soEle(j0).Trim.StartsWith("""") Then
            soResult = soResult & soEle(j0)
         Else
            soResult = soResult & soEle(j0).Replace(" ", "")
         End If
      Next

      soResult = soResult & solast
      Return soResult.Trim
   End Function

   ''' <summary>
   ''' Replaces sOld with sNew from nStart up to nEnd, ignoring case, with the same end-of-word rule
   ''' as ReplaceNonString. On a match, the whole stretch from nStart through the match is
   ''' lowercased and rewritten, and every copy of it in the left part is replaced. Example: `Y =
   ''' Bar &amp; "s"` with nStart 0, nEnd 9 and bar to i gives `y = i &amp; "s"`. bSuccess reports
   ''' whether anything changed.
   ''' </summary>
   Friend Shared Function ReplaceStrInRange(ByVal sLine As String, ByVal nStart As Int32, ByVal nEnd As Int32, ByVal sOld As String, ByVal sNew As String, ByRef bSuccess As Boolean) As String
      Dim j, i As Int32
      Dim sToBeReplaced, sTrimmed As String

      bSuccess = False

      Dim sLineR, sLineL As String
      ' Only the part before nEnd is edited; the rest, which includes the character at nEnd, is
      ' reattached unchanged at the end.
      sLineL = sLine.Substring(0, nEnd)
      sLineR = sLine.Substring(nEnd)

      For j = nStart To nEnd
         If Char.ToLower(sLine.Chars(j)) = Char.ToLower(sOld.Chars(i)) Then
            i = i + 1
            If i = sOld.Length Then ''/// a match is found.
               ''//////// make sure the matched name is not part of some other variable or function
               If j <> nEnd AndAlso sLine.Chars(j + 1) <> " "c Then
                  If sLine.Chars(j + 1) = ","c Then
                     GoTo matchfound
                  ElseIf sLine.Chars(j + 1) = ")"c Then
                     GoTo matchfound
                  ElseIf sLine.Chars(j + 1) = "]" Then
                     GoTo matchfound
                  Else
                     GoTo nomatch
                  End If

               End If
matchfound:
               ' The replaced text runs from the current start of the stretch, not just from the
               ' match, so the lowercasing covers everything since the previous match.
               sToBeReplaced = sLine.Substring(nStart, Math.Max(i, j - nStart + 1))
               sTrimmed = sToBeReplaced.Trim
               sToBeReplaced = sToBeReplaced.ToLower.Replace(sOld.ToLower, sNew)
               sLineL = sLineL.Replace(sTrimmed, sToBeReplaced)
               bSuccess = True
               nStart = j + 1
               i = 0
               Continue For
nomatch:
               nStart = j + 1
               i = 0

            End If
         Else
            i = 0

         End If
      Next

      Return sLineL & sLineR
   End Function

   ''////// True for scripts that must return a value
   Friend Shared Function NeedReturnStmt(ByVal nScriptType As enumVBAScriptType) As Boolean
      ' True for the script kinds listed first, which must end with a value; system, stop and
      ' every other kind give False.
      Select Case nScriptType
         Case enumVBAScriptType.enuIndicator, enumVBAScriptType.enuFloatFunc, enumVBAScriptType.enuAlertFunc, enumVBAScriptType.enuColorChartsFunc, enumVBAScriptType.enuNamedFormulas, enumVBAScriptType.enuTechFormula, enumVBAScriptType.enuDSSMarketFilterFunc, enumVBAScriptType.enuTechFormula, enumVBAScriptType.enuDSSSignalRankFunc
            Return True

         Case enumVBAScriptType.enuSystem, enumVBAScriptType.enuStop

            Return False
         Case Else

            Return False
      End Select
   End Function
#End Region


#Region "Instance Routines"
   ''////////
   Friend Shared Function GetInstance() As CParserUtils
      ' Creates the shared instance on first use; later calls return whatever instance is stored,
      ' including one set by the constructor.
      If moUtils Is Nothing Then moUtils = New CParserUtils
      Return moUtils
   End Function

   ''//// gets plot line names from a script. if Stop, there should not have been plot function
   Friend Shared Function GetPlotLineNames(ByVal sScript As String, ByRef sErrorLine As String, ByVal nScriptType As enumVBAScriptType, ByRef nErrorFlag As enumErrorFlag) As String()
      ' Collects the quoted line names from every line starting with "plot" (any case) and returns
      ' them sorted, or Nothing when there are none. Errors are returned through sErrorLine and
      ' nErrorFlag, with Nothing as the result: a plot call that is not allowed in a stop script,
      ' a missing name (except for PlotLabel), or a name reused by a different plot function.
      Dim soCodeEntry As String() = Nothing

      ''/// SortedList maps the plot function name to its line names
      Dim slPlotLines As New SortedList(New System.Collections.CaseInsensitiveComparer)
      Dim soPlot, soParsed As String
      Dim soFnName As String = Nothing


      ' Splitting on line feed alone leaves any carriage return at line ends, which Trim then
      ' removes.
      For Each soPlot In sScript.Split(vbLf)
         soParsed = soPlot.Trim

         If soParsed.Length > 0 AndAlso soParsed.ToLower.StartsWith("plot") Then

            Dim soName As String = GetPlotLineName(soParsed, soFnName, (nScriptType = enumVBAScriptType.enuStop))

            ' GetPlotLineName keeps the function name but returns no line name only for plot calls
            ' that are not allowed in a stop script, so this combination flags them.
            If soName Is Nothing AndAlso soFnName IsNot Nothing AndAlso nScriptType = enumVBAScriptType.enuStop Then
               sErrorLine = soFnName
               nErrorFlag = enumErrorFlag.InvalidInStop
               Return Nothing
            End If

            If soName IsNot Nothing Then
               If soCodeEntry Is Nothing Then
                  ReDim soCodeEntry(0)
                  soCodeEntry(0) = soName
                  slPlotLines.Add(soFnName, soName)

               Else

                  ''/////// don't add dup entries
                  If Not IsElementInArray(soName, soCodeEntry) Then
                     ReDim Preserve soCodeEntry(soCodeEntry.Length)
                     soCodeEntry(soCodeEntry.Length - 1) = soName

                     If slPlotLines.Contains(soFnName) Then
                        Dim soTmp As String = CStr(slPlotLines.Item(soFnName))
                        soTmp = soTmp & "|" & soName
                        slPlotLines(soFnName) = soTmp
                     Else
                        slPlotLines.Add(soFnName, soName)
                     End If

                  Else ''/// has the same name appeared b4 with the same function?
                     ' A repeated name is accepted only if this same function already used it.
                     ' After Plot("Fast", x), another Plot("Fast", y) finds "|Fast|" and passes.
                     ' PlotHist("Fast", y) looks up a function with no entry, builds "||", and
                     ' reports DuplicatdLineName.
                     Dim soTmp As String = "|" & CStr(slPlotLines(soFnName)) & "|"

                     If InStr(soTmp, "|" & soName & "|", CompareMethod.Text) = 0 Then
                        sErrorLine = soParsed
                        nErrorFlag = enumErrorFlag.DuplicatdLineName
                        Return Nothing
                     End If
                  End If ''/// IsElementInarray

               End If ''// soCodeEntry Is Nothing

            Else ''///// soName Is Nothing
               ' A plot call whose name could not be read is an error, unless its function was not
               ' recognised (sFnName Nothing) or it is PlotLabel.
               If soFnName IsNot Nothing AndAlso StrComp(soFnName, "PlotLabel", CompareMethod.Text) <> 0 Then
                  sErrorLine = soParsed
                  nErrorFlag = enumErrorFlag.MissingLineName
                  Return Nothing
               End If


            End If

         End If

      Next

      ' Names are returned in sorted order, not in the order the lines appear.
      If soCodeEntry IsNot Nothing Then Array.Sort(soCodeEntry)

      Return soCodeEntry
   End Function

   ''////// plot line name may be returned blank....
   Private Shared Function GetPlotLineName(ByVal sLine As String, ByRef sFnName As String, ByVal bStop As Boolean) As String
      ' Reads the call name before the first "(" into sFnName and the first quoted argument as the
      ' line name. The first non-space character after "(" must be a quote, otherwise the result
      ' is Nothing; `Plot( "MA 10", x)` gives "Plot" and "MA 10". A comma inside the quoted name
      ' also gives Nothing. Function names outside the accepted set clear sFnName so the caller
      ' ignores the line.
      Dim i As Integer
      Dim nFstQPos As Integer
      Dim soName As String = Nothing
      Dim bInString As Boolean = False

      sLine = sLine.Trim

      ' A "(" at position 0 or missing leaves sFnName as the caller passed it and returns Nothing.
      Dim nPos As Integer = sLine.IndexOf("(")
      If nPos > 0 Then
         sFnName = sLine.Substring(0, nPos).Trim
         For i = nPos + 1 To sLine.Length - 1
            ' nPos moves to just after the opening quote and nFstQPos records the closing quote;
            ' spaces are skipped either inside or outside the name.
            If sLine.Chars(i) = """"c AndAlso bInString = False Then
               bInString = True
               nPos = i + 1
            ElseIf sLine.Chars(i) = """"c AndAlso bInString = True Then
               nFstQPos = i
               Exit For
            ElseIf sLine.Chars(i) = " "c Then
               Continue For
            ElseIf sLine.Chars(i) = ","c AndAlso bInString = True Then
               Return Nothing
            ElseIf bInString = False Then
               Return Nothing
            End If
         Next

         ' Outside stop scripts every plot variant listed here yields its line name.
         If Not bStop Then
            Select Case sFnName.ToLower
               Case "plot", "plotprice", "plotVolume", "plottrendline", "plotpricetrendline", "plotvolumetrendline", "plothist"

                  soName = sLine.Substring(nPos, nFstQPos - nPos).Trim
               Case Else
                  sFnName = Nothing

            End Select
         Else
            ' In stop scripts only the price and volume variants yield a name. plot, plothist and
            ' plottrendline keep sFnName but return no name, which the caller reports as invalid
            ' in a stop script.
            Select Case sFnName.ToLower

               ''/////// stop function
               Case "plotVolume", "plotprice", "plotpricetrendline", "plotvolumetrendline"
                  soName = sLine.Substring(nPos, nFstQPos - nPos).Trim
               Case "plot", "plothist", "plottrendline"
               Case Else
                  sFnName = Nothing ''///// invalid entry for stop
            End Select
         End If
      End If

      Return soName
   End Function

   ''' <summary>
   ''' Compares trimmed values ignoring case; a Nothing array gives False.
   ''' </summary>
   Public Shared Function IsElementInArray(ByVal sName As String, ByVal asString() As String) As Boolean
      Dim sNativeInfo As String = String.Empty
      Try
         Dim i As Integer

         If asString Is Nothing Then Return False

         For i = 0 To asString.Length - 1
            ''/////// only identical to each other can be the same
            If StrComp(asString(i).Trim, sName.Trim, CompareMethod.Text) = 0 Then Return True
         Next

         Return False
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

   End Function

   ''' <summary>
   ''' Parenthesis form of the three-argument search.
   ''' </summary>
   Friend Shared Function FindClosingPosition(ByVal sExp As String, ByRef nStartPos As Int32) As Integer
      Return FindClosingPosition(sExp, nStartPos, enumBracketType.enumParenthesis)
   End Function

   ''' <summary>
   ''' Returns the index of the bracket matching the first opening bracket at or after nStartPos, or
   ''' -1, and rewrites nStartPos. It becomes -2 when no opening bracket exists, the unmatched
   ''' opening position when there is no match, and otherwise the matching close. If no further
   ''' opening bracket follows, it is instead the next closing bracket after the match. For
   ''' "(a(b)c)" the result is 6. For "(a)+(b)" it is 2, with nStartPos 2. For "(a)b)" it is 2, with
   ''' nStartPos 4.
   ''' </summary>
   Friend Shared Function FindClosingPosition(ByVal sExp As String, ByRef nStartPos As Integer, ByVal nType As enumBracketType) As Integer
      Dim np, nRPos, nLPos, nPrevRPos As Integer
      Dim TopOfStack As New Stack ''/// remembers the position of all the left parentheses
      Dim o() As String = Split(GetBracketType(nType), "|")

      ' The stack holds the positions of opening brackets not yet closed; the search moves forward
      ' by comparing the next opening and closing positions.
      nLPos = sExp.IndexOf(o(0), nStartPos)

      If nLPos = -1 Then
         nStartPos = -2
         Return -1
      End If

      TopOfStack.Push(nLPos)

      nRPos = sExp.IndexOf(o(1), nLPos) ''/// find the first right parenthesis
      If nRPos = -1 Then
         nStartPos = CInt(TopOfStack.Pop)
         Return -1
      End If

      nLPos = sExp.IndexOf(o(0), nLPos + 1)

      ' When the next opening bracket comes before the next closing one it is pushed; otherwise a
      ' close pops one, and the pop that empties the stack identifies the match.
      While TopOfStack.Count > 0
         If nLPos = -1 Then
            TopOfStack.Pop()
            nPrevRPos = nRPos
            nRPos = sExp.IndexOf(o(1), nRPos + 1)
            If nRPos = -1 Then
               If TopOfStack.Count = 0 Then
                  nStartPos = nPrevRPos
                  Return nPrevRPos
               End If
               nStartPos = CInt(TopOfStack.Pop)
               Return -1
            End If
            If TopOfStack.Count = 0 Then
               nStartPos = nRPos
               Return nPrevRPos
            End If
         ElseIf nLPos < nRPos Then
            TopOfStack.Push(nLPos)
            nLPos = sExp.IndexOf(o(0), nLPos + 1)
         ElseIf TopOfStack.Count > 0 Then
            TopOfStack.Pop()
            If TopOfStack.Count = 0 Then
               nStartPos = nRPos
               Return nRPos
            End If
            nPrevRPos = nRPos
            nRPos = sExp.IndexOf(o(1), nRPos + 1)
         End If
      End While

      Return np
   End Function

   ''' <summary>
   ''' Returns the opening and closing bracket joined by "|", which callers split into two entries;
   ''' an unknown type gives an empty string.
   ''' </summary>
   Private Shared Function GetBracketType(ByVal nType As enumBracketType) As String
      Dim sResult As String = ""

      Select Case nType
         Case enumBracketType.enumCurly ''// 2
            sResult = "{|}"

         Case enumBracketType.enumParenthesis '' 1
            sResult = "(|)"


         Case enumBracketType.enumSquare ''0
            sResult = "[|]"


         Case Else
            sResult = ""

      End Select

      Return sResult

   End Function

   ''////// i.e. repeatChar(3, *) ==> '***'
   Friend Shared Function FormatStringWithRepeatedChar(ByVal nNum As Integer, ByVal nChar As Char) As String
      ' Builds nNum copies of the character, e.g. 3 and "|" give "|||". Trim means a space
      ' character yields an empty string.
      Dim sbResult As New System.Text.StringBuilder

      sbResult.Append(nChar, nNum)
      Return sbResult.ToString.Trim
   End Function

   ''//////// replace bitwise/logical or relational operators by separators
   Friend Shared Function ReplaceLogicalBitWiseOperators(ByVal anPos() As Integer, ByVal sExp As String, ByVal asOpts() As String, ByVal bBitWise As Boolean) As String
      ' Replaces relational operators (bBitWise False) or logical keywords (True) with runs of "|"
      ' of the same length, but only outside the parentheses of the iif calls in anPos. Each anPos
      ' entry is InStrFn's position of the character before "iif", so anPos(k) + 1 + 3 is that
      ' call's "(". Positions are found in the unchanged sExp while edits go into sExp1. This
      ' holds together only because every separator is exactly as long as the text it replaces.
      Dim bCheckSW As Boolean
      Dim nLastOpPos As Integer
      Dim bInPRange, bIsAnd As Boolean
      Dim nLp0 As Integer = 0
      Dim nRp, nEndPos, nFstLOpPos, nRp1, nLp As Integer
      Dim nPos As Integer = 0
      nRp1 = 0
      Dim soOpt, sep As String
      Dim sExp1 As String = sExp

      nFstLOpPos = IndexOfAnyInString(nPos, sExp, asOpts, bBitWise)
      ''/// skip iif......
      nLp = anPos(nLp0) + 1 + "iif".Length
      If sExp.Chars(nLp) <> "(" Then ''////// meaning stop at iif
      End If

      ' nPos marks the "(" of the iif in view and nEndPos its matching ")"; nLp is ByRef in
      ' FindClosingPosition and is overwritten there.
      nPos = nLp
      nEndPos = FindClosingPosition(sExp, nLp)

      Do While nFstLOpPos <> -1

         bInPRange = False
         ' An operator before the current iif's "(" is replaced in the span running from just
         ' after the previous operator up to nPos.
         If nFstLOpPos < nPos Then
            bInPRange = True
            bIsAnd = False

         ElseIf nFstLOpPos >= nEndPos OrElse nFstLOpPos <= nPos Then
            ' An operator at or past the current iif's ")" moves on to the next iif whose "(" lies
            ' beyond nEndPos. If none remains, bCheckSW is set and every later operator is
            ' replaced through to the end of the text.
            nLp0 = nLp0 + 1
            bIsAnd = True
            For nLp0 = nLp0 To anPos.Length - 1

               nLp = anPos(nLp0) + 1 + "iif".Length
               If nLp > nEndPos Then

                  nPos = nLp
                  bCheckSW = False
                  Exit For
               End If
            Next

            If nLp0 >= anPos.Length Then bCheckSW = True
         Else
            bIsAnd = False
            bInPRange = False
         End If

         ' Operators inside the current iif's parentheses reach this jump and are left as they
         ' are.
         If nFstLOpPos >= nPos AndAlso Not bCheckSW AndAlso Not bInPRange Then GoTo next0

         If bBitWise Then
            nRp = sExp.IndexOf(" ", nFstLOpPos)
            soOpt = sExp.Substring(nFstLOpPos, nRp - nFstLOpPos).Trim
            ' A keyword is read up to the next space, so "And" gives "|||" and "AndAlso"
            ' "|||||||". A longer token beginning with AND or OR is cut back to AndAlso or OrElse
            ' with a matching separator.
            sep = FormatStringWithRepeatedChar(soOpt.Length, "|"c)

            If soOpt.ToUpper.StartsWith("AND") Then
               If soOpt.Length > "AndAlso".Length Then
                  soOpt = "AndAlso"
                  sep = "|||||||"
               End If

            ElseIf soOpt.ToUpper.StartsWith("OR") Then
               If soOpt.Length > "OrElse".Length Then
                  soOpt = "OrElse"
                  sep = "||||||"
               End If

            End If

         Else
            soOpt = sExp.Chars(nFstLOpPos)
            sep = "|"
            ''////////// upgrading to combined operator after replacing single operator...
            If IsCombinedOptBasedOnFirstOpt(sExp, nFstLOpPos) Then
               ' "<=", ">=" and ">>" are handled as two characters with "||", so for "a >= b" the
               ' whole ">=" is replaced rather than only ">".
               soOpt = soOpt & CChar(IIf(sExp.Chars(nFstLOpPos + 1) = "="c, "="c, ">"c))
               sep = "||"
            End If
         End If

         If bCheckSW Then
            ' ReplaceOperatorsWithSep replaces every copy of soOpt inside the span, then every
            ' copy of that span's text elsewhere in the string.
            sExp1 = ReplaceOperatorsWithSep(nLastOpPos + 1, sExp1.Length - 1, sExp1, soOpt, sep, False)
         Else
            sExp1 = ReplaceOperatorsWithSep(nLastOpPos + 1, nPos, sExp1, soOpt, sep, False)
         End If

next0:

         nLastOpPos = nFstLOpPos

         If Not bCheckSW Then
            If bIsAnd Then nEndPos = FindClosingPosition(sExp, nLp)
         End If

         ' The next search starts two characters on, past both characters of a two-character
         ' operator such as ">=".
         nRp1 = nFstLOpPos + 2

         nFstLOpPos = IndexOfAnyInString(nRp1, sExp, asOpts, bBitWise)

      Loop

      Return sExp1.Trim
   End Function

   ''////// checks whether the operator at nFrtLogOptPos is a two-char operator (<=, >=, >>)
   Friend Shared Function IsCombinedOptBasedOnFirstOpt(ByVal sExp As String, ByVal nFrtLogOptPos As Integer) As Boolean
      ' Reads the following character, so the operator must not be the last character;
      ' GetRelationalPiece ensures this by padding with a space through ReformatString. "<>" is
      ' not treated as combined here.
      Select Case sExp.Chars(nFrtLogOptPos)
         Case "<"c
            If sExp.Chars(nFrtLogOptPos + 1) = "="c Then Return True
         Case ">"c
            ''''>= OR >>
            If sExp.Chars(nFrtLogOptPos + 1) = "="c OrElse sExp.Chars(nFrtLogOptPos + 1) = ">"c Then Return True
      End Select

      Return False
   End Function

   ''' <summary>
   ''' For keywords, sOpt is replaced through repeated ReplaceNonString passes over the whole
   ''' expression, ignoring nPos and nEndPos. The passes stop when sOpt no longer occurs or a pass
   ''' changes nothing, for example when the remaining copies are inside quotes. Otherwise the
   ''' trimmed slice from nPos to nEndPos has sOpt replaced, and every copy of that slice in sExp is
   ''' swapped for the result. " a&lt;=b " with nEndPos 5 gives " a|b " for sep "|".
   ''' </summary>
   Friend Shared Function ReplaceOperatorsWithSep(ByVal nPos As Integer, ByVal nEndPos As Integer, ByVal sExp As String, ByVal sOpt As String, ByVal sep As String, ByVal bBitWise As Boolean) As String
      ''''//////////////// replace sOpt operators with sep tokens
      Dim sExp1, sPart As String

      sExp1 = sExp.Substring(nPos, nEndPos - nPos).Trim

      If bBitWise Then
         ' Each pass pads the trimmed result with spaces again so a keyword searched as " And "
         ' can still match at either end.
         While InStr(sExp, sOpt, CompareMethod.Text) <> 0
            sPart = ReplaceNonString(sExp, sOpt, sep, False)
            If StrComp(sPart, sExp.Trim, CompareMethod.Text) = 0 Then
               sExp = " " & sPart & " "
               Exit While
            Else
               sExp = " " & sPart & " "
            End If
         End While
      Else
         ''''''///////////////// >=, >> ....
         sPart = sExp1.Replace(sOpt, sep)
         sExp = sExp.Replace(sExp1, sPart)

      End If

      Return sExp

   End Function

   ''////////////// sep
   Friend Shared Function ReplaceOperatorsWithSep(ByVal sExp As String, ByVal sOpt As String, ByVal sep As String, ByVal bBitWise As Boolean) As String
      ' The end index is Length - 1, so the last character is left out of the slice; for input
      ' padded by ReformatString that character is a space.
      Return ReplaceOperatorsWithSep(0, sExp.Length - 1, sExp, sOpt, sep, bBitWise)
   End Function

   ''/////////////// returns the index of every match of sStr2 preceded by one of asPrefix and followed by one of asSuffix
   Public Shared Function InStrFn(ByVal sSource As String, ByVal sStr2 As String, ByVal asPrefix() As String, ByVal asSuffix() As String) As Integer()
      Dim sNativeInfo As String = String.Empty
      Try
         Dim anPos() As Integer
         Dim i, nTotal As Integer
         Dim match As System.Text.RegularExpressions.Match
         Dim regex As System.Text.RegularExpressions.Regex
         Dim sPattern As String
         Dim strPrefix As String = Nothing
         Dim strSuffix As String = Nothing

         anPos = Nothing
         For i = 0 To asPrefix.Length - 1
            strPrefix = strPrefix & asPrefix(i)
         Next

         For i = 0 To asSuffix.Length - 1
            strSuffix = strSuffix & asSuffix(i)
         Next

         ' Prefixes and suffixes are concatenated into one character class each, which allows
         ' exactly one of them on each side.
         sPattern = "[" & strPrefix & "]" & sStr2 & "[" & strSuffix & "]"

         regex = New System.Text.RegularExpressions.Regex( _
             sPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

         ''/// Do the first check to see if any instances, so we can dim anPos()
         match = regex.Match(sSource)

         If match.Success Then
            ReDim anPos(0)
            ' The array grows by one for every further match, keeping matches in left-to-right
            ' order.
            anPos(0) = match.Index
            nTotal = 1 ''//// anPos has 1 item
            match = match.NextMatch()
         End If

         While match.Success
            nTotal = anPos.Length
            ReDim Preserve anPos(nTotal)
            anPos(nTotal) = match.Index
            match = match.NextMatch()

         End While

         Return anPos
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''/////////// splits an expression into its relational pieces, separated by |
   Public Shared Function GetRelationalPiece(ByVal sExp As String) As String
      Dim bDoubleNum As Boolean
      Dim sNativeInfo As String = String.Empty
      Try
         Dim soKeyWords(5) As String
         Dim asOpts(5) As String
         Dim i As Integer
         Dim anPos() As Integer
         Dim soPart As String
         Dim asPrefix(6) As String
         Dim asSurfix(0) As String

         soKeyWords(0) = "AndAlso"
         soKeyWords(1) = "OrElse"
         soKeyWords(2) = "Or"
         soKeyWords(3) = "And"
         soKeyWords(4) = "Xor"
         soKeyWords(5) = "Not"


         ''''///////////// order of comparison, starting from <= as it has < in it already
         asOpts(0) = "<="
         asOpts(1) = "<>"
         asOpts(2) = ">="
         asOpts(3) = "<"
         asOpts(4) = ">"
         asOpts(5) = "="

         ' ReformatString pads with single spaces, which lets keywords be searched as " And " even
         ' at the ends and keeps a character after every operator.
         sExp = ReformatString(sExp.Trim)

         asPrefix(0) = " "
         asPrefix(1) = "("
         asPrefix(2) = ","
         asPrefix(3) = "*"
         asPrefix(4) = "/"
         asPrefix(5) = "+"
         asPrefix(6) = "-"
         asSurfix(0) = "("
         ''''/////////////// to fetch the string position of iif(
         anPos = InStrFn(sExp, "iif", asPrefix, asSurfix)

         ''/////////////// need to process the whole iif so that opts order will be protected from inside out.
         If anPos IsNot Nothing Then
            soPart = GetRelationalPieceWithIIF(anPos, sExp, soKeyWords, asOpts)
            Return soPart
         End If

         ' IsNumericOrLiteral trims internally, so the padded text is accepted, and bDoubleNum
         ' reports a decimal without a type suffix.
         If IsNumericOrLiteral(sExp, False, bDoubleNum) Then
            If bDoubleNum Then sExp = sExp.Trim & "!"
            Return sExp
         End If

         ' At each step the i-th operator and the i-th keyword are replaced. The operator list
         ' runs "<=", "<>", ">=" before "<" and ">", so the two-character forms are consumed
         ' before their single-character parts.
         For i = 0 To asOpts.Length - 1
            sExp = ReplaceOperatorsWithSep(sExp, asOpts(i), "|", False)
            sExp = ReplaceOperatorsWithSep(sExp, " " & soKeyWords(i) & " ", "|", True)
         Next

         ' Collapsing "||" merges separators left side by side, such as those from "Not" after
         ' "=".
         sExp = ReplaceString(sExp, "  ", " ")
         soPart = ReplaceString(sExp, "||", "|")
         Return soPart
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

   End Function

   ''''/ this processes sExp for relational operators inside iif, then completes replacing logical ops
   Private Shared Function GetRelationalPieceWithIIF(ByVal anPos() As Integer, ByVal sExp As String, ByVal asKeywords() As String, ByVal asOpts() As String) As String
      ' Runs two passes: relational operators outside iif parentheses first, then logical
      ' keywords. The second pass recomputes iif positions on the intermediate text, because the
      ' Trim that ends ReplaceLogicalBitWiseOperators and the padding below can shift every index.
      ' The final collapses merge adjacent separators.
      Dim anPos0() As Integer
      Dim sExp0 As String

      sExp0 = ReplaceLogicalBitWiseOperators(anPos, sExp, asOpts, False)

      ' InStrFn needs a prefix character before "iif", so text that now starts with IIF( is given
      ' a leading space.
      If sExp0.Substring(0, 4).ToUpper.StartsWith("IIF(") Then
         sExp0 = " " & sExp0
      End If

      anPos0 = InStrFn(sExp0, "iif", New String() {" ", "(", ",", "*", "/", "+", "-"}, New String() {"("})

      sExp0 = ReplaceLogicalBitWiseOperators(anPos0, sExp0, asKeywords, True)

      sExp0 = ReplaceString(sExp0, "  ", " ")
      sExp0 = ReplaceString(sExp0, "||", "|")
      sExp0 = ReplaceString(sExp0, "| |", "|")

      Return sExp0.Trim
   End Function

   ''//////////////// generates an internal variable name
   Friend Shared Function TempVarName(ByRef nNum As Integer, ByVal bInExpParser As Boolean, ByVal bLoopVar As Boolean) As String
      ' Calls the full form with the boolean flag off.
      Return TempVarName(nNum, bInExpParser, bLoopVar, False)

   End Function

   Public Shared Function TempVarName(ByRef nNum As Integer, ByVal bInExpParser As Boolean, ByVal bLoopVar As Boolean, ByVal bBool As Boolean) As String
      Dim sNativeInfo As String = String.Empty
      Try

         ' The ByRef counter goes up before use, so a counter of 0 produces names ending in 1, and
         ' the caller's counter stays in step.
         nNum = nNum + 1

         ' The boolean prefix takes precedence over both other flags; otherwise bLoopVar picks the
         ' loop prefixes and bInExpParser picks the expression or language variant.
         If bBool Then
            Return BOOLVAR & nNum
         End If
         If bLoopVar Then

            If bInExpParser Then
               Return EXPLOOP & nNum
            Else
               Return LANGLOOP & nNum
            End If

         Else ' not loop var

            If bInExpParser Then
               Return EXPVAR & nNum
            Else
               Return LANGVAR & nNum
            End If
         End If

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

   End Function

   ''' <summary>
   ''' Same counting scheme as TempVarName for array names; e.g. counter 2 with bInExp False gives
   ''' "_NAArrVar3".
   ''' </summary>
   Public Shared Function TempArrayVarName(ByRef nNum As Integer, ByVal bInExp As Boolean) As String
      Dim sNativeInfo As String = String.Empty
      Try
         nNum = nNum + 1
         If bInExp Then
            Return EXPARRVAR & nNum
         Else
            Return LANGARRVAR & nNum
         End If

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''''/ NOTE sExp must be a single non-quote char. Returns true if it sits inside a quoted string of sLine
   Public Shared Function IsNonQuoteCharPartOfString(ByVal sLine As String, ByVal sExp As String, ByVal nExpStartPos As Integer, ByRef bValid As Boolean) As Boolean
      ' bValid is False, and the result False, when sExp is not one character or is a quote
      ' itself. Otherwise quote pairs are walked from the start of the line, and True is returned
      ' if nExpStartPos lies strictly inside one. In `x = "it's" 'c`, position 7 is inside quotes
      ' 4..9 and gives True, while position 11 gives False.
      Dim bFirstSQuote As Boolean
      Dim nxQ, nxQm As Integer

      Dim sNativeInfo As String = String.Empty
      Try

         If Not sExp.Length = 1 OrElse sExp = """" Then
            bValid = False
            Return False
         End If

         bValid = True


         Do
            ''////////// always starts a pair of open/close quote
            nxQ = sLine.IndexOf(""""c, nxQ)
            ' Once the next opening quote lies beyond the position, no later string can contain
            ' it.
            If nxQ = -1 OrElse nxQ > nExpStartPos Then Return False
            ''///// opening quote exists, find its closing quote
            nxQm = FindClosedQuote(sLine, nxQ, bFirstSQuote)
            If nxQm = -1 Then
               Return False
            ElseIf nxQm > nExpStartPos AndAlso nxQ < nExpStartPos Then
               Return True
            End If

            nxQ = nxQm + 1
         Loop

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Sets the bar name used by ReplaceBar's pattern.
   ''' </summary>
   Friend Sub SetBarVarName(ByVal sName As String)
      msBar = sName
   End Sub
   ''' <summary>
   ''' Sets the loop variable name FindOriLineNum substitutes for the bar name when comparing script
   ''' lines.
   ''' </summary>
   Friend Sub SetBarReplacementVarName(ByVal sName As String)
      msBarLoopVar = sName
   End Sub

   ''' <summary>
   ''' Stored upper-cased and trimmed so CompareVariableToLoopCondition can match after upper-casing
   ''' its input; duplicates are skipped.
   ''' </summary>
   Friend Sub AddVariableIntoLoopConditionList(ByVal sName As String)
      sName = sName.ToUpper.Trim
      If Not moConditionVariableList.Contains(sName) Then moConditionVariableList.Add(sName)
   End Sub

   ''' <summary>
   ''' Emits two lines of Visual Basic that size sDest to sSource and copy it, e.g. "a","b" gives
   ''' ReDim b(a.Length - 1) then Array.Copy(a, b, b.Length), each ending in CRLF.
   ''' </summary>
   Friend Function CopyArray(ByVal sSource As String, ByVal sDest As String) As String
      Return "ReDim " & sDest & "(" & sSource & ".Length - 1)" & vbCrLf & "Array.Copy(" & sSource & ", " & sDest & ", " & sDest & ".Length)" & vbCrLf

   End Function

   ''' <summary>
   ''' Fills the default long names only for missing keys, so values already put in the table win.
   ''' </summary>
   Private Sub AddDataKeyWords()
      If Not moKeyWordTable.ContainsKey("H") Then moKeyWordTable.Add("H", "High")
      If Not moKeyWordTable.ContainsKey("L") Then moKeyWordTable.Add("L", "Low")
      If Not moKeyWordTable.ContainsKey("O") Then moKeyWordTable.Add("O", "Open")
      If Not moKeyWordTable.ContainsKey("C") Then moKeyWordTable.Add("C", "Close")
      If Not moKeyWordTable.ContainsKey("V") Then moKeyWordTable.Add("V", "Volume")
   End Sub

   Friend Function ReadLine(ByVal sInputFile As String, ByRef nStartPos As Integer) As String
      ' The line counter passed here is a throwaway, so skipped lines are not reported to the
      ' caller.
      Return ReadLine(sInputFile, nStartPos, 0)
   End Function

   ''' <summary>
   ''' Returns the next logical line from CRLF-separated text starting at nStartPos and moves
   ''' nStartPos past it. Blank lines and whole-line comments are skipped and counted in nLines,
   ''' trailing ' comments are cut off, and lines ending in _ are joined. The result is padded and
   ''' space-collapsed by ReformatString. Text after the last CRLF is never returned, so the final
   ''' line must end in CRLF to be read.
   ''' </summary>
   Friend Function ReadLine(ByVal sInputFile As String, ByRef nStartPos As Integer, ByRef nLines As Integer) As String
      ''######################################################################################
      ''# Purpose:   read in a line in the form of string
      ''#        In:   the input file, the start position
      ''#       Out:   a line, or nothing by the end
      ''######################################################################################

      Dim soRetLine As String = Nothing

      Dim nEndPos, poQ As Integer


      ' A start beyond the last character means everything has been read.
      If nStartPos > sInputFile.Length - 1 Then
         ''''///////// user just added new line(s) at the end of the file
         Return Nothing
      End If

      ' Two leading spaces are prepended to the line text before the comment search, which works
      ' on the trimmed copy.
      Dim soTmpLine As String = "  " ''// a buffer

NewLine:
      nEndPos = sInputFile.IndexOf(vbCrLf, nStartPos)

      If nEndPos >= nStartPos Then

         soRetLine = sInputFile.Substring(nStartPos, nEndPos - nStartPos)
      End If

      ' No CRLF after the start means the remaining text has no line ending and is not read.
      If nEndPos = -1 Then
         Return Nothing
      End If

      ' Blank lines are stepped over; each one counted adds 1 to nLines.
      Do While soRetLine Is Nothing OrElse soRetLine.Trim.Length = 0
         If nEndPos - nStartPos = 1 Then
            ''''///// the last new line
            nStartPos = nEndPos

         Else
            nStartPos = nEndPos + 2
            nLines = nLines + 1
         End If

         nEndPos = sInputFile.IndexOf(vbCrLf, nStartPos)
         If nEndPos = -1 Then Return Nothing
         soRetLine = sInputFile.Substring(nStartPos, nEndPos - nStartPos)
      Loop

      If nEndPos > 0 Then
         soTmpLine = soTmpLine & sInputFile.Substring(nStartPos, nEndPos - nStartPos)

         ''''/////// trim off ' comment
         Dim bQValid As Boolean
         ' A quote mark inside a string literal is not a comment, so the search moves on while
         ' IsNonQuoteCharPartOfString says the mark is inside quotes.
         poQ = soTmpLine.Trim.IndexOf("'")
         Do While poQ <> -1 AndAlso IsNonQuoteCharPartOfString(soTmpLine.Trim, "'", poQ, bQValid)
            poQ = soTmpLine.Trim.IndexOf("'", poQ + 1)
         Loop
         If poQ <> -1 Then
            ' A comment at the start of the trimmed line makes the whole line a comment. The line
            ' is counted and the next line is read recursively. nEndPos is set so that the step
            ' below leaves nStartPos where the recursive call left it.
            If poQ = 0 Then
               nLines = nLines + 1

               nStartPos = nEndPos + 2
               soTmpLine = ReadLine(sInputFile, nStartPos, nLines)
               If soTmpLine Is Nothing Then Return Nothing
               nEndPos = nStartPos - 2
            Else
               soTmpLine = soTmpLine.Trim.Substring(0, poQ)
            End If
         End If

         ' After ReformatString the line ends with one padding space, which the continuation test
         ' below relies on.
         soTmpLine = ReformatString(soTmpLine)
      Else
         Return Nothing ''///// can't happen though
      End If

      nStartPos = nEndPos + 2

      ''/////////// " _ " at the end of line continues the line
      If soTmpLine.Length >= 2 Then
         ' The character before the padding space is the continuation mark: "a = 1 + _" then " 2"
         ' is read as " a = 1 + 2 ". The mark is removed and the next physical line is appended.
         If soTmpLine.Chars(soTmpLine.Length - 2) = "_" Then
            soTmpLine = Microsoft.VisualBasic.Left(soTmpLine, soTmpLine.Length - 2) & " "
            GoTo NewLine
         End If
      End If


      Return soTmpLine
   End Function

   ''''//// counts number of lines in an input file
   Friend Function CountLines(ByVal sCode As String) As Integer
      ' Counts CRLF sequences and adds one when text follows the last of them: "a\r\nb" gives 2,
      ' "a\r\nb\r\n" also 2, text without CRLF gives 1, empty text 0.
      Dim nNumOfLines As Integer = 0
      Dim nIndex As Integer
      If sCode Is Nothing OrElse sCode.Length = 0 Then Return 0

      nIndex = sCode.IndexOf(vbCrLf, nIndex)
      If nIndex = -1 Then
         nNumOfLines = 1
      End If

      While nIndex <> -1
         nNumOfLines = nNumOfLines + 1
         nIndex = sCode.IndexOf(vbCrLf, nIndex + 2)
      End While
      If sCode.IndexOf(vbCrLf) <> -1 AndAlso Not sCode.EndsWith(vbCrLf) Then nNumOfLines = nNumOfLines + 1

      Return nNumOfLines

   End Function

   ''''' turn multiple spaces into one space
   Friend Shared Function ReformatString(ByVal SExp As String) As String
      ' Pads both ends and collapses runs of spaces, so the result starts and ends with exactly
      ' one space: "  x  y " becomes " x y ". Spaces inside quoted strings collapse too.
      SExp = " " & SExp & " "
      SExp = ReplaceString(SExp, "  ", " ")

      Return SExp
   End Function

   ''' <summary>
   ''' Repeats the replacement until a pass leaves the length unchanged, so four spaces reduce to
   ''' one space in a single call.
   ''' </summary>
   Friend Shared Function ReplaceString(ByVal sOriString As String, ByVal sReplaced As String, ByVal sReplaceWith As String) As String
      Dim dLen, dLenAfterR As Integer

      dLen = sOriString.Length

      Do While dLenAfterR <> dLen
         dLen = sOriString.Length
         sOriString = sOriString.Replace(sReplaced, sReplaceWith)
         dLenAfterR = sOriString.Length
      Loop

      Return sOriString
   End Function

   ''' <summary>
   ''' Reads the whole file as text and closes the reader afterwards.
   ''' </summary>
   Friend Shared Function LoadFile(ByVal sPath As String) As String
      Dim f As System.IO.StreamReader
      Dim soTmp As String = Nothing
      f = System.IO.File.OpenText(sPath)

      soTmp = soTmp & f.ReadToEnd

      f.Close()

      Return soTmp
   End Function

   ''' <summary>
   ''' Formats one line of generated code: a tab, the text and CRLF.
   ''' </summary>
   Friend Function CodeHelper(ByVal sStr As String) As String

      Return vbTab & sStr & vbCrLf

   End Function

   ''' <summary>
   ''' Drops leading characters until a letter or underscore and trailing ones until a letter or
   ''' digit: "(-a1)" gives "a1". With bOneLevel at most one character goes from each end, so
   ''' "((a))" gives "(a)". A single remaining character is never removed.
   ''' </summary>
   Friend Function StripOffChars(ByVal sLine As String, ByVal bOneLevel As Boolean) As String
      Dim sChar As Char


      sLine = sLine.Trim

      If sLine Is Nothing OrElse sLine.Length = 0 Then
         Return sLine
      End If

      sChar = sLine.Chars(0)

      ' The loop stops at one character so the string never becomes empty.
      Do Until Char.IsLetter(sChar) OrElse sChar = "_"c

         If sLine.Length > 1 Then
            sLine = Microsoft.VisualBasic.Right(sLine, sLine.Length - 1)

            sChar = sLine.Chars(0)

            If bOneLevel Then Exit Do
         Else
            Exit Do
         End If

      Loop

      sChar = sLine.Chars(sLine.Length - 1)

      Do Until Char.IsLetterOrDigit(sChar)

         If (sLine.Length <= 1) Then Exit Do
         sLine = Microsoft.VisualBasic.Left(sLine, sLine.Length - 1)
         sChar = sLine.Chars(sLine.Length - 1)

         If bOneLevel Then Exit Do
      Loop

      StripOffChars = sLine

   End Function

   ''' <summary>
   ''' Records an error without treating sExp as a function name.
   ''' </summary>
   Friend Sub AddToErrors(ByVal sExp As String, ByVal sDesc As String, ByVal nLineNum As Integer)
      AddToErrors(sExp, sDesc, nLineNum, False)
   End Sub

   ''' <summary>
   ''' Adds one error line to moErrors. A positive nLineNum is used directly, e.g. Line:5;"expr",
   ''' desc; the expression is left out if empty or if it contains an internal array name. Otherwise
   ''' the error is tied to the script lines whose text holds sExp. For a map entry "3|9" that gives
   ''' Line:3;9;"Avg(C,10)", bad. An error already listed for the same first line and description is
   ''' not added twice.
   ''' </summary>
   Friend Sub AddToErrors(ByVal sExp As String, ByVal sDesc As String, ByVal nLineNum As Integer, ByVal bFunction As Boolean)
      ''############################################################################################
      ''# Purpose:  adding one error information to moErrors
      ''#       In:  erring expression, error description, line num in moOriFile
      ''############################################################################################


      Dim ai As String()
      Dim bNew As Boolean = True
      Dim bMember As Boolean
      Dim i, nErrLine As Integer
      Dim j As IEnumerator
      Dim soTmp As String
      Dim sKey As String = Nothing


      If nLineNum > 0 Then
         soTmp = "Line" & ":" & nLineNum & ";"
         ' An expression holding a generated array name would mean nothing to the user, so only
         ' the description is shown.
         If sExp IsNot Nothing AndAlso sExp.Length > 0 AndAlso InStr(sExp, LANGARRVAR, CompareMethod.Text) = 0 Then
            soTmp = soTmp & """" & sExp & """" & ", " & sDesc
         Else
            soTmp = soTmp & " , " & sDesc
         End If
         nErrLine = nLineNum
      Else
         ''/////////////////////// find orifile entry
         j = moOriFile.Keys.GetEnumerator
         ' Keys are visited in Hashtable order, which is not script-line order, so when several
         ' lines match, the first one reached wins.
         Do While j.MoveNext
            sKey = CStr(j.Current)
            If bFunction Then
               ' For a function, a key must hold an assignment calling it, "=name(", once spaces
               ' are removed, either as written or after ReverseBack turns long keyword names into
               ' their short keys. Keys starting with ' are whole-line comments and are skipped.
               bMember = (Not sKey.Trim.StartsWith("'") AndAlso (InStr(sKey.Replace(" ", "").Trim, "=" & sExp & "(", CompareMethod.Text) > 0 OrElse InStr(ReverseBack(sKey).Replace(" ", "").Trim, "=" & ReverseBack(sExp).Trim & "(", CompareMethod.Text) > 0))
            Else
               bMember = (Not sKey.Trim.StartsWith("'") AndAlso (InStr(sKey, sExp, CompareMethod.Text) > 0 OrElse InStr(ReverseBack(sKey).Trim, ReverseBack(sExp).Trim, CompareMethod.Text) > 0))
            End If


            If bMember Then
               ' Stored values are one or more line numbers joined by "|"; the first becomes
               ' nErrLine for the duplicate check.
               ai = Split(CStr(moOriFile.Item(sKey)), "|")
               soTmp = "Line" & ":"
               nErrLine = CInt(ai(0))
               For i = 0 To ai.Length - 1
                  soTmp = soTmp & CInt(ai(i)) & ";"
               Next

               soTmp = soTmp & """" & sExp & """" & ", " & sDesc


               For i = 0 To moErrors.Count - 1
                  If InStr(CStr(moErrors.Item(i)), CStr(nErrLine) & ";", CompareMethod.Text) <> 0 AndAlso InStr(CStr(moErrors.Item(i)), sDesc, CompareMethod.Text) <> 0 Then
                     bNew = False
                     Exit For
                  Else
                     bNew = True
                  End If

               Next
               If bNew Then
                  moErrors.Add(soTmp)
               End If

               Exit Sub
            End If
         Loop


         ''''////// search the original lines for the expression
         ai = FindOriLines(sExp)
         ' No matching script line at all means the error is dropped without a trace.
         If ai.Length = 0 Then Exit Sub
         soTmp = "Line" & ":"
         nErrLine = CInt(ai(0))
         For i = 0 To ai.Length - 1
            soTmp = soTmp & CInt(ai(i)) & ";"
         Next

         soTmp = soTmp & """" & sExp & """" & ",  " & sDesc
      End If

      ''''////////// the same expression with different descriptions is still allowed
      For i = 0 To moErrors.Count - 1
         ' Duplicates are found by the first line number followed by ";" plus the description, so
         ' the same expression with a different description is still recorded.
         If InStr(CStr(moErrors.Item(i)), CStr(nErrLine) & ";", CompareMethod.Text) <> 0 AndAlso InStr(CStr(moErrors.Item(i)), sDesc.Trim, CompareMethod.Text) <> 0 Then
            bNew = False
            Exit For
         Else
            bNew = True
         End If
      Next

      If bNew Then moErrors.Add(soTmp)


   End Sub

   ''' <summary>
   ''' Returns the line numbers of the first map key that contains the expression, compared as
   ''' written and after ReverseBack, each with and without spaces. Returns an empty array when
   ''' nothing matches.
   ''' </summary>
   Private Function FindOriLines(ByVal sExp As String) As String()
      Dim sOriLine As String()
      Dim sExp0 As String
      Dim i As IEnumerator
      Dim sKey0 As String

      sOriLine = New String(-1) {}

      sExp = sExp.Trim  ''/// the exp that caused error
      ' Expressions with a generated array name are first mapped back to the call they stand for,
      ' so the search looks for text the script actually contains.
      If InStr(sExp, LANGARRVAR, CompareMethod.Text) > 0 Then
         sExp0 = FindFnCallByInternalVariable(sExp)
         sExp0 = ReverseBack(sExp0).Trim
      Else
         sExp0 = ReverseBack(sExp).Trim
      End If

      i = moOriFile.Keys.GetEnumerator

      Do While i.MoveNext
         sKey0 = CStr(i.Current)

         If InStr(sKey0, sExp.Trim, CompareMethod.Text) > 0 OrElse InStr(sKey0, sExp0.Trim, CompareMethod.Text) > 0 _
          OrElse InStr(sKey0.Replace(" ", ""), sExp.Replace(" ", "").Trim, CompareMethod.Text) > 0 OrElse InStr(sKey0.Replace(" ", ""), sExp0.Replace(" ", "").Trim, CompareMethod.Text) > 0 Then

            sOriLine = Split(CStr(moOriFile.Item(sKey0)), "|")

            Return sOriLine

         End If
      Loop

      Return sOriLine

   End Function


   ''' <summary>
   ''' Replaces the first moExpFunc value found in sExp with its key and stops. Entries are visited
   ''' in SortedList key order, and the comparison ignores case. With an entry "F(x)" mapped to
   ''' "_NAArrVar3", "_NAArrVar3 &gt; 5" becomes "F(x) &gt; 5".
   ''' </summary>
   Private Function FindFnCallByInternalVariable(ByVal sExp As String) As String
      If moExpFunc Is Nothing Then Return sExp

      Dim sTmp, skey As String
      Dim i As Integer
      For i = 0 To moExpFunc.Count - 1
         sTmp = CStr(moExpFunc.GetByIndex(i)).Trim
         If InStr(sExp, sTmp, CompareMethod.Text) > 0 Then
            skey = CStr(moExpFunc.GetKey(i)).Trim
            sExp = sExp.Replace(sTmp, skey)
            Return sExp
         End If
      Next

      Return sExp
   End Function

   ''''/////////  assigns original file line numbers and populates moOriFile,
   ''''''/////// the return value indicates whether the code has "return" statements
   Friend Function InitLineNumberAndCheckReturn(ByVal sFile As String, ByVal sConvtFile As String) As Boolean
      ' Numbers the lines of sFile from 1 and records each trimmed, comment-stripped line in
      ' moOriFile, with numbers of identical lines joined by "|". It also records each line number
      ' in moSortedOriFile, giving every physical line a number even inside continued lines. It
      ' returns True if any line starts with "return", ignoring case. Text after the last CRLF is
      ' not numbered. sConvtFile is only searched and does not affect the result.
      Dim bHasReturn As Boolean = False
      Dim nOriLine, nConvLine, nUnderscoreStartPos, nContLines, nContStart As Integer

      ' Clearing per-pass state here is what lets the same instance be reused for another script.
      mbIIFFlag = False

      moExtraLines.Clear()


      ' Reusing the existing tables keeps references handed out earlier pointing at live data;
      ' both tables are cleared together so numbers and text stay aligned.
      If moOriFile Is Nothing Then
         moOriFile = New Hashtable(New System.Collections.CaseInsensitiveHashCodeProvider, New System.Collections.CaseInsensitiveComparer)
      Else
         moOriFile.Clear()
         moSortedOriFile.Clear()
      End If


      Dim ni, sPos, j As Integer
      Dim sSubstr As String
      Dim bQValid As Boolean

      ' ni is the CRLF ending the current line and j its first character; equal values mean an
      ' empty line.
      ni = sFile.IndexOf(vbCrLf, j)
      nConvLine = sConvtFile.IndexOf(vbCrLf, nConvLine)

      While ni <> -1

         sSubstr = ""

         nOriLine = nOriLine + 1

         nUnderscoreStartPos = nUnderscoreStartPos + 1 ''///// underscore count

         ''////// account for empty line....
         If ni <> j Then
            sSubstr = sFile.Substring(j, ni - j).Trim


            ''''//////// for  ..._ ending lines
            If sSubstr.Trim.EndsWith("_") Then
               ' A continued line is read whole through ReadLine, which moves j past its last
               ' physical line; ni is reset to that line's CRLF.
               nContStart = j
               sSubstr = ReadLine(sFile, j).Trim
               ni = j - 2
               ' The number of CRLFs swallowed is (span length - span length without CRLFs) / 2.
               ' For "a = 1 + _\r\n 2\r\n" the span 0..13 loses 2 characters, giving 1 extra
               ' physical line.
               nContLines = (ni - nContStart - sFile.Substring(nContStart, ni - nContStart).Replace(vbCrLf, "").Length) \ 2

            End If

            ' Only a comment mark outside quotes ends the code, and one at column 0 is kept, so
            ' whole-line comments stay in the map as keys starting with '. Lookups elsewhere skip
            ' those keys.
            sPos = sSubstr.IndexOf("'")
            Do While sPos <> -1 AndAlso IsNonQuoteCharPartOfString(sSubstr, "'", sPos, bQValid)
               sPos = sSubstr.IndexOf("'", sPos + 1)
            Loop
            If sPos > 0 Then
               sSubstr = sSubstr.Substring(0, sPos)
            End If

            sSubstr = sSubstr.Trim


            ' Checked after comment removal, so a commented-out return does not count.
            If sSubstr.ToLower.StartsWith("return") Then ''///////////////// Return XXXX
               bHasReturn = True
            End If

            ' Keys ignore case, so "X = 1" and "x = 1" share one entry and collect both line
            ' numbers, such as "3|17".
            If Not moOriFile.ContainsKey(sSubstr) Then
               moOriFile.Add(sSubstr, nOriLine)
            Else ''////////////// same code, any error on any line can be tracked to all lines of the code
               moOriFile.Item(sSubstr) = CStr(moOriFile.Item(sSubstr)) & "|" & CStr(nOriLine)
            End If

         End If

         '''''''////////// this is for the original line.
         moSortedOriFile.Add(nOriLine, sSubstr)
         ' Each folded physical line gets its own empty entry so later numbers keep matching the
         ' editor.
         Do While nContLines > 0
            nOriLine = nOriLine + 1
            moSortedOriFile.Add(nOriLine, "")
            nContLines = nContLines - 1
         Loop


         ''//////////////////// want line by line info
         j = ni + 2

         ni = sFile.IndexOf(vbCrLf, ni + 2)
      End While

      Return bHasReturn

   End Function

   ''' <summary>
   ''' Adds three placeholder entries after nTemp and advances the ByRef counter by 3, so numbering
   ''' continues past them.
   ''' </summary>
   Private Sub AddExtraLines(ByRef nTemp As Integer)
      ''/// each original line has 3 corresponding added lines
      Dim j As Integer
      For j = 0 To 2
         nTemp = nTemp + 1
         moSortedOriFile.Add(nTemp, " ")
      Next

   End Sub
   ''' <summary>
   ''' Keys and values are trimmed. A new value is appended with "|" only when it is not already a
   ''' substring of the stored text, ignoring case.
   ''' </summary>
   Friend Sub UpdateConvertedFile(ByVal sKey As String, ByVal sValue As String)
      sKey = sKey.Trim
      sValue = sValue.Trim

      If moConvFile.ContainsKey(sKey) Then

         If InStr(CStr(moConvFile.Item(sKey)), sValue, CompareMethod.Text) = 0 Then
            moConvFile.Item(sKey) = CStr(moConvFile.Item(sKey)) & sValue & "|"
         End If

      Else
         moConvFile.Add(sKey, sValue)
      End If

   End Sub

   ''' <summary>
   ''' Appends trimmed entries, skipping exact "" and ",".
   ''' </summary>
   Friend Sub addVars(ByVal asVars() As String, ByRef oVars As ArrayList)
      Dim j As Integer
      For j = 0 To asVars.Length - 1
         If asVars(j) <> "" AndAlso asVars(j) <> "," Then
            oVars.Add(asVars(j).Trim)

         End If
      Next

   End Sub

   ''' <summary>
   ''' Grows asVars by oVars.Count and fills the new slots from oVars in order. When a binary search
   ''' of the array finds an item's bracket-free form, that found slot is overwritten instead and
   ''' the new slot stays "". Starting from Nothing, the result is simply the trimmed items of
   ''' oVars.
   ''' </summary>
   Friend Sub addToVars(ByRef asVars() As String, ByVal oVars As ArrayList)
      Dim j, i, nPrevSize, nNewVarStartInd As Integer
      Dim sPure As String

      If oVars.Count = 0 Then Exit Sub

      If asVars Is Nothing Then
         nPrevSize = 0
      Else
         nPrevSize = asVars.Length
      End If


      ReDim Preserve asVars(nPrevSize - 1 + oVars.Count)

      For nNewVarStartInd = nPrevSize To asVars.Length - 1
         asVars(nNewVarStartInd) = ""
         sPure = RemoveParentheses(CStr(oVars.Item(j)), False)

         i = Array.BinarySearch(asVars, sPure)
         If i < 0 Then
            asVars(nNewVarStartInd) = CStr(oVars.Item(j)).Trim
         Else
            asVars(i) = CStr(oVars.Item(j)).Trim
         End If

         j = j + 1
      Next

   End Sub

   ''' <summary>
   ''' Parenthesis-or-square form that discards the tail.
   ''' </summary>
   Friend Function RemoveParentheses(ByVal sStr As String, ByVal bSquare As Boolean) As String
      Return RemoveParentheses(sStr, bSquare, Nothing)

   End Function
   ''''''///////// may input "(ab) * cd"  ==> ab
   Friend Function RemoveParentheses(ByVal sStr As String, ByVal bSquare As Boolean, ByRef sTail As String) As String
      ' Trims, then, for the chosen bracket type: returns the text unchanged if there is no
      ' opening bracket. If the bracket is not at the start, returns the part before it and puts
      ' the rest in sTail: "Avg(C,10)" gives "Avg" and tail "(C,10)". If the text starts with the
      ' bracket, returns what lies between it and the last closing bracket: "(ab) * cd" gives
      ' "ab".
      Dim nSPos As Integer
      Dim oStr As String()
      Dim sSep As String


      sStr = sStr.Trim

      If bSquare Then
         sSep = GetBracketType(enumBracketType.enumSquare)
      Else
         sSep = GetBracketType(enumBracketType.enumParenthesis)
      End If

      ''//////// left bracket is in sSep before | and right bracket is after
      oStr = Split(sSep, "|")

      nSPos = sStr.IndexOf(oStr(0))
      If nSPos = -1 Then Return sStr
      ' For square brackets, text that does not end with "]" is returned whole, so "A[1]+b" is not
      ' split.
      If sStr.LastIndexOf(oStr(1)) <> sStr.Length - 1 Then
         If bSquare Then Return sStr
      End If

      ''////////// parentheses not at the beginning of a string
      If nSPos > 0 Then
         sTail = sStr.Substring(nSPos).Trim
         sStr = sStr.Substring(0, nSPos).Trim
      ElseIf nSPos = 0 Then

         If sStr.IndexOf(oStr(1)) = -1 Then Return sStr

         ' LastIndexOf is used, so "(a)+(b)" gives "a)+(b".
         sStr = sStr.Substring(1, sStr.LastIndexOf(oStr(1)) - 1)

      Else
         sTail = ""
      End If

      Return sStr
   End Function


   ''''''''///  returns nothing only when invalid input is given
   Friend Function GetBarNum(ByVal sVarOperand As String, ByVal sLoopVar As String, ByVal nLineNum As Integer) As String
      ' Square-bracket form: reads the bar index from name[...].
      Return GetBarNum(sVarOperand, True, sLoopVar, nLineNum)
   End Function

   ''' <summary>
   ''' Returns the text between the first opening and first closing bracket as the bar index.
   ''' Positive integers come back as is ("C[3]" gives "3"). A plain name is returned unchanged
   ''' ("C[n]" gives "n"). A known array call is rewritten with the loop variable. Nothing is
   ''' returned when there is no opening bracket or on any error, which is logged through
   ''' AddToErrors.
   ''' </summary>
   Friend Function GetBarNum(ByVal sVarOperand As String, ByVal bSquare As Boolean, ByVal sLoopVar As String, ByVal nLineNum As Integer) As String
      Dim sTmp As String
      Dim nRBkPos, nLBkPos As Integer
      Dim soTmp, sLeft, sRight As String

      sLeft = CStr(IIf(bSquare, "[", "("))
      sRight = CStr(IIf(bSquare, "]", ")"))


      nLBkPos = sVarOperand.IndexOf(sLeft)
      If nLBkPos = -1 Then Return Nothing
      nRBkPos = sVarOperand.IndexOf(sRight)

      If nRBkPos = -1 Then
         AddToErrors(sVarOperand, "Missing Closing " & sRight, nLineNum)
         Return Nothing
      End If


      ' The first closing bracket is used, so with nested brackets the content is cut at the inner
      ' closing one.
      sTmp = sVarOperand.Substring(nLBkPos + 1, nRBkPos - nLBkPos - 1)

      ''///////////// for all constants
      If IsNumeric(sTmp) Then
         ''/////// zero or negative number is not valid.
         Try
            ' A decimal such as 1.5 passes IsNumeric but fails Integer.Parse, landing in the
            ' FormatException branch. Zero and negatives fall past this block to the final error
            ' at the end.
            If Integer.Parse(sTmp) > 0 Then
               Return sTmp
            End If

         Catch ef As FormatException
            AddToErrors("[" & sTmp & "]", "[" & sTmp & "]" & " " & "contains invalid value", nLineNum)
            Return Nothing
         Catch ef As OverflowException
            AddToErrors("[" & sTmp & "]", "[" & sTmp & "]" & " " & "contains overflow value", nLineNum)
            Return Nothing
         Catch ef As ArithmeticException
            AddToErrors("[" & sTmp & "]", "[" & sTmp & "]" & " " & "contains invalid arighmetic expression", nLineNum)
            Return Nothing
         End Try

      Else
         ' Content with no letter or $ and not numeric cannot name anything.
         If FindTheFirstLetter(sTmp) < 0 Then
            AddToErrors(sTmp, "Invalid bar number", nLineNum)
            Return Nothing
         End If

         ' A call inside the bar must be a plain array name with no arithmetic in its bracket-free
         ' form, and it must be listed in moArrVarNamesList to be rewritten.
         If sTmp.IndexOf("(") <> -1 Then
            soTmp = RemoveParentheses(sTmp, False)
            If soTmp.IndexOfAny(New Char() {"+"c, "-"c, "*"c, "/"c, "\"c}) = -1 AndAlso Not moArrVarNamesList Is Nothing Then
               If moArrVarNamesList.ContainsKey(soTmp) Then
                  sTmp = ReplaceArrayVariable(sTmp, sLoopVar)
                  Return sTmp
               End If
            Else
               AddToErrors("", "No function used in bar number", nLineNum)
               Return Nothing
            End If

         Else
            Return sTmp
         End If
      End If


      ' Reached for zero or negative numbers and for calls that are not listed array names.
      AddToErrors(sVarOperand, "Missing Closing " & sRight, nLineNum)
      Return Nothing ''///// use ori input exp, not processed...

   End Function


   ''' <summary>
   ''' Replaces the first case-sensitive match through ReplacePartOfString over the window from 0 to
   ''' the match's end. Everything before the match is lowercased as well: "Q + Ab + Ab" with Ab to
   ''' x gives "q + x + Ab".
   ''' </summary>
   Friend Function ReplaceFirstFound(ByVal sOriExp As String, ByVal sOld As String, ByVal sNew As String) As String
      Dim nIndex As Integer

      nIndex = sOriExp.IndexOf(sOld)

      If nIndex <> -1 Then
         sOriExp = ReplacePartOfString(0, nIndex + sOld.Length, sOriExp, sOld, sNew)
      End If
      Return sOriExp

   End Function

   ''''''''/// turns a += b into a = a + b, keeping the part before and the comment after
   Friend Function ReplaceCombinedOperators(ByVal sExp As String) As String
      ' Expands the first compound operator found, tried in the order +=, -=, *=, /= rather than
      ' by position. "x += 2" becomes " x = x + 2 ". Text before the target, up to the last space
      ' or ":", is kept in front. Anything from the first ":" after the operator is kept after. "a
      ' = 1 : b *= 3" becomes " a = 1 : b = b * 3 ".
      Dim asCombinedOpts As String()
      Dim j, i As Integer
      Dim sLeft, sRight, sComment As String
      Dim soOpt As String
      Dim sReturn As String

      asCombinedOpts = New String(3) {"+=", "-=", "*=", "/="}
      sComment = Nothing

      For j = 0 To asCombinedOpts.Length - 1
         i = sExp.IndexOf(asCombinedOpts(j))

         If i <> -1 Then
            sLeft = " " & sExp.Substring(0, i).Trim
            sRight = Microsoft.VisualBasic.Right(sExp, sExp.Length - i - 2).Trim

            ' A ":" separates statements, so the target name is whatever follows the last one;
            ' without a ":" it is the last space-separated word.
            If sLeft.IndexOf(":"c) = -1 Then
               sReturn = sLeft.Substring(0, sLeft.LastIndexOf(" "c))
               sLeft = sLeft.Substring(sLeft.LastIndexOf(" "c)).Trim
            Else
               sReturn = sLeft.Substring(0, sLeft.LastIndexOf(":"c) + 1)
               sLeft = sLeft.Substring(sLeft.LastIndexOf(":"c) + 1).Trim
            End If

            ' Text after a ":" on the right is a following statement and is carried over
            ' unchanged.
            If sRight.IndexOf(":"c) <> -1 Then
               sComment = sRight.Substring(sRight.IndexOf(":"c))
               sRight = sRight.Substring(0, sRight.IndexOf(":"c)).Trim
            End If

            soOpt = asCombinedOpts(j)
            If soOpt = "+=" Then
               sRight = sLeft & " + " & sRight
            ElseIf soOpt = "-=" Then
               sRight = sLeft & " - " & sRight
            ElseIf soOpt = "*=" Then
               sRight = sLeft & " * " & sRight
            ElseIf soOpt = "/=" Then
               sRight = sLeft & " / " & sRight
            End If


            ' sComment is Nothing when no ":" follows, which concatenates as an empty string.
            sExp = sReturn & " " & sLeft & " = " & sRight & " " & sComment
            Return sExp
         End If
      Next

      Return sExp

   End Function

   ''''''///////// splits sExp by sSep, skipping separators inside brackets
   Friend Function ParseExpWithSep(ByVal sExp As String, ByVal sSep As String, ByVal nLineNum As Integer) As String()
      ' Splits on sSep only outside ( ) and { } groups. "a, f(b, c), d" with "," gives {"a","f(b,
      ' c)","d"}, trimmed by addToVars. Text with no bracket or no separator goes straight to
      ' Split, whose parts are not trimmed. An unclosed bracket logs an error and returns Nothing.
      Dim asVars As String() = Nothing
      Dim nListPos, nPOp0, nPCl0 As Integer
      Dim acDetLpr() As Char
      Dim nFstSpPos As Integer
      Dim nStartPos As Integer
      Dim nTmp As enumBracketType
      Dim oVars As New ArrayList
      Dim soVar As String

      nStartPos = 0
      nListPos = 0
      acDetLpr = New Char(1) {"("c, "{"c}

      ' A pair enclosing the whole text is removed first, so "(a, b)" is split as "a, b".
      sExp = RemoveOuterParentheses(sExp, True).Trim

      nPOp0 = sExp.IndexOfAny(acDetLpr) ''/// find the paren ( or {
      nFstSpPos = InStr(1, sExp, sSep, CompareMethod.Text) - 1


      ' InStr is 1-based, hence the -1 to get a 0-based separator index.
      If nPOp0 = -1 OrElse nFstSpPos = -1 Then
         asVars = Split(sExp, sSep, -1, CompareMethod.Text)
         Return asVars
      End If

      ''/////// (..(), or {...}
      nTmp = DetermineBracketType(sExp.Chars(nPOp0))
      ' nPCl0 closes the bracket group in view; separators between nPOp0 and nPCl0 are skipped.
      nPCl0 = FindClosingPosition(sExp, nStartPos, nTmp)
      If nPCl0 = -1 Then
         AddToErrors(sExp, "Missing closing bracket or parentheis", nLineNum)
         Return Nothing
      End If


NewPair:
      If nPOp0 = -1 Then
         ''///// no more open brackets
         soVar = sExp.Substring(nListPos + 1, nFstSpPos - nListPos - 1)
         oVars.Add(soVar)
         nListPos = nFstSpPos

         nFstSpPos = InStr(nFstSpPos + 2, sExp, sSep, CompareMethod.Text) - 1

      ElseIf nFstSpPos < nPCl0 AndAlso nFstSpPos > nPOp0 Then ''////// sep in between the brackets
         ' A separator inside the current group is passed over by searching again after it.
         nFstSpPos = InStr(nFstSpPos + 2, sExp, sSep, CompareMethod.Text) - 1
      ElseIf nFstSpPos > nPCl0 Then
         ' A separator past the current group ends a field unless another group opens before it,
         ' in which case that group's closing bracket is found first.
         nPOp0 = sExp.IndexOfAny(acDetLpr, nPCl0)
         If nPOp0 > nFstSpPos OrElse nPOp0 = -1 Then
            soVar = sExp.Substring(CInt(IIf(nListPos = 0, nListPos, nListPos + 1)), CInt(IIf(nListPos = 0, nFstSpPos, nFstSpPos - nListPos - 1)))
            oVars.Add(soVar)
            nListPos = nFstSpPos
            nFstSpPos = InStr(nFstSpPos + 2, sExp, sSep, CompareMethod.Text) - 1
         Else
            nPOp0 = sExp.IndexOfAny(acDetLpr, nPCl0)
            nTmp = DetermineBracketType(sExp.Chars(nPOp0))
            nPCl0 = FindClosingPosition(sExp, nStartPos, nTmp)
            If nPCl0 = -1 Then
               AddToErrors(sExp, "Missing Closing Bracket", nLineNum)
               Return Nothing
            End If


         End If
      Else
         ' A separator before any bracket group ends the field at once; the first field starts at
         ' 0, later ones one past the previous separator.
         soVar = sExp.Substring(CInt(IIf(nListPos = 0, nListPos, nListPos + 1)), CInt(IIf(nListPos = 0, nFstSpPos, nFstSpPos - nListPos - 1)))
         oVars.Add(soVar)
         nListPos = nFstSpPos
         nFstSpPos = InStr(nFstSpPos + 2, sExp, sSep, CompareMethod.Text) - 1
      End If

      ' After the last separator the remaining text is the final field.
      If nFstSpPos = -1 Then ''//##### reach end of string
         If nListPos = 0 Then
            soVar = sExp.Substring(nListPos)
         Else
            soVar = sExp.Substring(nListPos + sSep.Length)
         End If

         oVars.Add(soVar)
         GoTo ett
      End If

      If Not nFstSpPos = -1 Then GoTo NewPair
ett:

      addToVars(asVars, oVars)
      Return asVars
   End Function

   ''' <summary>
   ''' Maps a bracket character of either side to its type; any other character falls through to the
   ''' enum's default, enumSquare.
   ''' </summary>
   Private Function DetermineBracketType(ByVal nChar As Char) As enumBracketType
      Select Case nChar
         Case "("c, ")"c
            Return enumBracketType.enumParenthesis
         Case "["c, "]"c
            Return enumBracketType.enumSquare
         Case "{"c, "}"c
            Return enumBracketType.enumCurly
      End Select

   End Function

   ''' <summary>
   ''' Returns the bracket part of a call with its digits removed, e.g. "X(12)" gives "()". Text
   ''' starting with "(" just loses its digits, and text with no "(" comes back unchanged.
   ''' </summary>
   Friend Function ReturnEmptyBracket(ByVal sExp As String) As String
      Dim o As New System.Text.RegularExpressions.Regex("[\d]")


      sExp = sExp.Trim
      ' sExp is passed as the ByRef tail, so it is replaced by the part from the first "(" on; the
      ' returned name is discarded.
      If sExp.Chars(0) <> "("c Then RemoveParentheses(sExp, False, sExp)

      If sExp.Chars(0) = "("c Then
         sExp = o.Replace(sExp, "")

      End If

      Return sExp.Trim

   End Function

   ''' <summary>
   ''' Form without a bar offset: the index becomes just the loop variable.
   ''' </summary>
   Friend Function ReplaceArrayVariable(ByVal sArrVar As String, ByVal sLoopVar As String) As String
      Return ReplaceArrayVariable(sArrVar, sLoopVar, Nothing)
   End Function

   ''' <summary>
   ''' Rebuilds name(loop) or name(loop-bar) from the text before the first "(" and appends the
   ''' remaining tail. "A" with i and 2 gives "A(i-2)". When a bar offset is given and the tail
   ''' holds "[", the part before it is kept.
   ''' </summary>
   Friend Function ReplaceArrayVariable(ByVal sArrVar As String, ByVal sLoopVar As String, ByVal sBar As String) As String


      Dim sPiece As String
      Dim sRestPiece As String = Nothing

      sPiece = RemoveParentheses(sArrVar, False, sRestPiece)

      If Not sRestPiece Is Nothing AndAlso sRestPiece.IndexOf("[") <> -1 AndAlso sBar IsNot Nothing Then
         sRestPiece = RemoveParentheses(sRestPiece, True)
      End If

      If sBar Is Nothing Then
         sArrVar = sPiece & "(" & sLoopVar & ")" & sRestPiece
      Else
         sArrVar = sPiece & "(" & sLoopVar & "-" & sBar & ")" & sRestPiece
      End If
      Return sArrVar.Trim
   End Function

   ''''/// finds the largest constant bar number and collects the non-constant ones in sBars
   Friend Function FindTheMaxNumOfBars(ByVal sExpression As String, ByRef nBars As Integer, ByRef sBars As String, ByRef bFunc As Boolean, ByVal nLineNum As Integer) As Boolean
      ' Scans every [..] pair: numeric contents raise nBars to the largest value, and other
      ' contents are gathered distinct in sBars, joined by "|". "C[2] + C[5] + C[n] + H[m]" gives
      ' nBars 5 and sBars "n|m". bFunc becomes True only when a second distinct non-numeric index
      ' appears. A value below 1 or an unparsable number returns False, the latter also logging an
      ' error.
      Dim j, nPStartbar, nPEndbar As Integer
      Dim sTmp As String

      bFunc = False

      nBars = 0
      sBars = Nothing

      nPStartbar = 0
      nPEndbar = 0

      Do While nPStartbar < sExpression.Length
         ' Both searches resume after the previous "]", so pairs are taken left to right without
         ' overlap.
         nPStartbar = sExpression.IndexOf("[", nPEndbar) ''/// handles multiple occurence
         nPEndbar = sExpression.IndexOf("]", nPEndbar) ''//// first occurence

         If nPStartbar = -1 OrElse nPEndbar = -1 OrElse nPEndbar < nPStartbar Then Exit Do

         sTmp = sExpression.Substring(nPStartbar + 1, nPEndbar - nPStartbar - 1).Trim() ''/// between [ and ]

         If IsNumber(sTmp) Then
            Try
               j = Integer.Parse(sTmp)
            Catch ef As FormatException
               AddToErrors("[" & sTmp & "]", "[" & sTmp & "]" & " " & "contains invalud bar value", nLineNum)
               Return False
            Catch ef As OverflowException
               AddToErrors("[" & sTmp & "]", "[" & sTmp & "]" & " " & "contains a overflow value", nLineNum)
               Return False
            Catch ef As ArithmeticException
               AddToErrors("[" & sTmp & "]", "[" & sTmp & "]" & " " & "contains invalid arithemetic expression", nLineNum)
               Return False
            End Try

            If j < 1 Then Return False
         Else
            ' Recorded only while the loop-condition comparison mode is on.
            If mbNeedToCompare Then ''/////////// need check content of [ ]
               AddVariableIntoLoopConditionList(sTmp)
            End If

            If sBars Is Nothing Then
               sBars = sBars & sTmp
            ElseIf Not ContainsBar(sBars, sTmp) Then
               sBars = sBars & "|" & sTmp
               bFunc = True

            End If
         End If

         ' j keeps the last numeric value, so a non-numeric pair cannot raise nBars above an
         ' earlier number.
         If nBars < j Then nBars = j

         nPEndbar = nPEndbar + 1


      Loop

      Return True

   End Function

   ''' <summary>
   ''' Exact membership in a "|"-joined list, ignoring case: "|n|m|" contains "|m|" but not "|mm|".
   ''' </summary>
   Private Function ContainsBar(ByVal sBars As String, ByVal sNBars As String) As Boolean
      sBars = "|" & sBars & "|"
      If InStr(sBars, "|" & sNBars & "|", CompareMethod.Text) > 0 Then
         Return True
      Else
         Return False
      End If
   End Function

   '''' generates a function returning the largest of the bars
   Friend Sub GetTheLargest(ByVal sBars As String, ByRef sFuncHead As String, ByRef sCode As String, ByRef nCounter As Integer, ByVal bLang As Boolean)
      ' Emits a private function returning the largest of the bar expressions in sBars, and the
      ' call text for it. For sBars "n|m", counter 0 and bLang False, the counter becomes 1. The
      ' code declares _NAFunctionExp1Largest( ByVal n As Integer , ByVal m As Integer ) As Integer
      ' and sFuncHead is "_NAFunctionExp1Largest( n, m)".
      Dim j As Integer
      Dim asBars, asIvars As String()
      Dim sFnName As String

      nCounter = nCounter + 1
      ' The counter is raised first, so each generated function gets a new number.
      sFnName = FUNCNAME & CStr(IIf(bLang, "Lang" & nCounter, "Exp" & nCounter))

      asBars = Split(sBars, "|")
      ReDim asIvars(asBars.Length - 1)

      sCode = Nothing

      ' With bLang the parameters get temporary names from TempVarName, which also raises
      ' nCounter, e.g. _NAVar2 and _NAVar3 after the function number 1. The call still passes the
      ' bar expressions themselves.
      If bLang Then
         asIvars(0) = TempVarName(nCounter, Not bLang, False)

         sCode = sCode & "Private Function " & sFnName & "Largest( ByVal " & asIvars(0) & " As Integer "

      Else
         sCode = sCode & "Private Function " & sFnName & "Largest( ByVal " & asBars(0) & " As Integer "
      End If

      sFuncHead = Nothing
      sFuncHead = sFnName & "Largest( " & asBars(0)


      ''''' must make parameter list
      For j = 1 To asBars.Length - 1
         If bLang Then
            asIvars(j) = TempVarName(nCounter, Not bLang, False)

            sCode = sCode & ",  ByVal " & asIvars(j) & " As Integer "
         Else
            sCode = sCode & ",  ByVal " & asBars(j) & " As Integer "
         End If
         sFuncHead = sFuncHead & ", " & asBars(j)
      Next
      sFuncHead = sFuncHead & ")"


      sCode = sCode & ") As Integer" & vbCrLf


      ' The body compares the parameter names, which are the temporary names when bLang is set.
      If bLang Then
         asBars = asIvars
      End If
      sCode = sCode & CodeHelper("Dim nLarge    As Integer") & vbCrLf
      sCode = sCode & CodeHelper("nLarge = " & asBars(0))


      For j = 0 To asBars.Length - 2
         sCode = sCode & CodeHelper("If nLarge < " & asBars(j + 1) & " Then")
         sCode = sCode & vbTab & CodeHelper(" nLarge = " & asBars(j + 1))
         sCode = sCode & CodeHelper("End If")
      Next
      sCode = sCode & CodeHelper("Return nLarge")
      sCode = sCode & "End Function" & vbCrLf

   End Sub

   ''''' returns the name before the first matched parentheses pair, with or without square brackets
   Friend Function PickArrayVar(ByVal sexp As String, ByVal bwithbracket As Boolean, ByVal nLineNum As Integer) As String
      ' Returns the name before the first matched "(" group: "Avg(C, 10) + 1" gives "Avg". With
      ' bwithbracket False any [..] part is also dropped. Nothing is returned when there is no "("
      ' or it is at position 0. An unclosed "(" logs an error.
      Dim nPOpol, nPClor, nPStart As Integer

      sexp = RemoveOuterParentheses(sexp, True)

      nPOpol = sexp.IndexOf("(")
      If nPOpol <= 0 Then
         Return Nothing
      End If

      Do
         nPStart = nPOpol
         ' nPOpol is ByRef and comes back as -2 when no "(" exists from that point, which ends the
         ' search.
         nPClor = FindClosingPosition(sexp, nPOpol)
         If nPClor = -1 AndAlso nPOpol = -2 Then Return Nothing


         If nPClor = -1 AndAlso nPOpol >= 0 Then
            AddToErrors(sexp, "missing closing )", nLineNum)
            Exit Do
         ElseIf nPClor <> nPStart AndAlso nPClor > 0 Then
            ''''/// the first parentheses pair is matched
            sexp = sexp.Substring(0, nPStart)
            If bwithbracket Then
               Return sexp
            End If


            ''/////// finally (a) or a
            sexp = RemoveParentheses(sexp, True)

            Return sexp
         Else
            ' An unmatched group moves the search to the next "(" after it.
            nPOpol = sexp.IndexOf("(", nPClor) ''/// handles multiple occurences
            If nPOpol = -1 Then Exit Do

         End If

      Loop
      Return sexp
   End Function

   ''' <summary>
   ''' Reduces an operand to its bare name: "-Avg(C,10)" gives "Avg". The cut is made at the first
   ''' [, (, ) or ] that lies after the first letter, and stray punctuation is removed by
   ''' StripOffChars. Numbers and literals are returned as they are.
   ''' </summary>
   Friend Function GetNameOnly(ByVal sStr As String) As String
      sStr = RemoveOuterParentheses(sStr, True)

      If IsNumericOrLiteral(sStr, False) Then Return sStr

      Dim nIndex0 As Integer = FindTheFirstLetter(sStr)
      Dim nIndex As Integer

      ' Brackets before the first letter are ignored here, so a leading "(" survives for
      ' StripOffChars to remove.
      nIndex = sStr.IndexOf("[")
      If nIndex <> -1 AndAlso nIndex > nIndex0 Then sStr = Microsoft.VisualBasic.Left(sStr, nIndex)
      nIndex = sStr.IndexOf("(")
      If nIndex <> -1 AndAlso nIndex > nIndex0 Then sStr = Microsoft.VisualBasic.Left(sStr, nIndex)
      nIndex = sStr.IndexOf(")")
      If nIndex <> -1 AndAlso nIndex > nIndex0 Then sStr = Microsoft.VisualBasic.Left(sStr, nIndex)
      nIndex = sStr.IndexOf("]")
      If nIndex <> -1 AndAlso nIndex > nIndex0 Then sStr = Microsoft.VisualBasic.Left(sStr, nIndex)


      If IsNumericOrLiteral(sStr, False) Then Return sStr

      sStr = StripOffChars(sStr, False)

      Return sStr
   End Function


   ''' <summary>
   ''' True if the text contains "&lt;" or "&gt;" anywhere, quotes included, or a logical keyword
   ''' followed by a space outside the first quoted string, such as "x And y".
   ''' </summary>
   Friend Shared Function IsBoolExp(ByVal sExp As String) As Boolean
      Dim acSpec() As Char = New Char(1) {">"c, "<"c}
      Dim asOpts() As String = New String(5) {"And", "Or", "Not", "Xor", "AndAlso", "OrElse"}

      If sExp.IndexOfAny(acSpec) <> -1 Then Return True
      If IndexOfAnyInString(sExp, asOpts, True) <> -1 Then Return True

      Return False

   End Function

   ''' <summary>
   ''' Same test, discarding the double flag.
   ''' </summary>
   Friend Shared Function IsNumericOrLiteral(ByVal sExp As String, ByVal bLiteralOnly As Boolean) As Boolean
      Dim dContent As Boolean = False

      Return IsNumericOrLiteral(sExp, bLiteralOnly, dContent)

   End Function

   Friend Shared Function IsNumericOrLiteral(ByVal sExp As String, ByVal bLiteralOnly As Boolean, ByRef bDoubleNum As Boolean) As Boolean

      ' Nothing or empty text is neither a number nor a literal.
      If sExp Is Nothing OrElse sExp.Length = 0 Then Return False

      sExp = sExp.Trim

      ''''////// any operator excludes this
      If sExp.IndexOfAny(New Char() {"+"c, "-"c, "*"c, "/"c}) <> -1 Then Return False


      ' Any +, -, * or / means an expression, so even "-5" returns False. bLiteralOnly skips the
      ' number test and leaves only the keywords and quoted strings below.
      If Not bLiteralOnly AndAlso IsNumber(sExp, bDoubleNum) Then Return True

      If StrComp(sExp, "True", CompareMethod.Text) = 0 Then Return True
      If StrComp(sExp, "False", CompareMethod.Text) = 0 Then Return True
      If StrComp(sExp, "Nothing", CompareMethod.Text) = 0 Then Return True
      If StrComp(sExp, "SymbolData.NumRec", CompareMethod.Text) = 0 Then Return True

      Dim nFstSq, nLstSq As Integer

      ''''''/// a quoted string literal, optionally followed by c
      sExp = ReformatString(sExp)
      ' After ReformatString the text is padded by one space, so a quoted literal spans index 1 to
      ' Length - 2, or to Length - 3 followed by c for a Char literal like "x"c.
      nFstSq = sExp.IndexOf(""""c)
      If nFstSq = -1 Then Return False

      nLstSq = sExp.LastIndexOf(""""c)
      If nFstSq = 1 Then
         If nLstSq = sExp.Length - 2 Then Return True
         If nLstSq = sExp.Length - 3 AndAlso Char.ToLower(sExp.Chars(sExp.Length - 2)) = "c"c Then Return True
      End If


      Return False

   End Function
   ''' <summary>
   ''' Number test, discarding the double flag.
   ''' </summary>
   Friend Shared Function IsNumber(ByVal sStr As String) As Boolean

      Return IsNumber(sStr, False)

   End Function

   ''/////// 20 ==> true, also 20Bar-like numbers followed by a non-alphanumeric char, 99#, MaxValue/MinValue
   Friend Shared Function IsNumber(ByVal sStr As String, ByRef bDoubleNumber As Boolean) As Boolean
      ' True for plain numbers ("20"). Also true for a number followed by a letter that is last or
      ' followed by a non-alphanumeric character ("20b", "20b+"), for a number with a type
      ' character (&, !, #, %, @) such as "99#", and for bare "MaxValue" or "MinValue".
      ' bDoubleNumber is set for a plain number containing "." and no type character.
      Dim i As Integer
      Dim sNumStr, sEnd As String
      Dim acSpecials() As Char

      acSpecials = New Char(4) {"&"c, "!"c, "#"c, "%"c, "@"c}
      bDoubleNumber = False

      If sStr Is Nothing OrElse sStr.Length = 0 Then Return False

      ' All spaces are removed first, so "2 0" is tested as "20".
      sStr = sStr.Replace(" ", "")


      ' i is the first letter or $, which splits a numeric head from its suffix.
      i = FindTheFirstLetter(sStr)
      If i > 0 Then
         sNumStr = sStr.Substring(0, i)
      Else
         sNumStr = sStr.Trim
      End If


      If IsNumeric(sNumStr) Then
         ' No letter at all: the whole text is numeric.
         If i < 0 Then ''2 == "2"

            If sNumStr.IndexOf(".") > -1 AndAlso sNumStr.IndexOfAny(acSpecials) = -1 Then bDoubleNumber = True

            Return True

         ElseIf i = sStr.Length - 1 Then
            ' The letter is the last character, as in "20b".
            Return True
         ElseIf sNumStr = sStr Then
            Return True
         ElseIf Not Char.IsLetterOrDigit(sStr.Chars(i + 1)) Then
            Return True
         End If

      ElseIf i < 0 AndAlso IsLastCharOneOfTheSpecials(sNumStr, acSpecials) Then ''99#
         ' The type character is dropped and the rest tested again.
         If IsNumber(Left(sNumStr, sNumStr.Length - 1)) Then Return True

      Else
         sEnd = Right(sNumStr, sNumStr.Length - 1).Trim

         ' sEnd is whatever follows the first "."; with no "." that is the whole text, which is
         ' how bare "MaxValue" matches its own first character.
         sEnd = sNumStr.Substring(sNumStr.IndexOf(".") + 1)

         If StrComp(sEnd, "maxvalue", CompareMethod.Text) = 0 OrElse StrComp(sEnd, "minvalue", CompareMethod.Text) = 0 Then
            If sNumStr.Chars(0) = "-"c OrElse sNumStr.Chars(0) = "+"c OrElse sNumStr.Chars(0) = sEnd.Chars(0) Then Return True
         End If


      End If

      Return False

   End Function

   ''/////// checks if last char is one of the specials
   Private Shared Function IsLastCharOneOfTheSpecials(ByVal sExp As String, ByVal acSpecial() As Char) As Boolean
      ' Looks only at the final character; the text must not be empty.
      Dim c As Char
      Dim i As Integer

      c = sExp.Chars(sExp.Length - 1)

      For i = 0 To acSpecial.Length - 1
         If c = acSpecial(i) Then Return True
      Next

      Return False

   End Function

   ''' <summary>
   ''' Finds the first letter or $.
   ''' </summary>
   Private Shared Function FindTheFirstLetter(ByVal sStr As String) As Integer
      Return FindTheFirstLetter(sStr, False, False)
   End Function

   ''/////// returns the position of the first + or -, the first digit, or the first letter or $
   Private Shared Function FindTheFirstLetter(ByVal sStr As String, ByVal bMinusPlus As Boolean, ByVal bDigits As Boolean) As Integer
      ' Returns the first "+" or "-" when bMinusPlus, the first digit when bDigits, else the first
      ' letter or $; -1 when none is found.
      Dim i As Integer


      For i = 0 To sStr.Length - 1
         If bMinusPlus Then
            If sStr.Chars(i) = "+"c Or sStr.Chars(i) = "-"c Then
               Return i
            End If
         ElseIf bDigits Then
            If Char.IsDigit(sStr.Chars(i)) Then
               Return i
            End If
         Else
            If Char.IsLetter(sStr.Chars(i)) OrElse sStr.Chars(i) = "$"c Then
               Return i
            End If
         End If
      Next

      Return -1

   End Function

   ''////////// called with For bareNum = bar To bar1 - 1
   Friend Function GetLoopHeader(ByVal sLoopvar As String, ByVal sStart As String, ByVal sEnd As String) As String
      ' Builds a For header stopping one before sEnd: "i", "0", "n" give "For i =  0 To n-1".
      GetLoopHeader = "For " & sLoopvar & " =  " & sStart & " To " & sEnd & "-1"
   End Function

   ''////////// returns the line number of the end of the block started by sKey
   Friend Function GetEndLineForInequation(ByVal sKey As String, ByVal sline As String, ByVal nInit As Integer, ByVal sLoopVar As String, ByVal nLineNum As Integer) As Integer
      Dim oS As New Stack, i As Integer
      Dim sString, sLine0 As String
      Dim sConv As String = FindFnCallByInternalVariable(sline)


      ' Any other keyword has no block end to look for and returns 0 at once.
      Select Case sKey.ToLower

         Case "if"
            sString = "End If"
         Case "select"
            sString = "End Select"
         Case "while"
            sString = "End While"
         Case "for"
            sString = "Next"
         Case "do"
            sString = "Loop"
         Case Else
            sString = ""
            Return 0
      End Select


      ' With sLoopVar set, each line has the bar keyword replaced by the loop variable before
      ' comparing, matching how sline was built.
      For i = nInit - 1 To moSortedOriFile.Count - 1
         sLine0 = CStr(moSortedOriFile.GetByIndex(i)).Trim
         If Not sLoopVar Is Nothing Then
            sLine0 = ConvertExp(sLine0, sLoopVar)
         End If


         If Not sLine0.Trim.StartsWith("'") Then  ''//// not a comment line
            ' The starting line is recognised either by exact text or by starting with the keyword
            ' and containing sline, with any generated call mapped back, once spaces are removed.
            If StrComp(sLine0.Trim, sline.Trim, CompareMethod.Text) = 0 OrElse (sLine0.Trim.ToLower.StartsWith(sKey.ToLower) AndAlso InStr(sLine0.Replace(" ", "").Trim, sConv.Replace(" ", "").Trim, CompareMethod.Text) > 0) Then
               oS.Push(CInt(moSortedOriFile.GetKey(i)))
            ElseIf InStr(sLine0.Trim, sString, CompareMethod.Text) > 0 Then
               ' An end marker seen while the stack is empty means the start was never found, so 0
               ' is returned.
               If oS.Count > 0 Then
                  oS.Pop()

                  If oS.Count = 0 Then
                     Return CInt(moSortedOriFile.GetKey(i))

                  End If

               Else
                  Return 0
               End If


            ElseIf InStr(sLine0.Trim, sKey.Trim, CompareMethod.Text) > 0 AndAlso IsBeginKeyword(sLine0, sKey, nLineNum) Then
               ' A nested block of the same kind is recognised only when IsBeginKeyword confirms
               ' the keyword starts the line, so ElseIf does not open a new If.
               oS.Push(moSortedOriFile.GetKey(i))
            End If

         End If


      Next

      ' If the scan ends with blocks still open, the most recently opened line number is returned.
      If oS.Count > 0 Then Return CInt(oS.Pop) Else Return 0

   End Function

   ''' <summary>
   ''' Replaces the script's bar keyword, the "bar" entry of KeyWordPairTable, with the loop
   ''' variable. The bracket rule is off, so "bar[1]" is converted too; the result keeps
   ''' ReplaceStringWith's padding.
   ''' </summary>
   Private Function ConvertExp(ByVal sExp As String, ByVal sLoopVar As String) As String
      Dim sOld As String

      sOld = CStr(Me.KeyWordPairTable("bar"))
      sExp = ReplaceStringWith(sExp, sOld, sLoopVar, False)

      Return sExp

   End Function


   ''''''// checks whether sKey begins sLine as a keyword
   Friend Function IsBeginKeyword(ByVal sLine As String, ByVal sKey As String, ByVal nLineNum As Integer) As Boolean
      ' True when the line, trimmed, starts with sKey followed by "(" or a space, ignoring case:
      ' "If(a) Then" and "If a Then" pass, "ElseIf a" and "Iff x" do not. "For(" and "Dim(" log a
      ' syntax error and give False.
      Dim nIndex As Integer

      If sLine Is Nothing Then Return False

      ' The added trailing space lets a line that is only the keyword still match sKey & " ".
      sLine = sLine.Trim & " "
      nIndex = InStr(sLine, sKey & "(", CompareMethod.Text)

      ' After trimming, a real start is at 1-based position 1; position 2 is accepted only if the
      ' first character is a space.
      If nIndex > 0 AndAlso nIndex <= 2 Then
         If StrComp(sKey, "For", CompareMethod.Text) = 0 Then
            AddToErrors(sLine, "Invalid Syntax. No () used in For loop", nLineNum)
            Return False
         ElseIf StrComp(sKey, "Dim", CompareMethod.Text) = 0 Then
            AddToErrors(sLine, "Invalid Syntax. No () used in Declaration", nLineNum)
            Return False
         End If

         If nIndex = 2 And sLine.Chars(0) = " " Then Return True
         If nIndex = 1 Then Return True

         Return False

      Else
         nIndex = InStr(sLine, sKey & " ", CompareMethod.Text)
         If nIndex > 0 Then
            If nIndex = 1 Then Return True
            If nIndex = 2 And sLine.Chars(0) = " " Then Return True
         End If
         Return False

      End If

   End Function

   ''//// sLine is of the form XXX = IIF(cond, YY, ZZ)
   Friend Function IsIIFEquation(ByVal sLine As String, ByRef sCode As String, ByVal nLineNum As Integer) As Boolean
      ' Recognises lines of the form name = IIF(cond, a, b) and puts "If cond Then " in sCode: "x
      ' = IIF(a > b, 1, 2)" gives "If a > b Then ". The "=" must come before "IIF".
      Dim nRight, nIndex0 As Integer
      Dim oParts As String()


      nIndex0 = sLine.IndexOf("=")
      nRight = InStr(sLine, "IIF", CompareMethod.Text)

      If nRight > 0 AndAlso nIndex0 <> -1 AndAlso nIndex0 < nRight Then
         Dim sS As String = sLine.Substring(nIndex0 + 1).Trim

         ' Drops "IIF" and then one outer parenthesis from each end, leaving the argument list.
         sS = Microsoft.VisualBasic.Right(sS, sS.Length - 3).Trim
         sS = StripOffChars(sS, True).Trim

         oParts = ParseExpWithSep(sS, ",", nLineNum)

         sCode = "If " & oParts(0) & " Then "

         Return True
      End If

      Return False

   End Function

   ''' <summary>
   ''' Tries an exact Contains first, then sorts the caller's list in place, ignoring case, and
   ''' binary-searches it. A case-insensitive match therefore also reorders the list.
   ''' </summary>
   Friend Function IsInArrayList(ByVal oArrayList As ArrayList, ByVal sVar As String) As Boolean
      Dim oTmpAL As ArrayList
      oTmpAL = New ArrayList(oArrayList)

      If oArrayList.Contains(sVar) Then
         Return True
      End If

      oArrayList.Sort(New System.Collections.CaseInsensitiveComparer)

      If oArrayList.BinarySearch(sVar, New System.Collections.CaseInsensitiveComparer) >= 0 Then
         Return True
      End If


      Return False

   End Function

   ''///////////////// finds the original line number(s) of an expression starting with sKey
   Friend Function FindOriLineNum(ByVal sExp As String, ByVal sKey As String) As String
      ' Returns the "|"-joined line numbers of the first non-comment script line that starts with
      ' sKey and equals sExp. Equality is checked after ReverseBack, or after the bar variable is
      ' replaced by the loop variable. Nothing is returned when none matches.
      Dim sKeyinOF, sExpTmp As String


      sExp = sExp.Trim

      ' An expression registered through AddToCombinedOptList is first swapped for its stored
      ' counterpart so it can equal the script text.
      If moCombinedOptLists.ContainsKey(sExp) Then
         sExp = CStr(moCombinedOptLists.Item(sExp))
      End If

      For Each sKeyinOF In moOriFile.Keys
         ' Keys containing ' are skipped entirely, including code lines whose strings contain an
         ' apostrophe.
         If sKeyinOF.IndexOf("'"c) = -1 AndAlso StartWith(sKeyinOF, sKey) Then

            sExpTmp = ReverseBack(sKeyinOF)
            If StrComp(sExpTmp, sExp, CompareMethod.Text) = 0 Then
               Return CStr(moOriFile.Item(sKeyinOF))
            ElseIf StrComp(sExp, ReplaceBar(sKeyinOF, Me.msBarLoopVar), CompareMethod.Text) = 0 Then
               ' ReplaceBar is given one script line as its text, so it returns that line with the
               ' bar name swapped for the loop variable. Any other key that happens to be a
               ' substring of it is swapped too.
               Return CStr(moOriFile.Item(sKeyinOF))
            End If
         End If
      Next

      Return Nothing


   End Function

   ''''' replaces the bar variable with the loop variable in every original line found in sFile
   Friend Function ReplaceBar(ByVal sFile As String, ByVal sLoopvar As String) As String
      ' For each non-comment script line that contains the bar name as a separate word, the line
      ' is rewritten with the loop variable in its place. Every copy of that line inside sFile is
      ' then replaced. With bar name "bar" and "i", "x = bar + 1" becomes "x = i + 1" wherever it
      ' appears in sFile.
      Dim sOldPattern As String
      Dim soKey As String
      Dim soBarExp As String = Nothing
      Dim match As System.Text.RegularExpressions.Match
      Dim regex As System.Text.RegularExpressions.Regex
      Dim bMatch As Boolean


      sOldPattern = VarPatterns(Me.msBar)

      ' Non-word characters on both sides stop partial matches such as "mybar"; VarPatterns makes
      ' the case-sensitive regex accept any casing.
      Dim pattern As String = "[\W]" & sOldPattern & "[\W]"
      regex = New System.Text.RegularExpressions.Regex(pattern)

      For Each soKey In moOriFile.Keys

         bMatch = False

         If soKey.IndexOf("'"c) = -1 Then

            soBarExp = soKey.Trim
            soKey = " " & soKey & " "

            ''//////// if bar variable is in an expression AND a constant string
            If soKey.IndexOf("""") >= 0 Then
               ' Break and DebugMsg lines with quoted text go through ReplaceNonString, starting
               ' after the first "(", so the bar name inside the message text is left alone.
               If soBarExp.ToLower.StartsWith("break") OrElse soBarExp.ToLower.StartsWith("debugmsg") Then
                  soKey = ReplaceNonString(soBarExp, Me.msBar, sLoopvar, True)
                  bMatch = True
                  GoTo xxxee
               End If
            End If

            ' Each match includes its delimiters, so the bar name is replaced within the matched
            ' text and that text is then replaced in the line.
            match = regex.Match(soKey)
            While match.Success

               ''''''/// the match may include more than the bar variable, so another sub-match is needed
               Dim s As String = System.Text.RegularExpressions.Regex.Replace(match.Value, sOldPattern, sLoopvar)

               soKey = soKey.Replace(match.Value, s)

               match = match.NextMatch

               bMatch = True

            End While

         End If

xxxee:

         ' soBarExp is the line text as written, which is what occurs in sFile.
         If bMatch Then sFile = sFile.Replace(soBarExp, soKey.Trim)

      Next

      Return sFile
   End Function

   ''' <summary>
   ''' Turns long data keywords back into their short keys, e.g. "High[1] + x" into "H[1] + x",
   ''' using KeyWordPairTable.
   ''' </summary>
   Friend Function ReverseBack(ByVal sexp As String) As String

      Dim i As Integer
      ' Two rounds are needed because a match consumes its delimiters. In " High-High " the first
      ' round replaces only " High-", and the second catches "-High ".
      For i = 0 To 1
         sexp = ReverseExp("H", sexp)
         sexp = ReverseExp("L", sexp)
         sexp = ReverseExp("V", sexp)
         sexp = ReverseExp("C", sexp)
         sexp = ReverseExp("O", sexp)
      Next
      Return sexp

   End Function
   ''/////// replaces the keyword for sKey by sKey itself
   Private Function ReverseExp(ByVal sKey As String, ByVal sexp As String) As String
      ' Replaces every whole-word occurrence of the long name stored under sKey with sKey itself.
      ' The expression is padded with spaces so the delimiter classes can match at both ends, and
      ' the padding is removed before returning. An unknown key returns the padded text unchanged.
      Dim sPart, sOpenKey As String
      Dim match As System.Text.RegularExpressions.Match
      Dim rx As System.Text.RegularExpressions.Regex
      Dim rx0 As System.Text.RegularExpressions.Regex

      sexp = " " & sexp & " "

      Select Case sKey

         Case "H"
            sOpenKey = CStr(moKeyWordTable.Item("H"))
         Case "L"
            sOpenKey = CStr(moKeyWordTable.Item("L"))
         Case "C"
            sOpenKey = CStr(moKeyWordTable.Item("C"))
         Case "O"
            sOpenKey = CStr(moKeyWordTable.Item("O"))
         Case "V"
            sOpenKey = CStr(moKeyWordTable.Item("V"))
         Case Else
            sOpenKey = ""
            Return sexp

      End Select

      rx = New System.Text.RegularExpressions.Regex(sOpenKey, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

      ' The delimiter class excludes underscores, letters and digits, with IgnoreCase, so
      ' "HighValue" or "my_High" are not touched.
      sOpenKey = "[^_a-z0-9]" & sOpenKey & "[^_a-z0-9]"
      rx0 = New System.Text.RegularExpressions.Regex(sOpenKey, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

      match = rx0.Match(sexp) ''/// case insensitive
      While match.Success

         sPart = match.Value
         sPart = rx.Replace(sPart, sKey)

         sexp = sexp.Replace(match.Value, sPart)

         match = match.NextMatch


      End While

      sexp = sexp.Substring(1, sexp.Length - 2)

      Return sexp

   End Function

   ''' <summary>
   ''' Only the first value for a trimmed key is kept; later ones are ignored.
   ''' </summary>
   Friend Sub AddToCombinedOptList(ByVal sKey As String, ByVal sValue As String)
      If Not moCombinedOptLists.Contains(sKey.Trim) Then moCombinedOptLists.Add(sKey.Trim, sValue.Trim)

   End Sub
   ''' <summary>
   ''' True when the first regex match of sStartWith, ignoring case, is also how sLine begins. "if
   ''' x" with "if" gives True, and "x if" gives False. sStartWith is used as a pattern, so regex
   ''' characters in it take effect.
   ''' </summary>
   Friend Function StartWith(ByVal sLine As String, ByVal sStartWith As String) As Boolean
      Dim regex As System.Text.RegularExpressions.Regex
      Dim match As System.Text.RegularExpressions.Match

      regex = New System.Text.RegularExpressions.Regex(sStartWith, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      match = regex.Match(sLine)

      If match.Success Then
         Dim value As String = match.Value
         If sLine.StartsWith(value) Then Return True

      End If

      Return False
   End Function

   ''/////////////// looking for an element of arguments set, based on the name, original argument and array flag
   Friend Function Contains(ByRef atArgs() As ArgumentsSet, ByVal sName As String, ByVal sType As String _
                        , ByRef nIndex As Integer, ByVal sOriArg As String, ByVal bIsBar As Boolean, ByVal bArray As Boolean) As Boolean
      ' Finds the first argument entry with the same name ignoring case, whose sOriArgument occurs
      ' within sOriArg, and whose array flag equals bArray. Its index goes to nIndex. sType and
      ' bIsBar do not take part.
      Dim j As Integer
      If atArgs Is Nothing Then Return False

      For j = 0 To atArgs.Length - 1

         If StrComp(atArgs(j).sArgumentName, sName, CompareMethod.Text) = 0 AndAlso (InStr(sOriArg, atArgs(j).sOriArgument, CompareMethod.Text) > 0) AndAlso atArgs(j).bIsArray = bArray Then
            nIndex = j
            Return True
         End If

      Next

      Return False

   End Function

   ''''''//// returns the index of the first match only
   Friend Function ContainsArgName(ByVal sName As String, ByVal sOriName As String, ByVal atArgs() As ArgumentsSet, ByVal bOriName As Boolean) As Integer
      ' With bOriName only sOriArgument is compared with sName. Otherwise both sArgumentName and
      ' sOriArgument must match, ignoring case. Returns the first index, or -1 when none matches
      ' or sName is Nothing.
      Dim j As Integer
      If sName Is Nothing Then Return -1

      For j = 0 To atArgs.Length - 1
         If bOriName Then ''// tempVar has orig_name
            If String.Compare(atArgs(j).sOriArgument, sName, True) = 0 Then
               Return j
            End If

            Continue For
         End If


         If String.Compare(atArgs(j).sArgumentName, sName, True) = 0 AndAlso String.Compare(atArgs(j).sOriArgument, sOriName, True) = 0 Then
            Return j
         End If

      Next
      Return -1

   End Function


   ''' <summary>
   ''' Returns the generated function name from FUNCNAME up to the next "(", e.g. "x =
   ''' _NAFunctionExp1Largest( n, m)" gives "_NAFunctionExp1Largest"; Nothing if absent.
   ''' </summary>
   Friend Function GetInternalFnNameOnly(ByVal sLine As String) As String
      Dim nPos As Int32
      Dim soFnName, sTmp As String


      nPos = InStr(sLine, FUNCNAME, CompareMethod.Text)
      If nPos > 0 Then
         ''''''/////// this one is fnName + other var + (
         sTmp = sLine.Substring(nPos - 1)
         nPos = sTmp.IndexOf("(")
         If nPos > 0 Then
            soFnName = sTmp.Substring(0, nPos)
            Return soFnName.Trim
         End If

      End If

      Return Nothing

   End Function

   ''///// return the parameters of sFuncPrototype
   Friend Function GetFunctionParameters(ByVal sFuncPrototype As String, ByRef sFuncName As String, ByVal bGenedNameInside As Boolean, ByVal nLineNum As Integer) As String()
      ' Returns the top-level comma-separated arguments of a call. "Avg(C, 10)" gives {"C", "
      ' 10"}, untrimmed, because the plain Split path is taken. Empty parentheses return Nothing.
      ' With bGenedNameInside the name is taken from the text; otherwise sFuncName must already
      ' hold it, since its length decides where the arguments start.
      Dim sTmp As String

      sFuncPrototype = RemoveParentheses(sFuncPrototype, True)
      sFuncPrototype = sFuncPrototype.Trim

      If bGenedNameInside Then
         sFuncName = GetNameOnly(sFuncPrototype)

      End If

      sTmp = sFuncPrototype.Substring(sFuncName.Length)

      ' "()" after the name means a call with no parameters.
      If IsEmptyParenthese(sTmp) Then Return Nothing ''/// no function parameters found....

      sTmp = RemoveOuterParentheses(sTmp, True)


      Return ParseExpWithSep(sTmp, ",", nLineNum)

   End Function

   ''''''''/////////// only good for expression not function variables
   Friend Function IsExpInOriFile(ByVal sExp As String, ByRef sOriLine As String) As Boolean
      ' True if the expression, after ReverseBack, occurs in a non-comment script line either as
      ' written or after ReverseBack of that line; sOriLine then holds that line's text.
      Dim sOriexp As String


      sExp = ReverseBack(sExp).Trim

      For Each sOriexp In moOriFile.Keys
         If sOriexp.IndexOf("'"c) = -1 Then
            If InStr(sOriexp, sExp, CompareMethod.Text) > 0 Then

               sOriLine = sOriexp
               Return True
            Else
               sOriLine = sOriexp
               sOriexp = ReverseBack(sOriexp).Trim
               If InStr(sOriexp, sExp, CompareMethod.Text) > 0 Then

                  Return True
               End If
            End If
         End If


      Next
      Return False
   End Function

   ''' <summary>
   ''' Moves entries containing "[" to the front by swapping, returning a new array.
   ''' {"a","b[1]","c","d[2]"} becomes {"b[1]","d[2]","c","a"}, so the other entries can change
   ''' order.
   ''' </summary>
   Friend Function MoveNBarFront(ByVal asVars() As String) As String()
      Dim soTmp As String
      Dim i, j As Integer
      Dim anewVars(asVars.Length - 1) As String

      Array.Copy(asVars, anewVars, asVars.Length)

      j = 0
      For i = 0 To anewVars.Length - 1
         If anewVars(i).IndexOf("[") <> -1 Then
            soTmp = anewVars(i)
            If i > j Then
               anewVars(i) = anewVars(j)
               anewVars(j) = soTmp
               j = j + 1
            Else
               If anewVars(j).IndexOf("[") <> -1 Then j = j + 1
            End If

         End If

      Next

      Return anewVars

   End Function

   ''''/////////////// a valid operand is a number, or a name optionally followed by one [index]
   Friend Function IsValidOperand(ByVal sOperand As String, ByVal bLogError As Boolean, ByVal nLineNum As Integer) As Boolean

      ' Strips an enclosing pair unless the operand is "()", then removes all spaces before
      ' testing.
      If Not IsEmptyParenthese(sOperand) Then
         sOperand = RemoveOuterParentheses(sOperand, True)
      End If


      sOperand = sOperand.Replace(" ", "")

      If IsNumeric(sOperand) Then Return True

      ' A name: letter or underscore, word characters, then at most one [..] holding only letters
      ' and digits. "C[1]" and "_a1[n]" pass; "C[n+1]" and "a.b" do not.
      Dim regex As New System.Text.RegularExpressions.Regex("^[_a-z]\w*([[][\da-z]+]){0,1}$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

      If regex.IsMatch(sOperand) Then Return True

      If bLogError Then
         AddToErrors(sOperand, sOperand & " is not a valid operand", nLineNum)
      End If

      Return False


   End Function

   ''''//// true if the first + or - of sExp is at nPos and comes before any letter or digit
   Friend Function IsPlusMinus(ByVal sExp As String, ByVal nPos As Integer) As Boolean
      ' True when the first "+" or "-" sits at nPos and no letter, $ or digit comes before it,
      ' i.e. a leading sign as in "-A[i]" or "-(4 + 5)" at 0. "a - b" gives False.
      Dim nFstPM As Integer
      Dim nFstNonDigit As Integer
      Dim nFstDigit As Integer


      nFstPM = FindTheFirstLetter(sExp, True, False)
      nFstNonDigit = FindTheFirstLetter(sExp)
      nFstDigit = FindTheFirstLetter(sExp, False, True)

      If nFstNonDigit >= 0 AndAlso sExp.Chars(nFstNonDigit) <> "$"c AndAlso Not Char.IsLetter(sExp.Chars(nFstNonDigit)) Then
         nFstNonDigit = sExp.Length - 1
      End If

      If nFstDigit >= 0 AndAlso Not Char.IsDigit(sExp.Chars(nFstDigit)) Then
         nFstDigit = sExp.Length - 1
      End If

      ''/////////////// -A[i], -(4 + 5)
      If nFstPM >= 0 Then
         If nFstNonDigit < 0 OrElse nFstPM <= nFstNonDigit Then
            If nFstDigit < 0 OrElse nFstPM <= nFstDigit Then

               If nFstPM = nPos Then
                  Return True
               End If
            End If
         End If
      End If

      Return False

   End Function

   ''' <summary>
   ''' Adds 4 to nNum for each IIF after the first, found by InStrFn with a space, comma or "="
   ''' before and "(" after. "x = IIF(a, IIF(b,1,2), 3)" finds two and adds 4.
   ''' </summary>
   Friend Sub AddNestedIIFs(ByVal sLine As String, ByRef nNum As Integer)
      ''/////// each nested iif requires extra lines to be added
      Dim anPos() As Integer
      Dim i As Integer

      anPos = InStrFn(sLine, "IIF", New String() {" ", ",", "="}, New String() {"("})
      If anPos Is Nothing Then Exit Sub

      For i = 1 To anPos.Length - 1
         nNum = nNum + 4
      Next

   End Sub
   ''' <summary>
   ''' Joins lines ending in _ with the lines that continue them and leaves each continued line
   ''' empty instead of removing it. {"a = 1 + _"," 2","b"} becomes {"a = 1 + 2","","b"}, so later
   ''' lines keep their numbers.
   ''' </summary>
   Friend Function RemoveUnderScore(ByVal sFile As String) As String
      Dim asLines As String() = Split(sFile, vbCrLf)
      Dim i, j As Integer
      Dim sLine As String

      For i = 0 To asLines.Length - 1
         If asLines(i).Length > 0 Then
            sLine = asLines(i).Trim

            If sLine.EndsWith("_") Then
               asLines(i) = Microsoft.VisualBasic.Left(sLine, sLine.Length - 1).Trim

               ''''// join the continued lines into this line
               j = 1
               ' Further lines are folded in while they also end in _; the first line that does
               ' not end in _ completes the statement.
               While asLines(i + j).Trim.EndsWith("_")
                  asLines(i) = asLines(i) & " " & Microsoft.VisualBasic.Left(asLines(i + j).Trim, asLines(i + j).Trim.Length - 1)
                  asLines(i + j) = ""

                  j = j + 1
               End While

               asLines(i) = asLines(i) & " " & asLines(i + j).Trim
               asLines(i + j) = ""
            End If
         End If

      Next
      sFile = Join(asLines, vbCrLf)
      Return sFile

   End Function

   ''''//// wraps sCode with the bar condition sBarCode
   Friend Function WrapBarCondition(ByVal sBarCode As String, ByVal sCode As String) As String
      ' Appends "End If" after sCode, so sBarCode has to open an If block for the result to be
      ' valid Visual Basic. Empty sBarCode returns sCode untouched.
      If sBarCode Is Nothing OrElse sBarCode.Length = 0 Then
         Return sCode
      End If

      sCode = sBarCode & vbCrLf & sCode & vbCrLf & vbTab & "End If " & vbCrLf

      Return sCode

   End Function

   ''########### case insensitive
   Friend Function IsAValidFnAndVarName(ByVal sName As String) As Boolean
      ' Accepts a letter or underscore followed by word characters, e.g. "x1" and "_a"; "2x" and
      ' "a.b" are rejected.
      Dim pattern As String
      Dim rx As System.Text.RegularExpressions.Regex

      pattern = "^[a-zA-Z_]\w*$"

      rx = New System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)


      If rx.IsMatch(sName) Then
         Return True
      Else
         Return False
      End If

   End Function
   ''' <summary>
   ''' Recreates the array with nNum copies of the default; nNum 0 gives an empty array.
   ''' </summary>
   Friend Sub SetDefaultParams(ByVal nNum As Integer, ByRef asParams() As String, ByVal sDefaultValue As String)
      ReDim asParams(nNum - 1)
      For i As Integer = 0 To nNum - 1
         asParams(i) = sDefaultValue
      Next
   End Sub

   ''' <summary>
   ''' Asks CIDE.DetermineScriptTypeFromFunctionName, given the folder of sPath, whether the name is
   ''' a named formula. An empty path or an invalid identifier gives False before asking.
   ''' </summary>
   Friend Function IsNamedFormula(ByVal sFnName As String, ByVal sPath As String) As Boolean


      If sPath Is Nothing OrElse sPath.Length = 0 Then Return False
      If Not Me.IsAValidFnAndVarName(sFnName) Then Return False

      Select Case CIDE.DetermineScriptTypeFromFunctionName(sFnName, System.IO.Path.GetDirectoryName(sPath))

         Case enumVBAScriptType.enuNamedFormulas
            Return True
         Case Else
            Return False

      End Select
   End Function
   ''''/////////// is a if or while condition
   Friend Function IsEquationInComparison(ByVal sLine As String) As Boolean
      ' Spaces are collapsed first so "if  x" still starts with "if ". Only lines starting with
      ' If, ElseIf, Else If, While or Until followed by a space count.
      sLine = sLine.Trim()
      sLine = ReplaceString(sLine, "  ", " ")
      If sLine.ToLower.StartsWith("if ") OrElse sLine.ToLower.StartsWith("elseif ") OrElse sLine.ToLower.StartsWith("else if ") Then Return True
      If sLine.ToLower.StartsWith("while ") Then Return True
      If sLine.ToLower.StartsWith("until ") Then Return True


      Return False
   End Function

   ''''/////////////// "1,6" is not a valid expression if there is no enclosing paren
   Friend Function IsValidExpression(ByVal sExp As String, ByVal bLogError As Boolean, ByVal nLineNum As Integer, ByVal sOriLine As String) As Boolean

      ' A comma with no parentheses cannot be a single expression: "1,6" is rejected, "(1,6)" and
      ' "f(1,6)" pass.
      If sExp.IndexOfAny(New Char() {"("c, ")"c}) = -1 AndAlso sExp.IndexOf(","c) > -1 Then
         If bLogError Then
            AddToErrors(sOriLine, sOriLine & " is a invalid expression", nLineNum)
         End If
         Return False
      Else
         Return True

      End If

   End Function
   ''''//////////////////i.e. if j =  3 => true
   Friend Function CompareVariableToLoopCondition(ByVal sName As String) As Boolean
      ' True when the name, upper-cased, equals a recorded bar-index expression. For expressions
      ' holding arithmetic, it is also true when the name appears inside with a delimiter on both
      ' sides: "N" is found in "(N + 1)". An empty list gives False at once.
      Dim soTmp() As Integer

      sName = sName.ToUpper

      If moConditionVariableList.Count = 0 Then Return False

      If moConditionVariableList.Contains(sName) Then Return True

      Dim i As Integer
      For i = 0 To moConditionVariableList.Count - 1

         ''''////// the condition variable can be a combination of variables
         Dim soStr As String = CStr(moConditionVariableList.Item(i))
         ' Only expressions with an operator are searched token-wise; the others need exact
         ' equality.
         If soStr.IndexOfAny(New Char() {"+"c, "-"c, "/"c, "*"c}) <> -1 Then
            soTmp = InStrFn(CStr(moConditionVariableList.Item(i)), sName, New String() {" ", "+", "*", "/", "(", ",", "-"}, New String() {" ", "+", "*", "/", ")", ",", "-"})

            If Not soTmp Is Nothing AndAlso soTmp.Length > 0 Then
               Return True
            End If
         Else ''///// the simple case....
            If CStr(moConditionVariableList.Item(i)) = sName Then Return True
         End If

      Next

      Return False

   End Function

   ''' <summary>
   ''' Folds "x = x + 1" back into "x += 1": the operator is kept only when the text between "=" and
   ''' the first arithmetic operator equals the target, ignoring surrounding spaces.
   ''' </summary>
   Private Function ReverseCombinedOpts(ByVal sExp As String) As String
      Dim oSep As Char
      Dim i, nOpn As Integer
      Dim sLeft, sRight As String


      i = sExp.IndexOf("=")
      sLeft = sExp.Substring(0, i)

      nOpn = sExp.IndexOfAny(New Char() {"+"c, "-"c, "*"c, "/"c})
      sRight = sExp.Substring(i + 1, nOpn - i - 1)

      If sLeft.Trim = sRight.Trim Then
         oSep = sExp.Chars(nOpn)
         Dim sTmp As String = sExp.Substring(nOpn + 1)
         sExp = sLeft & oSep & "=" & sTmp

      End If


      Return sExp
   End Function

   ''''''//// collects the editor keywords into a sorted string array
   Public Shared Function InitPrettyFormat(ByVal oEditor As NetEdit.TextEditorControl) As String()
      ' Gathers the editor's keywords, plus the long and short names from its attribute list, into
      ' one array sorted without regard to case. Attribute names are added only if not already
      ' present in any case; the first two sources are taken as they come.
      Dim soKeys As String()
      Dim sNativeInfo As String = String.Empty
      Try
         Dim sKeyWords As New SortedList
         Dim vtKeyWords As ArrayList
         Dim j As Integer
         Dim colAllKeyWords As SortedList
         Dim sLongName, sShortName As String

         vtKeyWords = NetEdit.TextEditorControl.NetKeywords


         ' AddRange extends the list obtained from NetKeywords itself.
         vtKeyWords.AddRange(NetEdit.TextEditorControl.GetKeyWordCollection.Values)

         For j = 0 To vtKeyWords.Count - 1
            If Not sKeyWords.Contains(CStr(vtKeyWords(j)).ToLower) Then
               sKeyWords.Add(CStr(vtKeyWords(j)).ToLower, CStr(vtKeyWords(j)))
            End If
         Next


         ' Each entry contributes its long name and, when different, its short name.
         colAllKeyWords = NetEdit.TextEditorControl.GetAttributeList()


         For j = 0 To colAllKeyWords.Count - 1
            sLongName = CType(colAllKeyWords.GetByIndex(j), NetEdit.TextEditorControl.KeywordProperty).sLongName
            sShortName = CType(colAllKeyWords.GetByIndex(j), NetEdit.TextEditorControl.KeywordProperty).sShortName
            If Not sKeyWords.Contains(sLongName.ToLower) Then
               vtKeyWords.Add(sLongName)

               sKeyWords.Add(sLongName.ToLower, sLongName)
            End If

            If Not sLongName = sShortName Then

               If Not sKeyWords.Contains(sShortName.ToLower) Then
                  vtKeyWords.Add(sShortName)

                  sKeyWords.Add(sShortName.ToLower, sShortName)
               End If
            End If
         Next

         vtKeyWords.Sort(New System.Collections.CaseInsensitiveComparer)
         ReDim soKeys(vtKeyWords.Count - 1)

         vtKeyWords.CopyTo(soKeys)

         Return soKeys
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Applies ReformatKeywords once per keyword, giving each occurrence the keyword's own spelling,
   ''' so "dim" becomes "Dim" outside strings and comments. A Nothing keyword array returns the code
   ''' unchanged.
   ''' </summary>
   Public Shared Function PrettyFormat(ByVal asKeyWords As String(), ByVal sOriginalCode As String) As String
      Dim sNativeInfo As String = String.Empty
      Try
         If asKeyWords Is Nothing Then Return sOriginalCode

         Dim nStart As Integer
         Dim sExp As String = sOriginalCode

         For nStart = 0 To asKeyWords.Length - 1
            sExp = ReformatKeywords(sExp, asKeyWords(nStart), asKeyWords(nStart))
         Next


         Return sExp

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

   End Function

   ''' <summary>
   ''' Rewrites case-insensitive whole-word matches of sOld that differ in case from sNew, skipping
   ''' those inside strings or after a comment mark on their line. sOld is used as a regex pattern.
   ''' Replacements keep the text length, so positions of later matches stay valid. "dim x" with
   ''' "Dim" gives "Dim x".
   ''' </summary>
   Public Shared Function ReformatKeywords(ByVal sExp As String, ByVal sOld As String, ByVal sNew As String) As String
      Dim sNativeInfo As String = String.Empty
      Try
         Dim anPosCommts As Integer()
         Dim asQuotes As String()
         Dim nPos, nLenPossible, nPosLast As Integer
         Dim match0 As System.Text.RegularExpressions.Match
         Dim rx0 As System.Text.RegularExpressions.Regex

         rx0 = New System.Text.RegularExpressions.Regex(sOld.Trim, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
         match0 = rx0.Match(sExp)

         nPosLast = 0
         ' The length of the first match is used for every match, which holds because all matches
         ' are the same keyword.
         nLenPossible = match0.Value.Length

         While match0.Success
            nPos = match0.Index
            ' Matches already spelled exactly like sNew (binary compare) are left alone.
            If Not StrComp(sExp.Substring(nPos, nLenPossible), sNew, CompareMethod.Binary) = 0 Then

               Dim sTemp As String = sExp.Substring(nPosLast, nPos - nPosLast)

               ' When only whitespace lies since the previous match, the preceding character is
               ' not checked; only the one after the word is.
               If sTemp.Trim.Length > 0 Then

                  ' Word boundaries here are letters and digits, so "x_dim" still counts as a
                  ' separate word.
                  If nPos = 0 OrElse Not Char.IsLetterOrDigit(sExp.Chars(nPos - 1)) Then
                     If sExp.Length = nPos + nLenPossible OrElse Not Char.IsLetterOrDigit(sExp.Chars(nPos + nLenPossible)) Then
                        ' Only the current line up to the word is examined for quotes and comment
                        ' marks: from the last CRLF in the gap, or else the last CRLF before the
                        ' word.
                        Dim nLastCRLF As Integer = sTemp.LastIndexOf(vbCrLf)
                        Dim sTemp0 As String
                        If nLastCRLF <> -1 Then
                           sTemp0 = sTemp.Substring(nLastCRLF).TrimStart()
                        Else
                           nLastCRLF = sExp.LastIndexOf(vbCrLf, nPos)
                           If nLastCRLF <> -1 Then
                              sTemp0 = sExp.Substring(nLastCRLF, nPos - nLastCRLF).TrimStart
                           Else
                              sTemp0 = sTemp
                           End If
                        End If
                        Dim nQuoteIndex As Integer = sTemp0.IndexOf("""")
                        Dim nCommentMark As Integer = sTemp0.IndexOf("'")
                        ' With quotes on the line, comment marks inside strings are discarded and
                        ' WordInQuotesOrComments decides from what remains.
                        If nQuoteIndex <> -1 Then
                           asQuotes = CollectQuotes(sTemp0)
                           anPosCommts = CollectComments(sTemp0)

                           ValidateQuotesOrComment(asQuotes, anPosCommts)

                           anPosCommts = CleanCommentsArray(anPosCommts)

                           If anPosCommts Is Nothing OrElse anPosCommts.Length = 0 Then
                              nCommentMark = -1
                           Else
                              nCommentMark = anPosCommts(anPosCommts.Length - 1)
                           End If

                           If Not WordInQuotesOrComments(asQuotes, nCommentMark, nPos) Then

                              sExp = ReplacePartOfString(nPos, nPos + nLenPossible, sExp, sOld.Trim, sNew.Trim)
                           End If
                        Else
                           ' With no quotes, any ' before the word on its line means the word is
                           ' in a comment.
                           If nCommentMark = -1 Then sExp = ReplacePartOfString(nPos, nPos + nLenPossible, sExp, sOld.Trim, sNew.Trim)
                        End If
                     End If
                  End If
               Else ''''//////// white spaces right before
                  ' Reads the character after the word, so a match ending exactly at the end of
                  ' the text is not handled by this branch.
                  If Not Char.IsLetterOrDigit(sExp.Chars(nPos + nLenPossible)) Then
                     sExp = ReplacePartOfString(nPos, nPos + nLenPossible, sExp, sOld.Trim, sNew.Trim)
                  End If
               End If


            End If
            ' The next gap starts right after this match.
            nPosLast = nPos + nLenPossible

            match0 = match0.NextMatch
         End While

         Return sExp
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

   End Function

   ''' <summary>
   ''' Decides from the text before a word whether the word is inside a string or a comment; nWord
   ''' itself is not used. No quotes and no comment gives False. Quotes only give True if the last
   ''' quote is unclosed, since the text ends just before the word. Any comment mark gives True.
   ''' </summary>
   Public Shared Function WordInQuotesOrComments(ByVal asQuotes() As String, ByVal nLastComment As Integer, ByVal nWord As Integer) As Boolean
      Dim sNativeInfo As String = String.Empty
      Try
         Dim bQuotesValid As Boolean
         Dim nLastPosOdQuote As Integer = -1
         Dim nFirstPosOfQuote As Integer

         ''''''////// if the last quote has no closing quote, nLastPosOdQuote stays -1
         If asQuotes Is Nothing OrElse asQuotes.Length = 0 Then
            bQuotesValid = False
         Else
            bQuotesValid = True
            If asQuotes(asQuotes.Length - 1).IndexOf("|"c) = -1 Then
               nFirstPosOfQuote = CInt(asQuotes(asQuotes.Length - 1))
            Else
               nFirstPosOfQuote = CInt(asQuotes(asQuotes.Length - 1).Split("|"c)(0))
               nLastPosOdQuote = CInt(asQuotes(asQuotes.Length - 1).Split("|"c)(1))
            End If

         End If

         ' bQuotesValid only says whether any quote entries exist.
         If (Not bQuotesValid) AndAlso nLastComment = -1 Then
            Return False
         ElseIf bQuotesValid AndAlso nLastComment = -1 Then
            If nLastPosOdQuote = -1 Then ''///// last quote is not closed
               Return True
            Else
               Return False
            End If

         ElseIf (Not bQuotesValid) AndAlso nLastComment > -1 Then
            Return True
         End If

         Return True
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Drops entries marked -1: {3,-1,9} becomes {3,9}. Nothing comes back if no entry survives or
   ''' the input is Nothing.
   ''' </summary>
   Public Shared Function CleanCommentsArray(ByVal anComment As Integer()) As Integer()
      Dim sNativeInfo As String = String.Empty
      Try
         Dim anRetNum() As Integer = Nothing
         Dim i As Integer

         If anComment Is Nothing Then Return Nothing

         For i = 0 To anComment.Length - 1
            If anComment(i) > -1 Then
               If anRetNum Is Nothing Then
                  ReDim anRetNum(0)
               Else
                  ReDim Preserve anRetNum(anRetNum.Length)
               End If
               anRetNum(anRetNum.Length - 1) = anComment(i)
            End If
         Next
         Return anRetNum
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function
   ''' <summary>
   ''' Reconciles quote ranges with comment positions on one line. A quote that starts after a
   ''' comment mark is itself commented out, so it and later quotes are dropped. Marks inside a
   ''' closed quote become -1. An unclosed quote drops the marks from there on. For `a = "x'y" '
   ''' note` the marks {6,10} become {-1,10}.
   ''' </summary>
   Public Shared Sub ValidateQuotesOrComment(ByRef asQuotes As String(), ByRef anComments As Integer())
      Dim sNativeInfo As String = String.Empty
      Try
         Dim i, j, nStartPos, nEndPos As Integer

         If asQuotes Is Nothing OrElse anComments Is Nothing Then Exit Sub

         For j = 0 To asQuotes.Length - 1
            If asQuotes(j).IndexOf("|"c) <> -1 Then
               nStartPos = CInt(asQuotes(j).Split("|"c)(0))
               nEndPos = CInt(asQuotes(j).Split("|"c)(1))
            Else
               nStartPos = CInt(asQuotes(j).Split("|"c)(0))
               nEndPos = -1
            End If

            For i = 0 To anComments.Length - 1
               If anComments(i) > -1 Then
                  ' The comment starts before this quote, so this quote and all later ones are
                  ' dropped: Nothing when j is 0, else the first j entries are kept.
                  If nStartPos > anComments(i) Then
                     If j = 0 Then
                        asQuotes = Nothing
                        Exit Sub
                     Else
                        ReDim Preserve asQuotes(j - 1)
                        Exit Sub
                     End If
                  Else ''''''///// start of quotes is < anComments(i)
                     ' A mark before the closing quote is inside the string, so it is cleared.
                     If nEndPos > -1 Then ''''''a comment mark inside the quotes is not a comment
                        If anComments(i) < nEndPos Then
                           anComments(i) = -1
                        End If
                     ElseIf nEndPos = -1 Then
                        ' An unclosed quote runs to the line end, so marks from here on are inside
                        ' it and are cut away.
                        ReDim Preserve anComments(i - 1)
                        Exit Sub
                     End If

                     ' A mark after the last quote's close is a real comment; marks after it are
                     ' cut away. If more quotes follow, the next quote is checked instead.
                     If nEndPos > -1 AndAlso anComments(i) > nEndPos Then
                        If j <> asQuotes.Length - 1 Then
                           Exit For
                        Else
                           ReDim Preserve anComments(i)
                           Exit Sub
                        End If
                     End If
                  End If
               End If

            Next

         Next
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub
   ''' <summary>
   ''' Returns the index of every ' in order, or Nothing if there is none. The loop runs while i
   ''' &lt; Length - 1.
   ''' </summary>
   Public Shared Function CollectComments(ByVal sExp As String) As Integer()
      Dim sNativeInfo As String = String.Empty
      Try
         Dim anPos0 As Integer()
         Dim nStartPos As Integer
         Dim i As Integer


         i = 0
         anPos0 = Nothing

         While i < sExp.Length - 1
            nStartPos = sExp.IndexOf("'"c, i)

            If nStartPos <> -1 Then
               If anPos0 Is Nothing Then
                  ReDim anPos0(0)
               Else
                  ReDim Preserve anPos0(anPos0.Length)
               End If
               anPos0(anPos0.Length - 1) = nStartPos
               i = nStartPos + 1
            Else
               Return anPos0
            End If

         End While

         Return anPos0
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''' <summary>
   ''' Returns "start|end" for each closed quoted string and a bare "start" for a final unclosed
   ''' quote, or Nothing if there is no quote. `"a" &amp; "b` gives {"0|2","6"}. Doubled "" inside a
   ''' string do not end it.
   ''' </summary>
   Public Shared Function CollectQuotes(ByVal sExp As String) As String()
      Dim sNativeInfo As String = String.Empty
      Try
         Dim asQuotes0 As String()
         Dim nEndPos, nStartPos As Integer
         Dim i As Integer = 0
         Dim bMatchFound As Boolean

         asQuotes0 = Nothing


         While i < sExp.Length
            nStartPos = sExp.IndexOf(""""c, i)

            If nStartPos <> -1 Then
               bMatchFound = False
               nEndPos = FindClosedQuote(sExp, nStartPos, bMatchFound)

               If asQuotes0 Is Nothing Then
                  ReDim asQuotes0(0)
               Else
                  ReDim Preserve asQuotes0(asQuotes0.Length)
               End If

               ' An unclosed quote consumes the rest of the text, so collecting stops here.
               If nEndPos = -1 Then ''/// for the case with one single quote left
                  asQuotes0(asQuotes0.Length - 1) = nStartPos.ToString
                  Return asQuotes0
               Else
                  asQuotes0(asQuotes0.Length - 1) = nStartPos.ToString & "|" & nEndPos.ToString
               End If

               i = nEndPos + 1

            Else
               Return asQuotes0
            End If

         End While

         Return asQuotes0
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function


   ''' <summary>
   ''' Returns the index of the quote closing the string opened at nStartPos, with bFound True, or
   ''' -1 with bFound False. Doubled "" are skipped as escaped quotes: `"a""b"` from 0 gives 5.
   ''' </summary>
   Public Shared Function FindClosedQuote(ByVal sExp As String, ByVal nStartPos As Integer, ByRef bFound As Boolean) As Integer
      Dim sNativeInfo As String = String.Empty
      Try
         Dim nQuotesFoundPos As Integer
         Dim oStack As New Stack

         bFound = False
         While Not bFound
            nQuotesFoundPos = sExp.IndexOf("""", nStartPos + 1)
            ''''''//// a doubled quote is part of the string, skip it
            If (nQuotesFoundPos <> -1 AndAlso nQuotesFoundPos < sExp.Length - 1) Then
               ' A quote followed by another quote is an escaped pair; the search restarts after
               ' the pair.
               If sExp.Chars(nQuotesFoundPos + 1) <> """"c Then
                  bFound = True
                  Return nQuotesFoundPos
               Else
                  nStartPos = nQuotesFoundPos + 1
               End If
            ElseIf nQuotesFoundPos = sExp.Length - 1 Then
               ' A quote in the last position closes the string, since nothing can follow it to
               ' form a pair.
               bFound = True
               Return nQuotesFoundPos
            ElseIf nQuotesFoundPos = -1 Then
               Return -1
            End If

         End While

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   ''''''/////////////// replaces sOld with sNew in the part of sOriExp between nStart and nEnd
   Friend Shared Function ReplacePartOfString(ByVal nStart As Integer, ByVal nEnd As Integer, ByVal sOriExp As String, ByVal sOld As String, ByVal sNew As String) As String
      ' Splits the text at nStart and nEnd and rewrites only the middle. That middle is
      ' lowercased, then every lowercased, trimmed sOld in it is replaced by the trimmed sNew. (4,
      ' 7, "x = Bar + 1", "Bar", "i") gives "x = i + 1". Any other letters in the window come out
      ' lowercase.
      Dim sLeft, sRight, sMid As String ''//// sLeft ends with the char b4 nStart
      If nStart <> 0 Then
         sLeft = sOriExp.Substring(0, nStart)
         sMid = sOriExp.Substring(nStart, nEnd - nStart)
      Else
         sLeft = ""
         ' When nEnd reaches the length of the string, the window runs to the end of the string.
         If nEnd < sOriExp.Length Then
            sMid = sOriExp.Substring(0, nEnd)
         Else
            sMid = sOriExp.Substring(0, sOriExp.Length)
         End If
      End If

      If nEnd < sOriExp.Length Then
         sRight = sOriExp.Substring(nEnd, sOriExp.Length - nEnd)
      Else
         sRight = ""
      End If

      ' Lowercasing both sides makes the replacement case-insensitive at the cost of the window's
      ' original casing.
      sMid = sMid.ToLower.Replace(sOld.ToLower.Trim, sNew.Trim)
      sOriExp = sLeft & sMid & sRight

      Return sOriExp
   End Function
#End Region

#Region "enum declarations"
   ''' <summary>
   ''' Bracket kinds understood by GetBracketType and DetermineBracketType; enumSquare is 0, which
   ''' is also what DetermineBracketType returns for a character that is not a bracket.
   ''' </summary>
   Public Enum enumBracketType
      enumSquare = 0
      enumParenthesis = 1
      enumCurly = 2
   End Enum
#End Region
End Class
