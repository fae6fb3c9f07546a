#Region "enuCriteriaRuleType"

''' --------------------------------------------------------------------------------
''' <summary>
''' Used to parse formula criteria elements.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuCriteriaRuleType
  ''' <summary>
  ''' As 0, enuBlank is the value any unassigned variable of this type holds.
  ''' </summary>
  enuBlank = 0
  enuFundamentalFormula = 1
  enuTechnicalFormula = 2
  ''' <summary>
  ''' The range members number upper-only, lower-only, both as 3, 4, 5, while enuRangeType numbers
  ''' them 1, 2, 0, so casting between the two types mismatches.
  ''' </summary>
  enuFundamentalRangeUpperOnly = 3
  enuFundamentalRangeLowerOnly = 4
  enuFundamentalRangeBoth = 5
  enuFundamentalField = 6
End Enum

#End Region

#Region "enuCriteriaRuleEditOptions"

''' --------------------------------------------------------------------------------
''' <summary>
''' Enumeration for editing options.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuCriteriaRuleEditOptions
  ''' <summary>
  ''' As 0, enuEditLocalCopy is the default.
  ''' </summary>
  enuEditLocalCopy = 0
  enuEditGlobalFormula = 1
  enuReplaceFromLibrary = 2
End Enum

#End Region
