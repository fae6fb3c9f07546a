''' <summary>
''' Represents a Select Case block as a selector expression, parallel arrays of case conditions and
''' case bodies, and an optional else body, and turns it back into source text. GenerateCode writes
''' the header, each labelled case with its body, the optional Case Else and End Select, building a
''' list of source line numbers in output order alongside the text. The Top* properties expose
''' direct children in a fixed order that their setters read back in. Expressions and Statements
''' flatten the whole subtree depth-first.
''' </summary>
Friend Class CStatementSelectCase
	Inherits CStatementBase

	Private moSelectCaseExpr As CExprBase
	Private maoCaseExpr() As CExprBase
	Private maoCaseStatement() As CStatementBase
	Private moElseStatement As CStatementBase
	
	Public Sub New(ByVal oSelectCaseExpr As CExprBase, ByVal aoCaseExpr() As CExprBase, _
				ByVal aoCaseStatement() As CStatementBase, ByVal oElseStatement As CStatementBase)
		MyBase.New()

		moSelectCaseExpr = oSelectCaseExpr
		maoCaseExpr = aoCaseExpr
		maoCaseStatement = aoCaseStatement
		moElseStatement = oElseStatement
	End Sub
	
	Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
		Dim anStatementLineNumbers() As Integer, anCondLineNumbers() As Integer
		Dim sStatementCode As String, sCondCode As String
		Dim sCode As String = ""

		ReDim anSourceLineNumbers(-1)
		sCode = CStatementBase.GetIndentation(nIndent) & "Select Case " & moSelectCaseExpr.GenerateCode() & vbCrLf
		CExprBase.AddLineNumber(anSourceLineNumbers, moSelectCaseExpr.SourceLineNumber)

		' The loop is bounded by the condition array, so maoCaseStatement needs at least as many
		' entries; body i belongs to condition i.
		For i As Integer = 0 To maoCaseExpr.Length - 1
			' Bodies sit two levels below Select Case and labels one level below it: with nIndent
			' 0, the header is at level 0, Case at 1 and the body at 2.
			sStatementCode = maoCaseStatement(i).GenerateCode(nIndent + 2, anStatementLineNumbers)
			' A function-call condition prints with its function name in front, so that name is
			' cut off and only the rest follows Case; generated text "Foo (3)" with name "Foo"
			' becomes "(3)".
			If TypeOf maoCaseExpr(i) Is CExprFunctionCall Then
				sCondCode = maoCaseExpr(i).GenerateCode(0, anCondLineNumbers).Trim
				sCondCode = sCondCode.Substring(CType(maoCaseExpr(i),CExprFunctionCall).FunctionName.Length).Trim
			Else
				sCondCode = maoCaseExpr(i).GenerateCode(0, anCondLineNumbers)
			End If

			sCode = sCode & _
					CStatementBase.GetIndentation(nIndent + 1) & "Case " & sCondCode & ":" & vbCrLf & _
					sStatementCode

			CExprBase.AddLineNumber(anSourceLineNumbers, maoCaseExpr(i).SourceLineNumber)
			anSourceLineNumbers = CExprBase.CombineLineNumbers(anSourceLineNumbers, anStatementLineNumbers)
		Next

		If moElseStatement IsNot Nothing Then
			sStatementCode = moElseStatement.GenerateCode(nIndent + 2, anStatementLineNumbers)

			sCode = sCode & _
					CStatementBase.GetIndentation(nIndent + 1) & "Case Else:" & vbCrLf & _
					sStatementCode

			' Case Else has no source line of its own, so it records the last number plus one: a
			' last entry of 17 gives 18. The header's number, added first, means the list is not
			' empty here.
			CExprBase.AddLineNumber(anSourceLineNumbers, anSourceLineNumbers(anSourceLineNumbers.Length - 1) + 1)
			anSourceLineNumbers = CExprBase.CombineLineNumbers(anSourceLineNumbers, anStatementLineNumbers)
		End If

		sCode = sCode & CStatementBase.GetIndentation(nIndent) & "End Select" & vbCrLf
		CExprBase.AddLineNumber(anSourceLineNumbers, SourceLineNumber)

		Return sCode
	End Function
	
	''' <summary>
	''' Clones the selector, every condition, every body and the else body, so the copy shares no
	''' child nodes with this one.
	''' </summary>
	Public Overrides Function Clone() As CExprBase
		Dim aoCaseExpr(maoCaseExpr.Length - 1) As CExprBase
		Dim aoCaseStatement(maoCaseStatement.Length - 1) As CStatementBase
		Dim oNew As CExprBase
		Dim oElseStatement As CStatementBase = Nothing
		Dim i As Integer

		For i = 0 To maoCaseExpr.Length - 1
			aoCaseExpr(i) = CType(maoCaseExpr(i).Clone(),CExprBase)
		Next
		For i = 0 To maoCaseStatement.Length - 1
			aoCaseStatement(i) = CType(maoCaseStatement(i).Clone(),CStatementBase)
		Next
		If moElseStatement IsNot Nothing Then
			oElseStatement = CType(moElseStatement.Clone(),CStatementBase)
		End If
		
		oNew = New CStatementSelectCase(moSelectCaseExpr.Clone(), aoCaseExpr, aoCaseStatement, _
										oElseStatement)
		InternalClone(oNew)
		
		Return oNew
	End Function
	
	Public Overrides Property TopExpressions() As CExprBase()
		Get
			' The selector comes first, then the case conditions in order; case bodies are reached
			' through TopStatements instead.
			Dim aoExpressions(-1) As CExprBase

			CExprBase.AddExpressions(aoExpressions, moSelectCaseExpr)
			CExprBase.AddExpressions(aoExpressions, maoCaseExpr)

			Return aoExpressions
		End Get
		Set(ByVal value As CExprBase())
			' Reads the getter's layout back: element 0 becomes the selector and the next
			' maoCaseExpr.Length elements overwrite the existing condition array in place, so
			' value needs 1 + case count entries.
			moSelectCaseExpr = value(0)
			Array.Copy(value, 1, maoCaseExpr, 0, maoCaseExpr.Length)
		End Set
    End Property
	
	Public Overrides ReadOnly Property Expressions() As CExprBase()
		Get
			' Each node is followed by its nested expressions, and a case body's expressions
			' follow its condition, with the else body last.
			Dim aoExpressions(-1) As CExprBase

			CExprBase.AddExpressions(aoExpressions, moSelectCaseExpr)
			CExprBase.AddExpressions(aoExpressions, moSelectCaseExpr.Expressions)

			For i As Integer = 0 To maoCaseExpr.Length - 1
				CExprBase.AddExpressions(aoExpressions, maoCaseExpr(i))
				CExprBase.AddExpressions(aoExpressions, maoCaseExpr(i).Expressions)
				CExprBase.AddExpressions(aoExpressions, maoCaseStatement(i).Expressions)
			Next
			If moElseStatement IsNot Nothing
				CExprBase.AddExpressions(aoExpressions, moElseStatement.Expressions)
			End If

			Return aoExpressions
		End Get
    End Property
	
	Public Overrides Property TopStatements() As CStatementBase()
		Get
			Dim aoStatements(-1) As CStatementBase

			For i As Integer = 0 To maoCaseStatement.Length - 1
				CExprBase.AddStatements(aoStatements, maoCaseStatement(i))
			Next
			If moElseStatement IsNot Nothing
				CExprBase.AddStatements(aoStatements, moElseStatement)
			End If

			Return aoStatements
		End Get
		Set(ByVal value As CStatementBase())
			Dim nStatement As Integer

			nStatement = 0
			For i As Integer = 0 To maoCaseStatement.Length - 1
				CExprBase.SetStatements(value, nStatement, maoCaseStatement(i))
			Next
			If moElseStatement IsNot Nothing
				CExprBase.SetStatements(value, nStatement, moElseStatement)
			End If
		End Set
    End Property
	
	Public Overrides ReadOnly Property Statements() As CStatementBase()
		Get
			Dim aChildStatements As CStatementBase()
			Dim aoStatements(-1) As CStatementBase

			For i As Integer = 0 To maoCaseStatement.Length - 1
				CExprBase.AddStatements(aoStatements, maoCaseStatement(i))

				' Each body is followed by every statement nested inside it, giving a depth-first
				' list.
				aChildStatements = maoCaseStatement(i).Statements
				CExprBase.AddStatements(aoStatements, aChildStatements)
			Next
			If moElseStatement IsNot Nothing
				CExprBase.AddStatements(aoStatements, moElseStatement)

				aChildStatements = moElseStatement.Statements
				CExprBase.AddStatements(aoStatements, aChildStatements)
			End If

			Return aoStatements
		End Get
    End Property
End Class
