' Wraps a compiled user script as a Boolean function that a chart can evaluate and plot.
' GetDelegate looks up two procedures in the compiled module named after the script file: the
' Boolean function itself and an initialisation routine. The initialisation routine is handed this
' object and calls back through the IVBAPlottable members to declare its parameters, line names
' and descriptions. GetBooleanDataWithParameters and Plot push context objects, invoke the script
' delegate and always pop the context afterwards. The IDE reaches the object through
' ICompileNotification, and Dispose unregisters it and drops both delegates.
Imports System.Drawing
Imports System.IO
Imports ZenveLor
Imports VTLanguage110


Public NotInheritable Class CVBAFuncBool
    Inherits CBoolFunctionBase
    Implements IVBAPlottable
    Implements ICompileNotification

#Region " Member Variables "

#Region " Universal "
    Private Shared mnNumObjects As Integer 'used for debugging

#End Region

#End Region

#Region " Scripting "

#Region " Compiling "

#Region " Delegate declaration "
    ''' <summary>
    ''' Matches the signature built from msPROCPLOT: the script receives the parameter values and a
    ''' plot flag and returns one Boolean per record.
    ''' </summary>
    Private Delegate Function DelegateBooleanFunction(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Boolean()
    ''' <summary>
    ''' Signature of the script's initialisation routine, which receives this object so it can
    ''' register parameters and lines through IVBAPlottable.
    ''' </summary>
    Private Delegate Sub DelegateInit(ByVal oPlottable As IVBAPlottable)

#End Region

#Region " Script member variables "
    Private mdelInit As DelegateInit
    ''' <summary>
    ''' Full path of the script file; GetDelegate derives the module and procedure names from its
    ''' file name, and runtime errors are reported under that file name.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Stays Nothing until GetDelegate resolves the script procedure; Compiled,
    ''' GetBooleanDataWithParameters and Plot all test it before doing any work.
    ''' </summary>
    Private mdelBooleanFunction As DelegateBooleanFunction
#End Region

#End Region

#Region " Declarations "
    ''' <summary>
    ''' Returned to the IDE as this object's compile-notification key and cleared on Dispose.
    ''' </summary>
    Private msCompileKey As String
    Private moStackTrace As Diagnostics.StackTrace
    ''' <summary>
    ''' Shared by GetProcInfo and GetDelegate, so the declaration generated for a script and the
    ''' delegate lookup agree on the Boolean() return type.
    ''' </summary>
    Private Shared ReadOnly moReturnType As Type = GetType(Boolean())
    Private ReadOnly matInitType() As Type
    Private ReadOnly matInitReturnType As Type
    Private ReadOnly matParamType() As Type

    ''' <summary>
    ''' Template for the script procedure's declaration; GetProcInfo replaces "_BooleanFunction"
    ''' with the script's file name, which is the same name GetDelegate later looks up.
    ''' </summary>
    Private Const msPROCPLOT As String = "Public Function _BooleanFunction(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Boolean()"
    Private Const msPARAMID As String = "ByVal afParam() As Single"
    Private Const msPLOTFLAG As String = ", ByVal _bPlotFlag As Boolean"

#End Region

#End Region

#Region " IPlottable "
    ''' <summary>
    ''' Called by the script's initialisation routine; like every member in this region, a native
    ''' exception accepted by FilterNativeException is logged with the filter's text appended rather
    ''' than rethrown.
    ''' </summary>
    Public Sub SetNumParameters(ByVal nNumParameters As Integer) Implements IVBAPlottable.SetNumParameters
        Dim sMsg As String = String.Empty

        Try
            NumParameters = nNumParameters
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing name array leaves the display settings untouched. When nNumLines equals the number
    ''' of stored line colours, those Win32 colour values are converted to Color and passed along
    ''' with the stored styles and widths. For example, two lines with two stored colours keep their
    ''' custom look, while three lines with two colours fall back to the names-only overload.
    ''' </summary>
    Public Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String) Implements IVBAPlottable.InitLineNames
        Dim sMsg As String = String.Empty

        Try
            If asLineNames IsNot Nothing Then
                If nNumLines = ArrLineColor.Length Then
                    Dim oLineColors(ArrLineColor.Length - 1) As Color

                    For i As Integer = 0 To ArrLineColor.Length - 1
                        oLineColors(i) = ColorTranslator.FromWin32(ArrLineColor(i))
                    Next
                    InitializeDisplaySettings(nNumLines, asLineNames, oLineColors, ArrLineStyle, ArrLineWidth, Nothing)
                Else
                    InitializeDisplaySettings(nNumLines, asLineNames)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub


    ''' <summary>
    ''' Re-initialises the description block with the new description while carrying over the
    ''' current short name from the base class.
    ''' </summary>
    Public Sub Description(ByVal sDescription As String) Implements IVBAPlottable.Description
        Dim sMsg As String = String.Empty

        Try
            InitializeDescription(LibraryID, Name, MyBase.ShortName, sDescription)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of Description: updates only the short name and keeps the base class's current
    ''' description.
    ''' </summary>
    Public Sub ShortName(ByVal sShortName As String) Implements IVBAPlottable.ShortName
        Dim sMsg As String = String.Empty

        Try
            InitializeDescription(LibraryID, Name, sShortName, MyBase.Description)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Double overloads only narrow their values to Single and forward to the matching Single
    ''' overload. Values outside Single's precision are rounded by the conversion.
    ''' </summary>
    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            IVBAPlottable_Param(nParamID, sName, CType(dblFixed, Single))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            ' Single parameters are registered as enuParamType.enuParamTypeFloat, and Integer ones as
            ' enuParamType.enuParamTypeInteger.
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Integer counterpart of the Single overload; registers the parameter as enuParamTypeInteger.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, nFixed)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            IVBAPlottable_Param(nParamID, sName, CType(dblFixed, Single), CType(dblDisplayMin, Single), CType(dblDisplayMax, Single))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter must be registered by InitializeParameters before its display range is set,
    ''' because the later call addresses it by nParamID.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, nFixed)
            InitializeParameterDisplaySettings(nParamID, nDisplayMin, nDisplayMax)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, ByVal bOptimize As Boolean, ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblIncrement As Double) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            IVBAPlottable_Param(nParamID, sName, CType(dblFixed, Single), CType(dblDisplayMin, Single), CType(dblDisplayMax, Single), bOptimize, CType(dblMin, Single), CType(dblMax, Single), CType(dblIncrement, Single))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Full form: registers a float parameter, then its display range, then its optimisation range,
    ''' step and on/off flag, in that order.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal bOptimize As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
            InitializeOptimization(nParamID, fMin, fMax, fIncrement, bOptimize)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Integer version of the full form, with the same registration order as the Single overload.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer, ByVal bOptimize As Boolean, ByVal nMin As Integer, ByVal nMax As Integer, ByVal nIncrement As Integer) Implements IVBAPlottable.Param
        Dim sMsg As String = String.Empty

        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, nFixed)
            InitializeParameterDisplaySettings(nParamID, nDisplayMin, nDisplayMax)
            InitializeOptimization(nParamID, nMin, nMax, nIncrement, bOptimize)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

#End Region

#Region " Constructors / Destructors "

    ''' <summary>
    ''' Unregisters from the IDE first so no later recompile can call UpdateDelegate on a disposed
    ''' object. Clearing both delegates makes Compiled report False and turns evaluation and
    ''' plotting into no-ops.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim sMsg As String = String.Empty

        Try
            goIDE.RemoveCompileNotification(CType(Me, ICompileNotification))
            msCompileKey = ""
            msPath = ""
            mdelBooleanFunction = Nothing
            mdelInit = Nothing

            MyBase.Dispose()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

#End Region

#Region " Script "

    ''' <summary>
    ''' Called by the IDE after a compile; whatever the compile type, the delegates are looked up
    ''' again and the init routine is rerun.
    ''' </summary>
    Private Sub ICompileNotification_UpdateDelegate(ByVal nCompileType As enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
        GetDelegate()
    End Sub

    Private Function ICompileNotification_Key() As String Implements ICompileNotification.Key
        Return msCompileKey
    End Function

    ''' <summary>
    ''' Gives the IDE a creation stack trace for this registration when one was captured, and
    ''' otherwise a fixed explanatory text.
    ''' </summary>
    Private Function ICompileNotification_StackTrace() As String Implements ICompileNotification.StackTrace
        If moStackTrace IsNot Nothing Then
            Return moStackTrace.ToString()
        Else
            Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
        End If
    End Function

    ''' <summary>
    ''' Supplies the IDE with the pieces needed to generate a script's procedure header: the
    ''' declaration with the file name substituted, the parameter fragment, the plot-flag fragment
    ''' and the return type.
    ''' </summary>
    Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, ByRef sParamID As String, ByRef oReturnType As Type, ByRef sPlotFlag As String)
        sDelegateDeclaration = msPROCPLOT.Replace("_BooleanFunction", sFileName)
        sParamID = msPARAMID
        sPlotFlag = msPLOTFLAG
        oReturnType = moReturnType
    End Sub

    ''' <summary>
    ''' Script procedures are named after the script file and live in module "_mod" plus that name.
    ''' For files prefixed "ColorCharts__", the first name segment is replaced by the containing
    ''' folder's name after CIDE.ScriptNameFix. For example, "...\Rules\ColorCharts__abc__Up.vb"
    ''' becomes "ColorCharts__" plus the fixed "Rules" plus "__Up".
    ''' </summary>
    Private Sub GetDelegate()
        Dim sName As String = Path.GetFileNameWithoutExtension(msPath)
        Dim sPrefix As String

        If sName.StartsWith("ColorCharts__") Then
            sPrefix = Path.GetDirectoryName(msPath)
            sPrefix = sPrefix.Substring(sPrefix.LastIndexOf("\") + 1)
            ' Strips the prefix and then everything before the next "__", leaving "__Up" in the
            ' example so the folder-derived segment can be spliced in.
            sName = sName.Remove(0, "ColorCharts__".Length)
            sName = sName.Remove(0, sName.IndexOf("__"))
            sName = "ColorCharts__" + CIDE.ScriptNameFix(sPrefix) + sName
        End If

        ' A lookup that finds nothing leaves the field Nothing, which marks the function as not
        ' compiled.
        mdelBooleanFunction = CType(goIDE.GetDelegate("_mod" & sName, sName, GetType(DelegateBooleanFunction), matParamType, moReturnType), DelegateBooleanFunction)
        mdelInit = CType(goIDE.GetDelegate("_mod" & sName, sName, GetType(DelegateInit), matInitType, matInitReturnType), DelegateInit)
        ' Parameters and lines are cleared before the init routine runs, so a recompiled script
        ' re-declares them from scratch instead of appending to the previous set.
        If mdelInit IsNot Nothing Then
            ResetParameters()
            ResetLines()
            mdelInit.Invoke(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the script produced a non-empty array; a missing delegate, data
    ''' provider or close array, or a negative start record, returns False without calling the
    ''' script.
    ''' </summary>
    Public Function GetBooleanDataWithParameters(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afParams() As Single, ByVal anLongScore() As Short, ByVal anShortscore() As Short, ByRef abData() As Boolean) As Boolean
        Dim sMsg As String = String.Empty

        Try
            If mdelBooleanFunction IsNot Nothing AndAlso oDP IsNot Nothing AndAlso oDP.ArrClose IsNot Nothing AndAlso nStartRec >= 0 Then
                ' Context objects must be pushed before the script runs, because the script reads
                ' the data provider, record range and score arrays through them; the Finally block
                ' pops them on every exit path.
                _PushObjects(enumVBAScriptType.enuIndicator, oDP, nStartRec, nEndRec, Nothing, Nothing, Nothing, -1, -1, 0, anLongScore, anShortscore)
                Try
                    ' The plot flag is False here, so the script computes values only; Plot passes
                    ' True.
                    abData = mdelBooleanFunction.Invoke(afParams, False)
                    ' The parameters just used are stored in mafParamValue, so a later
                    ' GetBooleanData or Plot call reuses the most recent parameter values.
                    If afParams IsNot Nothing Then
                        If mafParamValue Is Nothing Then
                            ReDim mafParamValue(afParams.Length - 1)
                        End If
                        Array.Copy(afParams, mafParamValue, afParams.Length)
                    End If
                    Return (abData IsNot Nothing AndAlso abData.Length > 0)
                Catch ex As Exception
                    ' A script failure is reported to the IDE under the symbol and script file
                    ' name, and the method returns False instead of letting the exception escape.
                    goIDE.AddRuntimeError(oDP.Symbol, Path.GetFileName(msPath), ex)
                    Return False
                Finally
                    _PopObjects()
                End Try
            Else
                Return False
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ' When the filter accepts an exception, it is logged and the function falls through to
            ' return the default value False.
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' Evaluates with the last stored parameter values; oIndicators is not used by this
    ''' implementation.
    ''' </summary>
    Public Overrides Function GetBooleanData(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oIndicators As CIndicatorLibBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef abData() As Boolean) As Boolean
        Dim sMsg As String = String.Empty

        Try
            Return GetBooleanDataWithParameters(oDP, nStartRec, nEndRec, mafParamValue, anLongScore, anShortScore, abData)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the script with the plot flag True inside a pushed context that includes this object,
    ''' then draws through _PlotMultiple. The Boolean result is not used here; script errors go to
    ''' the IDE's runtime error list.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        Dim sMsg As String = String.Empty

        Try
            If mdelBooleanFunction IsNot Nothing AndAlso oDP IsNot Nothing Then
                _PushObjects(enumVBAScriptType.enuIndicator, oDP, oPlot, Nothing, Nothing, -1, -1, 0, Me, Nothing, Nothing)
                Try
                    Dim ab() As Boolean = mdelBooleanFunction.Invoke(mafParamValue, True)
                    _PlotMultiple()
                Catch ex As Exception
                    goIDE.AddRuntimeError(oDP.Symbol, Path.GetFileName(msPath), ex)
                Finally
                    _PopObjects()
                End Try
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' True once GetDelegate has resolved the Boolean function, and False again after Dispose.
    ''' </summary>
    Public Overrides ReadOnly Property Compiled() As Boolean
        Get
            Dim sMsg As String = String.Empty

            Try
                Compiled = (mdelBooleanFunction IsNot Nothing)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property

#End Region

End Class
