Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.Emit
Imports Microsoft.CodeAnalysis.VisualBasic

''' <summary>
''' The compiler of one script project: it compiles the project's parsed scripts into a numbered
''' dll in VBA\Temp (with Visual Basic's own compiler, in process), loads it, and finds the scripts'
''' procedures in it. The project's modules stand in a namespace of the project's name, which
''' linked projects import.
''' </summary>
Public Class CVBCompiler

    Private ReadOnly msNameSpaceName As String
    Private ReadOnly mnCompileType As enuVBACompileProject
    Private moAssembly As Assembly
    Private msDLLPath As String = ""
    Private msCompileErrorString As String = ""

    ''' <summary>
    ''' The script dlls loaded, by assembly name: a project's dll names the Global dll and the
    ''' others it links to, which are loaded from bytes and so found here.
    ''' </summary>
    Private Shared ReadOnly mcolAssemblies As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveScriptAssembly
    End Sub

    Public Sub New(ByVal sName As String, ByVal nCompileType As enuVBACompileProject)
        msNameSpaceName = SafeNameSpaceName(sName)
        mnCompileType = nCompileType
    End Sub

    ''' <summary>The name as a namespace: the key under which CIDE keeps the compiler.</summary>
    Public Shared Function SafeNameSpaceName(ByVal sName As String) As String
        Return CIDE.ScriptNameFix(sName)
    End Function

    Public ReadOnly Property NameSpaceName As String
        Get
            Return msNameSpaceName
        End Get
    End Property

    Public ReadOnly Property CompileType As enuVBACompileProject
        Get
            Return mnCompileType
        End Get
    End Property

    ''' <summary>True once a dll of the project is built or loaded.</summary>
    Public ReadOnly Property Compiled As Boolean
        Get
            Return moAssembly IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property DLLPath As String
        Get
            Return msDLLPath
        End Get
    End Property

    ''' <summary>The script errors of the last failed build; "" after a good one.</summary>
    Public ReadOnly Property CompileErrorString As String
        Get
            Return msCompileErrorString
        End Get
    End Property

    ''' <summary>True for the project's dll and its symbol file.</summary>
    Public Function DLLInUse(ByVal sPath As String) As Boolean
        Return msDLLPath.Length > 0 AndAlso String.Equals(Path.ChangeExtension(sPath, Nothing), Path.ChangeExtension(msDLLPath, Nothing), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compiles the parsed scripts asPaths into sDllName (and its .pdb) and, with bLoad, loads it.
    ''' sReferenceLinks are dll names found in asReferencePaths, else among the assemblies loaded
    ''' or the framework's; sReferenceNameSpaces are imported by every script. On failure
    ''' sErrorString has a line "FileName: x.txt; Line: n; error" per error, with the script's
    ''' line by the parser's map of the file (colLineTables, 0-based generated line to 0-based
    ''' script line), and sError the compiler's own messages.
    ''' </summary>
    Public Function Compile(ByVal bLoad As Boolean, ByVal asPaths() As String, ByVal bDebug As Boolean, ByVal bStrict As Boolean, ByVal sReferenceLinks As String,
                            ByVal sReferenceNameSpaces As String, ByVal asReferencePaths() As String, ByVal sDllName As String, ByRef sError As String,
                            ByRef sErrorString As String, ByVal colLineTables As Dictionary(Of String, SortedList(Of Integer, Integer))) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            sError = ""
            sErrorString = ""

            Dim colTrees As New List(Of SyntaxTree)
            For Each sPath As String In asPaths
                colTrees.Add(VisualBasicSyntaxTree.ParseText(Text.SourceText.From(File.ReadAllText(sPath), System.Text.Encoding.UTF8), path:=sPath))
            Next

            Dim colReferences As New List(Of MetadataReference) From {MetadataReference.CreateFromFile(GetType(Object).Assembly.Location)}
            For Each sReference As String In sReferenceLinks.Split(","c)
                colReferences.Add(MetadataReference.CreateFromFile(FindReference(sReference.Trim(), asReferencePaths)))
            Next

            Dim oOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, rootNamespace:=msNameSpaceName,
                                                              globalImports:=sReferenceNameSpaces.Split(","c).Select(Function(s) GlobalImport.Parse(s.Trim())),
                                                              optionStrict:=If(bStrict, OptionStrict.On, OptionStrict.Off),
                                                              optimizationLevel:=If(bDebug, OptimizationLevel.Debug, OptimizationLevel.Release))
            Dim oCompilation As VisualBasicCompilation = VisualBasicCompilation.Create(Path.GetFileNameWithoutExtension(sDllName), colTrees, colReferences, oOptions)

            Using oDll As New MemoryStream, oPdb As New MemoryStream
                Dim oResult As EmitResult = oCompilation.Emit(oDll, oPdb, options:=New EmitOptions(debugInformationFormat:=DebugInformationFormat.PortablePdb))
                If Not oResult.Success Then
                    For Each oDiagnostic As Diagnostic In oResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)
                        sError &= oDiagnostic.ToString() & vbCrLf
                        sErrorString &= FormatError(oDiagnostic, colLineTables)
                    Next
                    msCompileErrorString = sErrorString
                    Return False
                End If

                File.WriteAllBytes(sDllName, oDll.ToArray())
                File.WriteAllBytes(Path.ChangeExtension(sDllName, ".pdb"), oPdb.ToArray())
                msCompileErrorString = ""
                If bLoad Then SetAssembly(Assembly.Load(oDll.ToArray(), oPdb.ToArray()), sDllName)
                Return True
            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>"FileName: x.txt; Line: n; BCxxxxx: message" with n the script's line, 1-based.</summary>
    Private Shared Function FormatError(ByVal oDiagnostic As Diagnostic, ByVal colLineTables As Dictionary(Of String, SortedList(Of Integer, Integer))) As String
        Dim oSpan As FileLinePositionSpan = oDiagnostic.Location.GetLineSpan()
        Dim sFileName As String = Path.GetFileName(oSpan.Path)
        Dim nLine As Integer = oSpan.StartLinePosition.Line
        Dim colLines As SortedList(Of Integer, Integer) = Nothing
        If colLineTables IsNot Nothing AndAlso colLineTables.TryGetValue(sFileName, colLines) AndAlso colLines IsNot Nothing AndAlso colLines.ContainsKey(nLine) AndAlso colLines(nLine) >= 0 Then
            nLine = colLines(nLine)
        End If
        Return CIDE.sERRORFILENAME & CIDE.sERRORVALUESEP & " " & sFileName & CIDE.sERRORITEMSEP & " " & CIDE.sERRORLINE & CIDE.sERRORVALUESEP & " " & (nLine + 1).ToString() &
               CIDE.sERRORITEMSEP & " " & oDiagnostic.Id & ": " & oDiagnostic.GetMessage() & vbCrLf
    End Function

    ''' <summary>The file of a reference: in one of the folders, else an assembly of that name already loaded, else the framework's.</summary>
    Private Shared Function FindReference(ByVal sName As String, ByVal asReferencePaths() As String) As String
        For Each sFolder As String In asReferencePaths
            If File.Exists(sFolder & "\" & sName) Then Return sFolder & "\" & sName
        Next
        Dim sAssemblyName As String = Path.GetFileNameWithoutExtension(sName)
        For Each oAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If Not oAssembly.IsDynamic AndAlso oAssembly.Location.Length > 0 AndAlso String.Equals(oAssembly.GetName().Name, sAssemblyName, StringComparison.OrdinalIgnoreCase) Then Return oAssembly.Location
        Next
        Dim sFramework As String = RuntimeEnvironment.GetRuntimeDirectory()
        Return If(Directory.GetFiles(sFramework, "*.dll").FirstOrDefault(Function(s) String.Equals(Path.GetFileName(s), sName, StringComparison.OrdinalIgnoreCase)), Path.Combine(sFramework, sName))
    End Function

    ''' <summary>Loads a dll built in an earlier run; False when it does not load.</summary>
    Public Function LoadAssembly(ByVal sPath As String) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            If Not File.Exists(sPath) Then Return False
            Dim sPdb As String = Path.ChangeExtension(sPath, ".pdb")
            SetAssembly(Assembly.Load(File.ReadAllBytes(sPath), If(File.Exists(sPdb), File.ReadAllBytes(sPdb), Nothing)), sPath)
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    Private Sub SetAssembly(ByVal oAssembly As Assembly, ByVal sPath As String)
        SyncLock mcolAssemblies
            mcolAssemblies(oAssembly.GetName().Name) = oAssembly
        End SyncLock
        moAssembly = oAssembly
        msDLLPath = sPath
    End Sub

    Private Shared Function ResolveScriptAssembly(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        Dim oAssembly As Assembly = Nothing
        SyncLock mcolAssemblies
            mcolAssemblies.TryGetValue(New AssemblyName(e.Name).Name, oAssembly)
        End SyncLock
        Return oAssembly
    End Function

    ''' <summary>The project's module sModuleName, or Nothing.</summary>
    Private Function GetModule(ByVal sModuleName As String) As Type
        If moAssembly Is Nothing Then Return Nothing
        Return If(moAssembly.GetType(msNameSpaceName & "." & sModuleName, False, True), moAssembly.GetType(sModuleName, False, True))
    End Function

    Private Function GetMethods(ByVal sModuleName As String, ByVal sMethodName As String) As MethodInfo()
        Dim oModule As Type = GetModule(sModuleName)
        If oModule Is Nothing Then Return New MethodInfo() {}
        Return oModule.GetMethods(BindingFlags.Public Or BindingFlags.Static).Where(Function(m) String.Equals(m.Name, sMethodName, StringComparison.OrdinalIgnoreCase)).ToArray()
    End Function

    ''' <summary>
    ''' A delegate of type typeDelegate to the procedure sMethodName of module sModuleName whose
    ''' parameters begin with atParamType and which returns tReturnType (Nothing: a Sub); Nothing
    ''' when there is none.
    ''' </summary>
    Public Function GetDelegateFromAssembly(ByVal sModuleName As String, ByVal sMethodName As String, ByVal typeDelegate As Type, ByVal atParamType() As Type, ByVal tReturnType As Type) As [Delegate]
        For Each oMethod As MethodInfo In GetMethods(sModuleName, sMethodName)
            Dim aoParameters() As ParameterInfo = oMethod.GetParameters()
            If oMethod.ReturnType IsNot If(tReturnType, GetType(Void)) OrElse aoParameters.Length < atParamType.Length Then Continue For
            If Enumerable.Range(0, atParamType.Length).Any(Function(n) aoParameters(n).ParameterType IsNot atParamType(n)) Then Continue For
            Dim delResult As [Delegate] = [Delegate].CreateDelegate(typeDelegate, oMethod, False)
            If delResult IsNot Nothing Then Return delResult
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' As CIDE.GetArgType for a script function of this project: bFoundMethod when the module
    ''' has a function of that name; True with its types when one of nNumArgs arguments fits the
    ''' known types in aoArgTypes (Nothing fits any).
    ''' </summary>
    Public Function MethodInfoFromAssembly(ByVal sModuleName As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByRef aoArgTypes() As Type, ByRef oReturnType As Type, ByRef bFoundMethod As Boolean) As Boolean
        Dim aoKnown() As Type = aoArgTypes
        Dim aoMethods() As MethodInfo = GetMethods(sModuleName, sFuncName)
        bFoundMethod = aoMethods.Length > 0
        For Each oMethod As MethodInfo In aoMethods
            Dim aoTypes() As Type = oMethod.GetParameters().Select(Function(p) p.ParameterType).ToArray()
            If aoTypes.Length <> nNumArgs Then Continue For
            If Enumerable.Range(0, nNumArgs).All(Function(n) aoKnown Is Nothing OrElse n >= aoKnown.Length OrElse aoKnown(n) Is Nothing OrElse aoKnown(n) Is aoTypes(n)) Then
                aoArgTypes = aoTypes
                oReturnType = oMethod.ReturnType
                Return True
            End If
        Next
        Return False
    End Function

End Class
