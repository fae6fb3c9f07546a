' Represents a named variable as a leaf of the expression tree and renders the name exactly as
' stored. It is one of the three node types an array indexer accepts as its base.
Option Explicit On
Option Strict On


Imports ZenveLor.modGlobalTypes.enuLanguages


Friend Class CExprVariableReference
    Inherits CExprBase

    Private msVariable As String

    ''' <summary>
    ''' The name is not validated; whatever text is passed becomes the rendered code.
    ''' </summary>
    Public Sub New(ByVal sVariable As String)
        MyBase.New()
        msVariable = sVariable
    End Sub

    Public Overrides Function [ToString]() As String
        Return "CExprVariableReference: " & msVariable
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oExpr As CExprBase = New CExprVariableReference(msVariable)
        InternalClone(oExpr)
        Return oExpr
    End Function

    Public Overrides Function GenerateCode(nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        anSourceLineNumbers = New Integer() {SourceLineNumber}
        Return msVariable
    End Function

    ''' <summary>
    ''' A leaf has no children, so the setter ignores its value, and SourceCode and line-number
    ''' propagation stop here.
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

    Public ReadOnly Property VariableName As String
        Get
            Return msVariable
        End Get
    End Property

End Class
