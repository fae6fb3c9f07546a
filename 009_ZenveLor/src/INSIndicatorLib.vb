''' <summary>
''' Declares, under a fixed COM interface ID, the technical-indicator calculations over price and
''' volume series held as Single arrays. Most members work on a slice of records given by a start
''' record and a record count, or in some members an end record. They read input series, fill one or
''' more output arrays passed ByRef and return a Boolean. A few return a scalar or a Single()
''' instead. The later members take CNSDPBase or COTDPBase objects, or carry pivot and money-zone
''' values between calls through ByRef parameters the caller keeps.
''' </summary>
<System.Runtime.InteropServices.Guid("876AC78D-7033-43DA-ABE7-5497D734CF63")> _
Public Interface INSIndicatorLib
    ''' <summary>
    ''' Sets the calling convention most members follow: lStartRec and lNumRec pick the records, the
    ''' price and volume arrays come next, and the last array receives the result. Every array here
    ''' is ByRef, so an implementation may assign a different array to the caller's variable as well
    ''' as write its elements. A caller should therefore read the output variable after the call
    ''' rather than rely on a reference taken before it.
    ''' </summary>
    Function indAccumDist(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afAccumDist() As Single) As Boolean
    ''' <summary>
    ''' One call fills four outputs from the same lPeriods: afADX, afADXR, afPlusDIp and afMinusDIp.
    ''' The separate indDirectionalIndexPlus and indDirectionalIndexMinus members further down take
    ''' lStartRec, lEndRec and lPeriods instead, in that order and before the arrays.
    ''' </summary>
    Function indADX(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afADX() As Single, ByRef afADXR() As Single, ByRef afPlusDIp() As Single, ByRef afMinusDIp() As Single) As Boolean
    ''' <summary>
    ''' indBearPower reads afLow and afClose, while indBullPower reads afHigh and afClose. Otherwise
    ''' the two signatures match parameter for parameter, so a call to one type-checks as a call to
    ''' the other.
    ''' </summary>
    Function indBearPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBearPower() As Single) As Boolean
    Function indBullPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBullPower() As Single) As Boolean
    Function indCCI(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afCCI() As Single) As Boolean
    ''' <summary>
    ''' Has the same parameter list as indCCI and writes to an output also named afCCI; only the
    ''' period argument is spelled nPeriods. A call site can switch between the two by changing the
    ''' method name alone.
    ''' </summary>
    Function indCCIDalriza(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal nPeriods As Integer, ByRef afCCI() As Single) As Boolean
    ''' <summary>
    ''' Takes high, low, close and volume but no period argument, unlike indChaikinMoneyFlow and
    ''' indChaikinVolatility, which both take one.
    ''' </summary>
    Function indChaikinOsc(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afChaikinOsc() As Single) As Boolean
    ''' <summary>
    ''' Shares the single-series shape of indSimpleMovAvg, indWeightedMovAvg,
    ''' indTriangularMovingAverage and indZeroLagExponentialMovingAverage: one input array, one
    ''' Integer period and one output array. Callers can switch among these averages by changing
    ''' only the member called.
    ''' </summary>
    Function indExpMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afExpMovAvg() As Single) As Boolean
    ''' <summary>
    ''' The only input series is named afHigh, but the signature accepts any Single array. lPeriod1
    ''' and lPeriod2 are both Integer, so swapping them compiles without warning. indMACDHistogram
    ''' takes a third period and writes to afMACDValues.
    ''' </summary>
    Function indMACD(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afMACD() As Single) As Boolean
    ''' <summary>
    ''' indMomentum and indPriceRateOfChange have identical parameter types and order: closes,
    ''' lPeriods and one output. The compiler will not catch a call made to the wrong one of the
    ''' two.
    ''' </summary>
    Function indMomentum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afMomentum() As Single) As Boolean
    ''' <summary>
    ''' Writes its result to a parameter named afAccumDist, the same name indAccumDist uses for its
    ''' output. Unlike indAccumDist, it also takes lPeriods after the four input series.
    ''' </summary>
    Function indMoneyFlowIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lPeriods As Integer, ByRef afAccumDist() As Single) As Boolean
    ''' <summary>
    ''' indNegVolumeIndexExp and indPosVolumeIndexExp take the same closes and volumes as
    ''' indNegVolumeIndex and indPosVolumeIndex further down. Their outputs are named afNegVolume or
    ''' afPosVolume instead of afVI. The two pairs are separate members, so each may be implemented
    ''' differently.
    ''' </summary>
    Function indNegVolumeIndexExp(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afNegVolume() As Single) As Boolean
    Function indPosVolumeIndexExp(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afPosVolume() As Single) As Boolean
    Function indOnBalanceVol(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOBVolume() As Single) As Boolean
    Function indPriceRateOfChange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afROC() As Single) As Boolean
    ''' <summary>
    ''' The only calculation member here whose leading input is an Integer array, anTBO, read
    ''' alongside afClose. One call over lPeriods fills two outputs, afSlope and afIntercept.
    ''' </summary>
    Function indLeastSquaresFit(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef anTBO() As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afSlope() As Single, ByRef afIntercept() As Single) As Boolean
    Function indRelStrengthIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afRSI() As Single) As Boolean
    Function indSimpleMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afMovAvg() As Single) As Boolean
    ''' <summary>
    ''' indStdDev, indStdErrReg and indVariance share one signature: a series, lPeriods and one
    ''' output. indStdDevSample near the end repeats indStdDev's parameter list exactly, so calling
    ''' the wrong one of these compiles without warning.
    ''' </summary>
    Function indStdDev(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afStdDev() As Single) As Boolean
    Function indStdErrReg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afStdErr() As Single) As Boolean
    ''' <summary>
    ''' Takes three separate Integer windows in the order lPeriodK, lPeriodKSlow, lPeriodD. Because
    ''' they share a type, passing them in the wrong order still compiles. afKPerc and afDPerc are
    ''' both filled by the one call.
    ''' </summary>
    Function indStochastic(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodK As Integer, ByVal lPeriodKSlow As Integer, ByVal lPeriodD As Integer, ByRef afKPerc() As Single, ByRef afDPerc() As Single) As Boolean
    ''' <summary>
    ''' indTrix and indTrixMomentum take the same closes, lPeriods and a single output, so only the
    ''' member name separates them at a call site.
    ''' </summary>
    Function indTrix(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afTrix() As Single) As Boolean
    Function indTrixMomentum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afTrixMomentum() As Single) As Boolean
    Function indVariance(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afVariance() As Single) As Boolean
    ''' <summary>
    ''' The only member here that reads all five of open, high, low, close and volume. lType is a
    ''' plain Integer rather than an enum, so the compiler places no limit on which values reach it.
    ''' </summary>
    Function indVolAccumulation(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByVal lPeriods As Integer, ByVal lType As Integer, ByRef afVolAccumulation() As Single) As Boolean
    ''' <summary>
    ''' indVolOsc and indPercentageVolumeOscillator both take one volume array and two Integer
    ''' periods before the output. Their period names differ (lPeriods1/lPeriods2 versus
    ''' lPeriod1/lPeriod2), but positions and types match.
    ''' </summary>
    Function indVolOsc(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afVolume() As Single, ByVal lPeriods1 As Integer, ByVal lPeriods2 As Integer, ByRef afVolOsc() As Single) As Boolean
    Function indWeightedMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriods As Integer, ByRef afWeightedMovAvg() As Single) As Boolean
    Function indWillR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afWILLR() As Single) As Boolean
    ''' <summary>
    ''' Reports turning points as Integer arrays, anPeaks and anValleys, rather than as Single
    ''' values, and is driven by the Single fPercentAdjusted. indZigZag further down fills the same
    ''' two outputs from an Integer nPeriods and takes afHigh and afLow ByVal.
    ''' indFibonacciRetracements also takes Integer arrays of the same two names.
    ''' </summary>
    Function indZigZagOld(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal fPercentAdjusted As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
    ''' <summary>
    ''' indMin and indMax return one Single for the chosen records instead of filling an array. The
    ''' caller gets the value directly, and there is no Boolean result to check.
    ''' </summary>
    Function indMin(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
    Function indMax(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
    ''' <summary>
    ''' indMinArray and indMaxArray take two input series and hand back a Single() as the function
    ''' result rather than through a ByRef output. indMovingMinimum and indMovingMaximum return the
    ''' same way from one series and lPeriods.
    ''' </summary>
    Function indMinArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
    Function indMaxArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
    Function indEaseOfMovement(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afEOM() As Single) As Boolean
    Function indNegVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
    Function indPosVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
    Function indVolumePriceTrend(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afVPT() As Single) As Boolean
    ''' <summary>
    ''' Two Integer windows, lPeriodsATR then lPeriodsMedian, follow the four price arrays.
    ''' indVolatilityBreakoutRange near the end is a separate member: it takes a Single fRange and
    ''' fills three outputs.
    ''' </summary>
    Function indVolatilityBreakout(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodsATR As Integer, ByVal lPeriodsMedian As Integer, ByRef afVolatilityBreak() As Single) As Boolean
    ''' <summary>
    ''' indAccumulationSwingIndex and indSwingIndex both take open, high, low and close plus a
    ''' Single fLimitMove. The accumulation form adds lPeriods in front of fLimitMove.
    ''' </summary>
    Function indAccumulationSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fLimitMove As Single, ByRef afAccSwingIndex() As Single) As Boolean
    ''' <summary>
    ''' Reads one series, afValues, with one lPeriod and fills three outputs in a fixed order:
    ''' afAroonUp, afAroonDown, afAroonOsc.
    ''' </summary>
    Function indAroonOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriod As Integer, ByRef afAroonUp() As Single, ByRef afAroonDown() As Single, ByRef afAroonOsc() As Single) As Boolean
    Function indBalanceOfPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afBOP() As Single) As Boolean
    Function indChaikinVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriod As Integer, ByRef afChaikinVolatility() As Single) As Boolean
    Function indDetrendedPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afDPO() As Single) As Boolean
    Function indForceIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afForceIndex() As Single) As Boolean
    Function indKeltnerChannel(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afKeltnerChUp() As Single, ByRef afKeltnerChDown() As Single) As Boolean
    ''' <summary>
    ''' Takes three Integer periods in sequence, all of the same type, so their order matters at the
    ''' call site. The single output is named afMACDValues.
    ''' </summary>
    Function indMACDHistogram(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afMACDValues() As Single) As Boolean
    ''' <summary>
    ''' indMedianPrice reads only high and low. indTypicalPrice and indWeightedClose add close, and
    ''' none of the three takes a period.
    ''' </summary>
    Function indMedianPrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afMedianPrice() As Single) As Boolean
    Function indPercentageVolumeOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afVolume() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afPercentageVolOsc() As Single) As Boolean
    Function indPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriodShort As Integer, ByVal lPeriodLong As Integer, ByRef afPriceOscillator() As Single) As Boolean
    ''' <summary>
    ''' Takes a second window, lStdDevPeriods, after lPeriods. Both are Integer, so the compiler
    ''' does not catch them being swapped.
    ''' </summary>
    Function indRelativeVolatilityIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal lStdDevPeriods As Integer, ByRef afRVI() As Single) As Boolean
    Function indSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fLimitMove As Single, ByRef afSwingIndex() As Single) As Boolean
    Function indTradingChannelIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByRef afTCI() As Single) As Boolean
    Function indTrendIntensityIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lMajorPeriod As Integer, ByVal lMinorPeriod As Integer, ByRef afTII() As Single) As Boolean
    Function indTriangularMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriod As Integer, ByRef afTMA() As Single) As Boolean
    Function indTypicalPrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTypicalPrice() As Single) As Boolean
    ''' <summary>
    ''' Three Integer periods follow the high, low and close arrays, and the single afUltimateOsc
    ''' output receives the result.
    ''' </summary>
    Function indUltimateOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afUltimateOsc() As Single) As Boolean
    Function indVerticalHorizontalFilter(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afVHF() As Single) As Boolean
    Function indVolatilityRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afVolatilityRatio() As Single) As Boolean
    ''' <summary>
    ''' lVolPeriods comes before lMAPeriods. Both are Integer and adjacent, so their order has to be
    ''' kept by the caller.
    ''' </summary>
    Function indVolatilityPriceRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lVolPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afVolatilityPriceRatio() As Single) As Boolean
    Function indWildersVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod As Integer, ByRef afWVI() As Single) As Boolean
    Function indZeroLagExponentialMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriod As Integer, ByRef afZEMA() As Single) As Boolean

    ''' <summary>
    ''' indHighestHigh and indLowestLow mirror each other: one price array, lPeriods and one output.
    ''' </summary>
    Function indHighestHigh(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByVal lPeriods As Integer, ByRef afHighestHigh() As Single) As Boolean
    ''' <summary>
    ''' Uses the nStartRec/nNumRec names instead of lStartRec/lNumRec and takes no period argument.
    ''' Only closes are read.
    ''' </summary>
    Function indHistoricalVolatility(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afClose() As Single, ByRef afHistoricalVolatility() As Single) As Boolean
    ''' <summary>
    ''' Takes a threshold fValue together with an enuPriceUnit nUnits and lATRPeriods, and two
    ''' Boolean flags, bCountGapUp and bCountGapDown. The result array afCount is Single, not
    ''' Integer.
    ''' </summary>
    Function indGapCounter(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fValue As Single, ByVal nUnits As enuPriceUnit, ByVal lATRPeriods As Integer, ByVal bCountGapUp As Boolean, ByVal bCountGapDown As Boolean, ByRef afCount() As Single) As Boolean
    Function indLowestLow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afLow() As Single, ByVal lPeriods As Integer, ByRef afLowestLow() As Single) As Boolean
    ''' <summary>
    ''' lPeriods comes third, before the arrays, and the target series precedes the reference
    ''' series. lStartRec, lNumRec and lPeriods are all Integer, so swapping them compiles.
    ''' indRelativeStrength uses the same order with an enuUnitType inserted after lPeriods.
    ''' </summary>
    Function indBeta(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afBeta() As Single) As Boolean
    ''' <summary>
    ''' One call fills four outputs, afDest1 through afDest4, from closes, lPeriods and a Single
    ''' fDeviations.
    ''' </summary>
    Function indBollingerBands(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fDeviations As Single, ByRef afDest1() As Single, ByRef afDest2() As Single, ByRef afDest3() As Single, ByRef afDest4() As Single) As Boolean
    Function indChoppiness(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afChoppiness() As Single) As Boolean
    Function indRelativeStrength(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByVal nUnitType As enuUnitType, ByRef afTargetClose() As Single, ByRef afReferenceClose() As Single, ByRef afRelativeStrength() As Single) As Boolean
    ''' <summary>
    ''' Takes only closes and an output, with no period argument.
    ''' </summary>
    Function indRunningAveragePrice(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afRunAvgPrice() As Single) As Boolean
    'indStandardErrorBands
    Function indStandardErrorBands(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lLRPeriods As Integer, ByVal lSmoothingPeriods As Integer, ByVal lOffSet As Integer, ByRef afLower() As Single, ByRef afMid() As Single, ByRef afUpper() As Single) As Boolean
    'indLinearRegressionLine
    Function indLinearRegressionCurve(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afLinRegCurve() As Single) As Boolean
    ''' <summary>
    ''' Has the same parameters as indLinearRegressionCurve just above, including the output name
    ''' afLinRegCurve. The two are told apart only by the member called.
    ''' </summary>
    Function indLinearRegressionLine(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afLinRegCurve() As Single) As Boolean
    ''' <summary>
    ''' Adds an Integer lMAPeriods after lPeriods. indLinearRegressionSlopeHistogram adds two such
    ''' windows, lMAPeriods1 and lMAPeriods2.
    ''' </summary>
    Function indLinearRegressionMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afLinRegMA() As Single) As Boolean
    Function indLinearRegressionSlopeHistogram(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByVal lMAPeriods1 As Integer, ByVal lMAPeriods2 As Integer, ByRef afLinRegSlopeHist() As Single) As Boolean
    'indCommoditySelectionIndex
    Function indCommoditySelectionIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal dMargin As Double, ByVal dPriceFactor As Double, ByVal lPeriods As Integer, ByVal fCommission As Single, ByRef afCommSelIndex() As Single) As Boolean
    'indDonchianChannels
    Function indDonchianChannels(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriods As Integer, ByVal lOffset As Integer, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean
    'indInertia
    Function indInertia(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lRVIPeriods As Integer, ByVal lStdDevs As Integer, ByVal lMovAvgPeriods As Integer, ByRef afInertia() As Single) As Boolean
    'indMarketFacilitationIndex
    Function indMarketFacilitationIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVolume() As Single, ByRef afMarketFacIndex() As Single) As Boolean
    'indMassIndex
    Function indMassIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lMAPeriods As Integer, ByVal lMIPeriods As Integer, ByRef afMassIndex() As Single) As Boolean
    'indMovingAverageAdaptive
    Function indMovingAverageAdaptive(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lFastPeriods As Integer, ByVal lSlowPeriods As Integer, ByVal lEffPeriods As Integer, ByRef afMovAvgAdapt() As Single) As Boolean
    'indMovingAverageEnvelope
    Function indMovingAverageEnvelope(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lMAPeriods As Integer, ByVal lOffset As Integer, ByVal fPctAbove As Single, ByVal fPctBelow As Single, ByRef afEnvHigh() As Single, ByRef afEnvLow() As Single) As Boolean
    'indMovingSum
    Function indMovingSum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afData() As Single, ByVal lPeriods As Integer, ByRef afMovingSum() As Single) As Boolean
    'indParabolicSAR
    Function indParabolicSAR(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal fSARStep As Single, ByVal fSARMax As Single, ByRef afParabolicSAR() As Single) As Boolean
    'indRandomWalk
    Function indRandomWalk(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lLBMin As Integer, ByVal lLBMax As Integer, ByRef afRWIHigh() As Single, ByRef afRWILow() As Single, ByRef afRWISum() As Single) As Boolean
    'indTrueRange
    Function indTrueRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTrueRange() As Single) As Boolean
    'indPriceEnvelopes
    Function indPriceEnvelopes(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal lPeriods As Integer, ByVal fPercent As Single, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean
    'indTradingRange
    Function indTradingRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afTradingRange() As Single) As Boolean
    'indTradingRangeToClose
    Function indTradingRangeToClose(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afTradingRange() As Single) As Boolean
    'indWeightedClose
    Function indWeightedClose(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afWeightedClose() As Single) As Boolean
    'indFibonacciRetracements
    Function indFibonacciRetracements(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer, ByRef afUpperLevel() As Single, ByRef afLowerLevel() As Single, ByRef afThreeEights() As Single, ByRef afFourEights() As Single, ByRef afFiveEights() As Single) As Boolean

    'System Plots 2
    Function indLinearRegressionSlope(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afSLope() As Single, ByRef afLinRegression() As Single) As Boolean
    ''' <summary>
    ''' Puts lPeriods third, before the four input arrays. In most members the period count follows
    ''' the inputs instead.
    ''' </summary>
    Function indChaikinMoneyFlow(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afChaikinMoney() As Single) As Boolean
    ''' <summary>
    ''' From here to indTimeSeriesForecast, and in the array-arithmetic members further down, the
    ''' second argument is lEndRec rather than lNumRec. Both are Integer, so passing a record count
    ''' where lEndRec is expected compiles without warning.
    ''' </summary>
    Function indChandeMomentumOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afChandeMomentumOscillator() As Single) As Boolean
    ''' <summary>
    ''' indDirectionalIndexMinus and indDirectionalIndexPlus share one signature, reading high, low
    ''' and close after lPeriods. Only the output name differs between them.
    ''' </summary>
    Function indDirectionalIndexMinus(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afMinusDI() As Single) As Boolean
    Function indDirectionalIndexPlus(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afPlusDI() As Single) As Boolean
    ''' <summary>
    ''' Fills two outputs, afForecastOscillator and afTrigger, from two Integer periods.
    ''' indKlingerOscillator also ends with an afTrigger output.
    ''' </summary>
    Function indForecastOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods1 As Integer, ByVal lPeriods2 As Integer, ByRef afClose() As Single, ByRef afForecastOscillator() As Single, ByRef afTrigger() As Single) As Boolean
    Function indKlingerOscillator(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afKlingerOscillator() As Single, ByRef afTrigger() As Single) As Boolean
    Function indTimeSeriesForecast(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afClose() As Single, ByRef afTimeSeriesForecast() As Single) As Boolean
    ''' <summary>
    ''' Returns a Single() as the function result. lPeriods comes before the single input array,
    ''' afValues.
    ''' </summary>
    Function indMovingMinimum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afValues() As Single) As Single()
    ''' <summary>
    ''' The second parameter is named nNumRec. lPeriod and lLookBack are two Integer windows, and
    ''' the Single array afMAXOverCountValues receives the result.
    ''' </summary>
    Function indMACrossOverCount(ByVal lStartRec As Integer, ByVal nNumRec As Integer, ByRef afClose() As Single, ByVal lPeriod As Integer, ByVal lLookBack As Integer, ByRef afMAXOverCountValues() As Single) As Boolean
    Function indMovingMaximum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal lPeriods As Integer, ByRef afValues() As Single) As Single()

    'indSummation
    Function indSummation(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afData() As Single, ByRef afSummation() As Single) As Boolean
    'indCumulativeSum
    Function indCumulativeSum(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCumuSum() As Single) As Boolean
    'indFracPortion
    Function indFracPortion(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afFraction() As Single) As Boolean
    'indInteger
    Function indInteger(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef anInteger() As Integer) As Boolean
    'indLog
    Function indLog(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afLog() As Single) As Boolean
    'inAbsoluteValue
    Function indAbsoluteValue(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afAbsolute() As Single) As Boolean
    'indExponential
    Function indExponential(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afExp() As Single) As Boolean
    'indRaiseToPower
    Function indRaiseToPower(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal dblPow As Double, ByRef afData() As Single, ByRef afResult() As Single) As Boolean
    'indRoundTheArray
    Function indRoundTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afRound() As Single) As Boolean
    'indMidPoint
    Function indMidPoint(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByRef afData() As Single, ByRef afMid() As Single) As Boolean
    'indNegateTheArray
    Function indNegateTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afNeg() As Single) As Boolean
    'indSquareRoot
    Function indSquareRoot(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSqRoot() As Single) As Boolean
    'indSine
    Function indSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSine() As Single) As Boolean
    'indCoSine
    Function indCoSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCoSine() As Single) As Boolean
    'inTan
    Function indTan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afTan() As Single) As Boolean
    'indAddArrays
    Function indAddArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afAddition() As Single) As Boolean
    'indSubtractArrays
    Function indSubtractArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afSubtract() As Single) As Boolean
    'IndMultiplyArrays
    Function indMultiplyArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMultiply() As Single) As Boolean
    'IndDivideArrays
    Function indDivideArrays(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afDivide() As Single) As Boolean
    'indRemainder
    Function indRemainder(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afMod() As Single) As Boolean
    'indMode - Open/High/Low/Close/Median/Weighted/Typical
    Function indMode(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal lPeriods As Integer, ByVal lType As Integer, ByRef afData() As Single, ByRef afMode() As Single) As Boolean
    'indACoSine
    Function indACoSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afACoSine() As Single) As Boolean
    'indASine
    Function indASine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afASine() As Single) As Boolean
    'indATan
    Function indATan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afATan() As Single) As Boolean
    'indATan2
    Function indATan2(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData1() As Single, ByRef afData2() As Single, ByRef afATan2() As Single) As Boolean
    'indCoSineH
    Function indCoSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afCoSineH() As Single) As Boolean
    'indSineH
    Function indSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afSineH() As Single) As Boolean
    'indTanH
    Function indTanH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afTanH() As Single) As Boolean
    'indLog10
    Function indLog10(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData() As Single, ByRef afLogTen() As Single) As Boolean
    'indVolatilityBreakoutRange
    Function indVolatilityBreakoutRange(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByVal fRange As Single, ByRef afUpper() As Single, ByRef afLower() As Single, ByRef afRange() As Single) As Boolean
    ''' <summary>
    ''' The only property on this interface; it is read-only, so callers can read the Integer but
    ''' cannot assign it.
    ''' </summary>
    ReadOnly Property CustomerNumber() As Integer
    ''' <summary>
    ''' Reads one series, afData, and fills afCAR, with no period argument.
    ''' </summary>
    Function indCAR(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afData() As Single,
          ByRef afCAR() As Single
          ) As Boolean
    ''' <summary>
    ''' Takes a CNSDPBase object and nPeriods instead of a record range and input arrays. Whatever
    ''' series it reads therefore comes through oDP, not through arrays the caller passes.
    ''' </summary>
    Function indR2VRatio(
          ByVal oDP As CNSDPBase,
          ByVal nPeriods As Integer,
          ByRef afR2V() As Single
          ) As Boolean
    ''' <summary>
    ''' Has the same parameter list as indStdDev, so the member name alone decides which of the two
    ''' runs.
    ''' </summary>
    Function indStdDevSample(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afStdDev() As Single
          ) As Boolean
    ''' <summary>
    ''' afData1 and afData2 are ByVal, unlike most arrays above. The callee gets its own copy of
    ''' each array reference: it can still change their elements, but it cannot make the caller's
    ''' variables point to other arrays.
    ''' </summary>
    Function indCoVariance(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal afData1() As Single,
          ByVal afData2() As Single,
          ByVal nPeriods As Integer,
          ByRef afCoVariance() As Single
          ) As Boolean
    ''' <summary>
    ''' Shares indCoVariance's parameter list and ByVal inputs, writing to afCorrelation.
    ''' </summary>
    Function indCorrelation(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal afData1() As Single,
          ByVal afData2() As Single,
          ByVal nPeriods As Integer,
          ByRef afCorrelation() As Single
          ) As Boolean
    ''' <summary>
    ''' Same shape as indCorrelation, with its inputs named afTargetClose and afReferenceClose like
    ''' indBeta, both passed ByVal.
    ''' </summary>
    Function indCorrelationNormalized(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal afTargetClose() As Single,
         ByVal afReferenceClose() As Single,
         ByVal nPeriods As Integer,
         ByRef afCorrelation() As Single
         ) As Boolean
    ''' <summary>
    ''' Takes afHigh and afLow ByVal and an Integer nPeriods, and fills the same two Integer outputs
    ''' as indZigZagOld.
    ''' </summary>
    Function indZigZag(
                            ByVal nStartRec As Integer,
                            ByVal nNumRec As Integer,
                            ByVal afHigh As Single(),
                            ByVal afLow As Single(),
                            ByVal nPeriods As Integer,
                            ByRef anPeaks() As Integer,
                            ByRef anValleys() As Integer
                            ) As Boolean
    ''' <summary>
    ''' Chooses the breadth series with two enums nested in CIndicatorLibBase and reads from oDP.
    ''' Besides afIndicator it returns two Integers, nOffSet and nNumRec, ByRef. The caller must
    ''' pass variables to receive them: passing an expression to a ByRef parameter discards the
    ''' value.
    ''' </summary>
    Function indMarketBreadth(
          ByVal nMarketBreadth As CIndicatorLibBase.enuMarketBreadthIndicator,
          ByVal nExchange As CIndicatorLibBase.enuMarketBreadthExchange,
          ByVal oDP As CNSDPBase,
          ByRef afIndicator() As Single,
          ByRef nOffSet As Integer,
          ByRef nNumRec As Integer
          ) As Boolean
    ''' <summary>
    ''' Takes afTPOPriceScale ByVal, an array of the same name and type that indMoneyZoneScale fills
    ''' ByRef. It also takes an nStartRec to nEndRec range like the one
    ''' indDetermineMoneyZoneRecordRange returns. It fills afTPOCount and returns three Single
    ''' levels with three Integer indices through ByRef parameters.
    ''' </summary>
    Function indMoneyZoneData(
          ByVal oDP As CNSDPBase,
          ByVal nStartRec As Integer,
          ByVal nEndRec As Integer,
          ByVal afTPOPriceScale() As Single,
          ByRef afTPOCount() As Single,
          ByRef fValueAreaLow As Single,
          ByRef fPointOfControl As Single,
          ByRef fValueAreaHigh As Single,
          ByRef nValueAreaLowIndex As Integer,
          ByRef nPOCIndex As Integer,
          ByRef nValueAreaHighIndex As Integer
          ) As Boolean
    ''' <summary>
    ''' Takes the same oDP, record range and price scale as indMoneyZoneData. It fills afTPOVolume
    ''' and returns a price, an Integer index and a volume ByRef.
    ''' </summary>
    Function indMoneyZoneVolumeData(
         ByVal oDP As CNSDPBase,
         ByVal nStartRec As Integer,
         ByVal nEndRec As Integer,
         ByVal afTPOPriceScale() As Single,
         ByRef afTPOVolume() As Single,
         ByRef fMaxVolumePrice As Single,
         ByRef nMVIndex As Integer,
         ByRef fMaxVolume As Single
         ) As Boolean
    ''' <summary>
    ''' Builds afTPOPriceScale from oDP, the record range, a Single fTPOIncrement and an
    ''' enuMoneyZoneUnit. The array comes back ByRef, so the caller's variable can be replaced by
    ''' the call.
    ''' </summary>
    Function indMoneyZoneScale(
          ByVal oDP As CNSDPBase,
          ByVal nStartRec As Integer,
          ByVal nEndRec As Integer,
          ByVal fTPOIncrement As Single,
          ByVal nUnit As enuMoneyZoneUnit,
          ByRef afTPOPriceScale() As Single
          ) As Boolean
    ''' <summary>
    ''' A Sub that returns its answer only through the ByRef nStartRec and nEndRec. It takes a
    ''' COTDPBase, whereas the other money-zone members take a CNSDPBase.
    ''' </summary>
    Sub indDetermineMoneyZoneRecordRange(ByVal oDP As COTDPBase,
                                           ByVal nLookback As Integer,
                                          ByVal nHistorical As enuMoneyZoneHistorical,
                                           ByVal nNumRec As Integer,
                                           ByRef nStartRec As Integer,
                                           ByRef nEndRec As Integer
                                           )
    ''' <summary>
    ''' Identical to indDetermineMoneyZoneRecordRange except for an extra enuMoneyZoneBoundaries
    ''' argument placed before the two ByRef outputs.
    ''' </summary>
    Sub indDetermineMoneyZoneRecordRange2(ByVal oDP As COTDPBase,
                                           ByVal nLookback As Integer,
                                          ByVal nHistorical As enuMoneyZoneHistorical,
                                           ByVal nNumRec As Integer,
                                           ByVal nBoundary As enuMoneyZoneBoundaries,
                                           ByRef nStartRec As Integer,
                                           ByRef nEndRec As Integer
                            )
    ''' <summary>
    ''' Reads whole high, low and close arrays plus PivotCount and nStart, and writes pivot values
    ''' through ByRef parameters. indWTPivots takes the same eight of these ByRef: nPivotType,
    ''' fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot and bSignalOK. Between
    ''' calls that state lives in the caller's own variables.
    ''' </summary>
    Function indInitializeWTPivots(
    ByRef afHigh() As Single,
    ByRef afLow() As Single,
    ByRef afClose() As Single,
    ByRef nPivotType As Integer,
    ByRef fNewPivot As Single,
    ByRef nNewPivotBar As Integer,
    ByRef anLowBar() As Integer,
    ByRef afLowPivot() As Single,
    ByRef anHighBar() As Integer,
    ByRef afHighPivot() As Single,
    ByRef bSignalOK As Boolean,
    ByVal PivotCount As Integer,
    ByVal nStart As Integer
    ) As Boolean
    ''' <summary>
    ''' Works on one bar's fHigh, fLow and fClose, passed ByVal with its record index nRec, rather
    ''' than on a record range. afMeasure and afATR are ByRef arrays, and fPivotSense is a Single
    ''' setting.
    ''' </summary>
    Function indWTPivots(
   ByVal fHigh As Single,
   ByVal fLow As Single,
   ByVal fClose As Single,
   ByRef afMeasure() As Single,
   ByVal nRec As Integer,
   ByRef nPivotType As Integer,
   ByRef fNewPivot As Single,
   ByRef nNewPivotBar As Integer,
   ByRef anLowBar() As Integer,
   ByRef afLowPivot() As Single,
   ByRef anHighBar() As Integer,
   ByRef afHighPivot() As Single,
   ByVal fPivotSense As Single,
   ByRef bSignalOK As Boolean,
   ByRef afATR() As Single
   ) As Boolean
    ''' <summary>
    ''' Takes both oDP and an explicit afData array, with nMethod as a plain Integer selector.
    ''' Scaling parameters include a bAutomaticScaling flag with nAutomaticBars as well as explicit
    ''' fMinimumScale and fMaximumScale. The result goes to afTSI.
    ''' </summary>
    Function indTSA(
                   ByVal oDP As CNSDPBase,
                   ByVal afData() As Single,
                   ByVal nPeriodicity As Integer,
                   ByVal nSegments As Integer,
                   ByVal nMethod As Integer,
                   ByVal bAutomaticScaling As Boolean,
                   ByVal nAutomaticBars As Integer,
                   ByVal fMinimumScale As Single,
                   ByVal fMaximumScale As Single,
                   ByVal nSegmentsBack As Integer,
                   ByRef afTSI() As Single) As Boolean
    ''' <summary>
    ''' indMaxDrawDown and indCalmar share one signature: a record range, one input series and one
    ''' output, with no period argument.
    ''' </summary>
    Function indMaxDrawDown(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afData() As Single,
          ByRef afMaxDrawDown() As Single
          ) As Boolean
    Function indCalmar(
         ByVal lStartRec As Integer,
         ByVal lNumRec As Integer,
         ByRef afData() As Single,
         ByRef afCalmar() As Single
         ) As Boolean
    ''' <summary>
    ''' Here afValues is the output, filled from afData and afVolume over nPeriods. In other members
    ''' a parameter named afValues is an input.
    ''' </summary>
    Function indCalculateMoneyFlow(
         ByVal lStartRec As Integer,
         ByVal lNumRec As Integer,
         ByRef afData() As Single,
         ByRef afVolume() As Single,
         ByVal nPeriods As Integer,
         ByRef afValues() As Single
         ) As Boolean
End Interface
