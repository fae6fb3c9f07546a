' Represents a call with a name and an argument list, rendered as name(arg1, arg2). An empty name
' renders only the comma-separated arguments, so the node can stand for a bare argument list. A
' name containing parentheses can only arrive through the FunctionName setter or Clone; it is then
' emitted verbatim and the arguments are left out.
Option Explicit On
Option Strict On


Imports ZenveLor.modGlobalTypes.enuLanguages


Friend Class CExprFunctionCall
    Inherits CExprBase

    Private msFunctionName As String
    Private maoExpr() As CExprBase

    ''' <summary>
    ''' The name must not be Nothing, since Contains is called on it; the argument array is kept by
    ''' reference.
    ''' </summary>
    Public Sub New(ByVal sFunctionName As String, ByVal aoExpr() As CExprBase)
        MyBase.New()
        msFunctionName = sFunctionName
        maoExpr = aoExpr
        If msFunctionName.Contains("(") OrElse msFunctionName.Contains(")") Then
            Throw New ArgumentException("Function name cannot contain parenthesis!")
        End If
    End Sub

    Public Overrides Function [ToString]() As String
        Return "CExprFunctionCall: " & msFunctionName
    End Function

    ''' <summary>
    ''' Example: name Max with arguments a and b gives Max(a, b), and no arguments give Max(). The
    ''' argument array must not be Nothing here.
    ''' </summary>
    Public Overrides Function GenerateCode(nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        Dim sCode As String = ""
        Dim i As Integer
        anSourceLineNumbers = New Integer() {SourceLineNumber}
        ' ############################ AUFRUF ############################
        If msFunctionName.Length = 0 Then
            For i = 0 To maoExpr.Length - 1
                sCode &= maoExpr(i).GenerateCode & CStr(IIf(i < maoExpr.Length - 1, ", ", ""))
            Next
        ElseIf msFunctionName.Contains("(") OrElse msFunctionName.Contains(")") Then
            sCode = msFunctionName
        Else
            sCode = msFunctionName & "("
            For i = 0 To maoExpr.Length - 1
                sCode &= maoExpr(i).GenerateCode & CStr(IIf(i < maoExpr.Length - 1, ", ", ""))
            Next
            sCode &= ")"
        End If
        Return sCode
    End Function

    Public Overrides Function Clone() As CExprBase
        ' Arguments are cloned one by one, and the name is copied as is, like the FunctionName
        ' setter does.
        Dim aoExpr(maoExpr.Length - 1) As CExprBase
        For i As Integer = 0 To maoExpr.Length - 1
            aoExpr(i) = maoExpr(i).Clone
        Next
        Dim oCopy As New CExprFunctionCall("", aoExpr)
        oCopy.msFunctionName = msFunctionName
        Dim oExpr As CExprBase = oCopy
        InternalClone(oExpr)
        Return oExpr
    End Function

    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return maoExpr
        End Get
        Set(ByVal value As CExprBase())
            maoExpr = value
        End Set
    End Property

    ''' <summary>
    ''' Lists each argument followed by its own subtree, in argument order, depth first.
    ''' </summary>
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim aoExpr(-1) As CExprBase
            For i As Integer = 0 To maoExpr.Length - 1
                AddExpressions(aoExpr, maoExpr(i))
                AddExpressions(aoExpr, maoExpr(i).Expressions)
            Next
            Return aoExpr
        End Get
    End Property

    Public Property FunctionName() As String
        Get
            Return msFunctionName
        End Get
        Set(ByVal value As String)
            msFunctionName = value
        End Set
    End Property

    ''' <summary>
    ''' Counts a Nothing argument array as zero parameters.
    ''' </summary>
    Public ReadOnly Property NumParameters() As Integer
        Get
            Return If(maoExpr Is Nothing, 0, maoExpr.Length)
        End Get
    End Property

End Class
