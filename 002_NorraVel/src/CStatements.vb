Friend Class CStatementInvalidSyntax
    Inherits CStatementLiteral
#Region "Data Storage"
    ''' <summary>
    ''' Keeps the raw text without the prefix added below, so Clone can rebuild through this
    ''' constructor without stacking a second "FAILED TO TOKENIZE: " on the text.
    ''' </summary>
    Private msLiteral As String
#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal sLiteral As String)
        ' The base literal class writes this prefixed text as-is, so the line that failed to
        ' tokenize shows up in the generated output at its place in the sequence.
        MyBase.New("FAILED TO TOKENIZE: " & sLiteral)
        msLiteral = sLiteral
    End Sub
#End Region
#Region "CStatementBase Overrides"
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        ' Rebuilding from msLiteral rather than from the base class's prefixed text keeps the
        ' prefix single on the copy.
        oClone = New CStatementInvalidSyntax(msLiteral)
        InternalClone(oClone)
        Return oClone
    End Function
#End Region
End Class
Friend Class CStatementPragma
    Inherits CStatementBase
#Region "Data Storage"
    Friend Enum enuPragmaType
        enuParam
        enuDescription
        enuShortName
        enuOther
    End Enum
    Private mnPragmaType As enuPragmaType
    Private msPragma As String
    ''' <summary>
    ''' Used only for enuParam. It is the index into afParam that the generated Dim reads.
    ''' </summary>
    Private mnParamIndex As Integer
    ''' <summary>
    ''' Extra parameter words, used only for enuParam; ParamInfo joins them with spaces.
    ''' </summary>
    Private masValues() As String
    ''' <summary>
    ''' A value of -1 means use the indent the caller passes to GenerateCode. A value of 0 or more
    ''' overrides that indent.
    ''' </summary>
    Private mnForceIndent As Integer
#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal nPragmaType As enuPragmaType, ByVal sPragma As String)
        mnPragmaType = nPragmaType
        msPragma = sPragma
        mnForceIndent = -1
    End Sub
    Public Sub New(ByVal sVariable As String, ByVal nParamIndex As Integer, ByVal asValues() As String)
        mnPragmaType = enuPragmaType.enuParam
        msPragma = sVariable
        mnParamIndex = nParamIndex
        masValues = asValues
        mnForceIndent = -1
    End Sub
    Public Sub New(ByVal nPragmaType As enuPragmaType, ByVal sPragma As String, ByVal nForceIndent As Integer)
        mnPragmaType = nPragmaType
        msPragma = sPragma
        mnForceIndent = nForceIndent
    End Sub
    Public Sub New(ByVal sVariable As String, ByVal nParamIndex As Integer, ByVal asValues() As String, ByVal nForceIndent As Integer)
        mnPragmaType = enuPragmaType.enuParam
        msPragma = sVariable
        mnParamIndex = nParamIndex
        masValues = asValues
        mnForceIndent = nForceIndent
    End Sub
#End Region
#Region "CStatementBase Overrides"
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        If (mnPragmaType = enuPragmaType.enuParam) Then
            ' Copies the values array so the clone does not share the original's array object.
            oClone = New CStatementPragma(msPragma, mnParamIndex, CType(masValues.Clone, String()), mnForceIndent)
        Else
            oClone = New CStatementPragma(mnPragmaType, msPragma, mnForceIndent)
        End If
        InternalClone(oClone)
        Return oClone
    End Function
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        Dim sIndent As String

        ' ReDim to upper bound 0 gives a one-element array, which matches the single line written
        ' on both branches.
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber
        If mnPragmaType = enuPragmaType.enuParam Then

            'IGNORABLES:  Place the pragma in the local function declarations where it belongs.  This isn't critical, but it makes the code look better.
            If mnForceIndent >= 0 Then
                sIndent = GetIndentation(mnForceIndent)
            Else
                sIndent = GetIndentation(nIndent)
            End If
            Return (sIndent & "Dim " & msPragma).PadRight(48) & " As Single = afParam(" & mnParamIndex & ")" & Comment & vbCrLf

        Else

            'Do not place other pragmas in the function.  They could cause compiler errors, e.g. for 'Option Strict On'
            Return vbCrLf

        End If
    End Function
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Return oExprBases
        End Get
        Set(ByVal value() As CExprBase)
            Debug.Assert(False)
        End Set
    End Property
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Return oExprBases
        End Get
    End Property
#End Region
#Region "Public Methods & Properties"
    Public Function PragmaType() As enuPragmaType
        PragmaType = mnPragmaType
    End Function
    Public Function Pragma() As String
        Pragma = msPragma
    End Function
    Public Function ParamInfo() As String
        If mnPragmaType = enuPragmaType.enuParam Then
            ParamInfo = String.Join(" ", masValues)
        Else
            ParamInfo = ""
        End If
    End Function
    Public Function ParamIndex() As Integer
        Return mnParamIndex
    End Function
#End Region
End Class
''' <summary>
''' A Return statement carrying one expression, written on a single line.
''' </summary>
Friend Class CStatementReturn
    Inherits CStatementBase
#Region "Data Storage"
    Private moExpr As CExprBase
#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal oExpr As CExprBase)
        moExpr = oExpr
    End Sub
#End Region
#Region "CStatementBase Overrides"
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber
        ' One line, one line number. The expression's text comes from its parameterless
        ' GenerateCode overload, so any line numbers it might report are not collected.
        Return GetIndentation(nIndent) & "Return " & moExpr.GenerateCode & Comment & vbCrLf
    End Function
    ''' <summary>
    ''' Lists the returned expression itself and then every expression nested inside it.
    ''' TopExpressions gives only the direct child.
    ''' </summary>
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            AddExpressions(oExprBases, moExpr)
            AddExpressions(oExprBases, moExpr.Expressions)
            Return oExprBases
        End Get
    End Property
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Dim oExprBases(0) As CExprBase
            oExprBases(0) = moExpr
            Return oExprBases
        End Get
        Set(ByVal value() As CExprBase)
            ' Reads only value(0), matching the one-element layout the getter returns.
            moExpr = value(0)
        End Set
    End Property
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        ' Deep copy: the returned expression is cloned, not shared, before InternalClone copies
        ' the base state.
        oClone = New CStatementReturn(moExpr.Clone)
        InternalClone(oClone)
        Return oClone
    End Function
#End Region
#Region "Public Methods & Properities"
    Public ReadOnly Property ReturnExpression() As CExprBase
        Get
            Return moExpr
        End Get
    End Property
#End Region
End Class
''' <summary>
''' An If / ElseIf / Else chain held as parallel arrays. Index 0 of the condition array is the If
''' and later indexes are ElseIf branches, each paired with the body at the same index. The Else
''' body is optional.
''' </summary>
Friend Class CStatementIf
    Inherits CStatementBase
#Region "Data Storage"
    ''' <summary>
    ''' Must be the same length as maoThenStatement, because GenerateCode and Expressions index the
    ''' bodies by the condition's index.
    ''' </summary>
    Private maoIfExpr() As CExprBase
    Private maoThenStatement() As CStatementBase
    Private moElseStatement As CStatementBase
    ''' <summary>
    ''' Source line of End If. It stays -1 until the EndIfLineNumber property sets it.
    ''' </summary>
    Private mnEndIfLineNumber As Integer
#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal aoIfExpr() As CExprBase, ByVal aoThenStatement() As CStatementBase, ByVal oElseStatement As CStatementBase)
        mnEndIfLineNumber = -1
        maoIfExpr = aoIfExpr
        maoThenStatement = aoThenStatement
        moElseStatement = oElseStatement
    End Sub
    Public Sub New(ByVal oIfExpr As CExprBase, ByVal oThenStatement As CStatementBase, ByVal oElseStatement As CStatementBase)
        ' Wraps a single condition and body in one-element arrays, giving a plain If with an
        ' optional Else.
        Me.New(New CExprBase() {oIfExpr}, New CStatementBase() {oThenStatement}, oElseStatement)
    End Sub
#End Region
#Region "CStatementBase Overrides"
    ''' <summary>
    ''' Builds the chain line by line and records line numbers in emitted order: each header, then
    ''' its body's numbers, then an Else line, and finally End If.
    ''' </summary>
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        Dim nIndex As Integer
        Dim sCode As String = ""
        Dim sCodeChunk As String
        Dim anNestedLineNumbers() As Integer

        ReDim anSourceLineNumbers(-1)

        'Simplify one use of If... that's useful: show it without line breaks
        If maoIfExpr.Length = 1 AndAlso moElseStatement Is Nothing AndAlso maoThenStatement.Length = 1 Then
            If TypeOf maoThenStatement(0) Is CStatementAssignment OrElse TypeOf maoThenStatement(0) Is CStatementCall Then
                ' The body is generated at indent 0 so no leading spaces land in the middle of the
                ' line.
                sCodeChunk = maoThenStatement(0).GenerateCode(0, anNestedLineNumbers)
                If sCodeChunk.EndsWith(vbCrLf) Then
                    ' Strips the body's own line break so Comment and a single vbCrLf can be
                    ' appended after it.
                    sCodeChunk = sCodeChunk.Substring(0, sCodeChunk.Length - vbCrLf.Length)
                End If
                AddLineNumber(anSourceLineNumbers, SourceLineNumber)
                Return GetIndentation(nIndent) & "If " & maoIfExpr(0).GenerateCode & " Then " & sCodeChunk & Comment & vbCrLf
            End If
        End If

        For nIndex = 0 To maoIfExpr.Length - 1
            ' The body is generated before its header is appended, but its line numbers are merged
            ' after the header's number is added, so the array still follows output order.
            sCodeChunk = maoThenStatement(nIndex).GenerateCode(nIndent + 1, anNestedLineNumbers)
            ' IIf returns Object, hence CStr. Both of its arguments are literals, so evaluating
            ' both branches has no side effect.
            sCode &= GetIndentation(nIndent) & CStr(IIf(nIndex = 0, "If ", "ElseIf ")) & maoIfExpr(nIndex).GenerateCode & " Then" & vbCrLf
            If sCodeChunk.Length > 0 Then
                sCode &= sCodeChunk
            End If
            ' Each header uses its own condition's line number, so an ElseIf maps to its own
            ' source line rather than to the If.
            AddLineNumber(anSourceLineNumbers, maoIfExpr(nIndex).SourceLineNumber)
            anSourceLineNumbers = CombineLineNumbers(anSourceLineNumbers, anNestedLineNumbers)
        Next

        If moElseStatement IsNot Nothing Then
            sCodeChunk = moElseStatement.GenerateCode(nIndent + 1, anNestedLineNumbers)
            sCode &= GetIndentation(nIndent) & "Else" & vbCrLf
            If sCodeChunk.Length > 0 Then
                sCode &= sCodeChunk
            End If
            If anNestedLineNumbers.Length > 0 AndAlso anNestedLineNumbers(0) > 0 Then
                AddLineNumber(anSourceLineNumbers, anNestedLineNumbers(0) - 1) 'From VBA, we use the line number of the actual else statement
            ElseIf anSourceLineNumbers.Length > 0 AndAlso anSourceLineNumbers(anSourceLineNumbers.Length - 1) >= 0 Then
                AddLineNumber(anSourceLineNumbers, anSourceLineNumbers(anSourceLineNumbers.Length - 1) + 1) 'Too complicated to find the Else!  Just add +1 to the last line number
            Else
                AddLineNumber(anSourceLineNumbers, SourceLineNumber) 'No luck at all? Just send them the If statement
            End If
            anSourceLineNumbers = CombineLineNumbers(anSourceLineNumbers, anNestedLineNumbers)
        End If

        ' In the multi-line form the statement's Comment goes on the End If line; the single-line
        ' form puts it at the end of that line.
        sCode &= GetIndentation(nIndent) & "End If" & Comment & vbCrLf
        ' Added even when EndIfLineNumber was never set and is still -1, so End If always has an
        ' entry.
        AddLineNumber(anSourceLineNumbers, mnEndIfLineNumber)

        Return sCode
    End Function
    ''' <summary>
    ''' Deep copy of every condition and every body. The Else body is cloned only when present, and
    ''' passing Nothing keeps the clone without an Else.
    ''' </summary>
    Public Overrides Function Clone() As CExprBase
        Dim oIfExpr() As CExprBase
        Dim oThenExpr() As CStatementBase
        Dim oClone As CExprBase
        Dim nIndex As Integer
        ReDim oIfExpr(maoIfExpr.Length - 1)
        For nIndex = 0 To maoIfExpr.Length - 1
            oIfExpr(nIndex) = maoIfExpr(nIndex).Clone
        Next
        ReDim oThenExpr(maoThenStatement.Length - 1)
        For nIndex = 0 To maoThenStatement.Length - 1
            oThenExpr(nIndex) = CType(maoThenStatement(nIndex).Clone, CStatementBase)
        Next
        If moElseStatement Is Nothing Then
            oClone = New CStatementIf(oIfExpr, oThenExpr, Nothing)
        Else
            oClone = New CStatementIf(oIfExpr, oThenExpr, CType(moElseStatement.Clone, CStatementBase))
        End If
        InternalClone(oClone)
        Return oClone
    End Function
    ''' <summary>
    ''' The getter returns the internal array itself, so changes to its elements change this
    ''' statement. The setter replaces the whole array, and its length must still match the bodies.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Return maoIfExpr
        End Get
        Set(ByVal value() As CExprBase)
            maoIfExpr = value
        End Set
    End Property
    ''' <summary>
    ''' Flattens branch by branch: each condition, its nested expressions, then that branch body's
    ''' expressions, and the Else body's expressions last.
    ''' </summary>
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Dim nIndex As Integer
            For nIndex = 0 To maoIfExpr.Length - 1
                AddExpressions(oExprBases, maoIfExpr(nIndex))
                AddExpressions(oExprBases, maoIfExpr(nIndex).Expressions)
                AddExpressions(oExprBases, maoThenStatement(nIndex).Expressions)
            Next
            If moElseStatement IsNot Nothing Then
                AddExpressions(oExprBases, moElseStatement.Expressions)
            End If
            Return oExprBases
        End Get
    End Property
    ''' <summary>
    ''' Direct child statements in the order Then bodies and then Else. The setter walks value in
    ''' that same order, with nCount starting at zero and shared across every SetStatements call.
    ''' </summary>
    Public Overrides Property TopStatements() As CStatementBase()
        Get
            Dim oStatements(-1) As CStatementBase
            Dim nIndex As Integer
            For nIndex = 0 To maoThenStatement.Length - 1
                AddStatements(oStatements, maoThenStatement(nIndex))
            Next
            If moElseStatement IsNot Nothing Then
                AddStatements(oStatements, moElseStatement)
            End If
            Return oStatements
        End Get
        Set(ByVal value() As CStatementBase)
            Dim nCount As Integer
            Dim nIndex As Integer
            nCount = 0
            For nIndex = 0 To maoThenStatement.Length - 1
                SetStatements(value, nCount, maoThenStatement(nIndex))
            Next
            If moElseStatement IsNot Nothing Then
                SetStatements(value, nCount, moElseStatement)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Like TopStatements but also flattens each body's own nested statements right after that
    ''' body.
    ''' </summary>
    Public Overrides ReadOnly Property Statements() As CStatementBase()
        Get
            Dim oStatements(-1) As CStatementBase
            Dim oNestedStatements() As CStatementBase
            Dim nIndex As Integer
            For nIndex = 0 To maoThenStatement.Length - 1
                AddStatements(oStatements, maoThenStatement(nIndex))
                oNestedStatements = maoThenStatement(nIndex).Statements
                AddStatements(oStatements, maoThenStatement(nIndex).Statements)
            Next
            If moElseStatement IsNot Nothing Then
                AddStatements(oStatements, moElseStatement)
                AddStatements(oStatements, moElseStatement.Statements)
            End If
            Return (oStatements)
        End Get
    End Property
#End Region
#Region "Public Methods & Properities"
    Public Property EndIfLineNumber() As Integer
        Get
            Return mnEndIfLineNumber
        End Get
        Set(ByVal value As Integer)
            mnEndIfLineNumber = value
        End Set
    End Property
#End Region
End Class
''' <summary>
''' A For loop in one of two shapes, chosen by whether moGroupExpr is set. A counted loop uses
''' start, end and optional step; a For Each loop iterates the group expression.
''' </summary>
Friend Class CStatementForLoop
    Inherits CStatementBase
#Region "Data Storage"
    Private moVariable As CExprBase
    ''' <summary>
    ''' Optional declared type, written as " As " plus Type.Name. For example, GetType(Integer)
    ''' writes "As Int32", not the VB keyword.
    ''' </summary>
    Private moType As System.Type
    Private moStart As CExprBase
    Private moEnd As CExprBase
    Private moStep As CExprBase
    Private moGroupExpr As CExprBase
    Private moStatements As CStatements
    ''' <summary>
    ''' Stored, cloned and exposed through IsBarLoop, but it does not change the code GenerateCode
    ''' writes.
    ''' </summary>
    Private mbBarLoop As Boolean
    ''' <summary>
    ''' Source line of the Next statement; -1 until NextLineNumber sets it.
    ''' </summary>
    Private mnNextLineNumber As Integer = -1
#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal sVariable As String, ByVal sStart As String, ByVal sEnd As String, ByVal oStatements As CStatementBase, ByVal bBarLoop As Boolean)
        ' Wraps the start and end text as literals, the variable name as a reference and the
        ' single body in a CStatements, then uses the counted-loop path with no step.
        Me.New(New CExprVariableReference(sVariable), New CExprLiteral(sStart), New CExprLiteral(sEnd), Nothing, New CStatements(oStatements), bBarLoop)
    End Sub
    Public Sub New(ByVal oVariable As CExprBase, ByVal oStart As CExprBase, ByVal oEnd As CExprBase, ByVal oStatements As CStatements, ByVal bBarLoop As Boolean)
        Me.New(oVariable, oStart, oEnd, Nothing, oStatements, bBarLoop)
    End Sub
    Public Sub New(ByVal oVariable As CExprBase, ByVal oStart As CExprBase, ByVal oEnd As CExprBase, ByVal oStep As CExprBase, ByVal oStatements As CStatements, ByVal bBarLoop As Boolean)
        Me.New(oVariable, Nothing, oStart, oEnd, oStep, oStatements, bBarLoop)
    End Sub
    ''' <summary>
    ''' Only a plain variable reference, or an array indexer whose second top expression is a
    ''' variable reference, is accepted as the counter. Any other expression type throws
    ''' ArgumentException before any field is set.
    ''' </summary>
    Public Sub New(ByVal oVariable As CExprBase, ByVal oType As System.Type, ByVal oStart As CExprBase, ByVal oEnd As CExprBase, ByVal oStep As CExprBase, ByVal oStatements As CStatements, ByVal bBarLoop As Boolean)
        If TypeOf oVariable Is CExprArrayIndexer AndAlso TypeOf DirectCast(oVariable, CExprArrayIndexer).TopExpressions(1) Is CExprVariableReference Then
        ElseIf TypeOf oVariable Is CExprVariableReference Then
        Else
            Throw New ArgumentException("CStatementForLoop.New(): invalid CExprBase type for variable: " & oVariable.GetType.ToString)
        End If
        moVariable = oVariable
        moType = oType
        moStart = oStart
        moEnd = oEnd
        moStep = oStep
        mbBarLoop = bBarLoop
        moStatements = oStatements
    End Sub
    ''' <summary>
    ''' The For Each constructor does no variable check and leaves start, end and step as Nothing.
    ''' GenerateCode and Clone detect this shape through moGroupExpr.
    ''' </summary>
    Public Sub New(ByVal oVariable As CExprBase, ByVal oType As System.Type, ByVal oGroupExpr As CExprBase, ByVal oStatements As CStatements)
        moVariable = oVariable
        moType = oType
        moGroupExpr = oGroupExpr
        mbBarLoop = False
        moStatements = oStatements
    End Sub
#End Region
#Region "CStatementBase Overrides"
    ''' <summary>
    ''' Example: counter i, start 1, end 10, step 2 gives "For i = 1 To 10 Step 2", then the body
    ''' one level deeper and "Next i". Line numbers come from the variable, then the body, then the
    ''' Next line.
    ''' </summary>
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        Dim sCode As String
        Dim anNestedLineNumbers() As Integer

        ReDim anSourceLineNumbers(-1)
        If moGroupExpr Is Nothing Then
            ' This overload of the variable's GenerateCode fills anSourceLineNumbers, so the For
            ' line's numbers come from the variable expression.
            sCode = GetIndentation(nIndent) & "For " & moVariable.GenerateCode(0, anSourceLineNumbers)
            If moType IsNot Nothing Then
                sCode &= " As " & moType.Name
            End If
            sCode &= " = " & moStart.GenerateCode() & " To " & moEnd.GenerateCode()
            If moStep IsNot Nothing Then
                sCode &= " Step " & moStep.GenerateCode()
            End If
        Else
            sCode = GetIndentation(nIndent) & "For Each " & moVariable.GenerateCode(0, anSourceLineNumbers)
            If moType IsNot Nothing Then
                sCode &= " As " & moType.Name
            End If
            sCode &= " In " & moGroupExpr.GenerateCode()
        End If
        ' Comment goes on the For line. Next repeats the variable's text through the overload that
        ' reports no line numbers.
        sCode &= Comment & vbCrLf & moStatements.GenerateCode(nIndent + 1, anNestedLineNumbers) & GetIndentation(nIndent) & "Next " & moVariable.GenerateCode() & vbCrLf

        anSourceLineNumbers = CombineLineNumbers(anSourceLineNumbers, anNestedLineNumbers)
        ' Added even when NextLineNumber was never set and is still -1.
        AddLineNumber(anSourceLineNumbers, mnNextLineNumber)
        Return sCode
    End Function
    ''' <summary>
    ''' Three cases mirror the constructors: For Each, counted without step, and counted with step.
    ''' moType is a System.Type reference and is passed to the copy as is.
    ''' </summary>
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        If moGroupExpr IsNot Nothing Then
            oClone = New CStatementForLoop(moVariable.Clone, moType, moGroupExpr.Clone, CType(moStatements.Clone, CStatements))
        ElseIf moStep Is Nothing Then
            oClone = New CStatementForLoop(moVariable.Clone, moType, moStart.Clone, moEnd.Clone, Nothing, CType(moStatements.Clone, CStatements), mbBarLoop)
        Else
            oClone = New CStatementForLoop(moVariable.Clone, moType, moStart.Clone, moEnd.Clone, moStep.Clone, CType(moStatements.Clone, CStatements), mbBarLoop)
        End If
        InternalClone(oClone)
        Return oClone
    End Function
    ''' <summary>
    ''' Layout is {variable, group} for For Each and {variable, start, end} for counted loops, with
    ''' step appended when present. The setter must receive the same layout.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            If moGroupExpr IsNot Nothing Then
                Dim xoExprBases(1) As CExprBase
                xoExprBases(0) = moVariable
                xoExprBases(1) = moGroupExpr
                Return xoExprBases
            Else
                If moStep Is Nothing Then
                    Dim xoExprBases(2) As CExprBase
                    xoExprBases(0) = moVariable
                    xoExprBases(1) = moStart
                    xoExprBases(2) = moEnd
                    Return xoExprBases
                Else
                    Dim xoExprBases(3) As CExprBase
                    xoExprBases(0) = moVariable
                    xoExprBases(1) = moStart
                    xoExprBases(2) = moEnd
                    xoExprBases(3) = moStep
                    Return xoExprBases
                End If
            End If
        End Get
        Set(ByVal value() As CExprBase)
            If moGroupExpr IsNot Nothing Then
                moVariable = value(0)
                moGroupExpr = value(1)
            Else
                moVariable = value(0)
                moStart = value(1)
                moEnd = value(2)
                ' Step is replaced only when the loop already has one, so the setter cannot add a
                ' step to a loop without one.
                If moStep IsNot Nothing Then moStep = value(3)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each part that is present, followed by its nested expressions, then every expression in the
    ''' body.
    ''' </summary>
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            AddExpressions(oExprBases, moVariable)
            AddExpressions(oExprBases, moVariable.Expressions)
            If moStart IsNot Nothing Then
                AddExpressions(oExprBases, moStart)
                AddExpressions(oExprBases, moStart.Expressions)
            End If
            If moEnd IsNot Nothing Then
                AddExpressions(oExprBases, moEnd)
                AddExpressions(oExprBases, moEnd.Expressions)
            End If
            If moStep IsNot Nothing Then
                AddExpressions(oExprBases, moStep)
                AddExpressions(oExprBases, moStep.Expressions)
            End If
            If moGroupExpr IsNot Nothing Then
                AddExpressions(oExprBases, moGroupExpr)
                AddExpressions(oExprBases, moGroupExpr.Expressions)
            End If
            AddExpressions(oExprBases, moStatements.Expressions)
            Return oExprBases
        End Get
    End Property
    Public Overrides Property TopStatements() As CStatementBase()
        Get
            ' The whole body is one CStatements node, so the top-level list always has exactly one
            ' entry.
            Return New CStatementBase() {moStatements}
        End Get
        Set(ByVal value() As CStatementBase)
            ' value(0) must be a CStatements; CType throws InvalidCastException for any other
            ' statement type.
            moStatements = CType(value(0), CStatements)
        End Set
    End Property
    Public Overrides ReadOnly Property Statements() As CStatementBase()
        Get
            Dim oStatements(-1) As CStatementBase
            AddStatements(oStatements, moStatements)
            AddStatements(oStatements, moStatements.Statements)
            Return (oStatements)
        End Get
    End Property
#End Region
#Region "Public Methods & Properities"
    Public Property IsBarLoop() As Boolean
        Get
            Return mbBarLoop
        End Get
        Set(ByVal value As Boolean)
            mbBarLoop = value
        End Set
    End Property
    Public Property LoopStatement() As CStatements
        Get
            Return moStatements
        End Get
        Set(ByVal value As CStatements)
            moStatements = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the counter's name. For an array indexer, it reads the name from the indexer's first
    ''' top expression, cast to CExprVariableReference.
    ''' </summary>
    Public ReadOnly Property LoopVariable() As String
        Get
            If TypeOf moVariable Is CExprVariableReference Then
                Return DirectCast(moVariable, CExprVariableReference).VariableName
            ElseIf TypeOf moVariable Is CExprArrayIndexer Then
                Return DirectCast(DirectCast(moVariable, CExprArrayIndexer).TopExpressions(0), CExprVariableReference).VariableName
            Else
                Throw New ArgumentException("LoopVariable: invalid CExprBase type for variable: " & moVariable.GetType.ToString)
            End If
        End Get
    End Property
    Public Property NextLineNumber() As Integer
        Get
            Return mnNextLineNumber
        End Get
        Set(ByVal value As Integer)
            mnNextLineNumber = value
        End Set
    End Property
#End Region
End Class
''' <summary>
''' One raw line of source text written as is, with optional fixed indentation.
''' </summary>
Friend Class CStatementLiteral
    Inherits CStatementBase
#Region "Data Storage"
    Private msLiteral As String
    ''' <summary>
    ''' A value of -1 means use the caller's indent. A value of 0 or more forces that indent no
    ''' matter how deeply the line is nested.
    ''' </summary>
    Private mnForceIndent As Integer

#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal sLiteral As String)
        msLiteral = sLiteral
        mnForceIndent = -1
    End Sub
    Public Sub New(ByVal sLiteral As String, ByVal nForceIndent As Integer)
        msLiteral = sLiteral
        mnForceIndent = nForceIndent
    End Sub
#End Region
#Region "CStatementBase Overrides"
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        oClone = New CStatementLiteral(msLiteral, mnForceIndent)
        InternalClone(oClone)
        Return oClone
    End Function
    ''' <summary>
    ''' One line and one line number. Example: with mnForceIndent 0 inside a loop body at indent 2,
    ''' the text starts at column zero.
    ''' </summary>
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber
        If mnForceIndent >= 0 Then
            Return GetIndentation(mnForceIndent) & msLiteral & Comment & vbCrLf
        Else
            Return GetIndentation(nIndent) & msLiteral & Comment & vbCrLf
        End If
    End Function
    ''' <summary>
    ''' Holds no expressions, so the getter is empty and the setter only asserts in debug builds.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Return oExprBases
        End Get
        Set(ByVal value() As CExprBase)
            Debug.Assert(False)
        End Set
    End Property
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Return oExprBases
        End Get
    End Property
#End Region
#Region "Public Methods & Properities"
#End Region
End Class
''' <summary>
''' A Goto to a label, written on one line; the indent rules match the literal statement's.
''' </summary>
Friend Class CStatementGoto
    Inherits CStatementBase
#Region "Data Storage"
    Private msLabel As String
    Private mnForceIndent As Integer

#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal sLabel As String)
        msLabel = sLabel
        mnForceIndent = -1
    End Sub
    Public Sub New(ByVal sLabel As String, ByVal nForceIndent As Integer)
        msLabel = sLabel
        mnForceIndent = nForceIndent
    End Sub
#End Region
#Region "CStatementBase Overrides"
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        oClone = New CStatementGoto(msLabel, mnForceIndent)
        InternalClone(oClone)
        Return oClone
    End Function
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        ReDim anSourceLineNumbers(0)
        anSourceLineNumbers(0) = SourceLineNumber
        ' A forced indent of 0 or more overrides the nesting the caller passes.
        If mnForceIndent >= 0 Then
            Return GetIndentation(mnForceIndent) & "Goto " & msLabel & Comment & vbCrLf
        Else
            Return GetIndentation(nIndent) & "Goto " & msLabel & Comment & vbCrLf
        End If
    End Function
    ''' <summary>
    ''' Holds no expressions, so the getter is empty and the setter only asserts in debug builds.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Return oExprBases
        End Get
        Set(ByVal value() As CExprBase)
            Debug.Assert(False)
        End Set
    End Property
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            Return oExprBases
        End Get
    End Property
#End Region
#Region "Public Methods & Properities"
#End Region
End Class
''' <summary>
''' A While or Do loop in six shapes. The shape decides whether the condition goes on the opening or
''' the closing line, and which line number the condition's source line replaces.
''' </summary>
Friend Class CStatementLoop
    Inherits CStatementBase
#Region "Data Storage"
    Friend Enum enuLoopType
        enuWhile
        enuDoLoop
        enuDoWhile
        enuDoUntil
        enuDoLoopWhile
        enuDoLoopUntil
    End Enum
    ''' <summary>
    ''' enuDoLoop writes no condition, so moLoopExpr may be Nothing for that shape.
    ''' </summary>
    Private mnLoopType As enuLoopType
    Private moLoopExpr As CExprBase
    ''' <summary>
    ''' Declared as CStatementBase, but the TopStatements setter casts incoming values to
    ''' CStatements.
    ''' </summary>
    Private moLoopStatements As CStatementBase
#End Region
#Region "Constructors & Destructors"
    Public Sub New(ByVal nLoopType As enuLoopType, ByVal oLoopExpr As CExprBase, ByVal oLoopStatements As CStatementBase)
        mnLoopType = nLoopType
        moLoopExpr = oLoopExpr
        moLoopStatements = oLoopStatements
    End Sub
#End Region
#Region "CStatementBase Overrides"
    Public Overrides Function GenerateCode(ByVal nIndent As Integer, ByRef anSourceLineNumbers() As Integer) As String
        Dim sCode As String
        Dim anStatementLineNumbers() As Integer
        Dim nPrimaryLineNumber, nSecondaryLineNumber As Integer

        ReDim anSourceLineNumbers(-1)
        'NOTE:  Default to placing all line numbers at the starting statement, and skipping over the end of the loop statements, etc.
        nPrimaryLineNumber = SourceLineNumber
        ' Both ends start at the statement's own line. Only the end that carries the condition is
        ' switched to the condition's line below.
        nSecondaryLineNumber = SourceLineNumber

        Select Case mnLoopType
            Case enuLoopType.enuDoLoop
                ' No condition on either line, so both recorded ends stay at SourceLineNumber.
                sCode = GetIndentation(nIndent) & "Do" & vbCrLf & moLoopStatements.GenerateCode(nIndent + 1, anStatementLineNumbers) & GetIndentation(nIndent) & "Loop" & vbCrLf
            Case enuLoopType.enuDoLoopWhile
                sCode = GetIndentation(nIndent) & "Do" & vbCrLf & moLoopStatements.GenerateCode(nIndent + 1, anStatementLineNumbers) & GetIndentation(nIndent) & "Loop While " & moLoopExpr.GenerateCode() & vbCrLf
                ' A post-test loop writes its condition on the closing line, so the closing entry
                ' takes the condition's line.
                nSecondaryLineNumber = moLoopExpr.SourceLineNumber
            Case enuLoopType.enuDoLoopUntil
                sCode = GetIndentation(nIndent) & "Do " & vbCrLf & moLoopStatements.GenerateCode(nIndent + 1, anStatementLineNumbers) & GetIndentation(nIndent) & "Loop Until " & moLoopExpr.GenerateCode() & vbCrLf
                nSecondaryLineNumber = moLoopExpr.SourceLineNumber
            Case enuLoopType.enuDoWhile
                sCode = GetIndentation(nIndent) & "Do While " & moLoopExpr.GenerateCode() & vbCrLf & moLoopStatements.GenerateCode(nIndent + 1, anStatementLineNumbers) & GetIndentation(nIndent) & "Loop" & vbCrLf
                ' A pre-test loop writes its condition on the opening line, so the opening entry
                ' takes the condition's line.
                nPrimaryLineNumber = moLoopExpr.SourceLineNumber
            Case enuLoopType.enuDoUntil
                sCode = GetIndentation(nIndent) & "Do Until " & moLoopExpr.GenerateCode() & vbCrLf & moLoopStatements.GenerateCode(nIndent + 1, anStatementLineNumbers) & GetIndentation(nIndent) & "Loop" & vbCrLf
                nPrimaryLineNumber = moLoopExpr.SourceLineNumber
            Case enuLoopType.enuWhile
                sCode = GetIndentation(nIndent) & "While " & moLoopExpr.GenerateCode() & vbCrLf & moLoopStatements.GenerateCode(nIndent + 1, anStatementLineNumbers) & GetIndentation(nIndent) & "End While" & vbCrLf
                nPrimaryLineNumber = moLoopExpr.SourceLineNumber
            Case Else
                sCode = "Unsupported loop type: " & CStr(mnLoopType)
        End Select
        AddLineNumber(anSourceLineNumbers, nPrimaryLineNumber)
        anSourceLineNumbers = CombineLineNumbers(anSourceLineNumbers, anStatementLineNumbers)
        AddLineNumber(anSourceLineNumbers, nSecondaryLineNumber)

        Return sCode
    End Function
    ''' <summary>
    ''' The condition is cloned only when present, since enuDoLoop carries none; the body is always
    ''' cloned.
    ''' </summary>
    Public Overrides Function Clone() As CExprBase
        Dim oClone As CExprBase
        If moLoopExpr Is Nothing Then
            oClone = New CStatementLoop(mnLoopType, Nothing, CType(moLoopStatements.Clone(), CStatementBase))
        Else
            oClone = New CStatementLoop(mnLoopType, CType(moLoopExpr.Clone(), CExprBase), CType(moLoopStatements.Clone(), CStatementBase))
        End If
        InternalClone(oClone)
        Return (oClone)
    End Function
    ''' <summary>
    ''' Empty when there is no condition, otherwise a single entry with the condition.
    ''' </summary>
    Public Overrides Property TopExpressions() As CExprBase()
        Get
            If moLoopExpr Is Nothing Then
                Dim xoExprBases(-1) As CExprBase
                Return xoExprBases
            Else
                Dim xoExprBases(0) As CExprBase
                xoExprBases(0) = moLoopExpr
                Return xoExprBases
            End If
        End Get
        Set(ByVal value() As CExprBase)
            ' Ignored when the loop has no condition, so this setter cannot add one.
            If moLoopExpr IsNot Nothing Then
                moLoopExpr = value(0)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The condition and its nested expressions when present, then every expression in the body.
    ''' </summary>
    Public Overrides ReadOnly Property Expressions() As CExprBase()
        Get
            Dim oExprBases(-1) As CExprBase
            If moLoopExpr IsNot Nothing Then
                AddExpressions(oExprBases, moLoopExpr)
                AddExpressions(oExprBases, moLoopExpr.Expressions)
            End If
            AddExpressions(oExprBases, moLoopStatements.Expressions)
            Return oExprBases
        End Get
    End Property
    Public Overrides Property TopStatements() As CStatementBase()
        Get
            Return New CStatementBase() {moLoopStatements}
        End Get
        Set(ByVal value() As CStatementBase)
            ' value(0) must be a CStatements; CType throws InvalidCastException otherwise, even
            ' though the field accepts any CStatementBase.
            moLoopStatements = CType(value(0), CStatements)
        End Set
    End Property
    ''' <summary>
    ''' The body node followed by all statements nested inside it.
    ''' </summary>
    Public Overrides ReadOnly Property Statements() As CStatementBase()
        Get
            Dim oStatements(-1) As CStatementBase
            AddStatements(oStatements, moLoopStatements)
            AddStatements(oStatements, moLoopStatements.Statements)
            Return (oStatements)
        End Get
    End Property
#End Region
#Region "Public Methods & Properities"
#End Region
End Class
