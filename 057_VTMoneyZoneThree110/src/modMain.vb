''' <summary>
''' Holds the project's full and short names, its namespace string and a log file name as constants
''' visible only inside this assembly.
''' </summary>
Module modMain

#Region "Constants"

    Friend Const PROJECT_NAME As String = "Money Zone Three Library"
	Friend Const PROJECT_NAME_SHORT As String = "MoneyZone3"
	Friend Const PROJECT_NAMESPACE As String = "VTMoneyZone3110"
	Friend Const LOGFILE As String = "OT.log"

#End Region

#Region "Enumerations"

#End Region

End Module
