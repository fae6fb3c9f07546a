' Declares project-wide values: a trace text file name and a shared INSMouse reference.
Imports ZenveLor

Module modGeneral
    Public Const VBTRACETXTFILE As String = "SystemTALNERIA2.txt"
    Friend goMouse As INSMouse

End Module
