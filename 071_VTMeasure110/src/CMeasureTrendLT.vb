' Measures trend as the MACD of the closing prices, divided by the close and then by a full-scale
' factor chosen from the bar period. Transform rates one bar, and can add a ghost value from some
' bars back. TransformAll fills a whole series, and Plot draws it. Each of these first calls
' GetFullScale and then a shared helper, which the medium-trend class also calls with its own
' periods and scale. The overridden getters and methods catch exceptions that pass the
' native-exception filter and log them with the native info instead of rethrowing.
Option Explicit On

Imports System.Drawing
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' ComClass takes the class GUID and then the interface GUID; COM clients that already use this
''' class depend on both staying the same.
''' </summary>
<ComClass("E527F993-B48E-4715-9088-23603FF5B456", "B4A1EE50-1381-4F38-8CCD-C6CF6FE0B489")> Public Class CMeasureTrendLT
    Inherits CMeasurementBase

    Public Sub New()
        ' The description names the MACD periods, so it must stay in step with SLOW and FAST
        ' below.
        InitializeDescription("Trend (L)", "TrendL", "The MACD (30, 55) as a fraction of the close, scaled to the bar period.")
    End Sub

    ''' <summary>
    ''' indMACD receives these fast first, then slow; the shared helpers keep that order.
    ''' </summary>
    Const SLOW As Integer = 55
    Const FAST As Integer = 30

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' If TL throws and the exception is caught, the property returns Nothing, because
                ' no value is ever assigned.
                DisplayName = ZenveLor.modLocalize.TL("Trend (L)")
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' There are no cases, so every index reads as 0, and the setter below ignores
                ' writes; this measure has no adjustable parameters.
                Select Case nParameter

                End Select
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

            Exit Property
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
            ' The scale depends only on the period, so it is looked up again on each call.
            Dim FullScale As Single = GetFullScale(oDP.Period)

            ' If an exception is caught here, the function result stays at its default, False.
            Return CalculateTrend(SLOW, FAST, BARS_BACK, FullScale, oDP, oIndicators, lRec, bCalculateMaxValue, dLastTick, fValue, fGhostValue)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim fFullScale As Single = GetFullScale(oDP.Period)

            Return CalculateTransformAll(SLOW, FAST, BARS_BACK, fFullScale, oDP, oIndicators, afValues)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    'now track this periodicity command with the standard measurement indcator command
    Friend Shared Function CalculateTrend(ByVal nSLOW As Integer, ByVal nFAST As Integer, ByVal nBARS As Integer, ByVal fFullScale As Single, _
            ByVal oDP As CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                        ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        ' Reset first, so a failed MACD call or a zero close leaves fValue at 0.
        fValue = 0.0!

        'now track this periodicity command with the standard measurement indcator command
        Dim Close() As Single = oDP.ArrClose

        'MACD is a better basis for trend measurement
        Dim afMACD() As Single
        ' When indMACD reports failure, Exit Function returns the Boolean default, False, with
        ' fValue already 0.
        If Not oIndicators.indMACD(0, oDP.NumRec, Close, nFAST, nSLOW, afMACD) Then
            Exit Function
        End If

        ' A zero close is skipped to avoid dividing by zero. Example for daily bars: MACD 0.5 and
        ' close 50 give 0.01, and 0.01 divided by the 0.2 scale gives 0.05.
        If Close(lRec) <> 0.0! Then
            fValue = afMACD(lRec) / Close(lRec) / fFullScale
        End If

        'be sure to compensate for the max
        If bCalculateMaxValue AndAlso lRec - nBARS >= 0 AndAlso Close(lRec - nBARS) <> 0.0! Then
            fGhostValue = afMACD(lRec - nBARS) / Close(lRec - nBARS) / fFullScale
        Else
            fGhostValue = 0.0!
        End If

        Return True
    End Function

    'the following routine transforms an entire data series into an array of measurement values
    Friend Shared Function CalculateTransformAll(ByVal nSLOW As Integer, ByVal nFAST As Integer, ByVal nBARS As Integer, ByVal fFullScale As Single, _
        ByVal oDP As CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean

        'now track this periodicity command with the standard measurement indcator command
        Dim Close() As Single = oDP.ArrClose
        'MACD is a better basis for trend measurement
        Dim afMACD() As Single
        If Not oIndicators.indMACD(0, oDP.NumRec, Close, nFAST, nSLOW, afMACD) Then
            Exit Function
        End If

        ' The ReDim comes after the MACD call succeeds, so a failure leaves the caller's array as
        ' it was. The new array starts at zero, so bars with a zero close stay 0.
        ReDim afValues(oDP.NumRec - 1)
        Dim lRec As Integer

        ' Same formula as CalculateTrend, applied to every record with no ghost values.
        For lRec = 0 To oDP.NumRec - 1
            If Close(lRec) <> 0.0! Then
                afValues(lRec) = afMACD(lRec) / Close(lRec) / fFullScale
            End If
        Next

        Return True

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim FullScale As Single = GetFullScale(oDP.Period)
            ' Only the first line's colour, style and width are used; ColorTranslator.ToWin32
            ' turns the colour into the integer the plot call expects.
            Plot(SLOW, FAST, FullScale, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    Public Overloads Shared Sub Plot(ByVal nSLOW As Integer, ByVal nFAST As Integer, ByVal fFullScale As Single, ByVal nLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Sized to the record count and zero-filled, so bars with a zero close plot as 0.
            Dim afValues(oDP.NumRec - 1) As Single

            'MACD is a better basis for trend measurement
            Dim afClose() As Single = oDP.ArrClose, afMACD() As Single

            ' If the MACD fails, nothing is plotted.
            If Not oIndicators.indMACD(0, oDP.NumRec, afClose, nFAST, nSLOW, afMACD) Then
                Exit Sub
            End If

            Dim iRec As Integer
            For iRec = 0 To oDP.NumRec - 1
                If afClose(iRec) <> 0.0! Then
                    afValues(iRec) = afMACD(iRec) / afClose(iRec) / fFullScale
                End If

            Next

            ' The same value array is passed for every series argument of both plot calls.
            oPlot.PlotFullScaleAuto(afValues, afValues)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afValues, nLineColor, nLineStyle, nLineWidth, afValues, afValues)

        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Time-based periods that are not calculated use their own periodicity and compression; all
    ''' others use the base period's. Day-scale periods and unknown periodicities give 0.2, and
    ''' ticks give 0.01. Minutes depend on the compression: a 5-minute bar gives 0.02, so a
    ''' MACD-to-close ratio of 0.001 becomes 0.05. Compressions without a case, such as 10, fall to
    ''' 0.04.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As IPeriod) As Single

        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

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
                ' Only 1, 5, 15, 30 and 60 minutes have their own values.
                Select Case nCompression
                    Case 1
                        Return 0.01!
                    Case 5
                        Return 0.02!
                    Case 15
                        Return 0.02!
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
