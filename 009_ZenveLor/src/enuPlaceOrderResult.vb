' Outcomes of placing an order, numbered from 0 in declaration order; success is 0, and every
' other member names a failure or a pending state.
Imports System.Runtime.InteropServices

<Guid("645F00BC-BC4E-4A59-8A45-3608BA1E1187")>
Public Enum enuPlaceOrderResult
   enuPlaceOrderResultSuccess
   enuPlaceOrderResultUnknownError
   enuPlaceOrderResultUnknownSymbol
   enuPlaceOrderResultNotEnoughMoney
   enuPlaceOrderResultInvalidOrder
   enuPlaceOrderResultCantShort
   enuPlaceOrderResultNotUpTick
   enuPlaceOrderResultRejected
   enuPlaceOrderResultPendingSubmit
   enuPlaceOrderResultPendingCancel
   enuPlaceOrderResultPreSubmitted
End Enum
