' How long an order stays active, numbered 1 to 5; zero, an unset value, matches no member.
Imports System
Imports System.Runtime.InteropServices

<Guid("612779BD-CD2C-496C-A5E8-47F643F263C6")>
Public Enum enuOrderTimeFrame
    enuOrderTimeFrameGoodForDay = 1
    enuOrderTimeFrameGoodTillCancelled = 2
    enuOrderTimeFrameGoodForDayAfterHours = 3
    enuOrderTimeFrameGoodTillCancelledAfterHours = 4
    enuOrderTimeFrameImmediateOrCancel = 5
End Enum
