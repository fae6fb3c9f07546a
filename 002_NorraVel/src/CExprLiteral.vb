' Holds a constant's text exactly as given and renders it unchanged. It has no child expressions,
' so tree walks stop here and setting children is ignored.
Option Explicit On
Option Strict On


Imports ZenveLor.modGlobalTypes.enuLanguages


Friend Class CExprLiteral
    Inherits CExprBase

    Private msConstant As String

    ''' <summary>
    ''' No validation or quoting is applied; GenerateCode returns this text verbatim.
    ''' </summary>
    Public Sub New(ByVal sConstant As String)
        msConstant = sConstant
    End Sub

    Public Overrides Function [ToString]() As String
        Return "CExprLiteral: " & GenerateCode()
    End Function

    Public Overrides Function GenerateCode(nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        anSourceLineNumbers = New Integer() {SourceLineNumber}
        Return msConstant
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oExpr As CExprBase = New CExprLiteral(msConstant)
        InternalClone(oExpr)
        Return oExpr
    End Function

    ''' <summary>
    ''' The setter discards its value because a literal has no children.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return New CExprBase() {}
        End Get
        Set(ByVal value As CExprBase())

        End Set
    End Property

    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Return New CExprBase() {}
        End Get
    End Property

    Public ReadOnly Property LiteralData As String
        Get
            Return msConstant
        End Get
    End Property
End Class
