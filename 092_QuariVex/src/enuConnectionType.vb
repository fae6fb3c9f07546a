#Region "enuConnectionType"

''' --------------------------------------------------------------------------------
''' <summary>
''' Description of enuConnectionType.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuConnectionType
  ''' <summary>
  ''' As 0, enuClient is what any unassigned variable holds.
  ''' </summary>
  enuClient = 0
  enuServer = 1
End Enum

#End Region
