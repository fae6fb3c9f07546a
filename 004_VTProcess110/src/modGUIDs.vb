''' <summary>
''' Holds fixed string identifiers for this library's COM-visible types: class GUIDs, interface
''' GUIDs and event-interface GUIDs. It also holds the assembly GUID and the location of the
''' strong-name key file. A ClassID and InterfaceID pair is what a ComClass attribute takes, as
''' CSymbolMgr shows with CSymbolMgrClassID and CSymbolMgrInterfaceID. This keeps each type's COM
''' identity the same from one build to the next. Changing a value that is already registered gives
''' the type a new identity, so clients built against the old GUID no longer find it.
''' </summary>
Friend Module modGUIDs
    Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\OTProcess.snk"
    'Assembly ID
    Friend Const ASSEMBLY_GUID As String = "89FDB8F1-51A4-49C2-BFAD-ADAFE7FA4336"

    'OTAnalyzeAPI.CAnalyze    F4210F96-B74D-4E7A-AAFA-3C2A8F0AB2A9
    Friend Const CAnalyzeClassID As String = "F4210F96-B74D-4E7A-AAFA-3C2A8F0AB2A9"
    'OTAnalyzeAPI.IAnalyze    2F75F3D2-A3A9-4BD4-AC4E-E53288D465B2
    Friend Const CAnalyzeInterfaceID As String = "2F75F3D2-A3A9-4BD4-AC4E-E53288D465B2"

    'VTProcess.CAnalyzeServer B3A6FA72-19D3-47EA-9229-8E1AF7AE13E1
    Friend Const CAnalyzeServerClassID As String = "B3A6FA72-19D3-47EA-9229-8E1AF7AE13E1"
    'VTProcess.IAnalyzeServer 427015FC-E907-413A-8EB0-8FAE2363687C
    Friend Const CAnalyzeServerInterfaceID As String = "427015FC-E907-413A-8EB0-8FAE2363687C"

    'OTCOTData.CCOTCommodityData C8F458F9-885A-4FA9-8012-ED661EFAEE45
    Friend Const CCOTCommodityDataClassId As String = "C8F458F9-885A-4FA9-8012-ED661EFAEE45"
    'OTCOTData.IOTCOTCommodityData 13D6C57D-30CA-4AD5-9433-295762EBA72A
    Friend Const CCOTCommodityDataInterfaceId As String = "13D6C57D-30CA-4AD5-9433-295762EBA72A"

    'OTCOTData.CCOTData B108D2BF-54F1-405E-8996-6A7AC605B988
    Friend Const CCOTDataClassId As String = "B108D2BF-54F1-405E-8996-6A7AC605B988"
    'OTCOTData.IOTCOTData 140BDDB7-E8DF-4B04-8FE9-FD55116126FD
    Friend Const CCOTDataInterfaceId As String = "140BDDB7-E8DF-4B04-8FE9-FD55116126FD"

    'VTProcess.CDataServer 64D7289C-6493-4697-A08E-6EFB33A2CBE8
    Friend Const CDataServerClassID As String = "64D7289C-6493-4697-A08E-6EFB33A2CBE8"
    'VTProcess.IDataServer 34BFAB05-1F26-4CC4-A209-169D0292D344
    Friend Const CDataServerInterfaceID As String = "34BFAB05-1F26-4CC4-A209-169D0292D344"

    'OTDPMgr.CDPMgr   49DD3624-B067-4736-8004-9DC6369B177E
    Friend Const CDPMgrClassID As String = "49DD3624-B067-4736-8004-9DC6369B177E"
    'OTDPMgr.IOTDPMgr CC62C9E6-C67C-4B84-85F3-68A394794EB6
    Friend Const CDPMgrInterfaceID As String = "CC62C9E6-C67C-4B84-85F3-68A394794EB6"

    'OTGeometryAPI.CGeometry  4020731B-520C-4606-9F3C-D8C804DCA701
    Friend Const CGeometryClassID As String = "4020731B-520C-4606-9F3C-D8C804DCA701"
    'OTGeometryAPI.IMGeometry 19C569BA-E9FE-4A4B-94A7-C8574DB14D65
    Friend Const CGeometryInterfaceID As String = "19C569BA-E9FE-4A4B-94A7-C8574DB14D65"

    'VTProcess.CGeometryServer    9F386B2E-46BA-4D51-8C2F-5CF142FCAA3A
    Friend Const CGeometryServerClassID As String = "9F386B2E-46BA-4D51-8C2F-5CF142FCAA3A"
    'VTProcess.IGeometryServer    DF4E9692-5EC2-4F22-B8B1-7043BC9078DE
    Friend Const CGeometryServerInterfaceID As String = "DF4E9692-5EC2-4F22-B8B1-7043BC9078DE"

    'VTBase.CGlobals  798CDEBE-AD3D-44BB-816A-FA72E6DE5824
    Friend Const CGlobalsClassId As String = "798CDEBE-AD3D-44BB-816A-FA72E6DE5824"
    'VTBase.IGlobals  44182E0D-D74A-4A88-86FA-F4E2A55A5B78
    Friend Const CGlobalsInterfaceId As String = "44182E0D-D74A-4A88-86FA-F4E2A55A5B78"

    'VTProcess.CGraphicalObjects  02846E2E-C8EF-4BA9-9155-72BC93DD1E3B
    Friend Const CGraphicalObjectsClassId As String = "02846E2E-C8EF-4BA9-9155-72BC93DD1E3B"
    'VTProcess.IGraphicalObjects  B68C5480-6501-4153-A3FB-B70D94511B8B
    Friend Const CGraphicalObjectsInterfaceId As String = "B68C5480-6501-4153-A3FB-B70D94511B8B"

    'VTBase.CPersistenceGO    D46BB023-2483-401C-B2BD-F3D2875FE45F
    Friend Const CPersistenceGOClassId As String = "D46BB023-2483-401C-B2BD-F3D2875FE45F"
    'VTBase.IPersistenceGO    32F30D20-F2B6-4005-BAED-DD1561698EE4
    Friend Const CPersistenceGOInterfaceId As String = "32F30D20-F2B6-4005-BAED-DD1561698EE4"

    'VTProcess.CProcessGlobals    09C3AE96-89CC-4EFA-9F38-096CE7A7BFCB
    Friend Const CProcessGlobalsClassID As String = "09C3AE96-89CC-4EFA-9F38-096CE7A7BFCB"
    'VTProcess.IProcessGlobals    0FCA1917-3D7B-4EDF-9BC4-2813A68F3290
    Friend Const CProcessGlobalsInterfaceID As String = "0FCA1917-3D7B-4EDF-9BC4-2813A68F3290"

    'VTProcess.CProcessLib    202D4FC4-01D7-4C88-AFBB-F6A70B00F82E
    Friend Const CProcessLibClassID As String = "202D4FC4-01D7-4C88-AFBB-F6A70B00F82E"
    'VTProcess.IProcessLib    58B53866-E7D2-420F-94D1-25FDCB3E58F8
    Friend Const CProcessLibInterfaceID As String = "58B53866-E7D2-420F-94D1-25FDCB3E58F8"

    'VTProcess.CProfile   CF19FC6F-AD81-4BA6-AC5E-CC1142BABE8B
    Friend Const CProfileClassID As String = "CF19FC6F-AD81-4BA6-AC5E-CC1142BABE8B"
    'VTProcess.IProfile   4C7C0455-D713-44ED-9D9C-7C24E0AE9C26
    Friend Const CProfileInterfaceID As String = "4C7C0455-D713-44ED-9D9C-7C24E0AE9C26"

    'VTProcess.CRTData    4A059A47-BC92-45B1-A823-32B8896B882B
    Friend Const CRTDataClassID As String = "4A059A47-BC92-45B1-A823-32B8896B882B"
    'VTProcess.IRTData    BDF389C4-1D39-4583-86B0-A8D8BE4AD8DF
    Friend Const CRTDataInterfaceID As String = "BDF389C4-1D39-4583-86B0-A8D8BE4AD8DF"

    'VTProcess.CSeasonality   64541D15-79EC-4D23-8889-8F3A73F52F6A
    Friend Const CSeasonalityClassId As String = "64541D15-79EC-4D23-8889-8F3A73F52F6A"
    'VTProcess.ISeasonality   4A80F734-3135-4765-8211-35F842354D4C
    Friend Const CSeasonalityInterfaceId As String = "4A80F734-3135-4765-8211-35F842354D4C"

    'VTBase.CSeasonalityData  864BCB25-8401-41E6-98A6-FB6AA2C333FE
    Friend Const CSeasonalityDataClassId As String = "864BCB25-8401-41E6-98A6-FB6AA2C333FE"
    'VTBase.ISeasonalityData  8DE986AD-84B8-4AF3-8E47-DCA7A57ABB90
    Friend Const CSeasonalityDataInterfaceId As String = "8DE986AD-84B8-4AF3-8E47-DCA7A57ABB90"

    'VTProcess.CSecurity  DF64787B-C5A8-412D-B500-FF0981CECF3E
    Friend Const CSecurityClassId As String = "DF64787B-C5A8-412D-B500-FF0981CECF3E"
    'VTProcess.ISecurity  9F118965-CDB1-4213-BB03-FE900B28B71E
    Friend Const CSecurityInterfaceId As String = "9F118965-CDB1-4213-BB03-FE900B28B71E"
    'VTProcess.CSecurity  2B21EB74-7B7B-4D94-B127-70394EAA8BA5
    Friend Const CSecurityEventID As String = "2B21EB74-7B7B-4D94-B127-70394EAA8BA5"

    'VTProcess.CSymbol    B722EC2B-ABC6-444F-B267-4925BEE4C692
    Friend Const CSymbolClassID As String = "B722EC2B-ABC6-444F-B267-4925BEE4C692"
    'VTProcess.ISymbol    D80586C1-B75A-45C8-B492-FFD2FCD6DB57
    Friend Const CSymbolInterfaceID As String = "D80586C1-B75A-45C8-B492-FFD2FCD6DB57"

    'VTProcess.CSymbolMgr 1DAA4008-6499-445E-A16E-A666F5CBBE78
    Friend Const CSymbolMgrClassID As String = "1DAA4008-6499-445E-A16E-A666F5CBBE78"
    'VTProcess.ISymbolMgr 2C3C229E-34FE-4531-AEBB-2ACA7A281F80
    Friend Const CSymbolMgrInterfaceID As String = "2C3C229E-34FE-4531-AEBB-2ACA7A281F80"

    'VTProcess.CTransform 70BFE89C-35F4-421A-8467-1F3EE4B1BDD9
    Friend Const CTransformClassID As String = "70BFE89C-35F4-421A-8467-1F3EE4B1BDD9"
    'VTProcess.ITransform 24A1FEBC-8821-43C7-8624-05480DF44B68
    Friend Const CTransformInterfaceID As String = "24A1FEBC-8821-43C7-8624-05480DF44B68"

    'VTProcess.IGroup 27D7A3F5-2850-492B-B1FA-15513EF6362F
    Friend Const IGroup_GUID As String = "27D7A3F5-2850-492B-B1FA-15513EF6362F"

    'VTProcess.CStrategyRunnerMgr 5EFA1D49-33AB-4A1A-B523-A8F0B2BB0079
    Friend Const CStrategyRunnerManagerClassID As String = "5EFA1D49-33AB-4A1A-B523-A8F0B2BB0079"
    'VTProcess.IStrategyRunnerMgr 41B33E3E-ADD6-445C-AF86-665D03F16A06
    Friend Const CStrategyRunnerManagerInterfaceID As String = "41B33E3E-ADD6-445C-AF86-665D03F16A06"
    'CStrategyRunnerMgrEvents F31E2238-75DE-4DAE-9D42-EE41A6310EDE
    Friend Const CStrategyRunnerManagerEventsID As String = "F31E2238-75DE-4DAE-9D42-EE41A6310EDE"

End Module
