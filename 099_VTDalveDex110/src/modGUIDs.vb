''' <summary>
''' Changing the GUID below makes this a different product, so keep it constant.
''' </summary>
Friend Module modGUIDs

    ''' <summary>
    ''' Application Branding GUID
    ''' </summary>
    ''' <remarks>
    ''' Uniquely identifies this assembly's PRODUCT
    ''' </remarks>
    Friend Const ASSEMBLY_GUID As String = "40CC5F94-FCE8-482F-9759-933AF209D6FB"

End Module
