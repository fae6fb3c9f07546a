' Exposes technical indicators to the scripting language through the COTLanguageFunctions and
' CProperty attributes, and computes each one by calling the indicator library set in _Initialize.
' Most indicators come as a pair of overloads. The short one reads the current symbol's price and
' volume arrays from SymbolData and forwards them to the array overload. The array overload calls
' the matching moIndicators routine, passes the chosen output through CIndicatorLib.CleanData, and
' returns it. A failed library call or a failed CleanData is reported through
' _SetVBAFailure(True), so callers must not rely on the returned array alone. _Initialize has to
' run before any array overload, because each one calls a method on moIndicators. ParamsInfo is a
' separate store of parameter arrays keyed by string.
Imports System.Runtime.InteropServices
Imports Editor
Imports ZenveLor
Imports VelnoMex

<CLSCompliant(False)> _
Partial Public Module _modIndicators
#Region "Variables"

    Private Const FLT_FLOOR As Single = -3.4028235E+38F

    ''' <summary>
    ''' Shared by every indicator in this module, and it stays Nothing until _Initialize assigns it.
    ''' Calling an array overload before that throws a NullReferenceException at the library call,
    ''' which then goes through the same catch filter as any other error.
    ''' </summary>
    Private moIndicators As CIndicatorLibBase
    Private moSeasonality As New VTIndi110.CSeasonalityIndicator
    Private moNetLongs As New VTIndi110.CCOTNetLongs
    Private moCOTIndex As New VTIndi110.CCOTIndex

    ''' <summary>
    ''' Holds a ParameterInfo() array for each key string and is filled only by the ParamsInfo
    ''' setter. As a SortedList, its keys stay in sorted order and must be unique and non-null.
    ''' </summary>
    Private moParamsList As New SortedList
#End Region

#Region " Initialze Variables "

    ' ******************************************************************************
    '   Function:       _Initialize
    '   Purpose :       Call this to initialzie all internal variables in this module.
    '   Arguments:      oIndicators - the indicator library to use
    '   Returns :       none
    ' ******************************************************************************
    <CLSCompliant(False)> _
    Public Sub _Initialize(ByVal oIndicators As CIndicatorLibBase)

        ' The catch filter fills this string, and the filter runs before the stack unwinds, which
        ' is why Marshal.GetExceptionPointers can still be read there. Every member in the module
        ' repeats the same pattern: when the filter accepts an exception, it is logged with the
        ' native text appended to the managed stack trace.
        Dim sNativeInfo As String = String.Empty

        Try
            ' This only stores the reference, it does not copy the library. A second call replaces
            ' the library for all later indicator calls, and passing Nothing brings back the
            ' uninitialised state.
            moIndicators = oIndicators
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Inside a Catch block VB fills the Err object from the caught exception, so
            ' Err.Number and Err.Description describe ex itself.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ' ******************************************************************************
    '   Function : ParamsInfo (Property Get/Let)
    '
    '   Purpose : Returns paramnters used by the duplicate indicator
    '
    '   Arguments: sKey- Indi to retrieve parameters from
    ' ******************************************************************************
    Public Property ParamsInfo(ByVal sKey As String) As ParameterInfo()
        Get

            Dim sNativeInfo As String = String.Empty

            Try
                ' A Nothing key makes ContainsKey throw instead of returning False, and that
                ' exception goes through the filter below.
                If moParamsList.ContainsKey(sKey) Then
                    Return CType(moParamsList(sKey), ParameterInfo())
                Else
                    ' A missing key returns Nothing rather than raising an error. When the filter
                    ' accepts and logs an exception, the property also ends without a Return and
                    ' so yields Nothing, so callers cannot tell a missing key from a logged
                    ' failure.
                    Return Nothing
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As ParameterInfo())

            ' The first value stored under a key wins, and later sets for the same key are
            ' silently ignored. To change parameters for a key, the stored entry would have to be
            ' removed some other way, because this setter never replaces one. This setter has no
            ' try/catch, so a Nothing key or any other failure reaches the caller.
            If Not moParamsList.ContainsKey(sKey) Then
                ' Storing Nothing still adds the key, since CopyParamInfo passes Nothing through.
                ' After that, Get returns Nothing for the key and every later set for it is
                ' ignored.
                moParamsList.Add(sKey, CopyParamInfo(Value))
            End If

        End Set
    End Property

    ' The stored parameters are a copy, so the caller's later changes to its array don't reach them.
    Private Function CopyParamInfo(ByVal atParam As ParameterInfo()) As ParameterInfo()
        ' Nothing is passed through instead of calling Clone on a null reference.
        If atParam Is Nothing Then Return Nothing
        ' Array.Clone is a shallow copy. If ParameterInfo is a reference type, the stored array
        ' has its own slots but the element objects are still shared with the caller.
        Return CType(atParam.Clone(), ParameterInfo())
    End Function

    ' ******************************************************************************
    '   Function : _IndicatorLibBase
    '
    '   Purpose : Returns base indicator library.
    '
    '   Returns: instance of scalar indicator library
    ' ******************************************************************************
    <CLSCompliant(False)> _
    Public ReadOnly Property _IndicatorLibBase() As CIndicatorLibBase
        Get

            Dim sNativeInfo As String = String.Empty

            Try
                ' This returns whatever _Initialize last stored, or Nothing if it has not run yet.
                _IndicatorLibBase = moIndicators
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

#End Region

#Region "Indicators"
    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
    CProperty("AD", "VTIndi110.CAccumDist", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.eBoth)> _
    Public Function AccumulationDistribution() As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' The bar arrays are read from SymbolData at call time, so the result follows the
            ' current symbol. The array overload has its own catch filter, so this outer one
            ' mostly guards the SymbolData reads.
            Return AccumulationDistribution(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#Region "Misc Indicators"
    ' ******************************************************************************
    '   Function : AccumulationDistribution
    '
    '   Notes :
    '       _SetVBAFailure is called after the CleanData check so that
    '       dataerror=true is forced when CleanData fails.
    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AD", "VTIndi110.CAccumDist", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.eBoth)> _
    Public Function AccumulationDistribution(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                                ByVal afClose() As Single, ByVal afVolume() As Single) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afRet() As Single

            ' The first argument to every library call in this module is a variable fixed at 0.
            i = 0

            ' The bar count given to the library, and the size of the fallback array, both come
            ' from afHigh alone. If afHigh is Nothing, reading .Length throws before the library
            ' runs. afRet is declared but never allocated here, so on success the returned array
            ' is whatever the library left in it.
            If moIndicators.indAccumDist(i, afHigh.Length, afHigh, afLow, afClose, afVolume, afRet) Then
                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afRet) Then
                    ' Even when CleanData reports a problem, afRet is still returned below, so
                    ' failure is signalled only through the flag.
                    _SetVBAFailure(True)
                End If
            Else
                ' On the failure path the ReDim below builds a zero-filled array with one slot per
                ' input bar, so callers still get an aligned series. For example, 250 highs give
                ' 250 zeros. An empty input gives ReDim afRet(0 To -1), which is a valid empty
                ' array.
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afRet(0 To afHigh.Length - 1)
            End If

            ' Assigning to the function name sets the return value. If the catch filter accepts an
            ' exception, execution skips this line and the function returns Nothing.
            AccumulationDistribution = afRet
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("ASWING", "VTIndi110.CAccumulationSwingIndex",
                "Indicator", "", "", "O,H,L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function AccumulationSwingIndex(ByVal nPeriods As Integer,
                                             ByVal fLimitMove As Single) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Takes the open, high, low and close arrays from SymbolData, in that order, and
            ' passes nPeriods and fLimitMove through unchanged.
            Return AccumulationSwingIndex(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow,
                    SymbolData.ArrClose, nPeriods, fLimitMove)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    '   Function : AccumulationSwingIndex
    '
    '   Notes :
    '       _SetVBAFailure is called after the CleanData check so that
    '       dataerror=true is forced when CleanData fails.
    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("ASWING", "VTIndi110.CAccumulationSwingIndex",
                "Indicator", "", "", "O,H,L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function AccumulationSwingIndex(ByVal afOpen() As Single,
                                             ByVal afHigh() As Single,
                                             ByVal afLow() As Single,
                                             ByVal afClose() As Single,
                                             ByVal nPeriods As Integer,
                                             ByVal fLimitMove As Single) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afRet() As Single

            i = 0

            ' Same flow as AccumulationDistribution, but the bar count comes from afOpen.Length.
            ' That same length later sizes the zero-filled fallback array.
            If moIndicators.indAccumulationSwingIndex(i, afOpen.Length, afOpen, afHigh, afLow,
                                                        afClose, nPeriods, fLimitMove, afRet) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afRet) Then
                    _SetVBAFailure(True)
                End If
            Else
                ' The fallback array is sized from afOpen, the array that also set the bar count
                ' for the library call.
                _SetVBAFailure(True)        ' trap it so the debugger
                'sets this on failures too
                ReDim afRet(0 To afOpen.Length - 1)
            End If

            ' The result has one value per bar on success or failure, unless the catch filter
            ' takes over, in which case the function returns Nothing.
            AccumulationSwingIndex = afRet
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
#End Region

#Region "Trend Indicators"
    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("ADX", "VTIndi110.CADX", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function AverageDirectionalMovementIndex(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Takes the high, low and close arrays from SymbolData and passes nPeriods through
            ' unchanged.
            Return AverageDirectionalMovementIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("ADX", "VTIndi110.CADX", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function AverageDirectionalMovementIndex(ByVal afHigh() As Single,
                                                    ByVal afLow() As Single,
                                                    ByVal afClose() As Single,
                                                    ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim nIdx As Integer
            Dim afADX() As Single
            Dim afPDI() As Single
            Dim afNDI() As Single
            Dim afNDX() As Single

            nIdx = 0
            ' indADX fills four output arrays in one call, and only afADX is returned. The other
            ' three are computed and then discarded when the function exits.
            If moIndicators.indADX(nIdx, afHigh.Length, afHigh, afLow, afClose, nPeriods, afADX, afPDI, afNDX, afNDI) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afADX) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afADX(0 To afHigh.Length - 1)
            End If

            ' Only the afADX output is checked by CleanData and returned, so the other outputs
            ' have no effect on the failure flag.
            AverageDirectionalMovementIndex = afADX
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("ADX_R", "VTIndi110.CADX", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.eStock)> _
    Public Function AverageDirectionalMovementRating(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Same SymbolData inputs as AverageDirectionalMovementIndex, and the same parameters
            ' go to the same library routine.
            Return AverageDirectionalMovementRating( _
                SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("ADX_R", "VTIndi110.CADX", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.eStock)> _
    Public Function AverageDirectionalMovementRating(ByVal afHigh() As Single,
                                                        ByVal afLow() As Single,
                                                        ByVal afClose() As Single,
                                                        ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afADX() As Single
            Dim afPDI() As Single
            Dim afNDI() As Single
            Dim afNDX() As Single

            i = 0
            ' Makes the same indADX call, with the same argument order, as
            ' AverageDirectionalMovementIndex. The two differ only in which output array they
            ' keep.
            If moIndicators.indADX(i, afHigh.Length, afHigh, afLow, afClose,
                                    nPeriods, afADX, afPDI, afNDX, afNDI) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afPDI) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afPDI(0 To afHigh.Length - 1)
            End If

            ' The value returned, and the one CleanData judged, is the afPDI output of indADX.
            AverageDirectionalMovementRating = afPDI
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AR_DOWN", "VTIndi110.CAroon", "Indicator", "", "", "C", CProperty.enuLongsShorts.eShorts)> _
    Public Function AroonDown(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Passes only the close series. The Aroon calls in this module take a single data
            ' array, with no separate high or low.
            Return AroonDown(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AR_DOWN", "VTIndi110.CAroon", "Indicator", "", "", "C", CProperty.enuLongsShorts.eShorts)> _
    Public Function AroonDown(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afDown() As Single
            Dim afUp() As Single
            Dim afOsc() As Single

            i = 0
            ' indAroonOscillator computes the up, down and oscillator series together. AroonDown,
            ' AroonUp and AroonOscillator each repeat the full call and keep one output, so asking
            ' for all three runs the computation three times.
            If moIndicators.indAroonOscillator(i, afData.Length, afData, nPeriods, afUp, afDown, afOsc) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afDown) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afDown(0 To afData.Length - 1)
            End If

            ' Only afDown went through CleanData. Problems in the up or oscillator outputs do not
            ' set the failure flag here.
            AroonDown = afDown
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AR_UP", "VTIndi110.CAroon", "Indicator", "", "", "C", CProperty.enuLongsShorts.eLongs)> _
    Public Function AroonUp(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Passes only the close series, the same input AroonDown uses.
            Return AroonUp(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' CProperty for language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AR_UP", "VTIndi110.CAroon", "Indicator", "", "", "C", CProperty.enuLongsShorts.eLongs)> _
    Public Function AroonUp(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afDown() As Single
            Dim afUp() As Single
            Dim afOsc() As Single

            i = 0
            ' Same library call as AroonDown, with identical arguments. Here the up series is the
            ' one kept and checked.
            If moIndicators.indAroonOscillator(i, afData.Length, afData, nPeriods, afUp, afDown, afOsc) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afUp) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afUp(0 To afData.Length - 1)
            End If

            AroonUp = afUp
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AROSC", "VTIndi110.CAroonOscillator", "Indicator", "", "", "C", CProperty.enuLongsShorts.eBoth)> _
    Public Function AroonOscillator(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Passes only the close series, the same input as AroonUp and AroonDown.
            Return AroonOscillator(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("AROSC", "VTIndi110.CAroonOscillator", "Indicator", "", "", "C", CProperty.enuLongsShorts.eBoth)> _
    Public Function AroonOscillator(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afDown() As Single
            Dim afUp() As Single
            Dim afOsc() As Single

            i = 0
            ' Same library call as AroonUp and AroonDown. Here the oscillator output is the one
            ' kept and checked.
            If moIndicators.indAroonOscillator(i, afData.Length, afData, nPeriods, afUp, afDown, afOsc) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afOsc) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afOsc(0 To afData.Length - 1)
            End If

            AroonOscillator = afOsc
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
#End Region

#Region "Momentum Indicators"
    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("BOP", "VTIndi110.CBalanceOfPower", "Indicator", "", "", "O,H,L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function BalanceOfPower(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Forwards all four price arrays from SymbolData, in the order open, high, low, close,
            ' followed by nPeriods.
            Return BalanceOfPower(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("BOP", "VTIndi110.CBalanceOfPower", "Indicator", "", "", "O,H,L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function BalanceOfPower(ByVal afOpen() As Single,
                                    ByVal afHigh() As Single,
                                    ByVal afLow() As Single,
                                    ByVal afClose() As Single,
                                    ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afRet() As Single

            i = 0
            ' The bar count comes from afOpen.Length, so the high, low and close arrays are taken
            ' to line up with it bar for bar.
            If moIndicators.indBalanceOfPower(i, afOpen.Length, afOpen, afHigh, afLow,
                                                afClose, nPeriods, afRet) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afRet) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afRet(0 To afOpen.Length - 1)
            End If

            BalanceOfPower = afRet
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("BEAR", "VTIndi110.CBearPower", "Indicator", "", "", "L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function BearPower(ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Only the low and close arrays are read from SymbolData.
            Return BearPower(SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("BEAR", "VTIndi110.CBearPower", "Indicator", "", "", "L,C", CProperty.enuLongsShorts.eBoth)> _
    Public Function BearPower(ByVal afLow() As Single,
                              ByVal afClose() As Single,
                              ByVal nPeriods As Integer) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim afRet() As Single

            i = 0
            ' The bar count comes from afLow.Length. afClose is passed without its own length, so
            ' its size is never checked here.
            If moIndicators.indBearPower(i, afLow.Length, afLow, afClose, nPeriods, afRet) Then

                'CleanData and if there is a problem, we need to trap
                ' it also indicate failure
                If Not VTIndi110.CIndicatorLib.CleanData(afRet) Then
                    _SetVBAFailure(True)
                End If
            Else                            ' There was a problem so create
                ' The fallback array has one zero for each element of afLow, the array that also
                ' set the bar count for the call.
                _SetVBAFailure(True)            ' trap it so the debugger
                'sets this on failures too
                ReDim afRet(0 To afLow.Length - 1)
            End If

            ' As in the other array overloads, this line is skipped when the filter accepts an
            ' exception, and the function then returns Nothing.
            BearPower = afRet
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
#End Region

#Region "Misc"

    ' ******************************************************************************
    ' (1) CProperty for Language
    ' ******************************************************************************
    <COTLanguageFunctions(),
      CProperty("BETA", "VTIndi110.CBeta", "Indicator", "", "", "", CProperty.enuLongsShorts.eBoth)> _
    Public Function Beta(ByVal nPeriods As Integer, ByVal sRefSymbol As String) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            ' Hands the current symbol's close series, the period and the reference symbol name to
            ' the overload that takes a close array. No price data for sRefSymbol is read in this
            ' function.
            Return Beta(SymbolData.ArrClose, nPeriods, sRefSymbol)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region
#End Region
End Module
