Option Strict Off
Option Explicit On

Partial Public Class CGlobals

    ''' <summary>
    ''' True when the symbol lists come from OmniScans (096 COrders builds its list filters from
    ''' them, 004 reads it); the start sets it, off until then.
    ''' </summary>
    Public OmniScans As Boolean
End Class
