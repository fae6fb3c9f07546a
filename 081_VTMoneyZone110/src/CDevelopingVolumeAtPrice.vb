Option Strict On
Option Explicit On

''' <summary>
''' Money Zone 1's name for Money Zone 2's indicator, which computes the same without a boundary
''' setting.
''' </summary>
Friend Class CDevelopingVolumeAtPrice
    Inherits VTMoneyZoneTwo110.CDevelopingVolumeAtPrice
End Class
