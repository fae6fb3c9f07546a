''' <summary>
''' enuAll is 255, every bit of a byte, so it includes both enuGeometry (1) and enuPatterns (2).
''' </summary>
Public Enum enuScanService
    enuGeometry = 1
    enuPatterns = 2
    enuAll = 255
End Enum
