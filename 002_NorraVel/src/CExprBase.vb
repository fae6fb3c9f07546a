' Abstract base of every expression node: each subclass renders itself through GenerateCode,
' copies itself through Clone, and exposes its direct children through TopExpressions and its
' whole subtree through Expressions. Source text and line numbers set on a node are pushed down to
' its children via TopExpressions. The shared helpers grow and read flat arrays of expressions,
' statements and line numbers, one ReDim Preserve per call. Nodes order first by type name and
' then by generated code, which lets them serve as SortedList keys.
Option Explicit On
Option Strict On


Imports ZenveLor.modGlobalTypes.enuLanguages


Friend MustInherit Class CExprBase
    Implements IComparable(Of CExprBase)
    Implements Collections.Generic.IComparer(Of CExprBase)

    ''' <summary>
    ''' -1 marks a node with no source line yet; SetUnassignedLineNumbers fills only nodes still at
    ''' -1.
    ''' </summary>
    Private mnSourceLineNumber As Integer = -1
    Private msSourceCode As String = ""

    Public MustOverride Function GenerateCode(nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
    Public MustOverride Overrides Function [ToString]() As String
    Public MustOverride Function Clone() As CExprBase
    Public MustOverride ReadOnly Property Expressions() As CExprBase()
    Public MustOverride Property TopExpressions() As CExprBase()

    ''' <summary>
    ''' Shorthand used throughout the nodes: Nothing becomes 0 for the indent, and the line-number
    ''' array is discarded.
    ''' </summary>
    Public Function GenerateCode() As String
        Return GenerateCode(Nothing, Nothing)
    End Function

    Public Property SourceCode() As String
        Get
            Return msSourceCode
        End Get
        Set(ByVal value As String)
            msSourceCode = value
            For Each oExpr As CExprBase In TopExpressions
                oExpr.SourceCode = value
            Next oExpr
        End Set
    End Property

    Public Property SourceLineNumber() As Integer
        Get
            Return mnSourceLineNumber
        End Get
        Set(ByVal value As Integer)
            mnSourceLineNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a line number already set but still recurses into every child, so children at -1 get
    ''' this line even when the parent has its own.
    ''' </summary>
    Public Overridable Sub SetUnassignedLineNumbers(nLineNumber As Integer)
        If mnSourceLineNumber = -1 Then mnSourceLineNumber = nLineNumber
        For Each oExpr As CExprBase In TopExpressions()
            oExpr.SetUnassignedLineNumbers(nLineNumber)
        Next
    End Sub

    ''' <summary>
    ''' Called by each Clone after construction; SourceCode goes through the property setter, so the
    ''' copy's children also receive the text.
    ''' </summary>
    Protected Sub InternalClone(ByVal oExpr As CExprBase)
        oExpr.SourceCode = SourceCode
        oExpr.SourceLineNumber = SourceLineNumber
    End Sub


    ' #########################################################################################
    ' ################################ STATIC METHODEN ARRAY-STUFF ############################
    ' #########################################################################################

#Region "Array-Syntax-Tree-Handling"

    ''' <summary>
    ''' Appends one element, and a Nothing array is treated as empty. Example: with 3 entries, ReDim
    ''' Preserve to upper bound 3 gives 4 slots, and oExpr lands at index 3.
    ''' </summary>
    Public Shared Sub AddExpressions(ByRef aoExprFinal() As CExprBase, ByVal oExpr As CExprBase)
        ' ############################## ADD to the array #########################################
        Dim nOriginalArrayUB% = If(aoExprFinal Is Nothing, 0, aoExprFinal.Length)
        ReDim Preserve aoExprFinal(nOriginalArrayUB + 1 - 1)
        aoExprFinal(nOriginalArrayUB) = oExpr
    End Sub

    ''' <summary>
    ''' Appends every element of aoExpr after the existing ones; a Nothing source is ignored, and an
    ''' empty one leaves the target unchanged.
    ''' </summary>
    Public Shared Sub AddExpressions(ByRef aoExprFinal() As CExprBase, ByVal aoExpr() As CExprBase)
        If aoExpr Is Nothing Then Exit Sub
        ' ############################## ADD array-elements to the array #########################################
        Dim nOriginalArrayUB% = If(aoExprFinal Is Nothing, 0, aoExprFinal.Length)
        ReDim Preserve aoExprFinal(nOriginalArrayUB + aoExpr.Length - 1)
        Array.Copy(aoExpr, 0, aoExprFinal, nOriginalArrayUB, aoExpr.Length)
    End Sub

    ''' <summary>
    ''' Unlike AddExpressions, the target array must not be Nothing here, since its Length is read
    ''' directly.
    ''' </summary>
    Public Shared Sub AddStatements(ByRef aoStatementsFinal() As CStatementBase, ByVal oStatement As CStatementBase)
        ' ############################## ADD to the array #########################################
        Dim nOriginalArrayUB% = aoStatementsFinal.Length
        ReDim Preserve aoStatementsFinal(nOriginalArrayUB + 1 - 1)
        aoStatementsFinal(nOriginalArrayUB) = oStatement
    End Sub

    Public Shared Sub AddStatements(ByRef aoStatementsFinal() As CStatementBase, ByVal aoStatements() As CStatementBase)
        ' ############################## ADD array-elements to the array #########################################
        Dim nOriginalArrayUB% = aoStatementsFinal.Length
        ReDim Preserve aoStatementsFinal(nOriginalArrayUB + aoStatements.Length - 1)
        Array.Copy(aoStatements, 0, aoStatementsFinal, nOriginalArrayUB, aoStatements.Length)
    End Sub

    ''' <summary>
    ''' Reads the statement at cursor nStart and moves the cursor on by one, for walking a flat
    ''' statement array in order.
    ''' </summary>
    Public Shared Sub SetStatements(ByVal aoStatementsFinal() As CStatementBase, ByRef nStart As Integer, ByRef oStatement As CStatementBase)
        oStatement = aoStatementsFinal(nStart)
        nStart += 1
    End Sub

    ''' <summary>
    ''' Fills the whole caller-sized aoStatements from position nStart and advances the cursor by
    ''' its length; an empty target copies nothing.
    ''' </summary>
    Public Shared Sub SetStatements(ByVal aoStatementsFinal() As CStatementBase, ByRef nStart As Integer, ByRef aoStatements() As CStatementBase)
        Array.Copy(aoStatementsFinal, nStart, aoStatements, 0, aoStatements.Length)
        nStart += aoStatements.Length
    End Sub

    ''' <summary>
    ''' Concatenates in order, e.g. {3, 4} and {7} give {3, 4, 7}; neither input may be Nothing.
    ''' </summary>
    Public Shared Function CombineLineNumbers(ByVal anLineNumbers1() As Integer, ByVal anLineNumbers2() As Integer) As Integer()
        Dim anLineNumbers(anLineNumbers1.Length + anLineNumbers2.Length - 1) As Integer
        Array.Copy(anLineNumbers1, 0, anLineNumbers, 0, anLineNumbers1.Length)
        Array.Copy(anLineNumbers2, 0, anLineNumbers, anLineNumbers1.Length, anLineNumbers2.Length)
        Return anLineNumbers
    End Function

    ''' <summary>
    ''' ReDim to the old Length adds exactly one slot, which receives the new number; the array must
    ''' not be Nothing.
    ''' </summary>
    Public Shared Sub AddLineNumber(ByRef anSourceLineNumbers() As Integer, ByVal nLineNumber As Integer)
        ReDim Preserve anSourceLineNumbers(anSourceLineNumbers.Length)
        anSourceLineNumbers(anSourceLineNumbers.Length - 1) = nLineNumber
    End Sub

#End Region

    Public Function CompareTo(oExpr As CExprBase) As Integer Implements IComparable(Of CExprBase).CompareTo

        Return Compare(Me, oExpr)

    End Function

    ''' <summary>
    ''' Nodes of different types order by their full type name. Nodes of the same type order by
    ''' generated code, compared case-insensitively, so (a + B) and (A + b) compare equal.
    ''' </summary>
    Public Function Compare(oExpr1 As CExprBase, oExpr2 As CExprBase) As Integer Implements IComparer(Of CExprBase).Compare
        If Not oExpr1.GetType.Equals(oExpr2.GetType) Then
            Return oExpr1.GetType.ToString.CompareTo(oExpr2.GetType.ToString)
        Else
            Return StrComp(oExpr1.GenerateCode, oExpr2.GenerateCode, CompareMethod.Text)
        End If
    End Function
End Class
