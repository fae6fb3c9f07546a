' Wraps a user-written script module as a plotting system, filling in parameters and display lines
' from that module and running it over price data. Compile callbacks reach UpdateDelegate, which,
' for any compile type other than six excluded ones, calls GetDelegate to look up two routines
' named after the script file. The init routine, when found, runs at once and receives this object
' as IVBAPlottable, through which it can call SetNumParameters, InitLineNames, Description,
' ShortName and the Param overloads. CreateSignals and CreatePlot later push a data context onto
' _modMain, invoke the system routine with the plot flag False or True, and pop the context again.
' Compiled reports whether the system routine was found, and Dispose stops further compile
' callbacks.
#Region "Imports"

Imports System.Diagnostics
Imports System.Runtime.InteropServices

Imports VTLanguage110
Imports ZenveLor
Imports VelnoMex
Imports NorraVel

#End Region

''' CVBASystem (Class Module)
''' <summary>VTrader CVBASystem class responsible for handling user defined plotting systems.</summary>
''' <remarks>
''' Each VBA plotting system (EndOfWeek, Momentum, etc...) is called
''' from this class to perform its execution.  This is all done through a vba
''' interface.
''' </remarks>
Public NotInheritable Class CVBASystem
    Inherits CSystemBase
    Implements IVBAPlottable
    Implements ICompileNotification


    ''' <summary>
    ''' Signature for the script's init routine, which is handed this object through IVBAPlottable.
    ''' </summary>
    Private Delegate Sub DelegateInit(ByVal oPlottable As IVBAPlottable)
    ''' <summary>
    ''' Signature for the script's system routine, matching the parameter list in msPROCSYSTEM;
    ''' _bPlotFlag is False from CreateSignals and True from CreatePlot.
    ''' </summary>
    Private Delegate Sub DelegateSystem(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean)


    ''' <summary>
    ''' Expected parameter types for the init and system lookups, passed to goIDE.GetDelegate along
    ''' with the matching return types.
    ''' </summary>
    Private ReadOnly matInitType() As System.Type
    Private ReadOnly matInitReturnType As System.Type
    Private ReadOnly matParamType() As System.Type
    ''' <summary>
    ''' The system routine is a Sub, so its return type is Nothing; GetProcInfo hands out this same
    ''' value.
    ''' </summary>
    Private Shared ReadOnly moReturnType As System.Type = Nothing

    Private Const msPARAMID As String = "ByVal afParam() As Single"
    Private Const msPLOTFLAG As String = ", ByVal _bPlotFlag As Boolean"
    ''' <summary>
    ''' Expands to "Public Sub _System(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean)";
    ''' GetProcInfo swaps "_System" for the file name.
    ''' </summary>
    Private Const msPROCSYSTEM As String = "Public Sub _System(" & msPARAMID & msPLOTFLAG & ")"


    ''' <summary>
    ''' Script file path; GetDelegate derives the module and routine names from it, and runtime
    ''' errors are reported under it.
    ''' </summary>
    Private msPath As String

    ''' <summary>
    ''' Stays Nothing until a compile callback finds the routine; while it is Nothing, CreateSignals
    ''' and CreatePlot do nothing and Compiled is False.
    ''' </summary>
    Private mdelSystem As DelegateSystem
    Private mdelInit As DelegateInit

    Private Shared mnNumObjects As Integer = 0
    ''' <summary>
    ''' Value returned by Key; cleared by Dispose.
    ''' </summary>
    Private msCompileKey As String
    ''' <summary>
    ''' When this is Nothing, StackTrace returns placeholder text instead.
    ''' </summary>
    Private moStackTrace As System.Diagnostics.StackTrace


    Public Overrides Sub Dispose()
        Dim sNativeStack As String = String.Empty

        Try
            ' Unregistering comes before the delegates are cleared, so a later compile callback
            ' cannot run GetDelegate and set them again.
            goIDE.RemoveCompileNotification(Me)
            msCompileKey = ""
            msPath = ""
            mdelSystem = Nothing
            mdelInit = Nothing

            ' The base class is disposed only after this object's own fields are reset.
            MyBase.Dispose()
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            ' The When filter calls FilterNativeException before the stack unwinds, filling
            ' sNativeStack; only exceptions the filter accepts are logged here, and any others
            ' propagate to the caller.
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub


    ''' UpdateDelegate
    ''' <summary>Associate a System routine with a delegate declaration.</summary>
    ''' <remarks>
    ''' For compile types that concern this system, query the module
    ''' for a delegate to a routine called _System.
    ''' </remarks>
    Private Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject) _
        Implements ICompileNotification.UpdateDelegate

        ' Compile types for quick indicators, DSS signal ranks, DSS market filters, trade scopes,
        ' strategies and lists are ignored; for example, enuCompileStrategies leaves both
        ' delegates unchanged.
        Select Case nCompileType
            Case enuVBACompileProject.enuCompileQuickIndicators, _
                 enuVBACompileProject.enuCompileDSSSignalRanks, _
                 enuVBACompileProject.enuCompileDSSMarketFilters, _
                 enuVBACompileProject.enuCompileTradeScopes, _
                 enuVBACompileProject.enuCompileStrategies, _
                 enuVBACompileProject.enuCompileLists
            Case Else
                ' Any other compile type refreshes both delegates, so a recompiled script takes
                ' effect without creating a new object.
                GetDelegate()
        End Select
    End Sub

    ''' Key
    Private Function Key() As String Implements ICompileNotification.Key
        ' Empty after Dispose.
        Key = msCompileKey
    End Function

    ''' StackTrace
    ''' <summary>Function overridden by objects that create callback.</summary>
    ''' <remarks>
    ''' Function declared in ICompileNotification interface and implemented 
    ''' by objects wishing to receive callback.
    ''' </remarks>
    Private Function StackTrace() As String Implements ICompileNotification.StackTrace

        If (moStackTrace IsNot Nothing) Then
            Return moStackTrace.ToString
        Else
            ' Placeholder text used when no stack trace was captured for this object.
            Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
        End If
    End Function


    ''' GetProcInfo
    ''' <summary>Supply _System routine information.</summary>
    ''' <remarks>Called by the vba interface to obtain the procedure information and form.</remarks>
    Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, _
                                  ByRef sParamID As String, ByRef oReturnType As System.Type, ByRef sPlotFlag As String)

        ' For a file name of "Momentum", this yields "Public Sub Momentum(ByVal afParam() As
        ' Single, ByVal _bPlotFlag As Boolean)".
        sDelegateDeclaration = msPROCSYSTEM.Replace("_System", sFileName)
        sParamID = msPARAMID
        sPlotFlag = msPLOTFLAG
        oReturnType = moReturnType
    End Sub

    ''' GetDelegate
    ''' <summary>Query module for _System and _Init routines and assign to delegate.</summary>
    Private Sub GetDelegate()
        Dim sName As String

        ' A path ending in "Momentum.vb" gives "Momentum", so the lookups target module
        ' "_modMomentum" and routine "Momentum".
        sName = IO.Path.GetFileNameWithoutExtension(msPath)
        ' Both lookups use the same module and routine name and differ only in delegate type,
        ' parameter types and return type.
        mdelSystem = goIDE.GetDelegate("_mod" & sName, sName, GetType(DelegateSystem), matParamType, moReturnType)
        mdelInit = goIDE.GetDelegate("_mod" & sName, sName, GetType(DelegateInit), matInitType, matInitReturnType)

        If (mdelInit IsNot Nothing) Then
            ' The init routine runs during the compile callback; an exception it throws is not
            ' caught here and reaches the caller of UpdateDelegate.
            mdelInit.Invoke(Me)

            ' If init declared no parameters, InitializeParameters is still called, with a count
            ' of 0 and empty arrays.
            If (NumParameters = 0) Then
                InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
            End If
        Else
            ' With no init routine found, the same zero-parameter initialization runs, so both
            ' branches end with a parameter set.
            If (NumParameters = 0) Then
                InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
            End If

        End If
    End Sub

    ''' SetNumParameters
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub SetNumParameters(ByVal nNumParameters As Integer) Implements IVBAPlottable.SetNumParameters
        Dim sNativeStack As String = String.Empty

        Try
            ' The count comes straight from the script's init routine and is not checked here.
            NumParameters = nNumParameters
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' InitLineNames
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String) Implements IVBAPlottable.InitLineNames
        Dim sNativeStack As String = String.Empty

        Try
            ' A ParamArray receives Nothing only when the caller passes Nothing explicitly;
            ' calling with no names gives an empty array, which continues on.
            If (asLineNames Is Nothing) Then Return

            ' Custom colours, styles and widths are applied only when the line count equals the
            ' number of stored colours; for example, three stored colours and nNumLines = 3 take
            ' this branch, while nNumLines = 2 falls to the two-argument overload.
            If (nNumLines = ArrLineColor.Length) Then
                Dim a_eColor(ArrLineColor.Length - 1) As System.Drawing.Color
                Dim i As Integer

                For i = 0 To (ArrLineColor.Length - 1)
                    ' ColorTranslator.FromWin32 reads each stored value as a Win32 COLORREF
                    ' integer (0x00BBGGRR).
                    a_eColor(i) = System.Drawing.ColorTranslator.FromWin32(ArrLineColor(i))
                Next i

                InitializeDisplaySettings(nNumLines, asLineNames, a_eColor, ArrLineStyle, ArrLineWidth, Nothing)
            Else
                InitializeDisplaySettings(nNumLines, asLineNames)
            End If


        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    ''' Description
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub Description(ByVal sDescription As String) Implements IVBAPlottable.Description
        Dim sNativeStack As String = String.Empty

        Try
            ' Only the description changes; the current ShortName from the base class is passed
            ' back in unchanged.
            InitializeDescription(LibraryID, Name, MyBase.ShortName, sDescription)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' ShortName
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub ShortName(ByVal sShortName As String) Implements IVBAPlottable.ShortName
        Dim sNativeStack As String = String.Empty

        Try
            ' The mirror of Description: the short name is replaced and the base Description is
            ' kept.
            InitializeDescription(LibraryID, Name, sShortName, MyBase.Description)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' Param
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double) Implements IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            ' Narrows the Double to Single with CSng and forwards to the Single overload, so 0.1
            ' becomes the nearest Single value.
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed))
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single) _
        Implements VTLanguage110.IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            ' A parameter that is already initialized for this ID and name keeps its existing
            ' value, so running init again does not reset it.
            If (IsParameterInitialized(nParamID, sName, Me) = True) Then Return
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer) _
        Implements VTLanguage110.IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            If (IsParameterInitialized(nParamID, sName, Me) = True) Then Return
            ' Integer parameters are stored as Single but typed enuParamTypeInteger; for example,
            ' 14 is held as 14.0.
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    ''' Param
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double) Implements IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            ' Every Double argument is narrowed with CSng before forwarding.
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax))
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single) _
        Implements VTLanguage110.IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            ' The fixed value is set only the first time this ID and name are seen.
            Dim bNotInitialized As Boolean = (IsParameterInitialized(nParamID, sName, Me) = False)

            If (bNotInitialized = True) Then
                InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            End If
            ' Display limits are applied on every call, even when the parameter already existed.
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer) _
        Implements VTLanguage110.IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            Dim bNotInitialized As Boolean = (IsParameterInitialized(nParamID, sName, Me) = False)

            If (bNotInitialized = True) Then
                InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
            End If
            ' Integer display limits are converted to Single, for example 1 and 100 become 1.0 and
            ' 100.0.
            InitializeParameterDisplaySettings(nParamID, CSng(nDisplayMin), CSng(nDisplayMax))
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    ''' Param
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, _
                     ByVal bOptimize As Boolean, ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblIncrement As Double) Implements IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            ' The optimize flag passes through as is; all numeric arguments are narrowed to
            ' Single.
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax), bOptimize, _
                  CSng(dblMin), CSng(dblMax), CSng(dblIncrement))
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, _
                     ByVal bOptimize As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single) _
        Implements VTLanguage110.IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            Dim bNotInitialized As Boolean = (IsParameterInitialized(nParamID, sName, Me) = False)

            If (bNotInitialized = True) Then
                InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            End If
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
            ' The optimization range and flag are also reapplied on every call, unlike the fixed
            ' value.
            InitializeOptimization(nParamID, fMin, fMax, fIncrement, bOptimize)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    ''' Param
    ''' <summary>Symbol property for _System function.</summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer, _
                     ByVal bOptimize As Boolean, ByVal nMin As Integer, ByVal nMax As Integer, ByVal nIncrement As Integer) _
        Implements VTLanguage110.IVBAPlottable.Param

        Dim sNativeStack As String = String.Empty

        Try
            Dim bNotInitialized As Boolean = (IsParameterInitialized(nParamID, sName, Me) = False)

            If (bNotInitialized = True) Then
                InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
            End If
            InitializeParameterDisplaySettings(nParamID, CSng(nDisplayMin), CSng(nDisplayMax))
            ' Integer range and step are converted to Single; for example, min 5, max 50, step 5
            ' become 5.0, 50.0, 5.0.
            InitializeOptimization(nParamID, CSng(nMin), CSng(nMax), CSng(nIncrement), bOptimize)
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' CreateSignals
    ''' <summary>Run the system code to create signals.</summary>
    ''' <remarks>Invoke delegate for the System method.</remarks>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeStack As String = String.Empty

        Try
            ' With no compiled routine or no data there is nothing to run, and no context is
            ' pushed.
            If (mdelSystem Is Nothing) Then Return
            If (oDP Is Nothing) Then Return
            ' The pushed context covers only nStartRec through nEndRec and carries no plot object,
            ' as signals need no plot.
            _modMain._PushObjects(enumVBAScriptType.enuSystem, oDP, Nothing, oSignals, Nothing, nStartRec, nEndRec, 0, Me, Nothing, Nothing)

            Try
                ' mafParamValue is passed as afParam, and False tells the script that it is
                ' producing signals rather than a plot.
                mdelSystem.Invoke(mafParamValue, False)
            Catch e As Exception
                ' Script exceptions are recorded as runtime errors against the symbol and the file
                ' name with extension, and are not rethrown.
                goIDE.AddRuntimeError(oDP.Symbol, IO.Path.GetFileName(msPath), e)
            Finally
                ' The pop runs whether the script returned or threw, so each push is matched by
                ' one pop.
                _modMain._PopObjects()
            End Try

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' CreatePlot
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeStack As String = String.Empty

        Try
            If (mdelSystem Is Nothing) Then Return
            If (oDP Is Nothing) Then Return
            ' The plot run covers every record from 0 to NumRec - 1; for example, 500 records span
            ' 0..499.
            _modMain._PushObjects(enumVBAScriptType.enuSystem, oDP, oPlot, oSignals, Nothing, 0, oDP.NumRec - 1, 0, Me, Nothing, Nothing)

            Try
                mdelSystem.Invoke(mafParamValue, True)
            Catch e As Exception
                ' Here the error is reported under the file name without extension.
                goIDE.AddRuntimeError(oDP.Symbol, IO.Path.GetFileNameWithoutExtension(msPath), e)
                ' After a failed run the context is popped and the method returns, so
                ' _PlotMultiple is skipped.
                _modMain._PopObjects()
                Return
            End Try

            Try
                ' _PlotMultiple needs to be called before PopObjects.
                _modPlot._PlotMultiple()
            Finally
                ' This pop follows _PlotMultiple and runs even if it throws.
                _modMain._PopObjects()
            End Try

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' ValidParameters
    ''' <summary>Function is not relevant for VBASystems</summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' Always True, so no parameter values are rejected for these systems.
            Return True
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' Compiled
    ''' <summary>Property specifying whether VBA system is compiled or not.</summary>
    Public Overrides ReadOnly Property Compiled() As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try
                ' Depends only on the system routine; a missing init routine does not affect this
                ' result.
                Return Not (mdelSystem Is Nothing)
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property


End Class
