' Wraps a script-compiled float function so the host can treat it like any other float function
' object. GetDelegate uses the script file's name to fetch the compiled function and an optional
' init routine from goIDE. The init routine receives this object as an IVBAPlottable and calls
' back into the Param, Description, ShortName and SetNumParameters members to register its
' settings. GetFloatData then runs the function with the stored parameter values, wrapped between
' _PushObjects and _PopObjects. Delegates are fetched again on every compile notification except
' color-chart and setup compiles, and Dispose unregisters the notification and drops both
' delegates.
Imports VTLanguage110
Imports ZenveLor
Imports VTIndicators110

Imports System.IO
Imports System.Runtime.InteropServices


''' <summary>
''' Holds no script code itself; it only keeps delegates into the compiled script, so nothing it
''' offers works until GetDelegate has found them.
''' </summary>
Public NotInheritable Class CVBAFuncFloat
    Inherits CFloatFunctionBase
    Implements ICompileNotification
    Implements VTLanguage110.IVBAPlottable


    ''' <summary>
    ''' This signature must match the text in msPROCPLOT: a Single array of parameter values plus
    ''' the plot flag, returning a Single array. The lookup in GetDelegate asks for this exact
    ''' delegate type, so changing either one alone breaks the binding.
    ''' </summary>
    Private Delegate Function DelegateFloatFunction(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()
    'DECLARE Function to initialize the class
    Private Delegate Sub DelegateInit(ByVal oPlottable As VTLanguage110.IVBAPlottable)

    ''' <summary>
    ''' Shared because every instance expects the same return type. GetDelegate passes it as the
    ''' required return type, and GetProcInfo hands it to callers that generate the script's
    ''' declaration.
    ''' </summary>
    Private Shared ReadOnly moReturnType As Type = GetType(Single())

    Private ReadOnly matInitType() As Type
    Private ReadOnly matInitReturnType As Type
    Private ReadOnly matParamType() As Type

    ' NOTE: Even with paramList argument, don't use XType
    Private Const msPARAMID As String = "ByVal afParam() As Single"
    Private Const msPLOTFLAG As String = ", ByVal _bPlotFlag As Boolean"
    ''' <summary>
    ''' Builds the template declaration "Public Function _FloatFunction(ByVal afParam() As Single,
    ''' ByVal _bPlotFlag As Boolean) As Single()". GetProcInfo swaps the placeholder name for the
    ''' script's file name.
    ''' </summary>
    Private Const msPROCPLOT As String = _
     "Public Function _FloatFunction(" & msPARAMID & msPLOTFLAG & ") As Single()"
    'DIM
    Private mdelInit As DelegateInit
    ''' <summary>
    ''' Script file path. Its name without extension gives both the function name and the module
    ''' name used by the delegate lookup.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Nothing means the function is not currently bound. Compiled and GetFloatData both test this,
    ''' and Dispose resets it.
    ''' </summary>
    Private mdelFloatFunction As DelegateFloatFunction

    Private Shared mnNumObjects As Integer

    Private msCompileKey As String
    Private moStackTrace As StackTrace


    'DIM's above this point, PROPERTIES below
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Indicates whether the function delegate has been retrieved
    ''' from the compiled project
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Compiled() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Compiled"
            Dim sNativeInfo As String = String.Empty
            Try
                ' The property reports only whether the function delegate is set; the init
                ' delegate plays no part. If a native exception is filtered and logged, the Get
                ' falls through and returns False, the Boolean default.
                Return Not (mdelFloatFunction Is Nothing)
            Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gives code generators the text that a script must declare. For sFileName "MyAvg" the
    ''' declaration becomes "Public Function MyAvg(ByVal afParam() As Single, ByVal _bPlotFlag As
    ''' Boolean) As Single()". The parameter text, plot flag text and return type are returned
    ''' separately so callers can assemble other forms.
    ''' </summary>
    Friend Shared Sub GetProcInfo( _
        ByVal sFileName As String, _
        ByRef sDelegateDeclaration As String, _
        ByRef sParamID As String, _
        ByRef oReturnType As Type, _
        ByRef sPlotFlag As String)

        '   **WARNING**
        ' we must never use XType here because then we will move our objects out
        ' of the correct namespace/assembly
        sDelegateDeclaration = msPROCPLOT.Replace("_FloatFunction", sFileName)
        ' The parameter and plot flag fragments are returned unchanged, so any generated code uses
        ' exactly the names the delegate type expects.
        sParamID = msPARAMID
        sPlotFlag = msPLOTFLAG
        oReturnType = moReturnType
    End Sub

    ''' <summary>
    ''' Binds both delegates from the compiled library by name. For msPath "Scripts\MyAvg.vb",
    ''' funcScript is "MyAvg" and both lookups go to module "_modMyAvg", member "MyAvg", told apart
    ''' only by delegate type and signature. Each recompile calls this again, replacing the previous
    ''' delegates.
    ''' </summary>
    Private Sub GetDelegate()
        'DESCRIPTION: Get function delegate
        '
        ' REMARKS:    Uses delegates to get access our function inside the compiled library
        '----------------------------------------------------------------
        Dim funcScript As String = Path.GetFileNameWithoutExtension(msPath)

        '   get our function delegate
        mdelFloatFunction = CType(goIDE.GetDelegate("_mod" & funcScript, funcScript, _
            GetType(DelegateFloatFunction), Me.matParamType, moReturnType), DelegateFloatFunction)

        '   get our init delegate
        mdelInit = CType(goIDE.GetDelegate("_mod" & funcScript, funcScript, _
            GetType(DelegateInit), Me.matInitType, Me.matInitReturnType), DelegateInit)

        ' if we have an initialization procedure, call it
        If Not (mdelInit Is Nothing) Then
            ' The parameters and lines are reset before the init code runs, so the script's Param
            ' and related calls apply after the reset rather than being wiped by it. When no init
            ' delegate is found, nothing is reset and earlier settings stay.
            Me.ResetParameters()
            Me.ResetLines()
            ' call any initialization code
            mdelInit.Invoke(Me)
        End If

    End Sub

    ''' <summary>
    ''' Runs the compiled script once for the given symbol data. It returns False without calling
    ''' anything when the function is unbound or oDP is Nothing. It also returns False when the
    ''' script throws, after reporting the error, and when the script returns Nothing or an empty
    ''' array. A logged native exception falls through to the Boolean default, False.
    ''' </summary>
    Public Overrides Function GetFloatData( _
          ByVal oDP As CNSDPBase, _
          ByVal oIndicators As CIndicatorLibBase, _
          ByRef afData() As Single) As Boolean
        '----------------------------------------------------------------
        'DESCRIPTION: Calls the scripted function
        '
        ' PARAMETERS:   oDP - data for the symbol
        '               oIndicators - indicator library
        '               afData - VBA function results
        '
        '               Returns: TRUE - call succeeded (afData() is valid)
        '                        FALSE - call failed   (afData() is NOT valid)
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.GetData"
        Dim sNativeInfo As String = String.Empty

        Try

            '   **REMARK**
            ' It is possible for plugins to be compiled/recompiled/deleted at any time
            If mdelFloatFunction Is Nothing Then
                ' A recompile or delete can clear the delegate between calls, so an unbound
                ' function is treated as a failed call, not an error.
                Return False
            End If

            '   **REMARK**
            ' It is possible not to connected to system when during symbol delete
            If oDP Is Nothing Then
                ' oDP is needed both for _PushObjects and for the symbol in the runtime error
                ' report, so the call stops here when it is missing.
                Return False
            End If

            'Start safecall
            _PushObjects(enumVBAScriptType.enuIndicator, _
                                oDP, Nothing, Nothing, enuSignals.enuSignalsNone, _
                                -1, -1, 0.0!, Nothing, Nothing)

            ' The push comes before this Try, and the pop sits in its Finally. Every push is
            ' matched by exactly one pop, whether the script returns normally or throws.
            Try

                'CALL FUNCTION
                afData = CType( _
                            mdelFloatFunction.Invoke(CType(Me.mafParamValue, Single()), False), _
                            Single())

            Catch exThis As Exception
                ' Script exceptions are reported to the IDE against the symbol and the script's
                ' file name, not logged as internal errors. The Finally pop still runs after this
                ' Return.
                goIDE.AddRuntimeError(oDP.Symbol, Path.GetFileName(msPath), exThis)
                Return False
            Finally
                'Ending safecall
                _PopObjects()
            End Try

            'Check for data
            Return (Not (afData Is Nothing) AndAlso (afData.Length > 0))

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' The script's init code calls this through IVBAPlottable to declare how many parameters it
    ''' takes. The count is stored directly on the base class.
    ''' </summary>
    Public Sub SetNumParameters(ByVal nNumParameters As Integer) Implements IVBAPlottable.SetNumParameters
        'DESCRIPTION: Set the number of parameters
        '----------------------------------------------------------------
        Dim sNativeInfo As String = String.Empty

        Try
            MyBase.NumParameters = nNumParameters

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String) Implements IVBAPlottable.InitLineNames
        Dim sNativeInfo As String = String.Empty

        Try

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the description changes. The library ID, name and short name are read back from the
    ''' base and passed through, so earlier settings are kept.
    ''' </summary>
    Public Sub Description(ByVal sDescription As String) Implements IVBAPlottable.Description
        'DESCRIPTION: Set the function description
        '----------------------------------------------------------------
        Dim sNativeInfo As String = String.Empty

        Try
            MyBase.InitializeDescription(MyBase.LibraryID, MyBase.Name, MyBase.ShortName, sDescription)

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors Description. The current description is read back and passed through so that only
    ''' the short name is replaced.
    ''' </summary>
    Public Sub ShortName(ByVal sShortName As String) Implements IVBAPlottable.ShortName
        'DESCRIPTION: Set the function short name
        '----------------------------------------------------------------
        Dim sNativeInfo As String = String.Empty

        Try
            MyBase.InitializeDescription(MyBase.LibraryID, MyBase.Name, sShortName, MyBase.Description)

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#Region "IVBAPlottable"

    ''' <summary>
    ''' The Double overload narrows dblFixed to Single and forwards it, so the parameter is recorded
    ''' as a float. Values not exactly representable in Single are rounded; 14.0 stays exact, but
    ''' 0.1 becomes the nearest Single value.
    ''' </summary>
    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double) Implements IVBAPlottable.Param
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Dim sNativeInfo As String = String.Empty

        Try
            ' The parameter type recorded depends only on which overload is chosen. Integer
            ' overloads record enuParamType.enuParamTypeInteger, while the Single and Double overloads record
            ' a different type. Changing a script argument from 14 to 14.0 therefore changes the
            ' recorded type.
            Me.IVBAPlottable_Param(nParamID, sName, CSng(dblFixed))

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The Single overload records the parameter as enuParamTypeFloat with fFixed as its fixed
    ''' value. The Double overloads and the interface forwarder with a Single argument all end up
    ''' here.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single)
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Init"
        Dim sNativeInfo As String = String.Empty

        Try
            Me.InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The explicit interface implementation only forwards, so calls through the interface and
    ''' direct public calls take the same path.
    ''' </summary>
    Private Sub VTLanguage110_IVBAPlottable_Param( _
                    ByVal nParamID As Integer, _
                    ByVal sName As String, _
                    ByVal fFixed As Single) Implements VTLanguage110.IVBAPlottable.Param

        Me.IVBAPlottable_Param(nParamID, sName, fFixed)

    End Sub

    ''' <summary>
    ''' The Integer overload records enuParamTypeInteger but still stores the value as Single.
    ''' Integers beyond 2^24 lose precision: 16777217 is stored as 16777216.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer)
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Init"
        Dim sNativeInfo As String = String.Empty

        Try
            Me.InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub VTLanguage110_IVBAPlottable_Param( _
                ByVal nParamID As Integer, _
                ByVal sName As String, _
                ByVal nFixed As Integer) Implements VTLanguage110.IVBAPlottable.Param

        ' Forwarding with an Integer argument picks the Integer overload, so the integer parameter
        ' type survives calls made through the interface.
        Me.IVBAPlottable_Param(nParamID, sName, nFixed)

    End Sub

    ''' <summary>
    ''' Adds display limits to the fixed value. All three Doubles are narrowed to Single before
    ''' being forwarded to the float overload.
    ''' </summary>
    Public Sub Param(ByVal nParamID As Integer, _
                     ByVal sName As String, _
                     ByVal dblFixed As Double, _
                     ByVal dblDisplayMin As Double, _
                     ByVal dblDisplayMax As Double) Implements IVBAPlottable.Param
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Dim sNativeInfo As String = String.Empty

        Try
            Me.IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax))

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single)
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Init"
        Dim sNativeInfo As String = String.Empty

        Try
            ' The parameter is registered before its display settings, so nParamID refers to an
            ' entry that already exists when the limits are applied.
            Me.InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            Me.InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub VTLanguage110_IVBAPlottable_Param( _
                    ByVal nParamID As Integer, _
                    ByVal sName As String, _
                    ByVal fFixed As Single, _
                    ByVal fDisplayMin As Single, _
                    ByVal fDisplayMax As Single) Implements VTLanguage110.IVBAPlottable.Param

        ' Forwards to the public five-argument Single overload, so the float type and the display
        ' limits are applied the same way as for a direct call.
        Me.IVBAPlottable_Param(nParamID, sName, fFixed, fDisplayMin, fDisplayMax)

    End Sub

    ''' <summary>
    ''' Integer version of the display overload. The parameter is recorded as integer, and the fixed
    ''' value and both limits are converted to Single.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer)
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Init"
        Dim sNativeInfo As String = String.Empty

        Try
            Me.InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
            Me.InitializeParameterDisplaySettings(nParamID, CSng(nDisplayMin), CSng(nDisplayMax))

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub VTLanguage110_IVBAPlottable_Param( _
                        ByVal nParamID As Integer, _
                        ByVal sName As String, _
                        ByVal nFixed As Integer, _
                        ByVal nDisplayMin As Integer, _
                        ByVal nDisplayMax As Integer) Implements VTLanguage110.IVBAPlottable.Param

        Me.IVBAPlottable_Param(nParamID, sName, nFixed, nDisplayMin, nDisplayMax)

    End Sub

    ''' <summary>
    ''' The full Double overload narrows every numeric argument to Single. bOptimize is passed
    ''' through unchanged to the nine-argument float overload.
    ''' </summary>
    Public Sub Param(ByVal nParamID As Integer, _
                     ByVal sName As String, _
                     ByVal dblFixed As Double, _
                     ByVal dblDisplayMin As Double, _
                     ByVal dblDisplayMax As Double, _
                     ByVal bOptimize As Boolean, _
                     ByVal dblMin As Double, _
                     ByVal dblMax As Double, _
                     ByVal dblIncrement As Double) Implements IVBAPlottable.Param
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Dim sNativeInfo As String = String.Empty

        Try
            Me.IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax), bOptimize, CSng(dblMin), CSng(dblMax), CSng(dblIncrement))

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, _
                                    ByVal sName As String, _
                                    ByVal fFixed As Single, _
                                    ByVal fDisplayMin As Single, _
                                    ByVal fDisplayMax As Single, _
                                    ByVal bOptimize As Boolean, _
                                    ByVal fMin As Single, _
                                    ByVal fMax As Single, _
                                    ByVal fIncrement As Single)
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Init"
        Dim sNativeInfo As String = String.Empty

        Try
            ' Steps run in a set order: register the parameter, then its display range, then its
            ' optimization range and increment. Each later step refers to nParamID set up by the
            ' first.
            Me.InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            Me.InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
            Me.InitializeOptimization(nParamID, fMin, fMax, fIncrement, bOptimize)

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub VTLanguage110_IVBAPlottable_Param( _
                                           ByVal nParamID As Integer, _
                                             ByVal sName As String, _
                                             ByVal fFixed As Single, _
                                             ByVal fDisplayMin As Single, _
                                             ByVal fDisplayMax As Single, _
                                             ByVal bOptimize As Boolean, _
                                             ByVal fMin As Single, _
                                             ByVal fMax As Single, _
                                             ByVal fIncrement As Single) Implements VTLanguage110.IVBAPlottable.Param

        ' Forwards the full Single signature, so interface callers get the float type with display
        ' and optimization settings.
        Me.IVBAPlottable_Param(nParamID, sName, fFixed, fDisplayMin, fDisplayMax, bOptimize, fMin, fMax, fIncrement)

    End Sub

    ''' <summary>
    ''' Integer form of the full overload. The type is recorded as integer, and every numeric
    ''' setting, the increment included, is stored as Single.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, _
                                    ByVal sName As String, _
                                    ByVal nFixed As Integer, _
                                    ByVal nDisplayMin As Integer, _
                                    ByVal nDisplayMax As Integer, _
                                    ByVal bOptimize As Boolean, _
                                    ByVal nMin As Integer, _
                                    ByVal nMax As Integer, _
                                    ByVal nIncrement As Integer)
        'DESCRIPTION: Initialize a System Plot setting
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Init"
        Dim sNativeInfo As String = String.Empty

        Try
            Me.InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
            Me.InitializeParameterDisplaySettings(nParamID, CSng(nDisplayMin), CSng(nDisplayMax))
            Me.InitializeOptimization(nParamID, CSng(nMin), CSng(nMax), CSng(nIncrement), bOptimize)

        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub VTLanguage110_IVBAPlottable_Param( _
                            ByVal nParamID As Integer, _
                                           ByVal sName As String, _
                                           ByVal nFixed As Integer, _
                                           ByVal nDisplayMin As Integer, _
                                           ByVal nDisplayMax As Integer, _
                                           ByVal bOptimize As Boolean, _
                                           ByVal nMin As Integer, _
                                           ByVal nMax As Integer, _
                                           ByVal nIncrement As Integer) Implements VTLanguage110.IVBAPlottable.Param

        ' Forwarding with Integer arguments selects the integer overload above, keeping
        ' enuParamTypeInteger for interface callers.
        Me.IVBAPlottable_Param(nParamID, sName, nFixed, nDisplayMin, nDisplayMax, bOptimize, nMin, nMax, nIncrement)

    End Sub

#End Region

#Region "VB Scripted Function { Public Function _FloatFunction(byval afParam() as Single, byval _bPlotFlag as Boolean) as Single()}"

    ''' <summary>
    ''' Tears down the binding so that Compiled and GetFloatData report failure afterwards. The base
    ''' Dispose runs last, after this class's own state is cleared.
    ''' </summary>
    Public Overrides Sub Dispose()
        'DESCRIPTION: 
        '
        ' REMARKS:      Never call Me.Dispose, may cause endless loop.
        '----------------------------------------------------------------
        Const sPROCEDURE_NAME As String = "CVBAFuncFloat.Dispose"
        Dim sNativeInfo As String = String.Empty

        Try
            ' Unregistering comes first, so a compile notification cannot call GetDelegate and
            ' bind new delegates to an object being disposed.
            goIDE.RemoveCompileNotification(Me)
            msCompileKey = ""
            msPath = ""

            ' Dropping the delegates releases the references into the compiled script and makes
            ' every later GetFloatData call return False at its first check.
            mdelFloatFunction = Nothing
            mdelInit = Nothing

            MyBase.Dispose()
        Catch exThis As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Called by goIDE after a project compile. Color-chart and setup compiles are ignored; every
    ''' other project type re-binds both delegates and re-runs any init code.
    ''' </summary>
    Private Sub ICompileNotification_UpdateDelegate(ByVal nCompileType As enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
        Select Case nCompileType
            Case enuVBACompileProject.enuCompileColorCharts, enuVBACompileProject.enuCompileSetups
                Return
            Case Else
                GetDelegate()
        End Select
    End Sub

    ''' <summary>
    ''' Returns the key this object was registered under for compile notifications. After Dispose it
    ''' is the empty string.
    ''' </summary>
    Private Function ICompileNotification_Key() As String Implements ICompileNotification.Key
        Return msCompileKey
    End Function

    ''' <summary>
    ''' Returns the recorded creation stack trace when moStackTrace is set. Otherwise it returns a
    ''' fixed message saying the trace exists only in a debug build with the stack-trace symbol.
    ''' </summary>
    Private Function ICompileNotification_StackTrace() As String Implements ICompileNotification.StackTrace
        If Not (moStackTrace Is Nothing) Then
            Return moStackTrace.ToString
        End If
        Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
    End Function
#End Region

End Class  'CVBAFuncFloat
