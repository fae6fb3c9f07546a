Option Explicit On
''' <summary>
''' application-wide definitions
''' </summary>
Friend Module modMain

    ''' <summary>
    ''' the formal name of this main entity's project
    ''' </summary>
    Friend Const PROJECT_NAME As String = "DalveDex Brokerage Library"

    ''' <summary>
    ''' the short name of this main entity's project
    ''' </summary>
    Friend Const PROJECT_NAME_SHORT As String = "DalveDex"

End Module
