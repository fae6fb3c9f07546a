' Declares state shared across the project: namespace name constants, one pattern manager, a
' sorted pattern collection, a security object, and GUID strings grouped by class. Nothing here
' creates the manager, the collection or the security object, so each holds Nothing until other
' code assigns it, and code that reads them must allow for that. Option Strict Off permits late
' binding and implicit narrowing conversions in this file.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTPatternEngine110.CPatternManager
Imports VTIndi110.CSecurity
Imports System.Collections.Generic

Public Module modMain

    Friend Const PATTERNS_NAMESPACE As String = "CyvoVio"
    Friend Const PATTERNS3_NAMESPACE As String = "VTPatternsThree110"
    Friend Const PATTERNS4_NAMESPACE As String = "VTPatternsFour110"
    Friend Const CUSTOM_PATTERNS As String = "CustomPatterns"

    ''' <summary>
    ''' The other members here are Friend, but this one is Public, so code outside this assembly can
    ''' also reach the manager.
    ''' </summary>
    Public goPatternMgr As CPatternManager

    Friend gcolPatterns As SortedList
    Friend goSecurity As CSecurity

    ''' <summary>
    ''' The GUID constants come in pairs for each class, a class ID and then an interface ID, and
    ''' the security class adds a third, its event ID.
    ''' </summary>
    Friend Const CActivePatternClassID As String = "4A88AF28-8B8D-43E6-9BF9-C80FE55550EF"
    Friend Const CActivePatternInterfaceID As String = "BC9EC1A6-92AC-4E4F-B661-829C5B06C148"

    Friend Const CPatternEngineLibClassId As String = "499732FE-623B-46E3-983C-A3293DEE0BA0"
    Friend Const CPatternEngineLibInterfaceId As String = "227251E6-D325-4973-BBC4-526502C1ECFB"

    Friend Const CPatternManagerClassId As String = "034F285E-943F-4EB2-8980-D2D4BC538907"
    Friend Const CPatternManagerInterfaceId As String = "B8ED67EA-0161-4C8F-BFD5-353CC69B3F81"

    Friend Const CPatternToolClassId As String = "69D72AB4-29E3-45B8-AF03-7E48BBFE74A2"
    Friend Const CPatternToolInterfaceId As String = "71362F10-2ED0-4F86-9A59-0075C418703E"

    Friend Const CPatternInfoClassId As String = "EE8AA2A5-E606-4818-B3FC-54A3D9533DAF"
    Friend Const CPatternInfoInterfaceId As String = "BE9A9B94-E990-420E-AE55-2FA5CEACB7F0"

    Friend Const CSecurityClassID As String = "9C9F9DDB-1D21-402A-A320-A45EDCC29499"
    Friend Const CSecurityInterfaceId As String = "17C5CD51-603D-4A05-9383-6D59643F7E72"
    Friend Const CSecurityEventID As String = "000A766C-166D-43BF-9657-8576FF024B5F"

    Friend Const CTestingClassId As String = "B520D579-4901-471C-99FF-84768016B3B6"
    Friend Const CTestingInterfaceId As String = "4FA66F1E-D7FC-4C01-868D-B0F5F3C92E17"

    Friend Const ListItem_GUID As String = "61D24D50-2A69-4E28-A015-983EAAB62BE4"


End Module
