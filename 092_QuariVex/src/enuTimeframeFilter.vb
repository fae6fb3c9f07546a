#Region "enuTimeframeFilter"

''' --------------------------------------------------------------------------------
''' <summary>
''' Enumerates timeframe filters for stock scans and spiders.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuTimeframeFilter
  ''' <summary>
  ''' Later members take 1 to 3 implicitly, so keep their order to keep their values.
  ''' </summary>
  enuAll = 0
  enuAllIntraday
  enuAllEndOfDay
  enuSpecific
End Enum

#End Region
