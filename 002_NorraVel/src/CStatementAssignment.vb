''' <summary>
''' Represents an assignment statement that holds a left and a right expression. TopExpressions
''' exposes them as a two-element array in that order, and its setter reads only indices 0 and 1.
''' GenerateCode emits a single line of indentation, left code, " = ", right code and the trailing
''' comment, and reports one source line number for it. Expressions flattens the subtree as left,
''' left's descendants, right, then right's descendants, so tree walks meet the target before the
''' value. Clone deep-copies both sides through their own Clone before calling InternalClone.
''' </summary>
Friend Class CStatementAssignment
    Inherits CStatementBase

    Private moExprLeft As CExprBase
    Private moExprRight As CExprBase

    Public Sub New(ByVal oExprLeft As CExprBase, ByVal oExprRight As CExprBase)
        moExprLeft = oExprLeft
        moExprRight = oExprRight
    End Sub

    Public Overrides Function Clone() As CExprBase
        Dim oStatement As CStatementBase

        oStatement = New CStatementAssignment(moExprLeft.Clone(), moExprRight.Clone())
        InternalClone(oStatement)
        Return oStatement
    End Function

    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers As Integer()) As String
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber

        Return CStatementBase.GetIndentation(nIndent) + moExprLeft.GenerateCode() + " = " + moExprRight.GenerateCode() + Comment + vbNewLine
    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return New CExprBase() {moExprLeft, moExprRight}
        End Get
        Set(ByVal value As CExprBase())
            moExprLeft = value(0)
            moExprRight = value(1)
        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim aoExpressions As CExprBase() = New CExprBase(-1) {}

            CExprBase.AddExpressions(aoExpressions, moExprLeft)
            CExprBase.AddExpressions(aoExpressions, moExprLeft.Expressions)
            CExprBase.AddExpressions(aoExpressions, moExprRight)
            CExprBase.AddExpressions(aoExpressions, moExprRight.Expressions)

            Return aoExpressions
        End Get
    End Property

    Public Property LeftExpression() As CExprBase
        Get
            Return moExprLeft
        End Get
        Set(ByVal value As CExprBase)
            moExprLeft = value
        End Set
    End Property

    Public Property RightExpression() As CExprBase
        Get
            Return moExprRight
        End Get
        Set(ByVal value As CExprBase)
            moExprRight = value
        End Set
    End Property
End Class
