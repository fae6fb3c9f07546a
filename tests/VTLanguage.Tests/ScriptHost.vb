Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports NorraVel
Imports VTLanguage110

''' <summary>
''' The script host as 048 joins the language: CParser.Parse with CIDE.ParseScript's arguments for
''' an indicator script, its delegates answering from the functions of VTLanguage110 that carry
''' Editor.COTLanguageFunctions (and the short names of their Editor.CProperty), and the compile
''' of the parsed module against VTLanguage110.dll with CIDE.CompileDLL's references and imports.
''' The plug-ins are created the way 084's CreatePlottableObject does: the class named
''' "Namespace.Class" from the program folder's Plugins\ and Dlls\ assemblies.
''' </summary>
Friend Module ScriptHost

    Friend Const DECLARATION As String = "Public Function Test(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()"
    Friend ReadOnly ProgramDir As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ScriptHost).Assembly.Location), "..", "..", "..", "..", "out"))

    Private ReadOnly mcolSignatures As New Dictionary(Of String, List(Of MethodInfo))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mcolLongNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub New()
        For Each oType As Type In GetType(_modIndicators).Assembly.GetTypes()
            For Each oMethod As MethodInfo In oType.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If oMethod.GetCustomAttribute(Of Editor.COTLanguageFunctions)() Is Nothing Then Continue For
                If Not mcolSignatures.ContainsKey(oMethod.Name) Then mcolSignatures(oMethod.Name) = New List(Of MethodInfo)
                mcolSignatures(oMethod.Name).Add(oMethod)
                Dim oProperty As Editor.CProperty = oMethod.GetCustomAttribute(Of Editor.CProperty)()
                If oProperty IsNot Nothing AndAlso Not mcolLongNames.ContainsKey(oProperty.ShortName) Then mcolLongNames(oProperty.ShortName) = oMethod.Name
            Next
        Next
    End Sub

    Friend Function Parse(ByVal sScript As String, ByVal oStatus As CParseStatus) As String
        Return CParser.Parse("_modTest", "C:\Scripts\Test.txt", sScript, "0", "NumRec-1", False,
                             DECLARATION, "Test", "ByVal afParam() As Single", ", ByVal _bPlotFlag As Boolean",
                             True, GetType(Single()), True, oStatus, Nothing,
                             AddressOf GetOtherName, AddressOf GetArgType, Nothing, AddressOf IsNETConstant, AddressOf IsNETKeyword, AddressOf IsOmniLanguageKeyword)
    End Function

    ' The long name of a short one, else the name itself.
    Private Function GetOtherName(ByVal sName As String, ByVal bLong As Boolean) As String
        If bLong AndAlso mcolLongNames.ContainsKey(sName) Then Return mcolLongNames(sName)
        Return sName
    End Function

    ' As CIDE.GetArgType: the first signature of that many arguments whose known types match.
    Private Function GetArgType(ByVal sScriptPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByVal bLinkToCustom As Boolean, ByRef aoArgTypes() As Type, ByRef oReturnType As Type, ByRef bFoundMethod As Boolean) As Boolean
        If Not mcolSignatures.ContainsKey(sFuncName) Then Return False
        bFoundMethod = True
        For Each oMethod As MethodInfo In mcolSignatures(sFuncName)
            Dim aoTypes() As Type = oMethod.GetParameters().Select(Function(p) p.ParameterType).ToArray()
            If aoTypes.Length <> nNumArgs Then Continue For
            Dim bSame As Boolean = True
            For n As Integer = 0 To nNumArgs - 1
                bSame = bSame AndAlso (aoArgTypes(n) Is Nothing OrElse aoArgTypes(n) Is aoTypes(n))
            Next
            If bSame Then
                aoArgTypes = aoTypes
                oReturnType = oMethod.ReturnType
                Return True
            End If
        Next
        Return False
    End Function

    ' The language's constants.
    Private Function IsNETConstant(ByVal sToken As String, ByRef oType As Type) As Boolean
        oType = Nothing
        If String.Equals(sToken, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sToken, "False", StringComparison.OrdinalIgnoreCase) Then oType = GetType(Boolean)
        Return oType IsNot Nothing
    End Function

    Private Function IsNETKeyword(ByVal sToken As String) As Boolean
        Return False
    End Function

    Private Function IsOmniLanguageKeyword(ByVal sToken As String) As Boolean
        Return mcolSignatures.ContainsKey(sToken)
    End Function

    ''' <summary>Compiles the parsed module as CIDE.CompileDLL does and returns the module's type.</summary>
    Friend Function Compile(ByVal sCode As String) As Type
        Dim asReferences() As String = {GetType(Object).Assembly.Location, GetType(Uri).Assembly.Location, GetType(Microsoft.VisualBasic.Constants).Assembly.Location,
                                        GetType(Data.DataSet).Assembly.Location, GetType(Drawing.Color).Assembly.Location, GetType(Windows.Forms.Form).Assembly.Location,
                                        GetType(Xml.XmlDocument).Assembly.Location, GetType(CNSDPBase).Assembly.Location, GetType(_modIndicators).Assembly.Location}
        Dim asImports() As String = "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,System.Drawing.Color,ZenveLor,VTLanguage110,VTLanguage110.Signal".Split(","c)
        Dim oOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, globalImports:=asImports.Select(Function(s) GlobalImport.Parse(s)), optionStrict:=OptionStrict.Off)
        Dim oCompilation = VisualBasicCompilation.Create("Script" & Guid.NewGuid().ToString("N"), {VisualBasicSyntaxTree.ParseText(sCode)},
                                                         asReferences.Select(Function(s) CType(MetadataReference.CreateFromFile(s), MetadataReference)), oOptions)
        Using oStream As New MemoryStream
            Dim oResult = oCompilation.Emit(oStream)
            Assert.True(oResult.Success, String.Join(vbCrLf, oResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)))
            Return Assembly.Load(oStream.ToArray()).GetType("_modTest")
        End Using
    End Function

    ''' <summary>
    ''' ZenveLor's gdelCreatePlottable as 084 sets it, and the script language's list of indicator
    ''' names (CLanguageLib.InitSDK), so that the functions reach the plug-ins.
    ''' </summary>
    Friend Sub InitSDK(ByVal colIndicators As SortedList)
        Call New CBaseLib().InitSDK(AddressOf CreatePlottableObject, Nothing)
        Call New CLanguageLib().InitSDK(colIndicators)
        Call _modMain._Initialize(Nothing)
        Call _modIndicators._Initialize(New VTIndi110.CIndicatorLib)
    End Sub

    ' The plug-ins stand in Plugins\<Namespace>.nsl.dll, the indicator library in Dlls\VTIndicators110.dll.
    Private Function CreatePlottableObject(ByVal sProgID As String) As CPlottableBase
        Dim sNamespace As String = sProgID.Substring(0, sProgID.LastIndexOf("."c))
        Dim sPath As String = If(sNamespace = "VTIndi110", Path.Combine(ProgramDir, "Dlls", "VTIndicators110.dll"), Path.Combine(ProgramDir, "Plugins", sNamespace & ".nsl.dll"))
        Return CType(Activator.CreateInstanceFrom(sPath, sProgID).Unwrap(), CPlottableBase)
    End Function

End Module
