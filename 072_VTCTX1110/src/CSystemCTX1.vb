Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCTX1 : Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("CTX-1", "CTX1", "Long when the CCI turns up from below -100 on a bar that dipped a volatility below the 5-bar high, with a trend intensity over 95 and no gap.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(0, "CCI Periods", enuParamType.enuParamTypePeriod, 14)
    End Sub


#Region "Member Variables"

    ''' <summary>
    ''' CCI lookback, also reported as the warmup length; RunSignals does nothing while it is
    ''' below 1.
    ''' </summary>
    Private mnPeriods As Integer


#End Region


    ''' <summary>
    ''' Return the number of warmup price records at the start of an instrument's price data series
    ''' that this System will need for technical indicator formation and other processing
    ''' </summary>
    ''' <param name="afMaxParm">ByRef array of parameter values; returns as a parameter for optimization
    ''' maximization; can be ignored/left unchanged if no optimization is desired on that parameter (unless
    ''' indicator-related parameters have been addressed and need to be reconciled as a group)</param>
    ''' <remarks></remarks>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeStackTrace As String = String.Empty

        ' The When filter runs before the stack unwinds, so GetExceptionPointers can still
        ' read the native exception; every handler in this library uses the same pattern.
        Try

            ' afMaxParm is left unchanged, so no parameter is offered for optimization; a
            ' filtered exception returns the default 0.
            mnPeriods = CInt(ParameterValue(0))
            WarmupPeriod = mnPeriods


        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
        End Try

    End Function

    ''' <summary>
    ''' Conducts signal evaluations on each price record in the indicated range.
    ''' </summary>
    ''' <param name="lStartRec">Start evaluation with the indicated price record</param>
    ''' <param name="lEndRec">Continue evaluation through the ending price record</param>
    ''' <param name="oDP">Instrument data series</param>
    ''' <param name="oSignals">Repository of signals to be created - one signal series for each entry/trade rule</param>
    ''' <param name="oIndicators">Utility object holding technical indicators for this instrument</param>
    ''' <remarks>Independent vs. Dependent operation (i.e., whether or not future prices can be seen/used from a
    ''' given eval point) is determined at the EvaluationCriteria/EvalCriteria levels, not in this routine,
    ''' so all details of signal creation can be handled for either independent or dependent operation
    ''' and evaluation without specific regard for which is being run in any given pass.</remarks>
    Public Overrides Sub CreateSignals(lStartRec As Integer, lEndRec As Integer, oDP As CNSDPBase,
                                       oSignals As CSignalsBase, oIndicators As CIndicatorLibBase)
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Same signal path as CreatePlot, but over the host's range instead of the whole
            ' series.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)


        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
        End Try

    End Sub

    ''' <summary>
    ''' Creates objects required to plot information that is not automatically done for all systems (e.g.,
    ''' price plot objects).
    ''' </summary>
    ''' <param name="oDP">Instrument data series</param>
    ''' <param name="oSignals">Local repository for trading signals</param>
    ''' <param name="oIndicators">Local repository of indicators for an instrument's data set</param>
    ''' <param name="oPlot">Local collection of plotting objects to which new objects must be added</param>
    ''' <remarks>Objects must be appended to the collection that is input to this method. Deleting or changing the
    ''' order of them could cause prior-existing plot items to be impacted by unforeseen actions.  In order to
    ''' know the names assigned to prior-created plot objects, the Name property of the PlotIndicator object 
    ''' resulting from the indicFunction call can be checked, then set to a unique value in the calling procedure.</remarks>
    Public Overrides Sub CreatePlot(oDP As CNSDPBase, oSignals As CSignalsBase,
                       oIndicators As CIndicatorLibBase, oPlot As CSystemPlotBase)
        Dim sNativeStackTrace As String = String.Empty

        Try
            ' Covers the whole series; with NumRec 0 the count comes to 0 and RunSignals
            ' exits.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
        End Try

    End Sub

    Private Sub RunSignals(lStartRec As Integer, lEndRec As Integer, oDP As CNSDPBase, oSignals As CSignalsBase,
                                oIndicators As CIndicatorLibBase, oPlot As CSystemPlotBase, bPlot As Boolean)

        'signal plotting variables
        Dim lNumRecs As Integer
        Dim lCCIPeriods As Integer
        Dim afCCI() As Single

        'initializations
        mnPeriods = CInt(ParameterValue(0))
        lCCIPeriods = mnPeriods
        ' Inclusive count, so records 10 to 19 give 10.
        lNumRecs = lEndRec - lStartRec + 1
        ' Needs more records than the CCI period, so with 14 periods, 14 records exit and 15
        ' proceed. A period below 1 also exits.
        If lNumRecs <= 0 Or lCCIPeriods < 1 Or lNumRecs <= lCCIPeriods Then
            Exit Sub
        End If

        'load CCI value array
        If Not oIndicators.indCCI(lStartRec, lNumRecs, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose,
                                        lCCIPeriods, afCCI) Then
            ' If the CCI cannot be built, no signals are created and this method logs nothing.
            Exit Sub
        End If

        'create trading signals
        GenerateSignalsCTX1(lStartRec + lCCIPeriods, lEndRec, oDP, oIndicators, afCCI, oSignals)

    End Sub

    ''' <summary>
    ''' Works in two passes. The first marks records where the CCI turns up after an armed dip
    ''' below -100. The second keeps those that also pass the pullback, trend, gap and close
    ''' filters. afDest is the CCI array, lStartRec already sits past the CCI warmup, and every
    ''' array is indexed by absolute record number.
    ''' </summary>
    Private Sub GenerateSignalsCTX1(lStartRec As Integer, lEndRec As Integer, oDP As CNSDPBase,
                                 oIndicators As CIndicatorLibBase, ByRef afDest() As Single,
                                 oSignals As CSignalsBase)

        'entry criteria variables
        Dim afRTI() As Single
        Dim afHH() As Single

        Dim afVolBand1() As Single
        Dim afVolBand05() As Single
        Dim afGap As Single()

        Dim abFailedLong() As Boolean
        Dim abFailedShort() As Boolean


        'other variables
        Dim fPrevValue As Single
        Dim bFailed As Boolean
        Dim bNewCross As Boolean
        Dim bCanEnterLong As Boolean
        Dim bCanEnterShort As Boolean
        Dim bInsufficientData As Boolean
        Dim nEntryType As Integer

        Dim fLowSignalBarrier As Single
        Dim fHighSignalBarrier As Single

        Dim lRec As Integer
        Dim afClose() As Single
        Dim afHigh() As Single
        Dim afLow() As Single

        afClose = oDP.ArrClose
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow

        ' If any indicator fails, the method ends with no signals at all.
        If Not (oIndicators.indHighestHigh(lStartRec, lEndRec - lStartRec + 1, afHigh, 5, afHH)) Then
            Exit Sub
        End If


        If Not (oIndicators.indTrendIntensityIndex(lStartRec, lEndRec - lStartRec + 1, afClose, 60, 30, afRTI)) Then
            Exit Sub
        End If

        If Not (oIndicators.indGapCounter(lStartRec, lEndRec - lStartRec + 1,
                                        oDP.ArrOpen, afHigh, afLow, afClose, 2, 1, enuPriceUnit.enuPriceUnitPoints, 14, True, False,
                                        afGap)) Then
            Exit Sub
        End If

        If Not (oIndicators.indWildersVolatility(lStartRec, lEndRec - lStartRec + 1, afHigh, afLow, afClose, 14, afVolBand1)) Then
            Exit Sub
        End If

        If Not (oIndicators.indWildersVolatility(lStartRec, lEndRec - lStartRec + 1, afHigh, afLow, afClose, 2, afVolBand05)) Then
            Exit Sub
        End If

        ' The barriers are strict, so a CCI value of exactly -100 or 100 neither crosses nor
        ' triggers.
        fLowSignalBarrier = -100!
        fHighSignalBarrier = 100!

        ' Lets the first barrier crossing in either direction arm entries, whatever nEntryType
        ' holds.
        bInsufficientData = True
        bCanEnterLong = False
        bCanEnterShort = False

        lRec = lStartRec
        ' Sized lEndRec + 1 so absolute indices 0 to lEndRec are valid, e.g. lEndRec 99 gives
        ' 100 elements; records before lStartRec stay False.
        abFailedLong = New Boolean((lEndRec + 1) - 1) {}
        abFailedShort = New Boolean((lEndRec + 1) - 1) {}

        ' The first record only seeds fPrevValue, because a cross compares two consecutive
        ' records. lStartRec itself can never be marked, and an empty range runs neither loop.
        If lRec <= lEndRec Then
            fPrevValue = afDest(lRec)
            lRec = lRec + 1
        End If

        Do While lRec <= lEndRec

            'test for cross over signal barrier
            If bFailed = False AndAlso bCanEnterLong = True AndAlso fPrevValue < fLowSignalBarrier AndAlso afDest(lRec) > fPrevValue Then
                bNewCross = True
                abFailedLong(lRec) = True
                nEntryType = enuSignals.enuSignalsLong
                bCanEnterLong = False
                bCanEnterShort = True

            ElseIf bFailed = False AndAlso bCanEnterShort = True AndAlso fPrevValue > fHighSignalBarrier AndAlso afDest(lRec) < fPrevValue Then
                bNewCross = True
                abFailedShort(lRec) = True
                nEntryType = enuSignals.enuSignalsShort
                ' A short crossing re-enables long entries directly, just as a long crossing
                ' enables shorts.
                bCanEnterLong = True
                bCanEnterShort = False

            ElseIf fPrevValue > fLowSignalBarrier AndAlso afDest(lRec) < fLowSignalBarrier Then
                'put in for future runs should failed doubletap system be used to trigger this system
                If nEntryType = enuSignals.enuSignalsLong OrElse bInsufficientData Then
                    ' Arming on a drop below -100 only happens after a long entry or before
                    ' any arming at all. After a short entry bCanEnterLong is already True.
                    nEntryType = enuSignals.enuSignalsNone
                    bCanEnterLong = True
                    bInsufficientData = False
                End If

            ElseIf fPrevValue < fHighSignalBarrier AndAlso afDest(lRec) > fHighSignalBarrier Then
                If nEntryType = enuSignals.enuSignalsShort OrElse bInsufficientData Then
                    nEntryType = enuSignals.enuSignalsNone
                    bCanEnterShort = True
                    bInsufficientData = False
                End If
            End If

            'Set failure/retrace detection boolean
            If bNewCross = True Then
                ' bFailed blocks both entry tests on the record right after a cross and then
                ' clears itself, so two adjacent records are never both marked.
                bFailed = True
                bNewCross = False
            ElseIf bFailed = True Then
                bFailed = False
            End If

            fPrevValue = afDest(lRec)
            lRec = lRec + 1

        Loop

        For lRec = lStartRec To lEndRec

            'test entry criteria on failed crossings
            If (abFailedLong(lRec) = True) Then
                ' The low must sit more than one 14-period Wilder volatility below the
                ' 5-record highest high, e.g. a highest high of 50 with volatility 2 needs a
                ' low under 48.
                If (afLow(lRec) < afHH(lRec) - afVolBand1(lRec)) Then
                    If (afRTI(lRec) > 95) Then
                        If (afGap(lRec) < 1) Then
                            ' The close must finish more than a quarter of the 2-period
                            ' volatility under the high, e.g. a high of 50 with volatility 2
                            ' needs a close under 49.5.
                            If (afClose(lRec) < afHigh(lRec) - (afVolBand05(lRec) * 0.25)) Then
                                ' The y value passed is the CCI reading, not a price, even
                                ' though it goes to the price pane.
                                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lRec, afDest(lRec), enuPCDChartZone.enuChartZonePricePlot)
                            End If
                        End If
                    End If
                End If
            End If
        Next 'last record to be tested

    End Sub

#Region "Properties"
    Public Overrides ReadOnly Property Summary As String
        Get
            Dim sNativeStackTrace As String = String.Empty

            Try


                Summary = "CTX1 Stop"

            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                                False)
            End Try

        End Get
    End Property

#End Region

End Class
