' Runs a user-compiled script as a trade exit stop, both when computing exits and when drawing
' stop and profit levels on a chart. GetDelegate binds two script methods that share the file's
' name in the module "_mod" plus that name. The init one is called with this object so the script
' can declare its parameters, line names and description through the IVBAPlottable members. The
' stop one is called with the current parameter values. Each call is wrapped in
' _PushObjects/_PopObjects, and its results are read back from Signal. The IDE calls
' UpdateDelegate after compiles to rebind both delegates.
Imports System.Drawing
Imports System.IO
Imports ZenveLor
Imports VTLanguage110

''' <summary>
''' Registered with goIDE for compile notifications, which Dispose removes. Compiled reports true
''' only while a stop delegate is bound.
''' </summary>
Public NotInheritable Class CVBAStop
    Inherits CStopBase
    Implements IVBAPlottable, ICompileNotification

#Region "Stuff common to all surveillance objects"
    ''' <summary>
    ''' Signature of the script's init method, which takes the object it configures.
    ''' </summary>
    Private Delegate Sub DelegateInit(ByVal oPlottable As IVBAPlottable)
    ''' <summary>
    ''' Signature of the script's stop method: parameter values, plus a flag that is False from
    ''' CalculateExit and True from Plot.
    ''' </summary>
    Private Delegate Sub DelegateStop(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean)

    ''' <summary>
    ''' Argument types used to find the init method, so goIDE can tell it apart from the same-named
    ''' stop method.
    ''' </summary>
    Private ReadOnly matInitType() As Type = {GetType(IVBAPlottable)}
    Private ReadOnly matInitReturnType As Type = Nothing
    Private ReadOnly matParamType() As Type = {GetType(Single())}
    Private Shared ReadOnly moReturnType As Type = Nothing

    ''' <summary>
    ''' Parameter text that goes into the script declaration GetProcInfo returns.
    ''' </summary>
    Private Const msPARAMID As String = "ByVal afParam() As Single"
    Private Const msPLOTFLAG As String = ", ByVal _bPlotFlag As Boolean"
    ''' <summary>
    ''' Declaration template; GetProcInfo replaces "_Stop" with the script file name.
    ''' </summary>
    Private Const msPROCSTOP As String = "Public Sub _Stop(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean)"

    ''' <summary>
    ''' Path of the script file; its name without extension picks the module and method, and runtime
    ''' errors are reported against it.
    ''' </summary>
    Private msPath As String
    Private mdelStop As DelegateStop
    Private mdelInit As DelegateInit

    Private Shared mnNumObjects As Integer

    Private msCompileKey As String
    Private moStackTrace As StackTrace

    ''' <summary>
    ''' Unregisters from compile notifications before clearing the delegates, so a later compile
    ''' cannot rebind this object; cleared delegates make Compiled false and make CalculateExit and
    ''' Plot return at once.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim sNativeInfo As String = String.Empty
        Try
            If goIDE IsNot Nothing Then goIDE.RemoveCompileNotification(Me)

            msCompileKey = ""
            msPath = ""

            mdelStop = Nothing
            mdelInit = Nothing

            MyBase.Dispose()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The six listed compile kinds leave the delegates as they are; any other kind, including new
    ''' enum values, rebinds them through GetDelegate.
    ''' </summary>
    Private Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
        Select Case nCompileType
            Case enuVBACompileProject.enuCompileQuickIndicators        'these types do not update this object type
            Case enuVBACompileProject.enuCompileColorCharts
            Case enuVBACompileProject.enuCompileDSSSignalRanks
            Case enuVBACompileProject.enuCompileOptionTargets
            Case enuVBACompileProject.enuCompileLists
            Case enuVBACompileProject.enuCompileDynamicTrends
            Case Else
                GetDelegate()
        End Select
    End Sub

    ''' <summary>
    ''' Compile key used by the notification interface; Dispose clears it to an empty string.
    ''' </summary>
    Private Function Key() As String Implements ICompileNotification.Key
        Return msCompileKey
    End Function

    ''' <summary>
    ''' Gives a placeholder text when no stack trace was captured for this object.
    ''' </summary>
    Private Function StackTrace() As String Implements ICompileNotification.StackTrace
        If moStackTrace IsNot Nothing Then
            Return moStackTrace.ToString
        Else
            Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
        End If
    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance. For file name "Trail" it gives the
    ''' declaration "Public Sub Trail(ByVal afParam() As Single, ByVal _bPlotFlag As Boolean)",
    ''' along with the parameter and plot-flag fragments and a Nothing return type.
    ''' </summary>
    Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, ByRef sParamID As String, _
                          ByRef oReturnType As Type, ByRef sPlotFlag As String)
        sDelegateDeclaration = msPROCSTOP.Replace("_Stop", sFileName)
        sParamID = msPARAMID
        sPlotFlag = msPLOTFLAG
        oReturnType = moReturnType
    End Sub

    ''' <summary>
    ''' For msPath "Trail.vb" both delegates are looked up as method "Trail" in module "_modTrail",
    ''' told apart by their argument types. Either can come back Nothing, and the class then treats
    ''' the stop as not compiled.
    ''' </summary>
    Private Sub GetDelegate()
        Dim sFileName As String = Path.GetFileNameWithoutExtension(msPath)

        mdelStop = DirectCast(goIDE.GetDelegate("_mod" & sFileName, sFileName, GetType(DelegateStop), matParamType, moReturnType), DelegateStop)
        mdelInit = DirectCast(goIDE.GetDelegate("_mod" & sFileName, sFileName, GetType(DelegateInit), matInitType, matInitReturnType), DelegateInit)

        ' Parameters are reset before init runs, so the script's Param calls rebuild the parameter
        ' list from scratch on each recompile instead of adding to it.
        If mdelInit IsNot Nothing Then
            ResetParameters()
            mdelInit.Invoke(Me)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Called by the script during init to set how many parameters it has.
    ''' </summary>
    Public Sub SetNumParameters(ByVal nNumParameters As Integer) Implements IVBAPlottable.SetNumParameters
        Dim sNativeInfo As String = String.Empty
        Try
            NumParameters = nNumParameters

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Null names change nothing. When nNumLines equals the count of stored line colors, those
    ''' Win32 color values are turned into Color objects and passed with the stored styles and
    ''' widths. Any other count initializes the lines with default display settings.
    ''' </summary>
    Public Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String) Implements IVBAPlottable.InitLineNames
        Dim sNativeInfo As String = String.Empty
        Try
            If asLineNames IsNot Nothing Then
                If nNumLines = ArrLineColor.Length Then
                    Dim aoColors(ArrLineColor.Length - 1) As Color
                    Dim i As Integer

                    For i = 0 To ArrLineColor.Length - 1
                        aoColors(i) = ColorTranslator.FromWin32(ArrLineColor(i))        'if user specified color use it in the new "Color" array
                    Next

                    InitializeDisplaySettings(nNumLines, asLineNames, aoColors, ArrLineStyle, ArrLineWidth, Nothing)
                Else
                    InitializeDisplaySettings(nNumLines, asLineNames)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-initializes the description block, keeping the existing short name, so the script can
    ''' call Description and ShortName in either order.
    ''' </summary>
    Public Sub Description(ByVal sDescription As String) Implements IVBAPlottable.Description
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeDescription(LibraryID, Name, MyBase.ShortName, sDescription)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of Description: sets the short name and keeps the existing description.
    ''' </summary>
    Public Sub ShortName(ByVal sShortName As String) Implements IVBAPlottable.ShortName
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeDescription(LibraryID, Name, sShortName, MyBase.Description)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Double overloads narrow every value with CSng and forward to the Single overload with the
    ''' same arguments, so floating parameters are always stored as Single.
    ''' </summary>
    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Declares a float parameter with only a fixed value, with no display range or optimization
    ''' settings.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single) _
            Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Integer overloads record the parameter as integer type, so the value is not converted to
    ''' Single at this point.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer) _
            Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, nFixed)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, _
            ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a display range on top of the fixed value; the parameter must be initialized before its
    ''' display settings are attached to the same ID.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, _
            ByVal fDisplayMin As Single, ByVal fDisplayMax As Single) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, _
            ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, nFixed)
            InitializeParameterDisplaySettings(nParamID, nDisplayMin, nDisplayMax)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, _
            ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, ByVal bOptimize As Boolean, _
            ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblIncrement As Double) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            IVBAPlottable_Param(nParamID, sName, CSng(dblFixed), CSng(dblDisplayMin), CSng(dblDisplayMax), _
                    bOptimize, CSng(dblMin), CSng(dblMax), CSng(dblIncrement))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Full form: the fixed value, then the display range, then the optimization range with its
    ''' step and on/off flag, all keyed by the same nParamID.
    ''' </summary>
    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, _
            ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal bOptimize As Boolean, _
            ByVal fMin As Single, ByVal fMax As Single, ByVal fIncrement As Single) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeFloat, fFixed)
            InitializeParameterDisplaySettings(nParamID, fDisplayMin, fDisplayMax)
            InitializeOptimization(nParamID, fMin, fMax, fIncrement, bOptimize)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub IVBAPlottable_Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, _
            ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer, ByVal bOptimize As Boolean, _
            ByVal nMin As Integer, ByVal nMax As Integer, ByVal nIncrement As Integer) Implements IVBAPlottable.Param
        Dim sNativeInfo As String = String.Empty
        Try
            InitializeParameters(nParamID, sName, enuParamType.enuParamTypeInteger, nFixed)
            InitializeParameterDisplaySettings(nParamID, nDisplayMin, nDisplayMax)
            InitializeOptimization(nParamID, nMin, nMax, nIncrement, bOptimize)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the script once for a single open trade and copies the levels it leaves in Signal into
    ''' tExitInfo. It returns with tExitInfo untouched when no stop delegate is bound, when there is
    ''' no data, or when the script throws.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
            ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, _
            ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty
        Try
            If mdelStop Is Nothing Then Exit Sub
            If oDP Is Nothing Then Exit Sub
            ' An entry record of zero is treated as record 1 before it is handed to the script
            ' context.
            If lEntryRec = 0 Then lEntryRec = 1

            ' Loads the data, direction, entry record, current exit bar, entry price and advisor
            ' arrays into the script context; there is no plot object, because this is a
            ' calculation pass.
            _PushObjects(enumVBAScriptType.enuStop, oDP, Nothing, Nothing, IIf(bLong, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort), _
                    lEntryRec, tExitInfo.nExitBar, fEntryValue, anLongAdvisor, anShortAdvisor)   'initialize before calculation
            Try
                mdelStop.Invoke(mafParamValue, False)
            Catch ex As Exception
                goIDE.AddRuntimeError(oDP.Symbol, Path.GetFileName(msPath), ex)
                _PopObjects()
                Exit Sub
            End Try

            ' Only when the script set an exit does the exit bar move to the script's record, and
            ' the exit is then marked as user-defined.
            If Signal._ExitSet Then
                tExitInfo.nExitBar = Signal._StopExitRecord
                tExitInfo.nSigExit = enuStops.enuStopUserDefined
            End If
            ' Levels are read at tExitInfo.nExitBar, which is the script's exit record if one was
            ' set, and are rounded to the tick size. The next levels are the current ones rounded
            ' again, so they always equal the current levels.
            tExitInfo.fCurrentLossLevel = RoundLevel(Signal._StopLevel(tExitInfo.nExitBar), oDP.TickSize)
            tExitInfo.fNextLossLevel = RoundLevel(tExitInfo.fCurrentLossLevel, oDP.TickSize)
            tExitInfo.fCurrentProfitLevel = RoundLevel(Signal._ProfitLevel(tExitInfo.nExitBar), oDP.TickSize)
            tExitInfo.fNextProfitLevel = RoundLevel(tExitInfo.fCurrentProfitLevel, oDP.TickSize)
            tExitInfo.bActive = True

            _PopObjects()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replays the script once per trade in oSignals with plotting enabled, so it can draw its own
    ''' lines for each trade.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty
        Try
            If mdelStop Is Nothing Then Exit Sub
            If oDP Is Nothing Then Exit Sub
            With oSignals
                Dim bBuy As Boolean
                Dim nEntryBar As Integer
                Dim nExitBar As Integer
                Dim nEntryStopBar As Integer
                Dim nCode As Integer
                Dim fEntryLevel As Single

                ' nExitBar starts at zero and is both the first argument and the exit output, so
                ' each call is given the exit bar found by the previous one. The loop ends when
                ' GetNextTrade returns False.
                Do While .GetNextTrade(nExitBar, nEntryBar, nExitBar, nCode, nEntryStopBar, fEntryLevel, bBuy)
                    _PushObjects(enumVBAScriptType.enuStop, oDP, oPlot, Nothing, IIf(bBuy, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort), _
                            nEntryBar, nExitBar, fEntryLevel, Me, anLongAdvisor, anShortAdvisor)
                    Try
                        ' If the script drew nothing for this trade, the default stop and profit
                        ' lines are drawn instead. The plot flag is pushed around that call and
                        ' popped in Finally, so it is restored even if drawing fails.
                        mdelStop.Invoke(mafParamValue, True)
                        If Not _Plotted Then
                            PushPlotFlag(True)
                            Try
                                CreateDefaultPlot(nEntryBar, nExitBar, oDP.TickSize)
                            Finally
                                PopPlotFlag()
                            End Try
                        End If
                        _PlotMultiple()
                    Catch ex As Exception
                        goIDE.AddRuntimeError(oDP.Symbol, Path.GetFileNameWithoutExtension(msPath), ex)
                    Finally
                        _PopObjects()
                    End Try
                Loop
            End With

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws Signal's stop and profit level series for one trade. A series is drawn only if it has
    ''' a positive level at the exit record. The entry bar takes the level of the bar after it, so
    ''' the line starts at entry. Nonzero levels after the exit are cleared up to the first zero,
    ''' and levels from entry through exit are rounded to the tick size.
    ''' </summary>
    Private Sub CreateDefaultPlot(ByVal nEntryRec As Integer, ByVal nExitRec As Integer, ByVal dTickSize As Double)
        'SIGSYS - moved stop plots to createdefaultplot since output is different for stops
        Dim fStopArray() As Single = Signal._StopLevels
        Dim nRec As Integer

        'Plot stop limit levels
        If nExitRec < fStopArray.Length AndAlso fStopArray(nExitRec) > 0 Then
            ' Example: entry 10, exit 13, levels 0, 99.5, 99.7, 99.8, 99.9, 0 at bars 10 to 15.
            ' Bar 10 becomes 99.5, bar 14 becomes 0, the clearing loop stops at the 0 on bar 15,
            ' and bars 10 to 13 are then rounded.
            If nEntryRec + 1 < fStopArray.Length Then fStopArray(nEntryRec) = fStopArray(nEntryRec + 1)
            For nRec = nExitRec + 1 To fStopArray.Length - 1
                ' Trailing levels end at the first zero, so stop clearing there and leave the rest
                ' of the series alone.
                If fStopArray(nRec) = 0 Then Exit For
                fStopArray(nRec) = 0
            Next
            For nRec = nEntryRec To nExitRec
                fStopArray(nRec) = RoundLevel(fStopArray(nRec), dTickSize)        'set stop levels to increments of tick size
            Next
            PlotPrice("StopLevels", fStopArray)
        End If

        'Plot stop profit levels
        fStopArray = Signal._ProfitLevels
        If nExitRec < fStopArray.Length AndAlso fStopArray(nExitRec) > 0 Then
            If nEntryRec + 1 < fStopArray.Length Then fStopArray(nEntryRec) = fStopArray(nEntryRec + 1)
            For nRec = nExitRec + 1 To fStopArray.Length - 1
                If fStopArray(nRec) = 0 Then Exit For
                fStopArray(nRec) = 0
            Next
            For nRec = nEntryRec To nExitRec
                fStopArray(nRec) = RoundLevel(fStopArray(nRec), dTickSize)
            Next
            PlotPrice("ProfitLevels", fStopArray)
        End If
    End Sub

    ''' <summary>
    ''' The script's parameters are never rejected here; any check must be done by the script
    ''' itself.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Compiled() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A stop counts as compiled once its stop delegate is bound; a missing init
                ' delegate does not affect this.
                Return mdelStop IsNot Nothing

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

End Class
