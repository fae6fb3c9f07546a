Module modGUIDs

    ' **********************************************************************************
    '   modGUIDs
    ' **********************************************************************************
    '   Purpose:  
    '       Stores all Public app GUIDs in one location. If a GUID for a class or interface
    '       changes, update it here.
    ' **********************************************************************************
    Friend Const ASSEMBLY_GUID As String = "A173183C-B105-4CFB-AFC9-8063ECAB07FD"

    '  modResultsMgr
    Friend Const CResultsMgrClassId As String = "EDF5445F-0F28-419C-AB3D-F7799969C409"
    ''' <summary>
    ''' Class and interface identifiers are separate values. Each must stay unique, and changing one
    ''' gives that class or interface a new identity.
    ''' </summary>
    Friend Const CResultsMgrInterfaceId As String = "60CFE0D3-77A6-4DFD-A02C-A9E9F405588C"

    '  modDataStore
    Friend Const CDataStoreLibClassId As String = "FE2F90F9-5EAF-466A-9C57-7305EA0B2447"
    Friend Const CDataStoreLibInterfaceId As String = "2475C50D-D338-4EE8-8D65-97FB69AE9774"

End Module
