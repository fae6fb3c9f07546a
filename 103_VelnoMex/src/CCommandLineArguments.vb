Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports ZenveLor.modOTError

Partial Public Class CCommandLineArguments
	
	
	
	Private msCommand As String
	
	''' <summary>
	''' Switch names as registered, without the leading dash or slash. Index i here pairs with index
	''' i in mabData.
	''' </summary>
	Private masArguments() As String
	''' <summary>
	''' True where the switch at the same index may take a value.
	''' </summary>
	Private mabData() As Boolean
	
	''' <summary>
	''' Set by Parse and Nothing until then, so Match returns False and NumMatches returns 0 before
	''' parsing.
	''' </summary>
	Private mcolMatches As MatchCollection

	''' <summary>The arguments of this program's command line.</summary>
	Public Sub New()
		Me.New(Microsoft.VisualBasic.Command())
	End Sub

	Public Sub New(ByVal sCommandLine As String)
		msCommand = sCommandLine
		ReDim masArguments(-1)
		ReDim mabData(-1)
	End Sub
	
	'
	'Adds an argument to the list.
	'AddArgument(<argument without dashes or slashes>, <true if has data, false if does not have data>)
	'
	Public Sub AddArgument(ByVal sArgument As String, ByVal bData As Boolean)

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			Dim lArgCount As Integer
			lArgCount = masArguments.Length
			
			' The old length becomes the new upper bound, so each call grows both arrays by
			' exactly one and keeps them the same length. Registering a name twice adds a second
			' entry.
			ReDim Preserve masArguments(lArgCount)
			ReDim Preserve mabData(lArgCount)
			masArguments(lArgCount) = sArgument
			mabData(lArgCount) = bData
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
	End Sub
	
	'
	'Parses the given arguments.
	'PARSE(<true to enforce contiguity>, <return unparsed portion of command line>
	'
	Public Function Parse(ByVal bStrict As Boolean, ByRef sInvalid As String) As Boolean

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			'First, create the RegEx pattern based upon what the user gave us...

			Dim sPattern As String
			Dim sPatternTmp As String

			sPattern = ""
			sPatternTmp = ""

			sInvalid = ""

			'1. A pattern to detect all arguments given, so we can exclude
			'them from possible matches (in case of arguments that can have no data)...
			Dim i As Integer
			For i = 0 To masArguments.Length - 1
				sPatternTmp &= Regex.Escape(masArguments(i))
				If i < masArguments.Length - 1 Then sPatternTmp &= "|"
			Next 

			' Names go through Regex.Escape, so "?" or "{help}" match literally. For example,
			' readonly and path give "\s[\-/](readonly|path)\s".
			sPatternTmp = "\s[\-/](" & sPatternTmp & ")\s"

			For i = 0 To masArguments.Length - 1

				'2. A pattern for each argument...

				If mabData(i) Then

					' \G makes the first match start at index 0 and each later match start where
					' the previous one ended. In strict mode, matching therefore stops at the
					' first unrecognised text, and the check after the loop reports everything
					' from there on. This includes leading white space. Without \G, unrecognised
					' text between switches is skipped silently.
					If bStrict Then sPattern &= "\G" 'The next successive match should begin where the last left off, i.e., after the last match...

					' Alternatives are tried left to right. For a switch with data, the quoted
					' form is tried first, then a bare token, then the switch alone, so a data
					' switch given no value still matches.
					sPattern &= "[\-/]" & Regex.Escape(masArguments(i)) & "\s+""[^""\r\n]*""\s+|" & vbTab & vbTab & "(?#Argument with data enclosed in quotes)" & vbCrLf

					If bStrict Then sPattern &= "\G" 'The next successive match should begin where the last left off, i.e., after the last match...

					' The pattern is read with IgnorePatternWhitespace, so the space before the
					' group is ignored. The tabs, the (?#...) comments and the CRLFs only lay out
					' the pattern, and a literal space would need escaping.
					sPattern &= "[\-/]" & Regex.Escape(masArguments(i)) & "\s+ ([^""\r\n\s]+)\s(?<!" & sPatternTmp & ")\s*|" & vbTab & vbTab & "(?#Argument with data, not enclosed in quotes. Data cannot contain CRLF, quote, or white space)" & vbCrLf

				End If 

				If bStrict Then sPattern &= "\G" 'The next successive match should begin where the last left off, i.e., after the last match...

				' Every branch needs white space after the name, so "/readonly/myfile.txt" is not
				' read as readonly.
				sPattern &= "[\-/]" & Regex.Escape(masArguments(i)) & "\s+"

				' The data branches end in their own "|", so a separator is needed only between
				' switches.
				If i < masArguments.Length - 1 Then sPattern &= "|"

				sPattern &= vbTab & vbTab & "(?#Argument without data )" & vbCrLf

			Next 

			'Now, process matches...

			mcolMatches = Regex.Matches(msCommand & " ", sPattern, RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)

			' An empty or missing command line counts as success, whatever switches were
			' registered.
			If msCommand Is Nothing OrElse msCommand.Length = 0 Then 'If the command line is null or empty, just return true...
				Parse = True
				Exit Function
			End If 
			
			If mcolMatches.Count = 0 Then 'If no match, then the entire command line is unrecognized...
				sInvalid = msCommand
				Parse = False
				Exit Function
			ElseIf mcolMatches(mcolMatches.Count - 1).Index + mcolMatches(mcolMatches.Count - 1).Length < msCommand.Length Then 'If there is stuff after the last match
				'i.e., stuff that was not taken into account...
				sInvalid = msCommand.Substring(mcolMatches(mcolMatches.Count - 1).Index + mcolMatches(mcolMatches.Count - 1).Length)
				Parse = False
				Exit Function
			End If 
			
			Parse = True
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			' If an exception is caught and logged here, Parse returns False, because its value is
			' only set on the exit paths above.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
	End Function
	
	'
	'Check if an argument was specified.
	'
	Public Function Match(ByVal sArgument As String) As Boolean

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			If mcolMatches Is Nothing Then
				Match = False
				Exit Function
			End If 
			
			Dim i As Integer
			' Walks from the last match back, so if a switch is given more than once, the last
			' occurrence decides.
			For i = mcolMatches.Count - 1 To 0 Step -1
				' The name must be followed by white space, so "pat" does not match "/path ...".
				If Regex.IsMatch(mcolMatches(i).Value, "^[\-/]" & Regex.Escape(sArgument) & "\s+", RegexOptions.IgnoreCase) Then
					Match = True
					Exit Function
				End If 
			Next 
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
	End Function
	
	'
	'Check if an argument was specified.
	'Returns argument data in the supplied string.
	'Argument string will be passed back unmodified if data does not exist.
	'
	Public Function Match(ByVal sArgument As String, ByRef sData As String) As Boolean

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			' Cleared first, so the caller gets "" rather than its own value whenever nothing
			' matches or an exception is logged.
			sData = ""
			
			If mcolMatches Is Nothing Then
				Match = False
				Exit Function
			End If 
			
			Dim i As Integer
			Dim oMatch As System.Text.RegularExpressions.Match
			
			For i = mcolMatches.Count - 1 To 0 Step -1

				' The quoted form is tried first so the quotes are stripped. The inner text is
				' returned as is, spaces included, so " /readonly " stays padded.
				oMatch = Regex.Match(mcolMatches(i).Value, "^[\-/]" & Regex.Escape(sArgument) & "\s+""(?<data>[^""\r\n]*)""\s+", RegexOptions.IgnoreCase)
				If oMatch.Success Then
					sData = oMatch.Groups("data").Value
					Match = True
					Exit Function
				End If 

				oMatch = Regex.Match(mcolMatches(i).Value, "^[\-/]" & Regex.Escape(sArgument) & "\s+(?<data>[^""\r\n\s]+)\s+", RegexOptions.IgnoreCase)
				If oMatch.Success Then
					sData = oMatch.Groups("data").Value.Trim()
					Match = True
					Exit Function
				End If 

				' The switch is present without a value, so it is reported as a match with empty
				' data.
				oMatch = Regex.Match(mcolMatches(i).Value, "^[\-/]" & Regex.Escape(sArgument) & "\s+", RegexOptions.IgnoreCase)
				If oMatch.Success Then
					sData = ""
					Match = True
					Exit Function
				End If 
				
			Next 
			
			Match = False
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
	End Function
	
	'
	'Obtains the number of matched arguments.
	'
	Public ReadOnly Property NumMatches() As Integer
		Get
			Dim sContext As String
			sContext = String.Empty
			
			Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
				
				If mcolMatches Is Nothing Then
					NumMatches = 0
					Exit Property
				End If 
				
				' Counts every matched occurrence, so a repeated switch counts more than once.
				NumMatches = mcolMatches.Count
				
			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
					"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
			End Try 
		End Get
	End Property
	
	'TESTER
	
	'
	'Just a function to test all functionality of this class...
	'
	Public Shared Sub Test(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/readonly /path myfile.txt /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, True}, True, 3, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {True, True, True, False}, New String() {"", "myfile.txt", "3", ""})
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/readonly /path myfile.txt /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, False, True}, False, 2, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {True, True, False, False}, New String() {"", "", "", ""})

			' Switches need trailing white space, so "/readonly/myfile.txt" is one value of path,
			' and readonly is not found.
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/path /readonly/myfile.txt /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, True}, True, 2, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {False, True, True, False}, New String() {"", "/readonly/myfile.txt", "3", ""})
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/path /myfile.txt/readonly /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, True}, True, 2, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {False, True, True, False}, New String() {"", "/myfile.txt/readonly", "3", ""})

			Test(bErrorOnFailure, nNumTests, nNumFailed, "/readonly /path ""myfile.txt"" /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, True}, True, 3, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {True, True, True, False}, New String() {"", "myfile.txt", "3", ""})
			' A quoted value that looks like a switch is data, not a switch.
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/path ""/readonly"" /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, True}, True, 2, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {False, True, True, False}, New String() {"", "/readonly", "3", ""})
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/path "" /readonly "" /sensitivity 3", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, True}, True, 2, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {False, True, True, False}, New String() {"", " /readonly ", "3", ""})
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/path /readonly/sensitivity /sensitivity", New String() {"readonly", "path", "sensitivity"}, New Boolean() {False, True, False}, True, 2, New String() {"readonly", "path", "sensitivity", "nomatch"}, New Boolean() {False, True, True, False}, New String() {"", "/readonly/sensitivity", "", "", ""})

			'Test special characters that user may enter that should be escaped during processing, otherwise Regex gets confused.
			Test(bErrorOnFailure, nNumTests, nNumFailed, "/? /{help} /[\^$.|?*+(){}]", New String() {"?", "{help}", "[\^$.|?*+(){}]"}, New Boolean() {False, False, False}, True, 3, New String() {"?", "{help}", "[\^$.|?*+(){}]", "nomatch"}, New Boolean() {True, True, True, False}, New String() {"", "", "", ""})

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
	End Sub
	
	'
	'Just a function to test all functionality of this class...
	'
	Public Shared Sub Test(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer, ByVal sCommandLine As String, ByVal asArgs() As String, ByVal abData() As Boolean, ByVal bSuccess As Boolean, ByVal nNumMatches As Integer, ByVal asTest() As String, ByVal abSuccess() As Boolean, ByVal asData() As String)

		Dim sContext As String
		sContext = String.Empty

		Try ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
			
			Dim i As Integer
			Dim oCL As CCommandLineArguments
			Dim sTmp As String
			Dim sData As String

			sTmp = ""
			' Each case adds one to nNumTests and at most one to nNumFailed, because it stops at
			' the first mismatch. Parse is always strict here.
			nNumTests = nNumTests + 1

			oCL = New CCommandLineArguments(sCommandLine)

			For i = 0 To asArgs.Length - 1
				oCL.AddArgument(asArgs(i), abData(i))
			Next 

			If oCL.Parse(True, sTmp) <> bSuccess Then
				nNumFailed = nNumFailed + 1
				Exit Sub
			End If 

			If oCL.NumMatches <> nNumMatches Then
				nNumFailed = nNumFailed + 1
				Exit Sub
			End If 

			For i = 0 To asTest.Length - 1

				If oCL.Match(asTest(i)) <> abSuccess(i) Then
					nNumFailed = nNumFailed + 1
					Exit Sub
				End If 

				sData = Nothing
				' Both Match overloads must agree on whether the switch was found.
				If oCL.Match(asTest(i)) <> oCL.Match(asTest(i), sData) Then
					nNumFailed = nNumFailed + 1
					Exit Sub
				End If 

				' Data is compared ignoring case.
				If StrComp(sData, asData(i), CompareMethod.Text) <> 0 Then
					nNumFailed = nNumFailed + 1
					Exit Sub
				End If 

			Next 
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sContext)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
				"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sContext, False)
		End Try 
	End Sub
End Class
