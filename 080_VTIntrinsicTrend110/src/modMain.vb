Option Explicit On
Option Strict On

'================================================================================
'modMain
'================================================================================
Module modMain

    '// General constants.

    Friend Const PROJECT_NAME As String = "Intrinsic Trend Library"
    Friend Const PROJECT_NAME_SHORT As String = "IntrinsicTrend"
    ''' <summary>
    ''' Same text as the namespace used across these files, so change both together.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "VTIntrinsicTrend110"
    ''' <summary>
    ''' Log file name, kept separate from the trace file in modGeneral.
    ''' </summary>
    Friend Const LOGFILE As String = "VelmeVik.log"

    ''' <summary>
    ''' Parameter slots of the intrinsic trend line indicator; the length indicator reads only the
    ''' sensitivity.
    ''' </summary>
    Friend Enum ParameterIndex
        Sensivity = 0
        Bandwidth = 1
        Shift = 2
    End Enum

End Module
