Option Explicit On
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The native routines get only a pointer to each array's first element and lNumRec. They cannot
''' check bounds, so every array passed must already hold at least lNumRec elements of the declared
''' type. anTBO in indRegLine must be a Short array and the zigzag peak and valley arrays must be
''' Integer arrays. indVolAccumulation takes open, close, high, low in that order, which differs
''' from the high, low, close order of the other routines.
''' </summary>
Module modMain
    ''' <summary>
    ''' One cache instance is created when the module loads. It is shared by every call to GetClose
    ''' in the process.
    ''' </summary>
    Private moDataArraysCache As New CCustomDataCache
    Public goSecurity As CSecurity

    '**************************
    'accumulation / distribution
    '**************************
    Friend Declare Function indAccumDistCPP Lib "VTIndi110.dll" Alias "indAccumDist" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByRef afVolume As Single, ByRef afAccumDist As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'adx
    '**************************
    Friend Declare Function indADXCPP Lib "VTIndi110.dll" Alias "indADX" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afAccumDist As Single, ByRef afPlusDIp As Single, ByRef afMinusDIp As Single, ByRef afADXR As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'bear power
    '**************************
    Friend Declare Function indBearPowerCPP Lib "VTIndi110.dll" Alias "indBearPower" (ByRef afLow As Single, ByRef afExpMovAvg As Single, ByRef afBearPower As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'bull power
    '**************************
    Friend Declare Function indBullPowerCPP Lib "VTIndi110.dll" Alias "indBullPower" (ByRef afHigh As Single, ByRef afExpMovAvg As Single, ByRef afBullPower As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'cci
    '**************************
    Friend Declare Function indCCICPP Lib "VTIndi110.dll" Alias "indCci" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afCCI As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'cci dalriza
    '**************************
    Friend Declare Function indCCIDalrizaCPP Lib "VTIndi110.dll" Alias "indCciDalriza" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afCCI As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'chaikin osc
    '**************************
    Friend Declare Function indChaikinOscCPP Lib "VTIndi110.dll" Alias "indChaikinOsc" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByRef afVolume As Single, ByRef afChaikinOsc As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'exponential moving avg
    '**************************
    Friend Declare Function indExpMovAvgCPP Lib "VTIndi110.dll" Alias "indExpMovAvg" (ByRef afHigh As Single, ByVal lPeriod As Integer, ByRef afExpMovAvg As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'macd
    '**************************
    Friend Declare Function indMacdCPP Lib "VTIndi110.dll" Alias "indMacd" (ByRef afHigh As Single, ByVal nPeriod1 As Integer, ByVal nPeriod2 As Integer, ByRef afMACD As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'momentum
    '**************************
    Friend Declare Function indMomentumCPP Lib "VTIndi110.dll" Alias "indMomentum" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afMomentum As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'money flow index
    '**************************
    Friend Declare Function indMoneyFlowIndexCPP Lib "VTIndi110.dll" Alias "indMoneyFlowIndex" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByRef afVolume As Single, ByVal nPeriods As Integer, ByRef afMOneyFlowIndex As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'negative volume index
    '**************************
    Friend Declare Function indNegVolIndexCPP Lib "VTIndi110.dll" Alias "indNegVolIndex" (ByRef afClose As Single, ByRef afVolume As Single, ByRef afNegVolIndex As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'positive volume index
    '**************************
    Friend Declare Function indPosVolIndexCPP Lib "VTIndi110.dll" Alias "indPosVolIndex" (ByRef afClose As Single, ByRef afVolume As Single, ByRef afPosVolIndex As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'on balance volume
    '**************************
    Friend Declare Function indOnBalanceVolCPP Lib "VTIndi110.dll" Alias "indOnBalanceVol" (ByRef afClose As Single, ByRef afVolume As Single, ByRef afOnBalanceVol As Single, ByVal lNumRec As Integer) As Integer

    '***********************************************
    'price rate of change
    '***********************************************
    Friend Declare Function indPriceRateOfChangeCPP Lib "VTIndi110.dll" Alias "indPriceRateOfChange" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afPriceRateOfChange As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    ' regeression line
    '**************************
    Friend Declare Function indRegLineCPP Lib "VTIndi110.dll" Alias "indRegLine" (ByRef afClose As Single, ByRef anTBO As Short, ByVal nPeriods As Integer, ByRef afSlope As Single, ByRef afIntercept As Single, ByVal lNumRec As Integer) As Integer


    '**************************
    'relative strength index
    '**************************
    Friend Declare Function indRelStrengthIndexCPP Lib "VTIndi110.dll" Alias "indRelStrengthIndex" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afRelStrengthIndex As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'simple moving avg
    '**************************
    Friend Declare Function indSimpleMovAvgCPP Lib "VTIndi110.dll" Alias "indSimpleMovAvg" (ByRef afHigh As Single, ByVal lPeriod As Integer, ByRef afMovAvg As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'standard deviation
    '**************************
    Friend Declare Function indStdDevCPP Lib "VTIndi110.dll" Alias "indStdDev" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afStdDev As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'Standard error
    '**************************
    Friend Declare Function indStdErrCPP Lib "VTIndi110.dll" Alias "indStdErr" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afStdErrReg As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'Standard error of regression
    '**************************
    Friend Declare Function indStdErrRegCPP Lib "VTIndi110.dll" Alias "indStdErrReg" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afStdErrReg As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'Stochastic
    '**************************
    Friend Declare Function indStochasticCPP Lib "VTIndi110.dll" Alias "indStochastic" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nKPeriods As Integer, ByVal nKSlowingPeriods As Integer, ByVal nDPeriods As Integer, ByRef afPercK As Single, ByRef afPercD As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'trix
    '**************************
    Friend Declare Function indTrixCPP Lib "VTIndi110.dll" Alias "indTrix" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afTrix As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'trix momentum
    '**************************
    Friend Declare Function indTrixMomentumCPP Lib "VTIndi110.dll" Alias "indTrixMomentum" (ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afTrixMomentum As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    ' variance
    '**************************
    Friend Declare Function indVarianceCPP Lib "VTIndi110.dll" Alias "indVariance" (ByRef afValues As Single, ByVal nPeriods As Integer, ByRef afVariance As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'volume accumulation
    '**************************
    Friend Declare Function indVolAccumulationCPP Lib "VTIndi110.dll" Alias "indVolAccumulation" (ByRef afOpen As Single, ByRef afClose As Single, ByRef afHigh As Single, ByRef afLow As Single, ByRef afVolume As Single, ByVal nPeriods As Integer, ByRef afVolAccumulation As Single, ByVal lNumRec As Integer, ByVal nType As Integer) As Integer

    '**************************
    'volume oscillator
    '**************************
    Friend Declare Function indVolOscCPP Lib "VTIndi110.dll" Alias "indVolOsc" (ByRef afVolume As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByRef afVolOsc As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'weighted moving average
    '**************************
    Friend Declare Function indWeightedMovAvgCPP Lib "VTIndi110.dll" Alias "indWeightedMovAvg" (ByRef afHigh As Single, ByVal lPeriod As Integer, ByRef afWeightedMovAvg As Single, ByVal lNumRec As Integer) As Integer

    '**************************
    'WILLR
    '**************************
    Friend Declare Function indWILLRCPP Lib "VTIndi110.dll" Alias "indWILLR" (ByRef afHigh As Single, ByRef afLow As Single, ByRef afClose As Single, ByVal nPeriods As Integer, ByRef afExpMovAvg As Single, ByVal lNumRec As Integer) As Integer


    '**************************
    'zigzag
    '**************************
    Friend Declare Function indZigZagOldCPP Lib "VTIndi110.dll" Alias "indZigZagOld" (ByRef afHigh As Single, ByRef afLow As Single, ByVal fScalePercent As Single, ByRef anPeaks As Integer, ByRef anValleys As Integer, ByVal lNumRec As Integer) As Integer

    ''' <summary>
    ''' Returns a new array of the same length with every element copied. Nothing gives Nothing, and
    ''' an empty array gives a new empty array, because ReDim to -1 makes zero elements. Single is a
    ''' value type, so changes to the copy never reach the source.
    ''' </summary>
    Public Function CopyArray(ByVal afData() As Single) As Single()
        If afData Is Nothing Then Return Nothing
        Dim afOutData() As Single

        ReDim afOutData(afData.Length() - 1)
        Array.Copy(afData, afOutData, afData.Length)
        Return afOutData
    End Function

    ''' <summary>
    ''' Same contract as the Single overload. Integer elements are values, so the result is
    ''' independent of the input.
    ''' </summary>
    Public Function CopyArray(ByVal anData() As Integer) As Integer()
        If anData Is Nothing Then Return Nothing
        Dim anOutData() As Integer

        ReDim anOutData(anData.Length() - 1)
        Array.Copy(anData, anOutData, anData.Length)
        Return anOutData
    End Function

    ''' <summary>
    ''' Same contract as the Single overload. Date is a value type, so the copied dates are
    ''' independent of the input.
    ''' </summary>
    Public Function CopyArray(ByVal adData() As Date) As Date()
        If adData Is Nothing Then Return Nothing
        Dim adOutData() As Date

        ReDim adOutData(adData.Length() - 1)
        Array.Copy(adData, adOutData, adData.Length)
        Return adOutData
    End Function

    ''' <summary>
    ''' Reads only the Close field for this symbol, country and exchange through the shared module
    ''' cache. The symbol type is always passed as -1, whatever the caller's symbol is.
    ''' </summary>
    Public Function GetClose(ByVal oMainDP As CNSDPBase, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        Return moDataArraysCache.GetData(oMainDP, sSymbol, sCountry, sExchange, CType(-1, enuSymbolType), CCustomDataCache.enuField.Close)
    End Function
End Module
