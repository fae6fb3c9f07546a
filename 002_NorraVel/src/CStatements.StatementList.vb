''' <summary>
''' Holds an ordered, editable list of statements that is itself a statement, so blocks can nest.
''' GenerateCode writes an optional comment line and then each child at the same indentation,
''' merging the children's line number arrays in output order. Expressions and Statements flatten
''' the children depth-first, while the list reports no expressions of its own. RemoveEmpty prunes
''' CStatementEmpty entries and nested lists that end up with no children.
''' </summary>
Friend Class CStatements
	Inherits CStatementBase

	Private maoStatements As List(Of CStatementBase)

	Public Sub New()
		MyBase.New()
		maoStatements = New List(Of CStatementBase)
	End Sub

	Public Sub New(ByVal oStatement As CStatementBase)
		MyBase.New()
		maoStatements = New List(Of CStatementBase)
		Add(oStatement)
	End Sub

	''' <summary>
	''' Clones every child into a new list, so the copy shares no child statements.
	''' </summary>
	Public Overrides Function Clone() As CExprBase
		Dim oNew As New CStatements()
		Dim oStatement As CStatementBase
		Dim i As Integer

		For i = 0 To maoStatements.Count - 1
			oStatement = CType(maoStatements(i).Clone(),CStatementBase)
			oNew.Add(oStatement)
		Next
		
		InternalClone(oNew)
		
		Return oNew
	End Function
	
	Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
		Dim anTempLineNumbers() As Integer
		Dim sNewCode As String
		Dim sCode As String = ""

		ReDim anSourceLineNumbers(-1)

		' A comment that is only whitespace is skipped; otherwise it gets its own line before the
		' children but no line number entry.
		If Me.Comment.Trim.Length > 0
			sCode = CStatementBase.GetIndentation(nIndent) & Me.Comment & vbCrLf
		End If

		For i As Integer = 0 To maoStatements.Count - 1
			' Children use the list's own indentation; extra depth comes from the enclosing
			' statement, as when Select Case passes nIndent + 2.
			sNewCode = maoStatements(i).GenerateCode(nIndent, anTempLineNumbers)

			' Children that produce no text add neither code nor line numbers.
			If sNewCode.Length > 0
				sCode = sCode & sNewCode
				anSourceLineNumbers = CExprBase.CombineLineNumbers(anSourceLineNumbers, anTempLineNumbers)
			End If
		Next
		Return sCode
	End Function
	
	Public Overrides Property TopExpressions() As CExprBase()
		Get
			Dim aoExpressions(-1) As CExprBase

               Return aoExpressions
		End Get
		Set(ByVal value As CExprBase())
		End Set
	End Property
	
	Public Overrides ReadOnly Property Expressions() As CExprBase()
		Get
			Dim aoExpressions(-1) As CExprBase

			For i As Integer = 0 To maoStatements.Count - 1
				CExprBase.AddExpressions(aoExpressions, maoStatements(i).Expressions)
			Next

			Return aoExpressions
		End Get
    End Property
	
	Public Sub Add(ByVal oStatement As CStatementBase)
           maoStatements.Add(oStatement)
       End Sub
	
	Public Sub Insert(ByVal nIndex As Integer, ByVal oStatement As CStatementBase)
           maoStatements.Insert(nIndex, oStatement)
       End Sub
	
	''' <summary>
	''' Adds the same statement objects rather than copies, so both lists refer to them afterwards.
	''' </summary>
	Public Sub Append(ByVal oStatements As CStatements)
           Dim i As Integer
           Dim oStatement As CStatementBase

           For i = 0 To oStatements.Count - 1
               oStatement = oStatements(i)

               Me.Add(oStatement)
           Next
       End Sub
	
	Public Sub Remove(ByVal nIndex As Integer)
           maoStatements.RemoveAt(nIndex)
       End Sub
	Default Public ReadOnly Property Item(ByVal nIndex As Integer) As CStatementBase
           Get
               Return CType(maoStatements.Item(nIndex), CStatementBase)
           End Get
       End Property
	
	Public Function Count() As Integer
           Return maoStatements.Count
       End Function
	
	Public Function RemoveEmpty() As Boolean
           Dim bEmpty As Boolean = False
           Dim i As Integer

           ' The index advances only when the current entry stays; after RemoveAt, the next entry
           ' shifts into position i. For [Empty, A, [Empty]], Empty at 0 is removed, A is kept,
           ' and the nested list is emptied and then removed, leaving [A] and returning True.
           While i < maoStatements.Count
               If TypeOf maoStatements(i) Is CStatementEmpty
                   maoStatements.RemoveAt(i)
                   bEmpty = True
               ElseIf TypeOf maoStatements(i) Is CStatements
                   ' Or does not short-circuit, so the nested list is always cleaned even when
                   ' bEmpty is already True.
                   bEmpty = bEmpty Or CType(maoStatements(i),CStatements).RemoveEmpty
                   If CType(maoStatements(i),CStatements).Count = 0 Then
                       maoStatements.RemoveAt(i)
                       bEmpty = True
                   Else
                       i = i + 1
                   End If
               Else
                   i = i + 1
               End If
           End While

           Return bEmpty
       End Function
	
	Public Overrides Property TopStatements() As CStatementBase()
		Get
			Dim aoStatements(-1) As CStatementBase

			' Direct children only, in list order.
			For i As Integer = 0 To maoStatements.Count - 1
				CExprBase.AddStatements(aoStatements, maoStatements(i))
			Next

			Return aoStatements
		End Get
		Set(ByVal value As CStatementBase())
			Dim aoStatements(-1) As CStatementBase
			Dim nStatement As Integer
			Dim oStatement As CStatementBase = Nothing

			nStatement = 0
			For i As Integer = 0 To maoStatements.Count - 1
				CExprBase.SetStatements(value, nStatement, oStatement)
				maoStatements(i) = oStatement
			Next
		End Set
    End Property
	
	Public Overrides ReadOnly Property Statements() As CStatementBase()
		Get
			Dim aChildStatements As CStatementBase()
			Dim aoStatements(-1) As CStatementBase

			' Each child is followed by every statement nested inside it, giving a depth-first
			' list.
			For i As Integer = 0 To maoStatements.Count - 1
				CExprBase.AddStatements(aoStatements, maoStatements(i))

				aChildStatements = maoStatements(i).Statements
				CExprBase.AddStatements(aoStatements, aChildStatements)
			Next

			Return aoStatements
		End Get
    End Property
End Class
