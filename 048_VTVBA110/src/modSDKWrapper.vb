Imports System.IO
Imports VelnoMex

''' <summary>
''' The SDK wrapper library: a script function SDK_Name per indicator plug-in (CCreateWrapper
''' writes them, the voting engine adds them), built in namespace SDKWrapper into VBA\Temp. Once
''' built, the editor knows its functions and every script project references it.
''' </summary>
Public Module modSDKWrapper

    Private ReadOnly mcolWrappers As New SortedList(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private mdLastModified As Date
    Private mbChanged As Boolean
    Private moCompiler As CVBCompiler

    ''' <summary>Adds (or replaces) the wrapper code of the plug-in sProgID, whose dll dates from dDllModified.</summary>
    Public Sub AddToModule(ByVal sCode As String, ByVal sProgID As String, ByVal dDllModified As Date)
        SyncLock mcolWrappers
            mcolWrappers(sProgID) = sCode
            If dDllModified > mdLastModified Then mdLastModified = dDllModified
            mbChanged = True
        End SyncLock
    End Sub

    Public ReadOnly Property SDKCompiled As Boolean
        Get
            Return moCompiler IsNot Nothing AndAlso moCompiler.Compiled
        End Get
    End Property

    Public ReadOnly Property OutPutDllPath As String
        Get
            Return If(moCompiler Is Nothing, "", moCompiler.DLLPath)
        End Get
    End Property

    ''' <summary>
    ''' Builds the wrappers added since the last build, records them in the compile statistics
    ''' (section SDKWrapper, so that the script projects rebuild against them) and hands their
    ''' functions to the editor.
    ''' </summary>
    Friend Sub CompileSDKWrapper()
        Dim sError As String = Nothing
        Dim sErrorString As String = Nothing
        Dim sProject As String = Nothing
        Dim asProgIDs() As String

        SyncLock mcolWrappers
            If Not mbChanged Then Exit Sub
            mbChanged = False
            Dim sTemp As String = modAppUtils.UserAppPath & CIDE.VBA_DIRECTORY & CIDE.VBA_TEMPDIRECTORY
            If Not Directory.Exists(sTemp) Then Directory.CreateDirectory(sTemp)
            Dim sDll As String = CIDE.VBATempFileName(sTemp, CIDE.PREFIX & modAppUtils.AppName & "_SDKWrapper", ".dll", sProject)
            Dim sSource As String = Path.ChangeExtension(sDll, CIDE.VBA_EXTENSION)
            File.WriteAllText(sSource, "Public Module _modSDKWrapper" & vbCrLf & String.Join(vbCrLf, mcolWrappers.Values) & vbCrLf & "End Module" & vbCrLf)
            asProgIDs = mcolWrappers.Keys.Select(Function(s) s.ToUpper()).ToArray()

            If moCompiler Is Nothing Then moCompiler = New CVBCompiler("SDKWrapper", enuVBACompileProject.enuCompileGlobal)
            If Not moCompiler.Compile(True, New String() {sSource}, False, False, "Microsoft.VisualBasic.dll,System.dll,ZenveLor.dll,VTLanguage110.dll,VTEditor110.dll",
                                      "Microsoft.VisualBasic,System,ZenveLor,VTLanguage110", New String() {modAppUtils.AppPath & "\Dlls"}, sDll, sError, sErrorString, Nothing) Then
                modOTError.Log("SDK wrappers not built: " & sError)
                Exit Sub
            End If
            Array.Sort(asProgIDs)
            CIDE.SetCompiledStats("SDKWrapper", sDll, Now, mdLastModified.Ticks, modAppUtils.CalculateHash(asProgIDs), Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
        End SyncLock
        goIDE.AddVBCompiler(moCompiler)
        goIDE.UpdateEditorCollection(moCompiler.DLLPath)
    End Sub

End Module
