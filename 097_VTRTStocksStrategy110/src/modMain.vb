' Holds a public log file name constant, with every variable required to be declared.
Option Explicit On

Imports Microsoft.Win32
Imports ZenveLor
Imports VelnoMex
Imports QuareRo

Friend Module modMain

    Public Const LOG_FILE = "VelmeVik.log"

End Module
