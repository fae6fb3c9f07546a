Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies what type of column should be displayed
''' </summary>
<Guid("56DB99EB-A4D5-4EBD-A2C5-21CD00DF9D4F")>
Public Enum enuFLColumnClass
    ''' <summary>
    ''' Numbered by position: None is 0 through OmniVest 6, so inserting a member renumbers the
    ''' rest.
    ''' </summary>
    enucolumnClassNone
    enuColumnClassVisual
    enuColumnClassProfile
    enuColumnClassDatabase
    enuColumnClassIntraday
    enuColumnClassMTSignal
    enuColumnClassOmniVest
End Enum
