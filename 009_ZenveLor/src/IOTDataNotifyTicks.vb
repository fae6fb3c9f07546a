' Receives a batch of trade ticks as parallel price and time arrays, together with the real-time
' data object they belong to.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.Guid("543CA83A-34A9-45B9-A963-D808FF69A8B9")> _
Public Interface IOTDataNotifyTicks

    Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date)

    ReadOnly Property Name() As String 'ex  OT_DataViewDataWin

End Interface
