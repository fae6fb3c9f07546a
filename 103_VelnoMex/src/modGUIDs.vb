' Holds the identity strings, each a hyphenated GUID without braces, for the assembly and its
' COM-visible classes, controls, forms, enums, structures and parameter interfaces. A class gets a
' ClassId and InterfaceId pair, and a class that raises events adds a third EventID. Controls,
' enums, structures and interfaces get a single value with a _GUID suffix. Every constant is
' Friend, so only code in this assembly can read them. Changing a value gives that item a new
' identity to anything that looks it up by GUID.
Option Explicit On

Friend Module modGUIDs

    ''' <summary>
    ''' The single GUID for the assembly as a whole, separate from every per-type value below.
    ''' </summary>
    Friend Const ASSEMBLY_GUID As String = "AA1BEF2D-11D1-4098-9BC1-611382F7991C"

    'Non-Inspectable Control digs go here (these controls don't need/have the interface
    ' with only a default property with a clsid and no iid)

    Friend Const ctlDropDownButton_GUID As String = "6164D443-436F-4F1D-B7B3-3CB38E4F894D"
    ''' <summary>
    ''' Like ctlDropDownButton above, the plot controls carry one GUID each and no interface or
    ''' event id.
    ''' </summary>
    Friend Const ctlHistogramPlot_GUID As String = "124AE74F-DEA3-4F17-ABEC-246939097DF6"
    Friend Const ctlCurvePlot_GUID As String = "8C84B8C6-8291-4311-B166-F0485DD898FB"

    'Inspectable Control digs go here (these controls have an interface with only a fromid
    ' with a clsid and an iid, but no eventid)

    Friend Const ctlPlottableSettings_GUID As String = "3FF95B79-94AC-4A21-8452-EBD11A7AC7F4"

    'Non-Inspectable Form digs go here (these forms don't need/have the interface
    ' with only a default form from id with a clsid and no iid)

    Friend Const ctlThreadSynch_GUID As String = "4D120EC3-3677-48C8-82CC-E1FB6F45D21A"

    'Inspectable COM digs go here (these classes have an interface with only a fromid
    ' with a clsid and an iid, but no eventid)

    Friend Const CBusyClassId As String = "8E5E2A60-E945-4B4D-B660-224416A270D5"
    ''' <summary>
    ''' CBusy is the first class pair: this InterfaceId goes with the ClassId on the line above, and
    ''' the two strings differ.
    ''' </summary>
    Friend Const CBusyInterfaceId As String = "7799D75A-041D-4E59-8138-5051D028F0E6"

    Friend Const CContextMenuClassId As String = "24B144F7-07C4-4C6F-898C-A61F8C07F9B6"
    Friend Const CContextMenuInterfaceId As String = "49B004C2-95B5-49CB-A7FC-7E70FDC899BF"
    ''' <summary>
    ''' Only CContextMenu, CMenuItem, ctlCmbPC and frmDataPeriodsAdd have this third EventID value.
    ''' </summary>
    Friend Const CContextMenuEventID As String = "523E5DE9-0FC7-4DD2-B1B4-00501A1A9D96"

    Friend Const CGlobalsClassId As String = "D5B5616B-3A08-4A8A-A33C-EA72A1C4939E"
    Friend Const CGlobalsInterfaceId As String = "3FCFEAC1-0702-421C-84C8-6E0B9AC151F1"

    Friend Const CIniClassId As String = "1C80B16D-7871-4961-B38D-AB8D0EF44C91"
    Friend Const CIniInterfaceId As String = "48BE98EA-DCE4-415C-A443-FBEB8081A6FE"

    Friend Const CMenuItemClassId As String = "E5A28118-17A5-4221-BE91-7E008C2E3C39"
    Friend Const CMenuItemInterfaceId As String = "A7314D9A-7123-4AEB-8335-7EEA4C35ABEA"
    Friend Const CMenuItemEventID As String = "6B0E45FB-F74D-422C-A47B-E301BC9B2DF6"

    Friend Const CPeriodClassId As String = "6861CF73-A2EE-4219-980D-689118935F89"
    Friend Const CPeriodInterfaceId As String = "BFF77039-D4A9-4A62-99E0-85860F272A45"

    Friend Const CPlotTemplateCollectionClassId As String = "8F257AF1-293E-4494-96EE-9A9D98C5D391"
    Friend Const CPlotTemplateCollectionInterfaceId As String = "8E8ED74E-13CA-4279-B3C6-728DC969F1DA"

    Friend Const CPluginsClassId As String = "8FC722D7-F14C-437B-A5D2-7233DA6EA234"
    Friend Const CPluginsInterfaceId As String = "B8B9CE8C-A853-4149-81BA-71A43223B6A6"

    Friend Const CProfitDataClassId As String = "6121AE3D-5B50-4960-9B30-75DDFF8BB612"
    Friend Const CProfitDataInterfaceId As String = "473E018F-5F10-45AF-9214-4FA505268EE0"


    ''' <summary>
    ''' The ID suffix differs in case from the Id used above; Visual Basic names are
    ''' case-insensitive, so either spelling refers to the same constant.
    ''' </summary>
    Friend Const CProfileDSSSettingsClassID As String = "B5B1406C-89BD-44DE-BD1A-0B34D10A5D67"
    Friend Const CProfileDSSSettingsInterfaceID As String = "1E5CD9F4-F312-4969-AE2D-3C74D6978164"

    Friend Const CSecurityDescriptorClassId As String = "78CD9681-6020-41FB-9F4B-9F0C2C99569C"
    Friend Const CSecurityDescriptorInterfaceId As String = "8E000D0B-D060-40B1-B3E1-DD38378D17B7"

    Friend Const CSignalsClassId As String = "ED0F0890-0B9F-4E42-BA21-B795F3021A4F"
    Friend Const CSignalsInterfaceId As String = "0595A7EA-9967-4ECB-81BA-0169F96C697C"

    Friend Const CSQLClassId As String = "D7AF3F8E-DA00-4347-9083-6E61D359D065"
    Friend Const CSQLInterfaceId As String = "54088309-2E48-42BD-A5DD-C7016571D7AE"

    ''' <summary>
    ''' ctlCmbPC is a control, yet it carries the full class, interface and event triple like the
    ''' classes around it rather than a single _GUID value.
    ''' </summary>
    Friend Const ctlCmbPCClassId As String = "C55019EF-581F-46C1-8081-13C91E89FE87"
    Friend Const ctlCmbPCInterfaceId As String = "20F90967-31B5-40A5-8FDE-3F807B6D0597"
    Friend Const ctlCmbPCEventID As String = "E01DDF5D-C49C-48A8-9F9F-54D7201009CF"

    Friend Const CUtilityClassId As String = "0D2230F1-3833-405D-9E8B-93A5FA17D9D3"
    Friend Const CUtilityInterfaceId As String = "19E2BDD2-FB80-46E9-A8D2-81DB897D6648"


    'Enum goes here

    Friend Const enuMultiSelect_GUID As String = "1083231D-358D-4EEB-B5AE-D3617959D471"
    ''' <summary>
    ''' Enums and the structures below take one _GUID value each, with no interface or event id.
    ''' </summary>
    Friend Const enuOSVersion_GUID As String = "593B3DB5-1A5C-4D7B-9793-8CC5CC05C69A"
    Friend Const enuCPeriodDescription_GUID As String = "98E01EC0-EEE8-4DBD-95C1-FD70D5A27624"
    Friend Const enuSigSign_GUID As String = "B28100F9-D667-47BE-9DC7-796FC5057EDF"

    'UDT goes here

    Friend Const ListItem_GUID As String = "43837098-9955-484F-B103-8566C8CE49FE"
    Friend Const TypeProfit_GUID As String = "71CB6571-F691-49A0-8897-86C0043BB606"
    Friend Const TypeProfitStats_GUID As String = "15B370DA-D614-43B4-9D06-8F644C5FE418"


    ''' <summary>
    ''' CProfile, CSort, CClipBoard and CEventProcessingManager follow the class pair pattern but
    ''' sit after the enum and structure groups.
    ''' </summary>
    Friend Const CProfileClassID As String = "20E820BB-4F84-4A07-AC52-B67B43AF8533"
    Friend Const CProfileInterfaceID As String = "834F190F-B62B-4F17-AEB9-07FB46544028"


    Friend Const CSortClassID As String = "561117DF-A9C4-481F-BA2A-70E1083FF961"
    Friend Const CSortInterfaceID As String = "EF7EA366-DAB7-40A3-881A-629AF9A7CCB7"

    Friend Const CClipBoardClassId As String = "FE1431CF-B973-46A7-90A3-27FD5269CB29"
    Friend Const CClipBoardInterfaceId As String = "A74D6656-3B6A-48FA-B207-2658F2B50614"

    Friend Const CEventProcessingManagerClassId As String = "21CE84FB-ADBE-4CBC-8256-AE83A6E50534"
    Friend Const CEventProcessingManagerInterfaceId As String = "86535EEF-EF6D-486C-ABEB-5B0CAEA4668E"

    'Interfaces used as parameters to methods in other Classes or Controls
    Friend Const IStrategyManager_GUID As String = "E9FE6AC2-22E6-40ED-AAFD-A9BAED7AF89D"
    ''' <summary>
    ''' IStrategyManager and ITradePeriodMgr are also the types of the goVote and goTradePeriodMgr
    ''' globals in modUtilityMain.
    ''' </summary>
    Friend Const ITradePeriodMgr_GUID As String = "F9F70160-3C58-404F-9CE8-C98844C73E1A"
    Friend Const ITradePeriodNotify_GUID As String = "48E38CFC-F624-4311-819B-C1E94D513B47"


    ''' <summary>
    ''' frmDataPeriodsAdd is a form, yet it has the class, interface and event triple, unlike
    ''' ctlThreadSynch under the form heading, which has a single value.
    ''' </summary>
    Friend Const frmDataPeriodsAddClassID As String = "A1054F5E-D5B4-42E9-88CA-E8DE9C6801FA"
    Friend Const frmDataPeriodsAddInterfaceID As String = "C58A3978-06E8-4007-9BC9-56B2CA788827"
    Friend Const frmDataPeriodsAddEventID As String = "9EA63B09-084F-4C7D-B112-7EF7394256C1"

End Module
