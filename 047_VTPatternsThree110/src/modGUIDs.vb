' Holds GUID strings as compile-time constants: one for the assembly, plus a class id and an
' interface id for each pattern class, for other code in the assembly to refer to.
Option Strict Off
Option Explicit On
Module modGUIDs
    ''' <summary>
    ''' Friend keeps these constants visible only inside this assembly, and each value is written as
    ''' hyphenated hex without braces.
    ''' </summary>
    Friend Const ASSEMBLY_GUID As String = "BB438B4A-5EB9-4C91-99EB-D362A5B831CA"

    ' classes in this assembly
    Friend Const CPatternsLibClassId As String = "1908B030-3FE2-41C8-8748-F8E29F13F2A1"
    ''' <summary>
    ''' Ids come in pairs that share a prefix, with ClassId for the class and InterfaceId for its
    ''' interface.
    ''' </summary>
    Friend Const CPatternsLibInterfaceId As String = "8E7C312E-C490-4F1A-8521-7B8B79D36F52"

    Friend Const CPatternFibonacci3ClassId As String = ""
    Friend Const CPatternFibonacci3InterfaceId As String = ""

    Friend Const CPatternGap3ClassId As String = "37C1EFCC-43C2-4A22-A9C3-DD06BA0CF2BA"
    Friend Const CPatternGap3InterfaceId As String = "9492E6C4-4FB7-4A0D-968E-9C0D778342CB"

    Friend Const CPatternSaucer3ClassId As String = "546214CA-1957-4FD6-8DCC-9AAE9931C15A"
    Friend Const CPatternSaucer3InterfaceId As String = "62E347CC-0336-421D-B8BB-40E4620E48DE"

    Friend Const CPatternVolume3ClassId As String = "3955F7AC-999A-482E-9A88-713B1157F123"
    Friend Const CPatternVolume3InterfaceId As String = "E9162E7A-BA7A-4CA1-B733-F18BF6F09EEA"

    Friend Const CPatternTrendlines3ClassId As String = "A9D29CC1-A53E-4056-94C0-2E91589242DD"
    Friend Const CPatternTrendlines3InterfaceId As String = "A07DE373-4713-4748-B6D5-6C6C59D4868E"

    Friend Const CPatternConsolidations3ClassId As String = "18EE83C4-DF9B-41C2-801C-08B0542BEF73"
    Friend Const CPatternConsolidations3InterfaceId As String = "AA6BB3F8-0E9D-411F-9848-EA3F384D2349"

    ''' <summary>
    ''' The filled-in ids in this module all differ from one another, so no two entries share an
    ''' identifier.
    ''' </summary>
    Friend Const CPatternSupportResistance3ClassId As String = "7C49A78A-FF8A-447D-872E-E4144BB0196B"
    Friend Const CPatternSupportResistance3InterfaceId As String = "4854FA75-5555-43FE-89E1-735F505E03F8"

End Module
