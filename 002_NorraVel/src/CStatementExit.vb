''' <summary>
''' Statement node for Exit Do, Exit For, Exit Select or Exit While, chosen by the enuExitType given
''' to the constructor. GenerateCode writes one indented line and reports a single source line
''' number; any other enum value produces the text "Exit Unknown exit type". A space follows the
''' keyword, and Comment adds its own leading space when set, so the two end up two spaces apart.
''' The node has no child expressions: TopExpressions and Expressions are empty and the setter
''' ignores its value, so line-number propagation stops here. Clone copies only the exit type, then
''' calls InternalClone.
''' </summary>
Friend Class CStatementExit
    Inherits CStatementBase

    Friend Enum enuExitType
        enuExitDo
        enuExitFor
        enuExitSelect
        enuExitWhile
    End Enum

    Private mnExitType As enuExitType

    Public Sub New(ByVal nExitType As enuExitType)
        mnExitType = nExitType
    End Sub

    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers As Integer()) As String
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber

        Select Case mnExitType
            Case enuExitType.enuExitDo
                Return CStatementBase.GetIndentation(nIndent) + "Exit Do " + Comment + vbNewLine
            Case enuExitType.enuExitFor
                Return CStatementBase.GetIndentation(nIndent) + "Exit For " + Comment + vbNewLine
            Case enuExitType.enuExitSelect
                Return CStatementBase.GetIndentation(nIndent) + "Exit Select " + Comment + vbNewLine
            Case enuExitType.enuExitWhile
                Return CStatementBase.GetIndentation(nIndent) + "Exit While " + Comment + vbNewLine
            Case Else
                Return CStatementBase.GetIndentation(nIndent) + "Exit Unknown exit type " + Comment + vbNewLine
        End Select
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oStatement As CStatementBase

        oStatement = New CStatementExit(mnExitType)
        InternalClone(oStatement)
        Return oStatement
    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return New CExprBase(-1) {}
        End Get
        Set(ByVal value As CExprBase())

        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Return New CExprBase(-1) {}
        End Get
    End Property
End Class
