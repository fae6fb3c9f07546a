Option Strict Off
Option Explicit On

''' <summary>
''' What the gateway login needs before it runs (035, 094, 098 and 101 call Initialize first): the
''' INI files it reads, this computer's id that it sends, the administrator message shown last, and
''' the packet types of the gateway's protocol.
''' </summary>
Public Module modGatewayMain

    ''' <summary>
    ''' The gateway's packets. They follow the connection layer's own (below 13, see
    ''' CBinaryData.enuDataTypes), where the services' packet types begin.
    ''' </summary>
    Public Enum enuPType As Byte
        enuLogin = 13
        enuLogout
        enuGetNotifications
        enuNotifications
    End Enum

    Public gsDalrizaINI As String = ""
    Public gsOmniDataINI As String = ""
    Public gsComputerId As String = ""
    Public gnAdminMessageId As Integer

    ''' <summary>
    ''' DALRIZA.INI in the common application data folder, OmniData.INI in the program folder, and
    ''' the first network adapter's MAC address as the computer's id.
    ''' </summary>
    Public Sub Initialize()
        Dim oUtil As New CUtility

        gsDalrizaINI = oUtil.GetDirectoryCommonApplicationData() & "\DALRIZA.INI"
        gsOmniDataINI = modAppUtils.AppPath & "\OmniData.INI"
        If gsComputerId.Length = 0 Then gsComputerId = oUtil.GetMACAddress()
    End Sub

    ''' <summary>
    ''' The number at the start of the item's value; nDefault when the item is missing.
    ''' </summary>
    Public Function LoadIntFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer) As Integer
        Return CInt(Val(LoadStringFromIni(sPath, sSection, sItem, nDefault.ToString())))
    End Function

End Module
