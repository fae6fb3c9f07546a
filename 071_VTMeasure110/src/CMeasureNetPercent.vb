' Computes the percentage change of the close over a set number of bars, divided by a scale factor
' that depends on the bar periodicity. Transform works on one record. For the last bar of daily
' data it takes its base value from CalculateTimeRatio instead of a plain earlier close, and it
' can produce a ghost value by calling itself once for an earlier record. TransformAll computes
' the whole series from plain closes, and Plot draws it from the first record that has a full
' lookback. The bar count mnNumBars, set through Parameter, is the state both paths share, and
' GetFullScale supplies the divisor.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.CUtility
Imports System.Math
Imports System.Drawing
Imports System.Runtime.InteropServices


<ComClass("61B3B1BF-4DD4-4C3B-9121-B98E60738B43", "528EA474-C020-4EE3-A6FA-3931940559E9")> _
Public Class CMeasureNetPercent
    Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        InitializeDescription("Net Percentage Change", "NetPercent", "The percent change of the close over the periods, scaled to the bar period.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {1})
        ' mnNumBars starts at 0 as a field, so the default of 1 is also written through the
        ' Parameter setter.
        Parameter(0) = 1
    End Sub

    ''' <summary>
    ''' Number of bars between the current close and the close it is compared with; it is set only
    ''' through Parameter(0).
    ''' </summary>
    Private mnNumBars As Integer

    Public Overrides ReadOnly Property _
      DisplayName() As String
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try

                Return TL("Net Percentage Change")


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
    End Property

    Public Overrides Property _
      Parameter(ByVal nParameter As Short) As Single
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try

                ' Any index other than 0 falls out of the Select, and the getter then returns 0.
                Select Case nParameter
                    Case 0
                        Return mnNumBars
                End Select


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
        Set(ByVal nValue As Single)
            Select Case nParameter
                ' The Single is rounded to Integer on assignment, with ties to even under Option
                ' Strict Off, so 2.5 stores 2.
                Case 0 : mnNumBars = nValue
                Case Else

            End Select
        End Set
    End Property


    Public Overrides ReadOnly Property _
      PositiveThreshold() As Single
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try

                Return 0


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property _
      NegativeThreshold() As Single
        Get
            Dim strNativeErrorStack As String = String.Empty

            Try

                Return 0


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
            End Try
        End Get
    End Property

    Public Overrides Function Transform( _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
    ByVal lRec As Integer, _
    ByVal bCalculateMaxValue As Boolean, _
    ByVal dLastTick As Date, _
    ByRef fValue As Single, _
    ByRef fGhostValue As Single) As Boolean

        Dim strNativeErrorStack As String = String.Empty

        Try

            Dim fRangeClose As Single
            Dim fMultiplier As Single
            Dim fOldClose As Single
            Dim oPeriod As ZenveLor.INSTradePeriodPC

            ' Cleared first so that every early exit, and a zero close below, leaves the output at
            ' 0.
            fValue = 0

            ' Needs mnNumBars earlier records: with mnNumBars 1, record 0 returns False.
            If lRec - mnNumBars < 0 Then
                Transform = False
                Exit Function
            End If


            fRangeClose = oDP.Close(lRec)

            ' Outside the last record, or on any non-daily periodicity, the comparison close is
            ' simply the one mnNumBars back.
            If (lRec < oDP.NumRec - 1) Or (oDP.Periodicity <> ZenveLor.enuPeriodicity.enuPeriodDaily) Then
                fOldClose = oDP.Close(lRec - mnNumBars)
            Else
                ' This branch also reads one close further back, so it needs one more earlier
                ' record than the plain branch: with mnNumBars 1, lRec must be at least 2.
                If lRec - mnNumBars < 1 Then
                    Transform = False
                    Exit Function
                End If

                oPeriod = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)
                ' For the last daily bar the base value comes from CalculateTimeRatio. It is given
                ' the trade period, the date of the comparison bar, the last tick time, and the
                ' closes at lRec-mnNumBars-1 and lRec-mnNumBars.
                fOldClose = CalculateTimeRatio(oPeriod, oDP.ArrDate(lRec - mnNumBars), dLastTick, oDP.Close(lRec - mnNumBars - 1), oDP.Close(lRec - mnNumBars))
            End If

            ' A zero current or base close skips both the calculation and the ghost update, but
            ' the function still returns True with fValue 0.
            If fRangeClose <> 0 And fOldClose <> 0 Then
                fMultiplier = GetFullScale(oDP.Period)

                ' Example on daily data, where the scale is 10: a close of 105 against 100 gives
                ' 100*5/100/10 = 0.5.
                fValue = 100 * (fRangeClose - fOldClose) / fOldClose / fMultiplier

                ' The nested call passes False, so it computes only the value BARS_BACK records
                ' earlier and recurses no further.
                If bCalculateMaxValue Then
                    Dim unused As Single = 0
                    Transform(oDP, oIndicators, lRec - BARS_BACK, False, dLastTick, fGhostValue, unused)
                Else
                    fGhostValue = 0
                End If
            End If

            Transform = True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
            ' After logging, Transform returns False unless an earlier line has already assigned
            ' its result.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
        End Try
    End Function

    Public Overrides Function TransformAll( _
              ByVal oDP As ZenveLor.CNSDPBase, _
              ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
              ByRef afValues() As Single) As Boolean

        Dim strNativeErrorStack As String = String.Empty

        Try

            Dim i As Integer
            Dim fClose() As Single
            Dim fMultiplier As Single


            ' Needs at least mnNumBars records; when this check fails, afValues is not resized.
            If oDP.NumRec < mnNumBars Then TransformAll = False : Exit Function
            fMultiplier = GetFullScale(oDP.Period)
            fClose = oDP.ArrClose
            ' ReDim zeroes the array, so entries before mnNumBars, and those whose older close is
            ' 0, stay 0.
            ReDim afValues(oDP.NumRec - 1)

            ' Unlike Transform, the last bar of daily data is computed here from the plain close,
            ' with no time-ratio adjustment.
            For i = mnNumBars To oDP.NumRec - 1
                If fClose(i - mnNumBars) <> 0 Then
                    afValues(i) = 100 * (fClose(i) - fClose(i - mnNumBars)) / fClose(i - mnNumBars) / fMultiplier
                End If
            Next


            TransformAll = True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
        End Try
    End Function


    Public Overrides Sub Plot( _
      ByVal oDP As ZenveLor.CNSDPBase, _
      ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
      ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim strNativeErrorStack As String = String.Empty

        Try

            Dim afValues() As Single

            If TransformAll(oDP, oIndicators, afValues) Then
                oPlot.PlotFullScaleAuto(afValues, afValues)
                ' Drawing starts at mnNumBars, skipping the leading entries that had no earlier
                ' close to compare with.
                oPlot.PlotFullIndicator(mnNumBars, oDP.NumRec - 1, afValues, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), _
                     LineWidth(0), afValues, afValues)
            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeErrorStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorStack)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the divisor applied to the percentage change, chosen from the periodicity and the
    ''' compression.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        Dim eRetVal As Single
        Dim ePeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short
        Dim eCalculatedDataUsed As Integer

        ' Time-based periods that are not calculated use their own periodicity and compression;
        ' all others fall back to the base periodicity and base compression.
        Select Case oPeriod.TimeBased AndAlso Not oPeriod.Calculated
            Case True : eCalculatedDataUsed = 1
            Case Else : eCalculatedDataUsed = 0
        End Select

        ' The Integer flag acts as a Boolean here: 1 is True and 0 is False.
        If eCalculatedDataUsed Then
            ePeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            ePeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If

        ' Every periodicity from yearly down to minutes, and any unlisted one, gets 10; seconds
        ' get 0.5.
        Select Case ePeriodicity
            Case ZenveLor.enuPeriodicity.enuPeriodYearly : eRetVal = 10
            Case ZenveLor.enuPeriodicity.enuPeriodMonthly : eRetVal = 10
            Case ZenveLor.enuPeriodicity.enuPeriodWeekly : eRetVal = 10
            Case ZenveLor.enuPeriodicity.enuPeriodDaily : eRetVal = 10
            Case ZenveLor.enuPeriodicity.enuPeriodMinutes : eRetVal = 10
            Case ZenveLor.enuPeriodicity.enuPeriodSeconds : eRetVal = 0.5
            Case ZenveLor.enuPeriodicity.enuPeriodTicks
                ' Tick bars depend on compression: 3 ticks gives 0.5, and 10 ticks gives 2.
                If nCompression < 5 Then eRetVal = 0.5 Else eRetVal = 2
            Case Else
                eRetVal = 10
        End Select

        GetFullScale = eRetVal


    End Function

End Class
