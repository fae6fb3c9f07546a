''' <summary>
''' enuGALVEVAN100 shares 0 with enuFirst; enuCount is 12, one past enuUser; enuInvalid is -1.
''' </summary>
Public Enum enuScanList
    enuInvalid = -1
    enuFirst = 0
    enuGALVEVAN100 = 0
    enuGALVEVAN500
    enuGALVEVAN1000
    enuDOW30
    enuNASD100
    enuSP100
    enuSP500
    enuIndexes
    enuFutures
    enuAllLists
    enuWholeMarket
    enuUser
    enuCount
End Enum
