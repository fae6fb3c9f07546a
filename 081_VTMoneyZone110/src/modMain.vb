Option Explicit On
Option Strict On


Module modMain


#Region "Version 11.3.36.0"
    Friend Const PROJECT_NAME As String = "MoneyZone"
    Friend Const PROJECT_NAME_SHORT As String = "MoneyZone"
    ''' <summary>
    ''' Mirrors the Namespace declaration; keep both identical when renaming either.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "VTMoneyZone110"

    Friend Const LOGFILE As String = "VelmeVik.log"

#End Region


End Module
