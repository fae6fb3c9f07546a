' Carries the settings, callbacks and working collections for one parse. The constructor fixes the
' start and end strings, the path, the return type, the status object, and the delegates used for
' name translation, argument types and keyword checks. Parsed output is gathered in five separate
' statement blocks, and known variables in a name table that a caller can swap out. Every field
' except the variable table is ReadOnly, so after construction only the contents of the
' collections and blocks change.
Option Explicit On
Option Compare Binary
Option Strict On
Option Infer Off


Imports ZenveLor.modGlobalTypes
Imports ZenveLor.modGlobalTypes.enuLanguages

''' <summary>
''' Unterstützungsstruktur
''' </summary>
''' <remarks></remarks>
Friend Class CParseInfo

    Public ReadOnly sStartRec As String
    Public ReadOnly sEndRec As String
    Public ReadOnly sVBAPath As String
    Public ReadOnly oReturnType As Type
    Public ReadOnly bLinkToCustom As Boolean ' soll anstatt in Custom.vb zu definieren, einen C#-Handler in den Dynamic-Bereich schreiben?
    Public ReadOnly oStatus As CParseStatus
    Public ReadOnly delTranslate As CParser.DelegateTranslateFunctionName
    Public ReadOnly delNativeArgType As CParser.DelegateGetArgType
    Public ReadOnly delVBAArgType As CParser.DelegateGetArgType
    Public ReadOnly delIsNETConstant As CParser.DelegateIsNETConstant
    Public ReadOnly delIsNETKeyword As CParser.DelegateIsKeyWord
    Public ReadOnly delIsOmniLanguageKeyword As CParser.DelegateIsKeyWord

    ''' <summary>
    ''' Keyed by variable name, compared case-insensitively under the current culture, so count and
    ''' Count are the same entry.
    ''' </summary>
    Private mcolVars As SortedList(Of String, TypeDeclInfo)
    ''' <summary>
    ''' Hier wird das ohnehin schon geparste Funktions-Objekt, aufgezeichnet. Der erste Eintrag ist der OBJEKT-Eintrag,
    ''' Der Rest sind die Parameter
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly colFuncVar As SortedList(Of CExprBase, String)

    ''' <summary>
    ''' Each block is created once per instance; the references are ReadOnly, but the blocks'
    ''' contents can still change.
    ''' </summary>
    Public ReadOnly oDeclarations As New CStatements
    Public ReadOnly oPreamble As New CStatements
    Public ReadOnly oParsed As New CStatements
    Public ReadOnly oLoop As New CStatements
    Public ReadOnly oReturnCode As New CStatements

    Public Sub New(sStartRec As String, sEndRec As String, oReturnType As Type,
                   sVBAPath As String,
                   bLinkToCustom As Boolean,
                   oStatus As CParseStatus,
                   delTranslate As CParser.DelegateTranslateFunctionName,
                   delNativeArgType As CParser.DelegateGetArgType,
                   delVBAArgType As CParser.DelegateGetArgType,
                   delIsNETConstant As CParser.DelegateIsNETConstant,
                   delIsNETKeyword As CParser.DelegateIsKeyWord,
                   delIsOmniLanguageKeyword As CParser.DelegateIsKeyWord)

        Me.sStartRec = sStartRec
        Me.sEndRec = sEndRec
        Me.oReturnType = oReturnType
        Me.sVBAPath = sVBAPath
        Me.bLinkToCustom = bLinkToCustom
        Me.oStatus = oStatus
        Me.delTranslate = delTranslate
        Me.delNativeArgType = delNativeArgType
        Me.delVBAArgType = delVBAArgType
        Me.delIsNETConstant = delIsNETConstant
        Me.delIsNETKeyword = delIsNETKeyword
        Me.delIsOmniLanguageKeyword = delIsOmniLanguageKeyword
        mcolVars = New SortedList(Of String, TypeDeclInfo)(StringComparer.CurrentCultureIgnoreCase)
        ' Uses the default comparer, which falls back to CExprBase.CompareTo. Keys of the same
        ' node type whose generated code differs only in letter case count as one key, so adding
        ' the second with Add throws.
        colFuncVar = New SortedList(Of CExprBase, String)
    End Sub

    Friend ReadOnly Property colVars() As SortedList(Of String, TypeDeclInfo)
        Get
            Return mcolVars
        End Get
    End Property

    ''' <summary>
    ''' Replaces the table reference with the caller's list, which is shared from then on. The list
    ''' keeps its own comparer rather than the case-insensitive one set up in the constructor.
    ''' </summary>
    Friend Sub SetVariables(ByVal colVars As SortedList(Of String, TypeDeclInfo))
        mcolVars = colVars
    End Sub
End Class
