Option Strict On
Option Explicit On

''' <summary>
''' Additional module that holds System-related GUIDs for the assembly
''' </summary>
''' <remarks>Due to the way interface inheritance works with VB6,
''' the GUID values need to be in this module...they cannot be placed in class modules</remarks>
Friend Module modGUIDs
    ''' <summary>
    ''' A Friend constant, visible anywhere in this assembly but not to the host or other
    ''' libraries.
    ''' </summary>
    Friend Const ASSEMBLY_GUID As String = "0F68DE9B-7512-4ED6-838B-41297C4C2575"

End Module
