''' <summary>
''' Turns a MACD histogram of closes (fast 30, slow 55, signal 12) into a unitless measure by
''' dividing it by a close and then by a period-dependent full scale from GetFullScale. The instance
''' members pass the class constants, BARS_BACK and the first line's style settings to the shared
''' CalculateDirection, CalculateTransformAll and Plot, which take every period as an argument.
''' CalculateDirection handles one bar by rebuilding the EMAs over a short window that ends at that
''' bar. CalculateTransformAll and the shared Plot take the histogram for the whole series from
''' indMACDHistogram. Both thresholds are zero.
''' </summary>
<Microsoft.VisualBasic.ComClass("C04C6349-1E4C-46C2-B9BF-59FA204E81AB", "4356D1AD-92C0-46EE-95C5-F7B3126852CF")> _
Public Class CMeasureDirectionLT
    Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        InitializeDescription("Trend Change (L)", "TrendChangeL", "The MACD histogram (30, 55, 12) as a fraction of the close, scaled to the bar period.")
    End Sub

#Region "Member Variables and Constants"
    ''' <summary>
    ''' SLOW also sets the length of the window in CalculateDirection, so raising it raises the
    ''' first record Transform can compute.
    ''' </summary>
    Const SLOW As Integer = 55
    Const FAST As Integer = 30
    Const DELAY As Integer = 12
#End Region

    '=========================================================================
    ' Public interface
    '=========================================================================

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                DisplayName = ZenveLor.modLocalize.TL("Trend Change (L)")
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

#Region "Parameters (none)"
    ''' <summary>
    ''' Takes no parameters. Reads return 0 for any index, and writes are ignored.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Zero for both thresholds, so any positive value lies above and any negative value lies
    ''' below.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                PositiveThreshold = 0
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                NegativeThreshold = 0
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function Transform( _
                        ByVal oDP As ZenveLor.CNSDPBase, _
                        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                        ByVal lRec As Integer, _
                        ByVal bCalculateMaxValue As Boolean, _
                        ByVal dLastTick As Date, _
                        ByRef fValue As Single, ByRef fGhostValue As Single _
                    ) As Boolean

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' Returns False when lRec falls inside the warm-up window or an EMA call fails. In
            ' that case fValue is 0.
            Transform = CMeasureDirectionLT.CalculateDirection(SLOW, _
                                                               FAST, _
                                                               DELAY, _
                                                               BARS_BACK, oDP, oIndicators, lRec, _
                                                               bCalculateMaxValue, _
                                                               dLastTick, _
                                                               fValue, _
                                                               fGhostValue)
        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Function

    Public Overrides Function TransformAll( _
                                ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByRef afValues() As Single _
                            ) As Boolean

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            TransformAll = CMeasureDirectionLT.CalculateTransformAll(SLOW, _
                                                                     FAST, _
                                                                     DELAY, _
                                                                     BARS_BACK, oDP, oIndicators, _
                                                                     afValues)
        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the normalised histogram for one bar from only the closes around it. It returns
    ''' True with fValue set, and also fGhostValue when bCalculateMaxValue is set.
    ''' </summary>
    Friend Shared Function CalculateDirection( _
                        ByVal nSLOW As Integer, _
                        ByVal nFAST As Integer, _
                        ByVal nDELAY As Integer, _
                        ByVal nBARS_BACK As Integer, _
                        ByVal oDP As ZenveLor.CNSDPBase, _
                        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                        ByVal lRec As Integer, _
                        ByVal bCalculateMaxValue As Boolean, _
                        ByVal dLastTick As Date, _
                        ByRef fValue As Single, ByRef fGhostValue As Single _
                    ) As Boolean

        ' Get data

        Dim AvgPeriods As Integer
        ' Worked example: if nBARS_BACK were 5, AvgPeriods = 55 + 5 + 1 = 61, and the arrays hold
        ' 62 entries, indexes 0 to 61.
        AvgPeriods = nSLOW + nBARS_BACK + 1

        ' Dim with an upper bound gives AvgPeriods + 1 elements, which matches the count passed to
        ' each indExpMovAvg call.
        Dim afClose(AvgPeriods) As Single
        Dim afFast() As Single
        Dim afSlow() As Single
        Dim afMacd(AvgPeriods) As Single
        Dim afMacdAverage() As Single

        fValue = 0

        ' Requiring lRec > AvgPeriods keeps the first copied index, lRec - AvgPeriods, at 1 or
        ' more. An exit here returns False with fValue 0, and fGhostValue is left as the caller
        ' passed it.
        If lRec <= AvgPeriods Then Exit Function

        Dim nFullScale As Single

        nFullScale = GetFullScale(oDP.Period)

        Dim lTemp As Integer

        ' The window ends at lRec itself. Index AvgPeriods holds the close of lRec, and index 0
        ' holds the close AvgPeriods bars earlier.
        For lTemp = 0 To AvgPeriods
            afClose(lTemp) = oDP.Close(lRec - AvgPeriods + lTemp)
        Next

        ' Each EMA sees only the AvgPeriods + 1 closes in this window, not the full series. A
        ' failed call returns False.
        If Not oIndicators.indExpMovAvg( _
            0, _
            AvgPeriods + 1, _
            afClose, _
            nFAST, _
            afFast _
        ) Then
            Exit Function
        End If

        If Not oIndicators.indExpMovAvg( _
            0, _
            AvgPeriods + 1, _
            afClose, _
            nSLOW, _
            afSlow _
        ) Then
            Exit Function
        End If

        ' MACD line: the fast EMA minus the slow EMA at each window index.
        For lTemp = 0 To AvgPeriods
            afMacd(lTemp) = afFast(lTemp) - afSlow(lTemp)
        Next

        ' Signal line: an EMA of the MACD line over nDELAY bars. The histogram below is the MACD
        ' line minus this line.
        If Not oIndicators.indExpMovAvg( _
            0, _
            AvgPeriods + 1, _
            afMacd, _
            nDELAY, _
            afMacdAverage _
        ) Then
            Exit Function
        End If

        ' Calculate return values

        Dim afItera() As Single
        ReDim afItera(AvgPeriods)

        ' Every element is divided by the latest close in the window, not by its own bar's close.
        ' When that close is 0 the elements stay 0, so fValue becomes 0 and True is still
        ' returned.
        For lTemp = 0 To AvgPeriods
            If afClose(AvgPeriods) <> 0 Then
                afItera(lTemp) = ((afMacd(lTemp) - afMacdAverage(lTemp)) / afClose(AvgPeriods))
            End If
        Next

        ' Worked example: a histogram of 0.6 at a close of 100 gives 0.006. On 15-minute bars the
        ' full scale is 0.006, so fValue is 1.0.
        fValue = afItera(AvgPeriods) / nFullScale
        If bCalculateMaxValue Then
            ' The ghost value is the same measure nBARS_BACK bars before lRec. It stays inside the
            ' window because AvgPeriods includes nBARS_BACK.
            fGhostValue = afItera(AvgPeriods - nBARS_BACK) / nFullScale
        Else
            fGhostValue = 0
        End If
        CalculateDirection = True

    End Function

    ''' <summary>
    ''' Whole-series version. The histogram from indMACDHistogram is divided, bar by bar, by that
    ''' bar's own close and then by the full scale. If the library call fails, it returns False and
    ''' leaves afValues as passed.
    ''' </summary>
    Friend Shared Function CalculateTransformAll( _
                                 ByVal nSLOW As Integer, _
                                 ByVal nFAST As Integer, _
                                 ByVal nDELAY As Integer, _
                                 ByVal nBARS_BACK As Integer, _
                                 ByVal oDP As ZenveLor.CNSDPBase, _
                                 ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                 ByRef afValues() As Single _
                             ) As Boolean

        Dim afClose() As Single
        Dim afMacd() As Single

        afClose = oDP.ArrClose

        If Not oIndicators.indMACDHistogram( _
                0, _
                oDP.NumRec, _
                afClose, _
                nFAST, _
                nSLOW, _
                nDELAY, _
                afMacd _
        ) Then
            Exit Function
        End If

        Dim lTemp As Integer
        Dim nFullScale As Single

        nFullScale = GetFullScale(oDP.Period)

        ReDim afValues(oDP.NumRec - 1)

        For lTemp = 0 To oDP.NumRec - 1
            ' A zero close yields 0 instead of a division by zero.
            If afClose(lTemp) <> 0 Then
                afValues(lTemp) = (afMacd(lTemp) / afClose(lTemp) / nFullScale)
            Else
                afValues(lTemp) = 0
            End If
        Next

        CalculateTransformAll = True

    End Function


    ''' <summary>
    ''' Converts the first line's colour to a Win32 colour integer and forwards it, with the style,
    ''' width and class constants, to the shared Plot.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            CMeasureDirectionLT.Plot(SLOW, _
                                     FAST, _
                                     DELAY, _
                                     BARS_BACK, _
                                     System.Drawing.ColorTranslator.ToWin32(LineColor(0)), _
                                     LineStyle(0), _
                                     LineWidth(0), _
                                     oDP, oIndicators, _
                                     oPlot)
        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the same per-bar series as CalculateTransformAll and draws it across all records. If
    ''' indMACDHistogram fails it exits without plotting.
    ''' </summary>
    Public Overloads Shared Sub Plot( _
                    ByVal nSLOW As Integer, _
                    ByVal nFAST As Integer, _
                    ByVal nDELAY As Integer, _
                    ByVal nBARS_BACK As Integer, _
                    ByVal nLineColor As Integer, _
                    ByVal nLineStyle As ZenveLor.enuLineStyle, _
                    ByVal nLineWidth As Short, _
                   ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                    ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim tlRange1() As Single
            ReDim tlRange1(oDP.NumRec - 1)
            Dim tlRange2() As Single
            ReDim tlRange2(oDP.NumRec - 1)

            Dim afClose() As Single
            Dim afMacd() As Single

            afClose = oDP.ArrClose

            If Not oIndicators.indMACDHistogram( _
                    0, _
                    oDP.NumRec, _
                    afClose, _
                    nFAST, _
                    nSLOW, _
                    nDELAY, _
                    afMacd _
            ) Then
                Exit Sub
            End If

            Dim lTemp As Integer
            Dim nFullScale As Single

            nFullScale = GetFullScale(oDP.Period)

            ' The histogram is normalised in place, and both range arrays receive identical copies
            ' of each value.
            For lTemp = 0 To oDP.NumRec - 1
                If afClose(lTemp) <> 0 Then
                    afMacd(lTemp) = (afMacd(lTemp) / afClose(lTemp)) / nFullScale
                Else
                    afMacd(lTemp) = 0
                End If
                tlRange1(lTemp) = afMacd(lTemp)
                tlRange2(lTemp) = afMacd(lTemp)
            Next

            ' The range arrays are filled before PlotFullScaleAuto and passed again to
            ' PlotFullIndicator, so both calls see the same data.
            oPlot.PlotFullScaleAuto(tlRange1, tlRange2)

            oPlot.PlotFullIndicator( _
                    0, _
                    oDP.NumRec - 1, _
                    afMacd, _
                    nLineColor, _
                    nLineStyle, _
                    nLineWidth, _
                    tlRange1, tlRange2 _
            )

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Sub

#Region "Calculation Functions"
    ''' <summary>
    ''' Returns the divisor that maps the close-relative histogram onto the plotted scale. It is
    ''' chosen by bar periodicity and, for minutes, by compression.
    ''' </summary>
    Private Shared Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        Dim bUseCalculated As Boolean
        ' Time-based periods that are not calculated use their own periodicity and compression.
        ' All other periods use the base values.
        bUseCalculated = oPeriod.TimeBased AndAlso Not oPeriod.Calculated
        Dim nPeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short
        If bUseCalculated Then
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            nPeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If
        If nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodDaily Then
            GetFullScale = 0.024
        ElseIf nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodTicks Then
            GetFullScale = 0.001
        ElseIf nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodMinutes Then
            ' Only 1, 5, 15, 30 and 60 minutes have their own value. For example, 10-minute bars
            ' get 0.008.
            Select Case nCompression
                Case 1
                    GetFullScale = 0.001
                Case 5
                    GetFullScale = 0.003
                Case 15
                    GetFullScale = 0.006
                Case 30
                    GetFullScale = 0.008
                Case 60
                    GetFullScale = 0.014
                Case Else
                    GetFullScale = 0.008
            End Select
        Else
            ' Any periodicity other than daily, ticks or minutes uses the daily value of 0.024.
            GetFullScale = 0.024
        End If
    End Function
#End Region

End Class
