' Supplies a measurement that passes the fixed periods 26, 12 and 9, plus the shared
' modGUIDs.BARS_BACK value, to shared routines of CMeasureDirectionLT, which do the calculating
' and plotting. Each member wraps its work in the same Try block, whose Catch runs only when
' modOTError.FilterNativeException accepts the exception. An accepted exception is logged and the
' member returns its type's default value; any other exception reaches the caller. BARS_BACK is
' set from the command line in CMeasureLib.InitError, so that call has to come first for a ghost
' setting to apply here.
Imports System.Runtime.InteropServices
Imports ZenveLor


''' <summary>
''' ComClass takes the COM class ID first and then the interface ID; changing either one breaks
''' existing registrations and the callers bound to them.
''' </summary>
<ComClass("CE040EF4-5231-4D26-8FE2-DD5E538248E0", "17581BDE-F35B-4612-9BC7-6F132B99BCB5")> _
Public Class CMeasureDirectionMT
   Inherits CMeasurementBase

    Public Sub New()
        ' The description quotes (12, 26, 9), matching FAST, SLOW and DELAY below, so edit the
        ' text and the constants together.
        InitializeDescription("Trend Change (M)", "TrendChangeM", "The MACD histogram (12, 26, 9) as a fraction of the close, scaled to the bar period.")
    End Sub

#Region "VTrader"
    ''' <summary>
    ''' These go to every CMeasureDirectionLT call positionally, in the order SLOW, FAST, DELAY, so
    ''' the three calls must keep that order.
    ''' </summary>
    Const SLOW As Integer = 26
    Const FAST As Integer = 12
    Const DELAY As Integer = 9


    Public Overrides ReadOnly Property DisplayName() As String
        Get

            ' Declared before the Try so that the same variable is passed to FilterNativeException
            ' in the filter and then appended to the logged stack text.
            Dim sNativeInfo As String = String.Empty

            Try
                ' On a caught exception nothing is assigned, so the property returns Nothing.
                DisplayName = TL("Trend Change (M)")
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Nothing is assigned in the getter, so it returns 0 for every nParameter, and the setter
    ''' ignores Value; the periods come only from the constants above.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As Single)

        End Set
    End Property

    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get

            Dim sNativeInfo As String = String.Empty

            Try
                ' Both thresholds are fixed at 0 and do not depend on the data.
                PositiveThreshold = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get

            Dim sNativeInfo As String = String.Empty

            Try
                NegativeThreshold = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

   Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, _
                                         ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                         ByVal lRec As Integer, _
                                         ByVal bCalculateMaxValue As Boolean, _
                                         ByVal dLastTick As Date, _
                                         ByRef fValue As Single, _
                                         ByRef fGhostValue As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            ' The Boolean result, fValue and fGhostValue all come from CalculateDirection for
            ' record lRec. After a caught exception Transform is False, and the ByRef outputs keep
            ' whatever was last written to them.
            Transform = CMeasureDirectionLT.CalculateDirection(SLOW, FAST, DELAY, modGUIDs.BARS_BACK, oDP, oIndicators, lRec, bCalculateMaxValue, dLastTick, fValue, fGhostValue)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

   Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, _
                                            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                            ByRef afValues() As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            ' One call fills afValues for the whole series with the same periods. Because the
            ' array is ByRef, the shared routine may replace it, and a caught exception leaves the
            ' result False.
            TransformAll = CMeasureDirectionLT.CalculateTransformAll(SLOW, FAST, DELAY, modGUIDs.BARS_BACK, oDP, oIndicators, afValues)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim sNativeInfo As String = String.Empty

        Try
            ' Index 0 selects the first line's colour, style and width from the base class, and
            ' ToWin32 turns the .NET colour into the Win32 integer form that the shared Plot
            ' receives.
            Call CMeasureDirectionLT.Plot(SLOW, FAST, DELAY, modGUIDs.BARS_BACK, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region

End Class
