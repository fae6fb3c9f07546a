' Wraps a user-compiled VBA indicator procedure so the host can plot it and use it as an entry
' filter. When the IDE reports a compile, GetDelegate binds two delegates by the script's file
' name. The first is an init routine that receives this object as IVBAPlottable and calls back
' into it to set parameters, descriptions and line names. The second is the indicator function,
' which returns a Single array. Plot and GetEntryFilterData both push the script context with
' _PushObjects, invoke the indicator with the current parameter values, and pop the context again,
' reporting script exceptions to the IDE instead of propagating them. Compiled is True only while
' the indicator delegate is bound, so nothing is run before a compile has produced it.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTLanguage110
Imports NorraVel
Imports VTVBA110.modVBA

Public NotInheritable Class CVBAIndicator
  Inherits CIndicatorBase
  Implements ICompileNotification, IVBAPlottable

  ''' <summary>
  ''' Argument signature used to bind the init procedure: a single IVBAPlottable, matching
  ''' DelegateInit.
  ''' </summary>
  Private ReadOnly matInitType() As Type = {GetType(IVBAPlottable)}
  ''' <summary>
  ''' A Nothing return type asks GetDelegate for a Sub, matching DelegateInit.
  ''' </summary>
  Private ReadOnly matInitReturnType As Type = Nothing

  ''' <summary>
  ''' Argument types used to bind the indicator procedure. Their order (values array, then plot
  ''' flag) must match DelegateIndicator and msPROCPLOT, or binding gets the wrong signature.
  ''' </summary>
  Private ReadOnly matParamType() As Type = {GetType(Single()), GetType(Boolean)}
  Private Const msPARAMID As String = "ByVal afParam() As Single"
  Private Const msPLOTFLAG As String = ", ByVal _bPlotFlag As Boolean"
  ''' <summary>
  ''' Declaration template handed out by GetProcInfo. For file name "RSI2" it becomes "Public
  ''' Function RSI2(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()", because
  ''' only the function name contains "_Indicator".
  ''' </summary>
  Private Const msPROCPLOT As String = "Public Function _Indicator(" & msPARAMID & msPLOTFLAG & ") As Single()"
  Private Shared ReadOnly moReturnType As Type = GetType(Single())

  ''' <summary>
  ''' Must stay in step with matParamType and moReturnType, since GetDelegate is asked for this
  ''' delegate type with those types.
  ''' </summary>
  Private Delegate Function DelegateIndicator(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean) As Single()
  Private Delegate Sub DelegateInit(ByVal oPlottable As IVBAPlottable)

  ''' <summary>
  ''' Path of the script file. Its name without extension picks both the module "_mod" &amp; name
  ''' and the procedure name when binding.
  ''' </summary>
  Private msPath As String
  'Each of the following procedure delegates is bound to the corresponding procedure when compilation is finished successfully.
  Private mdelIndicator As DelegateIndicator
  Private mdelInit As DelegateInit

  Private Shared mnNumObjects As Integer

  ''' <summary>
  ''' Value returned by Key to identify this object to the compile notifier.
  ''' </summary>
  Private msCompileKey As String
  ''' <summary>
  ''' When Nothing, StackTrace returns a placeholder message instead.
  ''' </summary>
  Private moStackTrace As System.Diagnostics.StackTrace

  ''' <summary>
  ''' Unregisters from the IDE first so no later UpdateDelegate can rebind delegates on a disposed
  ''' object. It then clears the key, path and both delegates, which makes Compiled False, and
  ''' disposes the base. An exception is caught and logged only when FilterNativeException accepts
  ''' it; any other exception propagates.
  ''' </summary>
  Public Overrides Sub Dispose()
    Dim sNativeStack As String = String.Empty
    Try
      goIDE.RemoveCompileNotification(Me)
      msCompileKey = ""
      msPath = ""
      mdelIndicator = Nothing
      mdelInit = Nothing
      MyBase.Dispose()
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  ''' <summary>
  ''' Updates the delegate once compilation is complete.  Called from CVBAIDE.
  ''' </summary>
  Private Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
    ' Compiles of lists, dynamic trends, signal ranks, trade scopes, alerts and color charts leave
    ' the delegates untouched. Every other compile type rebinds both delegates to whatever the IDE
    ' now returns.
    Select Case nCompileType
      Case enuVBACompileProject.enuCompileLists, enuVBACompileProject.enuCompileDynamicTrends, enuVBACompileProject.enuCompileDSSSignalRanks, _
           enuVBACompileProject.enuCompileTradeScopes, enuVBACompileProject.enuCompileAlerts, enuVBACompileProject.enuCompileColorCharts
      Case Else
        GetDelegate()
    End Select
  End Sub

  ''' <summary>
  ''' Returns the key.  Usually the same as the file name.
  ''' </summary>
  Private Function Key() As String Implements ICompileNotification.Key
    Return msCompileKey
  End Function

  ''' <summary>
  ''' Returns the native Visual Basic stack trace.
  ''' </summary>
  Private Function StackTrace() As String Implements ICompileNotification.StackTrace
    ' The trace object is set elsewhere; without it the caller still gets a readable string.
    If moStackTrace IsNot Nothing Then Return moStackTrace.ToString
    Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
  End Function

  ''' <summary>
  ''' Returns string containing the Delegate declaration.
  ''' </summary>
  Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, ByRef sParamID As String, ByRef oReturnType As Type, ByRef sPlotFlag As String)
    ' Only the procedure name is customised; the parameter texts and return type are shared by
    ' every indicator script so they match the delegate types bound later.
    sDelegateDeclaration = msPROCPLOT.Replace("_Indicator", sFileName)
    sParamID = msPARAMID
    sPlotFlag = msPLOTFLAG
    oReturnType = moReturnType
  End Sub

  'Bind the delegate to the procedure on a successful compile.
  Private Sub GetDelegate()
    ' For a path ending in "RSI2.vb" this gives "RSI2", so GetDelegate looks in module "_modRSI2"
    ' for a procedure named "RSI2".
    Dim sClass As String = IO.Path.GetFileNameWithoutExtension(msPath)
    mdelIndicator = goIDE.GetDelegate("_mod" & sClass, sClass, GetType(DelegateIndicator), matParamType, moReturnType)
    ' The init procedure is bound separately from the indicator; a script without a matching one
    ' leaves mdelInit as Nothing and the call below is skipped.
    mdelInit = goIDE.GetDelegate("_mod" & sClass, sClass, GetType(DelegateInit), matInitType, matInitReturnType)
    If mdelInit IsNot Nothing Then
      ' Passing Me lets the script's init call SetNumParameters, Param, Description, ShortName and
      ' InitLineNames back on this object while binding is still in progress.
      mdelInit.Invoke(Me)
    End If
  End Sub

  Public Sub SetNumParameters(ByVal nNumParameters As Integer) Implements IVBAPlottable.SetNumParameters
    Dim sNativeStack As String = String.Empty
    Try
      Me.NumParameters = nNumParameters
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub Description(ByVal sDescription As String) Implements IVBAPlottable.Description
    Dim sNativeStack As String = String.Empty
    Try
      ' Keeps the current short name from the base class and replaces only the description;
      ' ShortName below does the reverse, so either can be called in any order.
      InitializeDescription(LibraryID, Name, MyBase.ShortName, sDescription)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub ShortName(ByVal sShortName As String) Implements IVBAPlottable.ShortName
    Dim sNativeStack As String = String.Empty
    Try
      InitializeDescription(LibraryID, Name, sShortName, MyBase.Description)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      ' The Double overloads narrow each value with CSng and forward to the matching Single
      ' overload, so both number types end up in one code path.
      IVBAPlottable_Param(nParamID, sName, CSng(dblFixed))
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      ' If the parameter is already initialized, its stored type and fixed value are left as they
      ' are, so running init again does not overwrite them.
      If IsParameterInitialized(nParamID, sName, Me) Then Exit Sub
      InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      If IsParameterInitialized(nParamID, sName, Me) Then Exit Sub
      ' Integer parameters are stored as Single values tagged with the integer parameter type.
      InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax))
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, _
                           ByVal fDisplayMin As Single, ByVal fDisplayMax As Single) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      Dim bInitialized As Boolean = IsParameterInitialized(nParamID, sName, Me)
      ' Unlike the three-argument overloads, the display range is applied even when the parameter
      ' already exists, so recompiling updates it.
      If Not bInitialized Then InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
      InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, _
                           ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      Dim bInitialized As Boolean = IsParameterInitialized(nParamID, sName, Me)
      If Not bInitialized Then InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
      ' The Integer display limits are passed as given, without CSng, to the display settings
      ' call.
      InitializeParameterDisplaySettings(nParamID, nDisplayMin, nDisplayMax)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, _
          ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, ByVal bOptimize As Boolean, _
          ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblIncrement As Double) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax), bOptimize, CSng(dblMin), CSng(dblMax), CSng(dblIncrement))
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, _
                                  ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal bOptimize As Boolean, _
                                  ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      Dim bInitialized As Boolean = IsParameterInitialized(nParamID, sName, Me)
      If Not bInitialized Then InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
      InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
      ' The optimization range, increment and flag are likewise reapplied on every call, after the
      ' display range.
      InitializeOptimization(nParamID, fMin, fMax, fIncrement, bOptimize)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, _
                                  ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer, ByVal bOptimize As Boolean, _
                                  ByVal nMin As Integer, ByVal nMax As Integer, ByVal nIncrement As Integer) Implements IVBAPlottable.Param
    Dim sNativeStack As String = String.Empty
    Try
      Dim bInitialized As Boolean = IsParameterInitialized(nParamID, sName, Me)
      If Not bInitialized Then InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, CSng(nFixed))
      InitializeParameterDisplaySettings(nParamID, nDisplayMin, nDisplayMax)
      InitializeOptimization(nParamID, nMin, nMax, nIncrement, bOptimize)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  ''' <summary>
  ''' Used in VBA indicator's NewSimulation method to pass number and names of lines.
  ''' </summary>
  Public Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String) Implements IVBAPlottable.InitLineNames
    Dim sNativeStack As String = String.Empty
    Try
      ' A ParamArray called with no names arrives as an empty array, not Nothing, so this test
      ' skips only an explicit Nothing.
      If asLineNames IsNot Nothing Then
        ' When the line count equals the current number of line colors, the existing Win32 colors
        ' are converted to Color and passed along with the current styles and widths so they carry
        ' over. For example, 2 lines with 2 stored colors keep those colors, while 3 lines use the
        ' shorter overload.
        If nNumLines = ArrLineColor.Length Then
          Dim aoColorTranslator(ArrLineColor.Length - 1) As Color
          For i As Integer = 0 To ArrLineColor.Length - 1
            aoColorTranslator(i) = ColorTranslator.FromWin32(ArrLineColor(i))
          Next
          InitializeDisplaySettings(nNumLines, asLineNames, aoColorTranslator, ArrLineStyle, ArrLineWidth, Nothing)
        Else
          InitializeDisplaySettings(nNumLines, asLineNames)
        End If
      End If
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      ' Without a bound indicator or data there is nothing to evaluate; the result is False and
      ' the output arrays are left unchanged.
      If mdelIndicator Is Nothing Then Return False
      If oDP Is Nothing Then Return False
      ' Sets up the script's context with no plot object, since an entry filter only needs the
      ' computed values.
      _PushObjects(enumVBAScriptType.enuIndicator, oDP, Nothing, Nothing, enuSignals.enuSignalsNone, -1, -1, 0, Nothing, Nothing)
      Try
        ' The plot flag is False here so the script can tell a filter evaluation from a Plot call.
        afLongIndicator = mdelIndicator.Invoke(mafParamValue, False)
      Catch exThis As Exception
        ' A script exception is recorded against the symbol and script file name and turns into a
        ' False result. The Finally still pops the context even though the method returns from
        ' inside the Try.
        goIDE.AddRuntimeError(oDP.Symbol, IO.Path.GetFileName(msPath), exThis)
        Return False
      Finally
        _PopObjects()
      End Try
      'Entry Filters only come through here and don't need a separate short array.
      afShortIndicator = afLongIndicator
      bSeperateArrays = False
      ' Succeeds only for a non-empty result; Nothing or a zero-length array counts as no data.
      Return (Not afLongIndicator Is Nothing AndAlso afLongIndicator.Length > 0)
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      ' After a logged exception, execution falls through and the function returns its default of
      ' False.
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Function

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
    Dim sNativeStack As String = String.Empty
    Try
      If mdelIndicator Is Nothing Then Exit Sub
      If oDP Is Nothing Then Exit Sub
      ' Unlike the entry filter, this passes the plot object and Me, giving the script what it
      ' needs to plot directly.
      _PushObjects(enumVBAScriptType.enuIndicator, oDP, oPlot, Nothing, enuSignals.enuSignalsNone, -1, -1, 0, Me, Nothing, Nothing)
      Dim afPlotArray() As Single
      Try
        afPlotArray = mdelIndicator.Invoke(mafParamValue, True)
      Catch exThis As Exception
        goIDE.AddRuntimeError(oDP.Symbol, IO.Path.GetFileName(msPath), exThis)
        ' The context must be popped here because the Try/Finally below, which normally pops it,
        ' has not been entered yet.
        _PopObjects()
        Exit Sub
      End Try
      Try
      ' The returned array is drawn only when _Plotted is False and the array is non-empty.
      If Not _Plotted Then
        If Not afPlotArray Is Nothing AndAlso afPlotArray.Length > 0 Then
          ' The flag push is paired with PopPlotFlag in a Finally, so the flag is restored even if
          ' drawing throws.
          PushPlotFlag(True)
          Try
            ' Price-based and price-envelope indicators draw on the price scale, volume-based ones
            ' on the volume scale, and all others through _modPlot.Plot; each uses the series name
            ' "Default".
            If IndicatorType = enuIndicatorType.enuIndicatorTypePriceBased OrElse IndicatorType = enuIndicatorType.enuIndicatorTypePriceEnvelope Then
              PlotPrice("Default", afPlotArray)
            ElseIf IndicatorType = enuIndicatorType.enuIndicatorTypeVolumeBased Then
              PlotVolume("Default", afPlotArray)
            Else
              _modPlot.Plot("Default", afPlotArray)
            End If
          Finally
            PopPlotFlag()
          End Try
        End If
      End If
      ' Runs whether or not the default series was drawn, before the context is popped.
      _PlotMultiple()
      Finally
        _PopObjects()
      End Try
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Sub

  ''' <summary>
  ''' Checks that the parameters are valid.
  ''' </summary>
  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      ' Accepts every parameter set and leaves sErrorDescription unchanged.
      Return True
    Catch exThis As Exception When _
          modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
    End Try
  End Function

  ''' <summary>
  ''' True if the language has been parsed successfully.
  '''   Prevents Trading Simulation from trying to run code that has not compiled.
  ''' </summary>
  Public Overrides ReadOnly Property Compiled() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        ' Only the indicator delegate counts; a bound init routine alone does not make the script
        ' runnable.
        Return Not mdelIndicator Is Nothing
      Catch exThis As Exception When _
            modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(exThis, Err.Number, Err.Description, exThis.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
      End Try
    End Get
  End Property

End Class
