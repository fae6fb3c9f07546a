#Region "enuCheckBoxState"

''' --------------------------------------------------------------------------------
''' <summary>
''' Description of enuCheckBoxState.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuCheckBoxState
  ''' <summary>
  ''' Zero is enuNone, so an unassigned state never reads as unchecked.
  ''' </summary>
  enuNone = 0
  enuUnchecked = 1
  enuChecked = 2
  enuMixed = 3
  enuForceChecked = 4
  enuLocked = 5
End Enum

#End Region
