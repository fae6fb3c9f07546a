''' <summary>
''' Holds constants shared across the project: a log file name and nine pairs of class and interface
''' identifiers, one pair per pattern type.
''' </summary>
Module modMain
    ''' <summary>
    ''' The log file name has no folder part, so where the file lands depends on how callers use it.
    ''' </summary>
    Public Const LOGFILE As String = "VelmeVik.log"

#Region "Pattern Finders ClassId & InterfaceId"
    ''' <summary>
    ''' Each pattern keeps its ClassId and InterfaceId side by side as bare GUID strings without
    ''' braces, so code that needs the braced form must add them, and no two constants may share a
    ''' value.
    ''' </summary>
    Friend Const CPatternsLibClassId As String = "AF2B13A1-BF65-4932-AA1C-21DC0AAECF53"
    Friend Const CPatternsLibInterfaceId As String = "1C9E7BAB-E68D-4C63-B6FB-1ADFE3270812"
    Friend Const CPatternCandleClassId As String = "65E17E68-BEBC-4917-A1B5-897964683CC9"
    Friend Const CPatternCandleInterfaceId As String = "F5527A7C-F01D-451A-ADC7-770F8B83B0EB"
    Friend Const CPatternFibonacciClassId As String = "EA41A142-EB7D-458C-8D3D-2603E2391055"
    Friend Const CPatternFibonacciInterfaceId As String = "EEADDE29-06D7-43B8-9FF9-B65708527FBB"
    Friend Const CPatternGapClassId As String = "2E193D9B-C124-4E98-AE3B-01AABFBFE980"
    Friend Const CPatternGapInterfaceId As String = "6327109D-B29B-4418-98A9-4F24CC237F74"
    Friend Const CPatternSaucerClassId As String = "7D8BD574-2286-4AF0-89C2-AC3913C0BB29"
    Friend Const CPatternSaucerInterfaceId As String = "3A2D72E7-EF14-4C2A-A31E-626FB76F78B4"
    Friend Const CPatternVolumeClassId As String = "88CF398E-235D-4172-98BD-2903B6E27102"
    Friend Const CPatternVolumeInterfaceId As String = "8A65E0DA-160D-4C32-BBB4-D03578A8EF1E"
    Friend Const CPatternTrendlinesClassId As String = "6E3D15BB-98BB-427F-87EB-CF468BE94E52"
    Friend Const CPatternTrendlinesInterfaceId As String = "BC826F26-2A54-4233-862C-0E07CC1B28DF"
    ''' <summary>
    ''' Friend scope keeps these identifiers inside this assembly.
    ''' </summary>
    Friend Const CPatternConsolidationsClassId As String = "95F71712-D52F-4426-86F1-C6D9410FABE1"
    Friend Const CPatternConsolidationsInterfaceId As String = "C68A5ECA-48E8-4679-9B7B-349622109262"
    Friend Const CPatternSupportResistanceClassId As String = "72656ADB-764B-478C-A743-F4FE5AF3635E"
    Friend Const CPatternSupportResistanceInterfaceId As String = "3977596C-EC30-4132-AB85-5401A1F5E43C"
#End Region

End Module
