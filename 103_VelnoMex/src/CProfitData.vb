Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor

' ===============================================================================
' Data Class to store profit data.
' ===============================================================================
<ComClass("6121AE3D-5B50-4960-9B30-75DDFF8BB612", "473E018F-5F10-45AF-9214-4FA505268EE0")> _
Public Class CProfitData
  Implements IComparable, IProfitData

  ' Currency Indicator (in base currency)
  '$DESCRIPTION$ Stores CalcCurrencyIndicator
  Private mnCurrencyIndicator As enuGlobalCurrencyIndicator

  '$DESCRIPTION$ Stores the value of CurrencyIndicator.
  'Property CurrencyIndicator
  Public Property CurrencyIndicator() As enuGlobalCurrencyIndicator Implements IProfitData.CurrencyIndicator
    Get
      Dim sNativeFunc As String = String.Empty
      Try
        CurrencyIndicator = mnCurrencyIndicator
      Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
      End Try
    End Get
    Set(ByVal Value As enuGlobalCurrencyIndicator)
      mnCurrencyIndicator = Value
    End Set
  End Property

  ' Default Margin - for Derivatives
  '$DESCRIPTION$ Stores Default Margin.
  Private mdDefaultMargin As Double

  '$DESCRIPTION$ Stores the value of DefaultMargin.
  'Property DefaultMargin
  Public Property DefaultMargin() As Double Implements IProfitData.DefaultMargin
    Get
      DefaultMargin = mdDefaultMargin
    End Get
    Set(ByVal Value As Double)
      mdDefaultMargin = Value
    End Set
  End Property

  ' Default Exchange Rate to convert Commodity Price to US$
  '$DESCRIPTION$ Stores Default Exchange Rate.
  Private mdDefaultExchangeRate As Double

  '$DESCRIPTION$ Stores the value of DefaultExchangeRate.
  'Property DefaultExchangeRate
  Public Property DefaultExchangeRate() As Double Implements IProfitData.DefaultExchangeRate
    Get
      DefaultExchangeRate = mdDefaultExchangeRate
    End Get
    Set(ByVal Value As Double)
      mdDefaultExchangeRate = Value
    End Set
  End Property

  ' Price Factor - multiply with the price to get USD
  '$DESCRIPTION$ Stores Price Factor.
  Private mdPriceFactor As Double

  '$DESCRIPTION$ Stores the value of PriceFactor.
  'Property PriceFactor
  Public Property PriceFactor() As Double Implements IProfitData.PriceFactor
    Get
      PriceFactor = mdPriceFactor
    End Get
    Set(ByVal Value As Double)
      mdPriceFactor = Value
    End Set
  End Property


  ' Lot Size - used to calculate hypothetical cost
  '$DESCRIPTION$ Stores Lot Size.
  Private mdLotSize As Double

  '$DESCRIPTION$ Stores the value of LotSize.
  'Property LotSize
  Public Property LotSize() As Double Implements IProfitData.LotSize
    Get
      LotSize = mdLotSize
    End Get
    Set(ByVal Value As Double)
      mdLotSize = Value
    End Set
  End Property

  ' Price Adjustment
  '$DESCRIPTION$ Stores Price Adjustment.
  Private mfPriceAdjustment As Single

  '$DESCRIPTION$ Stores the value of PriceAdjustment.
  'Property PriceAdjustment
  Public ReadOnly Property PriceAdjustment() As Single Implements IProfitData.PriceAdjustment
    Get
      PriceAdjustment = mfPriceAdjustment
    End Get
  End Property

  ' Leverage factor
  '$DESCRIPTION$ Stores Leverage.
  Private mdLeverage As Double

  '$DESCRIPTION$ Stores the value of Leverage.
  'Property Leverage
  Public Property Leverage() As Double Implements IProfitData.Leverage
    Get
      Dim sNativeFunc As String = String.Empty
      Try
        Leverage = mdLeverage
      Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
        Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
      End Try
    End Get
    Set(ByVal Value As Double)
      mdLeverage = Value
    End Set
  End Property

  ' Pip - smallest percentage change, used to calculate pip value
  '$DESCRIPTION$ Stores Pip.
  Private mdPip As Double

  '$DESCRIPTION$ Stores the value of Pip.
  'Property Pip
  Public Property Pip() As Double Implements IProfitData.Pip
    Get
      Pip = mdPip
    End Get
    Set(ByVal Value As Double)
      mdPip = Value
    End Set
  End Property

  ' Spread
  '$DESCRIPTION$ Stores Spread.
  Private mdSpread As Double

  '$DESCRIPTION$ Stores the value of Spread.
  'Property Spread
  Public Property Spread() As Double Implements IProfitData.Spread
    Get
      Spread = mdSpread
    End Get
    Set(ByVal Value As Double)
      mdSpread = Value
    End Set
  End Property

  ' Symbol Type
  '$DESCRIPTION$ Stores Symbol Type.
  Private mnSymbolType As enuSymbolType

  '$DESCRIPTION$ Stores the value of SymbolType.
  'Property SymbolType
  Public Property SymbolType() As enuSymbolType Implements IProfitData.SymbolType
    Get
      SymbolType = mnSymbolType
    End Get
    Set(ByVal Value As enuSymbolType)
      mnSymbolType = Value
    End Set
  End Property

  ' Actual Margin
  '$DESCRIPTION$ Stores CurrentMargin.
  Private mdCurrentMargin As Double

  '$DESCRIPTION$ Stores the value of Margin.
  'Property Margin
  Public ReadOnly Property Margin() As Double Implements IProfitData.Margin
    Get
      ' A non-positive current margin, including one never calculated, falls back to
      ' DefaultMargin.
      If mdCurrentMargin > 0 Then
        Margin = mdCurrentMargin
      Else
        Margin = mdDefaultMargin
      End If
    End Get
  End Property

  ' Actual Margin
  '$DESCRIPTION$ Stores the value of IsMarginValid.
  'Property IsMarginValid
  Public ReadOnly Property IsMarginValid() As Boolean Implements IProfitData.IsMarginValid
    Get
      ' This is true only once a positive current margin has been stored by Calculate, SetMargin
      ' or SetCalculatedFields. The default margin alone does not count.
      If mdCurrentMargin > 0 Then
        IsMarginValid = True
      Else
        IsMarginValid = False
      End If
    End Get
  End Property

  ' Exchange Rate from Commodity Price to US$
  '$DESCRIPTION$ Stores ExchangeRate.
  Private mdCurrentExchangeRate As Double

  '$DESCRIPTION$ Stores the value of ExchangeRate.
  'Property ExchangeRate
  Public ReadOnly Property ExchangeRate() As Double Implements IProfitData.ExchangeRate
    Get
      ' A non-positive current rate falls back to DefaultExchangeRate.
      If mdCurrentExchangeRate > 0 Then
        ExchangeRate = mdCurrentExchangeRate
      Else
        ExchangeRate = mdDefaultExchangeRate
      End If
    End Get
  End Property

  ' Margin/ExchangeRate DP direction false if it is USD to current currency
  '$DESCRIPTION$ Stores ExchangeRateUSDBase.
  Private mbDPExchangeRateUSDBase As Boolean

  '$DESCRIPTION$ Stores the value of ExchangeRateUSDBase.
  'Property ExchangeRateUSDBase
  Public ReadOnly Property ExchangeRateUSDBase() As Boolean Implements IProfitData.ExchangeRateUSDBase
    Get
      ExchangeRateUSDBase = mbDPExchangeRateUSDBase
    End Get
  End Property

  ' DataObject
  Private moDPMargin As CNSDPBase
  Private moDPExchangeRate As CNSDPBase

  ' Base Security DP for the run
  Private moDPRun As CNSDPBase 'The run we are currently proccessing is based off this data.

  Private mfTypicalPrice As Single

  Private mbDPMarginUSDBase As Boolean ' : Is true if Margin Dp's direction is USD to current currency.

  '$DESCRIPTION$ Gets a new instance of the CProfitData object.
  Public Shared Function GetProfitData(ByVal oSymbol As INSSymbol, oDP As CNSDPBase) As CProfitData
    GetProfitData = New CProfitData
    GetProfitData.SetProfitData(oSymbol, oDP)
  End Function

  '$DESCRIPTION$ Gets a new instance of the CProfitData object.
  Public Shared Function GetProfitData(ByVal oSymbol As INSSymbol, oDP As CNSDPBase, _
      ByVal dMargin As Double, ByVal dExchangeRate As Double) As CProfitData
    Dim sNativeFunc As String = String.Empty
    Try
      Dim oData As CProfitData = GetProfitData(oSymbol, oDP)
      ' The given values are stored directly as current margin and rate, with no series lookup.
      ' Non-positive values make Margin and ExchangeRate show the defaults.
      oData.SetCalculatedFields(dMargin, dExchangeRate)
      GetProfitData = oData
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  '$DESCRIPTION$ Returns True if profit data is valid.
  ' History: Revision Version - 1  19/09/2012    Check if data is valid for margining
  '              Modified function to not care about Margin or Exchange rate for symbols
  '              that are not RealFX.
  Public Function IsValid() As Boolean Implements IProfitData.IsValid
    Dim sNativeFunc As String = String.Empty
    Try
      ' Only USD-priced forex pairs can be invalid. Each of margin and exchange rate needs a
      ' non-zero default or a non-empty series.
      If (mnSymbolType = enuSymbolType.enuSymbolTypeForex) AndAlso (mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyNotPresent) Then
        ' MarginDP must exist or DefaultMargin is valid.
        If ((mdDefaultMargin = 0) And (moDPMargin Is Nothing OrElse moDPMargin.NumRec = 0)) Then
          IsValid = False
          Exit Function
        End If
        ' ExchangeRateDP must exist or DefaultExchangeRate is valid.
        If ((mdDefaultExchangeRate = 0) And (moDPExchangeRate Is Nothing OrElse moDPExchangeRate.NumRec = 0)) Then
          IsValid = False
          Exit Function
        End If
      End If

      IsValid = True
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  '$DESCRIPTION$ Loads the current SELECTION of profit data instance.
  Public Sub SetProfitData(ByVal oSymbol As INSSymbol, oDP As CNSDPBase)
    Dim sNativeFunc As String = String.Empty

    Try
      ' The series are cleared so a symbol that is not a USD-priced pair never keeps series loaded
      ' for an earlier symbol.
      moDPRun = oDP
      ' Reset Exchange Rate DP and Margin DP on every new SELECTION
      moDPExchangeRate = Nothing
      moDPMargin = Nothing

      ' Store the symbol type.
      mnSymbolType = oSymbol.SymbolType

      ' Default settings
      mdPriceFactor = 1
      mdLotSize = 1000
      mdDefaultMargin = 0
      mdSpread = 0
      mdDefaultMargin = 1
      mdDefaultExchangeRate = 1
      mdPip = 0
      mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuInvalid
      mdLeverage = 1
      mfPriceAdjustment = 0
      mfTypicalPrice = 0

      ' Do not calculate if symbol is not futures, options, derivatives or forex as Profit is not meaningful.
      If (mnSymbolType <> enuSymbolType.enuSymbolTypeFuture) And (mnSymbolType <> enuSymbolType.enuSymbolTypeOption) And _
         (mnSymbolType <> enuSymbolType.enuSymbolTypeForex) Then
        Exit Sub
      End If

      ' Pick up attributes
      mdDefaultMargin = oSymbol.Margin
      ' Futures with no margin stop here, keeping the default price factor and lot size. Forex
      ' pairs and futures options continue even with zero margin.
      If mnSymbolType <> enuSymbolType.enuSymbolTypeForex AndAlso mnSymbolType <> enuSymbolType.enuSymbolTypeOption AndAlso mdDefaultMargin = 0 Then
        Exit Sub
      End If

      mdPriceFactor = oSymbol.PriceFactor
      ' A zero factor is replaced by 1 and setup stops before lot size, forex fields and series
      ' are read. Futures options keep a zero factor and continue.
      If (mdPriceFactor = 0) AndAlso (mnSymbolType <> enuSymbolType.enuSymbolTypeOption) Then
        mdPriceFactor = 1
        Exit Sub
      End If

      mdLotSize = oSymbol.LotSize
      mfTypicalPrice = oSymbol.TypicalPrice

      If mnSymbolType = enuSymbolType.enuSymbolTypeForex Then
        mnCurrencyIndicator = oSymbol.GlobalCurrencyIndicator
        mdSpread = oSymbol.Spread

        ' Handle and Error for Stupid Bug that Result in a divison by Zero and sending the value to the OT Log file.
        mdDefaultExchangeRate = oSymbol.CurrencyRate
        ' A zero rate is replaced by 1 so the default exchange rate is never 0.
        If mdDefaultExchangeRate = 0 Then
          mdDefaultExchangeRate = 1
        End If

        mdPip = oSymbol.Pip
        mdLeverage = oSymbol.Leverage
        ' Set default leverage as 100:1
        If mdLeverage <= 0 Then
          mdLeverage = 100
        End If

        ' Only USD-priced pairs load series; all other pairs get their margin and rate from the
        ' caller or from fixed values.
        If mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyNotPresent Then
          ' GetForexExtraDP reads characters 0-2 and 3-5 of the commodity, so shorter names skip
          ' the series lookup rather than fail on Substring.
          If oSymbol.Commodity.Length >= 6 Then
            ' Get ExchangeRateDP on every new RUN
            moDPMargin = GetForexExtraDP(oSymbol.Commodity, True, oDP, mbDPMarginUSDBase)
            moDPExchangeRate = GetForexExtraDP(oSymbol.Commodity, False, oDP, mbDPExchangeRateUSDBase)
          Else
            moDPMargin = Nothing
            moDPExchangeRate = Nothing
          End If
        Else
          moDPMargin = Nothing
          moDPExchangeRate = Nothing
        End If
      Else
        ' The last close drives the adjustment, and an empty series skips it. Futures options pass
        ' through, but CalculateAdjustments acts only on futures.
        If oDP.NumRec > 0 Then
          CalculateAdjustments(oDP.Close(oDP.NumRec - 1))
        End If
      End If
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Sub

  '$DESCRIPTION$ Set the calculated parameters of the profit data object .
  Public Sub SetCalculatedFields(ByVal dMargin As Double, ByVal dExchangeRate As Double) Implements IProfitData.SetCalculatedFields
    Dim sNativeFunc As String = String.Empty
    Try
      ' No check is made here; non-positive values only take effect as a fallback to the defaults
      ' in the Margin and ExchangeRate properties.
      mdCurrentMargin = dMargin
      mdCurrentExchangeRate = dExchangeRate
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Sub

  '$DESCRIPTION$ Calculate profit data on the given margin price and exchange rate values.
  Public Sub Calculate(ByVal nMarginRecord As Integer, ByVal dMarginPrice As Double, _
                       ByVal nExchangeRateRecord As Integer, ByVal dExchangeRatePrice As Double) Implements IProfitData.Calculate
    Dim sNativeFunc As String = String.Empty
    Try
      ' The two steps are independent, and both Boolean results are dropped. Check IsMarginValid
      ' or the properties afterwards.
      SetMargin(nMarginRecord, dMarginPrice)
      SetExchangeRate(nExchangeRateRecord, dExchangeRatePrice)
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Sub

  '$DESCRIPTION$ Set the Actual Margin Value
  Public Function SetMargin(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetMargin
    Dim sNativeFunc As String = String.Empty
    Try
      SetMargin = SetMarginInternal(nRecord, Nothing, dExchangeRate)
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  '$DESCRIPTION$ Set the Actual Margin Value.
  Public Function SetMargin(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetMargin
    Dim sNativeFunc As String = String.Empty
    Try
      SetMargin = SetMarginInternal(-1, dDate, dExchangeRate)
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  '$DESCRIPTION$ Set the Actual Exchange Rate Value.
  Public Function SetExchangeRate(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetExchangeRate
    Dim sNativeFunc As String = String.Empty
    Try
      SetExchangeRate = SetExchangeRateInternal(nRecord, Nothing, dExchangeRate)
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  '$DESCRIPTION$ Set the Actual Exchange Rate Value.
  Public Function SetExchangeRate(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean Implements IProfitData.SetExchangeRate
    Dim sNativeFunc As String = String.Empty
    Try
      SetExchangeRate = SetExchangeRateInternal(-1, dDate, dExchangeRate)
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  '$DESCRIPTION$ Return True if ATM use margin on instead of exchange rate.
  Public Function UseMargin() As Boolean Implements IProfitData.UseMargin
    Dim sNativeFunc As String = String.Empty
    Try
      ' This is the same set of types that SetProfitData processes beyond the defaults.
      UseMargin = mnSymbolType = enuSymbolType.enuSymbolTypeForex OrElse mnSymbolType = enuSymbolType.enuSymbolTypeFuture _
                OrElse mnSymbolType = enuSymbolType.enuSymbolTypeOption
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  ''' <summary>
  ''' Each call multiplies PriceFactor again, so a second call compounds on the first. SetProfitData
  ''' resets the factor to the symbol's value before its own single call. If a guard exits,
  ''' PriceAdjustment keeps its previous value.
  ''' </summary>
  Public Sub CalculateAdjustments(ByVal fClose As Single) Implements IProfitData.CalculateAdjustments
    Dim sNativeFunc As String = String.Empty
    Try
      'only calculate the price adjustments for futures
      If mnSymbolType <> enuSymbolType.enuSymbolTypeFuture Then Exit Sub

      'both typical price and current price must be greater than 0
      If mfTypicalPrice <= 0 OrElse fClose <= 0 Then Exit Sub

      'calculate the adjustment required to bring this item to the same price level as the largest
      mfPriceAdjustment = CalculatePriceAdjustment(mfTypicalPrice, fClose)

      'add the adjustment into the price factor
      mdPriceFactor *= mfPriceAdjustment
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Sub

  Public Function CalculatePriceAdjustment(ByVal fTypicalPrice As Single, ByVal fClose As Single) As Single
    Dim sNativeFunc As String = String.Empty
    Dim dblAdjustment As Double
    Dim dblPower As Double
    Dim dblDifference As Double

    Try
      'both typical price and current price must be greater than 0
      If fTypicalPrice <= 0 OrElse fClose <= 0 Then
        CalculatePriceAdjustment = 0
        Exit Function
      End If

      'find the difference, rounded to the power of 10
      dblPower = Math.Log10(fTypicalPrice)
      dblDifference = dblPower - Math.Log10(fClose)
      If dblDifference > 1 Then
        dblAdjustment = Math.Pow(10, Math.Floor(dblDifference))
      ElseIf dblDifference < -1 Then
        dblAdjustment = Math.Pow(10, Math.Ceiling(dblDifference))
      Else
        dblAdjustment = 1
      End If

      'round to 5 decimal places, we don't need much more precision than that
      CalculatePriceAdjustment = CSng(Math.Round(dblAdjustment, 5))

    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

  Private Function GetForexExtraDP(ByVal sCommodity As String, ByVal bBaseCurrency As Boolean, ByVal oDP As CNSDPBase, ByRef bDPUSDBase As Boolean) As CNSDPBase
    Dim bDownloadData As Boolean
    Dim dtLastTry As Date
    Dim sCurrency As String
    Dim sExginSecID As String
    Dim oExginData As IOTRTData
    Dim oDPExtra As CNSDPBase

    ' The text is upper-cased, so lower-case commodity names map to the same series IDs.
    sCurrency = TIIf(bBaseCurrency, sCommodity.Substring(0, 3).ToUpper(), sCommodity.Substring(3, 3).ToUpper())
    If sCurrency = "JPY" Then
      'Use USD/JPY for Japanese Yen, not inverted
      sExginSecID = "USD" & sCurrency
    Else
      sExginSecID = sCurrency & "USD"
    End If

    ' The flag follows the direction tried, and is updated below if the inverse is used.
    bDPUSDBase = sExginSecID.StartsWith("USD")

    'Get base securityBaseToUSD never get or create, client server mode only
    oExginData = goIDataServer.GetDataReference(sExginSecID, oDP.Country, oDP.Exchange, oDP.SymbolType, Nothing, Nothing)

    If Not oExginData.InvalidSymbol Then
      ' Downloads are attempted only in runtime mode with a connected server and a real-time feed,
      ' and only when data for this periodicity and compression has not finished loading.
      If goGlobals.Mode = enuMode.REAL_MODE AndAlso goIDataServer.Connected AndAlso goGlobals.RealTimeDataFeed Then
        If Not oExginData.DataLoadDonePC(oDP.Periodicity, oDP.Compression) Then
          'If data access failed before then do not try to download again within 5 minutes
          If gcolDownloadFailures.TryGetValue(sExginSecID, dtLastTry) Then
            bDownloadData = (Date.Now.Subtract(dtLastTry).TotalMinutes > 5)
            If bDownloadData Then gcolDownloadFailures.Remove(sExginSecID)
          Else
            bDownloadData = True
          End If

          If bDownloadData Then
            goProcess.ProcessMajor = TL("Downloading data for %1...", sExginSecID)
            Try
              'Request for the years of history to download
              oExginData.RequestAllMissingData(True, 30, True, True)
              goProcess.ProcessMajor = TL("Download data for %1 completed.", sExginSecID)
            Catch ex As System.Exception
              gcolDownloadFailures.Add(sExginSecID, Date.Now)
              Call modOTError.LogException(ex, False)
              goProcess.ProcessMajor = TL("%1: Download data error.", sExginSecID)
              ' MessageBox.Show blocks this thread until the user closes the box, so the profit
              ' setup waits on the user after a failed download.
              MessageBox.Show(TL("Failed to download the data for %1%2%3", sExginSecID, vbNewLine, ex.Message), _
                            TL("Data Download Failure"), MessageBoxButtons.OK)
            End Try
          End If
        End If
      End If

      ' This is checked again because the download above may have changed the symbol state.
      If Not oExginData.InvalidSymbol Then
        'Shares same Country, Exchange and SymbolType
        oDPExtra = oDP.GetDPExEx(sExginSecID, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, True)
      End If
    End If

    'In case USDXXX is not available, get the invert direction
    If oExginData.InvalidSymbol Then
      If sCurrency = "JPY" Then
        sExginSecID = sCurrency & "USD"
      Else
        sExginSecID = "USD" & sCurrency
      End If
      bDPUSDBase = sExginSecID.StartsWith("USD")

      'Get base securityToUSD never get or create, client server mode only
      oExginData = goIDataServer.GetDataReference(sExginSecID, oDP.Country, oDP.Exchange, oDP.SymbolType, Nothing, Nothing)

      If Not oExginData.InvalidSymbol Then
        If goGlobals.Mode = enuMode.REAL_MODE AndAlso goIDataServer.Connected AndAlso goGlobals.RealTimeDataFeed Then
          If Not oExginData.DataLoadDonePC(oDP.Periodicity, oDP.Compression) Then
            'If data access failed before then do not try to download again within 5 minutes
            If gcolDownloadFailures.TryGetValue(sExginSecID, dtLastTry) Then
              bDownloadData = (Date.Now.Subtract(dtLastTry).TotalMinutes > 5)
              If bDownloadData Then gcolDownloadFailures.Remove(sExginSecID)
            Else
              bDownloadData = True
            End If

            If bDownloadData Then
              goProcess.ProcessMajor = TL("Downloading data for %1...", sExginSecID)
              Try
                'Request for the years of history to download
                oExginData.RequestAllMissingData(True, 30, True, True)
                goProcess.ProcessMajor = TL("Download data for %1 completed.", sExginSecID)
              Catch ex As System.Exception
                gcolDownloadFailures.Add(sExginSecID, Date.Now)
                Call modOTError.LogException(ex, False)
                goProcess.ProcessMajor = TL("%1: Download data error.", sExginSecID)
                MessageBox.Show(TL("Failed to download the data for %1%2%3.", sExginSecID, vbNewLine, ex.Message), _
                              TL("Data Download Failure"), MessageBoxButtons.OK)
              End Try
            End If
          End If
        End If

        If Not oExginData.InvalidSymbol Then
          'Shares same Country, Exchange and SymbolType
          oDPExtra = oDP.GetDPExEx(sExginSecID, oDP.Country, oDP.Exchange, oDP.SymbolType, oDP.Periodicity, oDP.Compression, True)
        End If
      End If
    End If

    ' Nothing here makes later margin or exchange-rate lookups from a series return False.
    Return oDPExtra
  End Function

  'SetMargin - common function to set the current margin given a record.
  Private Function SetMarginInternal(ByVal nRecord As Integer, ByVal dDate As Date, _
      ByVal dExchangeRate As Double) As Boolean

    ' The default is stored first, so non-forex symbols succeed with margin = default. Every forex
    ' failure path below also leaves the default in place.
    mdCurrentMargin = mdDefaultMargin
    If mnSymbolType <> enuSymbolType.enuSymbolTypeForex Then
      Return True
    End If

    Dim dMargin As Double
    ' Base-priced pairs take the caller's rate as the margin rate and counter-priced pairs use 1.
    ' Only other indicators read the margin series.
    If mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyBase Then
      dMargin = dExchangeRate
    ElseIf mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter Then
      dMargin = 1 'Margin is counter priced, always 1
    Else 'Unknown, get from DP
      If moDPMargin Is Nothing Then
        Return False
      End If

      Dim nRecordDP As Integer
      ' A non-negative record is an index into the run series, translated to a date. The Date
      ' overloads pass -1 to use dDate instead.
      If nRecord >= 0 Then
        'Set record by data of profit row item date

        If moDPRun Is Nothing Then
          Return False
        End If

        nRecordDP = moDPMargin.FindRecordByDate(moDPRun.Date(nRecord))
      Else
        nRecordDP = moDPMargin.FindRecordByDate(dDate)
      End If

      If nRecordDP < 0 Then
        Return False
      End If

      ' A USD-first series such as USDJPY quotes the other currency per dollar, so it is inverted.
      ' A close of 150 gives a margin rate of about 0.00667.
      If mbDPMarginUSDBase Then
        dMargin = 1 / moDPMargin.Close(nRecordDP)
      Else
        dMargin = moDPMargin.Close(nRecordDP)
      End If
    End If

    'Final margin is the near value
    mdCurrentMargin = Math.Round(dMargin * mdPriceFactor / mdLeverage, 4)

    SetMarginInternal = True
  End Function

  'setExchangeRate - common function to set exchangerate.
  Private Function SetExchangeRateInternal(ByVal nRecord As Integer, _
                    ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean

    mdCurrentExchangeRate = mdDefaultExchangeRate
    If (mnSymbolType <> enuSymbolType.enuSymbolTypeForex) Then
      SetExchangeRateInternal = True
      Exit Function
    End If

    ' This is the mirror of the margin rule: base-priced pairs use 1 and counter-priced pairs use
    ' the caller's rate.
    If mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyBase Then
      mdCurrentExchangeRate = 1
    ElseIf mnCurrencyIndicator = enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter Then
      mdCurrentExchangeRate = dExchangeRate
    Else
      If moDPExchangeRate Is Nothing Then
        Return False
      End If

      Dim nRecordDP As Integer
      If nRecord >= 0 Then
        'Set record by data of profit row item date
        If moDPRun Is Nothing Then
          Return False
        End If

        nRecordDP = moDPExchangeRate.FindRecordByDate(moDPRun.Date(nRecord))
      Else
        nRecordDP = moDPExchangeRate.FindRecordByDate(dDate)
      End If

      If nRecordDP < 0 Then
        Return False
      End If

      ' The direction is the reverse of the margin case: a USD-first series is used as is, and an
      ' XXXUSD series is inverted. A GBPUSD close of 1.25 gives 0.8.
      If mbDPExchangeRateUSDBase Then
        mdCurrentExchangeRate = moDPExchangeRate.Close(nRecordDP)
      Else
        mdCurrentExchangeRate = 1 / moDPExchangeRate.Close(nRecordDP)
      End If
    End If

    ' A non-positive result is left stored, so the ExchangeRate property falls back to
    ' DefaultExchangeRate while the caller is told the lookup failed.
    If mdCurrentExchangeRate <= 0 Then Return False

    SetExchangeRateInternal = True
  End Function

  '$DESCRIPTION$ Compare between two CProfitData objects for sorting purposes
  Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    Dim sNativeFunc As String = String.Empty
    Try
      Dim nRet As Integer
      Dim oData As CProfitData

      ' Any object that is not a CProfitData makes CType throw.
      oData = CType(obj, CProfitData)

      ' Keys are compared in this fixed order. LotSize, Leverage, CurrencyIndicator and
      ' PriceAdjustment are not compared, so instances differing only in those sort as equal.
      nRet = Me.mnSymbolType.CompareTo(oData.mnSymbolType)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdPriceFactor.CompareTo(oData.mdPriceFactor)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdDefaultMargin.CompareTo(oData.mdDefaultMargin)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdCurrentMargin.CompareTo(oData.mdCurrentMargin)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdDefaultExchangeRate.CompareTo(oData.mdDefaultExchangeRate)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdCurrentExchangeRate.CompareTo(oData.mdCurrentExchangeRate)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdSpread.CompareTo(oData.mdSpread)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      nRet = mdPip.CompareTo(oData.mdPip)
      If nRet <> 0 Then CompareTo = nRet : Exit Function

      CompareTo = 0
    Catch ex As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeFunc)
      Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeFunc, False)
    End Try
  End Function

End Class
