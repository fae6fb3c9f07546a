''' <summary>
''' Fixed GUID strings that give the COM types their identity: a class and interface pair for each
''' exposed type, plus an events interface for CServerScanAPI. CSymbolClockData's ComClass attribute
''' takes its pair from here. COM clients bind to these exact values, so editing one changes the
''' identity that registered clients see, and every value must stay distinct.
''' </summary>
Module modGuids

    Friend Const CMWAPILibClassId As String = "93BE07F3-2238-4284-9CC6-CEB7581F4A57"
    Friend Const CMWAPILibInterfaceId As String = "3D855A56-F33C-4554-B60D-6D3A7B28979E"

    Friend Const CServerScanAPIClassId As String = "3B6CD1CB-EBE8-4EF1-B2AE-F63EFDBB003A"
    Friend Const CServerScanAPIInterfaceId As String = "A480F43B-7803-418D-853D-7CF43E9087F9"
    Friend Const CServerScanAPIEventsId As String = "6A84678E-71C3-4414-B739-6C89E23FA74E"

    Friend Const CGeometryDataClassId As String = "27EF19BD-06EA-4981-A2E5-5991F3F82235"
    Friend Const CGeometryDataInterfaceId As String = "60BBEA1F-87B3-4439-B5E8-9118C7DAEE32"

    Friend Const CClockDataClassId As String = "304986E2-07C1-4613-9692-CD6C73C13BFF"
    Friend Const CClockDataInterfaceId As String = "6ED8463F-287C-4F6D-A908-03FD30B4E299"

    Friend Const CSymbolClockDataClassId As String = "0E9981AA-2D0E-48D9-95C8-2C186E96AC63"
    Friend Const CSymbolClockDataInterfaceId As String = "37F949CC-C3F5-42AB-B3DA-99DC6036A3CF"
End Module
