' Defines the record used to track declared variables and their types, plus helpers that seed a
' variable table and record errors. SetDefaultVariables fills a name-keyed SortedList with fixed
' price series, counters and signal variables, then adds a return variable named by
' GetReturnVarName, which builds that name from HungarianPrefix. SetStatus writes into the status
' held by a CParseInfo and keeps only the first error reported.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports ZenveLor

''  ************************************************************************************************
''
''  modGlobalTypes.bas
''
''  PURPOSE:    Global definitions for VBA Parser project
''
''  ************************************************************************************************

Module modGlobalTypes
    ''' <summary>
    ''' One entry per variable name, holding its type and flags about how it is assigned;
    ''' oBarOffsetExpr is stored as given and may be Nothing.
    ''' </summary>
    Friend Structure TypeDeclInfo
        Public sVarName As String
        Public oType As Type
        Public bDetermined As Boolean
        Public bReassign As Boolean
        Public bNeverAssigned As Boolean
        Public bParam As Boolean
        Public oBarOffsetExpr As CExprOperator

        ''' <summary>
        ''' bParam is always set to False here, so any caller marking a parameter must set it after
        ''' construction.
        ''' </summary>
        Public Sub New(ByVal sVarName As String, ByVal bDetermined As Boolean, ByVal bReassign As Boolean, ByVal bNeverAssigned As Boolean, ByVal oType As Type, ByVal oBarOffsetExpr As CExprOperator)
            Me.sVarName = sVarName
            Me.bDetermined = bDetermined
            Me.bReassign = bReassign
            Me.bNeverAssigned = bNeverAssigned
            Me.bParam = False
            Me.oType = oType
            Me.oBarOffsetExpr = oBarOffsetExpr
        End Sub
    End Structure

    ' runtime variable names
    Friend Const NUMRECVAR As String = "NumRec"
    Friend Const ALIGNVARSAT As Integer = 48

    ''' <summary>
    ''' Only the first failure is kept: once bOK is False, later calls change nothing. The result is
    ''' always False, so a caller can return it directly as its own failure value.
    ''' </summary>
    Friend Function SetStatus(ByVal oInfo As CParseInfo, ByVal nLineNumber As Integer, ByVal sMessage As String) As Boolean
        If oInfo.oStatus.bOK Then
            oInfo.oStatus.bOK = False
            ' The incoming line number is treated as zero-based and stored one-based, so 4 gives
            ' nLineNumber 5 and a message starting "Line: 5; ".
            oInfo.oStatus.nLineNumber = nLineNumber + 1
            oInfo.oStatus.sErrorMsg = ("Line: " + (nLineNumber + 1).ToString + "; " + sMessage)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Assigning through Item adds a missing key or overwrites an existing one, so calling this
    ''' again resets these entries to their defaults. A Nothing list leaves everything unchanged.
    ''' </summary>
    Friend Sub SetDefaultVariables(ByVal colVars As SortedList(Of String, modGlobalTypes.TypeDeclInfo), ByVal oReturnType As Type)
        If ((Not colVars Is Nothing)) Then
            colVars.Item("Open") = New modGlobalTypes.TypeDeclInfo("Open", True, False, False, GetType(Single()), Nothing)
            colVars.Item("High") = New modGlobalTypes.TypeDeclInfo("High", True, False, False, GetType(Single()), Nothing)
            colVars.Item("Low") = New modGlobalTypes.TypeDeclInfo("Low", True, False, False, GetType(Single()), Nothing)
            colVars.Item("Close") = New modGlobalTypes.TypeDeclInfo("Close", True, False, False, GetType(Single()), Nothing)
            colVars.Item("Volume") = New modGlobalTypes.TypeDeclInfo("Volume", True, False, False, GetType(Single()), Nothing)
            colVars.Item("Bar") = New modGlobalTypes.TypeDeclInfo("Bar", True, False, False, GetType(Integer), Nothing)
            colVars.Item(NUMRECVAR) = New modGlobalTypes.TypeDeclInfo(NUMRECVAR, True, False, False, GetType(Integer), Nothing)
            colVars.Item("LongSignal") = New modGlobalTypes.TypeDeclInfo("LongSignal", True, False, False, GetType(Integer), Nothing)
            colVars.Item("ShortSignal") = New modGlobalTypes.TypeDeclInfo("ShortSignal", True, False, False, GetType(Integer), Nothing)
            colVars.Item("ExitSignal") = New modGlobalTypes.TypeDeclInfo("ExitSignal", True, False, False, GetType(Integer), Nothing)
            If ((Not oReturnType Is Nothing)) Then
                ' The return variable's name depends on its type, so a Single() return type gives
                ' the key "afReturn" and an Integer return gives "nReturn".
                colVars.Item(GetReturnVarName(oReturnType)) = New modGlobalTypes.TypeDeclInfo(GetReturnVarName(oReturnType), True, False, False, oReturnType, Nothing)
            End If
        End If

    End Sub

    ''  String prefixes are defined in Hungarian notation as in the ADL
    ''  There is leeway in terms of the prefix - up to 3 characters, with flex in which characters
    ''  and long vs short, etc.
    Friend Function HungarianPrefix(ByVal oType As Type) As String
        Dim sPrefix As String = ""

        ' Cases are tested in order and the first True one wins, so the specific array types are
        ' matched before the general IsArray case.
        Select Case (True)
            Case (oType Is Nothing)
                Return ""

            Case (oType Is GetType(Single))
                Return "f"

            Case (oType Is GetType(Single()))
                Return "af"

            Case (oType Is GetType(Boolean))
                Return "b"

            Case (oType Is GetType(Boolean()))
                Return "ab"

            Case (oType Is GetType(Integer))
                Return "n"

            Case (oType Is GetType(Integer()))
                Return "an"

            Case (oType Is GetType(Double))
                Return "dbl"

            Case (oType Is GetType(Double()))
                Return "adbl"

            Case (oType Is GetType(String))
                Return "s"

            ' Any other array, such as String(), gives "ao"; any other non-array type falls
            ' through to "o".
            Case (oType.IsArray)
                Return "ao"

            Case Else
                Return "o"

        End Select

    End Function

    ''' <summary>
    ''' A Nothing type gives an empty name rather than "Return".
    ''' </summary>
    Friend Function GetReturnVarName(ByVal oReturnType As Type) As String
        If oReturnType Is Nothing Then Return ""
        Return HungarianPrefix(oReturnType) & "Return"
    End Function

End Module
