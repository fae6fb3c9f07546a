Option Strict Off
Option Explicit On

Partial Friend Class CMoneyZoneChart

    ''' <summary>The picture's Line flags the money zone draws its bars with: an outlined box, a filled one.</summary>
    Private Enum enuDrawStyle As Short
        enuDSNormal = ZenveLor.enuLineFlags.Line
        enuDSVerticalTick = ZenveLor.enuLineFlags.B
        enuDSFillOpaque = ZenveLor.enuLineFlags.BF
    End Enum

End Class
