''' <summary>
''' The script IDE and compiler of the program: the CIDE made last (CIDE.New sets it, Dispose
''' clears it). The script wrappers and the other parts reach the compiler through it.
''' </summary>
Public Module modGlobals
    Public goIDE As CIDE
End Module
