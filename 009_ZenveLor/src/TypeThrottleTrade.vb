Imports System.Runtime.InteropServices

<Guid("964F67D3-568E-450F-AC4A-D9D2E2B3B215")> _
Public Structure TypeThrottleTrade
    Dim sBroker As String
    Dim sAccount As String
    Dim oSymbol As tSymbol
    Dim nPeriodicity As enuPeriodicity
    Dim nCompression As Short
    Dim sThrottleID As String           ' Version module that it is being traded on.
    Dim nQuantity As Integer
    Dim dLastPrice As Double
    ''' <summary>
    ''' These Strings and Booleans carry no MarshalAs, unlike most structures here, so they use
    ''' default structure marshaling.
    ''' </summary>
    Dim bLong As Boolean
    Dim dChokeStop As Double
    Dim dChokeUpdate As Date           ' Last Choke PC time
    Dim dFundsNeeded As Double          ' Total value needed to trade...
    Dim dMargin As Double               ' Amount of buying power to use
    Dim bTrade As Boolean               ' Set to 1 if we are going to trade.
    Dim sTradePlan As String
    Dim bOption As Boolean
End Structure
