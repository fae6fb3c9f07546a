' Runs a compiled script function as a boolean filter and lets that script set up its own
' parameters and plot lines. The constructor takes the function name from the file path, registers
' with goIDE for compile notifications and binds two delegates: an init routine that receives this
' object and a boolean function that takes parameter values and a plot flag. The init routine
' calls back into the SetNumParameters, InitLineNames, Description, ShortName and Param members to
' declare its inputs and lines. GetBooleanData and Plot push the data context, invoke the
' function, then pop the context. Each recompile of a relevant kind rebinds the delegates and
' reruns init.
Imports System.Diagnostics
Imports System.Drawing
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VTLanguage110
Imports VTLanguage110._modMain

Public NotInheritable Class CVBAFilter
    Inherits CBoolFunctionBase
    Implements VTLanguage110.IVBAPlottable
    Implements ICompileNotification

#Region "Declarations"
    ''' <summary>
    ''' Signature the script's init routine must have; it receives this object as IVBAPlottable so
    ''' it can declare parameters, lines and names through the Init-region members.
    ''' </summary>
    Private Delegate Sub DelegateInit(ByVal oPlottable As IVBAPlottable)
    ''' <summary>
    ''' Parameter types passed to goIDE.GetDelegate to match the init routine; keep this in step
    ''' with DelegateInit.
    ''' </summary>
    Private ReadOnly matInitType As Type() = New Type() {GetType(VTLanguage110.IVBAPlottable)}
    ''' <summary>
    ''' A Nothing return type is what marks the init routine as a Sub in the lookup.
    ''' </summary>
    Private ReadOnly matInitReturnType As Type = Nothing

    ''' <summary>
    ''' Signature of the script's main function: parameter values plus a flag passed as False when
    ''' computing data and True when plotting.
    ''' </summary>
    Private Delegate Function DelegateBooleanFunction(ByVal afParam As Single(), ByVal _bPlotFlag As Boolean) As Boolean()
    ''' <summary>
    ''' Must match the DelegateBooleanFunction parameter list and the msPROCPLOT text, or the lookup
    ''' in GetDelegate will not bind.
    ''' </summary>
    Private ReadOnly matParamType As Type() = New Type() {GetType(Single()), GetType(Boolean)}
    Private ReadOnly moReturnType As Type = GetType(Boolean())

    Private Const msPARAMID As String = "ByVal afParam() As Single"
    Private Const msPLOTFLAG As String = ", ByVal _bPlotFlag As Boolean"
    ''' <summary>
    ''' Declaration template handed out by GetProcInfo, which replaces "_BooleanFunction" with the
    ''' script's file name.
    ''' </summary>
    Private Const msPROCPLOT As String = "Public Function _BooleanFunction(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Boolean()"

    Private mdelInit As DelegateInit
    Private msPath As String
    Private mdelBooleanFunction As DelegateBooleanFunction
    ''' <summary>
    ''' Shared across all instances and never decremented, so every instance gets a distinct compile
    ''' key, even after earlier ones are disposed.
    ''' </summary>
    Private Shared mnNumObjects As Integer
    ''' <summary>
    ''' Reported to the IDE through ICompileNotification.Key and cleared in Dispose.
    ''' </summary>
    Private msCompileKey As String = ""
    ''' <summary>
    ''' When Nothing, the StackTrace member returns a fixed explanatory text instead.
    ''' </summary>
    Private moStackTrace As StackTrace

#End Region

#Region "Init"
    Public Sub SetNumParameters(ByVal nNumParameters As Integer) Implements IVBAPlottable.SetNumParameters
        Const sProcName As String = "SetNumParameters"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Stored in the base NumParameters property; like the other callbacks here, errors are
            ' logged rather than passed back to the script.
            NumParameters = nNumParameters

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String) Implements IVBAPlottable.InitLineNames
        Const sProcName As String = "InitLineNames"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' A Nothing name array leaves the line settings untouched.
            If Not asLineNames Is Nothing Then
                ' The stored colour, style and width arrays are reused only when their length
                ' matches the requested line count. For example, nNumLines 2 with two ArrLineColor
                ' entries gives two Win32 colours converted to Color. Any other count falls back
                ' to default display settings.
                If nNumLines = ArrLineColor.Length Then
                    Dim i As Integer
                    Dim aoColor(ArrLineColor.Length - 1) As Color
                    For i = 0 To ArrLineColor.Length - 1
                        aoColor(i) = ColorTranslator.FromWin32(ArrLineColor(i))
                    Next i
                    InitializeDisplaySettings(nNumLines, asLineNames, aoColor, ArrLineStyle, ArrLineWidth, Nothing)
                Else
                    InitializeDisplaySettings(nNumLines, asLineNames)
                End If
            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub Description(ByVal sDescription As String) Implements IVBAPlottable.Description
        Const sProcName As String = "Description"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Replaces only the description and keeps the current ShortName from the base;
            ' ShortName below does the reverse.
            InitializeDescription(LibraryID, Name, MyBase.ShortName, sDescription)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub ShortName(ByVal sShortName As String) Implements IVBAPlottable.ShortName
        Const sProcName As String = "ShortName"
        Dim sNativeStackTrace As String = String.Empty

        Try

            InitializeDescription(LibraryID, Name, sShortName, MyBase.Description)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' The Double overload narrows to Single and forwards to the Single overload, so the parameter
    ''' is recorded as float; for example, 1.5 becomes 1.5F.
    ''' </summary>
    Public Sub Param(ByVal nParamID As Int32, ByVal sName As String, ByVal dblFixed As Double) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed))

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Int32, ByVal sName As String, ByVal fFixed As Single) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Int32, ByVal sName As String, ByVal nFixed As Int32) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Integer values are stored as Single but tagged enuParamTypeInteger; for example, 14
            ' is kept as 14.0F with the integer type, which is what distinguishes it from a float
            ' parameter.
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub Param(ByVal nParamID As Int32, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Narrows the fixed value and display range to Single and forwards to the Single
            ' overload.
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax))

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Int32, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            ' Display range for the same nParamID, applied after the parameter itself has been
            ' initialised.
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Int32, ByVal sName As String, ByVal nFixed As Int32, ByVal nDisplayMin As Int32, ByVal nDisplayMax As Int32) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
            ' Display limits are converted to Single like the fixed value; for example, 1 and 50
            ' become 1.0F and 50.0F.
            InitializeParameterDisplaySettings(nParamID, CSng(nDisplayMin), CSng(nDisplayMax))

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub Param(ByVal nParamID As Int32, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, ByVal bOptimize As Boolean, ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblIncrement As Double) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' All numeric arguments are narrowed to Single before forwarding, so the optimisation
            ' range loses Double precision.
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax), bOptimize, CSng(dblMin), CSng(dblMax), CSng(dblIncrement))

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Int32, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal bOptimize As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
            ' Records the optimisation range, step and on/off flag for this parameter after its
            ' value and display range.
            InitializeOptimization(nParamID, fMin, fMax, fIncrement, bOptimize)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Int32, ByVal sName As String, ByVal nFixed As Int32, ByVal nDisplayMin As Int32, ByVal nDisplayMax As Int32, ByVal bOptimize As Boolean, ByVal nMin As Int32, ByVal nMax As Int32, ByVal nIncrement As Int32) Implements IVBAPlottable.Param
        Const sProcName As String = "Param"
        Dim sNativeStackTrace As String = String.Empty

        Try

            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
            InitializeParameterDisplaySettings(nParamID, CSng(nDisplayMin), CSng(nDisplayMax))
            ' Integer optimisation bounds and step are stored as Single under the integer-typed
            ' parameter; for example, 5, 20 and step 5 become 5.0F, 20.0F and 5.0F.
            InitializeOptimization(nParamID, CSng(nMin), CSng(nMax), CSng(nIncrement), bOptimize)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property PlotType() As ZenveLor.enuPlotType
        Get
            Const sProcName As String = "PlotType"
            Dim sNativeStackTrace As String = String.Empty

            Try

                ' Reports no plot type of its own; drawing happens in Plot through _PlotMultiple.
                Return enuPlotType.enuPlotTypeNone

                Exit Property
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property
#End Region

#Region "init/dispose"
    ''' <summary>
    ''' The script's file name without its extension becomes the name, short name and description
    ''' under library id 0; for example, "Filters\MyFilter.vb" gives "MyFilter" for all three.
    ''' </summary>
    Public Sub New(ByVal sPath As String)
        Dim sTemp As String

        mnNumObjects += 1
        ' For example, the third instance created in the process gets the key "CVBAFilter_3".
        msCompileKey = "CVBAFilter_" & mnNumObjects.ToString
        msPath = sPath
        sTemp = IO.Path.GetFileNameWithoutExtension(sPath)
        InitializeDescription(0, sTemp, sTemp, sTemp)
        ' Registration comes before the first GetDelegate so that later recompiles reach
        ' UpdateDelegate.
        goIDE.AddCompileNotification(Me)
        GetDelegate()
    End Sub

    Public Overrides Sub Dispose()
        Const sProcName As String = "Dispose"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Unregisters before the base dispose so the IDE no longer calls UpdateDelegate on
            ' this object; the key is then cleared.
            goIDE.RemoveCompileNotification(Me)
            msCompileKey = ""

            MyBase.Dispose()

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub
#End Region

#Region "ICompileNotification"
    Private Sub ICompileNotification_UpdateDelegate(ByVal nCompileType As ZenveLor.enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
        Select Case nCompileType
            ' Alert and DSS signal-rank compiles leave the current delegates in place; every other
            ' compile kind rebinds them and reruns init.
            Case enuVBACompileProject.enuCompileAlerts, enuVBACompileProject.enuCompileDSSSignalRanks
            Case Else
                GetDelegate()
        End Select
    End Sub
    Private Function ICompileNotification_Key() As String Implements ICompileNotification.Key
        ' The per-instance key built in the constructor, or "" once disposed.
        Return msCompileKey
    End Function
    Private Function ICompileNotification_StackTrace() As String Implements ICompileNotification.StackTrace
        If Not (moStackTrace Is Nothing) Then
            Return moStackTrace.ToString
        Else
            Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
        End If
    End Function
#End Region

#Region "Friend Subs/Functions"
    ''' <summary>
    ''' Supplies the declaration text for a filter script; for example, sFileName "MyFilter" gives
    ''' "Public Function MyFilter(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As
    ''' Boolean()". bProcIsFunction is True because the procedure returns a Boolean array.
    ''' </summary>
    Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, ByRef sParamID As String, ByRef bProcIsFunction As Boolean, ByRef sPlotFlag As String)
        sDelegateDeclaration = msPROCPLOT.Replace("_BooleanFunction", sFileName)
        sParamID = msPARAMID
        sPlotFlag = msPLOTFLAG
        bProcIsFunction = True
    End Sub
#End Region

#Region "Private Subs/Functions"
    Private Sub GetDelegate()
        Dim sFunction As String

        ' The function name comes from the file name, and its module name is that name prefixed
        ' with "_mod".
        sFunction = IO.Path.GetFileNameWithoutExtension(msPath)

        ' Both delegates are looked up under the same module and function name but with different
        ' signatures; a lookup that yields Nothing makes the data and plot methods return early.
        mdelBooleanFunction = CType(goIDE.GetDelegate("_mod" & sFunction, sFunction, GetType(DelegateBooleanFunction), matParamType, moReturnType), DelegateBooleanFunction)
        mdelInit = CType(goIDE.GetDelegate("_mod" & sFunction, sFunction, GetType(DelegateInit), matInitType, matInitReturnType), DelegateInit)

        ' Parameters and lines are reset before init runs, so declarations from an earlier compile
        ' do not carry over into the new one.
        If Not (mdelInit Is Nothing) Then
            Call ResetParameters()
            Call ResetLines()
            mdelInit.Invoke(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the function ran without error and returned a non-empty array, which
    ''' is then in abData; anLongScore and anShortScore are not passed on to the script.
    ''' </summary>
    Public Function GetBooleanDataWithParameters(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afParams() As Single, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef abData() As Boolean) As Boolean
        Const sProcName As String = "GetBooleanData"
        Dim sNativeStackTrace As String = String.Empty

        Try

            'Input Validation
            If mdelBooleanFunction Is Nothing Then Return False
            ' oDP is also needed below to report runtime errors against its Symbol.
            If oDP Is Nothing Then Return False

            'Push nSession, DataPosition and oPlot onto the Stack
            '   This needs to done before updating the parameters (if any)
            '   because the update could potentially be dependent on
            '   oPlot and/or the bar being plotted
            Call _PushObjects(enumVBAScriptType.enuFilter, oDP, nStartRec, nEndRec, Nothing, Nothing, enuSignals.enuSignalsNone, -1, -1, 0.0!, Nothing, Nothing)
            ' The inner Try reports script runtime errors to the IDE with the symbol and file
            ' name, apart from the outer native-exception filter.
            Try
                abData = mdelBooleanFunction.Invoke(afParams, False)
                'parameters values must be assigned after calling functions delegate
                'otherwise any changes to parameters or param display settings inside
                'execution will not be reflected in that bar's parameter values
                If Not afParams Is Nothing Then
                    ' Keeps a separate copy of the values used; for example, afParams {10, 2.5}
                    ' produces a new two-element mafParamValue with the same values, which
                    ' GetBooleanData and Plot then use. A Nothing array keeps the previous values.
                    ReDim mafParamValue(afParams.Length - 1)
                    Array.Copy(afParams, mafParamValue, afParams.Length)
                End If
            Catch ex As Exception
                ' Returns False here, but the Finally block still pops the pushed context.
                goIDE.AddRuntimeError(oDP.Symbol, IO.Path.GetFileName(msPath), ex)
                Return False
            Finally
                '   Pop the session and DataPosition off the Stack
                Call _PopObjects()
            End Try

            ' An empty result counts as failure, the same as Nothing.
            If Not abData Is Nothing AndAlso abData.Length > 0 Then
                Return True
            Else
                Return False
            End If

            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    Public Overrides Function GetBooleanData(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oIndicators As CIndicatorLibBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef abData() As Boolean) As Boolean
        Const sProcName As String = "GetBooleanData"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Uses the parameter values kept from the last run; oIndicators is not used.
            Return GetBooleanDataWithParameters(oDP, nStartRec, nEndRec, mafParamValue, anLongScore, anShortScore, abData)

            Exit Function
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        Const sProcName As String = "Plot"
        Dim sNativeStackTrace As String = String.Empty

        Try

            'Input Validation
            If mdelBooleanFunction Is Nothing Then Exit Sub
            If oDP Is Nothing Then Exit Sub

            ' This push passes oPlot and Me, but no record range, so the script can draw through
            ' this object.
            Call _PushObjects(enumVBAScriptType.enuFilter, oDP, oPlot, Nothing, enuSignals.enuSignalsNone, -1, -1, 0.0!, Me, Nothing, Nothing)
            Try
                ' With the plot flag True, the returned array is not used here; the drawing comes
                ' from _PlotMultiple.
                Dim abData() As Boolean = mdelBooleanFunction.Invoke(mafParamValue, True)
                Call _PlotMultiple()
                Exit Sub
            Catch ex As Exception
                ' Script errors during plotting are reported to the IDE, and the method exits
                ' without plotting; the Finally block still pops the context.
                goIDE.AddRuntimeError(oDP.Symbol, IO.Path.GetFileName(msPath), ex)
                Exit Sub
            Finally
                '   Pop the session and DataPosition off the Stack
                Call _PopObjects()
            End Try

            Exit Sub
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

#End Region
End Class
