#Region "enuEventClass"

''' --------------------------------------------------------------------------------
''' <summary>
''' Enumerates the classes of event types as defined in VTKernel.
''' </summary>
''' <remarks>
''' This corresponds exactly to the VTKernel enumeration of event classes and should 
''' always match those values.
''' </remarks>
''' <history>
'''   3/24/10   Added enuWarning = 1.
''' </history>
''' --------------------------------------------------------------------------------
Public Enum enuEventClass
  ''' <summary>
  ''' The numbers must stay equal to the kernel's values; members are compared by these numbers,
  ''' not by name.
  ''' </summary>
  enuNormal = 0
  enuWarning = 1
  enuFatal = 2
End Enum

#End Region

#Region "enuEventCategory"

''' --------------------------------------------------------------------------------
''' <summary>
''' Enumerates the various event categories. This corresponds exactly to the VTKernel
''' enumeration of event categories and should always match those values.
''' </summary>
''' --------------------------------------------------------------------------------
Public Enum enuEventCategory As Short
  ''' <summary>
  ''' Stored as Short. Members after enuSystem take 1, 2 and 3 implicitly, so inserting one shifts
  ''' every later value.
  ''' </summary>
  enuSystem = 0
  enuCommunication
  enuSecurity
  enuOther
End Enum

#End Region
