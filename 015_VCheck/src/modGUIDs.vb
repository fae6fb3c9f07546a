''' <summary>
''' Declares shared string constants. PRODUCTEXENAME is Public, and every GUID string is Friend, so
''' the GUIDs are visible only inside this assembly. The GUIDs are grouped by name prefix, with
''' comments naming the groups. Visual Basic embeds Const values in the calling code at compile
''' time. As a result, changing a value only takes effect in code that is recompiled.
''' </summary>
Module modGUIDs
	'Application Constants
    Public Const PRODUCTEXENAME As String = "VelmeVik50"
    Friend Const ASSEMBLY_GUID As String = "3E05D50F-F646-4C9B-AF0A-7E0071F39ACA"

    Friend Const INSINIGUID As String = "14580A46-B883-4B95-B345-F7ED36BB22A9"
    Friend Const INSDisplaySettingsGUID As String = "A789925C-335C-4B7D-AF6A-3D9E01011E3E"
    Friend Const CIniClassId As String = "C7B399BD-51FB-4D65-A832-2F15928763C3"
    Friend Const CIniInterfaceId As String = "2FE024C4-BDF5-41B3-9A5F-BEF5B407ACEB"
	
    Friend Const enuMousePointers_GUID As String = "89BCEA7B-E983-4C2D-9687-F26E90493BEA"
	
    Friend Const INSMouseCBGUID As String = "03B3EBAA-3F0F-4653-BC1A-06800E720D29"
    Friend Const INSMouseGUID As String = "2D58FB9C-63A9-4C58-B1A0-D229E8F15A21"
    Friend Const CBusyClassId As String = "3E3D4B81-E347-4541-9A8F-2BD4F5035C92"
    Friend Const CBusyInterfaceId As String = "3662252F-82CC-485F-9EEA-123D46C44B79"
    Friend Const INSMouseFormGUID As String = "109754C6-AB56-42E7-886C-97AEBB2ABB68"
    Friend Const IOTProcessStatusGUID As String = "907CE480-7F8D-4188-BD61-BD5E766222F3"
	
    Friend Const enuOSVersion_GUID As String = "BC7270C3-6F24-4CD9-BC08-24053ED611D1"
	
	'Line Style enumeration and contants
	'Small Enum used for drawing lines.
    Friend Const enuLineStyle_GUID As String = "C44E3C6C-BEAE-4A40-9F16-296318A481D8"

    Friend Const ListItem_GUID As String = "2FD44AF6-0A93-417A-90A4-076D21E24717"

    'frmMsgBox GUIDs
    Friend Const frmMsgBoxClassID As String = "5F678D0B-C466-4EFD-9355-17BE34B053A7"
    Friend Const frmMsgBoxInterfaceID As String = "E1ACEBDF-0D47-4989-B024-06C8622A0FD1"
    Friend Const frmMsgBoxEventID As String = "C43FABF0-CADC-48E5-A883-F3EF7E727D20"
End Module
