#Region "enuNSError"

''' --------------------------------------------------------------------------------
''' <summary>
''' Enumerates the various Dalriza Services Error Codes. When modifying this enumeration,
''' also modify VTError.xml or PriveRexOTError.xml in the PriveRex-config update 
''' makefile.
''' </summary>
''' <remarks>
''' WARNING: Some of these errors may be returned from methods in this layer.
''' Lines are blurred, so better to put them from the next lower layer's here
''' if you need them here.
''' </remarks>
''' --------------------------------------------------------------------------------
Public Enum enuNSError
  ''' <summary>
  ''' Only enuNoError has an explicit value; the rest count up by one, so enuInvalidSymbol is 12.
  ''' Add new codes at the end so existing codes keep their numbers.
  ''' </summary>
  enuNoError = 0                    '= ERROR_SUCCESS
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

#End Region
