' Connection status codes: -1 is failure, 0 is not initialized and 1 is success, then further
' states run 2 through 14.
Imports System.Runtime.InteropServices

<Guid("D7A8A8A1-28D2-4E56-9E6F-0F7AF0B3574B")>
Public Enum enuRTStatusCode
   enuRTFailure = -1
   enuRTNotInitialized = 0
   enuRTSuccess = 1
   enuRTServerClosed
   enuRTLogoff
   enuRTLogonFailed
   enuRTLogonOK
   enuRTMaxConnectionsReached
   enuRTUserNotFound
   enuRTPasswordNotFound
   enuRTSymbolNotFound
   enuRTTimeout
   enuRTConnectFailed
   enuRTInitializePending
   enuRTDisconnected
   enuRTReconnecting
End Enum
