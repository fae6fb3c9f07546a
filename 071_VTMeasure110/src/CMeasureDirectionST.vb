' Supplies the shorter-period twin of the medium measurement: the constants 15, 8 and 9 and
' modGUIDs.BARS_BACK are forwarded to the shared routines in CMeasureDirectionLT, so this class
' only chooses periods and labels. Every member uses the same guard. The catch clause applies only
' if modOTError.FilterNativeException approves the exception, and the exception is then logged
' through modOTError.LogError while the member yields its default value. An exception the filter
' rejects propagates outward instead. The ghost offset in BARS_BACK is read at each call, so it
' reflects whatever CMeasureLib.InitError last stored.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The first GUID is the COM class ID and the second the interface ID; they must stay stable for
''' registered clients to keep finding this class.
''' </summary>
<ComClass("91C2FFCF-4D7C-4131-8F00-703706793AD8", "242BDA8E-5CB0-40C1-A996-E81A6153DCB4")>
Public Class CMeasureDirectionST
    Inherits CMeasurementBase

    Public Sub New()
        ' The text "(8, 15, 9)" mirrors FAST, SLOW and DELAY, so any change to the constants
        ' should be repeated here.
        InitializeDescription("Trend Change (S)", "TrendChangeS", "The MACD histogram (8, 15, 9) as a fraction of the close, scaled to the bar period.")
    End Sub

#Region "VTrader"
    ''' <summary>
    ''' The order passed to CMeasureDirectionLT is always SLOW, FAST, DELAY; Transform, TransformAll
    ''' and Plot must agree or their outputs would disagree.
    ''' </summary>
    Const SLOW As Integer = 15
    Const FAST As Integer = 8
    Const DELAY As Integer = 9

    Public Overrides ReadOnly Property DisplayName() As String
        Get

            ' Kept outside the Try so that the filter call and the log message share one variable
            ' holding the native details.
            Dim sNativeInfo As String = String.Empty

            Try
                ' The label is handed to TL; if an exception is caught the property returns
                ' Nothing, since no value was set.
                DisplayName = TL("Trend Change (S)")
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The getter assigns nothing and so yields 0 for any index, and assignments are dropped; this
    ''' measure's only settings are the constants.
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
                ' The positive and negative thresholds are both constant zero, the same as in the
                ' medium-period class.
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
            ' CalculateDirection sets the result and both ByRef outputs for lRec. If it throws and
            ' the filter accepts, Transform returns False, and the outputs may hold partial
            ' values.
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
            ' Computes the full array in a single shared call. A caught exception makes
            ' TransformAll False, and afValues may already have been changed by the routine.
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
            ' The first line's style settings from CMeasurementBase are used, with the colour
            ' converted by ColorTranslator.ToWin32 to the integer form the shared Plot expects.
            Call CMeasureDirectionLT.Plot(SLOW, FAST, DELAY, modGUIDs.BARS_BACK, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region
End Class
