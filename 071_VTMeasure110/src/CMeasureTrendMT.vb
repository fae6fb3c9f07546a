' Computes the same MACD-over-close trend measure with periods 12 and 26. All computing and
' drawing is delegated to the shared helpers on CMeasureTrendLT, which receive this class's
' periods and its own full-scale factor. Compared with that class, only the constants, the labels
' and the 5- and 15-minute scales (0.03 instead of 0.02) differ. A change to the formula therefore
' belongs in the shared helpers, where it reaches both measures, while a change to the scale table
' must be made in both GetFullScale copies.
Option Explicit On

Imports System.Drawing
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' These GUIDs differ from the long-trend class, so COM can register both classes side by side.
''' </summary>
<ComClass("2C344F9D-91BB-4314-80B8-F18C7B17CF19", "2D340991-89E1-4661-8E8F-5C5147AE71D9")> Public Class CMeasureTrendMT
    Inherits CMeasurementBase

    Public Sub New()
        ' The description's MACD periods must match SLOW and FAST.
        InitializeDescription("Trend (M)", "TrendM", "The MACD (12, 26) as a fraction of the close, scaled to the bar period.")
    End Sub

    ''' <summary>
    ''' The helper passes these to indMACD fast first, then slow.
    ''' </summary>
    Const SLOW As Integer = 26
    Const FAST As Integer = 12

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' If TL throws and the exception is caught, the property returns Nothing.
                DisplayName = ZenveLor.modLocalize.TL("Trend (M)")
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try


        End Get
    End Property

    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                ' There are no cases, so every index reads as 0, and the setter ignores writes.
                Select Case nParameter

                End Select

            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Single)

        End Set
    End Property

    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                PositiveThreshold = 0.0!

            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                NegativeThreshold = 0.0!

            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get

    End Property


    Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                        ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            ' Uses this class's own scale table, not the one in CMeasureTrendLT.
            Dim FullScale As Single = GetFullScale(oDP.Period)

            ' The helper sets fValue to 0 on a MACD failure or a zero close. On a caught exception
            ' this returns False, the default.
            Return CMeasureTrendLT.CalculateTrend(SLOW, FAST, BARS_BACK, FullScale, oDP, oIndicators, lRec, bCalculateMaxValue, dLastTick, fValue, fGhostValue)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function


    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim FullScale As Single = GetFullScale(oDP.Period)

            ' If the MACD fails, afValues is left as the caller passed it.
            Return CMeasureTrendLT.CalculateTransformAll(SLOW, FAST, BARS_BACK, FullScale, oDP, oIndicators, afValues)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim FullScale As Single = GetFullScale(oDP.Period)
            ' The shared Plot overload computes the series with this class's periods and scale,
            ' and draws it with the first line's colour, style and width.
            CMeasureTrendLT.Plot(SLOW, FAST, FullScale, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' A copy of the long-trend table with its own minute values. Example: a 15-minute bar gives
    ''' 0.03, so a MACD-to-close ratio of 0.0015 becomes 0.05.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As IPeriod) As Single
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

        ' Periods that are calculated or not time-based fall back to their base periodicity and
        ' compression.
        If oPeriod.TimeBased AndAlso Not oPeriod.Calculated Then
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            nPeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If

        Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodYearly
                Return 0.2!
            Case enuPeriodicity.enuPeriodMonthly
                Return 0.2!
            Case enuPeriodicity.enuPeriodWeekly
                Return 0.2!
            Case enuPeriodicity.enuPeriodDaily
                Return 0.2!
            Case enuPeriodicity.enuPeriodHours
                Return 0.2!
            Case enuPeriodicity.enuPeriodTicks
                Return 0.01!
            Case enuPeriodicity.enuPeriodMinutes
                ' Compressions without a case, such as 10 or 120 minutes, get 0.04.
                Select Case nCompression
                    Case 1
                        Return 0.01!
                    Case 5
                        Return 0.03!
                    Case 15
                        Return 0.03!
                    Case 30
                        Return 0.04!
                    Case 60
                        Return 0.06!
                    Case Else
                        Return 0.04!
                End Select
            Case Else
                Return 0.2!
        End Select

    End Function

End Class
