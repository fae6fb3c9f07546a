''' <summary>
''' Holds the class and interface identifier strings for the utility class.
''' </summary>
Friend Module modMain

    ' Utility class
    Friend Const CUtilityClassId As String = "493F784C-BECB-4339-A337-96F233F62B9E"
    Friend Const CUtilityInterfaceId As String = "ADE319FC-C559-48D8-B699-AE949F002043"

End Module
