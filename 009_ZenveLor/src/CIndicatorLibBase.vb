' Declares the abstract indicator library that concrete libraries derive from. Each MustOverride
' member is bound by its Implements clause to a member of INSIndicatorLib, so callers can work
' through the interface while a subclass does all the computing. Most functions take a first
' record plus either a record count or an end record, read Single arrays and write results into
' ByRef arrays, returning a Boolean. A few return a value or an array instead, and nested
' enumerations supply selector values. The class holds no fields, so any state between calls
' travels through the parameters, as in the money zone and pivot members.
Option Explicit On

''' <summary>
''' A derived class must override every member here or be MustInherit itself. Signatures, including
''' ByVal or ByRef on each parameter, must match INSIndicatorLib or the Implements clauses fail to
''' compile. ByRef array parameters let an implementation replace or resize the caller's array
''' variable, and the caller then sees the new array.
''' </summary>
Public MustInherit Class CIndicatorLibBase
    Implements INSIndicatorLib

    ' Numeric Enumeration of Customers
    ' 0 for those with no customer number
    ' > 0 for actual customers

    Public MustOverride ReadOnly Property CustomerNumber() As Integer Implements INSIndicatorLib.CustomerNumber
    ' INDICATOR FUNCTIONS

    Public MustOverride Function indADX(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afHigh As Single(),
           ByRef afLow As Single(),
           ByRef afClose As Single(),
           ByVal lPeriods As Integer,
           ByRef afADX As Single(),
           ByRef afADXR As Single(),
           ByRef afPlusDIp As Single(),
           ByRef afMinusDIp As Single()
           ) As Boolean Implements INSIndicatorLib.indADX

    ''' <summary>
    ''' Takes high, low, close and volume but no period argument, so the caller has no window length
    ''' to choose; compare indChaikinMoneyFlow, which takes nPeriods.
    ''' </summary>
    Public MustOverride Function indAccumDist(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afHigh As Single(),
           ByRef afLow As Single(),
           ByRef afClose As Single(),
           ByRef afVolume As Single(),
           ByRef afAccumDist As Single()
           ) As Boolean Implements INSIndicatorLib.indAccumDist

    ''' <summary>
    ''' Takes both lPeriod and fLimitMove, where indSwingIndex takes only fLimitMove; open comes
    ''' before high, low and close, an order positional callers must keep.
    ''' </summary>
    Public MustOverride Function indAccumulationSwingIndex(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afOpen() As Single,
           ByRef afHigh() As Single,
           ByRef afLow() As Single,
           ByRef afClose() As Single,
           ByVal lPeriod As Integer,
           ByVal fLimitMove As Single,
           ByRef afAccSwingIndex() As Single
           ) As Boolean Implements INSIndicatorLib.indAccumulationSwingIndex

    ''' <summary>
    ''' One input series and one period feed three ByRef outputs; none is Optional, so a caller
    ''' wanting only afAroonOsc must still pass arrays for afAroonUp and afAroonDown.
    ''' </summary>
    Public MustOverride Function indAroonOscillator(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afValues() As Single,
           ByVal lPeriod As Integer,
           ByRef afAroonUp() As Single,
           ByRef afAroonDown() As Single,
           ByRef afAroonOsc() As Single
           ) As Boolean Implements INSIndicatorLib.indAroonOscillator

    ''' <summary>
    ''' The second argument is lEndRec, an end record, not a count like lNumRec in its neighbours;
    ''' the element-wise math members such as indCoSine, indTan and indAddArrays follow the same
    ''' convention, so a caller must pass an end position in that slot.
    ''' </summary>
    Public MustOverride Function indATan2(
           ByVal lStartRec As Integer,
           ByVal lEndRec As Integer,
           ByRef afData1() As Single,
           ByRef afData2() As Single,
           ByRef afATan2() As Single
           ) As Boolean Implements INSIndicatorLib.indATan2

    ''' <summary>
    ''' Needs all four price arrays and a period; the arrays are ByRef even though only afBOP is
    ''' named as a result, so an implementation could reassign any of them.
    ''' </summary>
    Public MustOverride Function indBalanceOfPower(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afOpen() As Single,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afBOP() As Single
          ) As Boolean Implements INSIndicatorLib.indBalanceOfPower

    ''' <summary>
    ''' Mirrors indBullPower with the low array where that member takes the high array; the two
    ''' lists line up position for position.
    ''' </summary>
    Public MustOverride Function indBearPower(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afBearPower() As Single
          ) As Boolean Implements INSIndicatorLib.indBearPower

    ''' <summary>
    ''' The period comes third, before any array, unlike the start, count, data, period order most
    ''' members use; the target array precedes the reference array, as in indRelativeStrength.
    ''' </summary>
    Public MustOverride Function indBeta(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal nPeriods As Integer,
          ByRef afTargetClose() As Single,
          ByRef afReferenceClose() As Single,
          ByRef afBeta() As Single
          ) As Boolean Implements INSIndicatorLib.indBeta

    ''' <summary>
    ''' Four results land in generically named afDest1 to afDest4, so the names do not say which
    ''' output goes where; fDeviations is a Single, so fractional multiples can be passed.
    ''' </summary>
    Public MustOverride Function indBollingerBands(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afClose() As Single,
          ByVal nPeriods As Integer,
          ByVal fDeviations As Single,
          ByRef afDest1() As Single,
          ByRef afDest2() As Single,
          ByRef afDest3() As Single,
          ByRef afDest4() As Single
          ) As Boolean Implements INSIndicatorLib.indBollingerBands

    ''' <summary>
    ''' Counterpart of indBearPower, taking the high array in the position where that member takes
    ''' the low array.
    ''' </summary>
    Public MustOverride Function indBullPower(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afBullPower() As Single
          ) As Boolean Implements INSIndicatorLib.indBullPower

    ''' <summary>
    ''' Takes only the record range and one data array, with no period, so nothing but the range
    ''' limits what the implementation reads.
    ''' </summary>
    Public MustOverride Function indCAR(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afData() As Single,
          ByRef afCAR() As Single
          ) As Boolean Implements INSIndicatorLib.indCAR

    ''' <summary>
    ''' Same signature shape as indCCIDalriza.
    ''' </summary>
    Public MustOverride Function indCCI(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afCCI() As Single
          ) As Boolean Implements INSIndicatorLib.indCCI

    ''' <summary>
    ''' Its period is named nPeriods where indCCI names it lPeriods, but both are Integer, so
    ''' positional calls work against either member and only named-argument calls differ.
    ''' </summary>
    Public MustOverride Function indCCIDalriza(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal nPeriods As Integer,
          ByRef afCCI() As Single
          ) As Boolean Implements INSIndicatorLib.indCCIDalriza

    ''' <summary>
    ''' Has no period argument at all, unlike indChaikinMoneyFlow, even though both take the same
    ''' high, low, close and volume arrays.
    ''' </summary>
    Public MustOverride Function indChaikinOsc(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByRef afVolume() As Single,
          ByRef afChaikinOsc() As Single
          ) As Boolean Implements INSIndicatorLib.indChaikinOsc

    ''' <summary>
    ''' Uses only high and low, without a close array, plus one lPeriod.
    ''' </summary>
    Public MustOverride Function indChaikinVolatility(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByVal lPeriod As Integer,
          ByRef afChaikinVolatility() As Single
          ) As Boolean Implements INSIndicatorLib.indChaikinVolatility

    ''' <summary>
    ''' The n prefix on nStartRec and nNumRec marks the same Integer start and count roles the l
    ''' prefix marks elsewhere; the prefix carries no type difference.
    ''' </summary>
    Public MustOverride Function indChoppiness(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal nPeriods As Integer,
          ByRef afChoppiness() As Single
          ) As Boolean Implements INSIndicatorLib.indChoppiness

    ''' <summary>
    ''' Takes a start and an end record, one input and one output array, and nothing else.
    ''' </summary>
    Public MustOverride Function indCoSine(
          ByVal lStartRec As Integer,
          ByVal lEndRec As Integer,
          ByRef afData() As Single,
          ByRef afCoSine() As Single
          ) As Boolean Implements INSIndicatorLib.indCoSine

    ''' <summary>
    ''' Parameter list matches indCoSine exactly, so calling code can switch between the two by
    ''' member name alone.
    ''' </summary>
    Public MustOverride Function indCoSineH(
          ByVal lStartRec As Integer,
          ByVal lEndRec As Integer,
          ByRef afData() As Single,
          ByRef afCoSineH() As Single
          ) As Boolean Implements INSIndicatorLib.indCoSineH


    ''' <summary>
    ''' Mixes precisions: dMargin and dPriceFactor are Double while fCommision and the arrays are
    ''' Single, so a commission must fit Single precision; named-argument calls must spell the
    ''' parameter fCommision as declared.
    ''' </summary>
    Public MustOverride Function indCommoditySelectionIndex(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal dMargin As Double,
          ByVal dPriceFactor As Double,
          ByVal nPeriods As Integer,
          ByVal fCommision As Single,
          ByRef afCommSelIndex() As Single
          ) As Boolean Implements INSIndicatorLib.indCommoditySelectionIndex


    ''' <summary>
    ''' Close-only input with a single lPeriod and one output.
    ''' </summary>
    Public MustOverride Function indDetrendedPriceOscillator(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriod As Integer,
          ByRef afDPO() As Single
          ) As Boolean Implements INSIndicatorLib.indDetrendedPriceOscillator

    ''' <summary>
    ''' nOffset is an Integer separate from nPeriods, and results go to two outputs, afHighResult
    ''' and afLowResult, filled from the high and low inputs.
    ''' </summary>
    Public MustOverride Function indDonchianChannels(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByVal nPeriods As Integer,
          ByVal nOffset As Integer,
          ByRef afHighResult() As Single,
          ByRef afLowResult() As Single
          ) As Boolean Implements INSIndicatorLib.indDonchianChannels

    ''' <summary>
    ''' Volume arrives as afVol after high and low; there is no close array, and the period is named
    ''' lNumPeriods.
    ''' </summary>
    Public MustOverride Function indEaseOfMovement(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afVol() As Single,
          ByVal lNumPeriods As Integer,
          ByRef afEOM() As Single
          ) As Boolean Implements INSIndicatorLib.indEaseOfMovement

    ''' <summary>
    ''' The input is a generic afValues, so any Single series can be passed; indSimpleMovAvg and
    ''' indWeightedMovAvg share this exact parameter list.
    ''' </summary>
    Public MustOverride Function indExpMovAvg(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afExpMovAvg() As Single
          ) As Boolean Implements INSIndicatorLib.indExpMovAvg

    ''' <summary>
    ''' anPeaks and anValleys are Integer arrays of the same type indZigZag and indZigZagOld return
    ''' through their ByRef outputs, so those results can be passed straight in; five Single arrays
    ''' receive the results.
    ''' </summary>
    Public MustOverride Function indFibonacciRetracements(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef anPeaks() As Integer,
          ByRef anValleys() As Integer,
          ByRef afUpperLevel() As Single,
          ByRef afLowerLevel() As Single,
          ByRef afThreeEights() As Single,
          ByRef afFourEights() As Single,
          ByRef afFiveEights() As Single
          ) As Boolean Implements INSIndicatorLib.indFibonacciRetracements

    ''' <summary>
    ''' Close and volume with no period argument; one output array.
    ''' </summary>
    Public MustOverride Function indForceIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVolume() As Single,
          ByRef afForceIndex() As Single
          ) As Boolean Implements INSIndicatorLib.indForceIndex

    ''' <summary>
    ''' Mirrors indLowestLow; unlike indMovingMaximum, which puts the period before the data and
    ''' returns an array, this writes into afHighestHigh and returns a Boolean.
    ''' </summary>
    Public MustOverride Function indHighestHigh(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afHigh() As Single,
           ByVal lPeriods As Integer,
           ByRef afHighestHigh() As Single
           ) As Boolean Implements INSIndicatorLib.indHighestHigh

    ''' <summary>
    ''' Takes only a close array and the record range, with no period argument.
    ''' </summary>
    Public MustOverride Function indHistoricalVolatility(
      ByVal nStartRec As Integer,
      ByVal nNumRec As Integer,
      ByRef afClose() As Single,
      ByRef afHistoricalVolatility() As Single
      ) As Boolean Implements INSIndicatorLib.indHistoricalVolatility

    ''' <summary>
    ''' nStdDevs is an Integer, so only whole numbers can be passed, unlike the Single fDeviations
    ''' of indBollingerBands; three Integer settings sit side by side, so swapping two is not caught
    ''' by the compiler.
    ''' </summary>
    Public MustOverride Function indInertia(
         ByVal nStartRec As Integer,
         ByVal nNumRec As Integer,
         ByRef afHigh() As Single,
         ByRef afLow() As Single,
         ByVal nRVIPeriods As Integer,
         ByVal nStdDevs As Integer,
         ByVal nMovAvgPeriods As Integer,
         ByRef afInertia() As Single
         ) As Boolean Implements INSIndicatorLib.indInertia

    ''' <summary>
    ''' One period and high, low and close produce two outputs, afKeltnerChUp and afKeltnerChDown.
    ''' </summary>
    Public MustOverride Function indKeltnerChannel(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriod As Integer,
          ByRef afKeltnerChUp() As Single,
          ByRef afKeltnerChDown() As Single
          ) As Boolean Implements INSIndicatorLib.indKeltnerChannel

    ''' <summary>
    ''' Start, count, data, period, output: the same positional shape as indLinearRegressionLine.
    ''' </summary>
    Public MustOverride Function indLinearRegressionCurve(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afData() As Single,
          ByVal nPeriods As Integer,
          ByRef afLinRegCurve() As Single
          ) As Boolean Implements INSIndicatorLib.indLinearRegressionCurve

    ''' <summary>
    ''' Its period is l-prefixed while start and count are n-prefixed, and the output is still named
    ''' afLinRegCurve; positionally it matches indLinearRegressionCurve.
    ''' </summary>
    Public MustOverride Function indLinearRegressionLine(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afData() As Single,
          ByVal lPeriods As Integer,
          ByRef afLinRegCurve() As Single
          ) As Boolean Implements INSIndicatorLib.indLinearRegressionLine

    ''' <summary>
    ''' Two Integer periods, nPeriods then nMAPeriods, follow the data array.
    ''' </summary>
    Public MustOverride Function indLinearRegressionMovingAverage(
      ByVal nStartRec As Integer,
      ByVal nNumRec As Integer,
      ByRef afData() As Single,
      ByVal nPeriods As Integer,
      ByVal nMAPeriods As Integer,
      ByRef afLinRegMA() As Single
      ) As Boolean Implements INSIndicatorLib.indLinearRegressionMovingAverage


    ''' <summary>
    ''' Three Integer period arguments in a row, nPeriods, nMAPeriods1 and nMAPeriods2, so argument
    ''' order is the only thing that tells them apart.
    ''' </summary>
    Public MustOverride Function indLinearRegressionSlopeHistogram(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afData() As Single,
          ByVal nPeriods As Integer,
          ByVal nMAPeriods1 As Integer,
          ByVal nMAPeriods2 As Integer,
          ByRef afLinRegSlopeHist() As Single
          ) As Boolean Implements INSIndicatorLib.indLinearRegressionSlopeHistogram

    ''' <summary>
    ''' Counterpart of indHighestHigh, reading afLow in the same position.
    ''' </summary>
    Public MustOverride Function indLowestLow(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afLow() As Single,
           ByVal lPeriods As Integer,
           ByRef afLowestLow() As Single
           ) As Boolean Implements INSIndicatorLib.indLowestLow

    ''' <summary>
    ''' The single input is named afHigh, but only its Single array type is enforced, so any series
    ''' can be supplied; indMACDHistogram takes the same leading arguments, calls the input
    ''' afValues, and adds lPeriod3.
    ''' </summary>
    Public MustOverride Function indMACD(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByVal lPeriod1 As Integer,
          ByVal lPeriod2 As Integer,
          ByRef afMACD() As Single
          ) As Boolean Implements INSIndicatorLib.indMACD

    ''' <summary>
    ''' Adds a third period to the two indMACD takes; all three are Integers in a row, so swapping
    ''' two compiles without complaint.
    ''' </summary>
    Public MustOverride Function indMACDHistogram(
  ByVal lStartRec As Integer,
  ByVal lNumRec As Integer,
  ByRef afValues() As Single,
  ByVal lPeriod1 As Integer,
  ByVal lPeriod2 As Integer,
  ByVal lPeriod3 As Integer,
  ByRef afMACDValues() As Single
  ) As Boolean Implements INSIndicatorLib.indMACDHistogram

    ''' <summary>
    ''' High, low and volume with no period; n-prefixed start and count.
    ''' </summary>
    Public MustOverride Function indMarketFacilitationIndex(
      ByVal nStartRec As Integer,
      ByVal nNumRec As Integer,
      ByRef afHigh() As Single,
      ByRef afLow() As Single,
      ByRef afVolume() As Single,
      ByRef afMarketFacIndex() As Single
      ) As Boolean Implements INSIndicatorLib.indMarketFacilitationIndex

    ''' <summary>
    ''' Two periods in the order nMAPeriods then nMIPeriods, both Integer.
    ''' </summary>
    Public MustOverride Function indMassIndex(
      ByVal nStartRec As Integer,
      ByVal nNumRec As Integer,
      ByRef afHigh() As Single,
      ByRef afLow() As Single,
      ByVal nMAPeriods As Integer,
      ByVal nMIPeriods As Integer,
      ByRef afMassIndex() As Single
      ) As Boolean Implements INSIndicatorLib.indMassIndex

    ''' <summary>
    ''' Each member has an explicit value from 0 to 4, so reordering lines does not change any
    ''' value; no member of this class takes this enumeration as a parameter.
    ''' </summary>
    Public Enum enuDynamicTrendMethod
        enuRecent = 0
        enuChange = 1
        enuAverage = 2
        enuMedian = 3
        enuFirst = 4
    End Enum

    ''' <summary>
    ''' Returns the Single result directly, with no Boolean status, so the caller has no success
    ''' flag to check.
    ''' </summary>
    Public MustOverride Function indMax(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single
          ) As Single Implements INSIndicatorLib.indMax

    ''' <summary>
    ''' Returns a Single array instead of filling a ByRef parameter, so the caller must assign the
    ''' return value to keep the result.
    ''' </summary>
    Public MustOverride Function indMaxArray(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues1() As Single,
          ByRef afValues2() As Single
          ) As Single() Implements INSIndicatorLib.indMaxArray

    ''' <summary>
    ''' Mixes lStartRec with nNumRec and takes lPeriod next to lLookBack; both are Integers, so
    ''' swapping them still compiles.
    ''' </summary>
    Public MustOverride Function indMACrossOverCount(
                            ByVal lStartRec As Integer,
                             ByVal nNumRec As Integer,
                             ByRef afClose() As Single,
                             ByVal lPeriod As Integer,
                             ByVal lLookBack As Integer,
                             ByRef afMAXOverCountValues() As Single
                             ) As Boolean Implements INSIndicatorLib.indMACrossOverCount


    ''' <summary>
    ''' Unlike the other windowed members, nPeriods comes before the data array and the result is
    ''' the return value; indMovingMinimum uses the same layout.
    ''' </summary>
    Public MustOverride Function indMovingMaximum(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByVal nPeriods As Integer,
           ByRef afValues() As Single
           ) As Single() Implements INSIndicatorLib.indMovingMaximum

    ''' <summary>
    ''' High and low only, one output, no period.
    ''' </summary>
    Public MustOverride Function indMedianPrice(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afMedianPrice() As Single
          ) As Boolean Implements INSIndicatorLib.indMedianPrice

    ''' <summary>
    ''' Counterpart of indMax: returns a Single directly rather than a Boolean.
    ''' </summary>
    Public MustOverride Function indMin(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afValues() As Single
           ) As Single Implements INSIndicatorLib.indMin

    ''' <summary>
    ''' Counterpart of indMaxArray: two input arrays in, a Single array out as the return value.
    ''' </summary>
    Public MustOverride Function indMinArray(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afValues1() As Single,
           ByRef afValues2() As Single
           ) As Single() Implements INSIndicatorLib.indMinArray

    ''' <summary>
    ''' Same layout as indMovingMaximum: period before data, array returned.
    ''' </summary>
    Public MustOverride Function indMovingMinimum(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByVal nPeriods As Integer,
          ByRef afValues() As Single
          ) As Single() Implements INSIndicatorLib.indMovingMinimum

    ''' <summary>
    ''' Close and one lPeriods, with output afMomentum.
    ''' </summary>
    Public MustOverride Function indMomentum(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afMomentum() As Single
          ) As Boolean Implements INSIndicatorLib.indMomentum

    ''' <summary>
    ''' The output is spelled afMOneyFlow; Visual Basic names are case-insensitive, so named
    ''' arguments written afMoneyFlow still bind to it.
    ''' </summary>
    Public MustOverride Function indMoneyFlowIndex(
           ByVal lStartRec As Integer,
           ByVal lNumRec As Integer,
           ByRef afHigh() As Single,
           ByRef afLow() As Single,
           ByRef afClose() As Single,
           ByRef afVolume() As Single,
           ByVal lPeriods As Integer,
           ByRef afMOneyFlow() As Single
           ) As Boolean Implements INSIndicatorLib.indMoneyFlowIndex

    ''' <summary>
    ''' Three Integer periods, fast, slow and nEffPeriods, follow the price array in that order.
    ''' </summary>
    Public MustOverride Function indMovingAverageAdaptive(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afPrice() As Single,
          ByVal nFastPeriods As Integer,
          ByVal nSlowPeriods As Integer,
          ByVal nEffPeriods As Integer,
          ByRef afMovAvgAdapt() As Single
          ) As Boolean Implements INSIndicatorLib.indMovingAverageAdaptive

    ''' <summary>
    ''' Separate Single percentages above and below allow an asymmetric envelope, while
    ''' indPriceEnvelopes takes one fPercent; nOffset and nMAPeriods are both Integers ahead of
    ''' them.
    ''' </summary>
    Public MustOverride Function indMovingAverageEnvelope(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByVal nMAPeriods As Integer,
          ByVal nOffset As Integer,
          ByVal fPctAbove As Single,
          ByVal fPctBelow As Single,
          ByRef afEnvHigh() As Single,
          ByRef afEnvLow() As Single
          ) As Boolean Implements INSIndicatorLib.indMovingAverageEnvelope

    ''' <summary>
    ''' Uses a start and a count with the period after the data; indSummation takes an end record
    ''' and puts its period before the data.
    ''' </summary>
    Public MustOverride Function indMovingSum(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afData() As Single,
          ByVal nPeriods As Integer,
          ByRef afMovingSum() As Single
          ) As Boolean Implements INSIndicatorLib.indMovingSum

    ''' <summary>
    ''' Close and volume in, afVI out, with no period; indPosVolumeIndex has the identical list.
    ''' </summary>
    Public MustOverride Function indNegVolumeIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVol() As Single,
          ByRef afVI() As Single
          ) As Boolean Implements INSIndicatorLib.indNegVolumeIndex

    ''' <summary>
    ''' Same parameters as indNegVolumeIndex apart from the volume and output names, so the two are
    ''' positionally interchangeable.
    ''' </summary>
    Public MustOverride Function indNegVolumeIndexExp(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVolume() As Single,
          ByRef afNegVolume() As Single
          ) As Boolean Implements INSIndicatorLib.indNegVolumeIndexExp

    ''' <summary>
    ''' Close and volume in, one output, no period.
    ''' </summary>
    Public MustOverride Function indOnBalanceVol(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVolume() As Single,
          ByRef afOBVolume() As Single
          ) As Boolean Implements INSIndicatorLib.indOnBalanceVol

    ''' <summary>
    ''' fSARStep and fSARMax are Singles, so fractional steps and caps can be passed.
    ''' </summary>
    Public MustOverride Function indParabolicSAR(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal fSARStep As Single,
          ByVal fSARMax As Single,
          ByRef afParabolicSAR() As Single
          ) As Boolean Implements INSIndicatorLib.indParabolicSAR

    ''' <summary>
    ''' Volume only, with two Integer periods; indVolOsc has the same positional shape.
    ''' </summary>
    Public MustOverride Function indPercentageVolumeOscillator(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afVolume() As Single,
          ByVal lPeriod1 As Integer,
          ByVal lPeriod2 As Integer,
          ByRef afPercentageVolOsc() As Single
          ) As Boolean Implements INSIndicatorLib.indPercentageVolumeOscillator

    ''' <summary>
    ''' Positional match for indNegVolumeIndex.
    ''' </summary>
    Public MustOverride Function indPosVolumeIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVol() As Single,
          ByRef afVI() As Single
          ) As Boolean Implements INSIndicatorLib.indPosVolumeIndex

    ''' <summary>
    ''' Positional match for indNegVolumeIndexExp, including its output name.
    ''' </summary>
    Public MustOverride Function indPosVolumeIndexExp(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVolume() As Single,
          ByRef afNegVolume() As Single
          ) As Boolean Implements INSIndicatorLib.indPosVolumeIndexExp

    ''' <summary>
    ''' One fPercent applies to both outputs, unlike the separate above and below values of
    ''' indMovingAverageEnvelope.
    ''' </summary>
    Public MustOverride Function indPriceEnvelopes(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByVal nPeriods As Integer,
          ByVal fPercent As Single,
          ByRef afHighResult() As Single,
          ByRef afLowResult() As Single
          ) As Boolean Implements INSIndicatorLib.indPriceEnvelopes

    ''' <summary>
    ''' The period names mark short and long explicitly, short first.
    ''' </summary>
    Public MustOverride Function indPriceOscillator(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriodsShort As Integer,
          ByVal lPeriodsLong As Integer,
          ByRef afPriceOscillator() As Single
          ) As Boolean Implements INSIndicatorLib.indPriceOscillator

    ''' <summary>
    ''' Close and one period in, afROC out.
    ''' </summary>
    Public MustOverride Function indPriceRateOfChange(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afROC() As Single
          ) As Boolean Implements INSIndicatorLib.indPriceRateOfChange

    ''' <summary>
    ''' nLBMin and nLBMax form a pair of Integers, and three outputs are filled from one call.
    ''' </summary>
    Public MustOverride Function indRandomWalk(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal nLBMin As Integer,
          ByVal nLBMax As Integer,
          ByRef afRWIHigh() As Single,
          ByRef afRWILow() As Single,
          ByRef afRWISum() As Single
          ) As Boolean Implements INSIndicatorLib.indRandomWalk

    ''' <summary>
    ''' anTBO is an Integer array taken alongside the close prices; the call fills two outputs,
    ''' afSlope and afIntercept.
    ''' </summary>
    Public MustOverride Function indLeastSquaresFit(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef anTBO() As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afSlope() As Single,
          ByRef afIntercept() As Single
          ) As Boolean Implements INSIndicatorLib.indLeastSquaresFit

    ''' <summary>
    ''' No explicit values, so enuGlobal is 0, enuNYSE 1, enuNASDAQ 2 and enuAMEX 3; inserting a
    ''' member anywhere but the end renumbers those after it wherever the value is stored or passed
    ''' as an Integer.
    ''' </summary>
    Public Enum enuMarketBreadthExchange
        enuGlobal
        enuNYSE
        enuNASDAQ
        enuAMEX
    End Enum

    ''' <summary>
    ''' Takes no record range or input arrays: its only inputs are the oDP object and nPeriods, and
    ''' the result goes to afR2V.
    ''' </summary>
    Public MustOverride Function indR2VRatio(
          ByVal oDP As CNSDPBase,
          ByVal nPeriods As Integer,
          ByRef afR2V() As Single
          ) As Boolean Implements INSIndicatorLib.indR2VRatio


    ''' <summary>
    ''' dblPow is a Double while the data stays Single; the range runs from lStartRec to lEndRec.
    ''' </summary>
    Public MustOverride Function indRaiseToPower(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal dblPow As Double, ByRef afData As Single(), ByRef afResult As Single()) As Boolean Implements INSIndicatorLib.indRaiseToPower

    ''' <summary>
    ''' The period and the nUnitType selector come before the target and reference arrays, which are
    ''' passed in that order.
    ''' </summary>
    Public MustOverride Function indRelativeStrength(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal nPeriods As Integer,
          ByVal nUnitType As enuUnitType,
          ByRef afTargetClose() As Single,
          ByRef afReferenceClose() As Single,
          ByRef afRelativeStrength() As Single
          ) As Boolean Implements INSIndicatorLib.indRelativeStrength

    ''' <summary>
    ''' Two Integer periods, lPeriods and lStdDevPeriods, follow the close array.
    ''' </summary>
    Public MustOverride Function indRelativeVolatilityIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByVal lStdDevPeriods As Integer,
          ByRef afRVI() As Single
          ) As Boolean Implements INSIndicatorLib.indRelativeVolatilityIndex

    ''' <summary>
    ''' Same positional shape as indPriceRateOfChange: close, period, output.
    ''' </summary>
    Public MustOverride Function indRelStrengthIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afRSI() As Single
          ) As Boolean Implements INSIndicatorLib.indRelStrengthIndex

    ''' <summary>
    ''' End-based range with one input and one output.
    ''' </summary>
    Public MustOverride Function indRoundTheArray(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData As Single(), ByRef afRound As Single()) As Boolean Implements INSIndicatorLib.indRoundTheArray

    ''' <summary>
    ''' Close only and no period: the record range alone bounds the work.
    ''' </summary>
    Public MustOverride Function indRunningAveragePrice(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afRunAvgPrice() As Single
          ) As Boolean Implements INSIndicatorLib.indRunningAveragePrice

    ''' <summary>
    ''' Shares its exact parameter list with indExpMovAvg and indWeightedMovAvg.
    ''' </summary>
    Public MustOverride Function indSimpleMovAvg(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afMovAvg() As Single
          ) As Boolean Implements INSIndicatorLib.indSimpleMovAvg

    ''' <summary>
    ''' End-based range with one input and one output, like indCoSine.
    ''' </summary>
    Public MustOverride Function indSine(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData As Single(), ByRef afSine As Single()) As Boolean Implements INSIndicatorLib.indSine

    ''' <summary>
    ''' Same list as indSine, so the two swap by member name only.
    ''' </summary>
    Public MustOverride Function indSineH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData As Single(), ByRef afSineH As Single()) As Boolean Implements INSIndicatorLib.indSineH

    ''' <summary>
    ''' Outputs come in the order lower, mid, upper, so positional callers must pass their arrays in
    ''' that order; nOffset follows the two period arguments.
    ''' </summary>
    Public MustOverride Function indStandardErrorBands(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afPrice() As Single,
          ByVal nLRPeriods As Integer,
          ByVal nSmoothingPeriods As Integer,
          ByVal nOffset As Integer,
          ByRef afLower() As Single,
          ByRef afMid() As Single,
          ByRef afUpper() As Single
          ) As Boolean Implements INSIndicatorLib.indStandardErrorBands

    ''' <summary>
    ''' Identical parameter list to indStdDevSample, indStdErrReg and indVariance; only the member
    ''' called selects which result is computed.
    ''' </summary>
    Public MustOverride Function indStdDev(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afStdDev() As Single
          ) As Boolean Implements INSIndicatorLib.indStdDev

    ''' <summary>
    ''' Positional twin of indStdDev.
    ''' </summary>
    Public MustOverride Function indStdDevSample(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afStdDev() As Single
          ) As Boolean Implements INSIndicatorLib.indStdDevSample

    ''' <summary>
    ''' Same shape as indStdDev; output named afStdErr.
    ''' </summary>
    Public MustOverride Function indStdErrReg(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afStdErr() As Single
          ) As Boolean Implements INSIndicatorLib.indStdErrReg

    ''' <summary>
    ''' Three Integer periods, K, slow K and D, feed two outputs, afKPerc and afDPerc.
    ''' </summary>
    Public MustOverride Function indStochastic(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriodK As Integer,
          ByVal lPeriodKslow As Integer,
          ByVal lPeriodD As Integer,
          ByRef afKPerc() As Single,
          ByRef afDPerc() As Single
          ) As Boolean Implements INSIndicatorLib.indStochastic

    ''' <summary>
    ''' Takes fLimitMove but no period, unlike indAccumulationSwingIndex.
    ''' </summary>
    Public MustOverride Function indSwingIndex(
         ByVal lStartRec As Integer,
         ByVal lNumRec As Integer,
         ByRef afOpen() As Single,
         ByRef afHigh() As Single,
         ByRef afLow() As Single,
         ByRef afClose() As Single,
         ByVal fLimitMove As Single,
         ByRef afSwingIndex() As Single
         ) As Boolean Implements INSIndicatorLib.indSwingIndex

    ''' <summary>
    ''' Two Integer periods after the three price arrays.
    ''' </summary>
    Public MustOverride Function indTradingChannelIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriod1 As Integer,
          ByVal lPeriod2 As Integer,
          ByRef afTCI() As Single
          ) As Boolean Implements INSIndicatorLib.indTradingChannelIndex

    ''' <summary>
    ''' High and low only, no period.
    ''' </summary>
    Public MustOverride Function indTradingRange(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afTradingRange() As Single
          ) As Boolean Implements INSIndicatorLib.indTradingRange

    ''' <summary>
    ''' Adds the close array to the indTradingRange list, with the output keeping the same name.
    ''' </summary>
    Public MustOverride Function indTradingRangeToClose(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByRef afTradingRange() As Single
          ) As Boolean Implements INSIndicatorLib.indTradingRangeToClose

    ''' <summary>
    ''' Major period first, then minor; both Integer.
    ''' </summary>
    Public MustOverride Function indTrendIntensityIndex(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lMajorPeriod As Integer,
          ByVal lMinorPeriod As Integer,
          ByRef afTII() As Single
          ) As Boolean Implements INSIndicatorLib.indTrendIntensityIndex

    ''' <summary>
    ''' Price and one lPeriod in, afTMA out.
    ''' </summary>
    Public MustOverride Function indTriangularMovingAverage(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afPrice() As Single,
          ByVal lPeriod As Integer,
          ByRef afTMA() As Single
          ) As Boolean Implements INSIndicatorLib.indTriangularMovingAverage

    ''' <summary>
    ''' Same parameter list as indTrixMomentum.
    ''' </summary>
    Public MustOverride Function indTrix(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afTrix() As Single
          ) As Boolean Implements INSIndicatorLib.indTrix

    ''' <summary>
    ''' Positional twin of indTrix.
    ''' </summary>
    Public MustOverride Function indTrixMomentum(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afTrixMomentum() As Single
          ) As Boolean Implements INSIndicatorLib.indTrixMomentum

    ''' <summary>
    ''' High, low and close with no period.
    ''' </summary>
    Public MustOverride Function indTrueRange(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByRef afTrueRange() As Single
          ) As Boolean Implements INSIndicatorLib.indTrueRange

    ''' <summary>
    ''' Same positional shape as indWeightedClose: high, low, close, output.
    ''' </summary>
    Public MustOverride Function indTypicalPrice(
         ByVal lStartRec As Integer,
         ByVal lNumRec As Integer,
         ByRef afHigh() As Single,
         ByRef afLow() As Single,
         ByRef afClose() As Single,
         ByRef afTypicalPrice() As Single
         ) As Boolean Implements INSIndicatorLib.indTypicalPrice

    ''' <summary>
    ''' End-based range with one input and one output, like the other trigonometric members.
    ''' </summary>
    Public MustOverride Function indTan(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData As Single(), ByRef afTan As Single()) As Boolean Implements INSIndicatorLib.indTan

    ''' <summary>
    ''' Same list as indTan.
    ''' </summary>
    Public MustOverride Function indTanH(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef afData As Single(), ByRef afTanH As Single()) As Boolean Implements INSIndicatorLib.indTanH

    ''' <summary>
    ''' Three Integer periods follow the price arrays; their order is the only way to tell them
    ''' apart.
    ''' </summary>
    Public MustOverride Function indUltimateOscillator(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriod1 As Integer,
          ByVal lPeriod2 As Integer,
          ByVal lPeriod3 As Integer,
          ByRef afUltimateOsc() As Single
          ) As Boolean Implements INSIndicatorLib.indUltimateOscillator

    ''' <summary>
    ''' Same positional shape as indStdDev.
    ''' </summary>
    Public MustOverride Function indVariance(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afVariance() As Single
          ) As Boolean Implements INSIndicatorLib.indVariance

    ''' <summary>
    ''' The input arrays are ByVal, so the implementation cannot make the caller's variables point
    ''' at other arrays, though as reference types their elements can still be changed; the period
    ''' comes after both arrays.
    ''' </summary>
    Public MustOverride Function indCoVariance(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal afData1() As Single,
          ByVal afData2() As Single,
          ByVal nPeriods As Integer,
          ByRef afCoVariance() As Single
          ) As Boolean Implements INSIndicatorLib.indCoVariance

    ''' <summary>
    ''' Same ByVal inputs and layout as indCoVariance.
    ''' </summary>
    Public MustOverride Function indCorrelation(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal afData1() As Single,
          ByVal afData2() As Single,
          ByVal nPeriods As Integer,
          ByRef afCorrelation() As Single
          ) As Boolean Implements INSIndicatorLib.indCorrelation

    ''' <summary>
    ''' Same layout as indCorrelation, with target and reference names for the two inputs.
    ''' </summary>
    Public MustOverride Function indCorrelationNormalized(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByVal afTargetClose() As Single,
         ByVal afReferenceClose() As Single,
         ByVal nPeriods As Integer,
         ByRef afCorrelation() As Single
         ) As Boolean Implements INSIndicatorLib.indCorrelationNormalized

    ''' <summary>
    ''' Close and one period; output afVHF.
    ''' </summary>
    Public MustOverride Function indVerticalHorizontalFilter(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByVal lPeriod As Integer,
          ByRef afVHF() As Single
          ) As Boolean Implements INSIndicatorLib.indVerticalHorizontalFilter

    ''' <summary>
    ''' lType is a plain Integer with no enumeration, so the implementation alone defines which
    ''' values are accepted.
    ''' </summary>
    Public MustOverride Function indVolAccumulation(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afOpen() As Single,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByRef afVolume() As Single,
          ByVal lPeriods As Integer,
          ByVal lType As Integer,
          ByRef afVolAccumulation() As Single
          ) As Boolean Implements INSIndicatorLib.indVolAccumulation

    ''' <summary>
    ''' Two Integer periods, lPeriodsATR and lPeriodsMedian, follow four price arrays.
    ''' </summary>
    Public MustOverride Function indVolatilityBreakout(
               ByVal lStartRec As Integer,
               ByVal lNumRec As Integer,
               ByRef afOpen() As Single,
               ByRef afHigh() As Single,
               ByRef afLow() As Single,
               ByRef afClose() As Single,
               ByVal lPeriodsATR As Integer,
               ByVal lPeriodsMedian As Integer,
               ByRef afVolatilityBreak() As Single
               ) As Boolean Implements INSIndicatorLib.indVolatilityBreakout

    ''' <summary>
    ''' fRange is a Single scale, and three outputs are filled together: upper, lower and range.
    ''' </summary>
    Public MustOverride Function indVolatilityBreakoutRange(
              ByVal lStartRec As Integer,
              ByVal lNumRec As Integer,
              ByRef afHigh() As Single,
              ByRef afLow() As Single,
              ByRef afClose() As Single,
              ByVal lPeriods As Integer,
              ByVal fRange As Single,
              ByRef afUpper() As Single,
              ByRef afLower() As Single,
              ByRef afRange() As Single
              ) As Boolean Implements INSIndicatorLib.indVolatilityBreakoutRange

    ''' <summary>
    ''' Two periods follow high, low and close, the volume-named one first.
    ''' </summary>
    Public MustOverride Function indVolatilityPriceRatio(
              ByVal lStartRec As Integer,
              ByVal lNumRec As Integer,
              ByRef afHigh() As Single,
              ByRef afLow() As Single,
              ByRef afClose() As Single,
              ByVal lVolPeriods As Integer,
              ByVal lMAPeriods As Integer,
              ByRef afVolatilityPriceRatio() As Single
              ) As Boolean Implements INSIndicatorLib.indVolatilityPriceRatio

    ''' <summary>
    ''' High, low, close and one period.
    ''' </summary>
    Public MustOverride Function indVolatilityRatio(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriod As Integer,
          ByRef afVolatilityRatio() As Single
          ) As Boolean Implements INSIndicatorLib.indVolatilityRatio

    ''' <summary>
    ''' Same positional shape as indPercentageVolumeOscillator.
    ''' </summary>
    Public MustOverride Function indVolOsc(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afVolume() As Single,
          ByVal lPeriods1 As Integer,
          ByVal lPeriods2 As Integer,
          ByRef afVariance() As Single
          ) As Boolean Implements INSIndicatorLib.indVolOsc

    ''' <summary>
    ''' Close and volume with lNumPeriods, then the output.
    ''' </summary>
    Public MustOverride Function indVolumePriceTrend(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afClose() As Single,
          ByRef afVol() As Single,
          ByVal lNumPeriods As Integer,
          ByRef afVPT() As Single
          ) As Boolean Implements INSIndicatorLib.indVolumePriceTrend

    ''' <summary>
    ''' Same shape as indTypicalPrice, with n-prefixed start and count.
    ''' </summary>
    Public MustOverride Function indWeightedClose(
          ByVal nStartRec As Integer,
          ByVal nNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByRef afWeightedClose() As Single
          ) As Boolean Implements INSIndicatorLib.indWeightedClose

    ''' <summary>
    ''' Shares its parameter list with indSimpleMovAvg and indExpMovAvg.
    ''' </summary>
    Public MustOverride Function indWeightedMovAvg(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afValues() As Single,
          ByVal lPeriods As Integer,
          ByRef afWeightedMovAvg() As Single
          ) As Boolean Implements INSIndicatorLib.indWeightedMovAvg

    ''' <summary>
    ''' High, low, close and one lPeriod.
    ''' </summary>
    Public MustOverride Function indWildersVolatility(
               ByVal lStartRec As Integer,
               ByVal lNumRec As Integer,
               ByRef afHigh() As Single,
               ByRef afLow() As Single,
               ByRef afClose() As Single,
               ByVal lPeriod As Integer,
               ByRef afWVI() As Single
               ) As Boolean Implements INSIndicatorLib.indWildersVolatility

    ''' <summary>
    ''' High, low, close and one period; output afWILLR.
    ''' </summary>
    Public MustOverride Function indWillR(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afHigh() As Single,
          ByRef afLow() As Single,
          ByRef afClose() As Single,
          ByVal lPeriods As Integer,
          ByRef afWILLR() As Single
          ) As Boolean Implements INSIndicatorLib.indWillR

    ''' <summary>
    ''' Price and one lPeriod in, afZEMA out.
    ''' </summary>
    Public MustOverride Function indZeroLagExponentialMovingAverage(
             ByVal lStartRec As Integer,
             ByVal lNumRec As Integer,
             ByRef afPrice() As Single,
             ByVal lPeriod As Integer,
             ByRef afZEMA() As Single
    ) As Boolean Implements INSIndicatorLib.indZeroLagExponentialMovingAverage

    ''' <summary>
    ''' bCountGapUp and bCountGapDown are independent, so four combinations can be passed; the
    ''' parameter enuUnits holds an enuPriceUnit value, and nATRPeriods is a separate Integer from
    ''' nPeriods.
    ''' </summary>
    Public MustOverride Function indGapCounter(
                              ByVal nStartRec As Integer,
                              ByVal nNumRec As Integer,
                              ByRef afOpen() As Single,
                                ByRef afHigh() As Single,
                                ByRef afLow() As Single,
                                ByRef afClose() As Single,
                                ByVal nPeriods As Integer,
                                ByVal fValue As Single,
                                ByVal enuUnits As enuPriceUnit,
                                ByVal nATRPeriods As Integer,
                                ByVal bCountGapUp As Boolean,
                                ByVal bCountGapDown As Boolean,
                                ByRef afCount() As Single
                                ) As Boolean Implements INSIndicatorLib.indGapCounter

    ''' <summary>
    ''' High and low arrive ByVal, while anPeaks and anValleys are ByRef, which lets the
    ''' implementation resize or replace those result arrays for the caller.
    ''' </summary>
    Public MustOverride Function indZigZag(
                            ByVal nStartRec As Integer,
                            ByVal nNumRec As Integer,
                            ByVal afHigh As Single(),
                            ByVal afLow As Single(),
                            ByVal nPeriods As Integer,
                            ByRef anPeaks() As Integer,
                            ByRef anValleys() As Integer
                            ) As Boolean Implements INSIndicatorLib.indZigZag

    ''' <summary>
    ''' Takes a Single fPercentAdjusted where indZigZag takes Integer nPeriods, and passes high and
    ''' low ByRef rather than ByVal.
    ''' </summary>
    Public MustOverride Function indZigZagOld(
                            ByVal lStartRec As Integer,
                            ByVal lNumRec As Integer,
                            ByRef afHigh() As Single,
                            ByRef afLow() As Single,
                            ByVal fPercentAdjusted As Single,
                            ByRef anPeaks() As Integer,
                            ByRef anValleys() As Integer
                            ) As Boolean Implements INSIndicatorLib.indZigZagOld

    ''' <summary>
    ''' The period comes third, before the data; two outputs, afSlope and afLinRegression, are
    ''' filled by one call.
    ''' </summary>
    Public MustOverride Function indLinearRegressionSlope(
                       ByVal lStartRec As Integer,
                       ByVal lNumRec As Integer,
                       ByVal nPeriods As Integer,
                       ByRef afData() As Single,
                       ByRef afSlope() As Single,
                       ByRef afLinRegression() As Single
        ) As Boolean Implements INSIndicatorLib.indLinearRegressionSlope

    ''' <summary>
    ''' nPeriods precedes the four price arrays, unlike indChaikinOsc, which has no period.
    ''' </summary>
    Public MustOverride Function indChaikinMoneyFlow(
                   ByVal lStartRec As Integer,
                   ByVal lNumRec As Integer,
                   ByVal nPeriods As Integer,
                    ByRef afHigh() As Single,
                    ByRef afLow() As Single,
                    ByRef afClose() As Single,
                    ByRef afVol() As Single,
                    ByRef afChaikinMoney() As Single
        ) As Boolean Implements INSIndicatorLib.indChaikinMoneyFlow

    ''' <summary>
    ''' From here on members take lEndRec rather than a count, and most put the period before the
    ''' arrays.
    ''' </summary>
    Public MustOverride Function indChandeMomentumOscillator(
                           ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByVal lPeriods As Integer,
                           ByRef afClose() As Single,
                           ByRef afChandeMomentumOscillator() As Single
          ) As Boolean Implements INSIndicatorLib.indChandeMomentumOscillator

    ''' <summary>
    ''' Same parameter list as indDirectionalIndexPlus.
    ''' </summary>
    Public MustOverride Function indDirectionalIndexMinus(
                           ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByVal lPeriods As Integer,
                           ByRef afHigh() As Single,
                           ByRef afLow() As Single,
                           ByRef afClose() As Single,
                           ByRef afMinusDI() As Single
          ) As Boolean Implements INSIndicatorLib.indDirectionalIndexMinus

    ''' <summary>
    ''' Positional twin of indDirectionalIndexMinus.
    ''' </summary>
    Public MustOverride Function indDirectionalIndexPlus(
                                             ByVal lStartRec As Integer,
                                             ByVal lEndRec As Integer,
                                             ByVal lPeriods As Integer,
                                             ByRef afHigh() As Single,
                                             ByRef afLow() As Single,
                                             ByRef afClose() As Single,
                                             ByRef afPlusDI() As Single
          ) As Boolean Implements INSIndicatorLib.indDirectionalIndexPlus

    ''' <summary>
    ''' Two periods and two outputs: the oscillator array and afTrigger.
    ''' </summary>
    Public MustOverride Function indForecastOscillator(
            ByVal lStartRec As Integer,
            ByVal lEndRec As Integer,
            ByVal lPeriods1 As Integer,
            ByVal lPeriods2 As Integer,
            ByRef afClose() As Single,
            ByRef afForecastOscillator() As Single,
            ByRef afTrigger() As Single
          ) As Boolean Implements INSIndicatorLib.indForecastOscillator

    ''' <summary>
    ''' Volume joins the price arrays, and like indForecastOscillator it fills an afTrigger output
    ''' as well as the main result.
    ''' </summary>
    Public MustOverride Function indKlingerOscillator(
                           ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByVal lPeriods As Integer,
                           ByRef afHigh() As Single,
                           ByRef afLow() As Single,
                           ByRef afClose() As Single,
                           ByRef afVolume() As Single,
                           ByRef afKlingerOscillator() As Single,
                           ByRef afTrigger() As Single
          ) As Boolean Implements INSIndicatorLib.indKlingerOscillator

    ''' <summary>
    ''' End-based range, period first, then close and output.
    ''' </summary>
    Public MustOverride Function indTimeSeriesForecast(
                           ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByVal lPeriods As Integer,
                           ByRef afClose() As Single,
                           ByRef afTimeSeriesForecast() As Single
          ) As Boolean Implements INSIndicatorLib.indTimeSeriesForecast

    ''' <summary>
    ''' End-based counterpart of indMovingSum, with the period before the data.
    ''' </summary>
    Public MustOverride Function indSummation(
                            ByVal lStartRec As Integer,
                            ByVal lEndRec As Integer,
                            ByVal lPeriods As Integer,
                            ByRef afData() As Single,
                            ByRef afSummation() As Single
          ) As Boolean Implements INSIndicatorLib.indSummation

    ''' <summary>
    ''' No period: only the start and end records bound the work.
    ''' </summary>
    Public MustOverride Function indCumulativeSum(
                            ByVal lStartRec As Integer,
                            ByVal lEndRec As Integer,
                            ByRef afData() As Single,
                            ByRef afCumuSum() As Single
          ) As Boolean Implements INSIndicatorLib.indCumulativeSum

    ''' <summary>
    ''' End-based range, one input and one output.
    ''' </summary>
    Public MustOverride Function indFracPortion(
                                                        ByVal lStartRec As Integer,
                                                        ByVal lEndRec As Integer,
                                                        ByRef afData() As Single,
                                                        ByRef afFraction() As Single
          ) As Boolean Implements INSIndicatorLib.indFracPortion

    ''' <summary>
    ''' The output is an Integer array, so the caller must supply an Integer() variable, not a
    ''' Single one.
    ''' </summary>
    Public MustOverride Function indInteger(
                           ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByRef afData() As Single,
                           ByRef anInteger() As Integer
          ) As Boolean Implements INSIndicatorLib.indInteger

    ''' <summary>
    ''' End-based range; indLog10 has the same shape.
    ''' </summary>
    Public MustOverride Function indLog(
                                ByVal lStartRec As Integer,
                                ByVal lEndRec As Integer,
                                ByRef afData() As Single,
                                ByRef afLog() As Single
          ) As Boolean Implements INSIndicatorLib.indLog

    ''' <summary>
    ''' End-based range, one input, one output.
    ''' </summary>
    Public MustOverride Function indAbsoluteValue(
                           ByVal lStartRec As Integer,
                           ByVal lEndRec As Integer,
                           ByRef afData() As Single,
                           ByRef afAbsolute() As Single
          ) As Boolean Implements INSIndicatorLib.indAbsoluteValue

    ''' <summary>
    ''' End-based range, one input, one output.
    ''' </summary>
    Public MustOverride Function indExponential(
                            ByVal lStartRec As Integer,
                            ByVal lEndRec As Integer,
                            ByRef afData() As Single,
                            ByRef afExp() As Single
          ) As Boolean Implements INSIndicatorLib.indExponential

    ''' <summary>
    ''' Period before data, with an end-based range.
    ''' </summary>
    Public MustOverride Function indMidPoint(
                                    ByVal lStartRec As Integer,
                                    ByVal lEndRec As Integer,
                                    ByVal lPeriods As Integer,
                                    ByRef afData() As Single,
                                    ByRef afMid() As Single
          ) As Boolean Implements INSIndicatorLib.indMidPoint

    ''' <summary>
    ''' End-based range, one input, one output.
    ''' </summary>
    Public MustOverride Function indNegateTheArray(
                         ByVal lStartRec As Integer,
                         ByVal lEndRec As Integer,
                         ByRef afData() As Single,
                         ByRef afNeg() As Single
          ) As Boolean Implements INSIndicatorLib.indNegateTheArray

    ''' <summary>
    ''' End-based range, one input, one output.
    ''' </summary>
    Public MustOverride Function indSquareRoot(
                        ByVal lStartRec As Integer,
                        ByVal lEndRec As Integer,
                        ByRef afData() As Single,
                        ByRef afSqRoot() As Single
          ) As Boolean Implements INSIndicatorLib.indSquareRoot

    ''' <summary>
    ''' afData1 and afData2 are distinct positional slots, and the subtract, multiply, divide and
    ''' remainder members use the same list.
    ''' </summary>
    Public MustOverride Function indAddArrays(
                                    ByVal lStartRec As Integer,
                                    ByVal lEndRec As Integer,
                                    ByRef afData1() As Single,
                                    ByRef afData2() As Single,
                                    ByRef afAddition() As Single
          ) As Boolean Implements INSIndicatorLib.indAddArrays

    ''' <summary>
    ''' Swapping afData1 and afData2 in a call hands the implementation the arrays in the other
    ''' roles.
    ''' </summary>
    Public MustOverride Function indSubtractArrays(
                                ByVal lStartRec As Integer,
                                ByVal lEndRec As Integer,
                                ByRef afData1() As Single,
                                ByRef afData2() As Single,
                                ByRef afSubtract() As Single
          ) As Boolean Implements INSIndicatorLib.indSubtractArrays

    ''' <summary>
    ''' Same layout as indAddArrays.
    ''' </summary>
    Public MustOverride Function indMultiplyArrays(
                                   ByVal lStartRec As Integer,
                                   ByVal lEndRec As Integer,
                                   ByRef afData1() As Single,
                                   ByRef afData2() As Single,
                                   ByRef afMultiply() As Single
          ) As Boolean Implements INSIndicatorLib.indMultiplyArrays

    ''' <summary>
    ''' Same layout as indAddArrays, with afDivide as the output.
    ''' </summary>
    Public MustOverride Function indDivideArrays(
                                 ByVal lStartRec As Integer,
                                 ByVal lEndRec As Integer,
                                 ByRef afData1() As Single,
                                 ByRef afData2() As Single,
                                 ByRef afDivide() As Single
          ) As Boolean Implements INSIndicatorLib.indDivideArrays

    ''' <summary>
    ''' Same layout as indAddArrays, with afMod as the output.
    ''' </summary>
    Public MustOverride Function indRemainder(
                             ByVal lStartRec As Integer,
                             ByVal lEndRec As Integer,
                             ByRef afData1() As Single,
                             ByRef afData2() As Single,
                             ByRef afMod() As Single
          ) As Boolean Implements INSIndicatorLib.indRemainder

    ''' <summary>
    ''' nType is a bare Integer selector with no enumeration, and it sits next to nPeriods, so the
    ''' two can be swapped without a compile error.
    ''' </summary>
    Public MustOverride Function indMode(
                         ByVal lStartRec As Integer,
                         ByVal lEndRec As Integer,
                         ByVal nPeriods As Integer,
                         ByVal nType As Integer,
                         ByRef afData() As Single,
                         ByRef afMode() As Single
          ) As Boolean Implements INSIndicatorLib.indMode

    ''' <summary>
    ''' End-based range, one input, one output.
    ''' </summary>
    Public MustOverride Function indACoSine(
                  ByVal lStartRec As Integer,
                  ByVal lEndRec As Integer,
                  ByRef afData() As Single,
                  ByRef afACoSine() As Single
          ) As Boolean Implements INSIndicatorLib.indACoSine

    ''' <summary>
    ''' Same shape as indACoSine.
    ''' </summary>
    Public MustOverride Function indASine(
                     ByVal lStartRec As Integer,
                     ByVal lEndRec As Integer,
                     ByRef afData() As Single,
                     ByRef afASine() As Single
      ) As Boolean Implements INSIndicatorLib.indASine

    ''' <summary>
    ''' Single-array counterpart of indATan2.
    ''' </summary>
    Public MustOverride Function indATan(
                        ByVal lStartRec As Integer,
                        ByVal lEndRec As Integer,
                        ByRef afData() As Single,
                        ByRef afATan() As Single
      ) As Boolean Implements INSIndicatorLib.indATan

    ''' <summary>
    ''' Same shape as indLog.
    ''' </summary>
    Public MustOverride Function indLog10(
              ByVal lStartRec As Integer,
              ByVal lEndRec As Integer,
              ByRef afData() As Single,
              ByRef afLogTen() As Single
      ) As Boolean Implements INSIndicatorLib.indLog10

    ''' <summary>
    ''' Implicit values run from 0 for enuAbove50MA to 13 for enuVIX in declaration order;
    ''' reordering or inserting members changes the numbers of those that follow.
    ''' </summary>
    Public Enum enuMarketBreadthIndicator
        enuAbove50MA
        enuAbove150MA
        enuAbove200MA
        enu2W
        enu4W
        enuAdvanceDecline
        enuTRIN
        enuBullishPercentIndex
        enuMcClellanOscillator
        enuMcClellanSummationIndex
        enuPutCallRatioEquities
        enuPutCallRatioIndexes
        enuPutCallRatioTotal
        enuVIX
    End Enum

    ''' <summary>
    ''' Selects by the two enumerations and reads from oDP; nOffSet and nNumRec are ByRef, so the
    ''' implementation can set both for the caller along with afIndicator.
    ''' </summary>
    Public MustOverride Function indMarketBreadth(
          ByVal nMarketBreadth As enuMarketBreadthIndicator,
          ByVal nExchange As enuMarketBreadthExchange,
          ByVal oDP As CNSDPBase,
          ByRef afIndicator() As Single,
          ByRef nOffSet As Integer,
          ByRef nNumRec As Integer
          ) As Boolean Implements INSIndicatorLib.indMarketBreadth

    ''' <summary>
    ''' The range is start and end records, not a count; afTPOPriceScale is ByVal while afTPOCount
    ''' and the three price and three index results are ByRef, so the scale is taken as given and
    ''' the results are returned through those parameters.
    ''' </summary>
    Public MustOverride Function indMoneyZoneData(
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
          ) As Boolean Implements INSIndicatorLib.indMoneyZoneData

    ''' <summary>
    ''' Takes the same ByVal afTPOPriceScale as indMoneyZoneData and returns its volume results
    ''' through ByRef parameters.
    ''' </summary>
    Public MustOverride Function indMoneyZoneVolumeData(
         ByVal oDP As CNSDPBase,
         ByVal nStartRec As Integer,
         ByVal nEndRec As Integer,
         ByVal afTPOPriceScale() As Single,
         ByRef afTPOVolume() As Single,
         ByRef fMaxVolumePrice As Single,
         ByRef nMVIndex As Integer,
         ByRef fMaxVolume As Single
         ) As Boolean Implements INSIndicatorLib.indMoneyZoneVolumeData

    ''' <summary>
    ''' Returns afTPOPriceScale ByRef, the same array type indMoneyZoneData and
    ''' indMoneyZoneVolumeData take ByVal, so its output can be passed to them.
    ''' </summary>
    Public MustOverride Function indMoneyZoneScale(
          ByVal oDP As CNSDPBase,
          ByVal nStartRec As Integer,
          ByVal nEndRec As Integer,
          ByVal fTPOIncrement As Single,
          ByVal nUnit As enuMoneyZoneUnit,
          ByRef afTPOPriceScale() As Single
          ) As Boolean Implements INSIndicatorLib.indMoneyZoneScale

    ''' <summary>
    ''' A Sub whose results are nStartRec and nEndRec, both ByRef, the same pair the money zone
    ''' functions take; its data object is COTDPBase, not CNSDPBase.
    ''' </summary>
    Public MustOverride Sub indDetermineMoneyZoneRecordRange(ByVal oDP As COTDPBase,
                                           ByVal nLookback As Integer,
                                          ByVal nHistorical As enuMoneyZoneHistorical,
                                           ByVal nNumRec As Integer,
                                           ByRef nStartRec As Integer,
                                           ByRef nEndRec As Integer
                                           ) Implements INSIndicatorLib.indDetermineMoneyZoneRecordRange

    ''' <summary>
    ''' Adds nBoundary to the indDetermineMoneyZoneRecordRange list and returns the range the same
    ''' way.
    ''' </summary>
    Public MustOverride Sub indDetermineMoneyZoneRecordRange2(ByVal oDP As COTDPBase,
                                           ByVal nLookback As Integer,
                                          ByVal nHistorical As enuMoneyZoneHistorical,
                                           ByVal nNumRec As Integer,
                                           ByVal nBoundary As enuMoneyZoneBoundaries,
                                           ByRef nStartRec As Integer,
                                           ByRef nEndRec As Integer
                            ) Implements INSIndicatorLib.indDetermineMoneyZoneRecordRange2

    ''' <summary>
    ''' The pivot state (type, new pivot value and bar, low and high bars and pivots, bSignalOK) is
    ''' ByRef, and indWTPivots takes the same set, so the caller holds that state and passes it
    ''' between calls.
    ''' </summary>
    Public MustOverride Function indInitializeWTPivots(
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
    ) As Boolean Implements INSIndicatorLib.indInitializeWTPivots

    ''' <summary>
    ''' Takes one bar's high, low and close as scalars with its record nRec, plus the ByRef pivot
    ''' state shared with indInitializeWTPivots; afMeasure and afATR are ByRef arrays.
    ''' </summary>
    Public MustOverride Function indWTPivots(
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
   ) As Boolean Implements INSIndicatorLib.indWTPivots

    ''' <summary>
    ''' afData is ByVal; scaling is set by bAutomaticScaling, nAutomaticBars and the minimum and
    ''' maximum Singles, and the result goes to afTSI.
    ''' </summary>
    Public MustOverride Function indTSA(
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
                   ByRef afTSI() As Single) As Boolean Implements INSIndicatorLib.indTSA

    ''' <summary>
    ''' Same shape as indCalmar: range, one input, one output.
    ''' </summary>
    Public MustOverride Function indMaxDrawDown(
          ByVal lStartRec As Integer,
          ByVal lNumRec As Integer,
          ByRef afData() As Single,
          ByRef afMaxDrawDown() As Single
          ) As Boolean Implements INSIndicatorLib.indMaxDrawDown

    ''' <summary>
    ''' Positional twin of indMaxDrawDown.
    ''' </summary>
    Public MustOverride Function indCalmar(
         ByVal lStartRec As Integer,
         ByVal lNumRec As Integer,
         ByRef afData() As Single,
         ByRef afCalmar() As Single
         ) As Boolean Implements INSIndicatorLib.indCalmar

    ''' <summary>
    ''' Data and volume arrays with the period after them; the output is a generic afValues.
    ''' </summary>
    Public MustOverride Function indCalculateMoneyFlow(
         ByVal lStartRec As Integer,
         ByVal lNumRec As Integer,
         ByRef afData() As Single,
         ByRef afVolume() As Single,
         ByVal nPeriods As Integer,
         ByRef afValues() As Single
         ) As Boolean Implements INSIndicatorLib.indCalculateMoneyFlow


End Class
