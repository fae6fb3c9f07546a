Option Explicit On
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Volatility breakout measurement: scores the close against a band around the median EMA, then
''' divides by a bar-size scale. Public members log exceptions and return the type default (False, 0
''' or Nothing) rather than rethrowing.
''' </summary>
<ComClass("B9C9B453-6B64-4A24-AE5D-69745615CACB", "7806EDD9-5797-4D5E-BD9B-C31FF24EF08F")> _
Public Class CMeasureVolatilityBreak
    Inherits CMeasurementBase

    Public Sub New()
        InitializeDescription("Volatility Breakout", "VolatilityBreak", "The close less the median EMA of the 15-bar channel midpoint, over the channel height.")
    End Sub

    '-----------------------------
    'CONSTANTS:
    '-----------------------------
    Private Const VTYNUMPERIODS = 15
    Private Const MEDIANNUMPERIODS As Integer = 5

    '-----------------------------
    'MEMBER VARIABLES:
    '-----------------------------
    Dim moPicture As IOTPicture
    Dim moDP As IOTDP
    Dim mlScale As Integer
    '-----------------------------
    'EXTERNAL INTERFACE:
    '-----------------------------

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Const sPROCEDURE_NAME As String = "DisplayName"
            Dim sNativeStack As String = String.Empty

            Try
                '+++ VB/Rig Begin Push +++
                DisplayName = TL("Volatility Breakout")
                '--- VB/Rig End Pop ---
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Const sPROCEDURE_NAME As String = "Parameter"
            Dim sNativeStack As String = String.Empty

            Try

            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
        End Set
    End Property
    ''' <summary>
    ''' With a full scale of 1 the band edge itself scores 0.2, so +0.25 is only crossed once the
    ''' close is outside the band.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Const sPROCEDURE_NAME As String = "PositiveThreshold"
            Dim sNativeStack As String = String.Empty

            Try
                '+++ VB/Rig Begin Push +++
                PositiveThreshold = 0.25
                '--- VB/Rig End Pop ---
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Const sPROCEDURE_NAME As String = "NegativeThreshold"
            Dim sNativeStack As String = String.Empty

            Try
                '+++ VB/Rig Begin Push +++
                NegativeThreshold = -0.25
                '--- VB/Rig End Pop ---
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Const sPROCEDURE_NAME As String = "Transform"
        Dim sNativeStack As String = String.Empty

        Try
            '-------------------------------------------------------------------
            ' Purpose: Scale value into [-1.0, 0, 1.0]
            ' CVBO = AVBO / VOLATILITY
            '   where AVBO = (CLOSE - MedianMidPoint(n)) and
            '   MedianMidPoint is the medianEMA of (Close-(HHV(n)+LLV(n))/2, 5)
            '   and VOLATILITY = (HHV(Close, n)-LLV(Close,n)), n=15
            '-------------------------------------------------------------------

            '+++ VB/Rig Begin Push +++
            fValue = 0
            '--- VB/Rig End Pop ---

            'Need 15 records
            If lRec < VTYNUMPERIODS Then
                '+++ VB/Rig Begin Push +++
                Transform = False
                '--- VB/Rig End Pop ---
                Exit Function
            End If

            Dim nFullScalePeakToPeak As Single
            nFullScalePeakToPeak = GetFullScale(oDP.Period)


            Dim pfCalculations() As Single   'parameter for Calculations functions
            Dim oPicPriceCalc, oMedianCalc As INSCalculations 'Pic Price Calc contains our HHV and LLV calculations, MedianCalc contains our Median

            Dim oDPBase As COTDPBase 'I use this copy of reference to oDP so I can use GetDPCalculation

            'BASE MEASUREMENTS: ------
            Const EMA_PERIODS As Single = 5       '# of periods for our MedianEMA calculation
            Const MID_PERIODS As Single = 15      '# of periods for our Volatility and AVBO measurement(HHV and LLV)
            Dim fVolatility As Single 'Volatility measurement for period
            Dim fMedianMidpoint As Single 'MedianEMA of the midpoint for a given period
            Dim CloseVal As Single 'value of close for calculations

            CloseVal = oDP.Close(lRec)

            oDPBase = oDP

            ReDim pfCalculations(0)


            pfCalculations(0) = MID_PERIODS       '# of periods to calculate
            ' fVolatility below is read from this 15-period CloseRecentLLV calculation on the
            ' close.
            oPicPriceCalc = oDPBase.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeVolatility, enuTerm.enuTermNone, pfCalculations) 'LLV
            ReDim pfCalculations(0)
            pfCalculations(0) = EMA_PERIODS  '# of periods to calculate
            oMedianCalc = oDPBase.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeMedian, enuTerm.enuTermNone, pfCalculations)

            ' Past records and non-intraday data use the stored calculation values. Only the last
            ' record of intraday data goes through CalculateTimeRatio with the previous and
            ' current values. lRec - 1 is valid there because lRec is at least 15.
            If (lRec < oDP.NumRec - 1) Or (oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes) Then
                fVolatility = oPicPriceCalc.SingleData(0, lRec)
                fMedianMidpoint = oMedianCalc.SingleData(0, lRec)
            Else
                Dim oThisPeriod As INSTradePeriodPC
                oThisPeriod = oDP.TradePeriod(oDP.Periodicity, oDP.Compression)
                fVolatility = CUtility.CalculateTimeRatio(oThisPeriod, oDP.Date(lRec), dLastTick, oPicPriceCalc.SingleData(0, lRec - 1), oPicPriceCalc.SingleData(0, lRec))
                fMedianMidpoint = CUtility.CalculateTimeRatio(oThisPeriod, oDP.Date(lRec), dLastTick, oMedianCalc.SingleData(0, lRec - 1), oMedianCalc.SingleData(0, lRec))
            End If

            ' A zero band width would divide by zero, so the score is 0.
            If fVolatility = 0 Then
                fValue = 0
            Else
                ' Inside the band the slope is 0.2 per band width. Beyond the band an extra 0.8
                ' per band width is added, so the curve is continuous at the edge and steeper
                ' outside. Example: median 100 and band 5 give 0.12 for a close of 103, 0.2 for
                ' 105, and 0.4 + 0.8 = 1.2 for 110. The lower branch mirrors this.
                If CloseVal >= (fMedianMidpoint + fVolatility) Then
                    fValue = 0.2 * (CloseVal - fMedianMidpoint) / fVolatility + 0.8 * (CloseVal - (fMedianMidpoint + fVolatility)) / fVolatility
                ElseIf CloseVal <= (fMedianMidpoint - fVolatility) Then
                    fValue = 0.2 * (CloseVal - fMedianMidpoint) / fVolatility + 0.8 * (CloseVal - (fMedianMidpoint - fVolatility)) / fVolatility
                Else
                    fValue = 0.2F * (CloseVal - fMedianMidpoint) / fVolatility
                End If

            End If
            ' Values outside the band can still exceed 1 after this division. Example: 1.2 stays
            ' 1.2 on EOD bars and becomes 0.12 on 1-minute bars.
            fValue = fValue / nFullScalePeakToPeak 'get it to fit in - 1/ +1 
            ' The ghost value is this same measurement taken BARS_BACK records earlier. If that
            ' record is below 15, the inner call returns False and the ghost value stays 0,
            ' because fValue is zeroed before the guard. The inner call's return value is ignored.
            If bCalculateMaxValue Then
                '+++ VB/Rig Begin Push +++
                Transform(oDP, oIndicators, lRec - BARS_BACK, False, dLastTick, fGhostValue, Nothing)
                '--- VB/Rig End Pop ---
            Else
                fGhostValue = 0
            End If
            '+++ VB/Rig Begin Push +++
            Transform = True
            '--- VB/Rig End Pop ---

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Whole-series version of Transform using the same band formula, so keep the two in step. It
    ''' has no 15-record guard and no CalculateTimeRatio step, so the last intraday record uses the
    ''' current calculation value as it is.
    ''' </summary>
    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Const sPROCEDURE_NAME As String = "TransformAll"
        Dim sNativeStack As String = String.Empty

        Try

            Dim adClose() As Single 'we feed in close into our calc call

            adClose = oDP.ArrClose

            ReDim afValues(oDP.NumRec - 1)

            Dim fFullScalePeakToPeak As Single
            fFullScalePeakToPeak = GetFullScale(oDP.Period)

            'BASE MEASUREMENTS: ------
            Dim pfCalculations() As Single   '# of periods to calculate
            Dim adVolatility() As Single 'Volatility measurement for period
            Dim adMedianMidpoint() As Single 'MedianEMA of the midpoint for a given period
            Dim oCalculation As CCalculationsBase 'a Calculation object needed to get our values 


            ReDim pfCalculations(0)

            Dim lRecNum As Integer 'the record we are doing calculations on
            Const EMA_PERIODS As Single = 5       '# of periods for our MedianEMA calculation
            Const MID_PERIODS As Single = 15      '# of periods for our Volatility and AVBO measurement(HHV and LLV)

            pfCalculations(0) = MID_PERIODS       '# of periods to calculate
            oCalculation = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeVolatility, enuTerm.enuTermNone, pfCalculations) 'LLV
            adVolatility = oCalculation.ArraySingleData(0)   'need to assign our first calculation

            ReDim pfCalculations(0)
            pfCalculations(0) = EMA_PERIODS  '# of periods to calculate
            oCalculation = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeMedian, enuTerm.enuTermNone, pfCalculations)
            adMedianMidpoint = oCalculation.ArraySingleData(0)

            'NOW DO CALCULCATION PER REC!!!!
            For lRecNum = 0 To oDP.NumRec - 1
                ' Same zero-width guard as Transform.
                If adVolatility(lRecNum) = 0 Then
                    afValues(lRecNum) = 0
                ElseIf adClose(lRecNum) >= (adMedianMidpoint(lRecNum) + adVolatility(lRecNum)) Then
                    'Here the Price is above the (median ema + volatility)
                    'we get it to be 0.2 * normal % -- to 0.8* exponentialized  % 
                    afValues(lRecNum) = 0.2 * (adClose(lRecNum) - adMedianMidpoint(lRecNum)) / adVolatility(lRecNum) + 0.8 * (adClose(lRecNum) - (adMedianMidpoint(lRecNum) + adVolatility(lRecNum))) / adVolatility(lRecNum)
                ElseIf adClose(lRecNum) <= (adMedianMidpoint(lRecNum) - adVolatility(lRecNum)) Then
                    'here the price value is below the LLV
                    'Make this weigted to show this is a negative %, here its reaching the end of our indicator and is Long opp's
                    afValues(lRecNum) = 0.2 * (adClose(lRecNum) - adMedianMidpoint(lRecNum)) / adVolatility(lRecNum) + 0.8 * (adClose(lRecNum) - (adMedianMidpoint(lRecNum) - adVolatility(lRecNum))) / adVolatility(lRecNum)
                Else
                    afValues(lRecNum) = 0.2F * (adClose(lRecNum) - adMedianMidpoint(lRecNum)) / adVolatility(lRecNum)
                End If


                ' The divisor is taken once from oDP.Period and is the same for every record.
                afValues(lRecNum) = afValues(lRecNum) / fFullScalePeakToPeak 'get it to fit in - 1/ +1 

            Next lRecNum
            '+++ VB/Rig Begin Push +++
            TransformAll = True
            '--- VB/Rig End Pop ---

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)
        Const sPROCEDURE_NAME As String = "Plot"
        Dim sNativeStack As String = String.Empty

        Try
            Dim afValue() As Single

            ' If TransformAll fails, including after it has logged an exception, nothing is drawn.
            If Not TransformAll(oDP, oIndicators, afValue) Then
                Exit Sub
            Else
                oPlot.PlotFullScaleAuto(afValue, afValue)
                ' Drawing starts at VTYNUMPERIODS, so records before it are computed but not
                ' shown.
                oPlot.PlotFullIndicator(VTYNUMPERIODS, oDP.NumRec - 1, afValue, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValue, afValue)
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Time-based periods that are not calculated use their own periodicity and compression, and
    ''' all others use the base ones. Intraday compression 1 gives 10, 5 gives 5 and any other
    ''' compression gives 3. Ticks give 10. EOD, week, month, quarter, year and any other
    ''' periodicity give 1.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        Dim bCalculatePeriodicity As Integer

        If oPeriod.TimeBased = True AndAlso oPeriod.Calculated = False Then
            bCalculatePeriodicity = 1
        Else
            bCalculatePeriodicity = 0
        End If

        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity

        If bCalculatePeriodicity <> 0 Then
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            nPeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If


        Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodDaily
                Return 1.0F
            Case enuPeriodicity.enuPeriodMinutes
                Select Case nCompression
                    Case 1
                        Return 10.0F
                    Case 5
                        Return 5.0F
                    Case 15
                        Return 3.0F
                    Case 30
                        Return 3.0F
                    Case 60
                        Return 3.0F
                    Case Else
                        Return 3.0F
                End Select
            Case enuPeriodicity.enuPeriodWeekly
                Return 1.0F
            Case enuPeriodicity.enuPeriodMonthly
                Return 1.0F
            Case enuPeriodicity.enuPeriodQuarterly
                Return 1.0F
            Case enuPeriodicity.enuPeriodYearly
                Return 1.0F
            Case enuPeriodicity.enuPeriodTicks
                Return 10.0F
            Case Else
                Return 1.0!
        End Select
    End Function

End Class
