''' <summary>
''' Holds the assembly GUID as a Friend constant.
''' </summary>
Friend Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "5B7677C5-70E7-4F8C-834F-2DD8539964F4"
End Module
