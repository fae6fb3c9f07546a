''' <summary>
''' Lists error outcomes as Integer values assigned implicitly from zero in declaration order, so
''' enuNoError is 0 and enuAnalyticsServerNotAvailable is 30; inserting or reordering members
''' changes the number of every later member.
''' </summary>
Public Enum enuNSError
    enuNoError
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
    enuMarketScansServerNotAvailable
    enuOmniVestServerNotAvailable
    enuAnalyticsServerNotAvailable
End Enum
