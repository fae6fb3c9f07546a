''' <summary>
''' Blank statement built on CStatementLiteral with empty text. GenerateCode ignores the indent,
''' returns only the comment without any newline, and reports one source line.
''' </summary>
Friend Class CStatementEmpty
    Inherits CStatementLiteral

    Public Sub New()
        MyBase.New("")
    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers As Integer()) As String
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber

        Return "" & Comment
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oStatement As CStatementBase

        oStatement = New CStatementEmpty()
        InternalClone(oStatement)
        Return oStatement
    End Function
End Class
