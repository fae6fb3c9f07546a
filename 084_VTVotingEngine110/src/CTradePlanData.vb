' Holds the working state of one trade plan as public fields with no methods, so all reads and
' writes happen in other code that shares an instance. Option Strict Off lets those callers assign
' with implicit narrowing and late binding.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VTVBA110

Friend Class CTradePlanData
       Public oBasePlan As ITradePlan
       Public oTradePlan As ITradePlan
       Public oCurrentStep As ITradeStep
	Public oCurrentCondition As ITradeCondition
	Public oDP As CNSDPBase
       Public oOTDP As IOTDP
       Public oStrategyOrder As COrderStrategy

      ''' <summary>
      ''' SortedList keeps entries in ascending integer key order, and Add with a key already
      ''' present throws. The field is Nothing until code assigns a list.
      ''' </summary>
      Public colPositions As SortedList(Of Integer, CTradePlanPosition)
      Public colOptionData As SortedList(Of Integer, IOptionContract)

      Public tCommissions As TypeTradeCommissions
      ''' <summary>
      ''' Declared without bounds, so the array is Nothing until code allocates it with ReDim or
      ''' assignment.
      ''' </summary>
      Public aoPositions() As CPositionInfo
       Public bAnyOpenPosition As Boolean
	Public bCancelledEntry As Boolean
	Public bExpired As Boolean
	Public bLossStop As Boolean
	Public bPositionStop As Boolean
       Public bDirection As Boolean
	Public dCurrentVirtualLevel As Double
       Public dCurrentOrderLevel As Double
       Public dStopPrice As Double
       Public dLimitPrice As Double
	Public dMarketStopPrice As Double
	Public anShortScore() As Short
	Public anLongScore() As Short
       Public nPrevStep As Integer
       Public nUnderlyerLegID As Integer

      Public nSigRec As Integer
      Public nVirtualExecutedRec As Integer
       Public nVirtualExitCode As Integer
      Public nOrderExecutedRec As Integer

       Public nTimeoutRec As Integer
       Public nNextStep As Integer
       Public nStartRec As Integer
       Public nEndRec As Integer
      Public nRec As Integer

       Public nPlotEndRec As Integer
	Public nNumBarsPerYear As Integer
	Public nNumPlanOrders As Integer
	Public nFinalExitRec As Integer
	Public nFinalExitCode As Integer
       Public fEntryValue As Single
       Public sCondition As String
	Public sUniqueID As String
	Public sStrategyName As String
End Class
