''' <summary>
''' Emits "Call f(...)" on one line.
''' </summary>
Friend Class CStatementCall
    Inherits CStatementBase

    ''' <summary>
    ''' The one wrapped function-call expression; every member below reads or replaces this object.
    ''' </summary>
    Private moExpr As CExprFunctionCall

    Public Sub New(ByVal oExpr As CExprFunctionCall)
        moExpr = oExpr
    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers As Integer()) As String
        ' The statement always emits exactly one output line, so the caller's array is resized to
        ' one slot holding this statement's source line.
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber

        ' Any trailing comment is placed after the call text, just before the line break.
        Return GetIndentation(nIndent) + "Call " + moExpr.GenerateCode() + Comment + vbNewLine
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oStatement As CStatementBase

        ' The call expression is cloned too, so the copy shares no expression with this statement;
        ' InternalClone then applies base-class state to it.
        oStatement = New CStatementCall(CType(moExpr.Clone(), CExprFunctionCall))
        InternalClone(oStatement)
        Return oStatement
    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            ' Only the call itself is top-level; its arguments are reached through Expressions.
            Return New CExprBase() {moExpr}
        End Get
        Set(ByVal value As CExprBase())
            ' The value must be a CExprFunctionCall, or CType throws.
            moExpr = CType(value(0), CExprFunctionCall)
        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            ' Starts as an empty array; the call is added first, then its nested expressions
            ' follow it.
            Dim oExpr As CExprBase() = New CExprBase(-1) {}

            CExprBase.AddExpressions(oExpr, moExpr)
            CExprBase.AddExpressions(oExpr, moExpr.Expressions)

            Return oExpr
        End Get
    End Property

    ''' <summary>
    ''' Renaming writes through to the wrapped call. GetPoundInfo picks plot lines by this name.
    ''' </summary>
    Public Property FunctionName() As String
        Get
            Return moExpr.FunctionName
        End Get
        Set(ByVal value As String)
            moExpr.FunctionName = value
        End Set
    End Property

    Public ReadOnly Property NumParameters() As Integer
        Get
            ' The count comes from the wrapped call.
            Return moExpr.NumParameters
        End Get
    End Property
End Class
