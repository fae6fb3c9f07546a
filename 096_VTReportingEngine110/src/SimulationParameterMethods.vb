' Defines interchangeable position-sizing methods for a trading simulation, each derived from
' CSimulationMethodBase. Each constructor registers a description and a parallel list of parameter
' names, types and defaults. CalculateInvestment turns those parameters into a size for an order,
' drawing on the current equity and run statistics in CEquityRunDetails, the first entry of
' aoEquityOrder, and the buying-power settings in CEquityParameters. PositionUnit says whether
' that size is in dollars or in shares/contracts. The two stepped methods also expose their step
' parameters through GetIncrementThreshold and GetPositionIncrement. Every CalculateInvestment and
' property getter logs any exception that passes the native-exception filter, then returns its
' type's default value (0 for a size).
Option Strict On
Option Explicit On
Imports ZenveLor
Imports System.Runtime.InteropServices

''' <summary>
''' Sizes every trade with one dollar figure and ignores equity, orders and margin.
''' </summary>
Public Class CSimulationFixedDollarAmount
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Fixed Dollar Amount", "Fixed $", "Invests the same dollar amount in every trade.")
        ' The three arrays are parallel, one entry per parameter, in the same order as the
        ' ParameterValue indices used below.
        InitializeParameters(1, New String() {"Dollar Amount"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {10000})
    End Sub

#Region " GetIncrement()    "
    ''' <summary>
    ''' Returns parameter 0 unchanged, 10000 by default. If an exception is logged, dResult keeps
    ''' its initial 0 and that is returned.
    ''' </summary>
    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, _
                                           ByVal oParameters As ZenveLor.CEquityParameters, _
                                           ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, _
                                           ByVal aoEquityOrder() As ZenveLor.CEquityOrder, _
                                           ByVal dMargin As Double, _
                                           ByVal aoAllEquityOrder As ZenveLor.CEquityOrder()) As Double
        Dim dResult As Double
        Dim sNativeError As String = String.Empty

        Try
            dResult = ParameterValue(0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function
#End Region

#Region " PositionUnit property"

    ''' <summary>
    ''' Tells callers that the figure from CalculateInvestment is an amount in dollars.
    ''' </summary>
    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuDollars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Sizes each trade as a fixed percentage of the equity at the time of the call.
''' </summary>
Public Class CSimulationPercentOfEquity
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("% of Equity", "% Equity", "Invests a percentage of the current equity in every trade.")
        InitializeParameters(1, New String() {"Percent of Equity"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {10})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim sNativeError As String = String.Empty

        Try
            ' Parameter 0 is a percentage, so it is divided by 100. For example, equity 50000 at
            ' the default 10 gives 50000 × 0.1 = 5000.
            dResult = oEquityRunDetails.dCurrentEquity * (ParameterValue(0) / 100)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuDollars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Sizes each trade as a percentage of equity that is linearly interpolated from the rating (nADV)
''' of the first order.
''' </summary>
Public Class CSimulationNNPercentOfEquity
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Advisor % of Equity", "Adv % Equity", "Invests a percentage of the current equity that moves with the trade's advisor rating, along the line through two rating-percent points.")
        InitializeParameters(4, New String() {"Low Rating", "Percent at Low Rating", "High Rating", "Percent at High Rating"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, New Single() {0, 5, 100, 15})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim sNativeError As String = String.Empty

        Try
            ' Equal low and high ratings would make the slope below divide by zero, so the percent
            ' at the high rating is applied flat instead.
            If ParameterValue(2) = ParameterValue(0) Then
                dResult = (oEquityRunDetails.dCurrentEquity / 100) * ParameterValue(3)
            Else
                ' Percent = P1 + (nADV − R0) / (R2 − R0) × (P3 − P1), applied to 1% of equity.
                ' With defaults 0, 5, 100, 15 and nADV 60, this gives 5 + 0.6 × 10 = 11, so equity
                ' 50000 yields 500 × 11 = 5500. Ratings outside the low–high range extrapolate;
                ' nADV 120 gives 17%. Only aoEquityOrder(0) is read, so the array must hold at
                ' least one order.
                dResult = (oEquityRunDetails.dCurrentEquity / 100) * (ParameterValue(1) + ((aoEquityOrder(0).nADV - ParameterValue(0)) / (ParameterValue(2) - ParameterValue(0))) * (ParameterValue(3) - ParameterValue(1)))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuDollars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Sizes each trade from current equity times the run's dOptimalF, scaled by a factor and
''' optionally capped by buying power.
''' </summary>
Public Class CSimulationOptimalF
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Optimal f", "Optimal f", "Invests the current equity times the optimal f of the trades, scaled by a factor.")
        InitializeParameters(1, New String() {"Factor"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {0.5})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim dExcessMargin As Double
        Dim dMaxPosition As Double
        Dim sNativeError As String = String.Empty

        Try
            Dim dFactor As Double
            Dim dPosSize As Double
            dFactor = ParameterValue(0)

            ' Base size is equity × dOptimalF × factor. For example, 100000 × 0.2 × 0.5 = 10000.
            dPosSize = oEquityRunDetails.dCurrentEquity * oEquityRunDetails.dOptimalF * dFactor

            ' Only buying-power mode applies the two caps below; any other allocation mode returns
            ' the base size uncapped.
            If oParameters.nAllocationMode = ZenveLor.enuAllocationMode.enuDefineBuyingPower Then
                If oParameters.bMaxPercent = True Then
                    ' fMaxPercent is a percentage of the base size, so 50 turns 10000 into 5000.
                    dMaxPosition = dPosSize * (oParameters.fMaxPercent / 100)
                Else
                    dMaxPosition = dPosSize
                End If

                ' Room left after the absolute amount already invested. With dABSInvested 7000,
                ' this is 10000 − 7000 = 3000, which then replaces the 5000 above. Once invested
                ' reaches the base size, the result is zero or below.
                dExcessMargin = dPosSize - oEquityRunDetails.dABSInvested

                'Handle Initial Position size > InitialABSMarginPerSpread
                If dMaxPosition > dExcessMargin Then
                    dMaxPosition = dExcessMargin
                End If

                dResult = dMaxPosition
            Else
                dResult = dPosSize
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuDollars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Trades the same share/contract count on every order.
''' </summary>
Public Class CSimulationFixedTradeSize
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Fixed Trade Size", "Fixed Size", "Trades the same number of shares or contracts every time.")
        InitializeParameters(1, New String() {"Trade Size"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {100})
    End Sub

#Region " GetIncrement()    "
    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, _
                                           ByVal oParameters As ZenveLor.CEquityParameters, _
                                           ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, _
                                           ByVal aoEquityOrder() As ZenveLor.CEquityOrder, _
                                           ByVal dMargin As Double, _
                                           ByVal aoAllEquityOrder As ZenveLor.CEquityOrder()) As Double
        Dim dResult As Double
        Dim sNativeError As String = String.Empty

        Try
            ' Returns parameter 0 as a count, 100 by default. PositionUnit below marks it as
            ' shares rather than dollars.
            dResult = ParameterValue(0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function
#End Region

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuShares
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Sizes each trade as a share/contract count that is linearly interpolated from the rating (nADV)
''' of the first order.
''' </summary>
Public Class CSimulationNNTradeSize
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Advisor Trade Size", "Adv Size", "Trades a number of shares or contracts that moves with the trade's advisor rating, along the line through two rating-size points.")
        InitializeParameters(4, New String() {"Low Rating", "Size at Low Rating", "High Rating", "Size at High Rating"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {0, 50, 100, 150})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim sNativeError As String = String.Empty

        Try
            ' As in the percent version, equal ratings skip the slope to avoid dividing by zero
            ' and use the size at the high rating.
            If ParameterValue(2) = ParameterValue(0) Then
                dResult = ParameterValue(3)
            Else
                ' Size = S1 + (nADV − R0) / (R2 − R0) × (S3 − S1), in floating point and not
                ' rounded here. With defaults 0, 50, 100, 150, nADV 75 gives 50 + 0.75 × 100 =
                ' 125. Out-of-range ratings extrapolate. aoEquityOrder must have an element 0.
                dResult = ParameterValue(1) + ((aoEquityOrder(0).nADV - ParameterValue(0)) / (ParameterValue(2) - ParameterValue(0))) * (ParameterValue(3) - ParameterValue(1))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuShares
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Sizes each trade from the Kelly fraction of the closed trades so far. It uses a default dollar
''' amount until enough statistics exist.
''' </summary>
Public Class CSimulationKelly
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Kelly", "Kelly", "Sizes each trade by the Kelly fraction of the closed trades so far, against the largest loss.")
        InitializeParameters(3, New String() {"Default Dollar Amount", "Minimum Closed Trades", "Kelly Fraction"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, New Single() {10000, 10, 0.5})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails,
                                               ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double,
                                               ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim dExcessMargin As Double
        Dim dKellyRisk As Double
        Dim dAllocCapital As Double
        Dim dMaxPosition As Double
        Dim nMinNumTrades As Integer
        Dim dWinnerRatio As Double
        Dim dLoserRatio As Double
        Dim dTempKelly As Double
        Dim dDefaultPosSize As Double
        Dim sNativeError As String = String.Empty

        Try
            dDefaultPosSize = ParameterValue(0)
            ' Converting the Single to Integer rounds to the nearest whole number, with halves
            ' going to even; 10.5 becomes 10.
            nMinNumTrades = CType(ParameterValue(1), Integer)
            dAllocCapital = ParameterValue(2)
            ' Falls back to the default amount until the minimum number of trades has closed. It
            ' also falls back while either average is zero, which keeps zeros out of the
            ' payoff-ratio division below.
            If (oEquityRunDetails.nNumPositionsClosed >= nMinNumTrades) And (oEquityRunDetails.dAvgProfit <> 0) And (oEquityRunDetails.dAvgLoss <> 0) Then

                ' Win rate from the counts. For example, 12 winners out of 20 closed trades gives
                ' 0.6, so the loser ratio is 0.4.
                dWinnerRatio = CDbl(oEquityRunDetails.nNumWinners) / CDbl(oEquityRunDetails.nNumPositionsClosed)
                dLoserRatio = 1 - dWinnerRatio

                ' Kelly = W − L / (avgProfit / |avgLoss|). With avgProfit 300 and avgLoss −200,
                ' the ratio is 1.5, so 0.6 − 0.4 / 1.5 ≈ 0.333.
                dTempKelly = dWinnerRatio - (dLoserRatio / (oEquityRunDetails.dAvgProfit / Math.Abs(oEquityRunDetails.dAvgLoss)))

                ' Scaled by the Kelly Fraction parameter: 0.333 × 0.5 ≈ 0.167.
                dKellyRisk = dTempKelly * dAllocCapital

                ' Risk fraction times equity, divided by the size of the largest loss: 0.167 ×
                ' 100000 / 2000 ≈ 8.3.
                dMaxPosition = dKellyRisk * oEquityRunDetails.dCurrentEquity / Math.Abs(oEquityRunDetails.dMaximumLoss)

                ' dMargin acts as a floor, so the 8.3 above becomes dMargin whenever dMargin is
                ' larger. A negative Kelly value from a losing record also lands on dMargin.
                If dMaxPosition < dMargin Then dMaxPosition = dMargin

                If oParameters.nAllocationMode = ZenveLor.enuAllocationMode.enuDefineBuyingPower Then
                    ' The buying-power caps apply only above the floor; a size sitting at dMargin
                    ' is returned unchanged even in this mode.
                    If dMaxPosition > dMargin Then
                        If oParameters.bMaxPercent = True Then
                            dMaxPosition = dMaxPosition * (oParameters.fMaxPercent / 100)
                        End If

                        ' Because the excess is the size minus the amount invested, the cap below
                        ' replaces the size whenever dABSInvested is positive. For example, 5000
                        ' with 1500 invested becomes 3500.
                        dExcessMargin = dMaxPosition - oEquityRunDetails.dABSInvested

                        'Handle Initial Position size > InitialABSMarginPerSpread
                        If dMaxPosition > dExcessMargin Then
                            dMaxPosition = dExcessMargin
                        End If
                    End If

                    dResult = dMaxPosition

                Else
                    dResult = dMaxPosition
                End If
            Else
                ' Default dollar amount, 10000 unless changed, used while the statistics guard
                ' above fails.
                dResult = dDefaultPosSize
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuDollars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Invests a base dollar amount that moves by a dollar step for each whole equity step gained or
''' lost against the starting balance.
''' </summary>
Public Class CSimulationDollarToEquity
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Dollar to Equity", "$ to Equity", "Invests a base dollar amount that steps up or down with each full equity step gained or lost since the start.")
        InitializeParameters(3, New String() {"Base Dollar Amount", "Equity Step", "Dollar Step"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {10000, 10000, 1000})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim m As Double
        Dim dblIR As Double
        Dim sNativeError As String = String.Empty

        Try
            Dim dZeroPosSize As Double
            Dim dIncrementThresh As Double
            Dim dIncrement As Double

            dZeroPosSize = ParameterValue(0)
            dIncrementThresh = ParameterValue(1)
            dIncrement = ParameterValue(2)

            ' An order whose dEquityAtLastOrder is zero or below is treated as the first order and
            ' gets the base amount.
            If oEquityRunDetails.dEquityAtLastOrder > 0 Then ' not the initial position

                ' A zero equity step leaves m at 0, so the base amount is used instead of dividing
                ' by zero.
                If dIncrementThresh <> 0 Then
                    ' Fix truncates toward zero, so only whole steps count in either direction.
                    ' With a start of 100000 and step 10000, equity 125000 gives 2.5 → 2, and
                    ' equity 85000 gives −1.5 → −1.
                    m = Fix((oEquityRunDetails.dCurrentEquity - oParameters.dblStartingBalance) / dIncrementThresh)
                End If

                ' With the defaults, m = 2 gives 2 × 1000 + 10000 = 12000, and m = −1 gives 9000.
                dblIR = (m * dIncrement) + dZeroPosSize
                ' A stepped amount of zero or below is discarded, and the base amount after the If
                ' is used instead.
                If dblIR > 0 Then
                    dResult = dblIR
                    ' Jumps out of the Try past the base-amount assignment, straight to the
                    ' return.
                    GoTo Done
                End If
            End If
            dResult = dZeroPosSize
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
Done:
        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuDollars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns slot 1 of mafParamValue, the index the constructor lists as Equity Step, with no
    ''' scaling. If an exception is logged, the getter returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property GetIncrementThreshold() As Single
        Get
            Dim sNativeError As String = String.Empty

            Try
                GetIncrementThreshold = mafParamValue(1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns slot 2 of mafParamValue, the index the constructor lists as Dollar Step.
    ''' </summary>
    Public Overrides ReadOnly Property GetPositionIncrement() As Single
        Get
            Dim sNativeError As String = String.Empty

            Try
                GetPositionIncrement = mafParamValue(2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Contract-count version of the stepped sizing. Unlike CSimulationDollarToEquity, a zero or
''' negative stepped size is returned as is.
''' </summary>
Public Class CSimulationSizeToEquity
    Inherits CSimulationMethodBase

    ''' <summary>
    ''' Base size and size step are registered as integer parameters, while the equity step is a
    ''' float.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Size to Equity", "Size to Equity", "Trades a base size that steps up or down with each full equity step gained or lost since the start.")
        InitializeParameters(3, New String() {"Base Size", "Equity Step", "Size Step"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {100, 10000, 10})
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double
        Dim dResult As Double
        Dim m As Double
        Dim iPositionSize As Double
        Dim sNativeError As String = String.Empty

        Try
            Dim dZeroPosSize As Double
            Dim dIncrementThresh As Double
            Dim dIncrement As Double

            dZeroPosSize = ParameterValue(0)
            dIncrementThresh = ParameterValue(1)
            dIncrement = ParameterValue(2)

            If oEquityRunDetails.dEquityAtLastOrder > 0 Then ' not the initial position

                If dIncrementThresh <> 0 Then
                    ' Same whole-step truncation as the dollar version. With defaults and a start
                    ' of 100000, equity 135000 gives 3 and equity 65000 gives −3.5 → −3.
                    m = Fix((oEquityRunDetails.dCurrentEquity - oParameters.dblStartingBalance) / dIncrementThresh)
                End If

                ' With the defaults, m = 3 gives 130 and m = −3 gives 70. CInt rounds to the
                ' nearest whole count, with halves going to even. A product beyond the Integer
                ' range throws OverflowException.
                iPositionSize = CInt((m * dIncrement) + dZeroPosSize)
                dResult = iPositionSize
                GoTo Done
            End If

            ' The first order receives the base size as read, without the rounding applied on the
            ' stepped path.
            dResult = dZeroPosSize
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
Done:
        CalculateInvestment = dResult
    End Function

#Region " PositionUnit property"

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get
            Dim sNativeError As String = String.Empty

            Try
                PositionUnit = ZenveLor.enuPositionUnit.enuShares
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the dollar version: returns the equity-step slot, index 1 of mafParamValue.
    ''' </summary>
    Public Overrides ReadOnly Property GetIncrementThreshold() As Single
        Get
            Dim sNativeError As String = String.Empty

            Try
                GetIncrementThreshold = mafParamValue(1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the size-step slot, index 2 of mafParamValue.
    ''' </summary>
    Public Overrides ReadOnly Property GetPositionIncrement() As Single
        Get
            Dim sNativeError As String = String.Empty

            Try
                GetPositionIncrement = mafParamValue(2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property
#End Region

End Class
