''' <summary>
''' Holds only Friend string constants, visible anywhere in this assembly but not outside it. There
''' is one dotted two-part identifier, followed by GUID-formatted strings grouped by type name as
''' class, interface and, for some groups, event identifiers.
''' </summary>
Module modGUIDs
    Friend Const PROGID_VB60DLL As String = "VTVelmeVikDLL110.CVTLaunch"
    ''' <summary>
    ''' The GUID strings carry no surrounding braces. As constants they are fixed at compile time,
    ''' so changing one changes every place that reads it.
    ''' </summary>
    Friend Const ASSEMBLY_GUID As String = "6EEFDF18-C55B-47B6-A62F-69ABC637D6FF"
    Friend Const mdiMain_ClassID As String = "B204317B-B0EC-481B-812E-3C9185D6AC8E"
    Friend Const mdiMain_InterfaceID As String = "159B61E7-AAF3-4652-8F40-A2C7C2C9EC82"
    Friend Const mdiMain_EventID As String = "8F87C5C8-36A0-47D5-B496-C4D24F2D19B6"
    Friend Const frmDirectX_ClassID As String = "B81E82D6-7CA4-4683-A49C-3B59C577C350"
    Friend Const frmDirectX_InterfaceID As String = "2E2D4887-3B0D-4D8C-9F1F-2F5ECEFF2197"
    Friend Const frmDirectX_EventID As String = "A0CDE4E4-ABFC-4517-8D2E-9ED86F24AB36"
    ''' <summary>
    ''' This group and the two below have only class and interface identifiers, with no event
    ''' identifier.
    ''' </summary>
    Friend Const CCtrlWalkForwardClassID As String = "9453FAC4-D5B0-4934-8B0B-B301A0098ADD"
    Friend Const CCtrlWalkForwardInterfaceID As String = "1D796D37-D746-42A4-A72E-BDC5D97FB8C9"
    Friend Const CCtrlSignalWatchClassID As String = "F4DD0E0C-34EF-4945-A86F-1F60F2BF3722"
    Friend Const CCtrlSignalWatchInterfaceID As String = "57D931AC-5305-459E-8A86-730C32B023A4"
    Friend Const CTestingClassID As String = "279A33DA-3E74-4445-9E75-CC010EF30670"
    Friend Const CTestingInterfaceID As String = "C9B54425-F506-45F2-A485-57FA3262C3BF"
End Module
