Option Strict On
Imports ZenveLor
Imports VTTLBSystemsThree110.modDateTime
Imports VTTLBSystemsThree110.CArrayTools
Imports VTIndicators110


Module modGeneral

    ''' <summary>
    ''' Shared by the whole module and Nothing until assigned elsewhere.
    ''' </summary>
    Friend goMouse As INSMouse 'Reference to the mouse object
    Public Const VBTRACETXTFILE As String = "SystemTALNERIA3.txt" 'Error text file for debugging

End Module
