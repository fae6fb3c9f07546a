Imports System.Runtime.InteropServices

''' <summary>
''' Describes a specific type of option contract
''' </summary>
<Guid("7ECFA7E9-143D-40FE-AE23-B9A63B9CF1CD")>
Public Enum enuOptionType
    ''' <summary>
    ''' Zero means unknown, so an unset variable never reads as a real contract type.
    ''' </summary>
    enuUnknown = 0
    enuWeekly
    enuRegular
    enuQuarterly
End Enum
