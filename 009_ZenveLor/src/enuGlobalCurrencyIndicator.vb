Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Purpose: Specifies Base or Counter Currency
''' </summary>
<Guid("C09DABAB-1EA9-4F31-BCB9-7F71C6ACF06D")>
Public Enum enuGlobalCurrencyIndicator
    ''' <summary>
    ''' Zero marks no answer; NotPresent (3) is a real result, distinct from Invalid.
    ''' </summary>
    enuInvalid = 0
    enuGlobalCurrencyBase
    enuGlobalCurrencyCounter
    enuGlobalCurrencyNotPresent
End Enum
