Option Strict On
Option Explicit On
Imports ZenveLor

''' <summary>
''' Friend scope keeps these constants visible only to code inside this assembly.
''' </summary>
Module modMain
    '
    ' This module is used to define any information that should be accessed
    ' throughout the framework.
    '

    Friend Const PROJECT_NAME As String = "Top Gun Training Library" ' descriptive name of the project
    Friend Const PROJECT_NAME_SHORT As String = "TopGunTraining" ' short project name / source code reference
    Friend Const PROJECT_NAMESPACE As String = "VTTopGunTraining110" ' code namespace of the project
    Friend Const LOGFILE As String = "VelmeVik.log" ' name of logfile

End Module
