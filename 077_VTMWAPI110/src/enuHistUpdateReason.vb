''' <summary>
''' Values run from 1 (enuAtRequest) to 4 (enuList), so zero matches no member.
''' </summary>
Public Enum enuHistUpdateReason
    enuAtRequest = 1
    enuBars
    enuTicks
    enuList
End Enum
