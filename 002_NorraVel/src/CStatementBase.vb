''' <summary>
''' Base for statement nodes, which are themselves expressions in the CExprBase tree. Subclasses
''' without child statements inherit empty TopStatements and Statements, and the TopStatements
''' setter discards its value. SetUnassignedLineNumbers fills the source line only where it is still
''' -1, then pushes the same number through every top expression and top statement, so numbers
''' already set are kept. Comment reads back with a leading space, or as an empty string when unset,
''' so it can be appended straight onto a generated line. GetIndentation gives four spaces per
''' level, so level 3 is 12 spaces.
''' </summary>
Friend MustInherit Class CStatementBase
    Inherits CExprBase

    Private msComment As String

    Protected Sub New()
    End Sub

    Public Overridable Property TopStatements() As CStatementBase()
        Get
            Return New CStatementBase(-1) {}
        End Get
        Set(ByVal value As CStatementBase())

        End Set
    End Property

    Public Overridable ReadOnly Property Statements() As CStatementBase()
        Get
            Return New CStatementBase(-1) {}
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim anLineNumbers As Integer()

        Return Me.GetType().ToString() & ": " & GenerateCode(1, anLineNumbers)
    End Function

    Public Overrides Sub SetUnassignedLineNumbers(ByVal nLineNumber As Integer)
        Dim oExpression As CExprBase()
        Dim oStatement As CStatementBase()
        Dim i As Integer

        If SourceLineNumber = -1 Then SourceLineNumber = nLineNumber

        oExpression = TopExpressions

        For i = 0 To oExpression.Length - 1
            oExpression(i).SetUnassignedLineNumbers(nLineNumber)
        Next

        oStatement = TopStatements

        For i = 0 To oStatement.Length - 1
            oStatement(i).SetUnassignedLineNumbers(nLineNumber)
        Next

    End Sub

    ''' <summary>
    ''' Comment at the end of the line. Or Nothing if no comment.
    ''' </summary>
    Public Property Comment() As String
        Get
            Dim sComment As String = ""

            If msComment IsNot Nothing AndAlso msComment.Length > 0 Then
                sComment = " " + msComment
            End If

            Return sComment
        End Get

        Set(ByVal value As String)
            msComment = value
        End Set
    End Property

    Public Shared Function GetIndentation(ByVal nIndent As Integer) As String
        Return New String(" "c, nIndent * 4)
    End Function
End Class
