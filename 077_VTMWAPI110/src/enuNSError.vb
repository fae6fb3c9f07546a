''' <summary>
''' Error codes with enuNoError = 0 and the rest numbered upward in declaration order, so inserting
''' a member shifts every later value; enuUnknown is 26 and enuInternetError, at 27, comes after it.
''' </summary>
Public Enum enuNSError
    enuNoError = 0
    enuNotInitialized
    enuUserAbort
    enuServerNotAvailable
    enuDistrServerNotAvailable
    enuHistServerNotAvailable
    enuServerBusy
    enuInvalidUserPassword
    enuInvalidCookie
    enuAccountViolation
    enuAccessDenied
    enuNotEntitled
    enuInvalidSymbol
    enuTooManySymbols
    enuTimeout
    enuWinSock
    enuOutOfMemory
    enuSystemException
    enuParsingError
    enuInvalidPC
    enuNoDataAvailable
    enuConfigError
    enuNotConnected
    enuBadData
    enuInvalidArgument
    enuServerDisconnect
    enuUnknown
    enuInternetError
End Enum
