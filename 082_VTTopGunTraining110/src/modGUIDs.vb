Option Strict On
Option Explicit On
''' <summary>
''' Constants here are Friend, so other assemblies cannot read them directly from this module.
''' </summary>
Module modGUIDs
    '******************************************************************************
    '* File      : modGUIDs.bas
    '* Purpose   : Defines global constants holding the GUIDs of this assembly.
    '
    '* THIS IS A PROTECTED MODULE.  If any member constant's value in this file
    '* becomes changed, then basic object identification, polymorphism and
    '* communications can be corrupted.
    '
    '* NOTE: Not all IDs are class IDs.  The contain IDs for classes, interfaces,
    '*       type libraries, and assemblies.
    '******************************************************************************

    ' Assembly ID - MUST be unique - This is the COM visible ID

    Friend Const ASSEMBLY_GUID As String = "DB51FCC9-1353-40E0-9CFD-95852866A1FC"
End Module
