' Holds two file-name constants and one INSMouse field shared across the assembly.
#Region "Imports"

Imports ZenveLor

#End Region

Friend Module modGeneral

#Region "Constants"

    ''' <summary>
    ''' Public here is still capped to Friend by the module.
    ''' </summary>
    Public Const VBTRACETXTFILE As String = "SystemNSP-31.txt"
    Public Const LOGFILE As String = "VelmeVik.log"

#End Region

#Region "Variables"

    Friend goMouse As INSMouse

#End Region

End Module
