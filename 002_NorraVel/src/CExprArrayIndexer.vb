' Represents an indexed access such as arr(i) or obj.Prop(i) and turns it back into source text.
' The constructor accepts only an array indexer, function call or variable reference as the base,
' so indexers can chain. GenerateCode renders the base, then the index with any parentheses that
' enclose the whole index removed. So an index the operator node renders as "(i + 1)" comes out as
' arr(i + 1).
Option Explicit On
Option Strict On


Imports ZenveLor.modGlobalTypes.enuLanguages


Friend Class CExprArrayIndexer
    Inherits CExprBase

    ' array(idx)
    ' object.property(idx)
    Private moExpr As CExprBase
    Private moIndexer As CExprBase

    ''' <summary>
    ''' Throws an ArgumentException naming the type when the base is a CStatementBase or any type
    ''' other than the three accepted node types; the indexer expression itself is not checked.
    ''' </summary>
    Public Sub New(ByVal oExpr As CExprBase, ByVal oIndexer As CExprBase)
        If TypeOf oExpr Is CStatementBase Or Not (TypeOf oExpr Is CExprArrayIndexer OrElse _
            TypeOf oExpr Is CExprFunctionCall OrElse _
            TypeOf oExpr Is CExprVariableReference) Then
            Throw New ArgumentException("Can't apply CExprArrayIndexer to specified expression type: " & oExpr.GetType.Name)
        End If
        moExpr = oExpr
        moIndexer = oIndexer

    End Sub

    Public Overrides Function GenerateCode(nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        anSourceLineNumbers = New Integer() {SourceLineNumber}
        Dim sIndex As String = moIndexer.GenerateCode
        ' Removes one outer pair per pass while it encloses the whole string: "((a))" becomes
        ' "(a)" and then "a", but "(a) + (b)" stays as it is because its first parenthesis closes
        ' early.
        While sIndex.Length >= 2 AndAlso sIndex.StartsWith("(") AndAlso sIndex.EndsWith(")") AndAlso IsWrappedInParens(sIndex)
            sIndex = sIndex.Substring(1, sIndex.Length - 2)
            sIndex = sIndex.Trim
        End While

        Return moExpr.GenerateCode & "(" & sIndex & ")"
    End Function

    ''' <summary>
    ''' Counts nesting depth left to right, outside string literals only; returns False as soon as
    ''' the depth drops to zero before the last character, otherwise True only when the parentheses
    ''' balance.
    ''' </summary>
    Private Shared Function IsWrappedInParens(ByVal s As String) As Boolean
        Dim nDepth As Integer = 0
        Dim bInString As Boolean = False
        For i As Integer = 0 To s.Length - 1
            If s.Chars(i) = """"c Then
                bInString = Not bInString
            ElseIf Not bInString Then
                If s.Chars(i) = "("c Then
                    nDepth += 1
                ElseIf s.Chars(i) = ")"c Then
                    nDepth -= 1
                    If nDepth = 0 AndAlso i < s.Length - 1 Then Return False
                End If
            End If
        Next
        Return nDepth = 0
    End Function

    Public Overrides Function ToString() As String
        Return "CExprArrayIndexer: " & moIndexer.GenerateCode
    End Function


    Public Overrides Function Clone() As CExprBase
        Dim oExpr As CExprBase = New CExprArrayIndexer(moExpr.Clone, moIndexer.Clone)
        InternalClone(oExpr)
        Return oExpr
    End Function

    ''' <summary>
    ''' Only the base is exposed as a child, so SourceCode and SetUnassignedLineNumbers in CExprBase
    ''' do not reach the index expression.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return New CExprBase() {moExpr}
        End Get
        Set(ByVal value As CExprBase())
            moExpr = value(0)
        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim aoExpr(-1) As CExprBase
            CExprBase.AddExpressions(aoExpr, moExpr)
            CExprBase.AddExpressions(aoExpr, moExpr.Expressions)
            Return aoExpr
        End Get
    End Property

    Public ReadOnly Property IsBarExpression() As Boolean
        Get
            ' True when the index renders as the word Bar in any letter case, e.g. x(bar).
            Return StrComp(moIndexer.GenerateCode, "Bar", CompareMethod.Text) = 0
        End Get
    End Property

End Class
