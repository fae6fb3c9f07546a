''' <summary>
''' Fixed COM identities for this library's classes, interfaces and events. Each value must stay
''' unique and unchanged once registered. A new GUID makes existing COM clients fail to find the
''' type.
''' </summary>
Friend Module modGUIDs

    ''' <summary>
    ''' Unlike the other constants in this module, this one has an explicit As String clause. It
    ''' holds a file path rather than a GUID, so the registration rule in the module summary does
    ''' not apply to it.
    ''' </summary>
    Friend Const PROJECT_ASSEMBLY_KEY As String = "V:\VB60\Dlls\Core.snk"

    'GUIDS
    '----------------------------------------------------------------------------------------------------------
    Friend Const OTMDB = "\VelmeVik.otd"

    ''' <summary>
    ''' The leading backslash lets this be appended directly to a folder path that has no trailing
    ''' separator.
    ''' </summary>
    Friend ReadOnly msLanguageDll() As String = {"\Dlls\VTLanguage110.dll"}

    ''' <summary>
    ''' These three arrays are parallel and must keep the same length and order. For example, index
    ''' 5 pairs "VTIndi30." with "VTSystems30." and the suffix "30.".
    ''' </summary>
    Friend masProjectDLLs() As String = {"OTIndi2005.", "OTIndi2006.", "OTIndi2007.", "OTIndi2008.", "OTIndi2009.", "VTIndi30.", "VTIndi40.", "VTIndi50."}
    ''' <summary>
    ''' Like masProjectDLLs and masProjectEnds, this array is a plain field, not ReadOnly, so any
    ''' code in the assembly can assign a new array to it. Replacing one of the three without the
    ''' others breaks the index pairing. For example, index 2 pairs "OTIndi2007." with
    ''' "OTSystems2007." and the suffix "2007.".
    ''' </summary>
    Friend masSystemDLLs() As String = {"OTSystems2005.", "OTSystems2006.", "OTSystems2007.", "OTSystems2008.", "OTSystems2009.", "VTSystems30.", "VTSystems40.", "VTSystems50."}
    ''' <summary>
    ''' Every suffix keeps the trailing dot that the matching names in the two arrays above also end
    ''' with.
    ''' </summary>
    Friend masProjectEnds() As String = {"2005.", "2006.", "2007.", "2008.", "2009.", "30.", "40.", "50."}

    ''' <summary>
    ''' ClassID, InterfaceID and EventID sets are passed to ComClass in that order. The EventID is
    ''' the optional third argument.
    ''' </summary>
    Friend Const CBookClassId = "97661C64-9F23-438A-B155-8C5C36EB8DFD"
    ''' <summary>
    ''' These values are Const rather than ReadOnly fields because attribute arguments, such as
    ''' those given to ComClass, must be constant expressions. CBook has only a class and an
    ''' interface value here, with no EventID.
    ''' </summary>
    Friend Const CBookInterfaceId = "D3C0474C-E5B1-404C-9F35-1FFE0BA17F71"
    Friend Const CChartClassID = "2EC3463A-51E7-4558-84BF-95E96A23B02E"
    Friend Const CChartInterfaceID = "0453E496-732F-4487-859E-BFD1CC97D681"
    ''' <summary>
    ''' CChart is the first set here with all three identities. Its EventID is the optional third
    ''' value named in the summary above.
    ''' </summary>
    Friend Const CChartEventID = "806CA2BC-E27B-4BBF-A4DC-F531E93B7E07"
    Friend Const CChartTemplateClassID = "B1AC455E-5B64-4025-B200-9DCE6F491C37"
    Friend Const CChartTemplateInterfaceID = "758C7A6D-7A8D-41F1-96A6-45DD0F0F1BC6"
    Friend Const CChartTemplateEventID = "E7C116D3-5438-4557-8B6E-77F74A7C33F3"
    ''' <summary>
    ''' The manager set is kept apart from the CChartTemplate set above. COM registration is keyed
    ''' by class ID, so two types must never share a value.
    ''' </summary>
    Friend Const CChartTemplateMgrClassID = "18A2303D-E1EE-4422-9B1C-C9DC0A78A39F"
    Friend Const CChartTemplateMgrInterfaceID = "1B410752-ABB4-42D5-AA85-04CD8BA4CC08"
    Friend Const CCoreLibClassID = "EB5DAA3E-56A6-465A-A036-340B6DFBD6D4"
    Friend Const CCoreLibInterfaceID = "DEECD9E1-65C6-452D-AE0C-8A72BBC6CD76"
    ''' <summary>
    ''' Suffix case varies between Id and ID across these names, as in CPageClassId here and
    ''' CChartClassID above. VB ignores identifier case, so either spelling compiles, but
    ''' case-sensitive text searches can miss a match.
    ''' </summary>
    Friend Const CPageClassId = "C461C549-3CFA-4173-9B67-EB38CBF3964D"
    Friend Const CPageInterfaceId = "2CA7D033-C483-4A04-A5D8-5AE8A13C6E88"
    Friend Const CSeasonalityClassID = "92C924DB-D2E9-4258-A59D-D20ECAAD692C"
    Friend Const CSeasonalityInterfaceID = "0075A8FC-2383-42A3-8232-7DF133F4AD2F"
    Friend Const CSymbolImportClassID = "CAAF90BA-E08F-4A84-BBDB-8B9C79A6768B"
    Friend Const CSymbolImportInterfaceID = "A1CB9798-F092-43E9-BB77-0CD02F5A29D1"
    ''' <summary>
    ''' The GUID strings have no surrounding braces. They use the bare 8-4-4-4-12 hexadecimal form,
    ''' which a Guid can parse from a string.
    ''' </summary>
    Friend Const CTestingClassId = "ED6C4E57-30A7-4A2F-B9BD-34C53C4C2464"
    Friend Const CTestingInterfaceId = "E846A6DD-6B28-4589-A261-E2454B6D43E2"
    Friend Const CTransformMultiplierClassID = "2CDC7446-33E2-418C-AC54-3A5C1921242E"
    Friend Const CTransformMultiplierInterfaceID = "4073CDC8-BA31-42DC-822B-F105E4DC373D"

    ''' <summary>
    ''' A form's COM identity uses the same naming pattern: the form name followed by ClassID,
    ''' InterfaceID and, where present, EventID.
    ''' </summary>
    Friend Const frmAboutClassID = "FA48811F-3A32-4069-82A4-5B9FF0FA3032"
    ''' <summary>
    ''' frmAbout has only two values, which fits the summary's "where present". Only some forms,
    ''' such as frmChart just below, list a third.
    ''' </summary>
    Friend Const frmAboutInterfaceID = "C5741DBA-92B1-4348-929F-F72BC530E199"
    Friend Const frmChartClassID = "BA89DAB6-2E86-4BF2-B8B8-ED7E50670972"
    Friend Const frmChartInterfaceID = "484FCD96-5D06-4A1F-99DF-55FEDBE613F9"
    ''' <summary>
    ''' frmChart's three values are distinct from the CChart set near the top. Related names still
    ''' need separate identities.
    ''' </summary>
    Friend Const frmChartEventID = "CDCE2881-E653-4877-9D0A-448BEBEFA7C7"
    Friend Const frmChartFloatingClassID = "40DC28A1-66AB-4C61-A453-74B5DE13FA5D"
    Friend Const frmChartFloatingInterfaceID = "9E31E616-D627-4A7E-AF17-2CD7E0C5BBD2"
    Friend Const frmChartFloatingEventID = "7E39C64A-4239-4711-B6E8-3C63328238C9"
    Friend Const frmChartOptionsClassID = "9BA783DF-15B0-409F-B276-E2BE8D0EE548"
    Friend Const frmChartOptionsInterfaceID = "D1505315-BD07-4F4F-891D-504B53C01419"
    Friend Const frmConfirmConnectionClassID = "BBE037D1-1748-4D24-95BC-C2DCAE02C46B"
    Friend Const frmConfirmConnectionInterfaceID = "06856708-E74F-493B-BA85-554CA52ECBBE"
    Friend Const frmDateBookmarksClassID = "A13722FD-1C25-48E2-90B2-DD184BF7A41B"
    Friend Const frmDateBookmarksInterfaceID = "C1EF078C-86B0-41B8-88EE-5396D981EFA4"
    Friend Const frmDataPeriodsAddClassID = "16325F71-1AB1-4FC9-8C77-0A5ACA69F8A2"
    Friend Const frmDataPeriodsAddInterfaceID = "1F8315C7-C031-4000-AA91-2B7B65BE117F"
    Friend Const frmEditClockOptionsClassID = "E50E9451-378F-432E-819D-E2CD01A4EE23"
    Friend Const frmEditClockOptionsInterfaceID = "5FF77F9B-927D-4D12-B09F-4408C2E20632"
    Friend Const frmEditMapPropertiesClassID = "AED0FF1F-205E-429D-A6D2-B89A2D11233C"
    Friend Const frmEditMapPropertiesInterfaceID = "1004F833-A74C-4117-95BF-8DA06723FCB0"
    ''' <summary>
    ''' Adding an EventID to an existing set leaves its ClassID and InterfaceID untouched; only the
    ''' new event identity is introduced.
    ''' </summary>
    Friend Const frmEditMapPropertiesEventID = "F8764867-83AE-45E1-9741-9C43419834B8"
    Friend Const frmEditTransformClassID = "038F8CD2-1AC2-4749-BA8C-B70820608074"
    Friend Const frmEditTransformInterfaceID = "8906A006-040E-4FE7-8C48-87728B5CE4E8"
    Friend Const frmGetMyCDKeysClassID = "921748F1-FB4E-41A9-B1D1-45014D4D438E"
    Friend Const frmGetMyCDKeysInterfaceID = "5A6A24BC-AF08-4D00-8A1E-5A2CE8D8C33E"
    Friend Const frmImportSettingsClassId = "A9194923-7671-49AE-897F-B61263DD3BE5"
    Friend Const frmImportSettingsInterfaceId = "9B9C8144-A56C-414F-AF91-B3CFCF9E925B"
    Friend Const frmLabModeBeginClassID = "F8353874-1485-45CE-AA9E-15B2B76AB640"
    Friend Const frmLabModeBeginInterfaceID = "A9EE5575-3849-4FD5-B412-12A27A4BC0BD"
    Friend Const frmMsgBoxDontShowAgainClassId = "AC80893C-D6FE-48A0-8B19-4C1DDC065974"
    Friend Const frmMsgBoxDontShowAgainInterfaceId = "531CBA20-C4E5-4DDA-9445-4953B8206653"
    Friend Const frmOptionsClassID = "A71C2F04-8D6D-4769-9E40-30ACEAB13E76"
    Friend Const frmOptionsInterfaceID = "2768D12E-2E27-462C-A091-E1D31B3830E0"
    Friend Const frmPlottableSettingsClassId = "55F3FD8B-A2E4-4115-AA33-10B309616571"
    Friend Const frmPlottableSettingsInterfaceId = "C2D2BB19-70C7-4810-9CEC-DD873161A13C"
    Friend Const frmPositionOptionsClassID = "1D6C5E0C-FFC6-439F-9E27-116F6067FABC"
    Friend Const frmPositionOptionsInterfaceID = "6F91A1E6-618F-41DC-B8E7-0349BFD97EEE"
    ''' <summary>
    ''' frmPositionOptions is one of the few forms here with an EventID. Its three values are passed
    ''' to ComClass in class, interface, event order.
    ''' </summary>
    Friend Const frmPositionOptionsEventID = "8C16E1B6-D3BB-4C87-BBE0-4FC459CADCC0"
    Friend Const frmQuickStartClassID = "C5A207F9-025E-4FFA-8391-8AD116D77A93"
    Friend Const frmQuickStartInterfaceID = "B367A54F-1EB4-426B-86A6-8FA8A7E5B53B"
    Friend Const frmSelectSymbolLocClassId = "6FCC2CBC-1C61-409E-9D3C-2E734C7BD309"
    Friend Const frmSelectSymbolLocInterfaceId = "AAB0812B-FA62-4957-8F82-A5C937D638C4"
    Friend Const frmServerSettingsClassID = "1530D27E-3D7D-4047-942D-F52D1684E0C8"
    Friend Const frmServerSettingsInterfaceID = "BA79E3DB-6553-49AA-B936-496961445CC2"
    Friend Const frmServerSettingsEventID = "9F33C770-72B8-48FE-B183-643CCC146DD5"
    Friend Const frmStrategyNewClassID = "295EF92E-3C9C-4F85-953B-4FFF920066EF"
    Friend Const frmStrategyNewInterfaceID = "81670302-8E71-4463-9D84-9C3FA4BB2F6B"
    Friend Const frmToDoListClassId = "D5A8D307-8974-4BD5-8380-361A169BE52A"
    Friend Const frmToDoListInterfaceId = "6840C0FF-A25D-4A67-9FA9-C206789DB292"
    ''' <summary>
    ''' The frmTransformMultiplier set is distinct from the CTransformMultiplier set earlier in the
    ''' module, even though the names share a stem.
    ''' </summary>
    Friend Const frmTransformMultiplierClassID = "6D26B90B-0D2C-4678-9637-12351E94AA75"
    Friend Const frmTransformMultiplierInterfaceID = "8FA7A52B-E2A7-41D9-A69A-8B1715475E00"
    ''' <summary>
    ''' frmTimeframes comes after frmTransformMultiplier, so the list is not strictly alphabetical.
    ''' Search for a set by name instead of by expected position.
    ''' </summary>
    Friend Const frmTimeframesClassID = "1A8B0394-B8B1-40BE-97A3-4C10905DA95B"
    Friend Const frmTimeframesInterfaceID = "0F1044D8-70FF-4CF1-9385-AC92DC9359DC"
    ''' <summary>
    ''' Used by the ComClass attribute on frmUpdateRelease.
    ''' </summary>
    Friend Const frmUpdateReleaseClassID = "69ECC63C-4D6F-43F9-9A62-2488A6F1869F"
    ''' <summary>
    ''' This interface value completes frmUpdateRelease's two-value set. It has no EventID here.
    ''' </summary>
    Friend Const frmUpdateReleaseInterfaceID = "9E06FC76-B86D-4696-9388-25C39795075E"

    ''' <summary>
    ''' Each _GUID name holds a single GUID, not a class and interface pair.
    ''' </summary>
    Friend Const IVTMDIMain_GUID = "4DE344BA-D702-40A7-972F-0EB889045B7A"
    ''' <summary>
    ''' These values follow the single-value pattern of IVTMDIMain_GUID above. None has a matching
    ''' ClassId or InterfaceId to keep in step with.
    ''' </summary>
    Friend Const IVTEXE_GUID = "9F5E1F00-B8E9-486C-8E68-4D01EE002B47"
    Friend Const IVTMDIMainUI_GUID = "1E2C2972-15C2-4E3F-9A64-A757C13C3968"
    Friend Const IVTLaunch_GUID = "1555D54D-88A7-4D8F-B05C-FBBCBAD5045A"

    ''' <summary>
    ''' CSecurity and CSecurityDescriptor have separate sets, even though one name begins with the
    ''' other. Of the two, only CSecurity has an EventID.
    ''' </summary>
    Friend Const CSecurityClassId = "C7AE5B70-4C12-4188-BB1F-CAF578B7FA5C"
    Friend Const CSecurityInterfaceId = "6EC82983-2985-4121-9D5E-6276D559B9BC"
    Friend Const CSecurityEventID = "C1F8C34F-E808-45DB-867A-976713F56A6E"
    Friend Const CSecurityDescriptorClassId = "0EBBB084-9FA0-44EE-9B7C-9CA2747EE076"
    Friend Const CSecurityDescriptorInterfaceId = "84184833-DE9A-4D8F-A18C-A23C8E99DCD1"


    ''' <summary>
    ''' CDirectoryTree has a class and interface pair only, so any attribute using it takes two
    ''' values.
    ''' </summary>
    Friend Const CDirectoryTreeClassID = "4689D7CD-550B-4E54-B8BA-134FC58AB9A7"
    Friend Const CDirectoryTreeInterfaceID = "B4319433-5FB3-45E2-9A3B-6384E10A7DCC"

    ''' <summary>
    ''' ctlCmbPC_GUID is a separate value from the ctlCmbPC ClassId, InterfaceId and EventID set
    ''' further down.
    ''' </summary>
    Friend Const ctlCmbPC_GUID = "8B17D1A0-BB81-4EF2-81C6-DB22AD7D91FB"
    ''' <summary>
    ''' ctlPlottableSettings_GUID is a single value, separate from the frmPlottableSettings ClassId
    ''' and InterfaceId pair earlier in the module.
    ''' </summary>
    Friend Const ctlPlottableSettings_GUID = "39C85485-A776-4728-983D-F205E475BB13"

    Friend Const CPlotTemplateCollectionCoreClassId = "EACD0924-3256-4DAF-AEFD-12DA8EFB457F"
    Friend Const CPlotTemplateCollectionCoreInterfaceId = "71009D68-847D-4DA6-BE26-63814A987A0A"

    ''' <summary>
    ''' This is the ctlCmbPC set that the earlier summary contrasts with ctlCmbPC_GUID. Neither may
    ''' be used in place of the other.
    ''' </summary>
    Friend Const ctlCmbPCClassId = "84338F9C-7EE6-4ADA-8173-DD16F56050A8"
    Friend Const ctlCmbPCInterfaceId = "80E447C1-B25F-48BC-B4FA-8499EA1631B1"
    Friend Const ctlCmbPCEventID = "1942C3FB-5B95-4EAF-809A-39B748D27447"

    ''' <summary>
    ''' frmForexContract carries all three values. The EventID belongs to this form alone and is not
    ''' shared with any other set.
    ''' </summary>
    Friend Const frmForexContractClassID = "97B22E47-C716-4EB1-BF84-D2FB398510EC"
    Friend Const frmForexContractInterfaceID = "599D9583-0C85-41A6-96FB-801E2212CF54"
    Friend Const frmForexContractEventID = "594830CC-8CFB-4BA1-88A1-06F799D33995"

    ''' <summary>
    ''' This class value ends in "Id", while the interface constant below ends in lowercase "id".
    ''' </summary>
    Friend Const frmSymbolListClassId = "EE499472-69FE-4631-B18F-061F049601B3"
    ''' <summary>
    ''' This name differs from the others only in letter case. VB identifiers ignore case, so
    ''' references with either spelling resolve to it.
    ''' </summary>
    Friend Const frmSymbolListInterfaceid = "21BED442-8501-48AE-909F-26E9D2EE5822"

    ''' <summary>
    ''' frmAddGroup mixes suffix case within one set: ClassID and EventID, but InterfaceId. All
    ''' three still resolve under VB's case-insensitive names.
    ''' </summary>
    Friend Const frmAddGroupClassID = "F70FA495-7512-42F9-B019-09C03DAB7149"
    Friend Const frmAddGroupInterfaceId = "064A1723-9015-4D75-B1CC-B5C2B99EF0A1"
    Friend Const frmAddGroupEventID = "094B2C51-E26A-4D4D-AC81-38E998BA4B39"

    ''' <summary>
    ''' frmAddIndicatorColumn, frmAddLeadingIndicator and frmAddQuickIndicator each need their own
    ''' pair. Their similar names give no permission to share values.
    ''' </summary>
    Friend Const frmAddIndicatorColumnClassID = "B3D91CB3-2F82-4C8D-8F2B-FDA35943A11F"
    Friend Const frmAddIndicatorColumnInterfaceID = "07FAF1AD-9AB0-4B45-ACC4-D59797F0B261"

    Friend Const frmAddLeadingIndicatorClassID = "7E6522AB-A430-4005-992F-8E56E1B63844"
    Friend Const frmAddLeadingIndicatorInterfaceID = "3F7C9895-9669-434E-BF91-2B32D3A31D67"

    Friend Const frmAddQuickIndicatorClassID = "EA30AE33-C7B3-4990-86C0-BCA186F4EF4A"
    Friend Const frmAddQuickIndicatorInterfaceID = "EA374DE1-4EB9-4458-B0FA-33647AF478CD"

    ''' <summary>
    ''' frmSwitchPrivoTraMethod has a two-value set, with a class and an interface value only.
    ''' </summary>
    Friend Const frmSwitchPrivoTraMethodClassID = "7A15F5E0-EED0-46FA-909F-E172B0FBDFD6"
    Friend Const frmSwitchPrivoTraMethodInterfaceID = "99B6B2BB-3D36-40D2-A425-C54048CE02D8"

    ''' <summary>
    ''' Enum identities hold one GUID each, with no interface or event counterpart.
    ''' </summary>
    Friend Const enuEditChartGUID = "B6352989-16D2-48CB-BD7C-FDFA98CA6362"

    ''' <summary>
    ''' enumQuestionStyleGUID and enumQuestionResultGUID use the prefix "enum", while
    ''' enuEditChartGUID above and the template pair below use "enu". Case-insensitivity does not
    ''' cover this, so each must be written with its own prefix.
    ''' </summary>
    Friend Const enumQuestionStyleGUID = "F32CF137-7D30-4628-A6A1-749615F67FC9"
    Friend Const enumQuestionResultGUID = "027B04D8-2011-4C94-8BBF-76572F0B5408"

    ''' <summary>
    ''' enuTemplateCategoryGUID and enuTemplateUpdateGUID are single values, like the other enum
    ''' identities, with no interface or event counterpart.
    ''' </summary>
    Friend Const enuTemplateCategoryGUID = "6A1078D4-B803-4A3B-B367-D56D9189678B"
    Friend Const enuTemplateUpdateGUID = "A0086EE9-70AF-44A1-B316-B1ABBAE9F2F1"

    ''' <summary>
    ''' CDataSettings mixes ClassID with InterfaceId. Match the spelling shown here when referencing
    ''' these names so text searches find them.
    ''' </summary>
    Friend Const CDataSettingsClassID = "071DD0C6-E428-4CF3-BC79-214B381D9FA7"
    Friend Const CDataSettingsInterfaceId = "E501376A-EA96-4D33-8EF1-52B60C138CD9"

    ''' <summary>
    ''' CMoneyZone has a class and interface pair only.
    ''' </summary>
    Friend Const CMoneyZoneClassID = "CAF3C7F6-E9AF-4BB4-809A-9C303F6B0AAB"
    Friend Const CMoneyZoneInterfaceID = "A1021769-C8F5-4B94-AB22-04D1AFEA8F4F"

    ''' <summary>
    ''' frmDalrizaAccountSettings uses the ID suffix consistently on both of its values.
    ''' </summary>
    Friend Const frmDalrizaAccountSettingsClassID = "9044586A-70BB-40EA-90CC-7FBFD4173371"
    Friend Const frmDalrizaAccountSettingsInterfaceID = "2DDD835B-C2DD-47A2-B865-810DB4DD46E7"

    Friend Const frmSymbolClassID = "1EA25421-A941-42AC-B277-45C7A942F81F"
    Friend Const frmSymbolInterfaceID = "5B312484-E78A-433C-9B0F-D3D8660BCEFA"

    ''' <summary>
    ''' New sets can go anywhere in the module, because names, not positions, link each constant to
    ''' its type. Each new value must be a freshly generated GUID.
    ''' </summary>
    Friend Const frmTradeViewClassID = "D19D1500-FE2A-46CD-9F23-BC3134537535"
    Friend Const frmTradeViewInterfaceID = "18E38A6E-DCC9-4357-9B69-AA02097BEF89"

End Module
