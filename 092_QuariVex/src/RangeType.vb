#Region "enuRangeType"

''' --------------------------------------------------------------------------------
''' <summary>
''' Defines type of range filters that can be specified.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuRangeType
  ''' <summary>
  ''' enuBothUpperandLower is zero and so is the default for an unset range.
  ''' </summary>
  enuBothUpperandLower = 0
  enuUpperRangeOnly = 1
  enuLowerRangeOnly = 2
End Enum

#End Region

#Region "enuConnectionTimeout"

''' --------------------------------------------------------------------------------
''' <summary>
''' Defines Connection Timeout values to avoid magic numbers in the code.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuConnectionTimeout
  ''' <summary>
  ''' Integer.MaxValue, 2147483647, stands for "no timeout".
  ''' </summary>
  enuInfinite = Integer.MaxValue
End Enum

#End Region
