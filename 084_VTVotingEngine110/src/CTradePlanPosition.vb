' Holds the data for one position of a trade plan as public fields with no methods. Instances are
' the values stored in CTradePlanData.colPositions.
Option Strict Off
Option Explicit On

Imports ZenveLor

Friend Class CTradePlanPosition
	Public sSymbol As String
       Public sCountry As String
       Public sExchange As String
      Public nSymbolType As ZenveLor.enuSymbolType
	Public oSymbolX As CSymbolX
	Public oProfitData As IProfitData
	Public nLegID As Integer
      Public nOrderClass As ZenveLor.IOrder.enuOrderClass

       'Option plan data
       Public fClosableQuantity As Single

       ''' <summary>
       ''' This is a Single, unlike the Double entry price further down, so assigning a Double here
       ''' narrows it implicitly because Option Strict is Off.
       ''' </summary>
       Public fPrevOrderPrice As Single

       Public fLastOrderPrice As Single
      Public fUnderlyerAtEntry As Single
	Public nLastOrderRec As Integer

       'Profit data
       Public afReturnNet() As Single
      Public afReturnGross() As Single

       Public afTimeWidth() As Single
       Public afAmountInvested() As Single
	Public nNumPlanExits As Integer
	Public nExpirationRec As Integer

       Public dEntryPrice As Double
       Public nNumOrders As Integer
   End Class
