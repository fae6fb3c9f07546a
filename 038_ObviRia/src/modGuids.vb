''' <summary>
''' Holds ten Friend string constants in GUID text form, one class identifier and one interface
''' identifier for each of five names; Friend limits them to this assembly. Each value is fixed
''' text, so changing one gives that name a different identifier everywhere it is used.
''' </summary>
Module modGuids

    Friend Const CCLockClassId As String = "46003021-0FF5-4479-9C1F-21B084D6F27C"
    Friend Const CCLockInterfaceId As String = "2607111A-BFBE-483E-B3AD-2BC52ED43CAB"
    Friend Const CMWCollectionClassId As String = "6A9E5631-1D8C-4054-BD34-E8119861D251"
    Friend Const CMWCollectionInterfaceId As String = "0893F3FC-6E35-4DA6-98EB-69D06C4AC589"
    Friend Const CMWUtilsClassId As String = "CA0E3D7E-D06E-423B-9A0D-FCBCB3D1C845"
    Friend Const CMWUtilsInterfaceId As String = "9ED266D0-BC28-49AD-BABF-CA660155C4FE"
    Friend Const CUtilsLibClassId As String = "04BD2BFF-A460-4673-B816-8FF4451D6BBC"
    Friend Const CUtilsLibInterfaceId As String = "A9E2E663-DCAE-4E0E-B513-374015272C24"
    Friend Const CPerfCountersClassId As String = "763136B6-97A5-4A38-A10C-0A92FA80E898"
    Friend Const CPerfCountersInterfaceId As String = "D56641DD-CE5C-47EC-B22B-7EA5E91ED310"

End Module
