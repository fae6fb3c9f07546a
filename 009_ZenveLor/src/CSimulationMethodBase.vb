' Provides the abstract base for position-sizing simulation methods. A subclass must supply
' CalculateInvestment and PositionUnit; every other hook here has a default that does nothing,
' returns a neutral value, or hands off to a shared helper. The shared helpers turn a finished
' CEquityStatistics into text: GetStatName maps an enuSimulationStat member to a label,
' GetStatValue formats the matching field, and DisplayStatistics writes a fixed sequence of
' label/value rows into an owner-drawn list control. CalcInvestmentValue is a separate shared
' pricing formula that subclasses can call when valuing an open position. Every member uses the
' same filtered Try/Catch: an exception is logged only when modOTError.FilterNativeException
' accepts it, and otherwise it propagates to the caller.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' MustInherit, so only subclasses are created. Each subclass must implement the two MustOverride
''' members and may override any of the Overridable defaults below.
''' </summary>
Public MustInherit Class CSimulationMethodBase
    Inherits CPlottableBase

    ''' <summary>
    ''' Members have no explicit values, so they number 0, 1, 2 … in declaration order. Inserting a
    ''' member shifts the numeric value of every member after it. The same member names are matched
    ''' by hand in GetStatName, GetStatValue and DisplayStatistics, so a new member needs a case in
    ''' each of these or it falls through to their Case Else text.
    ''' </summary>
    Public Enum enuSimulationStat
        enuMethodID
        enuMethodPassed
        enuMethodName
        enuStartingEquity
        enuFinalEquity

        '' position sizing
        enuEquityHigh
        enuEquityLow
        enuNetProfit
        enuROI
        enuProfitFactor
        enuReturnDrawDownRatio          ' Also known as Recovery Factor, MAR Ratio defined as percent gained relative to percent lost
        enuSharpeRatioModified
        enuMaxSize
        enuMaxSizeDollar
        enuMinSize
        enuMinSizeDollar
        enuAvgSize
        enuAvgSizeDollar

        '' probable trade outcomes given entered on this index
        enuNumberOfTrades
        enuHR   '' Hit rate or percent profitable
        enuWinLossRatio
        enuLargestWin
        enuLargestWinPercent
        enuAvgWinPercent
        enuAvgWinDollar
        enuMaxConsecutiveWins
        enuLargestLoss
        enuLargestLossPercent
        enuAvgLossDollar
        enuAvgLossPercent
        enuMaxConsecutiveLosses
        enuAvgProfitDollar
        enuAvgProfitPercent

        '' drawdown
        enuMaxDrawDownDollar
        enuMaxDrawDownPercent
        ''' <summary>
        ''' The value for this member is a date, not a number; GetStatValue formats it with
        ''' FormatDateTime.
        ''' </summary>
        enuMaxDrawDownDate
        enuLargestLossOnEquity

        '' Average percent of Equity invested
        enuAvgInvestedPercent

        '' Probable trade error 
        enuProfitStandardDeviation

        ''' <summary>
        ''' The monthly and quarterly drawdown members have labels and formatted values, but the
        ''' shared DisplayStatistics does not list them. Only the yearly drawdown, yearly ROI and
        ''' Calmar rows appear in its Equity Analysis section.
        ''' </summary>
        enuAvgMonthlyDrawdownPercent
        enuAvgQuarterlyDrawdownPercent
        enuAvgYearlyDrawdownPercent
        enuAvgYearlyROI
        enuCalmarRatio
        ''' <summary>
        ''' Sentinel that sits after every real statistic. GetStatName and GetStatValue both return
        ''' the literal text "enuLastEnum" for it rather than a label or a value.
        ''' </summary>
        enuLastEnum
    End Enum

    ''' <summary>
    ''' Backing field for the Optimize property. It is Protected, so subclasses can read it directly
    ''' without going through the property's error wrapper.
    ''' </summary>
    Protected mbOptimize As Boolean

    ''' <summary>
    ''' The one sizing calculation that every subclass must provide. It receives the data provider,
    ''' the equity parameters, the current run details, the order arrays and the margin figure, and
    ''' returns a Double. A subclass can value positions with the shared CalcInvestmentValue,
    ''' passing dMargin through.
    ''' </summary>
    Public MustOverride Function CalculateInvestment(ByVal oDP As CNSDPBase, _
                                                     ByVal oParameters As CEquityParameters, _
                                                     ByVal oEquityRunDetails As CEquityRunDetails, _
                                                     ByVal aoEquityOrder() As CEquityOrder, _
                                                     ByVal dMargin As Double, _
                                                     ByVal aoAllEquityOrder() As CEquityOrder) As Double

    ''' <summary>
    ''' Each subclass must declare the unit its position sizes are expressed in, as an
    ''' enuPositionUnit value.
    ''' </summary>
    Public MustOverride ReadOnly Property PositionUnit As enuPositionUnit

    ''' <summary>
    ''' Values a holding in one of two ways. The stock symbol type is marked to market at the
    ''' current price. Every other symbol type is valued as margin held per unit plus open profit
    ''' scaled by dPriceFactor, and dEntryPrice is only used in that second branch. Being Shared, it
    ''' reads no instance state.
    ''' </summary>
    Protected Shared Function CalcInvestmentValue(ByVal nSymbolType As enuSymbolType, _
                                                  ByVal dShares As Double, _
                                                  ByVal dEntryPrice As Double, _
                                                  ByVal dCurrentPrice As Double, _
                                                  ByVal dPriceFactor As Double, _
                                                  ByVal dMargin As Double) As Double
        Dim dValue As Double

        ' The test is an exact match on enuSymbolTypeStock. Any other enuSymbolType value,
        ' including ones added later, takes the margin-based branch.
        If nSymbolType = enuSymbolType.enuSymbolTypeStock Then
            ' Example: 10 shares with dCurrentPrice 50 give 500. For this branch dEntryPrice,
            ' dPriceFactor and dMargin have no effect on the result.
            dValue = dShares * dCurrentPrice
        Else
            ' Example: 2 units, dMargin 3000, entry 100, current 102, dPriceFactor 50 gives 2*3000
            ' + (102-100)*50*2 = 6000 + 200 = 6200. A price below entry makes the second term
            ' negative, so the value drops beneath the margin held.
            dValue = dShares * dMargin + (dCurrentPrice - dEntryPrice) * dPriceFactor * dShares
        End If

        Return dValue

    End Function 'CalcInvestmentValue

    ''
    '' Default definitions for optional methods to be overridden in subclasses (instead of 
    '' having the user writing one for every single method they create ...
    ''
    Public Overridable Sub PositionReset()
        ' Default hook with an empty Try, so calling it does nothing. The same shape recurs in
        ' every member of this class. sNativeInfo is handed to FilterNativeException and then
        ' appended to the logged stack trace. Because the Catch has a When filter, an exception
        ' the filter rejects is not caught here and goes up to the caller.
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'PositionReset

    ''' <summary>
    ''' Default entry hook that does nothing. oEntryDetails and oEquityOrder are ByRef, so an
    ''' override can replace either object reference and the caller will see the new reference.
    ''' </summary>
    Public Overridable Sub PositionEntered(ByVal oParameters As CEquityParameters, _
                                           ByVal oDP As CNSDPBase, _
                                           ByRef oEntryDetails As CEntryDetails, _
                                           ByRef oEquityOrder As CEquityOrder)
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'PositionEntered

    ''' <summary>
    ''' Default close hook that does nothing. Unlike PositionEntered, oEntryDetails is passed ByVal
    ''' here, so an override can modify that object but cannot swap it for a different one;
    ''' oEquityOrder stays ByRef.
    ''' </summary>
    Public Overridable Sub PositionClosed(ByVal oParameters As CEquityParameters, _
                                          ByVal oDP As CNSDPBase, _
                                          ByVal oEntryDetails As CEntryDetails, _
                                          ByRef oEquityOrder As CEquityOrder)
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'PositionClosed

    ''' <summary>
    ''' Instance overload that subclasses can override to show their own rows. The default ignores
    ''' oDP and oCalc.
    ''' </summary>
    Public Overridable Sub DisplayStatistics(ByVal ctlStatistics As IOTListBoxOwnerDrawn, _
                                             ByVal oDP As COTDPBase, _
                                             ByVal oCalc As CCalculationsBase, _
                                             ByVal oStats As CEquityStatistics)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Overload resolution on the two arguments picks the Shared DisplayStatistics below,
            ' so this call does not recurse into itself.
            DisplayStatistics(ctlStatistics, oStats)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'DisplayStatistics

    ''' <summary>
    ''' Default constraint check that accepts every run. If an exception is caught and logged, the
    ''' function ends without a Return, so it yields False, the Boolean default.
    ''' </summary>
    Public Overridable Function ConstraintsMet(ByVal oEquityBase As CEquityRunDetails, _
                                               ByVal oStats As CEquityStatistics) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'ConstraintsMet

    ''' <summary>
    ''' Default optimization rule: a run beats the current best only when its current equity is
    ''' strictly higher. Other statistics are not looked at, and oStats and oBestStats go unused.
    ''' </summary>
    Public Overridable Function Optimized(ByVal oEquityBase As CEquityRunDetails, _
                                          ByVal oStats As CEquityStatistics, _
                                          ByVal oBestEquity As CEquityRunDetails, _
                                          ByVal oBestStats As CEquityStatistics) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Example: 10,500 against a best of 10,000 returns True. Equal equity of 10,500
            ' against 10,500 returns False, so a tie does not replace the best run. If either run
            ' is Nothing, the resulting exception goes through the filtered Catch, and a caught
            ' error returns False.
            Return oEquityBase.dCurrentEquity > oBestEquity.dCurrentEquity
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'Optimized

    ''' <summary>
    ''' Default commission model that charges nothing on both entry and exit, whatever the quantity
    ''' and price. Overriding it is the only way to add commission costs for a method.
    ''' </summary>
    Public Overridable Function CalculateCommissions(ByVal oProfitData As IProfitData, _
                                                     ByVal oCommissions As ICommissions, _
                                                     ByVal oEntryDetails As CEntryDetails, _
                                                     ByVal dQuantity As Double, _
                                                     ByVal dPrice As Double, _
                                                     ByVal bEntry As Boolean, _
                                                     ByVal oDP As CNSDPBase) As Double
        Dim sNativeInfo As String = String.Empty

        Try
            Return 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'CalculateCommissions

    ''' <summary>
    ''' Default equity adjustment that does nothing. oEquityBase is ByRef, so an override may
    ''' substitute a different run-details object for the caller.
    ''' </summary>
    Public Overridable Sub AdjustEquity(ByRef oEquityBase As CEquityRunDetails)
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'AdjustEquity

    ''' <summary>
    ''' Defaults to False; a subclass that overrides EditAdvancedSettings would pair it with True
    ''' here.
    ''' </summary>
    Public Overridable ReadOnly Property HasAdvancedSettings As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property 'HasAdvancedSettings

    ''' <summary>
    ''' Default settings editor with an empty body.
    ''' </summary>
    Public Overridable Sub EditAdvancedSettings()
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'EditAdvancedSettings

    ''' <summary>
    ''' Only the getter goes through the filtered error wrapper. The setter is a plain assignment to
    ''' mbOptimize.
    ''' </summary>
    Public Property Optimize As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return mbOptimize
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbOptimize = value
        End Set
    End Property 'Optimize

    ''' <summary>
    ''' Default step of 0 for both this property and GetIncrementThreshold, which is returned as a
    ''' Single.
    ''' </summary>
    Public Overridable ReadOnly Property GetPositionIncrement As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property 'GetPositionIncrement

    Public Overridable ReadOnly Property GetIncrementThreshold As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property 'GetIncrementThreshold

    ''' <summary>
    ''' Defaults to False, so subclasses opt in by overriding it.
    ''' </summary>
    Public Overridable ReadOnly Property ShowSettingsButton As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property 'ShowSettingsButton

    'Simulation Utility Code helper Functions

    Public Shared Sub DisplayStatistics(ByVal ctlStatistics As IOTListBoxOwnerDrawn, _
                                         ByVal oStats As CEquityStatistics)
        ' Builds the whole statistics panel in a fixed order: a title row with the method name,
        ' then the Equity, Equity Analysis, Position Size, Trades and Simulation Parameters
        ' sections. Every statistic row is the pair GetStatName / GetStatValue for the same enum
        ' member. Section headings are bold dark blue rows followed by a line separator.
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nStat As Integer

            ' Without a control there is nothing to draw, so it returns before touching the
            ' statistics.
            If ctlStatistics Is Nothing Then
                Exit Sub
            End If

            ' Clear comes before BeginUpdate, so earlier rows are gone before the new batch
            ' starts. Every successful path below finishes with EndUpdate.
            ctlStatistics.Clear()
            ctlStatistics.BeginUpdate()

            ' A missing statistics object yields a one-message panel instead of a list. This check
            ' also guarantees that GetStatValue, which reads oStats directly, is never handed
            ' Nothing from this method.
            If oStats Is Nothing Then
                ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)
                ctlStatistics.Add(TL("No stats to display!"), "", FontStyle.Bold, Color.DarkBlue)
                ctlStatistics.EndUpdate()
                Exit Sub
            End If

            ' The title row shows oStats.sMethodName as it stands, unlike the section headings,
            ' which go through TL.
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)
            ctlStatistics.Add(oStats.sMethodName, "", FontStyle.Bold, Color.DarkBlue)

            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmpty)

            ' Shows starting equity, high, low and final equity, in that order.
            ctlStatistics.Add(TL("Equity"), "", FontStyle.Bold, Color.DarkBlue)
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuStartingEquity), GetStatValue(oStats, enuSimulationStat.enuStartingEquity))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuEquityHigh), GetStatValue(oStats, enuSimulationStat.enuEquityHigh))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuEquityLow), GetStatValue(oStats, enuSimulationStat.enuEquityLow))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuFinalEquity), GetStatValue(oStats, enuSimulationStat.enuFinalEquity))

            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmpty)
            ctlStatistics.Add(TL("Equity Analysis"), "", FontStyle.Bold, Color.DarkBlue)
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)
            ' The drawdown date row sits between the money and percentage rows. GetStatValue
            ' renders it as a date rather than a number.
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuNetProfit), GetStatValue(oStats, enuSimulationStat.enuNetProfit))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuROI), GetStatValue(oStats, enuSimulationStat.enuROI))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxDrawDownDollar), GetStatValue(oStats, enuSimulationStat.enuMaxDrawDownDollar))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxDrawDownPercent), GetStatValue(oStats, enuSimulationStat.enuMaxDrawDownPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxDrawDownDate), GetStatValue(oStats, enuSimulationStat.enuMaxDrawDownDate))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuLargestLossOnEquity), GetStatValue(oStats, enuSimulationStat.enuLargestLossOnEquity))

            ' Ratio rows come out with two decimals; the yearly ROI and yearly drawdown rows come
            ' out as percentages with one decimal.
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuProfitFactor), GetStatValue(oStats, enuSimulationStat.enuProfitFactor))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuReturnDrawDownRatio), GetStatValue(oStats, enuSimulationStat.enuReturnDrawDownRatio))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuSharpeRatioModified), GetStatValue(oStats, enuSimulationStat.enuSharpeRatioModified))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgYearlyROI), GetStatValue(oStats, enuSimulationStat.enuAvgYearlyROI))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgYearlyDrawdownPercent), GetStatValue(oStats, enuSimulationStat.enuAvgYearlyDrawdownPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuCalmarRatio), GetStatValue(oStats, enuSimulationStat.enuCalmarRatio))

            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmpty)
            ctlStatistics.Add(TL("Position Size"), "", FontStyle.Bold, Color.DarkBlue)
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)
            ' Each size is shown twice, first as a raw count and then in currency, for max, min
            ' and average.
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxSize), GetStatValue(oStats, enuSimulationStat.enuMaxSize))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxSizeDollar), GetStatValue(oStats, enuSimulationStat.enuMaxSizeDollar))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMinSize), GetStatValue(oStats, enuSimulationStat.enuMinSize))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMinSizeDollar), GetStatValue(oStats, enuSimulationStat.enuMinSizeDollar))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgSize), GetStatValue(oStats, enuSimulationStat.enuAvgSize))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgSizeDollar), GetStatValue(oStats, enuSimulationStat.enuAvgSizeDollar))

            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmpty)
            ctlStatistics.Add(TL("Trades"), "", FontStyle.Bold, Color.DarkBlue)
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)
            ' The trades section is split by half-height empty rows into groups: totals, win
            ' statistics, loss statistics and average profit.
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuNumberOfTrades), GetStatValue(oStats, enuSimulationStat.enuNumberOfTrades))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuHR), GetStatValue(oStats, enuSimulationStat.enuHR))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuWinLossRatio), GetStatValue(oStats, enuSimulationStat.enuWinLossRatio))
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuLargestWin), GetStatValue(oStats, enuSimulationStat.enuLargestWin))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuLargestWinPercent), GetStatValue(oStats, enuSimulationStat.enuLargestWinPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgWinDollar), GetStatValue(oStats, enuSimulationStat.enuAvgWinDollar))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgWinPercent), GetStatValue(oStats, enuSimulationStat.enuAvgWinPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxConsecutiveWins), GetStatValue(oStats, enuSimulationStat.enuMaxConsecutiveWins))
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuLargestLoss), GetStatValue(oStats, enuSimulationStat.enuLargestLoss))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuLargestLossPercent), GetStatValue(oStats, enuSimulationStat.enuLargestLossPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgLossDollar), GetStatValue(oStats, enuSimulationStat.enuAvgLossDollar))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgLossPercent), GetStatValue(oStats, enuSimulationStat.enuAvgLossPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuMaxConsecutiveLosses), GetStatValue(oStats, enuSimulationStat.enuMaxConsecutiveLosses))
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgProfitDollar), GetStatValue(oStats, enuSimulationStat.enuAvgProfitDollar))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgProfitPercent), GetStatValue(oStats, enuSimulationStat.enuAvgProfitPercent))
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmptyHalf)

            ' These two rows come after the last half-height spacer with no heading of their own,
            ' so they show up at the end of the Trades section.
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuAvgInvestedPercent), GetStatValue(oStats, enuSimulationStat.enuAvgInvestedPercent))
            ctlStatistics.Add(GetStatName(enuSimulationStat.enuProfitStandardDeviation), GetStatValue(oStats, enuSimulationStat.enuProfitStandardDeviation))


            ''
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuEmpty)
            ctlStatistics.Add(TL("Simulation Parameters"), "", FontStyle.Bold, Color.DarkBlue)
            ctlStatistics.Add(IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine)

            ' Only afValues is tested for Nothing. The loop is bounded by asNames.Length and
            ' indexes afValues with the same counter, so asNames must be non-null here and
            ' afValues must have at least as many entries as asNames.
            If oStats.tOptimizedParams.afValues IsNot Nothing Then
                ' Each optimized parameter is one row: its name, then its value formatted "0.#".
                ' For example, 2.5 prints as "2.5" and 3.14 as "3.1".
                For nStat = 0 To oStats.tOptimizedParams.asNames.Length - 1
                    ctlStatistics.Add(oStats.tOptimizedParams.asNames(nStat), _
                                      Format$(oStats.tOptimizedParams.afValues(nStat), "0.#"))
                Next nStat
            End If
            ' This EndUpdate is reached only on the normal path. The empty-statistics branch above
            ' calls EndUpdate itself before it exits.
            ctlStatistics.EndUpdate()
            ''
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'DisplayStatistics

    ''' <summary>
    ''' Maps a statistic member to its display label. MethodID, Passed and the sentinel are returned
    ''' as literal text, and every other label is passed through TL. If an exception is caught and
    ''' logged, the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Shared Function GetStatName(ByVal nStat As enuSimulationStat) As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' Case order does not matter, since every member is matched by value. Matching
            ' GetStatValue case by case is what keeps labels and values paired.
            Select Case nStat

                Case enuSimulationStat.enuMethodID
                    Return "MethodID"

                Case enuSimulationStat.enuMethodPassed
                    Return "Passed"

                Case enuSimulationStat.enuMethodName
                    Return TL("Method Name")

                Case enuSimulationStat.enuStartingEquity
                    Return TL("Starting Equity")

                Case enuSimulationStat.enuEquityHigh
                    Return TL("High Equity")

                Case enuSimulationStat.enuEquityLow
                    Return TL("Low Equity")

                Case enuSimulationStat.enuFinalEquity
                    Return TL("Final Equity")

                Case enuSimulationStat.enuNetProfit
                    Return TL("Net Profit")

                Case enuSimulationStat.enuROI
                    Return TL("ROI")

                Case enuSimulationStat.enuProfitFactor
                    Return TL("Profit Factor")

                Case enuSimulationStat.enuReturnDrawDownRatio
                    Return TL("Return-Drawdown Ratio")

                Case enuSimulationStat.enuSharpeRatioModified
                    Return TL("Modified Sharpe Ratio")

                Case enuSimulationStat.enuLargestLossOnEquity
                    Return TL("Largest Loss On Equity")

                Case enuSimulationStat.enuAvgSize
                    Return TL("Avg Size")

                Case enuSimulationStat.enuAvgSizeDollar
                    Return TL("Avg Size $")

                Case enuSimulationStat.enuMaxSize
                    Return TL("Max Size")

                Case enuSimulationStat.enuMaxSizeDollar
                    Return TL("Max Size $")

                Case enuSimulationStat.enuMinSize
                    Return TL("Min Size")

                Case enuSimulationStat.enuMinSizeDollar
                    Return TL("Min Size $")

                Case enuSimulationStat.enuNumberOfTrades
                    Return TL("Number of Trades")

                Case enuSimulationStat.enuHR
                    Return TL("Percent Profitable")

                Case enuSimulationStat.enuWinLossRatio
                    Return TL("Win-Loss ratio")

                Case enuSimulationStat.enuLargestWin
                    Return TL("Largest Win")

                Case enuSimulationStat.enuLargestWinPercent
                    Return TL("Largest Win %")

                Case enuSimulationStat.enuAvgWinDollar
                    Return TL("Average Win")

                Case enuSimulationStat.enuAvgWinPercent
                    Return TL("Average Win %")

                Case enuSimulationStat.enuMaxConsecutiveWins
                    Return TL("Max Consecutive Wins")

                Case enuSimulationStat.enuLargestLoss
                    Return TL("Largest Loss")

                Case enuSimulationStat.enuLargestLossPercent
                    Return TL("Largest Loss %")

                Case enuSimulationStat.enuAvgLossDollar
                    Return TL("Average Loss")

                Case enuSimulationStat.enuAvgLossPercent
                    Return TL("Average Loss %")

                Case enuSimulationStat.enuMaxConsecutiveLosses
                    Return TL("Max Consecutive Losses")

                Case enuSimulationStat.enuAvgProfitDollar
                    Return TL("Average Profit")

                Case enuSimulationStat.enuAvgProfitPercent
                    Return TL("Average Profit %")

                Case enuSimulationStat.enuMaxDrawDownDollar
                    Return TL("Max Drawdown")

                Case enuSimulationStat.enuMaxDrawDownPercent
                    Return TL("Max Drawdown %")

                Case enuSimulationStat.enuMaxDrawDownDate
                    Return TL("Max Drawdown % Date")

                Case enuSimulationStat.enuAvgMonthlyDrawdownPercent
                    Return TL("Avg Monthly Drawdown %")

                Case enuSimulationStat.enuAvgQuarterlyDrawdownPercent
                    Return TL("Avg Quarterly Drawdown %")

                Case enuSimulationStat.enuAvgYearlyDrawdownPercent
                    Return TL("Avg Ann MDD")

                Case enuSimulationStat.enuAvgYearlyROI
                    Return TL("Avg Ann ROI")

                Case enuSimulationStat.enuCalmarRatio
                    Return TL("Calmar Ratio")

                Case enuSimulationStat.enuAvgInvestedPercent
                    Return TL("Average Invested %")

                Case enuSimulationStat.enuProfitStandardDeviation
                    Return TL("Profit Standard Deviation")

                ' The sentinel gets its own case so it is not reported as an unknown value by Case
                ' Else.
                Case enuSimulationStat.enuLastEnum
                    Return "enuLastEnum"

                Case Else
                    ' A value outside the listed cases reports its number, so a cast integer 99
                    ' gives "enuSimulationStat.? (99)". Concatenating an enum with & gives its
                    ' numeric string, not its member name.
                    Return "enuSimulationStat.?" & " (" & nStat & ")"

            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function ' GetStatName

    ''' <summary>
    ''' Formats one statistic from oStats as display text. Money values get the culture's currency
    ''' symbol and no decimals; ratios held as fractions are shown as percentages. oStats must not
    ''' be Nothing for any member that reads a field. A caught error returns Nothing.
    ''' </summary>
    Public Shared Function GetStatValue(ByVal oStats As CEquityStatistics, _
                                          ByVal nStat As enuSimulationStat) As String
        Dim sNativeInfo As String = String.Empty
        ' Read on every call, so a change to the current culture shows up the next time a value is
        ' formatted.
        Dim sCurrency As String

        Try
            ' To apply user's currency symbol setting
            sCurrency = Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol

            Select Case nStat

                ' MethodID and Passed have no field in CEquityStatistics that this method reads,
                ' so both return the fixed text "(unknown)".
                Case enuSimulationStat.enuMethodID
                    Return "(unknown)"

                Case enuSimulationStat.enuMethodPassed
                    Return "(unknown)"

                Case enuSimulationStat.enuMethodName
                    Return oStats.sMethodName

                Case enuSimulationStat.enuStartingEquity
                    ' The currency symbol is simply placed before a whole-number format with no
                    ' grouping. For example, 12345.67 becomes the symbol followed by "12346", and
                    ' a negative value puts the minus sign after the symbol.
                    Return sCurrency & Format$(oStats.dblStartingEquity, "0")

                Case enuSimulationStat.enuEquityHigh
                    Return sCurrency & Format$(oStats.dblEquityHigh, "0")

                Case enuSimulationStat.enuEquityLow
                    Return sCurrency & Format$(oStats.dblEquityLow, "0")

                Case enuSimulationStat.enuFinalEquity
                    Return sCurrency & Format$(oStats.dblEndingEquity, "0")

                Case enuSimulationStat.enuNetProfit
                    Return sCurrency & Format$(oStats.dblNetProfit, "0")

                Case enuSimulationStat.enuROI
                    ' The named "Percent" format multiplies by 100 and keeps two decimals, so an
                    ' fROI of 0.1234 shows as "12.34%". The stored value is therefore a fraction,
                    ' not a percentage.
                    Return Format$(oStats.fROI, "Percent")

                Case enuSimulationStat.enuProfitFactor
                    Return Format$(oStats.fProfitFactor, "0.00")

                Case enuSimulationStat.enuReturnDrawDownRatio
                    Return Format$(oStats.fReturnDrawDownRatio, "0.00")

                Case enuSimulationStat.enuSharpeRatioModified
                    Return Format$(oStats.fSharpeRatioModified, "0.00")

                Case enuSimulationStat.enuLargestLossOnEquity
                    Return Format$(oStats.fLargestLossOnEquity, "Percent")

                Case enuSimulationStat.enuMinSize
                    ' Share counts are rounded to whole units with no currency symbol. The same
                    ' format is used for the max and average counts below.
                    Return Format$(oStats.dblMinSizeShares, "0")

                Case enuSimulationStat.enuMaxSize
                    Return Format$(oStats.dblMaxSizeShares, "0")

                Case enuSimulationStat.enuAvgSize
                    Return Format$(oStats.dblAvgSizeShares, "0")

                Case enuSimulationStat.enuMinSizeDollar
                    Return sCurrency & Format$(oStats.dblMinSizeDollar, "0")

                Case enuSimulationStat.enuMaxSizeDollar
                    Return sCurrency & Format$(oStats.dblMaxSizeDollar, "0")

                Case enuSimulationStat.enuAvgSizeDollar
                    Return sCurrency & Format$(oStats.dblAvgSizeDollar, "0")

                Case enuSimulationStat.enuNumberOfTrades
                    ' Counts are whole numbers, so ToString is used without a format pattern.
                    Return oStats.nNumberOfTrades.ToString

                Case enuSimulationStat.enuHR
                    ' "0.0%" also scales by 100 but keeps one decimal, so 0.5678 shows as "56.8%".
                    ' This differs from the two-decimal "Percent" rows.
                    Return Format$(oStats.dblHR, "0.0%")

                Case enuSimulationStat.enuWinLossRatio
                    Return Format$(oStats.fWinLossRatio, "0.0")

                Case enuSimulationStat.enuLargestWin
                    Return sCurrency & Format$(oStats.dblLargestWin, "0")

                Case enuSimulationStat.enuLargestWinPercent
                    Return Format$(oStats.fLargestWinPercent, "0.0%")

                Case enuSimulationStat.enuAvgWinPercent
                    Return Format$(oStats.dblAvgWinPercent, "0.0%")

                Case enuSimulationStat.enuAvgWinDollar
                    Return sCurrency & Format$(oStats.dblAvgWinDollar, "0")

                Case enuSimulationStat.enuMaxConsecutiveWins
                    Return oStats.nMaxConsecutiveWins.ToString

                Case enuSimulationStat.enuLargestLoss
                    Return sCurrency & Format$(oStats.dblLargestLoss, "0")

                Case enuSimulationStat.enuLargestLossPercent
                    Return Format$(oStats.fLargestLossPercent, "0.0%")

                Case enuSimulationStat.enuAvgLossDollar
                    Return sCurrency & Format$(oStats.dblAveLossDollar, "0")

                Case enuSimulationStat.enuAvgLossPercent
                    Return Format$(oStats.dblAvgLossPercent, "0.0%")

                Case enuSimulationStat.enuMaxConsecutiveLosses
                    Return oStats.nMaxConsecutiveLosses.ToString

                Case enuSimulationStat.enuAvgProfitDollar
                    Return sCurrency & Format$(oStats.dblAvgGainDollar, "0")

                Case enuSimulationStat.enuAvgProfitPercent
                    ' Average profit percent and profit standard deviation use the two-decimal
                    ' "Percent" format. The win and loss percentages above use one decimal.
                    Return Format$(oStats.fAvgGainPercent, "Percent")

                Case enuSimulationStat.enuProfitStandardDeviation
                    Return Format$(oStats.fGainStandardDeviation, "Percent")

                Case enuSimulationStat.enuMaxDrawDownDollar
                    Return sCurrency & Format$(oStats.dblMaxDrawDownDollar, "0")

                Case enuSimulationStat.enuMaxDrawDownPercent
                    Return Format$(oStats.fMaxDrawDownPercent, "0.0%")

                Case enuSimulationStat.enuMaxDrawDownDate
                    ' GeneralDate shows the date and also shows a time part when the stored value
                    ' has one.
                    Return FormatDateTime(oStats.dMaxDrawDownDate, DateFormat.GeneralDate)

                Case enuSimulationStat.enuAvgYearlyDrawdownPercent
                    Return Format$(oStats.fAvgYearlyDrawdownPercent, "0.0%")

                Case enuSimulationStat.enuAvgQuarterlyDrawdownPercent
                    Return Format$(oStats.fAvgQuarterlyDrawdownPercent, "0.0%")

                Case enuSimulationStat.enuAvgMonthlyDrawdownPercent
                    Return Format$(oStats.fAvgMonthlyDrawdownPercent, "0.0%")

                Case enuSimulationStat.enuAvgInvestedPercent
                    Return Format$(oStats.fAvgInvestedPercent, "0.0%")

                Case enuSimulationStat.enuAvgYearlyROI
                    Return Format$(oStats.fAvgYealryROI, "0.0%")

                Case enuSimulationStat.enuCalmarRatio
                    Return Format$(oStats.fCalmarRatio, "0.00")

                Case enuSimulationStat.enuLastEnum
                    Return "enuLastEnum"

                Case Else
                    ' Same fallback text as GetStatName, so a member that is missing from either
                    ' method shows up as "enuSimulationStat.? (n)" in the panel.
                    Return "enuSimulationStat.?" & " (" & nStat & ")"

            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'GetStatValue
End Class
