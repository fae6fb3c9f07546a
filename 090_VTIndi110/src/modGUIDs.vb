''' <summary>
''' Holds paired identifier strings in GUID form, one class identifier and one interface identifier
''' for each named component, with CSecurity also having a third, event identifier. All are Friend
''' constants, so they can be reached only inside this assembly and are compiled into each place
''' that uses them. Changing a value changes every place that uses that constant. Each pair follows
''' the naming pattern of component name plus ClassId or InterfaceId, so a new component would add
''' its own pair in the same form.
''' </summary>
Module modGUIDs
    Friend Const CNSIndicatorMainClassId As String = "D02CA785-496E-4B39-AF6C-C0C35482CE3C"
    Friend Const CNSIndicatorMainInterfaceId As String = "E47AF934-9E2A-4182-BD65-FBDB9C032DF8"

    Friend Const CIndicatorLibClassId As String = "54E7FB51-F053-4335-96AF-EB8FC3D87F60"
    Friend Const CIndicatorLibInterfaceId As String = "9D5403F9-8F99-4F45-9E4B-27CE2F62272D"

    Friend Const CCalc_DPCOTDataClassId As String = "31FB1039-99DE-41CA-95E2-0A5EC42386BE"
    Friend Const CCalc_DPCOTDataInterfaceId As String = "DAEE9B9B-CC22-4433-94CD-1DD21E1AA562"

    Friend Const CCalc_DPMedianClassId As String = "028C3F0F-8EAE-4C56-B0B6-92A0358B4E71"
    Friend Const CCalc_DPMedianInterfaceId As String = "CDAEA6AA-3FE6-48D1-A34B-DB99AB2089F1"

    Friend Const CCalc_DPSWLevelsClassId As String = "69AC9E81-EE24-48DE-8C4E-56D39576EE3B"
    Friend Const CCalc_DPSWLevelsInterfaceId As String = "48AA9897-12F8-4E60-B638-5E5B396C5BDC"

    Friend Const CCalc_DPTrendLinesClassId As String = "E65E93A2-B59E-4AA5-AD07-685F6B980215"
    Friend Const CCalc_DPTrendLinesInterfaceId As String = "8D743C54-04BC-4A08-AD5B-7285BC9A1D53"

    Friend Const CCalc_DPVolatilityClassId As String = "B12500CA-91DF-46A8-97AE-8CF27E770D2C"
    Friend Const CCalc_DPVolatilityInterfaceId As String = "BFF95508-469B-49EF-82B2-45B92E4AC827"

    Friend Const CCalc_DPZigZagsClassId As String = "A4C151DA-E530-4B3B-B6A8-68DB4034BEF2"
    Friend Const CCalc_DPZigZagsInterfaceId As String = "5709E75F-6B25-4033-BC71-983B63696CED"

    Friend Const CCalc_EquityCurveClassId As String = "16B28475-2931-4494-8633-50276D5CE84E"
    Friend Const CCalc_EquityCurveInterfaceId As String = "9657AC0C-37A0-42B8-93C7-CA15C332C141"

    Friend Const CCalc_OptionPLCurvesClassId As String = "3D4157E3-82B8-457A-B98F-1E7F1CF4DACA"
    Friend Const CCalc_OptionPLCurvesInterfaceId As String = "391A9EB8-C458-444C-B4B2-11DB61074E40"

    Friend Const CCalc_SeasonalityModuleClassId As String = "4E72BF64-C7E1-48CA-B24C-D3E54C399FCC"
    Friend Const CCalc_SeasonalityModuleInterfaceId As String = "D5C970B8-B581-4728-9463-7C9F2EFD3AFD"

    Friend Const CCalc_SimpleMovAvgClassId As String = "0A156783-460D-4579-96C1-E8F941DB79AC"
    Friend Const CCalc_SimpleMovAvgInterfaceId As String = "7CA140F0-65CA-4B1B-AE6C-2E5F45C67F6B"

    Friend Const CCalc_PointAndFigureClassId As String = "F1844935-EA40-4E3F-9D7C-3BDC470DA254"
    Friend Const CCalc_PointAndFigureInterfaceId As String = "69AC80EB-3B9A-4C1A-B92F-6934A1313486"

    Friend Const CCalc_WildersPivotsClassId As String = "0DA55122-889B-4F57-9AB9-8BF3FC823B59"
    Friend Const CCalc_WildersPivotsInterfaceId As String = "3E133AF5-C425-4243-A379-25107E4936AB"

    Friend Const CCalc_DynamicTargetClassId As String = "003FE67C-A1C5-4E8D-8C39-83F5F420DC96"
    Friend Const CCalc_DynamicTargetInterfaceId As String = "2B3A9E58-32F8-4EF7-8358-AE5D344370E6"

    Friend Const CSecurityClassId As String = "A34AECAF-6195-4D43-83BE-F1F1950D3468"
    Friend Const CSecurityInterfaceId As String = "24110F20-F892-4EA6-BBEF-8EEF636C056A"
    Friend Const CSecurityEventID As String = "96F7D427-DCEA-4944-A99B-DED617130650"

End Module
