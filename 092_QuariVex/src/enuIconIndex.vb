'=================================================================
'                 WARNING - ENUMERATIONS ARE REQUIRED TO MATCH
'=================================================================

#Region "enuIconIndex"

''' --------------------------------------------------------------------------------
''' <summary>
''' Defines the list types.
''' </summary>
''' <remarks>
''' <b>WARNING:</b> Do not change the definitions here without corresponding 
''' changing VTImgListAPIDefs.h and VTImgList.cs, located in VTUtilityVB or 
''' os_common, respectively.
''' </remarks>
''' --------------------------------------------------------------------------------
Public Enum enuIconIndex
  ''' <summary>
  ''' Values are fixed explicitly. Append new members rather than renumbering, because the
  ''' matching definitions elsewhere use these same numbers.
  ''' </summary>
  enuFOLDER = 0
  enuLIST = 1
  enuLISTFOLDER = 2
  enuAddList = 3
End Enum

#End Region
