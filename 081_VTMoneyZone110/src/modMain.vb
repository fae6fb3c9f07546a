Option Explicit On
Option Strict On


Module modMain


#Region "Version 11.3.36.0"
    Friend Const PROJECT_NAME As String = "MoneyZone"
    Friend Const PROJECT_NAME_SHORT As String = "MoneyZone"
    ''' <summary>
    ''' Mirrors the Namespace declaration; keep both identical when renaming either.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "VTMoneyZone110"

    Friend Const LOGFILE As String = "VelmeVik.log"

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Parameter positions of the Money Zone systems; the first four are copied into the zone.
    ''' </summary>
    Friend Enum enuSYSTEM_PARAMETERS
        USE_DEVELOPING = 4
    End Enum

    ''' <summary>
    ''' Parameter positions of CMoneyZone: the last one is the number of zone lines kept in a plot.
    ''' </summary>
    Friend Enum enuMONEYZONE_PARAMETERS
        PERCENTAGE = 4
    End Enum

    Friend Enum enuVOLUMEATPRICE_PARAMETERS
        SIZE = 0
        OUTPUTUNIT = 1
        DLYLOOKBACK = 2
        INTLOOKBACK = 3
        PROFILELENGTH = 4
    End Enum

    Friend Enum enuVOLUMEATPRICE_LINENUMBERS
        VOLUMEPROFILELLINENUMBERFIRST = 1
    End Enum
#End Region


End Module
