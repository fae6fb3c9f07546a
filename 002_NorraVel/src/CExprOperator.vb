' Represents unary, binary and a few special two-part constructs over a left and a right child,
' selected by enuOperator. GenerateCode wraps each ordinary binary operation in parentheses, so
' nesting is explicit in the output whatever the precedence. Three classification properties sort
' operators into boolean, numeric and string groups. Both children are always exposed through
' TopExpressions and dereferenced by Expressions and Clone.
Option Explicit On
Option Strict On


Imports ZenveLor.modGlobalTypes.enuLanguages


Friend Class CExprOperator
    Inherits CExprBase

    ''' <summary>
    ''' Values are numbered implicitly from 0, so the default value is enuNone, and inserting a
    ''' member shifts the numbers of those after it.
    ''' </summary>
    Public Enum enuOperator
        ''' <summary>
        ''' Marks a parenthesized group: only the left child is rendered, inside parentheses.
        ''' </summary>
        enuNone
        ''' <summary>
        ''' Renders as left[right].
        ''' </summary>
        enuBarOffset
        enuAdd
        enuSubstract
        enuMultiply
        enuDivide
        enuIntDivide
        enuPowerOf
        enuModulo
        enuBitwiseShiftLeft
        enuBitwiseShiftRight
        enuAND
        enuANDALSO
        enuOR
        enuORELSE
        enuXOR
        ''' <summary>
        ''' Unary: only the right child is rendered, after Not.
        ''' </summary>
        enuNot
        enuLarger
        enuLargerOrEqual
        enuEqual
        enuSmaller
        enuSmallerOrEqual
        enuUnEqual
        enuConcatenate
        ''' <summary>
        ''' Range in a Select Case clause, rendered as left To right without parentheses.
        ''' </summary>
        enuSelectCaseTo
    End Enum

    Private moExprLeft As CExprBase
    Private mnOperator As enuOperator
    Private moExprRight As CExprBase

    ''' <summary>
    ''' Children are stored without checks; Clone, Expressions and the binary rendering dereference
    ''' both, so for those uses neither may be Nothing.
    ''' </summary>
    Public Sub New(ByVal oExprLeft As CExprBase, ByVal nOperator As enuOperator, ByVal oExprRight As CExprBase)
        MyBase.New()
        moExprLeft = oExprLeft
        mnOperator = nOperator
        moExprRight = oExprRight
    End Sub

    Public Overrides Function [ToString]() As String
        Return "CExprOperator: " & GenerateCode()
    End Function

    Public Overrides Function Clone() As CExprBase
        Dim oExpr As CExprBase = New CExprOperator(moExprLeft.Clone, mnOperator, moExprRight.Clone)
        InternalClone(oExpr)
        Return oExpr
    End Function

    ''' <summary>
    ''' The four special forms return early, and every other operator falls through to the shared
    ''' parenthesized form. Example: Multiply with the Add node of a and b on the left and c on the
    ''' right renders ((a + b) * c).
    ''' </summary>
    Public Overrides Function GenerateCode(nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        Dim sOperator As String = ""
        anSourceLineNumbers = New Integer() {SourceLineNumber}
        Select Case mnOperator
            Case enuOperator.enuNone : Return "(" & moExprLeft.GenerateCode & ")"
            Case enuOperator.enuBarOffset : Return moExprLeft.GenerateCode & "[" & moExprRight.GenerateCode & "]"
            Case enuOperator.enuSelectCaseTo : Return moExprLeft.GenerateCode & " To " & moExprRight.GenerateCode
            Case enuOperator.enuNot : Return "Not " & moExprRight.GenerateCode
            Case enuOperator.enuAdd : sOperator = " + "
            Case enuOperator.enuSubstract : sOperator = " - "
            Case enuOperator.enuMultiply : sOperator = " * "
            Case enuOperator.enuDivide : sOperator = " / "
            Case enuOperator.enuIntDivide : sOperator = " \ "
            Case enuOperator.enuPowerOf : sOperator = " ^ "
            Case enuOperator.enuModulo : sOperator = " Mod "
            Case enuOperator.enuConcatenate : sOperator = " & "
            Case enuOperator.enuBitwiseShiftLeft : sOperator = " << "
            Case enuOperator.enuBitwiseShiftRight : sOperator = " >> "
            Case enuOperator.enuAND : sOperator = " And "
            Case enuOperator.enuANDALSO : sOperator = " AndAlso "
            Case enuOperator.enuOR : sOperator = " Or "
            Case enuOperator.enuORELSE : sOperator = " OrElse "
            Case enuOperator.enuXOR : sOperator = " Xor "
            Case enuOperator.enuLarger : sOperator = " > "
            Case enuOperator.enuLargerOrEqual : sOperator = " >= "
            Case enuOperator.enuEqual : sOperator = " = "
            Case enuOperator.enuSmaller : sOperator = " < "
            Case enuOperator.enuSmallerOrEqual : sOperator = " <= "
            Case enuOperator.enuUnEqual : sOperator = " <> "
            ' Reached only by values outside the enum, since every member has its own case.
            Case Else : sOperator = " ???? "
        End Select
        Return "(" & moExprLeft.GenerateCode & sOperator & moExprRight.GenerateCode & ")"
    End Function

    ''' <summary>
    ''' The setter needs at least two entries and takes the first two as left and right.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return New CExprBase() {moExprLeft, moExprRight}
        End Get
        Set(ByVal value As CExprBase())
            moExprLeft = value(0)
            moExprRight = value(1)
        End Set
    End Property

    ''' <summary>
    ''' The order is left, left's subtree, right, right's subtree.
    ''' </summary>
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim aoExpr(-1) As CExprBase
            AddExpressions(aoExpr, moExprLeft)
            AddExpressions(aoExpr, moExprLeft.Expressions)
            AddExpressions(aoExpr, moExprRight)
            AddExpressions(aoExpr, moExprRight.Expressions)
            Return aoExpr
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

    Public Property Operand() As enuOperator
        Get
            Return mnOperator
        End Get
        Set(ByVal value As enuOperator)
            mnOperator = value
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

    ''' <summary>
    ''' Logical and comparison operators count as boolean. enuNone, enuBarOffset, and the
    ''' arithmetic, concatenation and range operators do not. A value outside the enum falls out of
    ''' the Select and yields False.
    ''' </summary>
    ReadOnly Property IsBooleanMath() As Boolean
        Get
            Select Case mnOperator
                Case enuOperator.enuNone : Return False
                Case enuOperator.enuAND : Return True
                Case enuOperator.enuOR : Return True
                Case enuOperator.enuXOR : Return True
                Case enuOperator.enuNot : Return True
                Case enuOperator.enuANDALSO : Return True
                Case enuOperator.enuORELSE : Return True
                Case enuOperator.enuLarger : Return True
                Case enuOperator.enuLargerOrEqual : Return True
                Case enuOperator.enuEqual : Return True
                Case enuOperator.enuSmaller : Return True
                Case enuOperator.enuSmallerOrEqual : Return True
                Case enuOperator.enuUnEqual : Return True
                Case enuOperator.enuBarOffset : Return False
                Case enuOperator.enuAdd : Return False
                Case enuOperator.enuSubstract : Return False
                Case enuOperator.enuMultiply : Return False
                Case enuOperator.enuDivide : Return False
                Case enuOperator.enuIntDivide : Return False
                Case enuOperator.enuPowerOf : Return False
                Case enuOperator.enuModulo : Return False
                Case enuOperator.enuBitwiseShiftLeft : Return False
                Case enuOperator.enuBitwiseShiftRight : Return False
                Case enuOperator.enuConcatenate : Return False
                Case enuOperator.enuSelectCaseTo : Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Arithmetic and shift operators count as numeric, and so does enuSelectCaseTo. Comparisons,
    ''' logical operators, concatenation, enuNone and enuBarOffset do not. No member is both boolean
    ''' and numeric.
    ''' </summary>
    ReadOnly Property IsNumericMath() As Boolean
        Get
            Select Case mnOperator
                Case enuOperator.enuBarOffset : Return False
                Case enuOperator.enuAdd : Return True
                Case enuOperator.enuSubstract : Return True
                Case enuOperator.enuMultiply : Return True
                Case enuOperator.enuDivide : Return True
                Case enuOperator.enuIntDivide : Return True
                Case enuOperator.enuPowerOf : Return True
                Case enuOperator.enuModulo : Return True
                Case enuOperator.enuBitwiseShiftLeft : Return True
                Case enuOperator.enuBitwiseShiftRight : Return True
                Case enuOperator.enuConcatenate : Return False
                Case enuOperator.enuAND : Return False
                Case enuOperator.enuOR : Return False
                Case enuOperator.enuXOR : Return False
                Case enuOperator.enuNot : Return False
                Case enuOperator.enuANDALSO : Return False
                Case enuOperator.enuORELSE : Return False
                Case enuOperator.enuLarger : Return False
                Case enuOperator.enuLargerOrEqual : Return False
                Case enuOperator.enuEqual : Return False
                Case enuOperator.enuSmaller : Return False
                Case enuOperator.enuSmallerOrEqual : Return False
                Case enuOperator.enuNone : Return False
                Case enuOperator.enuSelectCaseTo : Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Only concatenation is a string expression, and it is neither boolean nor numeric, so the
    ''' three groups never overlap; enuNone and enuBarOffset belong to none of them.
    ''' </summary>
    ReadOnly Property IsStringExpr() As Boolean
        Get
            Return mnOperator = enuOperator.enuConcatenate
        End Get
    End Property

End Class
