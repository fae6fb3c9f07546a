' Holds the engine-wide shared objects and fixed strings. Library and manager objects are kept in
' public fields that any module can read, and the constants cover registration IDs, type-name
' prefixes, DLL paths, file extensions and limits. None of the object fields is assigned in this
' module, so each stays Nothing until other code sets it. Readers must therefore run after that
' setup. The trace switch and the exit-caching flag get their values when the module is first
' used.
Option Strict On
Option Explicit On

Imports ZenveLor.modOTError
Imports VTGeneticAlgorithmSolver110
Imports VTNeuralNetworkSolver110

Friend Module modMain
    Friend Const PROJECT_NAME As String = "Voting Engine"
    Friend Const ASSEMBLY_GUID As String = "30511AFF-B996-4570-B55B-4444D069A6E5"

#Region " Voting Engine Libs "
    ' --- Avoid circular references
    Public goIndiLib As ZenveLor.CIndicatorLibBase
    ''' <summary>
    ''' Like the other library and manager fields below, this is Nothing until some caller assigns
    ''' it. Code that reads it before setup has nothing to call.
    ''' </summary>
    Public goGeneticAlgorithmLib As CGeneticAlgorithmLib
    Public goNeuralNetworkLib As CNeuralNetworkLib

    Public goSecurity As CSecurity
    ''' <summary>
    ''' Typed to an interface rather than a class, so any object implementing it can be assigned
    ''' here.
    ''' </summary>
    Public goTradePlanManager As ZenveLor.ITradePlanManager
    Public goFulcrumManager As ZenveLor.IFulcrumManager
#End Region

#Region "Security Interfaces"
    ''' <summary>
    ''' These GUIDs keep their braces, while the class and interface IDs further down have none. A
    ''' string comparison against either group must use the matching form.
    ''' </summary>
    Friend Const gsINSLoadSaveGUID As String = "{8749DC87-91C7-4395-B18E-A0B2C3B38A92}"
    Friend Const gsOTBaseGUID As String = "{1FE6C733-896A-4FFA-827D-777CEC2D2DA8}"
    Friend Const gsIZalviRoGUID As String = "{A854471F-9E77-438D-AE36-B0E4645CD5BA}"
#End Region

#Region " Indicator, System and Stop Types - VB6 version "
    ''' <summary>
    ''' Each prefix ends in a period, so a name joined after it is separated by that dot; for
    ''' example "VB6Stop." &amp; "X" gives "VB6Stop.X".
    ''' </summary>
    Friend Const VBAINDICATORID As String = "VBAIndicator."
    Friend Const VBASYSTEMID As String = "VBASystem."
    Friend Const VBASTOPID As String = "VBAStop."
    Friend Const VB6INDICATORID As String = "VB6Indicator."
    Friend Const VB6SYSTEMID As String = "VB6System."
    Friend Const VB6STOPID As String = "VB6Stop."
#End Region

#Region " utility dll Files "
    ''' <summary>
    ''' Each path starts with a backslash and has no drive, so it is a fragment to append to a base
    ''' folder. A base that already ends in a backslash would produce two in a row.
    ''' </summary>
    Friend Const INDIDLL As String = "\Dlls\VTIndicators110.dll"
    Friend Const STOPSDLL As String = "\Dlls\VTStops110.dll"
    Friend Const SYSTEMSSDLL As String = "\Dlls\QuareRo.dll"
    Friend Const STRATEGYBLOCKSDLL As String = "\Dlls\VTVotingEngine110.dll"
    Friend Const MEASUREMENTSDLL As String = "\Dlls\VTMeasure110.dll"
    Friend Const TRADETHROTTLEDLL As String = "\Dlls\VTTradeThrottle110.dll"
#End Region

#Region " Strategy file extensions "
    ''' <summary>
    ''' The extensions include the leading dot, which is the same form that Path.GetExtension
    ''' returns, so the two compare directly.
    ''' </summary>
    Friend Const LIBRARY_EXTENSION As String = ".nsl"
    Friend Const STRATEGY_EXTENSION As String = ".ots"
    Friend Const PROFILE_EXTENSION As String = ".otp"
#End Region

#Region "Security strings"
    Friend Const CSecurityClassId As String = "AA874615-4942-4DE9-BE47-0FD3EEFBFCC2"
    Friend Const CSecurityInterfaceId As String = "5A6C2FBF-3BDA-423D-A296-3A8093B38738"
    Friend Const CSecurityEventID As String = "D9B739DA-9B3F-4673-B67A-8E80C6605033"
    Friend Const CSecurityDescriptorClassId As String = "66201A36-D4C8-4A76-82F8-66CB84B325BF"
    Friend Const CSecurityDescriptorInterfaceId As String = "B05F8BAA-6A93-487D-82E3-C858D331AC90"
#End Region

#Region "Trade Plan constants"
    Friend Const CDPClassId As String = "D48F4E5A-9931-487B-B048-B206A7B1DB88"
    Friend Const CDPInterfaceId As String = "084046CB-C3E9-409D-B5C0-96B4A0B488F9"
#End Region

#Region " Voting Engine strings "
    Friend Const VOTING_ENG_NAMESPACE As String = "VTVotingEngine110"
    Friend Const VOTING_ENG_RES_NAMSPACE As String = "VTVotingEngineResource110"
    Friend Const CVotingEngineLibClassId As String = "58D0E047-CC72-4139-960F-462888BD294F"
    Friend Const CVotingEngineLibInterfaceId As String = "6916840E-D750-465B-A71A-14A9B48C5065"
    ' --- Profile Import
    Friend Const CProfileImportClassID As String = "231D3244-E215-4E44-9F75-C7D564B0DA58"
    Friend Const CProfileImportInterfaceID As String = "0DFE0F01-276B-4DFE-965C-0F4852DF2963"
#End Region

#Region "Strategy Manager"
    Friend Const CStrategyManagerClassId As String = "C327F394-1FC5-4C82-8E47-D239AC0B3EB7"
    Friend Const CStrategyManagerInterfaceId As String = "FD90153B-E5C7-422F-8E4A-953CB983396C"
#End Region

#Region " Testing "
    Friend Const CTestingClassId As String = "B6513C0B-7685-4629-BF24-D7923C9EDB24"
    Friend Const CTestingInterfaceId As String = "18764A85-EEAC-43F4-9739-45CDB69476CA"
#End Region

#Region " Indicators "
    Friend Const CPeriodClassId As String = "BCFF1FC3-CEE7-4D0B-9B22-9BA9EE3A99B6"
    Friend Const CPeriodInterfaceId As String = "8D8C59FF-B329-4683-8C3D-7F51E339C451"
#End Region

#Region " Editor Forms "
    Friend Const frmToDoListClassId As String = "83221AEB-39AF-4FB2-9F98-A37EFE385ADD"
    Friend Const frmToDoListInterfaceId As String = "CA674189-3E4B-46B6-9495-097E90165853"
#End Region

#Region "Signal With Stops Object Model strings"
    Friend Const CSignalWithStops_ClassId As String = "90D3ED03-C98C-4FD0-9A0B-43E77E86CC30"
    Friend Const CSignalWithStops_InterfaceId As String = "65BE354A-20B3-4531-88A1-2846DA23656F"

    Friend Const CStopInfoClassId As String = "777BCBDA-0168-4F57-86C6-69A942BA8365"
    Friend Const CStopInfoInterfaceId As String = "8A8312A1-38A4-46E2-88B6-005E5240DF6C"

    Friend Const CTradeScopeMgrClassId As String = "4E339DFE-24C4-4CC7-BB0B-257E0A0F8058"
    Friend Const CTradeScopeMgrInterfaceId As String = "AF784195-1164-4200-8D6E-E1B0F37E6B38"
#End Region

#Region "Stop types"
    Friend Const ATR_PERIOD As Integer = 14
#End Region

#Region " Voting Engine constants "
    ' --- VEs tend to have longer names thus longer property names. Most resolution rules
    ' --- have a 32-character bound. Since we will prefix the name with a method id (3 chars) and
    ' --- "_", the max name length is thus (34)
    Friend Const MAX_STRATEGY_LEN As Integer = 34
#End Region

#Region " Invalid Date value "
    ''' <summary>
    ''' The switch level comes from an application-configuration entry named TraceOptimize. If that
    ''' entry is absent, the level stays Off and optimization tracing writes nothing.
    ''' </summary>
    Public gtsOptimize As New TraceSwitch("TraceOptimize", "Is optimization information dumped")
    ''' <summary>
    ''' Starts True; being Public and not constant, any code can turn it off at run time.
    ''' </summary>
    Public gbCacheExits As Boolean = True
    ''' <summary>
    ''' Equals Date.MinValue, the default of an unassigned Date, so an uninitialized Date variable
    ''' compares equal to this marker.
    ''' </summary>
    Friend Const DATE_INVALID As Date = #1/1/0001 12:00:00 AM#
#End Region

End Module
