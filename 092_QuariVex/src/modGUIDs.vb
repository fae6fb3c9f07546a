' Holds the fixed GUID strings that give the assembly's COM-visible classes their identities,
' grouped by class as class id, interface id and, for some classes, an event id. Nothing here
' runs; other code reads these values by name. Because they are Friend constants, code outside the
' assembly can never refer to them by name.
Option Strict On
Option Explicit On

''' <summary>
''' COM identities of the component's classes. Each class has a class id and an interface id,
''' and event-raising classes also have an event id. Clients bound through the type library
''' locate classes by these values, so changing one breaks existing registrations and callers.
''' </summary>
Public Module modGUIDs

'Library: QuariVex.talneria
Friend Const CNSDataLibClassId = "96081DA8-52C6-4959-9D34-CD34FD27DDD4"
''' <summary>
''' Every value is written as bare hexadecimal groups of 8-4-4-4-12 digits, with no braces, so a new
''' entry should keep that form to match its neighbours.
''' </summary>
Friend Const CNSDataLibInterfaceId = "3FAC127C-4C5C-45C0-9488-EEB8D3396620"

''' <summary>
''' Const values are compiled into each place that uses them, so any edit here takes effect only
''' after the assembly is rebuilt.
''' </summary>
Friend Const CLSNSDataClassId = "267A0411-4218-4139-8F2E-27150E94D020"
Friend Const CLSNSDataInterfaceId = "498276FA-19D5-49B2-B497-6424BAF69381"

Friend Const CBatchDownloadClassID = "765AC031-86C9-47FA-96EE-F067AA4DF0C3"
''' <summary>
''' Suffix casing varies across the module (ClassID here, ClassId elsewhere). Visual Basic names are
''' case-insensitive, so only the spelling of the rest of the name matters to callers.
''' </summary>
Friend Const CBatchDownloadInterfaceID = "00E581C6-BB4C-4B49-9A0E-2AD51BC1D7C6"
''' <summary>
''' The event id identifies the outgoing events interface. It is separate from the interface
''' callers invoke, so it needs a distinct value.
''' </summary>
Friend Const CBatchDownloadEventID = "0FB859B8-0790-4BFC-9601-153BD869F2EA"

''' <summary>
''' A new class needs freshly generated values, never ones copied or hand-edited from a neighbouring
''' line. If two classes shared a value, they would claim the same identity.
''' </summary>
Friend Const CIniClassId = "CC8AECD1-7EBB-41ED-BDF7-C3F0892FF4FB"
Friend Const CIniInterfaceId = "A23AC6BB-2EA5-4373-ACF4-D4A91A284824"

Friend Const CEODNSDataClassId = "90E8E7F5-38F8-49C2-859D-6949159EF146"
Friend Const CEODNSDataInterfaceId = "C00FC1FB-C152-4DF8-9EF9-493F28AC798E"
''' <summary>
''' This constant ends in "EventsId" rather than "EventID". The same suffix appears on the
''' market-scans manager and the accounts manager, so a search by the usual suffix will miss these
''' three.
''' </summary>
Friend Const CEODNSDataEventsId = "CA510A4A-151B-4E0E-AAE2-09618FAADCB4"

Friend Const ctlOmniScansClassId = "537B437B-089E-433A-8450-8820500F8B8B"
Friend Const ctlOmniScansInterfaceId = "3BE21EC9-CC3C-48AF-8DC7-8C89E1EC57B7"
Friend Const ctlOmniScansEventID = "AE341FD7-C903-4026-A6B0-58D613119CF9"

''' <summary>
''' V2 has its own set of ids, so it registers as a separate class alongside the first OmniScans
''' control rather than replacing it.
''' </summary>
Friend Const ctlOmniScansV2ClassId = "32C8CC79-0210-4EB2-9267-93B7AFBB4B05"
''' <summary>
''' The interface id is new, not just the class id, so the V2 interface is its own contract and is
''' not tied to the first control's methods.
''' </summary>
Friend Const ctlOmniScansV2InterfaceId = "50A3CF41-A072-4D6F-AF5B-5A3118A81B95"
Friend Const ctlOmniScansV2EventID = "0498F7C7-C94A-4DFD-92DC-1015053FAB47"

Friend Const frmOmniScanClassID = "0F628B29-995E-47E2-9AF6-84CD69DDDE5E"
''' <summary>
''' No event id is declared for this form, unlike the other forms in this module.
''' </summary>
Friend Const frmOmniScanInterfaceId = "87F54DBC-465F-42C3-A6B2-1C4F111A96C0"

Friend Const COmniScansClassId = "9098E06B-724D-4F7A-B1DB-9E38E60D3246"
Friend Const COmniScansInterfaceId = "D2A2CCA7-68CD-40E2-AB5A-EF2815D07AD0"
Friend Const COmniScansEventID = "3ECF86FA-F7E8-4247-B92B-FF55389F0497"

Friend Const frmImportScansClassId = "773FF17E-2AB9-41A1-BDCD-7CC19BDAF5AE"
Friend Const frmImportScansInterfaceId = "A5EAA62A-DC20-402B-9071-08485BB160AA"
''' <summary>
''' Forms and controls in this module can carry an event id too, not only the non-visual classes.
''' </summary>
Friend Const frmImportScansEventId = "B7075E3E-2715-4D7A-9BF0-8D792A60FB26"

''' <summary>
''' The symbol-list classes follow the same three-id pattern. Every value here is part of the
''' published identity of its class.
''' </summary>
Friend Const COS_SymbolListMgrClassId = "FB43114B-F6D6-49E1-A489-8CED3BEC6596"
Friend Const COS_SymbolListMgrInterfaceId = "BFD2B944-F9DF-4896-B613-11F01960B794"
Friend Const COS_SymbolListMgrEventID = "1B40473E-57A2-47DC-841F-FC13E120DCA5"

Friend Const COS_SymbolListClassId = "50538CEA-B5D7-4E5A-BEA9-2B8A4499011C"
Friend Const COS_SymbolListInterfaceId = "FDB915B0-0C69-49DD-8188-1499E3AF2216"
Friend Const COS_SymbolListEventID = "84309EA0-2721-4793-A2D0-C3C9216BED93"

Friend Const COS_SymbolListFolderClassId = "10955AD4-D6FD-47E3-8F45-129C174D5B9A"
Friend Const COS_SymbolListFolderInterfaceId = "011C2A22-42BD-42A4-A40D-A4D7C2B213CC"
Friend Const COS_SymbolListFolderEventID = "DB8799F6-24F9-4847-AE8A-30F0CC1A0F5A"

Friend Const COS_SymbolListFolderCollClassId = "B3D74890-FCB3-43B4-B731-8269EEC55923"
Friend Const COS_SymbolListFolderCollInterfaceId = "6D5EFF0A-C5F6-4D17-A9AA-3BE151BF5FB7"
Friend Const COS_SymbolListFolderCollEventID = "88EAE659-1865-471D-A1FA-AE42238DA020"

Friend Const COS_SymbolListCollClassId = "93B7C631-0235-4F5B-840A-5A26C05D3EE1"
Friend Const COS_SymbolListCollInterfaceId = "35F96CE9-448C-46AF-B4AE-AF087961A339"
Friend Const COS_SymbolListCollEventID = "8363C0B9-290B-40F4-80DA-E0313C5E4F4D"

Friend Const COS_CriteriaRuleClassId = "F27C0717-6E13-4271-B14B-8905CE2EE38B"
Friend Const COS_CriteriaRuleInterfaceId = "982B9A89-4D51-47E1-995A-5D3392CA4BD6"
Friend Const COS_CriteriaRuleEventID = "10D5E8F9-D4A7-4CAC-8E4A-047CE1C95D89"

Friend Const COS_CriteriaRuleCollClassId = "C37393B6-2376-4F9C-B78A-A52B64DC330B"
Friend Const COS_CriteriaRuleCollInterfaceId = "102B4976-F5E9-4AF7-A7F9-7BEEC088FC18"
Friend Const COS_CriteriaRuleCollEventID = "5FD11072-340B-42B3-B7E7-8C245A59DEEF"

'New Groups Classes
'newGroup-08
Friend Const CCustomGroupClassId = "C908FF68-89A5-4844-901A-A311B4A01E1E"
''' <summary>
''' The group, manager and collection classes each get a complete set of three ids, the same as the
''' symbol-list classes above.
''' </summary>
Friend Const CCustomGroupInterfaceId = "85F58411-13CC-4D79-8389-780992487FE4"
Friend Const CCustomGroupEventID = "5B144DE9-EE27-472D-8635-99155D5AFB78"

Friend Const CCustomGroupManagerClassId = "08A9C67F-00F5-4C1C-8B6E-1B04B0DA8F7E"
Friend Const CCustomGroupManagerInterfaceId = "D5830E0A-CE5C-4592-A90B-BBD4F3A20924"
Friend Const CCustomGroupManagerEventID = "4C81C41B-5A07-46C1-8074-FCFF86AD759C"

Friend Const CCustomGroupCollectionClassId = "826B8509-8E37-4BEF-8C71-76F1DBC2F766"
Friend Const CCustomGroupCollectionInterfaceId = "6DDBEF30-D334-4F0B-BC10-392F9F92B974"
Friend Const CCustomGroupCollectionEventID = "5195081B-2FC6-4DB4-BBCE-8779BEBA89DC"

Friend Const CNSSymbolClassId = "F4C5F599-4445-42DC-8670-79C9485E6CC7"
''' <summary>
''' All three ids of one class must stay distinct from each other, as well as from those of other
''' classes, because each names a different kind of COM entity.
''' </summary>
Friend Const CNSSymbolInterfaceId = "706189D5-4BA4-4950-9852-E0F774FBC8E3"
Friend Const CNSSymbolEventID = "FEFB6522-F062-460C-92B1-61640B3CE68D"

'Classes
Friend Const CSecurityClassId = "BB9AB4A6-45F6-4D26-A46F-3A1793C284B2"
Friend Const CSecurityInterfaceId = "9B6008CD-06D2-492B-85E9-1EABFCEB63EB"
Friend Const CSecurityEventID = "B6D3AF5A-9E87-415E-8423-FF3EDBD0B876"

Friend Const CSubscriptionClassId = "0DC98D49-4409-421F-9558-148AACB91079"
''' <summary>
''' The subscription class and its collection have separate identities, so each one registers on its
''' own.
''' </summary>
Friend Const CSubscriptionInterfaceId = "5B67FD52-181E-4758-BE3E-FD97E40B258A"
Friend Const CSubscriptionEventID = "1EF4C194-7583-4AEA-AEE9-F06B2CF3BB95"

Friend Const CSubscriptionCollectionClassId = "14648EE7-6618-4D57-BE41-A56F4507CC03"
Friend Const CSubscriptionCollectionInterfaceId = "1E19A783-4255-46D5-92E9-85E8A2A8ECD1"
Friend Const CSubscriptionCollectionEventID = "8EDE388F-1319-4B3E-B8A2-F93946BF5B95"

Friend Const CMarketScansManagerClassId = "9EAFA6F0-2FF8-475D-BF7C-B492989AC045"
Friend Const CMarketScansManagerInterfaceId = "AF4435CF-26B4-4B8F-A637-A36BF7508EA7"
''' <summary>
''' Uses the "EventsID" spelling noted above.
''' </summary>
Friend Const CMarketScansManagerEventsID = "4E76E61A-6BD5-45BD-AEE2-DFD76BAF69D7"

Friend Const frmAddMarketScansGroupClassID = "ADB5DFC4-9153-4959-9738-385DBD970BA6"
Friend Const frmAddMarketScansGroupInterfaceID = "CAC4983A-B50D-4A42-9D9D-0814AEB69E21"
Friend Const frmAddMarketScansGroupEventID = "C926BFD8-7D54-4D65-BAA2-372BE7C22DC6"

Friend Const frmAddCorrelatedGroupClassID = "25BE07B2-E068-4FF3-A807-84F26483EAFA"
Friend Const frmAddCorrelatedGroupInterfaceID = "CC5CD11C-F27E-41DA-BFE8-EF47A90708B5"
''' <summary>
''' These follow the same three-id pattern as the market-scans group form above, each with its own
''' values.
''' </summary>
Friend Const frmAddCorrelatedGroupEventID = "CAEA654C-96CB-4FB8-BB87-CCF4C8CCE0DF"

'OmniVest
Friend Const COmniVestAccountsManagerClassId = "288E5EDD-0766-4539-9C0F-91F81128857A"
''' <summary>
''' The accounts manager mixes suffixes, with "ClassId", "InterfaceID" and "EventsID". Its names
''' need to be copied exactly where they are used.
''' </summary>
Friend Const COmniVestAccountsManagerInterfaceID = "CFF1178A-3644-45AF-A462-5B85FEFFBA1A"
Friend Const COmniVestAccountsManagerEventsID = "3D663C6F-A05E-4070-BD4B-6188DA8CE152"

End Module
