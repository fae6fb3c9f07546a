''' <summary>
''' Holds paired class and interface identifier strings, one pair for the library's main class and
''' one for each named provider class. Each value has the 8-4-4-4-12 hexadecimal form without
''' braces. The constants are Friend, so only this assembly can read them.
''' </summary>
Public Module modGuids

    Friend Const CLoadSaveLibClassId As String = "1F7DBC25-9DEF-4577-AA1A-B61FE007346C"
    Friend Const CLoadSaveLibInterfaceId As String = "B5FE9E1E-F53A-4983-BC33-1B6724313D5F"

    Friend Const CLSAIQClassId As String = "FC6ED659-9728-48AB-9533-91CA3BC3466D"
    Friend Const CLSAIQInterfaceId As String = "6DA114C3-F7A9-4BEE-865E-D4CBE71092BD"

    Friend Const CLSMetaStockClassId As String = "93B4888D-2468-43C5-87F9-F57CD91E67D1"
    Friend Const CLSMetaStockInterfaceId As String = "671FD223-10CD-48B9-8499-10CFA2B57B2C"

    Friend Const CLSDalrizaClassId As String = "382A8B5E-06DB-4813-8EAD-9C09FA52DC33"
    Friend Const CLSDalrizaInterfaceId As String = "107529F4-9AAE-4DE0-8960-6FF47FE14AC7"

    Friend Const CLSTC2000ClassId As String = "408A54FA-1990-4C2B-8C5D-3BA6A8C71A35"
    Friend Const CLSTC2000InterfaceId As String = "590A4680-62C3-48BD-81AE-779073511A44"

    Friend Const CLSCSVClassID As String = "95F9BAFC-19ED-4496-8028-12C09019CAB4"
    Friend Const CLSCSVInterfaceID As String = "AC6BC37F-FBB7-4079-A35E-E42F76599342"

    Friend Const CLSCSIClassId As String = "C682A0A5-CC77-45AA-91E9-630D56ED28C6"
    Friend Const CLSCSIInterfaceId As String = "5FA3265D-EA0C-4DEB-B66E-939F3C8FAE3C"

End Module
