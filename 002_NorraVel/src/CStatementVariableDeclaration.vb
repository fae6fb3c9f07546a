''' <summary>
''' Represents one Dim or Const declaration of a named variable with a .NET Type, an optional
''' initializer expression and, for arrays, size text, and renders it as a single source line. The
''' initializer is the only child expression, so the expression properties are empty without one.
''' MakeArrayType turns the declared type into an array type after construction, and its overload
''' also detaches the initializer and hands it back to the caller.
''' </summary>
Friend Class CStatementVariableDeclaration
	Inherits CStatementBase
	
	Enum enuAccess
		enuDim = 0
		enuConst = 1
	End Enum
	
	Private mnAccess As enuAccess
	Private msVariableName As String
	Private moType As Type
	Private moInitExpr As CExprBase
	''' <summary>
	''' Text placed in the parentheses after the name; used only when the type is an array.
	''' </summary>
	Private msArraySize As String = ""
	
	Public Sub New(ByVal sVariableName As String, ByVal oType As Type)
		Me.New(sVariableName, oType, enuAccess.enuDim, Nothing, "")
	End Sub
	
	Public Sub New(ByVal sVariableName As String, ByVal oType As Type, ByVal nAccess As enuAccess)
		Me.New(sVariableName, oType, nAccess, Nothing, "")
	End Sub
	
	Public Sub New(ByVal sVariableName As String, ByVal oType As Type, ByVal nAccess As enuAccess, ByVal oInitExpr As CExprBase)
		Me.New(sVariableName, oType, nAccess, oInitExpr, "")
	End Sub
	
	Public Sub New(ByVal sVariableName As String, ByVal oType As Type, ByVal nAccess As enuAccess, ByVal oInitExpr As CExprBase, ByVal sArraySize As String)
		MyBase.New()
	
		mnAccess = nAccess
		msVariableName = sVariableName
		moType = oType
		moInitExpr = oInitExpr
		msArraySize = sArraySize
	End Sub
	
	Public Overrides Function Clone() As CExprBase
		Dim oNew As CExprBase
		
		If moInitExpr Is Nothing
			oNew = New CStatementVariableDeclaration(msVariableName, moType, mnAccess, Nothing, msArraySize)
		Else
			oNew = New CStatementVariableDeclaration(msVariableName, moType, mnAccess, moInitExpr.Clone(), msArraySize)
		End If
		InternalClone(oNew)
		
		Return oNew
	End Function
	
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
		Dim sCode As String
		
		' A declaration renders as one line, so exactly one source line number is reported.
		ReDim anSourceLineNumbers(0)
		anSourceLineNumbers(0) = SourceLineNumber

		sCode = CStatementBase.GetIndentation(nIndent)
		Select Case mnAccess
			Case enuAccess.enuDim
				sCode = sCode & "Dim "
			Case enuAccess.enuConst
				sCode = sCode & "Const "
			Case Else
				sCode = sCode & ""
		End Select
		sCode = sCode & msVariableName
		If moType.IsArray
			sCode = sCode & "(" & msArraySize & ")"
		End If
		' Pads the name part to 48 characters so the As clauses of consecutive declarations line
		' up in one column.
		sCode = sCode.PadRight(48)
		' Array dimensions are already written after the name, so only the element type is named:
		' "Int32[]" loses its last two characters to give "Int32". Name is used, so no namespace
		' appears.
		If moType.FullName.EndsWith("[]")
			sCode = sCode & " As " & moType.Name.Substring(0, moType.Name.Length - 2)
		Else
			sCode = sCode & " As " & moType.Name
		End If

		If moInitExpr IsNot Nothing
			sCode = sCode & " = " & moInitExpr.GenerateCode()
		End If

		' Comment is appended straight after the declaration with no separator added here.
		sCode = sCode & Comment & vbCrLf

		Return sCode
	End Function
	
	Public Overrides Property TopExpressions() As CExprBase()
		Get
			Dim aoExpressions(0) As CExprBase

			' With no initializer the getter returns an empty array and the setter ignores its
			' value; otherwise both use one slot.
			If moInitExpr Is Nothing Then Return New CExprBase(-1) {}

			aoExpressions(0) = moInitExpr
			Return aoExpressions
		End Get
		Set(ByVal value As CExprBase())
			If moInitExpr Is Nothing Then
				' Do nothing, there aren't any expressions to set...
			Else
				moInitExpr = value(0)
			End If
		End Set
    End Property
	
	Public Overrides ReadOnly Property Expressions() As CExprBase()
		Get
			Dim aoExpressions(-1) As CExprBase

			If moInitExpr IsNot Nothing
				CExprBase.AddExpressions(aoExpressions, moInitExpr)
				CExprBase.AddExpressions(aoExpressions, moInitExpr.Expressions)
			End If

			Return aoExpressions
		End Get
    End Property
	
	Public ReadOnly Property VariableName() As String
		Get
			Return msVariableName
		End Get
    End Property
	
	Public ReadOnly Property IsBeingInitialized() As Boolean
		Get
			Return moInitExpr IsNot Nothing
		End Get
    End Property
	
	Public ReadOnly Property IsConstant() As Boolean
		Get
			Return (mnAccess = enuAccess.enuConst)
		End Get
    End Property
	
	''' <summary>
	''' Leaves msArraySize unchanged, so with the default empty text the name renders as "x()".
	''' </summary>
	Public Sub MakeArrayType()
		moType = moType.MakeArrayType()
	End Sub
	
	''' <summary>
	''' Makes the type an array and records its size, then detaches the initializer and returns it,
	''' possibly Nothing; IsBeingInitialized is False afterwards.
	''' </summary>
	Public Function MakeArrayType(ByVal sArraySize As String) As CExprBase
		moType = moType.MakeArrayType()
		msArraySize = sArraySize

           Dim oInitExpr As CExprBase

		oInitExpr = moInitExpr
		moInitExpr = Nothing

		Return oInitExpr
	End Function
	
	Public ReadOnly Property VariableType() As Type
		Get
			Return moType
		End Get
    End Property
End Class
