''' <summary>
''' Supplies the assembly's GUID string as a constant visible only within this assembly.
''' </summary>
Module modGUIDs

#Region "Constants"

    Friend Const ASSEMBLY_GUID As String = "9959253F-D521-4EF4-A73A-3DE8B0C30E3F"

#End Region

End Module
