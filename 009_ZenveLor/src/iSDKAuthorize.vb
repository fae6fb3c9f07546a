Imports System.Runtime.InteropServices

''' <summary>
''' The check is keyed on an Integer customer number, not a name.
''' </summary>
<Guid("CE557A6D-37B8-413D-914B-15482417D24F")> Public Interface ISDKAuthorize

    ''' <summary>
    ''' Determines whether the specified customer is authorized to use this version of the SDK.
    ''' </summary>
    Function Authorized(ByVal nCustNum As Integer) As Boolean

End Interface
