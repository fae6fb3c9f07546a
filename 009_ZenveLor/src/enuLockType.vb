Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Purpose: Specifies entities that can be locked
''' </summary>
<Guid("85EA60DC-286E-45A0-833F-962D3B654F33")>
Public Enum enuLockType
    ''' <summary>
    ''' Numbered by position, from Current 0 to Symbol 5; inserting a member renumbers the rest.
    ''' </summary>
    enuLockSymbolCurrent
    enuLockSymbolSector
    enuLockSymbolGroup
    enuLockSymbolSubGroup
    enuLockSymbolIndex
    enuLockSymbolSymbol
End Enum
