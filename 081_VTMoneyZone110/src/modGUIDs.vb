' Keeps the assembly's GUID string as one project-wide Friend constant.
Option Explicit On
Option Strict On

Module modGUIDs

#Region "Version 11.3.36.0"
    Friend Const ASSEMBLY_GUID As String = "CB87277E-26E9-477E-9397-3F96EDEE528E"
#End Region

End Module
