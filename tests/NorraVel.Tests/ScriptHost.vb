' Calls CParser.Parse with a fixed module name, script path and bar range "0" to "NumRec-1", plus
' one of two procedure declarations. It also supplies the callbacks the parser uses to resolve
' names. Average, _Plot and PlotTrendLine are the only known functions. GetArgType matches a call
' against their signatures, and IsOmniLanguageKeyword treats exactly those names as keywords.
' GetOtherName maps AVG to Average, while the .NET constant and keyword callbacks recognize
' nothing.
Imports NorraVel

''' <summary>
''' The host side of CParser.Parse as 048's CIDE.ParseScript hands it in: the procedure
''' declarations of CVBAIndicator and CVBASystem, and the delegates that answer from the script
''' functions of 052 (the signatures below are those of _modIndicators.WilliamsAndBreadth.vb, _modPlot.vb and the
''' CProperty short names on them). The delegates follow CIDE.GetArgType and
''' CIDE.IsOmniLanguageKeyword.
''' </summary>
Friend Module ScriptHost

    Friend Const INDICATOR_DECLARATION As String = "Public Function Test(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()"
    Friend Const SYSTEM_DECLARATION As String = "Public Sub Test(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean)"

    ''' <summary>
    ''' Keyed by function name, ignoring case. Each overload pairs its argument types with a return
    ''' type, where Void marks a Sub. Average accepts either a period alone or a series and a
    ''' period.
    ''' </summary>
    Private ReadOnly moSignatures As New Dictionary(Of String, List(Of KeyValuePair(Of Type(), Type)))(StringComparer.OrdinalIgnoreCase) From {
        {"Average", New List(Of KeyValuePair(Of Type(), Type)) From {
            New KeyValuePair(Of Type(), Type)({GetType(Integer)}, GetType(Single())),
            New KeyValuePair(Of Type(), Type)({GetType(Single()), GetType(Integer)}, GetType(Single()))}},
        {"_Plot", New List(Of KeyValuePair(Of Type(), Type)) From {
            New KeyValuePair(Of Type(), Type)({GetType(Integer), GetType(String), GetType(Single)}, GetType(Void))}},
        {"PlotTrendLine", New List(Of KeyValuePair(Of Type(), Type)) From {
            New KeyValuePair(Of Type(), Type)({GetType(String), GetType(Single), GetType(Single), GetType(Single), GetType(Single)}, GetType(Void))}}}

    ''' <summary>
    ''' The only short name here; because lookups ignore case, avg and Avg map to Average as well.
    ''' </summary>
    Private ReadOnly moLongNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"AVG", "Average"}}

    Friend Function Parse(ByVal sScript As String, ByVal bIndicator As Boolean, ByVal oStatus As CParseStatus, Optional ByRef colLineNumbers As SortedList(Of Integer, Integer) = Nothing) As String
        ' Indicators pass Single() as the return type with the Function declaration. Systems pass
        ' Nothing with the Sub declaration. The remaining arguments are the same for every test.
        Return CParser.Parse("_modTest", "C:\Scripts\Test.txt", sScript, "0", "NumRec-1", False,
                             If(bIndicator, INDICATOR_DECLARATION, SYSTEM_DECLARATION), "Test", "ByVal afParam() As Single", ", ByVal _bPlotFlag As Boolean",
                             True, If(bIndicator, GetType(Single()), Nothing), True, oStatus, colLineNumbers,
                             AddressOf GetOtherName, AddressOf GetArgType, Nothing, AddressOf IsNETConstant, AddressOf IsNETKeyword, AddressOf IsOmniLanguageKeyword)
    End Function

    Private Function GetOtherName(ByVal sName As String, ByVal bLong As Boolean) As String
        ' Only the long direction is mapped. Any other name, or a request with bLong False, comes
        ' back unchanged.
        If bLong AndAlso moLongNames.ContainsKey(sName) Then Return moLongNames(sName)
        Return sName
    End Function

    Private Function GetArgType(ByVal sScriptPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByVal bLinkToCustom As Boolean, ByRef aoArgTypes() As Type, ByRef oReturnType As Type, ByRef bFoundMethod As Boolean) As Boolean
        If Not moSignatures.ContainsKey(sFuncName) Then Return False
        ' Set as soon as the name is known, before overloads are tried. A wrong argument count
        ' therefore returns False with bFoundMethod True.
        bFoundMethod = True
        For Each oSignature In moSignatures(sFuncName)
            If oSignature.Key.Length = nNumArgs Then
                Dim bSameParam As Boolean = True
                For nArg As Integer = 0 To nNumArgs - 1
                    ' A Nothing argument type matches any parameter type. A known type must be the
                    ' very same Type object, so Integer does not match a Single parameter.
                    bSameParam = bSameParam AndAlso (aoArgTypes(nArg) Is Nothing OrElse aoArgTypes(nArg) Is oSignature.Key(nArg))
                Next
                If bSameParam Then
                    ' The caller's array is replaced with the signature's types, which fills in
                    ' any Nothing entries. For example, Average with {Nothing, Integer} matches
                    ' the second overload and returns {Single(), Integer}.
                    aoArgTypes = oSignature.Key
                    oReturnType = oSignature.Value
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Function IsNETConstant(ByVal sToken As String, ByRef oType As Type) As Boolean
        oType = Nothing
        Return False
    End Function

    Private Function IsNETKeyword(ByVal sToken As String) As Boolean
        Return False
    End Function

    Private Function IsOmniLanguageKeyword(ByVal sToken As String) As Boolean
        Return moSignatures.ContainsKey(sToken)
    End Function

    ''' <summary>The lines joined as the parser ends them.</summary>
    Friend Function Lines(ParamArray asLines() As String) As String
        Return String.Join(vbCrLf, asLines) & vbCrLf
    End Function

End Module
