Option Strict Off
Option Explicit On
''' <summary>
''' Listeners receive tick, bar and change notifications from IOTRTData objects.
''' </summary>
<System.Runtime.InteropServices.Guid("2A6153D0-B11A-48DC-A357-777582EF9EAA")> _
Public Interface IOTDataNotify

	'Sent when a new tick arrives.
    Sub NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean)

    'Sent when a new bar arrives.
    Sub NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer)

    'Notify Change in the data object. This message is sent when the data object is
    'changed by another living thread/duplication of rtdata
    Sub NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    ''' <summary>
    ''' This name identifies the listener and should stay unique.
    ''' </summary>
    ReadOnly Property Name() As String 'ex OT_DataViewDataWin

    ReadOnly Property IsChart() As Boolean 'do we need to call chartres, true if yes
End Interface
